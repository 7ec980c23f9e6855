''' <summary>
''' Holds one cash-out transaction header and the detail rows that belong to it. Its date, cash-out
''' and void times are kept both as DateTime and as string fields, and nothing here keeps the two in
''' step. CashOutOrderDetailList starts as a new empty list for each instance, so callers can add
''' DataFromMPOS_CashOutOrderDetailInfo rows without a null check. TotalCashOutPrice is a plain
''' field; it is not summed from those rows.
''' </summary>
Friend Class DataFromMPOS_CashOutTransactionInfo
    Public TransactionID As Integer
    Public ComputerID As Integer
    Public CashOutDateTime As DateTime
    Public CashOutDateTimeString As String
    Public CashOutStaffID As Integer
    Public TransactionStatusID As Integer
    Public DocType As Integer
    Public ReceiptYear As Integer
    Public ReceiptMonth As Integer
    Public ReceiptID As Integer
    Public ReceiptNo As String
    Public CashOutDate As DateTime
    Public CashOutDateString As String
    Public ShopID As Integer
    Public TotalCashOutPrice As Decimal
    Public CashMovement As Integer
    Public SessionID As Integer
    Public SessionComputerID As Integer
    Public VoidStaffID As Integer
    Public VoidReason As String
    Public VoidTime As DateTime
    Public VoidTimeString As String
    Public TransactionNote As String
    Public CashOutReference As String
    Public CashOutUDDID As String
    Public CashOutOrderDetailList As List(Of DataFromMPOS_CashOutOrderDetailInfo) = New List(Of DataFromMPOS_CashOutOrderDetailInfo)()

End Class
