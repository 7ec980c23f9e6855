''' <summary>
''' Holds one sale transaction header together with its child data. Each time (open, paid, close,
''' sale date, void) exists both as a DateTime and as a string, and the two are filled
''' independently. The eight child lists start empty for each instance, so callers add to them
''' directly. DataFromMPOS_OrderCommentDetail.AddOrUpdateOrderCommentDetail and
''' DataFromMPOS_PayByVoucherInfo.AddNewOrUpdatPayByVoucherInfoInList can merge entries into
''' OrderCommentDetailList and PayByVoucherList. Rows made by the child factories start with a zero
''' order ID or OrderLinkID. Receipt, VAT and service-charge totals are plain fields and are not
''' computed from the lists.
''' </summary>
Friend Class DataFromMPOS_OrderTransactionInfo
    Public TransactionID As Integer
    Public ComputerID As Integer
    Public OpenTime As DateTime
    Public OpenTimeString As String
    Public OpenStaffID As Integer
    Public PaidTime As DateTime
    Public PaidTimeString As String
    Public PaidStaffID As Integer
    Public CloseTime As DateTime
    Public CloseTimeString As String
    Public OtherPercentDiscount As Decimal
    Public OtherAmountDiscount As Decimal
    Public TransactionStatusID As Integer
    Public SaleMode As Integer
    Public TransactionName As String
    Public QueueName As String
    Public NoCustomer As Integer
    Public DocType As Integer
    Public ReceiptYear As Integer
    Public ReceiptMonth As Integer
    Public ReceiptID As Integer
    Public ReceiptNo As String
    Public SaleDate As DateTime
    Public SaleDateString As String
    Public ShopID As Integer
    Public StockInvID As Integer
    Public TransactionVAT As Decimal
    Public TransactionExcludeVAT As Decimal
    Public ServiceCharge As Decimal
    Public ServiceChargeVAT As Decimal
    Public OtherIncome As Decimal
    Public OtherIncomeVAT As Decimal
    Public TransactionVATAble As Decimal
    Public ReceiptProductRetailPrice As Decimal
    Public ReceiptSalePrice As Decimal
    Public ReceiptPayPrice As Decimal
    Public ReceiptDiscount As Decimal
    Public ReceiptTotalAmount As Decimal
    Public VATPercent As Decimal
    Public ServiceChargePercent As Decimal
    Public IsCalculateServiceCharge As Integer
    Public SessionID As Integer
    Public SessionComputerID As Integer
    Public VoidStaffID As Integer
    Public VoidReason As String
    Public VoidTime As DateTime
    Public VoidTimeString As String
    Public MemberDiscountID As Integer
    Public MemberPriceGroupID As Integer
    Public TransactionNote As String
    Public TransactionUDDID As String
    Public EJ_SaleTransaction As String
    Public EJ_VoidTransaction As String
    Public OrderDetailList As List(Of DataFromMPOS_OrderDetailInfo) = New List(Of DataFromMPOS_OrderDetailInfo)()
    Public OrderLinkDetailList As List(Of DataFromMPOS_OrderProductLinkInfo) = New List(Of DataFromMPOS_OrderProductLinkInfo)()
    Public OrderCommentDetailList As List(Of DataFromMPOS_OrderCommentDetail) = New List(Of DataFromMPOS_OrderCommentDetail)()
    Public OrderCommentWithPriceList As List(Of DataFromMPOS_OrderCommentWithPrice) = New List(Of DataFromMPOS_OrderCommentWithPrice)()
    Public OrderPromotionDetailList As List(Of DataFromMPOS_OrderPromotionInfo) = New List(Of DataFromMPOS_OrderPromotionInfo)()
    Public PayByVoucherList As List(Of DataFromMPOS_PayByVoucherInfo) = New List(Of DataFromMPOS_PayByVoucherInfo)()
    Public PaymentList As List(Of DataFromMPOS_PaymentInfo) = New List(Of DataFromMPOS_PaymentInfo)()
    Public QuestionList As List(Of DataFromMPOS_QuestionDetailInfo) = New List(Of DataFromMPOS_QuestionDetailInfo)()
End Class
