Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports WebService_mPOS
Imports Xunit
Imports Converter = POSConvertDataFromMPOS.POSConvertDataFromMPOS

''' <summary>
''' A stored day read back into the terminal's structure.
''' </summary>
Public Class RetrieveSaleTests

    ''' <summary>
    ''' The uploaded day holds every nested part the reader must rebuild: a set child and a priced
    ''' comment under order 1, a discount of 10, a question answer and a cash-out.
    ''' </summary>
    <Fact>
    Public Sub AStoredDayReadsBackWithNestedOrderLines()
        Using conn As MySqlConnection = TestDatabase.OpenEmpty()
            ' The set child carries no price of its own, so product 301 needs a list price valid
            ' on the sale day.
            Execute(conn, "Insert INTO ProductPrice(ProductID, SaleMode, FromDate, ToDate, ProductPrice) VALUES (301, 1, '2026-01-01', '2026-12-31', 10)")
            Dim parent As SaleTable_OrderDetail = NewOrder(1, 201, 100)
            parent.xListChildOrderSetLinkType7 = New List(Of POSData_ChildOrderSetLinkType7Info) From {NewSetChild(2, 301)}
            parent.xListCommentInfo = New List(Of POSData_CommentInfo) From {NewComment(3, 702, 5)}
            Dim sale As SaleData_SaleTransaction = NewReceipt("T-1", 1, SaleDay, parent)
            Dim discount As New SaleTable_OrderPromotion
            discount.iOrderDetailID = 1
            discount.iDiscountTypeID = 1
            discount.fDiscountPrice = 10
            sale.xAryOrderPromotion.Add(discount)
            Dim answer As New Question_AnswerData
            answer.iQuestionID = 7
            answer.iAnsOptionID = 2
            answer.szAnsText = "good"
            sale.xAryQuestion_AnswerData = New List(Of Question_AnswerData) From {answer}
            ' The payment is 100, plus the comment's 5, less the discount's 10, giving 95. It is
            ' set before EndDayUpload, because that helper sums payments into the end-day totals
            ' when it is called.
            sale.xAryPaymentDetail(0).fPayAmount = 95
            Dim upload As POSData_EndDaySaleTransaction = EndDayUpload(SaleDay, sale)
            upload.xAryCashInOutTransaction.Add(NewCashOut("C-1", 30, SaleDay))
            UploadDay(conn, upload)

            Dim day As POSData_EndDaySaleTransaction = Nothing
            Dim resultText As String = ""
            ' The day is passed as a Date, though it was uploaded as the SaleDay string. On
            ' success the result comes back through day; on failure the call returns False with
            ' its reason in resultText.
            Assert.True(Converter.RetrieveSaleAllDataInOneDayFromDBToMPOSStructure(New CDBUtil, conn, ShopID, ComputerID, New Date(2026, 12, 15), day, resultText), resultText)

            ' Each part is checked with Assert.Single, so a part read back twice fails the test
            ' just as a missing one does.
            Assert.Equal("S-2026-12-15", Assert.Single(day.xAryTableSession).szSessionUUID)
            Assert.Equal(95D, day.xTableSessionEndDay.fTotalAmountReceipt)
            Assert.Equal(1, day.xTableSessionEndDay.iTotalQtyReceipt)
            Dim receipt As SaleData_SaleTransaction = Assert.Single(day.xArySaleTransaction)
            Assert.Equal("T-1", receipt.xOrderTransaction.szUDID)
            ' The child and the comment come back nested under their parent order, keeping their
            ' own order IDs 2 and 3, not as separate top-level order lines.
            Dim order As SaleTable_OrderDetail = Assert.Single(receipt.xAryOrderDetail)
            Assert.Equal(1, order.iOrderDetailID)
            Assert.Equal(201, order.iProductID)
            Dim child As POSData_ChildOrderSetLinkType7Info = Assert.Single(order.xListChildOrderSetLinkType7)
            Assert.Equal(2, child.iOrderID)
            Assert.Equal(301, child.iProductID)
            Dim comment As POSData_CommentInfo = Assert.Single(order.xListCommentInfo)
            Assert.Equal(3, comment.iOrderID)
            Assert.Equal(702, comment.iCommentID)
            Assert.Equal(5D, comment.fCommentPrice)
            Assert.Equal(95D, Assert.Single(receipt.xAryPaymentDetail).fPayAmount)
            Assert.Equal(10D, Assert.Single(receipt.xAryOrderPromotion).fDiscountPrice)
            Assert.Equal("good", Assert.Single(receipt.xAryQuestion_AnswerData).szAnsText)
            Dim cashOut As SaleData_CashInOutTransaction = Assert.Single(day.xAryCashInOutTransaction)
            Assert.Equal("C-1", cashOut.szUDDID)
            Assert.Equal(501, Assert.Single(cashOut.xListCashInOutDetail).iProductID)
        End Using
    End Sub

    ''' <summary>
    ''' Two days are stored for the same shop and computer: the 14th with 40 and the 15th with 100.
    ''' No date is passed, yet the read must return the later day, T-1 with a total of 100.
    ''' </summary>
    <Fact>
    Public Sub TheLatestStoredDayReadsBack()
        Using conn As MySqlConnection = TestDatabase.OpenEmpty()
            UploadDay(conn, EndDayUpload("2026-12-14", NewReceipt("T-0", 1, "2026-12-14", NewOrder(1, 101, 40))))
            UploadDay(conn, EndDayUpload(SaleDay, NewReceipt("T-1", 1, SaleDay, NewOrder(1, 101, 100))))

            Dim day As POSData_EndDaySaleTransaction = Nothing
            Dim resultText As String = ""
            Assert.True(Converter.RetrieveLastSaleAllDataInOneDayFromDBToMPOSStructure(New CDBUtil, conn, ShopID, ComputerID, day, resultText), resultText)

            Assert.Equal("T-1", Assert.Single(day.xArySaleTransaction).xOrderTransaction.szUDID)
            Assert.Equal(100D, day.xTableSessionEndDay.fTotalAmountReceipt)
        End Using
    End Sub

    ''' <summary>
    ''' An empty database has no end-day rows for the date, so the read returns False with this
    ''' exact message and leaves day as Nothing.
    ''' </summary>
    <Fact>
    Public Sub ADayWithoutEndRowsHasNoData()
        Using conn As MySqlConnection = TestDatabase.OpenEmpty()
            Dim day As POSData_EndDaySaleTransaction = Nothing
            Dim resultText As String = ""
            Assert.False(Converter.RetrieveSaleAllDataInOneDayFromDBToMPOSStructure(New CDBUtil, conn, ShopID, ComputerID, New Date(2026, 12, 15), day, resultText))
            Assert.Equal("No Data For This Sale", resultText)
            Assert.Null(day)
        End Using
    End Sub

End Class
