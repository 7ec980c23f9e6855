''' <summary>
''' Holds one promotion or discount row on an order. NewOrderPromotionInfo copies each argument into
''' its field, except OrderID, which it sets to 0. Until OrderID is set, the row is tied to its
''' order only through FromMPOSOrderID. That is the first parameter, even though it is the last
''' field. DiscountPrice, PriceAfterDiscount and OtherPercentDiscount are stored exactly as passed,
''' and nothing checks that they agree with one another.
''' </summary>
Friend Class DataFromMPOS_OrderPromotionInfo
    Public OrderID As Integer
    Public TypeID As Integer
    Public PriceGroupID As Integer
    Public DiscountNo As Integer
    Public LinkID As Integer
    Public VoucherID As Integer
    Public CalculateOrder As Integer
    Public OtherPercentDiscount As Decimal
    Public DiscountPrice As Decimal
    Public PriceAfterDiscount As Decimal
    Public FromMPOSOrderID As Integer

    Public Shared Function NewOrderPromotionInfo(ByVal fromMPOSOrderID As Integer, ByVal typeID As Integer, ByVal priceGroupID As Integer, ByVal discountNo As Integer, ByVal linkID As Integer, ByVal voucherID As Integer, ByVal calculateOrder As Integer, ByVal otherPercentDiscount As Decimal, ByVal discountPrice As Decimal, ByVal priceAfterDiscount As Decimal) As DataFromMPOS_OrderPromotionInfo
        Dim promoInfo As DataFromMPOS_OrderPromotionInfo = New DataFromMPOS_OrderPromotionInfo()
        promoInfo.OrderID = 0
        promoInfo.TypeID = typeID
        promoInfo.PriceGroupID = priceGroupID
        promoInfo.DiscountNo = discountNo
        promoInfo.LinkID = linkID
        promoInfo.VoucherID = voucherID
        promoInfo.CalculateOrder = calculateOrder
        promoInfo.OtherPercentDiscount = otherPercentDiscount
        promoInfo.DiscountPrice = discountPrice
        promoInfo.PriceAfterDiscount = priceAfterDiscount
        promoInfo.FromMPOSOrderID = fromMPOSOrderID
        Return promoInfo
    End Function
End Class
