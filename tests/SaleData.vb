Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports WebService_mPOS
Imports Xunit
Imports Converter = POSConvertDataFromMPOS.POSConvertDataFromMPOS

''' <summary>
''' Small terminal uploads for the tests: shop 1, computer 3, one session a day, receipts paid in
''' cash (status 2, DocType 8) and end-day totals that match them.
''' </summary>
Friend Module SaleData

    ''' <summary>
    ''' The builders, the tests' own queries and the converter calls all share these values. SaleDay
    ''' is text because the terminal structures hold dates and times as strings; times such as "
    ''' 09:00:00" are appended to it below.
    ''' </summary>
    Friend Const ShopID As Integer = 1
    Friend Const ComputerID As Integer = 3
    Friend Const SaleDay As String = "2026-12-15"

    ''' <summary>
    ''' Builds one session a day, always with ID 1, open from 08:00 to 20:00 and marked as the
    ''' end-day session. Its UUID is "S-" plus the day, for example "S-2026-12-15", which the
    ''' retrieve test reads back.
    ''' </summary>
    Friend Function NewSession(ByVal day As String) As SaleTable_Session
        Dim session As New SaleTable_Session
        session.iSessionID = 1
        session.iComputerID = ComputerID
        session.iShopID = ShopID
        session.dtOpenSessionDateTime = day & " 08:00:00"
        session.dtCloseSessionDateTime = day & " 20:00:00"
        session.iOpenStaffID = 2
        session.iCloseStaffID = 2
        session.dtSessionDate = day
        session.fOpenSessionAmount = 500
        session.fCloseSessionAmount = 800
        session.iIsEndDaySession = 1
        session.szSessionUUID = "S-" & day
        Return session
    End Function

    ''' <summary>
    ''' A receipt with these order lines, paid in cash with their total.
    ''' </summary>
    Friend Function NewReceipt(ByVal uddid As String, ByVal receiptID As Integer, ByVal day As String, ByVal ParamArray orders() As SaleTable_OrderDetail) As SaleData_SaleTransaction
        ' iTransactionID and iReceiptID both take receiptID, and the receipt number is "R"
        ' followed by it. Session ID 1 matches NewSession.
        Dim trans As New SaleTable_OrderTransaction
        trans.iTransactionID = receiptID
        trans.iComputerID = ComputerID
        trans.iShopID = ShopID
        trans.iOpenStaffID = 2
        trans.dtOpenTime = day & " 09:00:00"
        trans.dtCloseTime = day & " 09:05:00"
        trans.iSaleMode = 1
        trans.iNoCust = 1
        trans.iTransactionStatusID = 2
        trans.iDocType = 8
        trans.iReceiptYear = 2026
        trans.iReceiptMonth = 12
        trans.iReceiptID = receiptID
        trans.szReceiptNo = "R" & receiptID
        trans.dtSaleDate = day
        trans.iSessionID = 1
        trans.szUDID = uddid

        ' The one cash payment sums fRetailPrice of the top-level orders only. Tests that add
        ' comment prices or discounts must set fPayAmount themselves, before calling EndDayUpload.
        Dim payment As New SaleTable_PaymentDetail
        payment.iPayTypeID = 1
        For Each order As SaleTable_OrderDetail In orders
            payment.fPayAmount += order.fRetailPrice
        Next

        Dim sale As New SaleData_SaleTransaction
        sale.xOrderTransaction = trans
        sale.xAryOrderDetail = New List(Of SaleTable_OrderDetail)(orders)
        ' The promotion list starts empty rather than Nothing, so tests can add a discount or
        ' coupon to it directly.
        sale.xAryOrderPromotion = New List(Of SaleTable_OrderPromotion)
        sale.xAryPaymentDetail = New List(Of SaleTable_PaymentDetail) From {payment}
        Return sale
    End Function

    ''' <summary>
    ''' An order line of one unit at the price, without VAT.
    ''' </summary>
    Friend Function NewOrder(ByVal orderID As Integer, ByVal productID As Integer, ByVal price As Decimal) As SaleTable_OrderDetail
        ' Quantity 1 with fPricePerUnit and fRetailPrice both equal to price, so NewOrder(1, 101,
        ' 100) makes a receipt that pays 100.
        Dim order As New SaleTable_OrderDetail
        order.iOrderDetailID = orderID
        order.iProductID = productID
        order.iSaleMode = 1
        order.fQty = 1
        order.fPricePerUnit = price
        order.fRetailPrice = price
        Return order
    End Function

    ''' <summary>
    ''' Only quantity 1 is used. The comment test expects a price of 0 to be stored as a plain
    ''' comment and a price of 5 as a priced line.
    ''' </summary>
    Friend Function NewComment(ByVal orderID As Integer, ByVal commentID As Integer, ByVal price As Decimal) As POSData_CommentInfo
        Dim comment As New POSData_CommentInfo
        comment.iOrderID = orderID
        comment.iCommentID = commentID
        comment.fCommentQty = 1
        comment.fCommentPrice = price
        Return comment
    End Function

    ''' <summary>
    ''' A set child without its own price, so it takes its list price from ProductPrice.
    ''' </summary>
    Friend Function NewSetChild(ByVal orderID As Integer, ByVal productID As Integer) As POSData_ChildOrderSetLinkType7Info
        ' Every child gets iPGroupID 1 and iSetGroupNo 1. fProductQty is 1 and no price is set.
        Dim child As New POSData_ChildOrderSetLinkType7Info
        child.iOrderID = orderID
        child.iPGroupID = 1
        child.iSetGroupNo = 1
        child.iProductID = productID
        child.fProductQty = 1
        Return child
    End Function

    ''' <summary>
    ''' A cash-out of the amount with one line of product 501.
    ''' </summary>
    Friend Function NewCashOut(ByVal uddid As String, ByVal amount As Decimal, ByVal day As String) As SaleData_CashInOutTransaction
        ' The detail price and the transaction total both equal the amount, so the one line covers
        ' the whole cash-out. szUDDID is the value the replace test sends again as C-1.
        Dim detail As New SaleData_CashInOutDetail
        detail.iOrderID = 1
        detail.iProductID = 501
        detail.fCashOutPrice = amount
        detail.iCashOutType = 1

        Dim cashOut As New SaleData_CashInOutTransaction
        cashOut.iTransID = 1
        cashOut.iCompID = ComputerID
        cashOut.iStaffID = 2
        cashOut.szCashOutDate = day
        cashOut.szCashOutDateTime = day & " 10:00:00"
        cashOut.iStatusID = 2
        cashOut.iReceiptYear = 2026
        cashOut.iReceiptMonth = 12
        cashOut.iReceiptID = 1
        cashOut.iMovement = 1
        cashOut.fTotalPrice = amount
        cashOut.iSessionID = 1
        cashOut.szCashOutNote = "change for the till"
        cashOut.szUDDID = uddid
        cashOut.xListCashInOutDetail = New List(Of SaleData_CashInOutDetail) From {detail}
        Return cashOut
    End Function

    ''' <summary>
    ''' A day's end-day upload whose totals match the receipts' payments.
    ''' </summary>
    Friend Function EndDayUpload(ByVal day As String, ByVal ParamArray receipts() As SaleData_SaleTransaction) As POSData_EndDaySaleTransaction
        ' Totals are counted when this is called: one per receipt, plus the sum of every payment.
        ' Receipts paying 100 and 50 give 2 and 150. Payments changed later are not reflected, so
        ' tests set fPayAmount first or edit these totals directly.
        Dim endDay As New SaleTable_SessionEndDay
        endDay.dtSessionDate = day
        endDay.dtEndDayDateTime = day & " 21:00:00"
        For Each receipt As SaleData_SaleTransaction In receipts
            endDay.iTotalQtyReceipt += 1
            For Each payment As SaleTable_PaymentDetail In receipt.xAryPaymentDetail
                endDay.fTotalAmountReceipt += payment.fPayAmount
            Next
        Next

        Dim upload As New POSData_EndDaySaleTransaction
        upload.xArySaleTransaction = New List(Of SaleData_SaleTransaction)(receipts)
        ' Builds the session for the same day. The cash-out list starts empty so tests can add to
        ' it.
        upload.xAryTableSession = New List(Of SaleTable_Session) From {NewSession(day)}
        upload.xTableSessionEndDay = endDay
        upload.xAryCashInOutTransaction = New List(Of SaleData_CashInOutTransaction)
        Return upload
    End Function

    ''' <summary>
    ''' Stores the day through the full end-day upload, without replacing a stored day.
    ''' </summary>
    Friend Sub UploadDay(ByVal conn As MySqlConnection, ByVal upload As POSData_EndDaySaleTransaction)
        Dim resultText As String = ""
        Assert.True(Converter.InsertAllSaleDataInOneDayFromMPOSInToDB(New CDBUtil, conn, upload, ShopID, False, resultText), resultText)
    End Sub

    ''' <summary>
    ''' Always uses SaleDay, with a single session in xTableSession and no end-day totals.
    ''' </summary>
    Friend Function DuringDayUpload(ByVal ParamArray receipts() As SaleData_SaleTransaction) As POSData_SaleTransaction
        Dim upload As New POSData_SaleTransaction
        upload.xArySaleTransaction = New List(Of SaleData_SaleTransaction)(receipts)
        upload.xTableSession = NewSession(SaleDay)
        upload.xAryCashInOutTransaction = New List(Of SaleData_CashInOutTransaction)
        Return upload
    End Function

End Module
