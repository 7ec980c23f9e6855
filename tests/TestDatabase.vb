Imports System.IO
Imports MySql.Data.MySqlClient
Imports Xunit

' Every test empties the one shared database, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The test database: created once per run from src/Schema.sql through the connection setting
''' POS_TEST_CONNECTION (default: user pos, password pos, database pos_test on 127.0.0.1), and
''' emptied for each test.
''' </summary>
Friend Module TestDatabase

    Private ReadOnly createLock As New Object
    Private isCreated As Boolean = False

    Friend Function ConnectionString() As String
        Dim setting As String = Environment.GetEnvironmentVariable("POS_TEST_CONNECTION")
        If String.IsNullOrEmpty(setting) Then setting = "Server=127.0.0.1;Port=3306;User ID=pos;Password=pos;Database=pos_test"
        Return setting
    End Function

    ''' <summary>
    ''' An open connection to the test database with every table emptied.
    ''' </summary>
    Friend Function OpenEmpty() As MySqlConnection
        SyncLock createLock
            If Not isCreated Then
                CreateDatabase()
                isCreated = True
            End If
        End SyncLock
        Dim conn As New MySqlConnection(ConnectionString())
        conn.Open()
        Dim dtTable As DataTable = Query(conn, "Select Table_Name From information_schema.Tables Where Table_Schema = Database() AND Table_Type = 'BASE TABLE'")
        For Each row As DataRow In dtTable.Rows
            Execute(conn, "Delete From `" & CStr(row(0)) & "`")
        Next
        Return conn
    End Function

    Private Sub CreateDatabase()
        Dim builder As New MySqlConnectionStringBuilder(ConnectionString())
        Dim databaseName As String = builder.Database
        builder.Database = ""
        Using conn As New MySqlConnection(builder.ConnectionString)
            conn.Open()
            Execute(conn, "Drop Database If Exists `" & databaseName & "`")
            Execute(conn, "Create Database `" & databaseName & "`")
            conn.ChangeDatabase(databaseName)
            Execute(conn, File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Schema.sql")))
        End Using
    End Sub

    ''' <summary>
    ''' Rows of a query whose values are passed as @p0, @p1, …
    ''' </summary>
    Friend Function Query(ByVal conn As MySqlConnection, ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
        Using cmd As MySqlCommand = NewCommand(conn, sql, values), adapter As New MySqlDataAdapter(cmd)
            Dim dt As New DataTable
            adapter.Fill(dt)
            Return dt
        End Using
    End Function

    Friend Function Execute(ByVal conn As MySqlConnection, ByVal sql As String, ByVal ParamArray values() As Object) As Integer
        Using cmd As MySqlCommand = NewCommand(conn, sql, values)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Friend Function CountRows(ByVal conn As MySqlConnection, ByVal tableName As String) As Integer
        Return CInt(Query(conn, "Select Count(*) From " & tableName).Rows(0)(0))
    End Function

    Private Function NewCommand(ByVal conn As MySqlConnection, ByVal sql As String, ByVal values() As Object) As MySqlCommand
        Dim cmd As New MySqlCommand(sql, conn)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, values(i))
        Next
        Return cmd
    End Function

End Module
