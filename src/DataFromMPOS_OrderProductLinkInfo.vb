''' <summary>
''' Holds one product inside a linked set on an order. NewOrderProductLinkInfo stores the product
''' sale price in CommissionPrice and puts isWithPrice in IsFlexibleWithPrice. It sets
''' CommissionPriceVAT, AmountInFlexiblePerUnit and OrderLinkID to 0 and keeps the given
''' mposOrderLinkID in its own field, so callers fill those zeroed fields later. The parameter order
''' differs from the field order: productSalePrice comes before vatType, pGroupID and setGroupNo.
''' </summary>
Friend Class DataFromMPOS_OrderProductLinkInfo
    Public OrderID As Integer
    Public ProductID As Integer
    Public OrderLinkID As Integer
    Public CommissionPrice As Decimal
    Public CommissionPriceVAT As Decimal
    Public PGroupID As Integer
    Public SetGroupNo As Integer
    Public AmountInFlexiblePerUnit As Decimal
    Public VATType As Integer
    '-- New --
    Public MPOSOrderLinkID As Integer
    Public IsFlexibleWithPrice As Boolean

    Public Shared Function NewOrderProductLinkInfo(ByVal orderID As Integer, ByVal productID As Integer, ByVal productSalePrice As Decimal, ByVal vatType As Integer, ByVal pGroupID As Integer, ByVal setGroupNo As Integer, ByVal mposOrderLinkID As Integer, ByVal isWithPrice As Boolean) As DataFromMPOS_OrderProductLinkInfo
        Dim linkInfo As DataFromMPOS_OrderProductLinkInfo = New DataFromMPOS_OrderProductLinkInfo()
        linkInfo.OrderID = orderID
        linkInfo.ProductID = productID
        linkInfo.OrderLinkID = 0
        linkInfo.CommissionPrice = productSalePrice
        linkInfo.CommissionPriceVAT = 0
        linkInfo.PGroupID = pGroupID
        linkInfo.SetGroupNo = setGroupNo
        linkInfo.AmountInFlexiblePerUnit = 0
        linkInfo.VATType = vatType
        '-- New --
        linkInfo.MPOSOrderLinkID = mposOrderLinkID
        linkInfo.IsFlexibleWithPrice = isWithPrice
        Return linkInfo
    End Function
End Class
