' Stand-in for the back office's POSMySQL library: CDBUtil, the helper every query of the library
' goes through, running its SQL on the caller's MySqlConnection through MySql.Data.
Imports MySql.Data.MySqlClient

Namespace POSMySQL.POSControl

    Public Class CDBUtil

        ''' <summary>
        ''' Runs a statement and returns its rows; a statement without rows gives an empty table.
        ''' </summary>
        Public Function List(ByVal sql As String, ByVal conn As MySqlConnection) As DataTable
            Return List(sql, conn, Nothing)
        End Function

        Public Function List(ByVal sql As String, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction) As DataTable
            Return ParameterSql.Table(conn, trans, sql)
        End Function

        ''' <summary>
        ''' Runs a statement and returns the number of rows it affected.
        ''' </summary>
        Public Function sqlExecute(ByVal sql As String, ByVal conn As MySqlConnection) As Integer
            Return sqlExecute(sql, conn, Nothing)
        End Function

        Public Function sqlExecute(ByVal sql As String, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction) As Integer
            Return ParameterSql.Execute(conn, trans, sql)
        End Function

    End Class

    ''' <summary>
    ''' Runs SQL whose values are passed as parameters @p0, @p1, … in the order given.
    ''' </summary>
    Friend Module ParameterSql

        Private Function NewCommand(ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal sql As String, ByVal values() As Object) As MySqlCommand
            Dim cmd As New MySqlCommand(sql, conn, trans)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd
        End Function

        Friend Function Table(ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
            Using cmd As MySqlCommand = NewCommand(conn, trans, sql, values)
                Dim dt As New DataTable
                Using adapter As New MySqlDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
                Return dt
            End Using
        End Function

        Friend Function Execute(ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal sql As String, ByVal ParamArray values() As Object) As Integer
            Using cmd As MySqlCommand = NewCommand(conn, trans, sql, values)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

    End Module

End Namespace
