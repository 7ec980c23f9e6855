Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports WebService_mPOS
Imports Xunit
Imports Converter = POSConvertDataFromMPOS.POSConvertDataFromMPOS

''' <summary>
''' The full end-day upload, the end-day upload of unsent receipts and the upload
''' during the day, and the rules they rest on.
''' </summary>
Public Class SaleUploadTests

    ''' <summary>
    ''' Two receipts of 100 and 50 in one session. The test expects one Session row, and an
    ''' end-terminal row with IsEndTerminal 1 and two receipts. It also expects an end-day total of
    ''' 150, one OrderDetail and one PayDetail per receipt, and a summary with EndDayStatus 1.
    ''' </summary>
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

    <Fact>
    Public Sub AnEndDayUploadWithoutSessionsStoresTheEndDayWithTheUploadedTotals()
        Using conn As MySqlConnection = TestDatabase.OpenEmpty()
            Dim upload As POSData_EndDaySaleTransaction = EndDayUpload(SaleDay, NewReceipt("T-1", 1, SaleDay, NewOrder(1, 101, 100)))
            ' The session is cleared after EndDayUpload has computed totals of 1 and 100. The
            ' end-day row must still take those values from xTableSessionEndDay.
            upload.xAryTableSession.Clear()
            UploadDay(conn, upload)

            Dim endDay As DataRow = Query(conn, "Select * From SessionEndDayDetail").Rows(0)
            Assert.Equal(1, CInt(endDay("TotalReceipt")))
            Assert.Equal(100D, CDec(endDay("TotalPayPrice")))
        End Using
    End Sub

    ''' <summary>
    ''' The unsent-receipts call takes the same end-day structure as the full upload. Here it stores
    ''' both receipts, the cash-out with its one detail line, and an end-day row counting two
    ''' receipts.
    ''' </summary>
    <Fact>
    Public Sub EndDayUploadOfUnsentReceiptsStoresReceiptsAndCashOut()
        Using conn As MySqlConnection = TestDatabase.OpenEmpty()
            Dim upload As POSData_EndDaySaleTransaction = EndDayUpload(SaleDay, NewReceipt("T-1", 1, SaleDay, NewOrder(1, 101, 100)), _
                                                                                 NewReceipt("T-2", 2, SaleDay, NewOrder(1, 102, 50)))
            upload.xAryCashInOutTransaction.Add(NewCashOut("C-1", 30, SaleDay))
            Dim resultText As String = ""
            Assert.True(Converter.InsertUnsendTransactionAtEndDayFromMPOSInToDB(New CDBUtil, conn, upload, ShopID, resultText), resultText)

            Assert.Equal(2, CountRows(conn, "OrderTransaction"))
            Assert.Equal(1, CountRows(conn, "CashOutOrderTransaction"))
            Assert.Equal(1, CountRows(conn, "CashOutOrderDetail"))
            Assert.Equal(2, CInt(Query(conn, "Select TotalReceipt From SessionEndDayDetail").Rows(0)(0)))
        End Using
    End Sub

    ''' <summary>
    ''' The during-day call has no end-day totals to check. Its summary row has EndDayStatus 0 and a
    ''' sale total of 100 + 50 = 150.
    ''' </summary>
    <Fact>
    Public Sub UploadDuringTheDayStoresReceiptsAndCashOutAsADayNotEnded()
        Using conn As MySqlConnection = TestDatabase.OpenEmpty()
            Dim upload As POSData_SaleTransaction = DuringDayUpload(NewReceipt("T-1", 1, SaleDay, NewOrder(1, 101, 100)), _
                                                                    NewReceipt("T-2", 2, SaleDay, NewOrder(1, 102, 50)))
            upload.xAryCashInOutTransaction.Add(NewCashOut("C-1", 30, SaleDay))
            Dim resultText As String = ""
            Assert.True(Converter.InsertSaleDataTransactionListFromMPOSInToDB(New CDBUtil, conn, upload, ShopID, resultText), resultText)

            Assert.Equal(1, CountRows(conn, "Session"))
            Assert.Equal(2, CountRows(conn, "OrderTransaction"))
            Assert.Equal(1, CountRows(conn, "CashOutOrderTransaction"))
            Dim summary As DataRow = Query(conn, "Select * From SessionSaleSummaryDetail").Rows(0)
            Assert.Equal(0, CInt(summary("EndDayStatus")))
            Assert.Equal(150D, CDec(summary("TotalSalePrice")))
        End Using
    End Sub

    ''' <summary>
    ''' dtSessionDate is text, so a value that does not parse as a date fails the call with this
    ''' message, and no Session row is written.
    ''' </summary>
    <Fact>
    Public Sub UploadDuringTheDayStopsOnAnUnreadableSessionDate()
        Using conn As MySqlConnection = TestDatabase.OpenEmpty()
            Dim upload As POSData_SaleTransaction = DuringDayUpload(NewReceipt("T-1", 1, SaleDay, NewOrder(1, 101, 100)))
            upload.xTableSession.dtSessionDate = "not a date"
            Dim resultText As String = ""
            Assert.False(Converter.InsertSaleDataTransactionListFromMPOSInToDB(New CDBUtil, conn, upload, ShopID, resultText))
            Assert.StartsWith("Can not convert session date string to date", resultText)
            Assert.Equal(0, CountRows(conn, "Session"))
        End Using
    End Sub

    ''' <summary>
    ''' Both end-day calls compare the upload's totals with its receipts. First an amount of 90 is
    ''' set against a payment of 100; then a count of 2 is set against one receipt. Both failures
    ''' give the same message, which names the price even when only the count differs, and neither
    ''' writes a Session or receipt row.
    ''' </summary>
    <Fact>
    Public Sub EndDayTotalsThatDifferFromTheReceiptsAreRefusedWithNothingWritten()
        Using conn As MySqlConnection = TestDatabase.OpenEmpty()
            Dim upload As POSData_EndDaySaleTransaction = EndDayUpload(SaleDay, NewReceipt("T-1", 1, SaleDay, NewOrder(1, 101, 100)))
            upload.xTableSessionEndDay.fTotalAmountReceipt = 90
            Dim resultText As String = ""
            Assert.False(Converter.InsertAllSaleDataInOneDayFromMPOSInToDB(New CDBUtil, conn, upload, ShopID, False, resultText))
            Assert.Equal("Total price from transaction list does not equal from session end day.", resultText)

            ' A fresh upload, since the first one's amount was edited; this time only the count is
            ' wrong.
            upload = EndDayUpload(SaleDay, NewReceipt("T-1", 1, SaleDay, NewOrder(1, 101, 100)))
            upload.xTableSessionEndDay.iTotalQtyReceipt = 2
            Assert.False(Converter.InsertUnsendTransactionAtEndDayFromMPOSInToDB(New CDBUtil, conn, upload, ShopID, resultText))
            Assert.Equal("Total price from transaction list does not equal from session end day.", resultText)

            Assert.Equal(0, CountRows(conn, "Session"))
            Assert.Equal(0, CountRows(conn, "OrderTransaction"))
        End Using
    End Sub

    ''' <summary>
    ''' The first upload stores and ends the day with T-1. A second upload for the same date with
    ''' False is refused, the message names the date as "15 December 2026", and T-1 stays.
    ''' </summary>
    <Fact>
    Public Sub AStoredDayIsRefusedUnlessRemoveExistSaleDataAndThenReplaced()
        Using conn As MySqlConnection = TestDatabase.OpenEmpty()
            UploadDay(conn, EndDayUpload(SaleDay, NewReceipt("T-1", 1, SaleDay, NewOrder(1, 101, 100))))
            Dim again As POSData_EndDaySaleTransaction = EndDayUpload(SaleDay, NewReceipt("T-3", 3, SaleDay, NewOrder(1, 103, 70)))
            Dim resultText As String = ""

            Assert.False(Converter.InsertAllSaleDataInOneDayFromMPOSInToDB(New CDBUtil, conn, again, ShopID, False, resultText))
            Assert.StartsWith("There is already sale data for 15 December 2026", resultText)
            Assert.Equal("T-1", CStr(Query(conn, "Select TransactionUDDID From OrderTransaction").Rows(0)(0)))

            ' With True the stored day is removed first. Only T-3 and its one order remain, there
            ' is still one Session row, and the end-day total becomes 70.
            Assert.True(Converter.InsertAllSaleDataInOneDayFromMPOSInToDB(New CDBUtil, conn, again, ShopID, True, resultText), resultText)
            Dim receipts As DataTable = Query(conn, "Select TransactionUDDID From OrderTransaction")
            Assert.Equal("T-3", CStr(Assert.Single(receipts.Rows)(0)))
            Assert.Equal(1, CountRows(conn, "OrderDetail"))
            Assert.Equal(1, CountRows(conn, "Session"))
            Assert.Equal(70D, CDec(Query(conn, "Select TotalPayPrice From SessionEndDayDetail").Rows(0)(0)))
            ' The day had been ended, so its old end-terminal totals are logged.
            Assert.Equal(100D, CDec(Query(conn, "Select LastTotalPayPrice From SessionEndTerminal_ReimportLog").Rows(0)(0)))
        End Using
    End Sub

    ''' <summary>
    ''' The receipt is matched by UDDID T-1 and the cash-out by C-1. The second upload's 120 and 40
    ''' replace 100 and 30, and their detail rows are replaced rather than added, so every table
    ''' keeps one row.
    ''' </summary>
    <Fact>
    Public Sub AReceiptAndCashOutSentAgainReplaceTheStoredOnes()
        Using conn As MySqlConnection = TestDatabase.OpenEmpty()
            Dim resultText As String = ""
            Dim first As POSData_SaleTransaction = DuringDayUpload(NewReceipt("T-1", 1, SaleDay, NewOrder(1, 101, 100)))
            first.xAryCashInOutTransaction.Add(NewCashOut("C-1", 30, SaleDay))
            Assert.True(Converter.InsertSaleDataTransactionListFromMPOSInToDB(New CDBUtil, conn, first, ShopID, resultText), resultText)

            Dim again As POSData_SaleTransaction = DuringDayUpload(NewReceipt("T-1", 1, SaleDay, NewOrder(1, 101, 120)))
            again.xAryCashInOutTransaction.Add(NewCashOut("C-1", 40, SaleDay))
            Assert.True(Converter.InsertSaleDataTransactionListFromMPOSInToDB(New CDBUtil, conn, again, ShopID, resultText), resultText)

            Assert.Equal(120D, CDec(Assert.Single(Query(conn, "Select ReceiptPayPrice From OrderTransaction").Rows)(0)))
            Assert.Equal(1, CountRows(conn, "OrderDetail"))
            Assert.Equal(40D, CDec(Assert.Single(Query(conn, "Select TotalCashOutPrice From CashOutOrderTransaction").Rows)(0)))
            Assert.Equal(1, CountRows(conn, "CashOutOrderDetail"))
            Assert.Equal(1, CountRows(conn, "Session"))
        End Using
    End Sub

    ''' <summary>
    ''' End-day totals are checked against the whole day, stored receipts plus uploaded ones, and a
    ''' receipt both stored and uploaded counts once.
    ''' </summary>
    <Fact>
    Public Sub EndDayTotalsCountStoredReceiptsWithUploadedOnesEachUDDIDOnce()
        Using conn As MySqlConnection = TestDatabase.OpenEmpty()
            Dim resultText As String = ""
            Assert.True(Converter.InsertSaleDataTransactionListFromMPOSInToDB(New CDBUtil, conn, DuringDayUpload(NewReceipt("T-1", 1, SaleDay, NewOrder(1, 101, 100))), ShopID, resultText), resultText)

            ' T-1 is stored and sent again, T-2 is new: the day has two receipts worth 150.
            Dim upload As POSData_EndDaySaleTransaction = EndDayUpload(SaleDay, NewReceipt("T-1", 1, SaleDay, NewOrder(1, 101, 100)), _
                                                                                 NewReceipt("T-2", 2, SaleDay, NewOrder(1, 102, 50)))
            Assert.True(Converter.InsertUnsendTransactionAtEndDayFromMPOSInToDB(New CDBUtil, conn, upload, ShopID, resultText), resultText)
            ' T-1 replaces the stored copy rather than adding a second one, so the day has two
            ' receipts.
            Assert.Equal(2, CountRows(conn, "OrderTransaction"))

            ' Only T-3 is sent; the two stored receipts still count.
            upload = EndDayUpload(SaleDay, NewReceipt("T-3", 3, SaleDay, NewOrder(1, 103, 70)))
            ' The totals are set by hand to 3 receipts and 100 + 50 + 70 = 220. EndDayUpload alone
            ' would have given 1 and 70, from T-3 only.
            upload.xTableSessionEndDay.iTotalQtyReceipt = 3
            upload.xTableSessionEndDay.fTotalAmountReceipt = 220
            Assert.True(Converter.InsertUnsendTransactionAtEndDayFromMPOSInToDB(New CDBUtil, conn, upload, ShopID, resultText), resultText)
            Assert.Equal(3, CountRows(conn, "OrderTransaction"))
            ' The second end-day call leaves a single end-day row rather than adding another.
            Assert.Equal(1, CountRows(conn, "SessionEndDayDetail"))
            Assert.Equal(1, CInt(Query(conn, "Select EndDayStatus From SessionSaleSummaryDetail").Rows(0)(0)))
        End Using
    End Sub

    ''' <summary>
    ''' The parent costs 100, and its children have list prices of 10 and 20. Split 10:20, that is
    ''' 33.33 and 66.67, which the test expects stored as 33 and 67. Each link row points back to
    ''' parent order 1 through OrderLinkID, and child 301's order line gets ProductSetType -6.
    ''' </summary>
    <Fact>
    Public Sub ASetItemWithoutOwnPriceSharesTheParentPriceByCommission()
        Using conn As MySqlConnection = TestDatabase.OpenEmpty()
            Execute(conn, "Insert INTO ProductPrice(ProductID, SaleMode, FromDate, ToDate, ProductPrice) VALUES (301, 1, '2026-01-01', '2026-12-31', 10), (302, 1, '2026-01-01', '2026-12-31', 20)")
            Dim parent As SaleTable_OrderDetail = NewOrder(1, 201, 100)
            parent.xListChildOrderSetLinkType7 = New List(Of POSData_ChildOrderSetLinkType7Info) From {NewSetChild(2, 301), NewSetChild(3, 302)}
            UploadDay(conn, EndDayUpload(SaleDay, NewReceipt("T-1", 1, SaleDay, parent)))

            Dim links As DataTable = Query(conn, "Select ProductID, OrderLinkID, CommissionPrice From OrderSpaProductSetLinkDetail Order By ProductID")
            Assert.Equal(2, links.Rows.Count)
            Assert.Equal(33D, CDec(links.Rows(0)("CommissionPrice")))
            Assert.Equal(67D, CDec(links.Rows(1)("CommissionPrice")))
            Assert.Equal(1, CInt(links.Rows(0)("OrderLinkID")))
            Assert.Equal(-6, CInt(Query(conn, "Select ProductSetType From OrderDetail Where ProductID = 301").Rows(0)(0)))
        End Using
    End Sub

    ''' <summary>
    ''' VoucherDetail holds the header CPN with type 5, so the coupon is stored as a voucher payment
    ''' as well as a discount. Receipt and order IDs are both 1, so "CPN/1" does not show which of
    ''' them gives the suffix. The promotion row links voucher 1 and LinkID 5.
    ''' </summary>
    <Fact>
    Public Sub ACouponWhoseHeaderIsInVoucherDetailIsPaidByVoucherAndDiscountsTheOrder()
        Using conn As MySqlConnection = TestDatabase.OpenEmpty()
            Execute(conn, "Insert INTO VoucherDetail(VoucherHeader, VoucherTypeID, ReuseCoupon) VALUES ('CPN', 5, 0)")
            Dim sale As SaleData_SaleTransaction = NewReceipt("T-1", 1, SaleDay, NewOrder(1, 101, 100))
            Dim coupon As New SaleTable_OrderPromotion
            coupon.iOrderDetailID = 1
            coupon.iDiscountTypeID = 4
            coupon.iPromotionID = 9
            coupon.fDiscountPrice = 10
            coupon.fPriceAfterDiscount = 90
            coupon.szCouponHeader = "CPN"
            sale.xAryOrderPromotion.Add(coupon)
            ' The payment is 100 less the coupon's 10. It is set before EndDayUpload so that the
            ' end-day total is also 90.
            sale.xAryPaymentDetail(0).fPayAmount = 90
            UploadDay(conn, EndDayUpload(SaleDay, sale))

            Dim voucher As DataRow = Assert.Single(Query(conn, "Select * From PayByVoucher").Rows)
            Assert.Equal("CPN/1", CStr(voucher("CouponVoucherNo")))
            Assert.Equal(10D, CDec(voucher("UsedAmount")))
            Assert.Equal(5, CInt(voucher("VoucherTypeID")))
            Dim discount As DataRow = Query(conn, "Select CouponDiscount, SalePrice From OrderDiscountDetail").Rows(0)
            Assert.Equal(10D, CDec(discount("CouponDiscount")))
            Assert.Equal(90D, CDec(discount("SalePrice")))
            Dim promotion As DataRow = Query(conn, "Select VoucherID, LinkID From OrderPromotionDiscountDetail").Rows(0)
            Assert.Equal(1, CInt(promotion("VoucherID")))
            Assert.Equal(5, CInt(promotion("LinkID")))
        End Using
    End Sub

    ''' <summary>
    ''' Comment 701 costs 0 and 702 costs 5, both under order 1. The free comment goes to
    ''' OrderCommentDetail only, with no OrderDetail row. The priced one becomes an OrderDetail line
    ''' of 5, linked to order 1 through OrderLinkID.
    ''' </summary>
    <Fact>
    Public Sub CommentsWithAndWithoutPriceAreStoredUnderTheirParentOrder()
        Using conn As MySqlConnection = TestDatabase.OpenEmpty()
            Dim order As SaleTable_OrderDetail = NewOrder(1, 101, 100)
            order.xListCommentInfo = New List(Of POSData_CommentInfo) From {NewComment(2, 701, 0), NewComment(3, 702, 5)}
            Dim sale As SaleData_SaleTransaction = NewReceipt("T-1", 1, SaleDay, order)
            ' The order's 100 plus the priced comment's 5, since NewReceipt sums top-level orders
            ' only.
            sale.xAryPaymentDetail(0).fPayAmount = 105
            UploadDay(conn, EndDayUpload(SaleDay, sale))

            Dim plain As DataRow = Assert.Single(Query(conn, "Select OrderDetailID, CommentID From OrderCommentDetail").Rows)
            Assert.Equal(1, CInt(plain("OrderDetailID")))
            Assert.Equal(701, CInt(plain("CommentID")))
            Dim priced As DataRow = Assert.Single(Query(conn, "Select OrderDetailID, ProductID, OrderLinkID From OrderCommentWithPriceDetail").Rows)
            Assert.Equal(702, CInt(priced("ProductID")))
            Assert.Equal(1, CInt(priced("OrderLinkID")))
            ' OrderDetailID here is the order line made for the priced comment, so its Price must
            ' be the comment's 5.
            Assert.Equal(5D, CDec(Query(conn, "Select Price From OrderDetail Where OrderDetailID = @p0", priced("OrderDetailID")).Rows(0)(0)))
            Assert.Equal(0, CountRows(conn, "OrderDetail Where ProductID = 701"))
        End Using
    End Sub


End Class
