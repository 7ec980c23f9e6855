''' <summary>
''' Plain data holder for one line of a DataFromMPOS_Document: the product, its amount, per-unit
''' prices before and after markup, discount, tax and unit sizes. It has no logic of its own, and no
''' field is derived from another.
''' </summary>
Friend Class DataFromMPOS_DocDetail
    Public DocDetailID As Integer
    Public ProductID As Integer
    Public Amount As Decimal
    Public ProductPricePerUnit As Decimal
    Public Markup As Decimal
    Public PricePerUnitBeforeMark As Decimal
    Public ProductDiscount As Decimal
    Public ProductTax As Decimal
    Public ProductTaxType As Integer
    Public ProductNetPrice As Decimal
    Public UnitName As String
    Public UnitLargeID As Integer
    Public UnitSmallID As Integer
    Public UnitSmallAmount As Decimal
End Class
