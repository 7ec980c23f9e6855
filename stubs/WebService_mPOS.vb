' Stand-in for the terminal upload's data contract (the web service's WebService_mPOS classes),
' written from the fields the library reads and writes. Plain classes with public fields: dates
' travel as text, lists start as Nothing as they would from the service.
Namespace WebService_mPOS

    Public Class POSData_EndDaySaleTransaction
        Public xArySaleTransaction As List(Of SaleData_SaleTransaction)
        Public xAryTableSession As List(Of SaleTable_Session)
        Public xTableSessionEndDay As SaleTable_SessionEndDay
        Public xAryCashInOutTransaction As List(Of SaleData_CashInOutTransaction)
    End Class

    Public Class POSData_SaleTransaction
        Public xArySaleTransaction As List(Of SaleData_SaleTransaction)
        Public xTableSession As SaleTable_Session
        Public xAryCashInOutTransaction As List(Of SaleData_CashInOutTransaction)
    End Class

    Public Class SaleTable_SessionEndDay
        Public dtSessionDate As String
        Public dtEndDayDateTime As String
        Public fTotalAmountReceipt As Decimal
        Public iTotalQtyReceipt As Integer
    End Class

    Public Class SaleTable_Session
        Public iSessionID As Integer
        Public iComputerID As Integer
        Public iShopID As Integer
        Public dtOpenSessionDateTime As String
        Public dtCloseSessionDateTime As String
        Public iOpenStaffID As Integer
        Public iCloseStaffID As Integer
        Public dtSessionDate As String
        Public fOpenSessionAmount As Decimal
        Public fCloseSessionAmount As Decimal
        Public iIsEndDaySession As Integer
        Public szSessionUUID As String
    End Class

    Public Class SaleData_SaleTransaction
        Public xOrderTransaction As SaleTable_OrderTransaction
        Public xAryOrderDetail As List(Of SaleTable_OrderDetail)
        Public xAryOrderPromotion As List(Of SaleTable_OrderPromotion)
        Public xAryPaymentDetail As List(Of SaleTable_PaymentDetail)
        Public xAryQuestion_AnswerData As List(Of Question_AnswerData)
    End Class

    Public Class SaleTable_OrderTransaction
        Public iTransactionID As Integer
        Public iComputerID As Integer
        Public iShopID As Integer
        Public iOpenStaffID As Integer
        Public dtOpenTime As String
        Public dtCloseTime As String
        Public iSaleMode As Integer
        Public szQueueName As String
        Public iNoCust As Integer
        Public iTransactionStatusID As Integer
        Public iDocType As Integer
        Public iReceiptYear As Integer
        Public iReceiptMonth As Integer
        Public iReceiptID As Integer
        Public szReceiptNo As String
        Public dtSaleDate As String
        Public fTransVAT As Decimal
        Public fTransactionExcludeVAT As Decimal
        Public fServiceCharge As Decimal
        Public fServiceChargeVAT As Decimal
        Public fTransactionVatable As Decimal
        Public fVatPercent As Decimal
        Public fServiceChargePercent As Decimal
        Public iIsCalcServiceCharge As Integer
        Public iSessionID As Integer
        Public iVoidStaffID As Integer
        Public szVoidReason As String
        Public dtVoidTime As String
        Public iMemberID As Integer
        Public iMemberDiscountID As Integer
        Public szTransactionNote As String
        Public szEJ_SaleTransaction As String
        Public szEJ_VoidTransaction As String
        Public szUDID As String
    End Class

    Public Class SaleTable_OrderDetail
        Public iTransactionID As Integer
        Public iComputerID As Integer
        Public iOrderDetailID As Integer
        Public iSaleMode As Integer
        Public iShopID As Integer
        Public iProductTypeID As Integer
        Public iProductID As Integer
        Public fPricePerUnit As Decimal
        Public fRetailPrice As Decimal
        Public fQty As Decimal
        Public fSalePrice As Decimal
        Public fMemberDiscountAmount As Decimal
        Public fPriceDiscountAmount As Decimal
        Public iVatType As Integer
        Public fTotalVatAmount As Decimal
        Public iParentOrderDetailID As Integer
        Public iStatusID As Integer
        Public xListChildOrderSetLinkType7 As List(Of POSData_ChildOrderSetLinkType7Info)
        Public xListCommentInfo As List(Of POSData_CommentInfo)
    End Class

    Public Class POSData_ChildOrderSetLinkType7Info
        Public iOrderID As Integer
        Public iPGroupID As Integer
        Public iSetGroupNo As Integer
        Public iProductID As Integer
        Public fProductQty As Decimal
        Public fProductPrice As Decimal
        Public fDiscountPrice As Decimal
        Public szOrderComment As String
        Public xListCommentInfo As List(Of POSData_CommentInfo)
    End Class

    Public Class POSData_CommentInfo
        Public iOrderID As Integer
        Public iCommentID As Integer
        Public fCommentQty As Decimal
        Public fCommentPrice As Decimal
        Public fDiscountPrice As Decimal
    End Class

    Public Class SaleTable_OrderPromotion
        Public iTransactionID As Integer
        Public iComputerID As Integer
        Public iOrderDetailID As Integer
        Public iShopID As Integer
        Public iDiscountTypeID As Integer
        Public iPromotionID As Integer
        Public fDiscountPrice As Decimal
        Public fPriceAfterDiscount As Decimal
        Public szCouponHeader As String
    End Class

    Public Class SaleTable_PaymentDetail
        Public iPaymentDetailID As Integer
        Public iTransactionID As Integer
        Public iComputerID As Integer
        Public iShopID As Integer
        Public iPayTypeID As Integer
        Public fPayAmount As Decimal
        Public szCreditCardNo As String
        Public iExpireMonth As Integer
        Public iExpireYear As Integer
        Public iBankNameID As Integer
        Public iCreditCardType As Integer
        Public fPaymentVat As Decimal
        Public szRemark As String
    End Class

    Public Class Question_AnswerData
        Public iQuestionID As Integer
        Public iAnsOptionID As Integer
        Public fAnsValue As Decimal
        Public szAnsText As String
    End Class

    Public Class SaleData_CashInOutTransaction
        Public xListCashInOutDetail As List(Of SaleData_CashInOutDetail)
        Public iTransID As Integer
        Public iCompID As Integer
        Public iStaffID As Integer
        Public szCashOutDate As String
        Public szCashOutDateTime As String
        Public iStatusID As Integer
        Public iDocType As Integer
        Public iReceiptYear As Integer
        Public iReceiptMonth As Integer
        Public iReceiptID As Integer
        Public szReceiptNo As String
        Public iMovement As Integer
        Public fTotalPrice As Decimal
        Public iSessionID As Integer
        Public iVoidStaffID As Integer
        Public szVoidReason As String
        Public szVoidDateTime As String
        Public szCashOutNote As String
        Public szUDDID As String
    End Class

    Public Class SaleData_CashInOutDetail
        Public iOrderID As Integer
        Public iProductID As Integer
        Public fCashOutPrice As Decimal
        Public iCashOutType As Integer
        Public iStatusID As Integer
    End Class

    Public Class POSData_InventoryDocument
        Public xInvDocument As POSData_Document
        Public xAryInvDocDetail As List(Of POSData_DocDetail)
    End Class

    Public Class POSData_Document
        Public iShopID As Integer
        Public iDocumentTypeID As Integer
        Public iDocumentStatus As Integer
        Public szDocumentDate As String
        Public iDocumentYear As Integer
        Public iDocumentMonth As Integer
        Public iDocumentNo As Integer
        Public szDocumentRemark As String
        Public iUpdateBy As Integer
        Public szUpdateDate As String
        Public szUDID As String
    End Class

    Public Class POSData_DocDetail
        Public iProductID As Integer
        Public iProductUnit As Integer
        Public fProductAmount As Decimal
    End Class

End Namespace
