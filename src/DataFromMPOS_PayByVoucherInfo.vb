''' <summary>
''' Holds one voucher or coupon use on a transaction. AddNewOrUpdatPayByVoucherInfoInList merges
''' entries by CouponVoucherNo. Every row whose CouponVoucherNo equals couponVoucherHeader gets
''' discountAmount added to UsedAmount, and the call's typeID and priceGroupID are then ignored. If
''' nothing matches, a new row is appended with only TypeID, PriceGroupID, CouponVoucherNo and
''' UsedAmount set; VoucherID, OriginalAmount and the other fields keep their defaults. For example,
''' code "X" used for 10 and then for 15 ends as one row with UsedAmount 25.
''' </summary>
Friend Class DataFromMPOS_PayByVoucherInfo
    Public VoucherID As Integer
    Public VoucherTypeID As Integer
    Public VoucherComputerID As Integer
    Public CouponVoucherNo As String
    Public ReuseCoupon As Integer
    Public ReferenceNo As String
    Public OriginalAmount As Decimal
    Public UsedAmount As Decimal
    Public TypeID As Integer
    Public PriceGroupID As Integer

    Public Shared Sub AddNewOrUpdatPayByVoucherInfoInList(ByRef payByVoucherList As List(Of DataFromMPOS_PayByVoucherInfo), ByVal couponVoucherHeader As String, ByVal discountAmount As Decimal, ByVal typeID As Integer, ByVal priceGroupID As Integer)
        Dim isFoundPrevious As Boolean = False
        For Each payByVoucher As DataFromMPOS_PayByVoucherInfo In payByVoucherList
            If payByVoucher.CouponVoucherNo = couponVoucherHeader Then
                payByVoucher.UsedAmount += discountAmount
                isFoundPrevious = True
            End If
        Next

        If isFoundPrevious = False Then
            Dim newPayByVoucherInfo As DataFromMPOS_PayByVoucherInfo = New DataFromMPOS_PayByVoucherInfo()
            newPayByVoucherInfo.TypeID = typeID
            newPayByVoucherInfo.PriceGroupID = priceGroupID
            newPayByVoucherInfo.CouponVoucherNo = couponVoucherHeader
            newPayByVoucherInfo.UsedAmount = discountAmount
            payByVoucherList.Add(newPayByVoucherInfo)
        End If
    End Sub

End Class
