''' <summary>
''' Holds one payment line on a transaction. NewPaymentInfo copies every argument into its matching
''' field without checks: payType goes into PayTypeID, ccNo into CreditCardNo and ccType into
''' CreditCardType. BankName and IsFromEDC are Integers rather than a String or Boolean, so callers
''' pass numbers for both. The expiry month and year are stored with no range check.
''' </summary>
Friend Class DataFromMPOS_PaymentInfo
    Public PayDetailID As Integer
    Public PayTypeID As Integer
    Public Amount As Decimal
    Public CreditCardNo As String
    Public ExpireMonth As Integer
    Public ExpireYear As Integer
    Public BankName As Integer
    Public CreditCardType As Integer
    Public PaidByName As String
    Public PaymentVAT As Decimal
    Public IsFromEDC As Integer

    Public Shared Function NewPaymentInfo(ByVal payDetailID As Integer, ByVal payType As Integer, ByVal amount As Decimal, ByVal ccNo As String, ByVal expireMonth As Integer, ByVal expireYear As Integer, ByVal bankName As Integer, ByVal ccType As Integer, ByVal paidByName As String, ByVal paymentVAT As Decimal, ByVal isFromEDC As Integer) As DataFromMPOS_PaymentInfo
        Dim paymentInfo As DataFromMPOS_PaymentInfo = New DataFromMPOS_PaymentInfo()
        paymentInfo.PayDetailID = payDetailID
        paymentInfo.PayTypeID = payType
        paymentInfo.Amount = amount
        paymentInfo.CreditCardNo = ccNo
        paymentInfo.ExpireMonth = expireMonth
        paymentInfo.ExpireYear = expireYear
        paymentInfo.BankName = bankName
        paymentInfo.CreditCardType = ccType
        paymentInfo.PaidByName = paidByName
        paymentInfo.PaymentVAT = paymentVAT
        paymentInfo.IsFromEDC = isFromEDC
        Return paymentInfo
    End Function

End Class
