Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports WebService_mPOS
Imports Xunit
Imports Converter = POSConvertDataFromMPOS.POSConvertDataFromMPOS

''' <summary>
''' Stock documents built for one sale stored through the full end-day upload.
''' </summary>
Public Class StockDocumentTests

    ''' <summary>
    ''' The quotes are part of this string and are passed on to the converter as they stand.
    ''' </summary>
    Private Const UpdateDate As String = "'2026-12-16 10:00:00'"

    ''' <summary>
    ''' Stores a sale of two order lines (products 101 and 102) with the status and returns its
    ''' TransactionID.
    ''' </summary>
    Private Shared Function StoreSale(ByVal conn As MySqlConnection, ByVal status As Integer, Optional ByVal docType As Integer = 8) As Integer
        ' Both order lines come from one receipt with the UDDID T-1, which later lookups rely on.
        Dim sale As SaleData_SaleTransaction = NewReceipt("T-1", 1, SaleDay, NewOrder(1, 101, 100), NewOrder(2, 102, 50))
        sale.xOrderTransaction.iTransactionStatusID = status
        sale.xOrderTransaction.iDocType = docType
        Dim upload As POSData_EndDaySaleTransaction = EndDayUpload(SaleDay, sale)
        ' Only the status 12 case in these tests takes this branch; statuses 2 and 8 keep the
        ' end-day totals.
        If status >= 11 Then
            ' Statuses 11 to 13 count in no end-day total.
            upload.xTableSessionEndDay.iTotalQtyReceipt = 0
            upload.xTableSessionEndDay.fTotalAmountReceipt = 0
        End If
        UploadDay(conn, upload)
        ' Reading row 0 holds because every test starts from emptied tables, so T-1 matches a
        ' single transaction.
        Return CInt(Query(conn, "Select TransactionID From OrderTransaction Where TransactionUDDID = 'T-1'").Rows(0)(0))
    End Function

    ''' <summary>
    ''' Any failure of the converter fails the test, with the converter's result text as the
    ''' message.
    ''' </summary>
    Private Shared Sub Generate(ByVal conn As MySqlConnection, ByVal transID As Integer)
        Dim resultText As String = ""
        Assert.True(Converter.GenerateStockDocumentFromSaleForOneTransactionForTest(New CDBUtil, conn, transID, ComputerID, 4, UpdateDate, resultText), resultText)
    End Sub

    <Fact>
    Public Sub APaidSaleGetsASaleDocumentWithItsLines()
        Using conn As MySqlConnection = TestDatabase.OpenEmpty()
            Generate(conn, StoreSale(conn, 2))

            ' Assert.Single fails unless exactly one Document row exists, so a paid sale must not
            ' also get a void document.
            Dim doc As DataRow = Assert.Single(Query(conn, "Select * From Document").Rows)
            Assert.Equal(20, CInt(doc("DocumentTypeID")))
            Assert.Equal("T-1", CStr(doc("DocumentUDDID")))
            Assert.Equal(ShopID, CInt(doc("ShopID")))
            ' The expected date is a day before UpdateDate, so the document date is not taken from
            ' UpdateDate.
            Assert.Equal(New Date(2026, 12, 15), CDate(doc("DocumentDate")))
            Assert.Equal(2, CInt(doc("DocumentStatus")))
            ' Ordering by DocDetailID lets the next checks compare the lines in insertion order.
            Dim lines As DataTable = Query(conn, "Select ProductID, ProductAmount From DocDetail Where DocumentID = @p0 Order By DocDetailID", doc("DocumentID"))
            Assert.Equal({101, 102}, lines.AsEnumerable().Select(Function(r) CInt(r("ProductID"))))
            ' Each line is expected with a ProductAmount of 1.
            Assert.Equal({1D, 1D}, lines.AsEnumerable().Select(Function(r) CDec(r("ProductAmount"))))
        End Using
    End Sub

    <Fact>
    Public Sub AVoidedSaleAlsoGetsAVoidDocument()
        Using conn As MySqlConnection = TestDatabase.OpenEmpty()
            Generate(conn, StoreSale(conn, 8))

            Dim docs As DataTable = Query(conn, "Select DocumentTypeID From Document Order By DocumentTypeID")
            ' Status 8 yields sale type 20 and void type 21, the same sale type as the paid case.
            Assert.Equal({20, 21}, docs.AsEnumerable().Select(Function(r) CInt(r(0))))
            ' Four rows means each of the two documents carries both order lines.
            Assert.Equal(4, CountRows(conn, "DocDetail"))
        End Using
    End Sub

    <Fact>
    Public Sub AnotherDocTypeIsItsOwnDocumentTypeWithAVoidPartOfItsPayType()
        Using conn As MySqlConnection = TestDatabase.OpenEmpty()
            ' This maps pay type 1 to sale type 31 and void type 32, which the stored sale's
            ' document type must pick up.
            Execute(conn, "Insert INTO PaymentTypeMaterialDocument(PayTypeID, SaleDocumentTypeID, VoidDocumentTypeID) VALUES (1, 31, 32)")
            Generate(conn, StoreSale(conn, 12, 31))

            Dim docs As DataTable = Query(conn, "Select DocumentTypeID From Document Order By DocumentTypeID")
            Assert.Equal({31, 32}, docs.AsEnumerable().Select(Function(r) CInt(r(0))))
        End Using
    End Sub

    <Fact>
    Public Sub RunningTwiceLeavesOneSetOfDocuments()
        Using conn As MySqlConnection = TestDatabase.OpenEmpty()
            Dim transID As Integer = StoreSale(conn, 2)
            Generate(conn, transID)
            ' A second run must replace, not add: the counts stay at one document with two lines.
            Generate(conn, transID)

            Assert.Equal(1, CountRows(conn, "Document"))
            Assert.Equal(2, CountRows(conn, "DocDetail"))
        End Using
    End Sub

    <Fact>
    Public Sub ATransactionThatDoesNotExistReturnsFalse()
        Using conn As MySqlConnection = TestDatabase.OpenEmpty()
            Dim resultText As String = ""
            ' The converter is called directly because Generate would assert success; the call
            ' returns False and writes no document.
            Assert.False(Converter.GenerateStockDocumentFromSaleForOneTransactionForTest(New CDBUtil, conn, 12345, ComputerID, 4, UpdateDate, resultText))
            Assert.Equal(0, CountRows(conn, "Document"))
        End Using
    End Sub

End Class
