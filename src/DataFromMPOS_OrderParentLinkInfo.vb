''' <summary>
''' Holds one parent link's sale price and VAT, along with counters kept beside them.
''' NewParentLinkInfo fills the link ID, VAT type, parent price, parent VAT and FromMPOSOrderID from
''' its arguments. It zeroes the SummaryOrderPrice, SummaryOrderPriceVAT and TotalOrderInList fields
''' and the three Left fields, so callers accumulate into them starting from zero. The Left fields
''' are marked for use after an order is saved. Nothing here computes them or relates them to the
''' parent price.
''' </summary>
Friend Class DataFromMPOS_OrderParentLinkInfo
    Public OrderLinkID As Integer
    Public VATType As Integer
    Public ParentSalePrice As Decimal
    Public ParentSalePriceVAT As Decimal
    '--------------- New -----------
    Public FromMPOSOrderID As Integer
    Public SummaryOrderPrice As Decimal
    Public SummaryOrderPriceVAT As Decimal
    Public TotalOrderInList As Integer
    '------- for use after save order -----
    Public ParentSalePriceLeft As Decimal
    Public ParentSalePriceVATLeft As Decimal
    Public TotalOrderInListLeft As Integer

    Public Shared Function NewParentLinkInfo(ByVal orderLinkID As Integer, ByVal vatType As Integer, ByVal salePrice As Decimal, ByVal salePriceVAT As Decimal, ByVal fromMPOSOrderID As Integer) As DataFromMPOS_OrderParentLinkInfo
        Dim linkInfo As DataFromMPOS_OrderParentLinkInfo = New DataFromMPOS_OrderParentLinkInfo()
        linkInfo.OrderLinkID = orderLinkID
        linkInfo.VATType = vatType
        linkInfo.ParentSalePrice = salePrice
        linkInfo.ParentSalePriceVAT = salePriceVAT
        linkInfo.FromMPOSOrderID = fromMPOSOrderID
        linkInfo.SummaryOrderPrice = 0
        linkInfo.SummaryOrderPriceVAT = 0
        linkInfo.TotalOrderInList = 0
        '--------------------
        linkInfo.ParentSalePriceLeft = 0
        linkInfo.ParentSalePriceVATLeft = 0
        linkInfo.TotalOrderInListLeft = 0
        Return linkInfo
    End Function
End Class
