' Stand-in for the back office's pRoMiSeProgramProperty library: lists the program properties
' stored for a shop and computer in the ProgramProperty table of src/Schema.sql.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace pRoMiSeProgramProperty

    Public Class ProgramPropertyFunction

        Public Enum PropertyProgramType
            POSFront = 0
        End Enum

        Public Class ProgramProperty_Data
            Public PropertyID As Integer
            Public PropertyValue As String
        End Class

        Public Shared Function ListProgramPropertyIntoList(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal programType As PropertyProgramType, ByVal shopID As Integer, ByVal computerID As Integer) As List(Of ProgramProperty_Data)
            Dim dt As DataTable = ParameterSql.Table(conn, Nothing, "Select PropertyID, PropertyValue From ProgramProperty " & _
                                                     "Where ProgramTypeID = @p0 AND ShopID = @p1 AND ComputerID = @p2 Order By PropertyID", _
                                                     CInt(programType), shopID, computerID)
            Dim propList As New List(Of ProgramProperty_Data)
            For Each row As DataRow In dt.Rows
                Dim prop As New ProgramProperty_Data
                prop.PropertyID = CInt(row("PropertyID"))
                prop.PropertyValue = CStr(row("PropertyValue"))
                propList.Add(prop)
            Next
            Return propList
        End Function

    End Class

End Namespace
