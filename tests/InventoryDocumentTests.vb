Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports WebService_mPOS
Imports Xunit
Imports Converter = POSConvertDataFromMPOS.POSConvertDataFromMPOS

''' <summary>
''' Stock documents uploaded by the terminal. Materials 101 and 102 are counted in pieces
''' (unit 1); unit 2 is a box of 12 pieces. The shop's next document ID is 900.
''' </summary>
Public Class InventoryDocumentTests

    ''' <summary>
    ''' Starts from an empty database and adds the fixture the class summary describes. Unit 2's
    ''' ratio row pairs UnitLargeRatio 1 with UnitSmallRatio 12, which is what turns two boxes into
    ''' 24 pieces below. MaxDocumentID starts shop 1 at 900.
    ''' </summary>
    Private Shared Function OpenWithMaterials() As MySqlConnection
        Dim conn As MySqlConnection = TestDatabase.OpenEmpty()
        Execute(conn, "Insert INTO Materials(MaterialID, MaterialName, UnitSmallID) VALUES (101, 'Flour', 1), (102, 'Sugar', 1)")
        Execute(conn, "Insert INTO UnitLarge(UnitLargeID, UnitLargeName) VALUES (1, 'Piece'), (2, 'Box')")
        Execute(conn, "Insert INTO UnitRatio(UnitLargeID, UnitSmallID, UnitLargeRatio, UnitSmallRatio) VALUES (1, 1, 1, 1), (2, 1, 1, 12)")
        Execute(conn, "Insert INTO MaxDocumentID(ShopID, MaxDocumentID) VALUES (@p0, 900)", ShopID)
        Return conn
    End Function

    ''' <summary>
    ''' The header's year 2026 and month 12 match SaleDay. Staff 4 and the update time of 18:00 on
    ''' SaleDay are the values the status test expects back as ApproveBy, VoidBy and their dates.
    ''' The uddid argument becomes szUDID, which is read back as DocumentUDDID.
    ''' </summary>
    Private Shared Function NewDocument(ByVal uddid As String, ByVal status As Integer, ByVal ParamArray lines() As POSData_DocDetail) As POSData_InventoryDocument
        Dim doc As New POSData_Document
        doc.iShopID = ShopID
        doc.iDocumentTypeID = 10
        doc.iDocumentStatus = status
        doc.szDocumentDate = SaleDay
        doc.iDocumentYear = 2026
        doc.iDocumentMonth = 12
        doc.iDocumentNo = 1
        doc.iUpdateBy = 4
        doc.szUpdateDate = SaleDay & " 18:00:00"
        doc.szUDID = uddid
        Dim inventoryDoc As New POSData_InventoryDocument
        inventoryDoc.xInvDocument = doc
        inventoryDoc.xAryInvDocDetail = New List(Of POSData_DocDetail)(lines)
        Return inventoryDoc
    End Function

    ''' <summary>
    ''' Only product, unit and amount are set; the tests expect the converter to fill UnitName,
    ''' UnitSmallAmount and ProductUnit from the Materials and UnitRatio rows.
    ''' </summary>
    Private Shared Function NewLine(ByVal productID As Integer, ByVal unitID As Integer, ByVal amount As Decimal) As POSData_DocDetail
        Dim line As New POSData_DocDetail
        line.iProductID = productID
        line.iProductUnit = unitID
        line.fProductAmount = amount
        Return line
    End Function

    ''' <summary>
    ''' All documents go in one call, and the converter's resultText becomes the assertion message,
    ''' so a failed upload shows its reason.
    ''' </summary>
    Private Shared Sub Upload(ByVal conn As MySqlConnection, ByVal ParamArray docs() As POSData_InventoryDocument)
        Dim resultText As String = ""
        Assert.True(Converter.InsertInventoryDocumentDataFromMPOSInToDB(New CDBUtil, conn, New List(Of POSData_InventoryDocument)(docs), ShopID, resultText), resultText)
    End Sub

    ''' <summary>
    ''' IDs follow upload order: D-1 takes 900, D-2 901, and the counter is left at 902. Two boxes
    ''' store ProductAmount 2 and UnitSmallAmount 24 (2 × 12). UnitID keeps the box, while
    ''' ProductUnit holds the material's small unit 1.
    ''' </summary>
    <Fact>
    Public Sub NewDocumentsTakeTheShopsNextIDsAndConvertUnits()
        Using conn As MySqlConnection = OpenWithMaterials()
            Upload(conn, NewDocument("D-1", 1, NewLine(101, 2, 2)), NewDocument("D-2", 1, NewLine(102, 1, 5)))

            Dim docs As DataTable = Query(conn, "Select DocumentID, DocumentUDDID From Document Order By DocumentID")
            Assert.Equal({900, 901}, docs.AsEnumerable().Select(Function(r) CInt(r("DocumentID"))))
            Assert.Equal("D-1", CStr(docs.Rows(0)("DocumentUDDID")))
            Dim box As DataRow = Query(conn, "Select * From DocDetail Where DocumentID = 900").Rows(0)
            Assert.Equal(24D, CDec(box("UnitSmallAmount")))
            Assert.Equal(2D, CDec(box("ProductAmount")))
            Assert.Equal("Box", CStr(box("UnitName")))
            Assert.Equal(2, CInt(box("UnitID")))
            Assert.Equal(1, CInt(box("ProductUnit")))
            Assert.Equal(902, CInt(Query(conn, "Select MaxDocumentID From MaxDocumentID Where ShopID = @p0", ShopID).Rows(0)(0)))
        End Using
    End Sub

    ''' <summary>
    ''' The second call sends a new D-2 before a revised D-1. D-1 keeps 900 rather than taking a new
    ''' ID. Its old line is replaced by the two new ones: 3 boxes give 36 pieces, and 1 piece stays
    ''' 1.
    ''' </summary>
    <Fact>
    Public Sub ADocumentSentAgainReplacesTheStoredOneUnderItsOwnID()
        Using conn As MySqlConnection = OpenWithMaterials()
            Upload(conn, NewDocument("D-1", 1, NewLine(101, 2, 2)))
            Upload(conn, NewDocument("D-2", 1, NewLine(102, 1, 5)), NewDocument("D-1", 1, NewLine(101, 2, 3), NewLine(102, 1, 1)))

            Dim docs As DataTable = Query(conn, "Select DocumentID, DocumentUDDID From Document Order By DocumentID")
            Assert.Equal({"D-1", "D-2"}, docs.AsEnumerable().Select(Function(r) CStr(r("DocumentUDDID"))))
            Assert.Equal(900, CInt(docs.Rows(0)("DocumentID")))
            Dim lines As DataTable = Query(conn, "Select UnitSmallAmount From DocDetail Where DocumentID = 900 Order By DocDetailID")
            Assert.Equal({36D, 1D}, lines.AsEnumerable().Select(Function(r) CDec(r(0))))
        End Using
    End Sub

    ''' <summary>
    ''' Material 999 is not in Materials, so its line is not stored. The two remaining lines are
    ''' numbered 1 and 2, not 2 and 3.
    ''' </summary>
    <Fact>
    Public Sub ALineOfAnUnknownMaterialIsDroppedWithoutAGapInLineIDs()
        Using conn As MySqlConnection = OpenWithMaterials()
            Upload(conn, NewDocument("D-1", 1, NewLine(999, 1, 4), NewLine(101, 1, 2), NewLine(102, 1, 3)))

            Dim lines As DataTable = Query(conn, "Select DocDetailID, ProductID From DocDetail Order By DocDetailID")
            Assert.Equal({1, 2}, lines.AsEnumerable().Select(Function(r) CInt(r("DocDetailID"))))
            Assert.Equal({101, 102}, lines.AsEnumerable().Select(Function(r) CInt(r("ProductID"))))
        End Using
    End Sub

    ''' <summary>
    ''' Ordered by DocumentUDDID, rows 0, 1 and 2 are D-1 with status 2, D-2 with status 99 and D-3
    ''' with status 1. Status 2 sets ApproveBy and ApproveDate but leaves VoidBy 0 and CancelDate
    ''' null. Status 99 sets all four, and status 1 sets none.
    ''' </summary>
    <Fact>
    Public Sub StatusTwoIsApprovedAndStatus99IsApprovedAndVoided()
        Using conn As MySqlConnection = OpenWithMaterials()
            Upload(conn, NewDocument("D-1", 2, NewLine(101, 1, 1)), NewDocument("D-2", 99, NewLine(101, 1, 1)), NewDocument("D-3", 1, NewLine(101, 1, 1)))

            Dim docs As DataTable = Query(conn, "Select ApproveBy, ApproveDate, VoidBy, CancelDate From Document Order By DocumentUDDID")
            Dim updateDate As New Date(2026, 12, 15, 18, 0, 0)
            Assert.Equal(4, CInt(docs.Rows(0)("ApproveBy")))
            Assert.Equal(updateDate, CDate(docs.Rows(0)("ApproveDate")))
            Assert.Equal(0, CInt(docs.Rows(0)("VoidBy")))
            Assert.True(IsDBNull(docs.Rows(0)("CancelDate")))
            Assert.Equal(4, CInt(docs.Rows(1)("VoidBy")))
            Assert.Equal(updateDate, CDate(docs.Rows(1)("CancelDate")))
            Assert.Equal(updateDate, CDate(docs.Rows(1)("ApproveDate")))
            Assert.Equal(0, CInt(docs.Rows(2)("ApproveBy")))
            Assert.True(IsDBNull(docs.Rows(2)("ApproveDate")))
        End Using
    End Sub

End Class
