''' <summary>
''' One order line of a transaction, held in DataFromMPOS_OrderTransactionInfo.OrderDetailList.
''' </summary>
Friend Class DataFromMPOS_OrderDetailInfo
    ''' <summary>
    ''' Fields are public with no initializers, so numbers default to zero, strings to Nothing and
    ''' the date to DateTime.MinValue.
    ''' </summary>
    Public OrderID As Integer
    Public ProductID As Integer
    Public ProductSetType As Integer
    Public SaleMode As Integer
    Public Amount As Decimal
    Public Price As Decimal
    Public RetailPrice As Decimal
    Public OrderStatusID As Integer
    ''' <summary>
    ''' Nothing here keeps this date and the string below in agreement; each is set separately.
    ''' </summary>
    Public SubmitOrderDateTime As DateTime
    Public SubmitOrderDateTimeString As String
    Public OrderComment As String
    Public VATType As Integer
    Public PromotionPriceID As Integer
    Public PromotionNPriceID As Integer
    Public TotalPrice As Decimal
    Public TotalRetailPrice As Decimal
    Public SalePrice As Decimal
    Public MemberDiscount As Decimal
    Public StaffDiscount As Decimal
    Public CouponDiscount As Decimal
    Public VoucherDiscount As Decimal
    Public PricePromotionDiscount As Decimal
    Public OtherDiscount As Decimal
    Public EachOtherDiscount As Decimal
    ''' <summary>
    ''' This total is stored on its own, not computed from the discount fields above it.
    ''' </summary>
    Public TotalDiscountPrice As Decimal
    Public OrderStaffID As Integer
    Public OrderComputerID As Integer
    Public OrderTableID As Integer
    ''' <summary>
    ''' Held as an Integer rather than a Boolean, so any integer value can be stored.
    ''' </summary>
    Public HasServiceCharge As Integer
    '---- New ----
    Public FromMPOSOrderID As Integer
End Class
