''' <summary>
''' Holds a priced comment product tied to an order. NewOrderCommentWithPrice takes the order ID,
''' product ID, set type and mposOrderLinkID from its arguments, but always sets OrderLinkID to 0.
''' OrderLinkID therefore stays 0 until a caller assigns it, while MPOSOrderLinkID keeps the value
''' passed in.
''' </summary>
Friend Class DataFromMPOS_OrderCommentWithPrice
    Public OrderID As Integer
    Public ProductID As Integer
    Public OrderLinkID As Integer
    Public ProductSetType As Integer
    '-- New --
    Public MPOSOrderLinkID As Integer

    Public Shared Function NewOrderCommentWithPrice(ByVal orderID As Integer, ByVal productID As Integer, _
                                                    ByVal productSetType As Integer, ByVal mposOrderLinkID As Integer) As DataFromMPOS_OrderCommentWithPrice
        Dim commentWithPrice As DataFromMPOS_OrderCommentWithPrice = New DataFromMPOS_OrderCommentWithPrice()
        commentWithPrice.OrderID = orderID
        commentWithPrice.ProductID = productID
        commentWithPrice.OrderLinkID = 0
        commentWithPrice.ProductSetType = productSetType
        commentWithPrice.MPOSOrderLinkID = mposOrderLinkID
        Return commentWithPrice
    End Function
End Class
