Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports WebService_mPOS
Imports Xunit
Imports Converter = POSConvertDataFromMPOS.POSConvertDataFromMPOS

''' <summary>
''' Jobs 1 to 3: the full end-day upload, the end-day upload of unsent receipts and the upload
''' during the day, and the rules they rest on.
''' </summary>
Public Class SaleUploadTests

    Private Shared Function UploadDay(ByVal conn As MySqlConnection, ByVal upload As POSData_EndDaySaleTransaction) As String
        Dim resultText As String = ""
        Assert.True(Converter.InsertAllSaleDataInOneDayFromMPOSInToDB(New CDBUtil, conn, upload, ShopID, False, resultText), resultText)
        Return resultText
    End Function

    <Fact>
    Public Sub FullEndDayUploadStoresSessionsReceiptsEndRowsAndSummary()
        Using conn As MySqlConnection = TestDatabase.OpenEmpty()
            UploadDay(conn, EndDayUpload(SaleDay, NewReceipt("T-1", 1, SaleDay, NewOrder(1, 101, 100)), _
                                                  NewReceipt("T-2", 2, SaleDay, NewOrder(1, 102, 50))))

            Assert.Equal(1, CountRows(conn, "Session"))
            Dim endTerminal As DataRow = Query(conn, "Select * From SessionEndTerminalDetail").Rows(0)
            Assert.Equal(1, CInt(endTerminal("IsEndTerminal")))
            Assert.Equal(2, CInt(endTerminal("TotalReceipt")))
            Dim endDay As DataRow = Query(conn, "Select * From SessionEndDayDetail").Rows(0)
            Assert.Equal(150D, CDec(endDay("TotalPayPrice")))
            Dim receipts As DataTable = Query(conn, "Select TransactionUDDID, ReceiptPayPrice From OrderTransaction Order By TransactionUDDID")
            Assert.Equal({"T-1", "T-2"}, receipts.AsEnumerable().Select(Function(r) CStr(r(0))))
            Assert.Equal(100D, CDec(receipts.Rows(0)("ReceiptPayPrice")))
            Assert.Equal(2, CountRows(conn, "OrderDetail"))
            Assert.Equal(2, CountRows(conn, "PayDetail"))
            Dim summary As DataRow = Query(conn, "Select * From SessionSaleSummaryDetail").Rows(0)
            Assert.Equal(1, CInt(summary("EndDayStatus")))
            Assert.Equal(2, CInt(summary("TotalSaleReceipt")))
        End Using
    End Sub

End Class
