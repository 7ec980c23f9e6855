' Stand-in for the back office's stock-document engine (TransferTransAndGenSaleDoc), not a rebuild
' of it: each product is its own material and an order line's Amount its quantity. Preparation
' fills the computer's temp table MaterialUseInSale<computerID> from stored sale lines; creation
' writes one approved Document (status 2) with a DocDetail line per material; deletion removes
' earlier documents with their lines. Head-or-branch IDs, property lists and the engine's own
' switches are taken as the library passes them and not read.
Imports System.Globalization
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports POSDBSQLFront

Namespace TransferTransAndGenSaleDoc

    Public Class POSTransferTransactionAndGenerateSaleDocument

        Private Const DocumentStatusApproved As Integer = 2

        ' Filters on the joined sale tables ot (transaction) and od (order line). A status list
        ' such as "2,5,8" keeps only those statuses; an empty list keeps all.
        Private Const OneTransactionFilter As String = "ot.TransactionID = @p0 AND ot.ComputerID = @p1 AND " & _
            "(@p2 = '' OR Find_In_Set(ot.TransactionStatusID, @p2) > 0) AND (@p3 = '' OR Find_In_Set(od.OrderStatusID, @p3) > 0)"
        Private Const OneDayFilter As String = "ot.ShopID = @p0 AND ot.SaleDate = @p1 AND ot.DocType = @p2 AND " & _
            "(@p3 = '' OR Find_In_Set(ot.TransactionStatusID, @p3) > 0) AND (@p4 = '' OR Find_In_Set(od.OrderStatusID, @p4) > 0)"

#Region "Prepare"

        Public Shared Sub PrepareDataForCreateSaleDocumentForOneTransactionForSaleDocument(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                                                           ByVal propList As List(Of pRoMiSeProgramProperty.ProgramPropertyFunction.ProgramProperty_Data), _
                                                                                           ByVal transID As Integer, ByVal transComID As Integer, _
                                                                                           ByVal transTable As String, ByVal orderTable As String, _
                                                                                           ByVal posComID As Integer, ByVal unusedFlag As Boolean)
            FillMaterialUse(conn, posComID, transTable, orderTable, OneTransactionFilter, transID, transComID, "", "")
        End Sub

        Public Shared Sub PrepareDataForReCreateSaleMaterialStockDocumentForOneDayOneShopForDocument(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                                                                      ByVal shopID As Integer, ByVal transactionDocType As Integer, _
                                                                                                      ByVal saleDate As Date, ByVal posComID As Integer, _
                                                                                                      ByVal transactionStatusList As String, ByVal orderStatusList As String)
            FillMaterialUse(conn, posComID, "OrderTransaction", "OrderDetail", OneDayFilter, _
                            shopID, saleDate.Date, transactionDocType, NoSpaces(transactionStatusList), NoSpaces(orderStatusList))
        End Sub

        Public Shared Sub PrepareDataForReCreateSaleMaterialStockDocumentFromRedeemForOneDayOneShopForDocument(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                                                                                ByVal shopID As Integer, ByVal transactionDocType As Integer, _
                                                                                                                ByVal saleDate As Date, ByVal posComID As Integer, _
                                                                                                                ByVal transactionStatusList As String)
            PrepareDataForReCreateSaleMaterialStockDocumentForOneDayOneShopForDocument(dbUtil, conn, shopID, transactionDocType, saleDate, posComID, transactionStatusList, "")
        End Sub

        Public Shared Sub DropSaleDocumentTempTable(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal posComID As Integer)
            ParameterSql.Execute(conn, Nothing, "Drop Temporary Table If Exists " & TempTableName(posComID))
        End Sub

#End Region

#Region "Create"

        ''' <summary>
        ''' Writes one document of the given type for the sale with that UDDID, on its shop and sale
        ''' date, from the prepared temp table.
        ''' </summary>
        Public Shared Sub CreateSaleStockMaterialForDocumentFromMPOS(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, _
                                                                     ByVal headOrBranchID As Integer, ByVal transTable As String, _
                                                                     ByVal transactionUDDID As String, ByVal documentTypeID As Integer, _
                                                                     ByVal staffID As Integer, ByVal posComID As Integer, _
                                                                     ByVal unusedFlag As Boolean, ByVal updateDate As String)
            Dim dtSale As DataTable = ParameterSql.Table(conn, trans, "Select ShopID, SaleDate From " & transTable & " Where TransactionUDDID = @p0", transactionUDDID)
            If dtSale.Rows.Count = 0 Then Return
            WriteDocumentFromTempTable(dbUtil, conn, trans, posComID, CInt(dtSale.Rows(0)("ShopID")), CDate(dtSale.Rows(0)("SaleDate")), _
                                       documentTypeID, staffID, transactionUDDID, updateDate)
        End Sub

        ''' <summary>
        ''' Writes one document of the given type for each shop and sale date in the temp table.
        ''' </summary>
        Public Shared Sub CreateSaleStockMaterialForDocument(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, _
                                                             ByVal headOrBranchID As Integer, ByVal tableName As String, _
                                                             ByVal documentTypeID As Integer, ByVal staffID As Integer, ByVal posComID As Integer, _
                                                             ByVal unusedFlag As Boolean, ByVal updateDate As String)
            Dim dtGroup As DataTable = ParameterSql.Table(conn, trans, "Select Distinct ShopID, SaleDate From " & TempTableName(posComID))
            For Each row As DataRow In dtGroup.Rows
                WriteDocumentFromTempTable(dbUtil, conn, trans, posComID, CInt(row("ShopID")), CDate(row("SaleDate")), documentTypeID, staffID, "", updateDate)
            Next
        End Sub

        ''' <summary>
        ''' The void document type that PaymentTypeMaterialDocument gives for the sale's pay type; 0
        ''' when none is set.
        ''' </summary>
        Public Shared Function GetVoidDocumentTypeFromPaymentType(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, _
                                                                  ByVal transID As Integer, ByVal transComID As Integer) As Integer
            Dim dt As DataTable = ParameterSql.Table(conn, trans, "Select ptd.VoidDocumentTypeID From PayDetail pd, PaymentTypeMaterialDocument ptd " & _
                                                     "Where pd.TransactionID = @p0 AND pd.ComputerID = @p1 AND ptd.PayTypeID = pd.PayTypeID " & _
                                                     "Order By pd.PayDetailID", transID, transComID)
            If dt.Rows.Count = 0 Then Return 0
            Return CInt(dt.Rows(0)("VoidDocumentTypeID"))
        End Function

        ''' <summary>
        ''' Writes the void document of one sale (transID and transComID given) or, with both -1, of
        ''' the shop's sales of that day and sale document type, kept by the status lists.
        ''' </summary>
        Public Shared Sub CreateAmountAndPriceMaterialDocDetailFromVoid(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, _
                                                                        ByVal headOrBranchID As Integer, ByVal transID As Integer, ByVal transComID As Integer, _
                                                                        ByVal shopID As Integer, ByVal stockInvID As Integer, ByVal transactionUDDID As String, _
                                                                        ByVal transTable As String, ByVal orderTable As String, _
                                                                        ByVal saleDocType As Integer, ByVal voidDocType As Integer, ByVal saleDate As Date, _
                                                                        ByVal staffID As Integer, ByVal posComID As Integer, _
                                                                        ByVal transactionStatusList As String, ByVal orderStatusList As String, _
                                                                        ByVal updateDate As String)
            Dim sql As String
            Dim dtLine As DataTable
            If transID = -1 Then
                sql = MaterialUseSelect(transTable, orderTable, OneDayFilter)
                dtLine = ParameterSql.Table(conn, trans, sql, shopID, saleDate.Date, saleDocType, NoSpaces(transactionStatusList), NoSpaces(orderStatusList))
            Else
                sql = MaterialUseSelect(transTable, orderTable, OneTransactionFilter)
                dtLine = ParameterSql.Table(conn, trans, sql, transID, transComID, NoSpaces(transactionStatusList), NoSpaces(orderStatusList))
            End If
            WriteDocument(dbUtil, conn, trans, stockInvID, saleDate, voidDocType, staffID, transactionUDDID, updateDate, dtLine)
        End Sub

        Public Shared Sub CreateAmountAndPriceMaterialDocDetailFromVoid(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, _
                                                                        ByVal headOrBranchID As Integer, ByVal transID As Integer, ByVal transComID As Integer, _
                                                                        ByVal shopID As Integer, ByVal stockInvID As Integer, _
                                                                        ByVal transTable As String, ByVal orderTable As String, _
                                                                        ByVal saleDocType As Integer, ByVal voidDocType As Integer, ByVal saleDate As Date, _
                                                                        ByVal staffID As Integer, ByVal posComID As Integer, _
                                                                        ByVal transactionStatusList As String, ByVal orderStatusList As String, _
                                                                        ByVal updateDate As String)
            CreateAmountAndPriceMaterialDocDetailFromVoid(dbUtil, conn, trans, headOrBranchID, transID, transComID, shopID, stockInvID, "", _
                                                          transTable, orderTable, saleDocType, voidDocType, saleDate, staffID, posComID, _
                                                          transactionStatusList, orderStatusList, updateDate)
        End Sub

#End Region

#Region "Delete"

        ''' <summary>
        ''' Removes the documents, with their lines, of that UDDID, sale date and shop.
        ''' </summary>
        Public Shared Sub DeleteSaleMaterialDocumentForCalculateStockFromMPOS(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                                              ByVal transactionUDDID As String, ByVal saleDateSQL As String, ByVal shopID As Integer)
            DeleteDocuments(conn, "d.DocumentUDDID = @p0 AND d.DocumentDate = @p1 AND d.ShopID = @p2", transactionUDDID, SqlLiteralToDate(saleDateSQL), shopID)
        End Sub

        ''' <summary>
        ''' Removes the shop's documents of those types dated from fromDate to toDate.
        ''' </summary>
        Public Shared Sub DeleteSaleMaterialDocumentForRecalculateSaleStock(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                                            ByVal fromDate As Date, ByVal toDate As Date, ByVal shopID As Integer, _
                                                                            ByVal documentTypeList As String)
            DeleteDocuments(conn, "d.ShopID = @p0 AND d.DocumentDate Between @p1 AND @p2 AND Find_In_Set(d.DocumentTypeID, @p3) > 0", _
                            shopID, fromDate.Date, toDate.Date, NoSpaces(documentTypeList))
        End Sub

#End Region

#Region "Shared helpers"

        Private Shared Function TempTableName(ByVal posComID As Integer) As String
            Return "MaterialUseInSale" & posComID
        End Function

        Private Shared Function NoSpaces(ByVal list As String) As String
            If list Is Nothing Then Return ""
            Return list.Replace(" ", "")
        End Function

        ''' <summary>
        ''' A date passed as a quoted SQL literal ('2026-12-15' or '2026-12-15 08:30:00') as a
        ''' parameter value; DBNull when it can not be read.
        ''' </summary>
        Private Shared Function SqlLiteralToDate(ByVal literal As String) As Object
            Dim value As Date
            If literal IsNot Nothing AndAlso Date.TryParse(literal.Trim("'"c), CultureInfo.InvariantCulture, DateTimeStyles.None, value) Then Return value
            Return DBNull.Value
        End Function

        ''' <summary>
        ''' One row per shop, sale date and product of the sale lines the filter keeps, with the
        ''' summed Amount.
        ''' </summary>
        Private Shared Function MaterialUseSelect(ByVal transTable As String, ByVal orderTable As String, ByVal filter As String) As String
            Return "Select ot.ShopID, ot.SaleDate, od.ProductID As MaterialID, Sum(od.Amount) As Amount From " & transTable & " ot, " & orderTable & " od " & _
                   "Where ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & filter & _
                   " Group By ot.ShopID, ot.SaleDate, od.ProductID Order By od.ProductID"
        End Function

        Private Shared Sub FillMaterialUse(ByVal conn As MySqlConnection, ByVal posComID As Integer, ByVal transTable As String, ByVal orderTable As String, _
                                           ByVal filter As String, ByVal ParamArray values() As Object)
            ParameterSql.Execute(conn, Nothing, "Drop Temporary Table If Exists " & TempTableName(posComID))
            ParameterSql.Execute(conn, Nothing, "Create Temporary Table " & TempTableName(posComID) & _
                                 " (ShopID INT, SaleDate DATE, MaterialID INT, Amount DECIMAL(18,4))")
            ParameterSql.Execute(conn, Nothing, "Insert INTO " & TempTableName(posComID) & "(ShopID, SaleDate, MaterialID, Amount) " & _
                                 MaterialUseSelect(transTable, orderTable, filter), values)
        End Sub

        Private Shared Sub WriteDocumentFromTempTable(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, ByVal posComID As Integer, _
                                                      ByVal shopID As Integer, ByVal saleDate As Date, ByVal documentTypeID As Integer, _
                                                      ByVal staffID As Integer, ByVal documentUDDID As String, ByVal updateDate As String)
            Dim dtLine As DataTable = ParameterSql.Table(conn, trans, "Select MaterialID, Sum(Amount) As Amount From " & TempTableName(posComID) & _
                                                         " Where ShopID = @p0 AND SaleDate = @p1 Group By MaterialID Order By MaterialID", shopID, saleDate.Date)
            WriteDocument(dbUtil, conn, trans, shopID, saleDate, documentTypeID, staffID, documentUDDID, updateDate, dtLine)
        End Sub

        ''' <summary>
        ''' Writes an approved document with a line per material row (MaterialID, Amount) under the
        ''' shop's next DocumentID; nothing when there are no rows.
        ''' </summary>
        Private Shared Sub WriteDocument(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal trans As MySqlTransaction, _
                                         ByVal shopID As Integer, ByVal documentDate As Date, ByVal documentTypeID As Integer, _
                                         ByVal staffID As Integer, ByVal documentUDDID As String, ByVal updateDate As String, ByVal dtLine As DataTable)
            If dtLine.Rows.Count = 0 Then Return

            Dim documentID As Integer = POSDocumentIDSQL.GetNewDocumentID(dbUtil, conn, trans, 0, shopID)
            ParameterSql.Execute(conn, trans, "Insert INTO Document(DocumentID, ShopID, ProductLevelID, DocumentTypeID, DocumentYear, DocumentMonth, DocumentDate, " & _
                                 "DocumentStatus, InputBy, UpdateBy, ApproveBy, InsertDate, UpdateDate, ApproveDate, DocumentUDDID) " & _
                                 "VALUES(@p0, @p1, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p7, @p7, @p8, @p8, @p8, @p9)", _
                                 documentID, shopID, documentTypeID, documentDate.Year, documentDate.Month, documentDate.Date, _
                                 DocumentStatusApproved, staffID, SqlLiteralToDate(updateDate), If(documentUDDID, ""))
            For i As Integer = 0 To dtLine.Rows.Count - 1
                ParameterSql.Execute(conn, trans, "Insert INTO DocDetail(DocumentID, ShopID, DocDetailID, ProductID, ProductAmount, UnitSmallAmount) " & _
                                     "VALUES(@p0, @p1, @p2, @p3, @p4, @p4)", documentID, shopID, i + 1, dtLine.Rows(i)("MaterialID"), dtLine.Rows(i)("Amount"))
            Next
            POSDocumentIDSQL.UpdateNextMaxDocumentIDInMaxDocumentID(dbUtil, conn, trans, documentID + 1, shopID, 0)
        End Sub

        Private Shared Sub DeleteDocuments(ByVal conn As MySqlConnection, ByVal filter As String, ByVal ParamArray values() As Object)
            ParameterSql.Execute(conn, Nothing, "Delete dd From DocDetail dd, Document d Where dd.DocumentID = d.DocumentID AND dd.ShopID = d.ShopID AND " & filter, values)
            ParameterSql.Execute(conn, Nothing, "Delete d From Document d Where " & filter, values)
        End Sub

#End Region

    End Class

End Namespace
