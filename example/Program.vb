Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports WebService_mPOS
Imports Converter = POSConvertDataFromMPOS.POSConvertDataFromMPOS

''' <summary>
''' Uploads a small day (one session, two receipts) as a terminal's full end-day upload, then reads
''' it back. The connection string is the first argument, else the setting POS_CONNECTION.
''' </summary>
Module Program

    ''' <summary>
    ''' The sale date shared by the session, both receipts and the end-day record. Times are
    ''' appended to it as text because the upload's dates are strings. The Date given to the
    ''' read-back call must name this same day.
    ''' </summary>
    Private Const Day As String = "2026-12-15"

    ''' <summary>
    ''' Returns 2 when no connection string is found and 1 when the upload or the read-back returns
    ''' False, after printing resultText. It returns 0 once the stored day has been printed.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        ' A first argument always wins, even an empty one. An empty argument then fails the check
        ' below and returns 2, without falling back to POS_CONNECTION.
        Dim connectionString As String = If(args.Length > 0, args(0), Environment.GetEnvironmentVariable("POS_CONNECTION"))
        If String.IsNullOrEmpty(connectionString) Then
            Console.WriteLine("Give a MySQL connection string as the first argument or in POS_CONNECTION.")
            Return 2
        End If

        Dim upload As New POSData_EndDaySaleTransaction
        upload.xAryTableSession = New List(Of SaleTable_Session) From {NewSession()}
        ' Receipt EX-1 sells product 101 for 120 and EX-2 sells product 102 for 80. Together that
        ' is two receipts and 120 + 80 = 200, the totals set on the end-day record below.
        upload.xArySaleTransaction = New List(Of SaleData_SaleTransaction) From {NewReceipt("EX-1", 1, 101, 120), NewReceipt("EX-2", 2, 102, 80)}
        upload.xAryCashInOutTransaction = New List(Of SaleData_CashInOutTransaction)
        upload.xTableSessionEndDay = New SaleTable_SessionEndDay
        upload.xTableSessionEndDay.dtSessionDate = Day
        upload.xTableSessionEndDay.dtEndDayDateTime = Day & " 21:00:00"
        upload.xTableSessionEndDay.iTotalQtyReceipt = 2
        upload.xTableSessionEndDay.fTotalAmountReceipt = 200

        Dim resultText As String = ""
        ' The Using block closes the connection on every return inside it, the failure returns
        ' included.
        Using conn As New MySqlConnection(connectionString)
            conn.Open()
            If Not Converter.InsertAllSaleDataInOneDayFromMPOSInToDB(New CDBUtil, conn, upload, 1, True, resultText) Then
                Console.WriteLine("Upload failed: " & resultText)
                Return 1
            End If

            Dim stored As POSData_EndDaySaleTransaction = Nothing
            ' The values 1 and 3 are the shop ID and computer ID given to the session and receipts
            ' above, and the Date names the same day as Day.
            If Not Converter.RetrieveSaleAllDataInOneDayFromDBToMPOSStructure(New CDBUtil, conn, 1, 3, New Date(2026, 12, 15), stored, resultText) Then
                Console.WriteLine("Read back failed: " & resultText)
                Return 1
            End If

            For Each session As SaleTable_Session In stored.xAryTableSession
                Console.WriteLine("Session " & session.iSessionID & " of computer " & session.iComputerID & ", opened " & session.dtOpenSessionDateTime)
            Next
            ' If the stored receipt keeps its single order line and payment, EX-1 prints "1 order
            ' line(s), paid 120". Sum adds every payment line of the receipt.
            For Each receipt As SaleData_SaleTransaction In stored.xArySaleTransaction
                Console.WriteLine("Receipt " & receipt.xOrderTransaction.szReceiptNo & " (" & receipt.xOrderTransaction.szUDID & "): " & _
                                  receipt.xAryOrderDetail.Count & " order line(s), paid " & receipt.xAryPaymentDetail.Sum(Function(p) p.fPayAmount))
            Next
            Console.WriteLine("End day " & stored.xTableSessionEndDay.dtSessionDate & ": " & stored.xTableSessionEndDay.iTotalQtyReceipt & _
                              " receipts, " & stored.xTableSessionEndDay.fTotalAmountReceipt & " in total")
        End Using
        Return 0
    End Function

    ''' <summary>
    ''' Session 1 of computer 3 in shop 1, flagged as the end-day session. Each receipt refers back
    ''' to it through iSessionID 1 and the same computer and shop IDs.
    ''' </summary>
    Private Function NewSession() As SaleTable_Session
        Dim session As New SaleTable_Session
        session.iSessionID = 1
        session.iComputerID = 3
        session.iShopID = 1
        session.dtOpenSessionDateTime = Day & " 08:00:00"
        session.dtCloseSessionDateTime = Day & " 20:00:00"
        session.dtSessionDate = Day
        session.iIsEndDaySession = 1
        session.szSessionUUID = "EX-SESSION"
        Return session
    End Function

    ''' <summary>
    ''' A paid receipt with one order line of the product, paid in cash.
    ''' </summary>
    Private Function NewReceipt(ByVal uddid As String, ByVal receiptID As Integer, ByVal productID As Integer, ByVal price As Decimal) As SaleData_SaleTransaction
        ' The receipt's open and close times fall inside the session's hours. szReceiptNo becomes
        ' "EX1" or "EX2", and iTransactionID is left at 0.
        Dim trans As New SaleTable_OrderTransaction
        trans.iComputerID = 3
        trans.iShopID = 1
        trans.dtOpenTime = Day & " 09:00:00"
        trans.dtCloseTime = Day & " 09:05:00"
        trans.iSaleMode = 1
        trans.iTransactionStatusID = 2
        trans.iDocType = 8
        trans.iReceiptID = receiptID
        trans.szReceiptNo = "EX" & receiptID
        trans.dtSaleDate = Day
        trans.iSessionID = 1
        trans.szUDID = uddid

        Dim order As New SaleTable_OrderDetail
        order.iOrderDetailID = 1
        order.iProductID = productID
        order.fQty = 1
        order.fPricePerUnit = price
        order.fRetailPrice = price

        ' The single payment equals the price, so each receipt is paid in full.
        Dim payment As New SaleTable_PaymentDetail
        payment.iPayTypeID = 1
        payment.fPayAmount = price

        ' xAryQuestion_AnswerData is left Nothing, while the other three lists are set.
        Dim sale As New SaleData_SaleTransaction
        sale.xOrderTransaction = trans
        sale.xAryOrderDetail = New List(Of SaleTable_OrderDetail) From {order}
        sale.xAryOrderPromotion = New List(Of SaleTable_OrderPromotion)
        sale.xAryPaymentDetail = New List(Of SaleTable_PaymentDetail) From {payment}
        Return sale
    End Function

End Module
