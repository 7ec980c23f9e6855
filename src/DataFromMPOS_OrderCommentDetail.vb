''' <summary>
''' Holds one comment-product line for an order. NewOrderCommentDetail builds a row with ForOrderID
''' 0, so the order id has to be set later. AddOrUpdateOrderCommentDetail merges rows by ProductID.
''' Every row with that ProductID gets the amount added, because the loop does not stop at the first
''' match. The call's productCode and mposOrderLinkID are then ignored. If there is no match, a new
''' row is appended. For example, a list holding product 5 with Amount 2, called with product 5 and
''' amount 3, ends with Amount 5 and no new row. The list must not be Nothing.
''' </summary>
Friend Class DataFromMPOS_OrderCommentDetail
    Public ForOrderID As Integer
    Public ProductID As Integer
    Public ProductCode As String
    Public Amount As Integer
    '-- New --
    Public MPOSOrderLinkID As Integer

    Public Shared Function NewOrderCommentDetail(ByVal productID As Integer, ByVal productCode As String, ByVal amount As Integer, ByVal mposOrderLinkID As Integer) As DataFromMPOS_OrderCommentDetail
        Dim commentDetail As DataFromMPOS_OrderCommentDetail = New DataFromMPOS_OrderCommentDetail()
        commentDetail.ForOrderID = 0
        commentDetail.ProductID = productID
        commentDetail.ProductCode = productCode
        commentDetail.Amount = amount
        commentDetail.MPOSOrderLinkID = mposOrderLinkID
        Return commentDetail
    End Function

    Public Shared Sub AddOrUpdateOrderCommentDetail(ByVal productID As Integer, ByVal productCode As String, ByVal amount As Integer, ByVal mposOrderLinkID As Integer, ByRef commentList As List(Of DataFromMPOS_OrderCommentDetail))
        Dim isFoundPrevious As Boolean = False
        For Each comment As DataFromMPOS_OrderCommentDetail In commentList
            If comment.ProductID = productID Then
                comment.Amount += amount
                isFoundPrevious = True
            End If
        Next

        If isFoundPrevious = False Then
            commentList.Add(NewOrderCommentDetail(productID, productCode, amount, mposOrderLinkID))
        End If
    End Sub
End Class
