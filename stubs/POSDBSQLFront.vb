' Stand-in for the back office's POSDBSQLFront library: the server clock, the error log, and the
' running IDs of sale transactions, cash-outs and documents. Its own tables (ErrorDetail,
' MaxTransactionNo, MaxDocumentID) are in src/Schema.sql.
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl

Namespace POSDBSQLFront

    Public Class POSUtilSQL

        Public Shared Function GetServerCurrentDateTime(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection) As Date
            Return GetServerCurrentDateTime(dbUtil, conn, Nothing)
        End Function

        Public Shared Function GetServerCurrentDateTime(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction) As Date
            Return CDate(dbUtil.List("Select Now() As ServerTime", conn, trans).Rows(0)("ServerTime"))
        End Function

        ''' <summary>
        ''' Writes the text and the server's time to the error log.
        ''' </summary>
        Public Shared Sub InsertErrorDetail(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal errorText As String)
            ParameterSql.Execute(conn, Nothing, "Insert INTO ErrorDetail(ErrorText, ErrorTime) VALUES(@p0, Now())", errorText)
        End Sub

    End Class

    Public Class POSManageTransaction

        ''' <summary>
        ''' The next free TransactionID of the computer: above every one in OrderTransaction and not
        ''' below the value last stored by UpdateTransactionIDInMaxTransactionNo.
        ''' </summary>
        Public Shared Function GetNewTransactionID(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal computerID As Integer) As Integer
            Dim dt As DataTable = ParameterSql.Table(conn, Nothing, _
                "Select Greatest(IfNull((Select Max(TransactionID) From OrderTransaction Where ComputerID = @p0), 0) + 1, " & _
                "IfNull((Select MaxTransactionID From MaxTransactionNo Where ComputerID = @p0), 1)) As NewID", computerID)
            Return CInt(dt.Rows(0)("NewID"))
        End Function

        Public Shared Sub UpdateTransactionIDInMaxTransactionNo(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal computerID As Integer, ByVal nextTransactionID As Integer)
            ParameterSql.Execute(conn, Nothing, "Insert INTO MaxTransactionNo(ComputerID, MaxTransactionID) VALUES(@p0, @p1) " & _
                                 "ON DUPLICATE KEY UPDATE MaxTransactionID = @p1", computerID, nextTransactionID)
        End Sub

        ''' <summary>
        ''' The OrderTransaction row of that transaction; an empty table when there is none. The flag
        ''' the library passes (False) is not read by this stand-in.
        ''' </summary>
        Public Shared Function GetTransactionDetail(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal transactionID As Integer, ByVal computerID As Integer, ByVal unusedFlag As Boolean) As DataTable
            Return ParameterSql.Table(conn, Nothing, "Select * From OrderTransaction Where TransactionID = @p0 AND ComputerID = @p1", transactionID, computerID)
        End Function

    End Class

    Public Class POSCreateIDSQL

        ''' <summary>
        ''' The next free cash-out TransactionID of the computer.
        ''' </summary>
        Public Shared Function GetNewCashOutTransactionID(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal computerID As Integer) As Integer
            Dim dt As DataTable = ParameterSql.Table(conn, trans, _
                "Select IfNull(Max(TransactionID), 0) + 1 As NewID From CashOutOrderTransaction Where ComputerID = @p0", computerID)
            Return CInt(dt.Rows(0)("NewID"))
        End Function

    End Class

    Public Class POSDocumentIDSQL

        ''' <summary>
        ''' The next free DocumentID of the shop, not below the stored next ID. logFlag is the back
        ''' office's log switch; this stand-in keeps no log.
        ''' </summary>
        Public Shared Function GetNewDocumentID(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal logFlag As Integer, ByVal shopID As Integer) As Integer
            Dim dt As DataTable = ParameterSql.Table(conn, trans, _
                "Select Greatest(IfNull((Select Max(DocumentID) From Document Where ShopID = @p0), 0) + 1, " & _
                "IfNull((Select MaxDocumentID From MaxDocumentID Where ShopID = @p0), 1)) As NewID", shopID)
            Return CInt(dt.Rows(0)("NewID"))
        End Function

        Public Shared Sub UpdateNextMaxDocumentIDInMaxDocumentID(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal nextDocumentID As Integer, ByVal shopID As Integer, ByVal logFlag As Integer)
            ParameterSql.Execute(conn, trans, "Insert INTO MaxDocumentID(ShopID, MaxDocumentID) VALUES(@p0, @p1) " & _
                                 "ON DUPLICATE KEY UPDATE MaxDocumentID = @p1", shopID, nextDocumentID)
        End Sub

    End Class

End Namespace
