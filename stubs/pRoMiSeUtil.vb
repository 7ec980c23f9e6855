' Stand-in for the shared pRoMiSeUtil helper library: SQL literal formatting, string escaping,
' field lookup in a Show Fields result, and VAT arithmetic, as the library calls them.
Imports System.Globalization

Namespace pRoMiSeUtil

    Public Class pRoMiSeUtil

        ''' <summary>
        ''' A date as a quoted MySQL literal, e.g. '2026-12-15', ready to paste into SQL.
        ''' </summary>
        Public Shared Function FormatDateForMySQL(ByVal value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>
        ''' A date and time as a quoted MySQL literal, e.g. '2026-12-15 08:30:00'.
        ''' </summary>
        Public Shared Function FormatDateTimeForMySQL(ByVal value As Date) As String
            Return "'" & value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>
        ''' The text made safe inside a single-quoted MySQL literal: backslashes and quotes are
        ''' doubled. Nothing gives "".
        ''' </summary>
        Public Shared Function ReplaceSuitableStringForSQL(ByVal text As String) As String
            If text Is Nothing Then Return ""
            Return text.Replace("\", "\\").Replace("'", "''")
        End Function

        ''' <summary>
        ''' True when a Show Fields result lists the field.
        ''' </summary>
        Public Shared Function HasFieldInDataTable(ByVal dtField As DataTable, ByVal fieldName As String) As Boolean
            For Each row As DataRow In dtField.Rows
                If String.Equals(CStr(row("Field")), fieldName, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' The VAT on a price that excludes it: 100 at 7 percent gives 7.
        ''' </summary>
        Public Shared Function CalculateProductVAT(ByVal price As Decimal, ByVal vatPercent As Decimal) As Decimal
            Return price * vatPercent / 100
        End Function

        ''' <summary>
        ''' The net part of a price that includes VAT: 107 at 7 percent gives 100.
        ''' </summary>
        Public Shared Function CalculateProductPriceExcludeVAT(ByVal price As Decimal, ByVal vatPercent As Decimal) As Decimal
            Return price * 100 / (100 + vatPercent)
        End Function

    End Class

End Namespace
