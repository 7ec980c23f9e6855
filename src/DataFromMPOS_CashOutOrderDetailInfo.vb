''' <summary>
''' One cash-out line, held in DataFromMPOS_CashOutTransactionInfo.CashOutOrderDetailList.
''' </summary>
Friend Class DataFromMPOS_CashOutOrderDetailInfo
    Public OrderID As Integer
    Public ProductID As Integer
    Public ProductCode As String '-- use when update cashout qty
    Public ProductName As String '-- use when update cashout qty
    Public CashOutPrice As Decimal
    Public CashOutType As Integer
    Public OrderStatusID As Integer
    '--- new ---
    Public FromMPOSOrderID As Integer
End Class
