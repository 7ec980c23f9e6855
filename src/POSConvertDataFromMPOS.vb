' Moves sale, cash-out and inventory data uploaded by mobile terminals into the POS MySQL
' database, and reads a day's sales back out in the terminal's structure. The three public sale
' entry points differ only in the import mode they pass to InsertSaleDataFromMPOSInToDB. That
' routine checks receipt totals, converts the upload into in-memory session, transaction and
' cash-out lists, then deletes the rows being replaced and bulk-inserts the new ones inside one
' serializable transaction. Conversion numbers transactions and orders from 1, and the insert step
' rebases them onto IDs reserved from the database, so conversion must finish before any insert
' string is built. Inventory documents follow the same convert-then-batch-insert path with their
' own ID reservation, and the stock-document routines rebuild material documents from stored sales
' in separate short transactions.
Imports System.Text
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient

Public Class POSConvertDataFromMPOS

    ''' <summary>
    ''' Selects how InsertSaleDataFromMPOSInToDB treats data already stored for the day.
    ''' AllSaleAtEndDay replaces the whole day and refuses when the day exists and replacement is
    ''' not allowed. OnlyUnSendAtEndDay deletes the end-day rows and only the transactions and
    ''' cash-outs being resent. TransactionBetweenDay deletes only resent transactions and
    ''' cash-outs, and writes session or end-day rows only when they are missing. Both end-day modes
    ''' validate receipt totals first; the between-day mode does not.
    ''' </summary>
    Private Enum TransferSaleDataFromMPOSType
        AllSaleAtEndDay = 0
        OnlyUnSendAtEndDay = 1

        TransactionBetweenDay = 2
    End Enum

    Private Shared SALESUMMARY_ENDDAYSTATUS_NOENDDAY As Integer = -1
    Private Shared SALESUMMARY_ENDDAYSTATUS_NOTENDDAY As Integer = 0
    Private Shared SALESUMMARY_ENDDAYSTATUS_NORMAL As Integer = 1
    Private Shared SALESUMMARY_ENDDAYSTATUS_DIFFAMOUNT As Integer = 2

    ''' <summary>
    ''' Status codes that CalculateAndInsertSessionSaleSummary stores with a day's summary: no
    ''' end-day row found, end-day row present but not ended, ended with matching totals, or ended
    ''' with totals that differ from the recalculated ones.
    ''' </summary>
    Private Shared ENDDAYSTATUS_NOENDDAYDATA As Integer = -1
    Private Shared ENDDAYSTATUS_NOTENDDAY As Integer = 0
    Private Shared ENDDAYSTATUS_ENDDAYSUCESS As Integer = 1
    Private Shared ENDDAYSTATUS_DIFFAMOUNT As Integer = 2


    ' ================== Insert Sale Data From MPOS To Database =================
    Public Shared Function InsertAllSaleDataInOneDayFromMPOSInToDB(ByVal dbUtil As CDBUtil, _
                                                                   ByVal conn As MySqlConnection, _
                                                                   ByVal allSaleDataFromMPOS As WebService_mPOS.POSData_EndDaySaleTransaction, _
                                                                   ByVal shopID As Integer, _
                                                                   ByVal removeExistSaleData As Boolean, _
                                                                   ByRef resultText As String) As Boolean

        ' Whole-day import: the end-day record and every list from the upload are passed through
        ' unchanged, and the caller decides whether an already stored day may be replaced. When
        ' removeExistSaleData is False and the day exists, the import stops with a message and
        ' nothing is written.
        Return InsertSaleDataFromMPOSInToDB(dbUtil, conn, _
                                            allSaleDataFromMPOS.xArySaleTransaction, _
                                            allSaleDataFromMPOS.xAryTableSession, _
                                            allSaleDataFromMPOS.xTableSessionEndDay, allSaleDataFromMPOS.xAryCashInOutTransaction, _
                                            shopID, removeExistSaleData, _
                                            TransferSaleDataFromMPOSType.AllSaleAtEndDay, _
                                            resultText)


    End Function

    ''' <summary>
    ''' Unsent-transaction import at end of day. The receipt check counts the uploaded transactions
    ''' together with the day's stored ones, so the end-day totals must cover both; a stored row
    ''' sharing a UDDID with an uploaded transaction is counted once, from the upload.
    ''' </summary>
    Public Shared Function InsertUnsendTransactionAtEndDayFromMPOSInToDB(ByVal dbUtil As CDBUtil, _
                                                                         ByVal conn As MySqlConnection, _
                                                                         ByVal saleDataFromMPOS As WebService_mPOS.POSData_EndDaySaleTransaction, _
                                                                         ByVal shopID As Integer, _
                                                                         ByRef resultText As String) As Boolean

        Return InsertSaleDataFromMPOSInToDB(dbUtil, conn, _
                                            saleDataFromMPOS.xArySaleTransaction, _
                                            saleDataFromMPOS.xAryTableSession, _
                                            saleDataFromMPOS.xTableSessionEndDay, saleDataFromMPOS.xAryCashInOutTransaction, _
                                            shopID, True, _
                                            TransferSaleDataFromMPOSType.OnlyUnSendAtEndDay, _
                                            resultText)
    End Function

    ''' <summary>
    ''' Imports one session's transactions during the day. No end-day record arrives with this
    ''' upload, so one is built from the session, and the session is wrapped in a one-item list to
    ''' fit the shared routine's signature.
    ''' </summary>
    Public Shared Function InsertSaleDataTransactionListFromMPOSInToDB(ByVal dbUtil As CDBUtil, _
                                                                       ByVal conn As MySqlConnection, _
                                                                       ByVal saleDataFromMPOS As WebService_mPOS.POSData_SaleTransaction, _
                                                                       ByVal shopID As Integer, _
                                                                       ByRef resultText As String) As Boolean

        ' The built end-day record carries only the session date, a minimum end-day time and zero
        ' totals; this mode passes it on to the shared routine as it is.
        Dim sessionEndDayDataFromMPOS As New WebService_mPOS.SaleTable_SessionEndDay
        Dim sessionDataFromMPOSList As New List(Of WebService_mPOS.SaleTable_Session)
        sessionDataFromMPOSList.Add(saleDataFromMPOS.xTableSession)

        sessionEndDayDataFromMPOS.dtEndDayDateTime = CStr(Date.MinValue)
        ' The sale date comes from the session; if it cannot be read, the shared routine stops
        ' before writing anything.
        sessionEndDayDataFromMPOS.dtSessionDate = saleDataFromMPOS.xTableSession.dtSessionDate
        ' The zero totals are not checked against anything in this mode, because the receipt-count
        ' check runs only for the two end-day modes.
        sessionEndDayDataFromMPOS.fTotalAmountReceipt = 0
        sessionEndDayDataFromMPOS.iTotalQtyReceipt = 0

        Return InsertSaleDataFromMPOSInToDB(dbUtil, conn, _
                                            saleDataFromMPOS.xArySaleTransaction, _
                                            sessionDataFromMPOSList, _
                                            sessionEndDayDataFromMPOS, saleDataFromMPOS.xAryCashInOutTransaction, _
                                            shopID, True, _
                                            TransferSaleDataFromMPOSType.TransactionBetweenDay, _
                                            resultText)
    End Function

#Region "Insert Sale Data To POS Database"
    ''' <summary>
    ''' Shared import routine. Order of work: read table-existence flags, derive shop, terminal and
    ''' sale date from the session data, pick deletion and session-insert behaviour per mode,
    ''' convert the upload into POS lists, reserve transaction IDs, then in one transaction delete
    ''' replaced rows, write session data and batch-insert every transaction and cash-out. After
    ''' commit the session sale summary is recalculated in its own transaction. Returns False with
    ''' resultText set on any refusal or failure; on success resultText is emptied.
    ''' </summary>
    Private Shared Function InsertSaleDataFromMPOSInToDB(ByVal dbUtil As CDBUtil, _
                                                         ByVal conn As MySqlConnection, _
                                                         ByVal saleTransactionDataFromMPOS As List(Of WebService_mPOS.SaleData_SaleTransaction), _
                                                         ByVal sessionDataFromMPOS As List(Of WebService_mPOS.SaleTable_Session), _
                                                         ByVal sessionEndDayDataFromMPOS As WebService_mPOS.SaleTable_SessionEndDay, _
                                                         ByVal cashOutTransactionFromMPOS As List(Of WebService_mPOS.SaleData_CashInOutTransaction), _
                                                         ByVal shopID As Integer, _
                                                         ByVal removeExistSaleData As Boolean, _
                                                         ByVal sendSaleFromMPOSType As TransferSaleDataFromMPOSType, _
                                                         ByRef resultText As String) As Boolean

        'Check Exist Sale Summary
        Dim isSessionSaleSummaryDetailExist As Boolean = ConvertDataMySQL.IsSessionSaleSummaryDetailExist(dbUtil, conn)

        'Check Session End Terminal Table
        Dim isTableSessionEndTerminalReImportLogExist As Boolean
        ' These existence flags decide later whether end-terminal data is cleared, and whether a
        ' re-import log row is written when old data is cleared.
        Dim isTableSessionEndTerminalExist As Boolean = ConvertDataMySQL.IsTableSessionEndTerminalExist(dbUtil, conn, isTableSessionEndTerminalReImportLogExist)

        ' ****** Set Default Data ******
        Dim sessionSaleSummaryList As New List(Of DataFromMPOS_SessionInfo)
        Dim transactionSaleList As New List(Of DataFromMPOS_OrderTransactionInfo)
        Dim cashOutTransactionList As New List(Of DataFromMPOS_CashOutTransactionInfo)

        ' 20110422 : Add Cash Movement To Do Cash Out

        If cashOutTransactionFromMPOS Is Nothing Then
            ' A missing cash-out list becomes an empty one, so the existence lookup, conversion
            ' and insert loop below can iterate it without checking for Nothing.
            cashOutTransactionFromMPOS = New List(Of WebService_mPOS.SaleData_CashInOutTransaction)
        End If

        ' The shop ID passed in is replaced by the first uploaded session's shop ID whenever at
        ' least one session exists; with no sessions the caller's value stays. Every later lookup,
        ' delete and insert in this import uses the resulting value.
        If sessionDataFromMPOS.Count <> 0 Then
            shopID = sessionDataFromMPOS(0).iShopID
        End If

        ' The day being imported is taken from the end-day record, not from individual
        ' transactions. For the between-day entry point that record's date was copied from the
        ' session, so both paths end up with a session date here.
        Dim saleDate As Date = ReturnDateTimeFromString(sessionEndDayDataFromMPOS.dtSessionDate)


        If saleDate = Date.MinValue Then
            resultText = "Can not convert session date string to date (dtSessionDate = " & sessionEndDayDataFromMPOS.dtSessionDate & ")."
            Return False
        End If

        ' MySQL-formatted day used for the end-day existence check; later calls format saleDate
        ' again themselves.
        Dim saleDateString As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate)
        Dim stepCheck As String = "Check Session End Day Exist"
        ' The terminal ID comes from the first session and stays 0 when no session was uploaded.
        ' It selects the end-day row checked below and the transaction ID sequence reserved later.
        Dim computerID As Integer = 0
        If sessionDataFromMPOS.Count <> 0 Then
            computerID = sessionDataFromMPOS(0).iComputerID
        End If

        'Check Session End Day
        Dim isSessionExist As Boolean = False
        Dim wasEndDay As Boolean = False
        ' Besides its return value, this is the only call that can change isSessionExist and
        ' wasEndDay, both initialised to False above and read later. wasEndDay decides whether a
        ' re-import log row is written before old data is removed; isSessionExist decides, in the
        ' between-day mode, whether a session row is written.
        Dim isSessionEndDayExist As Boolean = ConvertDataMySQL.IsSessionEndDayExist(dbUtil, conn, _
                                                                                    saleDateString, _
                                                                                    shopID, computerID, _
                                                                                    isTableSessionEndTerminalExist, _
                                                                                    isSessionExist, _
                                                                                    wasEndDay)


        Dim currentTransactionID As Integer

        Dim insertManyQuery As StringBuilder
        Dim insertPayDetailQuery As StringBuilder
        Dim insertOrderDetailQuery As StringBuilder
        Dim insertOrderDiscountDetailQuery As StringBuilder
        Dim insertOrderPromotionQuery As StringBuilder
        Dim insertPayByVoucherQuery As StringBuilder
        Dim insertOrderDetailLinkQuery As StringBuilder
        Dim insertOrderDetailLinkWithPriceQuery As StringBuilder
        Dim insertOrderCommentDetailQuery As StringBuilder
        Dim insertOrderCommentWithPriceQuery As StringBuilder
        Dim insertQuestionAnswerQuery As StringBuilder

        Dim insertCashOutTransactionQuery As StringBuilder
        Dim insertCashOutDetailQuery As StringBuilder


        Dim insertOther As String
        Dim currentCount As Integer

        Dim dtExistTransaction As DataTable
        Dim dtExistCashOutTransaction As DataTable
        Dim dtTransField As DataTable

        Dim errorText As String

        ' Only the whole-day branch can set this; it gates the full clear of the day inside the
        ' transaction.
        Dim isRemoveOldSaleData As Boolean = False
        Dim isInsertNewSessionEndData As Boolean
        Dim isInsertNewSessionData As Boolean
        ' Mode-specific preparation. Each branch either returns False with resultText set, or
        ' leaves both existing-row tables and both session insert flags assigned for the
        ' transaction below.
        Select Case sendSaleFromMPOSType
            Case TransferSaleDataFromMPOSType.AllSaleAtEndDay

                ' The upload's receipt count and pay total must equal the end-day record before
                ' anything is touched; a mismatch returns False with the check's message.
                If Not CheckValidMPOSReceiptCountAndPayPriceForSessionEndDayDetail(dbUtil, conn, _
                                                                                   saleTransactionDataFromMPOS, _
                                                                                   sessionEndDayDataFromMPOS, _
                                                                                   saleDate, _
                                                                                   shopID, computerID, _
                                                                                   sendSaleFromMPOSType, _
                                                                                   resultText) = True Then
                    Return False
                End If

                isRemoveOldSaleData = False
                ' Check Exist Data And Ready To Remove Old Data
                If isSessionEndDayExist = True Then
                    ' An already stored day is replaced only when the caller allows it; otherwise
                    ' the import is refused, so a resend of the same day cannot double the day's
                    ' sales.
                    If removeExistSaleData = True Then
                        isRemoveOldSaleData = True
                    Else
                        ' The message formats the raw session date string through CDate,
                        ' separately from the parsed saleDate above.
                        resultText = "There is already sale data for " & Format(CDate(sessionEndDayDataFromMPOS.dtSessionDate), "dd MMMM yyyy") & _
                                     " of this shop."
                        Return False
                    End If
                End If

                ' The whole day is cleared by ClearSaleAndSessionDateInDB below, so individual
                ' transactions and cash-outs need no lookup for deletion.
                dtExistTransaction = New DataTable
                dtExistCashOutTransaction = New DataTable

                ' Whole-day and unsent modes always write the session and end-day rows again; only
                ' the between-day branch below decides per flag.
                isInsertNewSessionEndData = True
                isInsertNewSessionData = True


            Case TransferSaleDataFromMPOSType.OnlyUnSendAtEndDay

                ' Same total check as the whole-day mode, but here it also counts the day's stored
                ' transactions, so the end-day record must describe the whole day, not only the
                ' unsent part.
                If Not CheckValidMPOSReceiptCountAndPayPriceForSessionEndDayDetail(dbUtil, conn, _
                                                                                   saleTransactionDataFromMPOS, _
                                                                                   sessionEndDayDataFromMPOS, _
                                                                                   saleDate, _
                                                                                   shopID, computerID, _
                                                                                   sendSaleFromMPOSType, _
                                                                                   resultText) = True Then
                    Return False
                End If

                stepCheck = "Get Exist Transaction Data From Transaction List"
                ' Rows already stored under the uploaded UDDIDs are deleted below and
                ' then inserted again. Resending a transaction therefore replaces it instead of
                ' duplicating it.
                dtExistTransaction = ConvertDataMySQL.GetExistTransactionFromMPOSTransaction(dbUtil, conn, saleTransactionDataFromMPOS, shopID)
                ' Cash-outs already stored under the uploaded identifiers are looked up the same
                ' way, so they are replaced rather than duplicated.
                dtExistCashOutTransaction = ConvertDataMySQL.GetExistCashOutTransactionFromMPOSTransaction(dbUtil, conn, cashOutTransactionFromMPOS, shopID)

                isInsertNewSessionEndData = True
                isInsertNewSessionData = True


            ' Between-day mode. No totals are checked; resent transactions and cash-outs are
            ' looked up for replacement, and session rows are written only when missing.
            Case Else
                stepCheck = "Get Exist Transaction Data From Transaction List"
                dtExistTransaction = ConvertDataMySQL.GetExistTransactionFromMPOSTransaction(dbUtil, conn, saleTransactionDataFromMPOS, shopID)
                dtExistCashOutTransaction = ConvertDataMySQL.GetExistCashOutTransactionFromMPOSTransaction(dbUtil, conn, cashOutTransactionFromMPOS, shopID)

                ' An existing end-day row is left untouched; a new one is written only for the
                ' first upload of the day.
                If isSessionEndDayExist = True Then
                    isInsertNewSessionEndData = False
                Else
                    isInsertNewSessionEndData = True
                End If

                ' Likewise an existing session row stays as it is, so later between-day uploads
                ' for the same session add only transactions.
                If isSessionExist = True Then
                    isInsertNewSessionData = False
                Else
                    isInsertNewSessionData = True
                End If

        End Select

        stepCheck = "Convert Data From MPOS List To POS Transaction/ Session List"
        ' Conversion reads the database (discount priority, existing sessions, prices, vouchers)
        ' but writes no sale data, so a failure here returns before any ID is reserved or any row
        ' deleted.
        If ConvertSaleDataFromMPOSToTransactionAndSessionList(dbUtil, conn, _
                                                              saleDate, shopID, _
                                                              saleTransactionDataFromMPOS, _
                                                              sessionDataFromMPOS, _
                                                              cashOutTransactionFromMPOS, _
                                                              sessionSaleSummaryList, _
                                                              transactionSaleList, _
                                                              cashOutTransactionList, _
                                                              resultText) = False Then
            Return False
        End If

        ' One StringBuilder per target table collects comma-terminated value tuples that the loops
        ' below flush in batches. The two cash-out builders are created here and reset only by the
        ' cash-out loop.
        insertManyQuery = New StringBuilder

        insertPayDetailQuery = New StringBuilder
        insertOrderDetailQuery = New StringBuilder
        insertOrderDiscountDetailQuery = New StringBuilder
        insertOrderPromotionQuery = New StringBuilder
        insertPayByVoucherQuery = New StringBuilder
        insertOrderDetailLinkQuery = New StringBuilder
        insertOrderDetailLinkWithPriceQuery = New StringBuilder
        insertOrderCommentDetailQuery = New StringBuilder
        insertOrderCommentWithPriceQuery = New StringBuilder
        insertQuestionAnswerQuery = New StringBuilder
        insertCashOutTransactionQuery = New StringBuilder
        insertCashOutDetailQuery = New StringBuilder

        ' The same field table is handed to both StringForOrderTransaction and
        ' InsertGroupOfOrderTransaction, so the tuple builder and the group insert are driven by
        ' one source.
        dtTransField = ConvertDataMySQL.GetTransactionFieldData(dbUtil, conn)

        ' Server time, not local time, stamps every inserted row, the re-import log row and the
        ' session summary written by this import.
        Dim currentDateTime As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(dbUtil, conn))

        ' Reserves a block of transaction IDs for this terminal before the transaction starts: the
        ' returned ID is the first of the block and the stored maximum is moved past it. Example:
        ' a start of 500 with three transactions gives IDs 500 to 502 and a stored value of 503.
        currentTransactionID = POSDBSQLFront.POSManageTransaction.GetNewTransactionID(dbUtil, conn, computerID)
        POSDBSQLFront.POSManageTransaction.UpdateTransactionIDInMaxTransactionNo(dbUtil, conn, computerID, currentTransactionID + transactionSaleList.Count)

        ' -------------------- Interest Part For Convert And Insert Data To POS DB ------------------------

        ' Insert Or Update Data
        stepCheck = "Insert Data To Database"
        ' Serializable isolation. Every delete and insert below runs in this transaction, so any
        ' exception undoes the whole import except the ID reservation above.
        Dim transConn As MySqlTransaction = conn.BeginTransaction(IsolationLevel.Serializable)

        Try
            ' First Clear Sale Data
            Select Case sendSaleFromMPOSType

                ' Whole-day mode clears the day only when an existing day was found and
                ' replacement was allowed; a first import of the day deletes nothing.
                Case TransferSaleDataFromMPOSType.AllSaleAtEndDay

                    If isRemoveOldSaleData = True Then
                        ' A re-import log row is written only when the log table exists and the
                        ' stored day had been ended, and it is written before the clear so it
                        ' describes the day being replaced.
                        If isTableSessionEndTerminalReImportLogExist And wasEndDay Then
                            ConvertDataMySQL.InsertSessionEndTerminalReImportLog(dbUtil, conn, transConn, shopID, computerID, sessionEndDayDataFromMPOS, currentDateTime)
                        End If

                        ' Removes the stored sales and session data for this day, shop and
                        ' terminal, including end-terminal rows when that table exists.
                        ConvertDataMySQL.ClearSaleAndSessionDateInDB(dbUtil, conn, transConn, pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate), shopID, computerID, isTableSessionEndTerminalExist)
                    End If


                ' Unsent mode always removes the stored end-day and end-terminal rows so the new
                ' end-day data can be written, then removes only the transactions and cash-outs
                ' that are being resent.
                Case TransferSaleDataFromMPOSType.OnlyUnSendAtEndDay
                    If isTableSessionEndTerminalReImportLogExist And wasEndDay Then
                        ConvertDataMySQL.InsertSessionEndTerminalReImportLog(dbUtil, conn, transConn, shopID, computerID, sessionEndDayDataFromMPOS, currentDateTime)
                    End If

                    ConvertDataMySQL.DeleteSessionEndDayAndEndTerminal(dbUtil, conn, transConn, pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate), shopID, computerID, isTableSessionEndTerminalExist)
                    ConvertDataMySQL.ClearSaleTransactionDataInDB(dbUtil, conn, transConn, dtExistTransaction)
                    ConvertDataMySQL.ClearCashOutTransactionDataInDB(dbUtil, conn, transConn, dtExistCashOutTransaction)

                ' Between-day mode leaves session and end-day rows alone and removes only resent
                ' transactions and cash-outs.
                Case Else
                    ConvertDataMySQL.ClearSaleTransactionDataInDB(dbUtil, conn, transConn, dtExistTransaction)
                    ConvertDataMySQL.ClearCashOutTransactionDataInDB(dbUtil, conn, transConn, dtExistCashOutTransaction)

            End Select


            ' Clear Exist Data And Insert New Session
            ConvertDataMySQL.InsertNewSessionAndSessionEndDayData(dbUtil, conn, transConn, shopID, _
                                                                  sessionSaleSummaryList, _
                                                                  sessionDataFromMPOS, _
                                                                  sessionEndDayDataFromMPOS, _
                                                                  isTableSessionEndTerminalExist, _
                                                                  isInsertNewSessionData, _
                                                                  isInsertNewSessionEndData, _
                                                                  currentDateTime, transactionSaleList, cashOutTransactionList)


            'Insert Transaction Data
            For icount As Integer = 0 To transactionSaleList.Count
                ' The loop runs Count + 1 times. Pass 0 never flushes, a middle pass flushes once
                ' more than 1000 order rows are pending, and the extra last pass flushes what
                ' remains and then exits before reading the list. Example: with 3 transactions,
                ' passes 0 to 2 append tuples and pass 3 inserts them. With no transactions only
                ' the final flush runs, and it inserts nothing because every builder is empty.
                Dim performInsert As Boolean
                If icount = 0 Then
                    performInsert = False
                ElseIf icount = transactionSaleList.Count Then
                    performInsert = True
                ElseIf currentCount > 1000 Then
                    performInsert = True
                Else
                    performInsert = False
                End If

                ' Flush order writes the transaction rows first, then payments, order details and
                ' the other child tables of the same batch.
                If performInsert = True Then

                    stepCheck = "Insert OrderTransaction To Database"
                    ' Each tuple was appended with a trailing ", "; Mid keeps everything but those
                    ' last two characters, and an empty builder is skipped so no empty insert is
                    ' sent.
                    insertOther = insertManyQuery.ToString
                    If insertOther <> "" Then
                        insertOther = Mid(insertOther, 1, Len(insertOther) - 2)
                        ConvertDataMySQL.InsertGroupOfOrderTransaction(dbUtil, conn, transConn, dtTransField, insertOther)
                    End If

                    stepCheck = "Insert Payment To Database"
                    insertOther = insertPayDetailQuery.ToString
                    If insertOther <> "" Then
                        insertOther = Mid(insertOther, 1, Len(insertOther) - 2)
                        ConvertDataMySQL.InsertGroupOfPayDetail(dbUtil, conn, transConn, insertOther)
                    End If

                    stepCheck = "Insert OrderDetail To Database"
                    insertOther = insertOrderDetailQuery.ToString
                    If insertOther <> "" Then
                        insertOther = Mid(insertOther, 1, Len(insertOther) - 2)
                        ConvertDataMySQL.InsertGroupOfOrderDetail(dbUtil, conn, transConn, insertOther)
                    End If

                    stepCheck = "Insert OrderDiscountDetail To Database"
                    insertOther = insertOrderDiscountDetailQuery.ToString
                    If insertOther <> "" Then
                        insertOther = Mid(insertOther, 1, Len(insertOther) - 2)
                        ConvertDataMySQL.InsertGroupOfOrderDiscountDetail(dbUtil, conn, transConn, insertOther)
                    End If

                    stepCheck = "Insert OrderPromotion To Database"
                    insertOther = insertOrderPromotionQuery.ToString
                    If insertOther <> "" Then
                        insertOther = Mid(insertOther, 1, Len(insertOther) - 2)
                        ConvertDataMySQL.InsertGroupOfOrderPromotionDiscount(dbUtil, conn, transConn, insertOther)
                    End If

                    stepCheck = "Insert PayByVoucher To Database"
                    insertOther = insertPayByVoucherQuery.ToString
                    If insertOther <> "" Then
                        insertOther = Mid(insertOther, 1, Len(insertOther) - 2)
                        ConvertDataMySQL.InsertGroupOfPayByVoucher(dbUtil, conn, transConn, insertOther)
                    End If

                    stepCheck = "Insert OrderLink To Database"
                    insertOther = insertOrderDetailLinkQuery.ToString
                    If insertOther <> "" Then
                        insertOther = Mid(insertOther, 1, Len(insertOther) - 2)
                        ConvertDataMySQL.InsertGroupOfOrderProductLink(dbUtil, conn, transConn, insertOther)
                    End If

                    stepCheck = "Insert OrderLinkWithPrice To Database"
                    insertOther = insertOrderDetailLinkWithPriceQuery.ToString
                    If insertOther <> "" Then
                        insertOther = Mid(insertOther, 1, Len(insertOther) - 2)
                        ConvertDataMySQL.InsertGroupOfOrderProductLinkWithPrice(dbUtil, conn, transConn, insertOther)
                    End If

                    stepCheck = "Insert OrderCommentDetail To Database"
                    insertOther = insertOrderCommentDetailQuery.ToString
                    If insertOther <> "" Then
                        insertOther = Mid(insertOther, 1, Len(insertOther) - 2)
                        ConvertDataMySQL.InsertGroupOfOrderCommentDetail(dbUtil, conn, transConn, insertOther)
                    End If

                    stepCheck = "Insert OrderCommentWithPrice To Database"
                    insertOther = insertOrderCommentWithPriceQuery.ToString
                    If insertOther <> "" Then
                        insertOther = Mid(insertOther, 1, Len(insertOther) - 2)
                        ConvertDataMySQL.InsertGroupOfOrderCommentWithPriceDetail(dbUtil, conn, transConn, insertOther)
                    End If

                    stepCheck = "Insert QuestionDetail To Database"
                    insertOther = insertQuestionAnswerQuery.ToString
                    If insertOther <> "" Then
                        insertOther = Mid(insertOther, 1, Len(insertOther) - 2)
                        ConvertDataMySQL.InsertGroupOfQuestionDetail(dbUtil, conn, transConn, insertOther)
                    End If

                    ' All eleven sale builders and the order-row counter start fresh after every
                    ' flush; the cash-out builders are not touched here.
                    insertManyQuery = New StringBuilder
                    insertOrderDetailQuery = New StringBuilder
                    insertOrderDiscountDetailQuery = New StringBuilder
                    insertOrderPromotionQuery = New StringBuilder
                    insertOrderDetailLinkQuery = New StringBuilder
                    insertOrderDetailLinkWithPriceQuery = New StringBuilder
                    insertOrderCommentDetailQuery = New StringBuilder
                    insertOrderCommentWithPriceQuery = New StringBuilder
                    insertPayByVoucherQuery = New StringBuilder
                    insertPayDetailQuery = New StringBuilder
                    insertQuestionAnswerQuery = New StringBuilder
                    currentCount = 0

                End If

                ' The extra pass only flushes; it must not index the list.
                If icount = transactionSaleList.Count Then
                    Exit For
                Else

                    ' Transaction
                    Dim tData As DataFromMPOS_OrderTransactionInfo = transactionSaleList(icount)
                    ' Conversion numbered the transactions 1, 2, 3 in upload order; this moves
                    ' them into the block reserved above. With a reserved start of 500 they
                    ' become 500, 501 and 502. Every child row appended below uses this rebased
                    ' ID, so it must be set before any Append.
                    tData.TransactionID = currentTransactionID + tData.TransactionID - 1

                    ' One tuple per transaction, carrying the rebased ID, the shared server
                    ' timestamp as update time, and the UDDID by which a later resend finds it
                    ' again.
                    insertManyQuery.Append(ConvertDataMySQL.StringForOrderTransaction(dtTransField, _
                                                                                      tData.TransactionID, _
                                                                                      tData.ComputerID, _
                                                                                      tData.OpenTimeString, _
                                                                                      tData.OpenStaffID, _
                                                                                      tData.PaidTimeString, _
                                                                                      tData.PaidStaffID, _
                                                                                      tData.CloseTimeString, _
                                                                                      tData.TransactionStatusID, _
                                                                                      tData.SaleMode, _
                                                                                      tData.TransactionName, _
                                                                                      tData.QueueName, _
                                                                                      tData.NoCustomer, _
                                                                                      tData.DocType, _
                                                                                      tData.ReceiptYear, _
                                                                                      tData.ReceiptMonth, _
                                                                                      tData.ReceiptID, _
                                                                                      tData.ReceiptNo, _
                                                                                      tData.SaleDateString, _
                                                                                      tData.ShopID, _
                                                                                      tData.StockInvID, _
                                                                                      tData.TransactionVAT, _
                                                                                      tData.TransactionExcludeVAT, _
                                                                                      tData.ServiceCharge, _
                                                                                      tData.ServiceChargeVAT, _
                                                                                      tData.OtherIncome, _
                                                                                      tData.OtherIncomeVAT, _
                                                                                      tData.TransactionVATAble, _
                                                                                      tData.ReceiptProductRetailPrice, _
                                                                                      tData.ReceiptSalePrice, _
                                                                                      tData.ReceiptPayPrice, _
                                                                                      tData.ReceiptDiscount, _
                                                                                      tData.ReceiptTotalAmount, _
                                                                                      tData.VATPercent, _
                                                                                      tData.ServiceChargePercent, _
                                                                                      tData.IsCalculateServiceCharge, _
                                                                                      tData.SessionID, tData.SessionComputerID, _
                                                                                      tData.VoidStaffID, tData.VoidReason, tData.VoidTimeString, _
                                                                                      tData.MemberDiscountID, tData.MemberPriceGroupID, _
                                                                                      tData.TransactionNote, _
                                                                                      currentDateTime, _
                                                                                      tData.EJ_SaleTransaction, tData.EJ_VoidTransaction, _
                                                                                      tData.TransactionUDDID) & ", ")

                    ' Payment
                    For Each cData As DataFromMPOS_PaymentInfo In tData.PaymentList
                        ' Payments keep the running PayDetailID numbers 1, 2, 3 given during
                        ' conversion, under the rebased transaction ID.
                        insertPayDetailQuery.Append(ConvertDataMySQL.StringForPayDetail(tData.TransactionID, tData.ComputerID, _
                                                                                        cData.PayDetailID, cData.PayTypeID, _
                                                                                        cData.Amount, cData.CreditCardNo, _
                                                                                        cData.ExpireMonth, cData.ExpireYear, _
                                                                                        cData.BankName, cData.CreditCardType, cData.PaidByName, cData.PaymentVAT, cData.IsFromEDC) & ", ")

                    Next

                    ' OrderDetail And OrderDiscountDetail
                    For Each cOData As DataFromMPOS_OrderDetailInfo In tData.OrderDetailList

                        ' Every order line, including flexible children and priced comments added
                        ' during conversion, yields one OrderDetail tuple and one
                        ' OrderDiscountDetail tuple. currentCount counts only these lines, so the
                        ' 1000 threshold is measured in order rows only.
                        insertOrderDetailQuery.Append(ConvertDataMySQL.StringForOrderDetail(tData.TransactionID, tData.ComputerID, _
                                                                                            cOData.OrderID, _
                                                                                            cOData.ProductID, cOData.ProductSetType, _
                                                                                            cOData.OrderStatusID, _
                                                                                            cOData.SaleMode, _
                                                                                            cOData.Amount, cOData.Price, cOData.RetailPrice, _
                                                                                            cOData.OrderComment, _
                                                                                            cOData.PromotionPriceID, cOData.PromotionNPriceID, _
                                                                                            cOData.OrderStaffID, cOData.OrderComputerID, cOData.OrderTableID, _
                                                                                            cOData.VATType, cOData.HasServiceCharge, _
                                                                                            cOData.SubmitOrderDateTimeString) & ", ")

                        ' OrderDiscountDetail
                        insertOrderDiscountDetailQuery.Append(ConvertDataMySQL.StringForOrderDiscountDetail(tData.TransactionID, tData.ComputerID, _
                                                                                                       cOData.OrderID, cOData.ProductID, _
                                                                                                       cOData.MemberDiscount, _
                                                                                                       cOData.StaffDiscount, _
                                                                                                       cOData.CouponDiscount, _
                                                                                                       cOData.OtherDiscount, _
                                                                                                       cOData.EachOtherDiscount, _
                                                                                                       cOData.VoucherDiscount, _
                                                                                                       cOData.PricePromotionDiscount, _
                                                                                                       cOData.SalePrice, cOData.TotalRetailPrice, cOData.TotalPrice) & ", ")

                        currentCount = currentCount + 1
                    Next

                    ' OrderDiscountPromotion
                    For Each cOPData As DataFromMPOS_OrderPromotionInfo In tData.OrderPromotionDetailList
                        ' Promotion rows use the OrderID assigned when promotions were matched to
                        ' orders during conversion; one that matched no order keeps the OrderID it
                        ' had before matching.
                        insertOrderPromotionQuery.Append(ConvertDataMySQL.StringForOrderPromotionDiscount(tData.TransactionID, tData.ComputerID, _
                                                                                                          cOPData.OrderID, cOPData.TypeID, _
                                                                                                          cOPData.PriceGroupID, _
                                                                                                          cOPData.DiscountNo, cOPData.LinkID, _
                                                                                                          cOPData.VoucherID, _
                                                                                                          cOPData.CalculateOrder, cOPData.OtherPercentDiscount, _
                                                                                                          cOPData.DiscountPrice, cOPData.PriceAfterDiscount) & ", ")

                    Next

                    ' PayByVoucherList
                    For Each cVData As DataFromMPOS_PayByVoucherInfo In tData.PayByVoucherList
                        ' Only vouchers whose header was found in the voucher detail table remain
                        ' in PayByVoucherList at this point.
                        insertPayByVoucherQuery.Append(ConvertDataMySQL.StringForPayByVoucher(tData.TransactionID, tData.ComputerID, _
                                                                                              cVData.VoucherID, cVData.VoucherTypeID, cVData.VoucherComputerID, _
                                                                                              cVData.CouponVoucherNo, cVData.ReuseCoupon, _
                                                                                              cVData.ReferenceNo, _
                                                                                              cVData.OriginalAmount, cVData.UsedAmount, _
                                                                                              cVData.TypeID, cVData.PriceGroupID) & ", ")

                    Next

                    ' OrderLink And OrderLinkWithPrice
                    For Each cLinkData As DataFromMPOS_OrderProductLinkInfo In tData.OrderLinkDetailList

                        ' Flexible children the terminal priced itself go to the with-price link
                        ' table; unpriced ones go to the plain link table together with the
                        ' commission share calculated during conversion.
                        If cLinkData.IsFlexibleWithPrice = False Then
                            insertOrderDetailLinkQuery.Append(ConvertDataMySQL.StringForOrderProductLink(cLinkData.OrderID, _
                                                                                                         tData.TransactionID, _
                                                                                                         tData.ComputerID, _
                                                                                                         cLinkData.ProductID, _
                                                                                                         cLinkData.OrderLinkID, _
                                                                                                         cLinkData.CommissionPrice, _
                                                                                                         cLinkData.CommissionPriceVAT, _
                                                                                                         cLinkData.PGroupID, _
                                                                                                         cLinkData.SetGroupNo, _
                                                                                                         cLinkData.AmountInFlexiblePerUnit) & ", ")
                        Else
                            insertOrderDetailLinkWithPriceQuery.Append(ConvertDataMySQL.StringForOrderProductLinkWithPrice(cLinkData.OrderID, _
                                                                                                                           tData.TransactionID, _
                                                                                                                           tData.ComputerID, _
                                                                                                                           cLinkData.ProductID, _
                                                                                                                           cLinkData.OrderLinkID, _
                                                                                                                           cLinkData.PGroupID, _
                                                                                                                           cLinkData.SetGroupNo, _
                                                                                                                           cLinkData.AmountInFlexiblePerUnit) & ", ")
                        End If
                    Next

                    ' OrderCommentDetail
                    For Each cCommentData As DataFromMPOS_OrderCommentDetail In tData.OrderCommentDetailList

                        ' Unpriced comments are written against their parent's POS OrderID
                        ' (ForOrderID, set by SetOrderLinkIDForCommentList); the shop ID comes
                        ' from the transaction.
                        insertOrderCommentDetailQuery.Append(ConvertDataMySQL.StringForOrderCommentDetail(cCommentData.ForOrderID, _
                                                                                                          tData.TransactionID, _
                                                                                                          tData.ComputerID, _
                                                                                                          cCommentData.ProductID, _
                                                                                                          cCommentData.ProductCode, _
                                                                                                          cCommentData.Amount, _
                                                                                                          tData.ShopID) & ", ")
                    Next

                    ' OrderCommentWithPriceDetail
                    For Each cCommentData As DataFromMPOS_OrderCommentWithPrice In tData.OrderCommentWithPriceList

                        ' Priced comments already became OrderDetail rows; this tuple links the
                        ' comment line to its parent's POS OrderID.
                        insertOrderCommentWithPriceQuery.Append(ConvertDataMySQL.StringForOrderCommentWithPriceDetail(cCommentData.OrderID, _
                                                                                                          tData.TransactionID, _
                                                                                                          tData.ComputerID, _
                                                                                                          cCommentData.ProductID, _
                                                                                                          cCommentData.ProductSetType, _
                                                                                                          cCommentData.OrderLinkID) & ", ")
                    Next

                    ' QuestionDetail
                    For Each cQData As DataFromMPOS_QuestionDetailInfo In tData.QuestionList
                        ' Question answers for the transaction; conversion gives transactions
                        ' without answers an empty list, so this loop always has a list to walk.
                        insertQuestionAnswerQuery.Append(ConvertDataMySQL.StringForQuestionDetail(tData.TransactionID, tData.ComputerID, _
                                                                                                  cQData.QDDID, _
                                                                                                  cQData.OptionID, _
                                                                                                  cQData.QDVTextValue, _
                                                                                                  cQData.QDVValue) & ", ")
                    Next

                    ' End Part Transaction Detail Here

                End If

            Next

            ' CashOutTransaction
            If cashOutTransactionList.Count > 0 Then

                ' Cash-outs use their own ID sequence, fetched inside the transaction; the running
                ' numbers from conversion are rebased onto it below.
                currentTransactionID = POSDBSQLFront.POSCreateIDSQL.GetNewCashOutTransactionID(dbUtil, conn, transConn, computerID)

                ' Same Count + 1 batching as the sale loop, with currentCount here counting
                ' cash-out detail rows. It starts at 0 because the sale loop's final flush reset
                ' it.
                For icount As Integer = 0 To cashOutTransactionList.Count
                    Dim performInsert As Boolean
                    If icount = 0 Then
                        performInsert = False
                    ElseIf icount = cashOutTransactionList.Count Then
                        performInsert = True
                    ElseIf currentCount > 1000 Then
                        performInsert = True
                    Else
                        performInsert = False
                    End If

                    If performInsert = True Then
                        stepCheck = "Insert CashOutOrderTransaction To Database"
                        insertOther = insertCashOutTransactionQuery.ToString
                        If insertOther <> "" Then
                            insertOther = Mid(insertOther, 1, Len(insertOther) - 2)
                            ConvertDataMySQL.InsertGroupOfCashOutTransaction(dbUtil, conn, transConn, insertOther)
                        End If

                        stepCheck = "Insert CashOutOrderDetail To Database"
                        insertOther = insertCashOutDetailQuery.ToString
                        If insertOther <> "" Then
                            insertOther = Mid(insertOther, 1, Len(insertOther) - 2)
                            ConvertDataMySQL.InsertGroupOfCashOutOrderDetail(dbUtil, conn, transConn, insertOther)
                        End If

                        insertCashOutTransactionQuery = New StringBuilder
                        insertCashOutDetailQuery = New StringBuilder

                        currentCount = 0

                    End If

                    If icount = cashOutTransactionList.Count Then
                        Exit For
                    Else

                        ' Transaction
                        Dim tData As DataFromMPOS_CashOutTransactionInfo = cashOutTransactionList(icount)
                        ' Same rebasing as for sale transactions: start plus running number minus one.
                        tData.TransactionID = currentTransactionID + tData.TransactionID - 1

                        ' One header tuple per cash-out, including its UDDID and the shared server
                        ' timestamp.
                        insertCashOutTransactionQuery.Append(ConvertDataMySQL.StringForCashOutTransaction(tData.TransactionID, tData.ComputerID, tData.CashOutUDDID, _
                                                                                                          tData.SessionID, tData.CashOutDateString, _
                                                                                                          tData.CashOutStaffID, tData.CashOutDateTimeString, _
                                                                                                          tData.TotalCashOutPrice, tData.TransactionStatusID, _
                                                                                                          tData.CashMovement, tData.ShopID, tData.DocType, _
                                                                                                          tData.ReceiptYear, tData.ReceiptMonth, _
                                                                                                          tData.ReceiptID, tData.ReceiptNo, tData.TransactionNote, _
                                                                                                          tData.CashOutReference, tData.VoidStaffID, tData.VoidReason, tData.VoidTimeString, currentDateTime) & ", ")

                        For Each cData As DataFromMPOS_CashOutOrderDetailInfo In tData.CashOutOrderDetailList

                            insertCashOutDetailQuery.Append(ConvertDataMySQL.StringForCashOutOrderDetail(tData.TransactionID, tData.ComputerID, _
                                                                                                             cData.OrderID, cData.ProductID, _
                                                                                                             cData.ProductCode, cData.ProductName, _
                                                                                                             cData.CashOutPrice, cData.CashOutType, _
                                                                                                             cData.OrderStatusID) & ", ")
                            currentCount = currentCount + 1
                        Next
                    End If

                Next


            End If


            ' The commit covers the deletes, the session rows and every batch of both loops at
            ' once.
            transConn.Commit()


        Catch ex As Exception
            ' Roll back
            resultText = stepCheck & vbLf & ex.ToString

            ' Rollback undoes every delete and insert made by this import inside the transaction.
            transConn.Rollback()

            Dim errStr As String
            ' The stored error names the sale date and shop; the non-whole-day modes add a note
            ' that only some transactions were involved, and the step name plus the exception text
            ' follow.
            errStr = "Error When Insert Sale Data : Date = " & Format(saleDate, "dd MMMM yyyy") & _
                        ", ShopID = " & shopID
            Select Case sendSaleFromMPOSType
                Case TransferSaleDataFromMPOSType.AllSaleAtEndDay
                Case Else
                    errStr = errStr & " For Some Transaction "
            End Select
            errStr = errStr & " : " & resultText

            ' The error row is written on the connection after the rollback, outside the
            ' rolled-back transaction.
            POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, errStr)
            Return False
        End Try

        ' Calculate Session Sale Summary
        If isSessionSaleSummaryDetailExist Then
            ' Runs only when the summary table exists, after the import has been committed. A
            ' failure here returns False although the imported sales stay stored.
            If CalculateAndInsertSessionSaleSummary(dbUtil, conn, saleDate, shopID, currentDateTime, resultText) = False Then
                Return False
            End If
        End If


        Dim needToGenStockDocument As Boolean = False

        ' A log row records that no stock documents were generated for this import.
        If needToGenStockDocument = False Then
            errorText = "Skip Gen Stock Document"
            POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, errorText)
        End If


        ' Stock-document generation: both end-day modes rebuild documents for the whole day, while
        ' the between-day mode rebuilds them one transaction at a time. The first transaction's
        ' paid staff ID, or 0 when there are no transactions, is used as the document staff.
        If needToGenStockDocument = True Then

            Dim staffID As Integer
            If transactionSaleList.Count = 0 Then
                staffID = 0
            Else
                staffID = transactionSaleList(0).PaidStaffID
            End If

            Select Case sendSaleFromMPOSType
                Case TransferSaleDataFromMPOSType.AllSaleAtEndDay, TransferSaleDataFromMPOSType.OnlyUnSendAtEndDay
                    errorText = "Generate Sale Document For MPOS : Date = " & Format(saleDate, "dd MMMM yyyy") & _
                                    ", ShopID = " & shopID
                    POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, errorText)
                    ' Gen Sale Document For All Transaction In One Day

                    If GenerateStockDocumentFromSaleForOneDay(dbUtil, conn, shopID, staffID, computerID, saleDate, currentDateTime, resultText) = False Then
                        Return False
                    End If
                    errorText = "Finish Insert Sale Date For MPOS : Date = " & Format(saleDate, "dd MMMM yyyy") & _
                                    ", ShopID = " & shopID
                    POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, errorText)

                Case Else
                    ' Gen Sale Document Per Transaction

                    For icount As Integer = 0 To transactionSaleList.Count - 1
                        errorText = "Generate Sale Document For MPOS : UDDID = " & transactionSaleList(icount).TransactionUDDID & _
                                ", Date = " & Format(transactionSaleList(icount), "dd MMMM yyyy") & ", ShopID = " & transactionSaleList(icount).ShopID
                        POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, errorText)

                        If GenerateStockDocumentFromSaleForOneTransaction(dbUtil, conn, transactionSaleList(icount), staffID, currentDateTime, resultText) = False Then
                            Return False
                        End If
                    Next

                    errorText = "Finish Insert Sale Date Per Transaction : Date = " & Format(saleDate, "dd MMMM yyyy") & _
                                    ", ShopID = " & shopID
                    POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, errorText)

            End Select

        End If

        ' Success always leaves resultText empty, so callers can show it only on False.
        resultText = ""
        Return True

    End Function

    ''' <summary>
    ''' Recomputes one day's sale summary for a shop from the stored transactions and compares it
    ''' with the end-day row. The end-day status is derived first, then the old summary row is
    ''' deleted and the new one added in a separate serializable transaction. Example: status 2 rows
    ''' with 3 receipts paying 300 and status 5 rows with 1 receipt paying 50, against an ended day
    ''' storing 350 and 4 receipts, give the matching status.
    ''' </summary>
    Private Shared Function CalculateAndInsertSessionSaleSummary(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                       ByVal saleDate As Date, ByVal shopID As Integer, _
                                                       ByVal updateDate As String, ByRef resultText As String) As Boolean
        Dim saleDateForMySQL As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate)

        ' Get Data From Transaction
        Dim dtCalculatedSaleSummary As DataTable = ConvertDataMySQL.GetSaleSummaryFromTransaction(dbUtil, conn, saleDateForMySQL, shopID)

        ' Get Session End Day Data 
        Dim dtSessionEndDayData As DataTable = ConvertDataMySQL.GetSessionEndDayData(dbUtil, conn, saleDateForMySQL, shopID)

        ' Calculate And Insert New Data
        Dim totalCalReceipt As Integer
        Dim totalCalPrice As Decimal

        Dim totalVoidReceipt As Integer
        Dim totalVoidPrice As Decimal

        totalVoidPrice = 0
        totalVoidReceipt = 0

        totalCalPrice = 0
        totalCalReceipt = 0

        ' Rows are grouped by TransactionStatusID. Status 2 adds to the calculated totals, 5 and 8
        ' to the void totals, and any other status is ignored.
        For i As Integer = 0 To dtCalculatedSaleSummary.Rows.Count - 1


            ' Null aggregates are turned into 0 in the row before they are added, so the sums
            ' never meet DBNull.
            If IsDBNull(dtCalculatedSaleSummary.Rows(i)("NoReceipt")) Then dtCalculatedSaleSummary.Rows(i)("NoReceipt") = 0
            If IsDBNull(dtCalculatedSaleSummary.Rows(i)("TotalPayPrice")) Then dtCalculatedSaleSummary.Rows(i)("TotalPayPrice") = 0

            Select Case dtCalculatedSaleSummary.Rows(i)("TransactionStatusID")
                Case 2
                    totalCalPrice = totalCalPrice + dtCalculatedSaleSummary.Rows(i)("TotalPayPrice")
                    totalCalReceipt = totalCalReceipt + dtCalculatedSaleSummary.Rows(i)("NoReceipt")

                Case 5, 8
                    totalVoidPrice = totalVoidPrice + dtCalculatedSaleSummary.Rows(i)("TotalPayPrice")
                    totalVoidReceipt = totalVoidReceipt + dtCalculatedSaleSummary.Rows(i)("NoReceipt")

            End Select
        Next


        Dim intEndDayStatus As Integer
        ' Status choice: no end-day row gives ENDDAYSTATUS_NOENDDAYDATA, IsEndDay 0 gives
        ' ENDDAYSTATUS_NOTENDDAY, otherwise the stored totals decide. Only the first end-day row
        ' is read.
        If dtSessionEndDayData.Rows.Count = 0 Then
            intEndDayStatus = ENDDAYSTATUS_NOENDDAYDATA
        Else
            If dtSessionEndDayData.Rows(0)("IsEndDay") = 0 Then
                intEndDayStatus = ENDDAYSTATUS_NOTENDDAY
            Else
                ' The stored end-day totals are compared with calculated plus void totals
                ' together, so voided receipts must be included in the end-day figures for the day
                ' to count as matching.
                If dtSessionEndDayData.Rows(0)("TotalPayPrice") <> totalCalPrice + totalVoidPrice _
                    Or dtSessionEndDayData.Rows(0)("TotalReceipt") <> totalCalReceipt + totalVoidReceipt Then
                    intEndDayStatus = ENDDAYSTATUS_DIFFAMOUNT
                Else
                    intEndDayStatus = ENDDAYSTATUS_ENDDAYSUCESS
                End If
            End If
        End If

        ' This transaction is separate from the import's; on failure only the summary change is
        ' rolled back.
        Dim transConn As MySqlTransaction = conn.BeginTransaction(IsolationLevel.Serializable)
        Try
            ' Delete then add keeps one summary row per day and shop, however often the day is
            ' imported.
            ConvertDataMySQL.DeleteSessionSaleSummaryDetail(dbUtil, conn, transConn, saleDateForMySQL, shopID)
            ConvertDataMySQL.AddNewSessionSaleSummaryDetail(dbUtil, conn, transConn, saleDateForMySQL, shopID, totalCalReceipt, totalCalPrice, totalVoidReceipt, totalVoidPrice, intEndDayStatus, updateDate)

            transConn.Commit()
        Catch ex As Exception
            transConn.Rollback()
            resultText = "Error For Calculate Session Sale Summary : " & ex.ToString
            Return False
        End Try

        resultText = ""
        Return True

    End Function

    ' ---------------- Function To Check Sale Amount Summary With Amount From MPOS ----------------
    Private Shared Function CheckValidMPOSReceiptCountAndPayPriceForSessionEndDayDetail(ByVal dbUtil As CDBUtil, _
                                                                                        ByVal conn As MySqlConnection, _
                                                                                        ByVal saleTransactionDataFromMPOS As List(Of WebService_mPOS.SaleData_SaleTransaction), _
                                                                                        ByVal sessionEndDayDataFromMPOS As WebService_mPOS.SaleTable_SessionEndDay, _
                                                                                        ByVal saleDate As Date, _
                                                                                        ByVal shopID As Integer, _
                                                                                        ByVal computerID As Integer, _
                                                                                        ByVal sendSaleDataType As TransferSaleDataFromMPOSType, _
                                                                                        ByRef resultText As String) As Boolean

        ' Check SessionEndDayDetail Value And Total Amount For All Transactions
        Dim calculatedTotalReceipt As Integer = 0
        ' Validates the upload against the end-day record by rebuilding receipt count and pay
        ' total. Uploaded transactions are always counted; in the non-whole-day modes the day's
        ' stored transactions for this shop and terminal are added too, minus those the upload
        ' replaces. Statuses 11, 12 and 13 are left out of both counts. Example: two counted
        ' uploads paying 100 and 50 plus one stored row paying 30 give 3 receipts and 180.
        Dim calculatedTotalPrice As Decimal = 0

        ' The whole-day mode replaces the day, so stored rows are ignored by starting from an
        ' empty table.
        Dim dt As DataTable
        If sendSaleDataType = TransferSaleDataFromMPOSType.AllSaleAtEndDay Then
            dt = New DataTable
        Else
            dt = ConvertDataMySQL.GetAllTransactionForThisSaleDate(dbUtil, conn, _
                                                                   pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate), _
                                                                   shopID, computerID)
        End If


        Dim foundRows As DataRow()
        For Each tData As WebService_mPOS.SaleData_SaleTransaction In saleTransactionDataFromMPOS

            ' A stored row whose UDDID matches an uploaded transaction is removed from the table
            ' so the same receipt is not counted twice; uploads with an empty UDID match nothing
            ' and their stored copies stay counted.
            If dt.Rows.Count <> 0 And tData.xOrderTransaction.szUDID <> "" Then

                foundRows = dt.Select("TransactionUDDID = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(tData.xOrderTransaction.szUDID) & "'")

                If foundRows.Length > 0 Then
                    ' AcceptChanges drops the deleted row from Rows, so the count and the loop
                    ' below no longer see it.
                    foundRows(0).Delete()
                    dt.AcceptChanges()
                End If

            End If

            ' Each counted upload adds one receipt and the sum of all its payment amounts, not its
            ' ReceiptPayPrice.
            Select Case tData.xOrderTransaction.iTransactionStatusID
                Case 11, 12, 13

                Case Else
                    calculatedTotalReceipt = calculatedTotalReceipt + 1

                    For iPayDetail As Integer = 0 To tData.xAryPaymentDetail.Count - 1
                        calculatedTotalPrice = calculatedTotalPrice + tData.xAryPaymentDetail(iPayDetail).fPayAmount
                    Next
            End Select


        Next

        ' Stored rows left after the matching above contribute their ReceiptPayPrice column rather
        ' than payment rows.
        If dt.Rows.Count > 0 Then
            For i As Integer = 0 To dt.Rows.Count - 1
                ' Calculte Summary Total Price
                Select Case dt.Rows(i)("TransactionStatusID")
                    Case 11, 12, 13

                    Case Else
                        calculatedTotalReceipt = calculatedTotalReceipt + 1
                        calculatedTotalPrice = calculatedTotalPrice + dt.Rows(i)("ReceiptPayPrice")

                End Select
            Next
        End If


        ' Both the pay total and the receipt count must match exactly; either mismatch refuses the
        ' import with one generic message.
        If sessionEndDayDataFromMPOS.fTotalAmountReceipt <> calculatedTotalPrice Or sessionEndDayDataFromMPOS.iTotalQtyReceipt <> calculatedTotalReceipt Then
            resultText = "Total price from transaction list does not equal from session end day."
            Return False
        End If

        resultText = ""
        Return True

    End Function

    ''' <summary>
    ''' Builds the POS-side lists from the upload without writing sale data. Sessions are mapped
    ''' first because every transaction and cash-out looks up its POS session ID in that map.
    ''' Transactions and cash-outs are numbered from 1 in upload order. Any exception inside the Try
    ''' is returned as False with the step name and exception text; the three ByRef lists are
    ''' replaced with new lists at the start.
    ''' </summary>
    Private Shared Function ConvertSaleDataFromMPOSToTransactionAndSessionList(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                                               ByVal saleDate As Date, ByVal shopID As Integer, _
                                                                               ByVal saleDataFromMPOSList As List(Of WebService_mPOS.SaleData_SaleTransaction), _
                                                                               ByVal sessionDataFromMPOSList As List(Of WebService_mPOS.SaleTable_Session), _
                                                                               ByVal cashOutDataFromMPOSList As List(Of WebService_mPOS.SaleData_CashInOutTransaction), _
                                                                               ByRef sessionInfoList As List(Of DataFromMPOS_SessionInfo), _
                                                                               ByRef transactionInfoList As List(Of DataFromMPOS_OrderTransactionInfo), _
                                                                               ByRef cashOutTransactionList As List(Of DataFromMPOS_CashOutTransactionInfo), _
                                                                               ByRef resultText As String) As Boolean

        Dim stepCheck As String = ""

        ' Discount priority rows are read once and reused for every transaction's promotion
        ' ordering. This read is outside the Try, so its exception reaches the caller instead of
        ' becoming a False result.
        Dim discountPriorityData As DataTable = ConvertDataMySQL.GetDiscountPriority(dbUtil, conn)

        sessionInfoList = New List(Of DataFromMPOS_SessionInfo)
        transactionInfoList = New List(Of DataFromMPOS_OrderTransactionInfo)
        cashOutTransactionList = New List(Of DataFromMPOS_CashOutTransactionInfo)

        Try
            ' --------- Convert Session Data ----------
            stepCheck = "Convert Session Info - Check And Get Exist Session Data"
            Dim sData As WebService_mPOS.SaleTable_Session
            Dim dtExistSession As DataTable
            ' A single session is looked up by date and terminal, narrowed by its UUID when it has
            ' one.
            If sessionDataFromMPOSList.Count = 1 Then
                sData = sessionDataFromMPOSList(0)
                ' Only the single-session case normalizes a missing UUID. In the other cases a
                ' Nothing UUID still compares equal to "" below, because VB string comparison
                ' treats Nothing as empty.
                If sData.szSessionUUID Is Nothing Then sData.szSessionUUID = ""

                If sData.szSessionUUID = "" Then
                    dtExistSession = ConvertDataMySQL.GetExistSessionData(dbUtil, conn, pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate), sData.iComputerID)
                Else
                    dtExistSession = ConvertDataMySQL.GetExistSessionData(dbUtil, conn, pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate), sData.iComputerID, sData.szSessionUUID)
                End If

            Else
                ' With no sessions an empty table is used, so the mapping loop below sees no
                ' stored session.
                If sessionDataFromMPOSList.Count = 0 Then
                    dtExistSession = New DataTable
                Else

                    ' Several sessions: their UUIDs are gathered into an array that grows by one
                    ' slot per pass, since ReDim to the current length adds one element. The
                    ' lookup uses the first session's terminal ID for all of them.
                    Dim uuidArr(-1) As String
                    For Each sData In sessionDataFromMPOSList
                        ReDim Preserve uuidArr(uuidArr.Length)
                        uuidArr(uuidArr.Length - 1) = sData.szSessionUUID
                    Next

                    sData = sessionDataFromMPOSList(0)
                    dtExistSession = ConvertDataMySQL.GetExistSessionData(dbUtil, conn, pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate), sData.iComputerID, uuidArr)

                End If

            End If

            stepCheck = "Convert Session Info - Insert Session Info Data To List"
            ' Sessions not found in the database get running IDs 1, 2, 3 in upload order; found
            ' ones keep their stored SessionID. The isExist flag stored with each entry lets later
            ' steps tell the two apart.
            Dim currentNewSessionID As Integer = 1
            For Each sData In sessionDataFromMPOSList

                Dim isExist As Boolean
                Dim sessionID As Integer

                ' No stored sessions at all: every uploaded session is treated as new.
                If dtExistSession.Rows.Count = 0 Then
                    isExist = False
                Else
                    ' A session without UUID takes the SessionID of the first stored row returned.
                    If sData.szSessionUUID = "" Then
                        isExist = True
                        sessionID = dtExistSession.Rows(0)("SessionID")
                    Else
                        ' With a UUID the session must match SessionUDDID exactly; otherwise it is
                        ' treated as new even when other stored sessions were found.
                        Dim rData() As DataRow = dtExistSession.Select("SessionUDDID = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(sData.szSessionUUID) & "'")
                        If rData.Length = 0 Then
                            isExist = False
                        Else
                            isExist = True
                            sessionID = rData(0)("SessionID")
                        End If
                    End If
                End If

                If isExist = False Then
                    sessionID = currentNewSessionID
                    currentNewSessionID = currentNewSessionID + 1
                End If

                ' This list maps the terminal's session ID to the POS session ID. Every
                ' transaction and cash-out converted below is mapped through it.
                sessionInfoList.Add(DataFromMPOS_SessionInfo.NewMPOSSessionInfo(sessionID, sData.iComputerID, sData.iSessionID, sData.szSessionUUID, isExist))

            Next

            ' --------- Convert Transcation Data ----------

            ' Convert Data
            Dim currentTransactionID As Integer = 1

            ' Transactions are numbered from 1 in upload order; the real IDs are assigned in
            ' InsertSaleDataFromMPOSInToDB once the block is reserved.
            Dim transData As DataFromMPOS_OrderTransactionInfo
            ' Each transaction's header is converted first, because order conversion reads its
            ' status, terminal, staff, paid time, sale date and VAT percent. Any exception in
            ' these steps ends the whole conversion.
            For Each tData As WebService_mPOS.SaleData_SaleTransaction In saleDataFromMPOSList

                ' Transaction
                stepCheck = "Convert Transaction Info"
                transData = ConvertMPOSTransactionToPOSTransaction(tData.xOrderTransaction, currentTransactionID, _
                                                                   sessionInfoList)

                ' Payment
                stepCheck = "Convert Payment"
                ' Payment conversion also sets ReceiptPayPrice to the sum of the payments.
                ConvertMPOSPaymentToPOSTransactionPayment(tData.xAryPaymentDetail, transData)

                ' OrderDetail
                stepCheck = "Convert Order/ Promotion"
                ' Fills order lines, flexible links, comments, promotions, vouchers and the
                ' receipt price totals for this transaction.
                ConvertMPOSOrderToPOSOrder(dbUtil, conn, tData.xAryOrderDetail, tData.xAryOrderPromotion, discountPriorityData, transData)

                ' QuestionDetail
                If tData.xAryQuestion_AnswerData Is Nothing Then tData.xAryQuestion_AnswerData = New List(Of WebService_mPOS.Question_AnswerData)

                ' Question conversion runs only when answers exist.
                If tData.xAryQuestion_AnswerData.Count > 0 Then
                    stepCheck = "Convert Question Detail"
                    ConvertMPOSQuestionToPOSQuestionData(tData.xAryQuestion_AnswerData, transData)

                Else ' No Question Data

                    ' An empty list keeps the insert's question loop from meeting Nothing.
                    transData.QuestionList = New List(Of DataFromMPOS_QuestionDetailInfo)

                End If


                stepCheck = "Insert TransactionInfo Into List"
                transactionInfoList.Add(transData)

                ' The running number advances once per transaction, matching the
                ' start-plus-number-minus-one rebasing used at insert.
                currentTransactionID = currentTransactionID + 1

            Next

            ' -------------------------- Do CashOutTransaction Here -----------------------------
            If cashOutDataFromMPOSList.Count > 0 Then
                ' Cash-out product codes and names are loaded once and shared by every cash-out
                ' line; the query runs only when cash-outs were uploaded.
                Dim dtCashOutProduct As DataTable = ConvertDataMySQL.GetAllCashOutProduct(dbUtil, conn)

                ' Convert Data
                currentTransactionID = 1

                ' Cash-outs restart numbering at 1 and are rebased in InsertSaleDataFromMPOSInToDB
                ' against their own sequence.
                Dim coTrans As DataFromMPOS_CashOutTransactionInfo
                For Each cData As WebService_mPOS.SaleData_CashInOutTransaction In cashOutDataFromMPOSList

                    ' Transaction
                    stepCheck = "Convert CashOutTransaction Info"
                    ' The shop ID passed here is the one derived from the sessions, so every
                    ' cash-out carries the import's shop rather than a per-record value.
                    coTrans = ConvertMPOSCashOutTransactionToPOSCashOutTransaction(cData, currentTransactionID, _
                                                                                    shopID, sessionInfoList)

                    ' Convert OrderDetail
                    stepCheck = "Convert CashOutOrderDetail"
                    ' Line conversion fills the cash-out's detail list, taking product code and
                    ' name from the loaded table.
                    ConvertMPOSCashOutOrderToPOSCashOutOrder(dbUtil, conn, dtCashOutProduct, cData.xListCashInOutDetail, coTrans)

                    ' Insert Into List
                    stepCheck = "Insert CashOutTransactionInfo Into List"
                    cashOutTransactionList.Add(coTrans)

                    ' Cash-out numbers advance per cash-out, independent of the transaction
                    ' numbers above.
                    currentTransactionID = currentTransactionID + 1

                Next
            End If

        Catch ex As Exception

            ' The step name tells which conversion failed; the caller stops on False before using
            ' the lists.
            resultText = stepCheck & vbLf & ex.ToString
            Return False

        End Try

        resultText = ""
        Return True

    End Function

#Region "Convert Sale Data"

    ''' <summary>
    ''' Copies one uploaded transaction header into a POS transaction record with the given running
    ''' ID. Unreadable or missing times are stored as the text NULL, optional Nothing strings become
    ''' empty strings, and receipt price totals start at 0 for the payment and order conversions to
    ''' fill.
    ''' </summary>
    Private Shared Function ConvertMPOSTransactionToPOSTransaction(ByVal mposTrans As WebService_mPOS.SaleTable_OrderTransaction, _
                                                                   ByVal currentTransactionID As Integer, _
                                                                   ByVal posSessionList As List(Of DataFromMPOS_SessionInfo)) As DataFromMPOS_OrderTransactionInfo

        ' --- Set Transaction Part -----
        Dim posTrans As New DataFromMPOS_OrderTransactionInfo
        posTrans.TransactionID = currentTransactionID
        posTrans.ComputerID = mposTrans.iComputerID

        ' A parsed time equal to Date.MinValue is treated as missing, and its string form becomes
        ' the literal NULL for the SQL tuple.
        Dim dtTime As DateTime
        dtTime = ConvertDataUtilModule.ReturnDateTimeFromString(mposTrans.dtOpenTime)
        If dtTime <> Date.MinValue Then
            posTrans.OpenTime = dtTime
            posTrans.OpenTimeString = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(dtTime)
        Else
            posTrans.OpenTime = Date.MinValue
            posTrans.OpenTimeString = "NULL"
        End If


        posTrans.OpenStaffID = mposTrans.iOpenStaffID

        ' The terminal's close time fills both PaidTime and CloseTime; PaidTime later becomes the
        ' submit time of every order line.
        dtTime = ConvertDataUtilModule.ReturnDateTimeFromString(mposTrans.dtCloseTime)
        If dtTime <> Date.MinValue Then
            posTrans.PaidTime = dtTime
            posTrans.PaidTimeString = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(dtTime)

            posTrans.CloseTime = dtTime
            posTrans.CloseTimeString = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(dtTime)
        Else
            posTrans.PaidTime = Date.MinValue
            posTrans.PaidTimeString = "NULL"

            posTrans.CloseTime = Date.MinValue
            posTrans.CloseTimeString = "NULL"
        End If

        posTrans.PaidStaffID = mposTrans.iOpenStaffID
        posTrans.OtherPercentDiscount = 0
        posTrans.OtherAmountDiscount = 0


        posTrans.TransactionStatusID = mposTrans.iTransactionStatusID
        posTrans.SaleMode = mposTrans.iSaleMode
        posTrans.TransactionName = ""

        ' Optional strings are replaced in place on the uploaded object before copying, so the SQL
        ' tuple builders receive empty strings for them instead of Nothing.
        If mposTrans.szQueueName Is Nothing Then mposTrans.szQueueName = ""
        posTrans.QueueName = mposTrans.szQueueName

        posTrans.NoCustomer = mposTrans.iNoCust

        posTrans.DocType = mposTrans.iDocType
        posTrans.ReceiptYear = mposTrans.iReceiptYear
        posTrans.ReceiptMonth = mposTrans.iReceiptMonth
        posTrans.ReceiptID = mposTrans.iReceiptID

        If mposTrans.szReceiptNo Is Nothing Then mposTrans.szReceiptNo = ""
        posTrans.ReceiptNo = mposTrans.szReceiptNo

        Dim saleDate As Date
        ' The sale date is not compared with Date.MinValue here, unlike the times above; whatever
        ' the parser returns is formatted.
        saleDate = ConvertDataUtilModule.ReturnDateTimeFromString(mposTrans.dtSaleDate)

        posTrans.SaleDate = saleDate
        posTrans.SaleDateString = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate)
        posTrans.ShopID = mposTrans.iShopID
        ' The stock inventory ID is set to the shop ID.
        posTrans.StockInvID = mposTrans.iShopID

        posTrans.TransactionVAT = mposTrans.fTransVAT
        posTrans.TransactionExcludeVAT = mposTrans.fTransactionExcludeVAT

        posTrans.ServiceCharge = mposTrans.fServiceCharge
        posTrans.ServiceChargeVAT = mposTrans.fServiceChargeVAT
        posTrans.OtherIncome = 0
        posTrans.OtherIncomeVAT = 0

        posTrans.TransactionVATAble = mposTrans.fTransactionVatable

        'Update Receipt Price
        posTrans.ReceiptProductRetailPrice = 0
        ' These totals are filled later by the payment and order conversions; starting them at 0
        ' makes their additions correct.
        posTrans.ReceiptSalePrice = 0
        posTrans.ReceiptDiscount = 0
        posTrans.ReceiptTotalAmount = 0

        posTrans.ReceiptPayPrice = 0

        posTrans.VATPercent = mposTrans.fVatPercent
        posTrans.ServiceChargePercent = mposTrans.fServiceChargePercent
        posTrans.IsCalculateServiceCharge = mposTrans.iIsCalcServiceCharge

        ' The terminal session ID is converted to text and looked up in the session map built
        ' earlier, giving the POS session ID.
        posTrans.SessionID = DataFromMPOS_SessionInfo.GetPOSSessionIDFromMPOSSessionID(posSessionList, CStr(mposTrans.iSessionID))
        posTrans.SessionComputerID = mposTrans.iComputerID

        ' Void Transaction
        posTrans.VoidStaffID = mposTrans.iVoidStaffID
        If mposTrans.szVoidReason Is Nothing Then mposTrans.szVoidReason = ""
        posTrans.VoidReason = mposTrans.szVoidReason

        dtTime = ConvertDataUtilModule.ReturnDateTimeFromString(mposTrans.dtVoidTime)
        If dtTime <> Date.MinValue Then
            posTrans.VoidTime = dtTime
            posTrans.VoidTimeString = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(dtTime)
        Else
            posTrans.VoidTime = Date.MinValue
            posTrans.VoidTimeString = "NULL"
        End If

        'Member Discount
        posTrans.MemberDiscountID = mposTrans.iMemberID
        ' Member price group is always 0; the terminal's member ID is stored as MemberDiscountID.
        posTrans.MemberPriceGroupID = 0

        ' Answer
        If mposTrans.szTransactionNote Is Nothing Then mposTrans.szTransactionNote = ""
        posTrans.TransactionNote = mposTrans.szTransactionNote

        If mposTrans.szEJ_SaleTransaction Is Nothing Then mposTrans.szEJ_SaleTransaction = ""

        posTrans.EJ_SaleTransaction = mposTrans.szEJ_SaleTransaction
        If mposTrans.szEJ_VoidTransaction Is Nothing Then mposTrans.szEJ_VoidTransaction = ""

        posTrans.EJ_VoidTransaction = mposTrans.szEJ_VoidTransaction
        ' With an empty UDDID the receipt check cannot match this transaction to a stored row.
        If mposTrans.szUDID Is Nothing Then mposTrans.szUDID = ""
        posTrans.TransactionUDDID = mposTrans.szUDID

        Return posTrans
        ' --- End Convert Transaction Part -----

    End Function

    ''' <summary>
    ''' Rebuilds the payment list and ReceiptPayPrice together, so the transaction's pay price
    ''' equals the sum of its converted payments. Example: payments of 80 and 20 give PayDetailIDs 1
    ''' and 2 and a pay price of 100.
    ''' </summary>
    Private Shared Sub ConvertMPOSPaymentToPOSTransactionPayment(ByVal mposPaymentList As List(Of WebService_mPOS.SaleTable_PaymentDetail), _
                                                                 ByRef transInfo As DataFromMPOS_OrderTransactionInfo)

        ' --- Convert PaymentDetail Part -----
        transInfo.PaymentList = New List(Of DataFromMPOS_PaymentInfo)

        ' PayDetailID restarts at 1 for each transaction.
        Dim i As Integer = 1

        transInfo.ReceiptPayPrice = 0
        For Each mData As WebService_mPOS.SaleTable_PaymentDetail In mposPaymentList

            If mData.szCreditCardNo Is Nothing Then mData.szCreditCardNo = ""
            If mData.szRemark Is Nothing Then mData.szRemark = ""
            transInfo.PaymentList.Add( _
                            DataFromMPOS_PaymentInfo.NewPaymentInfo(i, mData.iPayTypeID, _
                                                                    mData.fPayAmount, mData.szCreditCardNo, _
                                                                    mData.iExpireMonth, mData.iExpireYear, _
                                                                    mData.iBankNameID, mData.iCreditCardType, _
                                                                    mData.szRemark, _
                                                                    mData.fPaymentVat, 0))
            transInfo.ReceiptPayPrice = transInfo.ReceiptPayPrice + mData.fPayAmount
            i = i + 1
        Next
        ' --- End Convert PaymentDetail Part -----
    End Sub

    ''' <summary>
    ''' Replaces the transaction's question list with one entry per answer; a Nothing answer text is
    ''' stored as an empty string.
    ''' </summary>
    Private Shared Sub ConvertMPOSQuestionToPOSQuestionData(ByVal mposQuestionList As List(Of WebService_mPOS.Question_AnswerData), _
                                                            ByRef transInfo As DataFromMPOS_OrderTransactionInfo)

        ' --- Convert QuestionDetail Part -----
        transInfo.QuestionList = New List(Of DataFromMPOS_QuestionDetailInfo)

        For Each mData As WebService_mPOS.Question_AnswerData In mposQuestionList
            If mData.szAnsText Is Nothing Then mData.szAnsText = ""
            transInfo.QuestionList.Add( _
                            DataFromMPOS_QuestionDetailInfo.NewQuestionInfo(mData.iQuestionID, _
                                                                    mData.iAnsOptionID, _
                                                                    mData.szAnsText, mData.fAnsValue))
        Next

        ' --- End Convert QuestionDetail Part -----
    End Sub

    ''' <summary>
    ''' Converts one transaction's orders in a fixed order. Promotions are copied with a calculation
    ''' order, voucher and coupon promotions are checked against the voucher table, then orders,
    ''' flexible children and comments get OrderIDs, promotions are matched to lines and subtracted
    ''' from sale prices, receipt totals are accumulated, commissions are shared out, and comments
    ''' are linked to their parents. Failures are logged with the step name and rethrown.
    ''' </summary>
    Private Shared Sub ConvertMPOSOrderToPOSOrder(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                  ByVal mposOrderList As List(Of WebService_mPOS.SaleTable_OrderDetail), _
                                                  ByVal mposOrderPromotionList As List(Of WebService_mPOS.SaleTable_OrderPromotion), _
                                                  ByVal dtDiscountPrioriy As DataTable, _
                                                  ByRef transInfo As DataFromMPOS_OrderTransactionInfo)

        Dim stepCheck As String = ""
        Try

            ' --- Change OrderPromotion List Into POS OrderPromotion List (Just Copy) -----
            transInfo.OrderPromotionDetailList = New List(Of DataFromMPOS_OrderPromotionInfo)
            ' The voucher list must exist before the promotion loop, because promotions of types 4
            ' and 5 add to it.
            transInfo.PayByVoucherList = New List(Of DataFromMPOS_PayByVoucherInfo)

            stepCheck = "Get Data From MPOS Promo"
            ' Get Data
            Dim discountNo As Integer
            Dim calculateOrder As Integer
            ' Each promotion gets a calculation order equal to the 1-based position of the first
            ' discount-priority row whose DiscounTypeID covers the promotion's type. Row type 1
            ' covers types 1 and 3, row type 2 covers 4, row type 4 covers 5, and row type 3
            ' covers anything other than 1 to 5. Example: with priority rows typed 3, 1, 2, 4 in
            ' that order, a type 6 promotion gets 1, a type 1 gets 2, a type 4 gets 3 and a type 5
            ' gets 4. A promotion that no row covers gets 0. discountNo is always written as 0.
            For Each pData As WebService_mPOS.SaleTable_OrderPromotion In mposOrderPromotionList

                discountNo = 0
                calculateOrder = 0

                For i As Integer = 0 To dtDiscountPrioriy.Rows.Count - 1
                    Dim disTypeID As Object = dtDiscountPrioriy.Rows(i)("DiscounTypeID")

                    If disTypeID = 1 Then

                        Select Case pData.iDiscountTypeID
                            Case 1, 3

                                calculateOrder = i + 1
                                Exit For

                        End Select

                    ElseIf disTypeID = 2 Then

                        Select Case pData.iDiscountTypeID
                            Case 4

                                calculateOrder = i + 1
                                Exit For

                        End Select

                    ElseIf disTypeID = 3 Then

                        Select Case pData.iDiscountTypeID
                            Case 1, 2, 3, 4, 5

                            Case Else
                                calculateOrder = i + 1
                                Exit For

                        End Select

                    ElseIf disTypeID = 4 Then

                        Select Case pData.iDiscountTypeID
                            Case 5
                                calculateOrder = i + 1
                                Exit For

                        End Select
                    End If
                Next

                ' Insert Promotion 
                transInfo.OrderPromotionDetailList.Add( _
                                    DataFromMPOS_OrderPromotionInfo.NewOrderPromotionInfo(pData.iOrderDetailID, pData.iDiscountTypeID, pData.iPromotionID, _
                                                                                        discountNo, 0, 0, _
                                                                                        calculateOrder, 0, _
                                                                                        pData.fDiscountPrice, pData.fPriceAfterDiscount))

                ' Insert PayByVoucherList
                Select Case pData.iDiscountTypeID
                    ' Only promotions of type 4 or 5 become pay-by-voucher entries, passed with
                    ' their coupon header, discount, type and promotion ID.
                    Case 4, 5


                        DataFromMPOS_PayByVoucherInfo.AddNewOrUpdatPayByVoucherInfoInList(transInfo.PayByVoucherList, _
                                                                                          pData.szCouponHeader, pData.fDiscountPrice, _
                                                                                          pData.iDiscountTypeID, _
                                                                                          pData.iPromotionID)

                End Select

            Next

            stepCheck = "Chec Data In PayByVoucherList"
            ' All coupon headers are checked with one query: each is escaped and quoted, the
            ' quoted headers are joined with commas, and the last ", " is cut off. Example:
            ' headers A and B give 'A', 'B'.
            If transInfo.PayByVoucherList.Count <> 0 Then


                Dim couponVoucherStr As String = ""
                For Each pvData As DataFromMPOS_PayByVoucherInfo In transInfo.PayByVoucherList
                    couponVoucherStr = couponVoucherStr & "'" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(If(pvData.CouponVoucherNo, "")) & "', "
                Next
                couponVoucherStr = Mid(couponVoucherStr, 1, Len(couponVoucherStr) - 2)


                Dim dtVoucherDetail As DataTable = ConvertDataMySQL.GetCouponVoucherDetail(dbUtil, conn, couponVoucherStr)

                For icount As Integer = 0 To transInfo.PayByVoucherList.Count - 1

                    ' The For bound was fixed at the original count, but entries can be removed
                    ' below. Decrementing icount makes the next pass revisit the index the
                    ' following entry moved into. This check ends the loop once icount reaches the
                    ' shrunken count. With two entries and the first removed, the pass with icount
                    ' = 1 sees Count = 1 and stops.
                    If icount = transInfo.PayByVoucherList.Count Then
                        Exit For
                    Else
                        Dim payByVouData As DataFromMPOS_PayByVoucherInfo = transInfo.PayByVoucherList(icount)

                        Dim rData() As DataRow = dtVoucherDetail.Select("VoucherHeader = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(If(payByVouData.CouponVoucherNo, "")) & "'")

                        If rData.Length <> 0 Then

                            ' A header found in the voucher table gets the transaction's terminal,
                            ' voucher number 1, the stored voucher type and the stored reuse flag.
                            payByVouData.VoucherComputerID = transInfo.ComputerID
                            payByVouData.VoucherID = 1
                            payByVouData.VoucherTypeID = CInt(rData(0)("VoucherTypeID"))
                            ' The stored coupon number gets "/1" appended, matching VoucherID 1
                            ' set above. The voucher lookup above ran on the bare header, before the
                            ' suffix was added.
                            payByVouData.CouponVoucherNo = payByVouData.CouponVoucherNo & "/1"
                            payByVouData.ReuseCoupon = CInt(rData(0)("ReuseCoupon"))
                            payByVouData.ReferenceNo = ""

                            ' Type 5 entries take their original amount from the stored promotion
                            ' discount amount for their price group; other types store 0.
                            If payByVouData.TypeID = 5 Then
                                payByVouData.OriginalAmount = ConvertDataMySQL.GetPromotionDiscountAmount(dbUtil, conn, payByVouData.PriceGroupID)
                            Else
                                payByVouData.OriginalAmount = 0
                            End If

                            ' Every type 4 or 5 promotion of this transaction with the same price
                            ' group is tied to the voucher: VoucherID 1 and LinkID set to the
                            ' voucher type.
                            For Each oPData As DataFromMPOS_OrderPromotionInfo In transInfo.OrderPromotionDetailList
                                Select Case oPData.TypeID
                                    Case 4, 5

                                        If oPData.PriceGroupID = payByVouData.PriceGroupID Then
                                            oPData.VoucherID = 1
                                            oPData.LinkID = payByVouData.VoucherTypeID
                                        End If

                                End Select
                            Next
                        Else
                            ' A coupon or voucher whose header has no row in the voucher detail
                            ' table is dropped from the pay-by-voucher list. The linking loop above
                            ' is not run for it.
                            transInfo.PayByVoucherList.RemoveAt(icount)
                            icount = icount - 1
                        End If

                    End If

                Next

            End If

            ' --- End Part Convert OrderPromotion ---

            ' --- Convert OrderDetail Part ---
            stepCheck = "Insert Data From MPOSOrder To OrderDetailList"
            ' The order and link lists and the receipt price totals are reset before the order
            ' loop accumulates into them.
            transInfo.OrderDetailList = New List(Of DataFromMPOS_OrderDetailInfo)
            transInfo.OrderLinkDetailList = New List(Of DataFromMPOS_OrderProductLinkInfo)
            transInfo.ReceiptProductRetailPrice = 0
            transInfo.ReceiptSalePrice = 0
            transInfo.ReceiptDiscount = 0
            transInfo.ReceiptTotalAmount = 0

            ' OrderID is shared with the child converters through ByRef, so a flexible child or
            ' comment takes the next number and the following main order continues after it.
            ' Example: an order with two flexible children gets 1, the children 2 and 3, and the
            ' next order 4.
            Dim orderID As Integer = 0
            Dim orData As DataFromMPOS_OrderDetailInfo
            For Each pData As WebService_mPOS.SaleTable_OrderDetail In mposOrderList

                orData = New DataFromMPOS_OrderDetailInfo

                orderID = orderID + 1
                orData.OrderID = orderID
                orData.ProductID = pData.iProductID
                orData.ProductSetType = pData.iProductTypeID


                ' A sale mode of 0 from the terminal is stored as 1; flexible children inherit it
                ' and their price lookup uses it.
                If pData.iSaleMode = 0 Then pData.iSaleMode = 1 ' Set Default SaleMode ClosePrice To Normal Price
                orData.SaleMode = pData.iSaleMode

                orData.Amount = pData.fQty
                orData.Price = pData.fPricePerUnit

                ' The terminal sends a line total, so the retail price is divided by quantity to
                ' get a per-unit price. Example: retail 90 for quantity 3 gives 30 per unit.
                orData.RetailPrice = pData.fRetailPrice / orData.Amount

                ' Set Order Status 
                orData.OrderStatusID = SetOrderStatusFromMPOSOrder(transInfo.TransactionStatusID, _
                                                                   orData.ProductSetType, _
                                                                   orData.RetailPrice, _
                                                                   pData.iStatusID, False)

                ' VAT type and submit time set here are copied to every flexible child and comment
                ' of this order.
                orData.VATType = pData.iVatType

                orData.SubmitOrderDateTime = transInfo.PaidTime
                orData.SubmitOrderDateTimeString = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(orData.SubmitOrderDateTime)


                ' Sets line totals and sale price from the per-unit prices and clears the discount
                ' columns; promotions are applied to the sale price later, once every line exists.
                SetProductPriceInOrder(orData, orData.RetailPrice, orData.Price, orData.Amount, pData.fPriceDiscountAmount)

                orData.OrderComment = ""
                orData.OrderComputerID = transInfo.ComputerID
                orData.OrderStaffID = transInfo.OpenStaffID
                orData.OrderTableID = 0
                orData.HasServiceCharge = 1

                ' The terminal's order ID is kept so promotions, flexible children and comments
                ' can be matched back to this line.
                orData.FromMPOSOrderID = pData.iOrderDetailID

                ' Insert To OrderDetailList
                transInfo.OrderDetailList.Add(orData)

                ' Convert Child And Create OrderLink
                If Not pData.xListChildOrderSetLinkType7 Is Nothing Then
                    If pData.xListChildOrderSetLinkType7.Count > 0 Then

                        stepCheck = "Insert OrderLink "
                        ' Get Product Detail From DB
                        Dim productIDStr As String = ""
                        ' Prices for all flexible children of this order are read with one query;
                        ' their product IDs are joined with commas and the trailing separator
                        ' removed.
                        For Each flex As WebService_mPOS.POSData_ChildOrderSetLinkType7Info In pData.xListChildOrderSetLinkType7
                            productIDStr = productIDStr & flex.iProductID & ", "
                        Next
                        If productIDStr <> "" Then
                            productIDStr = Mid(productIDStr, 1, Len(productIDStr) - 2)
                        Else
                            productIDStr = "-1"
                        End If

                        ' Catalogue prices are read for the transaction's sale date.
                        Dim dtPrice As DataTable = ConvertDataMySQL.GetProductPrice(dbUtil, conn, transInfo.SaleDateString, productIDStr)
                        ' End Get Product Price

                        For Each flex As WebService_mPOS.POSData_ChildOrderSetLinkType7Info In pData.xListChildOrderSetLinkType7
                            ' Each child becomes an OrderDetail line plus an order link to this
                            ' order, advancing orderID.
                            ConvertMPOSProductInFlexibleIntoOrderList(flex, dtPrice, orData, orderID, transInfo)
                        Next


                    End If
                End If

                ' Convert Comment/ Create OrderCommentDetail And OrderProductCommentLink
                If Not pData.xListCommentInfo Is Nothing Then

                    stepCheck = "Insert Comment Order"
                    ' Comments on the main order advance orderID as well, including unpriced ones
                    ' that add no OrderDetail line.
                    For Each cData As WebService_mPOS.POSData_CommentInfo In pData.xListCommentInfo
                        ConvertMPOSCommentIntoOrderList(cData, orData, orderID, transInfo)
                    Next

                End If

            Next

            'Vat
            For Each oData As DataFromMPOS_OrderDetailInfo In transInfo.OrderDetailList

                ' ------------- Insert OrderDiscountDetail Here ---------------
                stepCheck = "Set All OrderDiscountDetail From OrderPromotionList"
                ' Promotions are matched to lines by terminal order ID. A match sets the
                ' promotion's POS OrderID, adds its discount to the column for its type, and
                ' lowers the line's sale price. Example: total 100 with a type 1 discount of 10
                ' and a type 4 discount of 5 ends with member discount 10, coupon discount 5 and
                ' sale price 85. Types outside 1 to 6 still lower the sale price.
                For Each oPromotion As DataFromMPOS_OrderPromotionInfo In transInfo.OrderPromotionDetailList
                    If oPromotion.FromMPOSOrderID = oData.FromMPOSOrderID Then
                        oPromotion.OrderID = oData.OrderID
                        Select Case oPromotion.TypeID
                            Case 1
                                oData.MemberDiscount = oData.MemberDiscount + oPromotion.DiscountPrice

                            Case 3
                                oData.StaffDiscount = oData.StaffDiscount + oPromotion.DiscountPrice

                            Case 2
                                oData.PricePromotionDiscount = oData.PricePromotionDiscount + oPromotion.DiscountPrice

                            Case 4
                                oData.CouponDiscount = oData.CouponDiscount + oPromotion.DiscountPrice

                            Case 5
                                oData.VoucherDiscount = oData.VoucherDiscount + oPromotion.DiscountPrice

                            Case 6
                                oData.OtherDiscount = oData.OtherDiscount + oPromotion.DiscountPrice

                        End Select

                        oData.SalePrice = oData.SalePrice - oPromotion.DiscountPrice

                    End If
                Next
                ' --------- End Insert OrderDiscountDetail And OrderDiscountPromotionDetailn ---------

                UpdateTransactionSalePrice(oData, transInfo)

            Next

            ' After all lines, the transaction's exclude-VAT amount, service charge, service
            ' charge VAT and other income with its VAT are added to the receipt sale price.
            transInfo.ReceiptSalePrice = transInfo.ReceiptSalePrice + _
                                        (transInfo.TransactionExcludeVAT + transInfo.ServiceCharge + _
                                        transInfo.ServiceChargeVAT + transInfo.OtherIncome + transInfo.OtherIncomeVAT)


            ' --- End Convert OrderDetail Part ---

            ' --- Calculate CommissionPrice ---
            If transInfo.OrderLinkDetailList.Count > 0 Then
                ' Commission is shared out only when flexible children exist.
                stepCheck = "Calculate Commission For OrderLink"
                CalculateCommissionPriceInOrderLinkList(transInfo)
            End If
            ' --- End Calculate CommissionPrice ---

            If transInfo.OrderCommentWithPriceList.Count > 0 Or transInfo.OrderCommentDetailList.Count > 0 Then
                ' Links comments to their parents' POS OrderIDs after every OrderID is final.
                stepCheck = "Set OrderLinkID For Comment Order"
                SetOrderLinkIDForCommentList(transInfo)
            End If

        Catch ex As Exception
            ' The step and exception are logged here, then rethrown so the caller's catch turns
            ' them into a False result.
            POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, stepCheck & " : " & ex.ToString)
            Throw ex
        End Try
    End Sub

#End Region

#Region "Convert Cash Out Transaction"
    ' =================================================================================
    ' ============================= Convert Cash Out Transaction ======================
    ' =================================================================================
    Private Shared Function ConvertMPOSCashOutTransactionToPOSCashOutTransaction(ByVal mposCashOutTrans As WebService_mPOS.SaleData_CashInOutTransaction, _
                                                                                 ByVal currentTransactionID As Integer, _
                                                                                 ByVal shopID As Integer, _
                                                                                 ByVal posSessionList As List(Of DataFromMPOS_SessionInfo)) As DataFromMPOS_CashOutTransactionInfo

        ' --- Set Transaction Part -----
        Dim posTrans As New DataFromMPOS_CashOutTransactionInfo
        ' A cash-out gets a running number 1, 2, 3 here, rebased when it is inserted.
        posTrans.TransactionID = currentTransactionID
        ' Terminal and session terminal both come from the cash-out's iCompID.
        posTrans.ComputerID = mposCashOutTrans.iCompID

        Dim dtTime As DateTime
        ' Same missing-time rule as sale transactions: a Date.MinValue result is stored as the
        ' literal NULL.
        dtTime = ConvertDataUtilModule.ReturnDateTimeFromString(mposCashOutTrans.szCashOutDateTime)
        If dtTime <> Date.MinValue Then
            posTrans.CashOutDateTime = dtTime
            posTrans.CashOutDateTimeString = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(dtTime)
        Else
            posTrans.CashOutDateTime = Date.MinValue
            posTrans.CashOutDateTimeString = "NULL"
        End If

        posTrans.CashOutStaffID = mposCashOutTrans.iStaffID

        Dim saleDate As Date
        saleDate = ConvertDataUtilModule.ReturnDateTimeFromString(mposCashOutTrans.szCashOutDate)

        posTrans.CashOutDate = saleDate
        posTrans.CashOutDateString = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate)
        ' The shop is the import's shop parameter, not a value from the cash-out record.
        posTrans.ShopID = shopID

        posTrans.DocType = mposCashOutTrans.iDocType
        posTrans.ReceiptYear = mposCashOutTrans.iReceiptYear
        posTrans.ReceiptMonth = mposCashOutTrans.iReceiptMonth
        posTrans.ReceiptID = mposCashOutTrans.iReceiptID

        If mposCashOutTrans.szReceiptNo Is Nothing Then mposCashOutTrans.szReceiptNo = ""
        posTrans.ReceiptNo = mposCashOutTrans.szReceiptNo
        posTrans.ReceiptNo = ""

        posTrans.TransactionStatusID = mposCashOutTrans.iStatusID
        posTrans.TotalCashOutPrice = mposCashOutTrans.fTotalPrice
        posTrans.CashMovement = mposCashOutTrans.iMovement

        ' The cash-out's session is mapped through the same session list as the sale transactions.
        posTrans.SessionID = DataFromMPOS_SessionInfo.GetPOSSessionIDFromMPOSSessionID(posSessionList, CStr(mposCashOutTrans.iSessionID))
        posTrans.SessionComputerID = mposCashOutTrans.iCompID

        ' Void Transaction
        posTrans.VoidStaffID = mposCashOutTrans.iVoidStaffID
        If mposCashOutTrans.szVoidReason Is Nothing Then mposCashOutTrans.szVoidReason = ""
        posTrans.VoidReason = mposCashOutTrans.szVoidReason

        dtTime = ConvertDataUtilModule.ReturnDateTimeFromString(mposCashOutTrans.szVoidDateTime)
        If dtTime <> Date.MinValue Then
            posTrans.VoidTime = dtTime
            posTrans.VoidTimeString = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(dtTime)
        Else
            posTrans.VoidTime = Date.MinValue
            posTrans.VoidTimeString = "NULL"
        End If

        ' Answer
        If mposCashOutTrans.szCashOutNote Is Nothing Then mposCashOutTrans.szCashOutNote = ""
        posTrans.TransactionNote = mposCashOutTrans.szCashOutNote
        posTrans.CashOutReference = ""
        If mposCashOutTrans.szUDDID Is Nothing Then mposCashOutTrans.szUDDID = ""
        posTrans.CashOutUDDID = mposCashOutTrans.szUDDID

        Return posTrans
        ' --- End Convert Transaction Part -----

    End Function

    ''' <summary>
    ''' Converts the lines of one cash-out. OrderIDs run from 1 per cash-out, product code and name
    ''' come from the preloaded cash-out product table (empty when the product is missing or the
    ''' values are null), and each line's status is derived with the cash-out rules.
    ''' </summary>
    Private Shared Sub ConvertMPOSCashOutOrderToPOSCashOutOrder(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                                ByVal dtCashOutProduct As DataTable, _
                                                                ByVal mposCashOutOrderList As List(Of WebService_mPOS.SaleData_CashInOutDetail), _
                                                                ByRef cashOutTransInfo As DataFromMPOS_CashOutTransactionInfo)

        ' --- Convert OrderDetail Part ---
        cashOutTransInfo.CashOutOrderDetailList = New List(Of DataFromMPOS_CashOutOrderDetailInfo)

        Dim orderID As Integer = 0
        Dim coOrData As DataFromMPOS_CashOutOrderDetailInfo
        For Each pData As WebService_mPOS.SaleData_CashInOutDetail In mposCashOutOrderList

            coOrData = New DataFromMPOS_CashOutOrderDetailInfo

            orderID = orderID + 1
            coOrData.OrderID = orderID
            coOrData.ProductID = pData.iProductID

            Dim rData() As DataRow = dtCashOutProduct.Select("ProductID = " & pData.iProductID)
            If rData.Length = 0 Then
                coOrData.ProductCode = ""
                coOrData.ProductName = ""
            Else
                ' Null columns are replaced in the shared DataTable row itself, so later lines for
                ' the same product read the empty string directly.
                If IsDBNull(rData(0)("ProductCode")) Then rData(0)("ProductCode") = ""
                If IsDBNull(rData(0)("ProductName")) Then rData(0)("ProductName") = ""
                coOrData.ProductCode = rData(0)("ProductCode")
                coOrData.ProductName = rData(0)("ProductName")
            End If

            coOrData.CashOutPrice = pData.fCashOutPrice
            coOrData.CashOutType = pData.iCashOutType

            coOrData.OrderStatusID = SetOrderStatusFromMPOSOrder(cashOutTransInfo.TransactionStatusID, _
                                                                 0, 0, pData.iStatusID, True)

            coOrData.FromMPOSOrderID = pData.iOrderID

            ' Insert To OrderDetailList
            cashOutTransInfo.CashOutOrderDetailList.Add(coOrData)

        Next
        ' --- End Convert OrderDetail Part ---
    End Sub
#End Region

#Region "Convert Comment/ Product In Flexible"

    ''' <summary>
    ''' Derives an order line status. A positive terminal status is kept, except that 3 becomes 4
    ''' for sales and 4 becomes 3 for cash-outs. Otherwise the transaction status decides: 5, 8, 12
    ''' or 13 give 4 for sales and 3 for cash-outs; any other gives 1, except a sale line of type 0,
    ''' 1 or 7 with zero per-unit retail price, which gives 5. Example: type 0, retail 0, terminal
    ''' status 0, transaction status 2 returns 5.
    ''' </summary>
    Private Shared Function SetOrderStatusFromMPOSOrder(ByVal transactionStatusID As Integer, _
                                                        ByVal productSetType As Integer, _
                                                        ByVal retailPricePerUnit As Decimal, _
                                                        ByVal mposOrderStatusID As Integer, _
                                                        ByVal isForCashOut As Boolean) As Integer
        ' Zero and negative terminal statuses are both handled by the derived rules below.
        If mposOrderStatusID <= 0 Then
            Select Case transactionStatusID
                Case 5, 8, 12, 13

                    If isForCashOut = False Then
                        Return 4
                    Else
                        Return 3
                    End If

                Case Else
                    Select Case productSetType
                        Case 0, 1, 7
                            If retailPricePerUnit = 0 Then
                                If isForCashOut = False Then
                                    Return 5
                                Else
                                    Return 1
                                End If
                            Else
                                Return 1

                            End If
                        ' Types -6, 14 and 15 get the same result as any other type; only 0, 1 and
                        ' 7 can reach 5.
                        Case -6, 14, 15
                            Return 1

                        Case Else
                            Return 1

                    End Select

            End Select
        Else
            Select Case mposOrderStatusID
                Case 3
                    If isForCashOut = False Then
                        mposOrderStatusID = 4
                    End If

                Case 4
                    If isForCashOut Then
                        mposOrderStatusID = 3
                    End If


            End Select
            Return mposOrderStatusID

        End If
    End Function

    ''' <summary>
    ''' Turns one terminal comment into POS data for its parent line and advances the shared
    ''' OrderID. A priced comment becomes a type 0 OrderDetail line plus a comment-with-price link;
    ''' an unpriced one is added to or updated in OrderCommentDetailList, keyed to the parent's
    ''' terminal order ID, with its quantity converted to Integer. The unpriced comment's OrderID is
    ''' consumed, but no OrderDetail line uses it.
    ''' </summary>
    Private Shared Sub ConvertMPOSCommentIntoOrderList(ByVal mposComment As WebService_mPOS.POSData_CommentInfo, _
                                                        ByVal parentOrder As DataFromMPOS_OrderDetailInfo, _
                                                        ByRef currentOrderID As Integer, _
                                                        ByRef transInfo As DataFromMPOS_OrderTransactionInfo)

        Dim comOData As New DataFromMPOS_OrderDetailInfo
        currentOrderID = currentOrderID + 1
        comOData.OrderID = currentOrderID
        comOData.ProductID = mposComment.iCommentID

        If mposComment.fCommentPrice <> 0 Then
            comOData.ProductSetType = 15 ' Case Comment With Price
        Else
            comOData.ProductSetType = 14 ' Case Comment No Price
        End If

        ' Sale mode, VAT type and submit time follow the parent line.
        comOData.SaleMode = parentOrder.SaleMode

        comOData.Amount = mposComment.fCommentQty
        comOData.Price = mposComment.fCommentPrice
        comOData.RetailPrice = mposComment.fCommentPrice
        comOData.OrderStatusID = SetOrderStatusFromMPOSOrder(transInfo.TransactionStatusID, _
                                                             comOData.ProductSetType, _
                                                             comOData.RetailPrice, 0, False)
        comOData.VATType = parentOrder.VATType
        comOData.SubmitOrderDateTime = parentOrder.SubmitOrderDateTime
        comOData.SubmitOrderDateTimeString = parentOrder.SubmitOrderDateTimeString

        ' The comment price serves as both retail and unit price; its discount goes into
        ' TotalDiscountPrice.
        SetProductPriceInOrder(comOData, mposComment.fCommentPrice, mposComment.fCommentPrice, mposComment.fCommentQty, mposComment.fDiscountPrice)

        comOData.OrderComment = ""
        comOData.OrderComputerID = transInfo.ComputerID
        comOData.OrderStaffID = transInfo.OpenStaffID
        comOData.OrderTableID = 0
        comOData.HasServiceCharge = 1

        ' The comment's own terminal order ID lets promotions aimed at it find its line.
        comOData.FromMPOSOrderID = mposComment.iOrderID

        Select Case comOData.ProductSetType
            Case 14

                DataFromMPOS_OrderCommentDetail.AddOrUpdateOrderCommentDetail( _
                                                    comOData.ProductID, _
                                                    "", CInt(comOData.Amount), _
                                                    parentOrder.FromMPOSOrderID, _
                                                    transInfo.OrderCommentDetailList)
            Case 15
                ' A priced comment is stored as an ordinary product (type 0) in OrderDetail. Its
                ' status was computed above while the type was still 15, so the zero-price rule
                ' for types 0, 1 and 7 never applies to it.
                comOData.ProductSetType = 0
                transInfo.OrderDetailList.Add(comOData)
                transInfo.OrderCommentWithPriceList.Add( _
                                            DataFromMPOS_OrderCommentWithPrice.NewOrderCommentWithPrice( _
                                                                                comOData.OrderID, _
                                                                                comOData.ProductID, _
                                                                                comOData.ProductSetType, _
                                                                                parentOrder.FromMPOSOrderID))

        End Select


    End Sub

    ''' <summary>
    ''' Adds one flexible child as an OrderDetail line and an order link to its parent. A child the
    ''' terminal priced keeps that price and type 0. An unpriced one gets type -6, unit price 0 and
    ''' the catalogue price as retail, looked up for the parent's sale mode with a fallback to mode
    ''' 1 and clamped at 0. Comments on the child follow it, and the link starts from the child's
    ''' sale price or, when that is 0, its total retail price.
    ''' </summary>
    Private Shared Sub ConvertMPOSProductInFlexibleIntoOrderList(ByVal mposOrderInFlex As WebService_mPOS.POSData_ChildOrderSetLinkType7Info, _
                                                                 ByVal dtPrice As DataTable, _
                                                                 ByVal parentOrder As DataFromMPOS_OrderDetailInfo, _
                                                                 ByRef currentOrderID As Integer, _
                                                                 ByRef transInfo As DataFromMPOS_OrderTransactionInfo)


        Dim flData As New DataFromMPOS_OrderDetailInfo

        ' The child's OrderID is taken before its comments are converted, so the comments number
        ' after it.
        currentOrderID = currentOrderID + 1

        Dim isHasPriceInFlexible As Boolean
        Dim defaultPrice As Decimal

        ' Get Price
        Dim rData() As DataRow = dtPrice.Select("ProductID = " & mposOrderInFlex.iProductID _
                                                & " AND SaleMode = " & parentOrder.SaleMode)
        ' Falls back to sale mode 1 only when the parent's mode found no price and is not already
        ' 1.
        If rData.Length = 0 And parentOrder.SaleMode <> 1 Then
            rData = dtPrice.Select("ProductID = " & mposOrderInFlex.iProductID _
                                                    & " AND SaleMode = " & 1)
        End If

        ' A missing or negative catalogue price counts as 0.
        If rData.Length = 0 Then
            defaultPrice = 0
        Else
            defaultPrice = rData(0)("ProductPrice")
            If defaultPrice < 0 Then defaultPrice = 0
        End If

        ' CreateOrder
        flData.OrderID = currentOrderID
        flData.ProductID = mposOrderInFlex.iProductID

        flData.SaleMode = parentOrder.SaleMode
        flData.Amount = mposOrderInFlex.fProductQty
        ' A nonzero terminal price marks the child as priced; that flag picks the link table at
        ' insert time and keeps the child out of commission sharing.
        If mposOrderInFlex.fProductPrice <> 0 Then
            isHasPriceInFlexible = True

            flData.Price = mposOrderInFlex.fProductPrice
            flData.RetailPrice = mposOrderInFlex.fProductPrice
        Else
            isHasPriceInFlexible = False

            flData.Price = 0
            flData.RetailPrice = defaultPrice
        End If

        If isHasPriceInFlexible = False Then
            flData.ProductSetType = -6
        Else
            flData.ProductSetType = 0
        End If

        ' Unpriced children (type -6) get status 1 unless the transaction status forces the void
        ' value, because the zero-price rule covers only types 0, 1 and 7.
        flData.OrderStatusID = SetOrderStatusFromMPOSOrder(transInfo.TransactionStatusID, _
                                                                 flData.ProductSetType, _
                                                                 flData.RetailPrice, 0, False)

        flData.VATType = parentOrder.VATType
        flData.SubmitOrderDateTime = parentOrder.SubmitOrderDateTime
        flData.SubmitOrderDateTimeString = parentOrder.SubmitOrderDateTimeString

        SetProductPriceInOrder(flData, flData.RetailPrice, flData.Price, flData.Amount, mposOrderInFlex.fDiscountPrice)

        If mposOrderInFlex.szOrderComment Is Nothing Then
            flData.OrderComment = ""
        Else
            flData.OrderComment = mposOrderInFlex.szOrderComment
        End If
        flData.OrderComputerID = transInfo.ComputerID
        flData.OrderStaffID = transInfo.OpenStaffID
        flData.OrderTableID = 0
        flData.HasServiceCharge = 1

        flData.FromMPOSOrderID = mposOrderInFlex.iOrderID

        transInfo.OrderDetailList.Add(flData)

        ' Create Comment Order
        If Not mposOrderInFlex.xListCommentInfo Is Nothing Then
            For Each cm As WebService_mPOS.POSData_CommentInfo In mposOrderInFlex.xListCommentInfo

                ' Convert Comment
                ConvertMPOSCommentIntoOrderList(cm, flData, currentOrderID, transInfo)

            Next
        End If

        ' Add To CommisionList
        Dim salePrice As Decimal
        ' Example: an unpriced child with catalogue price 20 and quantity 2 still has sale price 0
        ' here, so the link starts from 40; a priced child starts from its sale price.
        If flData.SalePrice <> 0 Then
            salePrice = flData.SalePrice
        Else
            salePrice = flData.TotalRetailPrice
        End If

        ' The link stores the parent's terminal order ID; CalculateCommissionPriceInOrderLinkList
        ' later resolves it to the parent's POS OrderID.
        transInfo.OrderLinkDetailList.Add(DataFromMPOS_OrderProductLinkInfo.NewOrderProductLinkInfo( _
                                                                                                    flData.OrderID, _
                                                                                                    flData.ProductID, _
                                                                                                    salePrice, _
                                                                                                    flData.VATType, _
                                                                                                    mposOrderInFlex.iPGroupID, mposOrderInFlex.iSetGroupNo, _
                                                                                                    parentOrder.FromMPOSOrderID, _
                                                                                                    isHasPriceInFlexible))


    End Sub

#End Region

#Region "Calculate All Price In Order"
    ''' <summary>
    ''' Resets the pricing fields of one order line: totals are unit and retail price times
    ''' quantity, every discount column is 0, TotalDiscountPrice holds the terminal's discount, and
    ''' the sale price starts equal to the total price. It runs for every line before promotions are
    ''' applied, since it would wipe the discount columns that step fills.
    ''' </summary>
    Private Shared Sub SetProductPriceInOrder(ByRef oData As DataFromMPOS_OrderDetailInfo, _
                                              ByVal retailPrice As Decimal, ByVal price As Decimal, _
                                              ByVal amount As Decimal, ByVal totalDiscountPrice As Decimal)

        oData.TotalPrice = price * amount
        oData.TotalRetailPrice = retailPrice * amount

        oData.PromotionPriceID = 0
        oData.PromotionNPriceID = 0

        oData.MemberDiscount = 0
        oData.StaffDiscount = 0
        oData.CouponDiscount = 0
        oData.VoucherDiscount = 0
        oData.PricePromotionDiscount = 0

        oData.OtherDiscount = 0
        oData.EachOtherDiscount = 0

        oData.TotalDiscountPrice = totalDiscountPrice

        oData.SalePrice = oData.TotalPrice

    End Sub

    ''' <summary>
    ''' Adds one order's retail price, discount, sale price and quantity to the receipt totals
    ''' zeroed in ConvertMPOSOrderToPOSOrder. It is called once per order, after that order's
    ''' promotions are applied.
    ''' </summary>
    Private Shared Sub UpdateTransactionSalePrice(ByVal oData As DataFromMPOS_OrderDetailInfo, ByRef transInfo As DataFromMPOS_OrderTransactionInfo)


        ' Unpriced flexible children (type -6) contribute their total price, which is 0, as
        ' retail, so they add nothing unless a promotion lowered their sale price. Other lines
        ' contribute total retail price, and their discount is retail minus sale price. Example:
        ' retail 120 and sale 100 add 120 to retail and 20 to discount.
        Select Case oData.ProductSetType
            Case -6
                transInfo.ReceiptProductRetailPrice = transInfo.ReceiptProductRetailPrice + oData.TotalPrice
                transInfo.ReceiptDiscount = transInfo.ReceiptDiscount + (oData.TotalPrice - oData.SalePrice)

            Case Else
                transInfo.ReceiptProductRetailPrice = transInfo.ReceiptProductRetailPrice + oData.TotalRetailPrice
                transInfo.ReceiptDiscount = transInfo.ReceiptDiscount + (oData.TotalRetailPrice - oData.SalePrice)

        End Select

        ' The quantity total adds every line's amount, flexible children and priced comments
        ' included.
        transInfo.ReceiptSalePrice = transInfo.ReceiptSalePrice + oData.SalePrice
        transInfo.ReceiptTotalAmount = transInfo.ReceiptTotalAmount + oData.Amount

    End Sub

    ''' <summary>
    ''' Shares each parent line's sale price among its unpriced flexible children as commission.
    ''' First pass: one parent entry per terminal parent order, with the parent's price and VAT
    ''' split by VAT type, plus the sum of the children's starting commission and the count of
    ''' nonzero ones. Second pass: each child gets its commission times parent price over that sum,
    ''' rounded, and the last nonzero child takes the remainder so the shares add up to the parent
    ''' price. Priced children are skipped.
    ''' </summary>
    Private Shared Sub CalculateCommissionPriceInOrderLinkList(ByRef transInfo As DataFromMPOS_OrderTransactionInfo)


        Dim commissionPrice As Decimal
        Dim commissionPriceVAT As Decimal

        Dim parentList As New List(Of DataFromMPOS_OrderParentLinkInfo)

        Dim parentData As DataFromMPOS_OrderParentLinkInfo
        Dim isExist As Boolean

        For Each flexData As DataFromMPOS_OrderProductLinkInfo In transInfo.OrderLinkDetailList

            parentData = New DataFromMPOS_OrderParentLinkInfo

            isExist = False
            ' A parent already seen reuses its entry and its POS OrderID.
            For Each parentData In parentList
                If parentData.FromMPOSOrderID = flexData.MPOSOrderLinkID Then
                    isExist = True
                    flexData.OrderLinkID = parentData.OrderLinkID
                    Exit For
                End If
            Next

            ' New parent: it is found by terminal order ID among the order lines, and its POS
            ' OrderID becomes the link's OrderLinkID.
            If isExist = False Then
                Dim salePrice As Decimal
                Dim saleVAT As Decimal
                For Each oData As DataFromMPOS_OrderDetailInfo In transInfo.OrderDetailList
                    If flexData.MPOSOrderLinkID = oData.FromMPOSOrderID Then

                        flexData.OrderLinkID = oData.OrderID

                        salePrice = oData.SalePrice
                        ' VAT type 2 keeps the price and computes VAT from it, type 1 takes the
                        ' VAT out of the price, and type 0 has no VAT.
                        Select Case oData.VATType
                            Case 2
                                ' Case Include VAT
                                saleVAT = pRoMiSeUtil.pRoMiSeUtil.CalculateProductVAT(salePrice, transInfo.VATPercent)
                            Case 1
                                ' Case Extrac VAT
                                saleVAT = salePrice - pRoMiSeUtil.pRoMiSeUtil.CalculateProductPriceExcludeVAT(salePrice, transInfo.VATPercent)
                                salePrice = salePrice - saleVAT
                            Case 0
                                ' Case No VAT
                                saleVAT = 0
                        End Select

                        parentData = DataFromMPOS_OrderParentLinkInfo.NewParentLinkInfo(oData.OrderID, oData.VATType, _
                                                                              salePrice, saleVAT, _
                                                                              oData.FromMPOSOrderID)
                        parentList.Add(parentData)

                        ' -------------- Set Parent Price ---------------
                        Exit For
                    End If
                Next
            End If

            ' Only unpriced children take part; their starting commission is split into net and
            ' VAT by the child's VAT type, then added to the parent's sums.
            If flexData.IsFlexibleWithPrice = False Then

                ' Calculate Commission For OrderLink Data
                Select Case flexData.VATType
                    Case 2
                        ' Case Include VAT
                        flexData.CommissionPriceVAT = pRoMiSeUtil.pRoMiSeUtil.CalculateProductVAT(flexData.CommissionPrice, transInfo.VATPercent)
                    Case 1
                        ' Case Extrac VAT
                        flexData.CommissionPriceVAT = flexData.CommissionPrice - pRoMiSeUtil.pRoMiSeUtil.CalculateProductPriceExcludeVAT(flexData.CommissionPrice, transInfo.VATPercent)

                        flexData.CommissionPrice = flexData.CommissionPrice - flexData.CommissionPriceVAT

                    Case 0
                        ' Case No VAT
                        flexData.CommissionPriceVAT = 0
                End Select

                ' Calculate For SummaryPrice For Calculate Commission
                parentData.SummaryOrderPrice = parentData.SummaryOrderPrice + flexData.CommissionPrice
                parentData.SummaryOrderPriceVAT = parentData.SummaryOrderPriceVAT + flexData.CommissionPriceVAT

                ' Children with zero commission are not counted, so they never become the last
                ' child that takes the remainder.
                If flexData.CommissionPrice <> 0 Then
                    parentData.TotalOrderInList = parentData.TotalOrderInList + 1
                End If

            End If

        Next

        ' Update Data To List
        For Each pData As DataFromMPOS_OrderParentLinkInfo In parentList

            ' Remaining amounts start at the parent's full price and VAT and count down as shares
            ' are handed out.
            pData.ParentSalePriceLeft = pData.ParentSalePrice
            pData.ParentSalePriceVATLeft = pData.ParentSalePriceVAT
            pData.TotalOrderInListLeft = pData.TotalOrderInList

            Dim isNotFoundLastData As Boolean = True

            For Each fData As DataFromMPOS_OrderProductLinkInfo In transInfo.OrderLinkDetailList
                ' Set All LinkPrice Of Same  OrderLinkID
                If fData.OrderLinkID = pData.OrderLinkID And fData.IsFlexibleWithPrice = False Then
                    If fData.CommissionPrice <> 0 Then
                        pData.TotalOrderInListLeft = pData.TotalOrderInListLeft - 1

                        ' The last nonzero child takes whatever price and VAT are still left.
                        If pData.TotalOrderInListLeft = 0 Then
                            commissionPrice = pData.ParentSalePriceLeft
                            commissionPriceVAT = pData.ParentSalePriceVATLeft
                        Else
                            ' Proportional share rounded to two decimals through a formatted
                            ' string. Example: children of 40 and 40 under a parent of 100 give
                            ' the first 40 × 100 / 80 = 50.00 before the whole-number step below,
                            ' and the last one the rest.
                            commissionPrice = Format(fData.CommissionPrice * pData.ParentSalePrice / pData.SummaryOrderPrice, "0.00")

                            ' VAT on the share is computed from the rounded net price.
                            commissionPriceVAT = pRoMiSeUtil.pRoMiSeUtil.CalculateProductVAT(commissionPrice, transInfo.VATPercent)

                            ' When net plus VAT is not a whole number, the gross is rounded to a
                            ' whole number and split again into net and VAT.
                            If isNotFoundLastData = True Then
                                Dim tPriceVAT As Decimal = Format(commissionPrice + commissionPriceVAT, "0")
                                If tPriceVAT <> commissionPrice + commissionPriceVAT Then
                                    commissionPrice = Format(tPriceVAT, "0")
                                    commissionPriceVAT = commissionPrice - pRoMiSeUtil.pRoMiSeUtil.CalculateProductPriceExcludeVAT(commissionPrice, transInfo.VATPercent)
                                    commissionPrice = commissionPrice - commissionPriceVAT
                                End If
                            End If

                            ' The running remainders shrink by each share handed out; the final
                            ' child receives what is left.
                            pData.ParentSalePriceLeft = pData.ParentSalePriceLeft - commissionPrice
                            pData.ParentSalePriceVATLeft = pData.ParentSalePriceVATLeft - commissionPriceVAT

                        End If

                        ' The assigned share replaces the starting commission on the link, with
                        ' its VAT stored separately.
                        fData.CommissionPrice = commissionPrice
                        fData.CommissionPriceVAT = commissionPriceVAT
                    Else
                        ' Children with zero commission stay at 0 and do not reduce the remainder.
                        fData.CommissionPrice = 0
                        fData.CommissionPriceVAT = 0
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Resolves parents for comments: each comment stores its parent's terminal order ID, and the
    ''' first order line with that FromMPOSOrderID supplies the POS OrderID. An unpriced comment
    ''' stores it as ForOrderID, a priced one as OrderLinkID. A comment whose parent is not found
    ''' keeps its previous value.
    ''' </summary>
    Private Shared Sub SetOrderLinkIDForCommentList(ByRef transInfo As DataFromMPOS_OrderTransactionInfo)
        For Each cData As DataFromMPOS_OrderCommentDetail In transInfo.OrderCommentDetailList
            For Each oData As DataFromMPOS_OrderDetailInfo In transInfo.OrderDetailList
                If cData.MPOSOrderLinkID = oData.FromMPOSOrderID Then
                    cData.ForOrderID = oData.OrderID
                    Exit For
                End If
            Next
        Next

        ' Priced comments are resolved the same way, first match wins.
        For Each cData As DataFromMPOS_OrderCommentWithPrice In transInfo.OrderCommentWithPriceList
            For Each oData As DataFromMPOS_OrderDetailInfo In transInfo.OrderDetailList
                If cData.MPOSOrderLinkID = oData.FromMPOSOrderID Then
                    cData.OrderLinkID = oData.OrderID
                    Exit For
                End If
            Next
        Next

    End Sub

#End Region

#End Region

#Region "Insert Inventory Data"

    ''' <summary>
    ''' Imports inventory documents. After conversion, one serializable transaction reserves a
    ''' document ID, deletes stored copies of documents that already exist, assigns new IDs to new
    ''' documents, inserts documents and details in batches, and stores the next free ID. Existing
    ''' documents keep their stored IDs and are rewritten. Example: a reserved start of 40 and
    ''' documents new, existing 7, new get IDs 40, 7 and 41, and the stored next ID becomes 42.
    ''' </summary>
    Public Shared Function InsertInventoryDocumentDataFromMPOSInToDB(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                                                ByVal inventoryDataListFromMPOS As List(Of WebService_mPOS.POSData_InventoryDocument), _
                                                                                ByVal shopID As Integer, _
                                                                                ByRef resultText As String) As Boolean


        ' Passed to the document ID reservation together with the shop.
        Dim intLogData As Integer = 1


        Dim doclist As New List(Of DataFromMPOS_Document)

        ' -------------------- Section For Convert Data From MPOS List To POS Data List ------------------------
        Dim stepCheck As String = "Convert Data From MPOS List To POS Document/ DocDetail List"

        ' A conversion failure returns before the transaction starts, with resultText from the
        ' conversion.
        If ConvertInventoryDataFromMPOSToDocumentList(dbUtil, conn, inventoryDataListFromMPOS, shopID, doclist, resultText) = False Then
            Return False
        End If


        Dim insertManyQuery As New System.Text.StringBuilder
        Dim insertManyDetailQuery As New System.Text.StringBuilder

        Dim currentCount As Integer
        ' Counts the new IDs handed out, so the next free ID is the reserved start plus this
        ' count.
        Dim runningIDUsed As Integer = 0

        Dim currentDateTime As String = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(POSDBSQLFront.POSUtilSQL.GetServerCurrentDateTime(dbUtil, conn))

        stepCheck = "Insert Data To Database"
        Dim transConn As MySqlTransaction = conn.BeginTransaction(IsolationLevel.Serializable)
        Try

            ' -------------------------- Interest Part For Convert And Insert Data To POS DB ------------------------

            ' Get Current New DocumentID
            Dim newRunningDocumentID As Integer
            ' The next-free-ID update at the end runs in this same transaction, so a rollback
            ' leaves it as it was.
            newRunningDocumentID = POSDBSQLFront.POSDocumentIDSQL.GetNewDocumentID(dbUtil, conn, transConn, intLogData, shopID)


            ' Insert Or Update Data
            Dim performInsert As Boolean
            Dim insertOther As String
            ' First pass collects the IDs of documents that already exist and deletes them in
            ' batches of just over 1000, with the same Count + 1 flush pattern as the sale import.
            ' The builder and counter end empty, ready for the insert pass.
            For icount As Integer = 0 To doclist.Count
                'Check For Start Transaction
                If icount = 0 Then
                    performInsert = False
                ElseIf icount = doclist.Count Then
                    performInsert = True
                ElseIf currentCount > 1000 Then
                    performInsert = True
                Else
                    performInsert = False
                End If

                'Perform Insert Transaction
                If performInsert = True Then


                    ' Delete Old Data And Insert Document Data
                    stepCheck = "Delete Exist Document In Database"
                    insertOther = insertManyQuery.ToString
                    If insertOther <> "" Then
                        insertOther = Mid(insertOther, 1, Len(insertOther) - 2)
                        ConvertDataMySQL.DeleteExistDocumentData(dbUtil, conn, transConn, insertOther, shopID)
                    End If
                    insertManyQuery = New System.Text.StringBuilder
                    currentCount = 0

                End If

                If icount = doclist.Count Then
                    Exit For
                Else

                    Dim docData As DataFromMPOS_Document = doclist.Item(icount)

                    If docData.IsExistInDB = True Then
                        insertManyQuery.Append(docData.DocumentID & ", ")
                        currentCount = currentCount + 1
                    End If

                End If

            Next

            ' Second pass builds document and detail tuples; the batch size is counted in detail
            ' rows only.
            For icount As Integer = 0 To doclist.Count
                'Check For Start Transaction
                If icount = 0 Then
                    performInsert = False
                ElseIf icount = doclist.Count Then
                    performInsert = True
                ElseIf currentCount > 1000 Then
                    performInsert = True
                Else
                    performInsert = False
                End If

                'Perform Insert Transaction
                If performInsert = True Then

                    ' Insert Document And DocDetail
                    stepCheck = "Insert Document To Database"
                    insertOther = insertManyQuery.ToString
                    If insertOther <> "" Then
                        insertOther = Mid(insertOther, 1, Len(insertOther) - 2)
                        ConvertDataMySQL.InsertGroupOfDocument(dbUtil, conn, transConn, insertOther)
                    End If

                    stepCheck = "Insert DocDetail To Database"
                    insertOther = insertManyDetailQuery.ToString
                    If insertOther <> "" Then
                        insertOther = Mid(insertOther, 1, Len(insertOther) - 2)
                        ConvertDataMySQL.InsertGroupOfDocDetail(dbUtil, conn, transConn, insertOther)
                    End If


                    insertManyQuery = New System.Text.StringBuilder
                    insertManyDetailQuery = New System.Text.StringBuilder
                    currentCount = 0

                End If

                If icount = doclist.Count Then
                    Exit For
                Else


                    Dim docData As DataFromMPOS_Document = doclist.Item(icount)

                    ' New documents replace their conversion running number with the reserved
                    ' start plus the count used so far.
                    If docData.IsExistInDB = False Then
                        docData.DocumentID = newRunningDocumentID + runningIDUsed
                        runningIDUsed = runningIDUsed + 1
                    End If


                    ' Several columns are passed fixed zeros for every document.
                    insertManyQuery.Append(ConvertDataMySQL.StringForDocument(docData.DocumentID, docData.ShopID, _
                                                         docData.VendorID, docData.VendorGroupID, docData.VendorShopID, _
                                                         docData.DocumentTypeID, docData.DocumentYear, docData.DocumentMonth, docData.DocumentNumber, _
                                                         docData.DocumentStatus, docData.DocumentDateString, _
                                                         docData.InsertBy, docData.UpdateBy, docData.ApproveBy, _
                                                         docData.VoidBy, docData.ReceiveBy, _
                                                         docData.InvoiceRef, docData.DocumentIDRef, docData.DocIDRefShopID, _
                                                         docData.ProductLevelID, _
                                                         docData.ToInvID, docData.FromInvID, _
                                                         0, 0, _
                                                         docData.DocumentNote, docData.InsertDateString, docData.UpdateDateString, _
                                                         docData.ApproveDateString, docData.CancelDateString, _
                                                         docData.DocumentVATType, docData.DocumentVATPercent, 0, 0, docData.UDDID) & ", ")

                    ' Insert DocDetail 
                    For Each cData As DataFromMPOS_DocDetail In docData.DocDetailList

                        insertManyDetailQuery.Append(ConvertDataMySQL.StringForDocDetail(docData.DocumentID, docData.ShopID, _
                                                                                       cData.DocDetailID, cData.ProductID, cData.UnitSmallID, _
                                                                                       cData.Amount, cData.ProductDiscount, cData.ProductTax, _
                                                                                       cData.ProductPricePerUnit, cData.Markup, cData.PricePerUnitBeforeMark, cData.ProductTaxType, _
                                                                                       cData.UnitName, cData.UnitSmallAmount, cData.UnitLargeID, cData.ProductNetPrice) & ", ")
                        ' Only detail rows advance the batch counter.
                        currentCount = currentCount + 1

                    Next

                End If

            Next

            ' -------------------- End Convert And Insert Data To Database ------------------------------


            ' Update NextMaxDocumentID
            POSDBSQLFront.POSDocumentIDSQL.UpdateNextMaxDocumentIDInMaxDocumentID(dbUtil, conn, transConn, newRunningDocumentID + runningIDUsed, shopID, 0)

            ' The commit covers the deletes, the inserts and the next-ID update together.
            transConn.Commit()
        Catch ex2 As Exception
            ' Roll back
            resultText = stepCheck & vbLf & ex2.ToString
            ' On failure the rollback removes every change of this import, and resultText names
            ' the step that failed.
            transConn.Rollback()
            Return False
        End Try

        resultText = ""
        Return True


    End Function

    ''' <summary>
    ''' Converts uploaded inventory documents into POS documents. All product IDs are gathered for
    ''' one material query, existing documents are found by UUID in one query, and then each
    ''' document and its lines are converted. New documents get running numbers 1, 2, 3 that the
    ''' insert step replaces with reserved IDs; existing ones keep their stored IDs.
    ''' </summary>
    Private Shared Function ConvertInventoryDataFromMPOSToDocumentList(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                                    ByVal inventoryDataListFromMPOS As List(Of WebService_mPOS.POSData_InventoryDocument), _
                                                                    ByVal shopID As Integer, _
                                                                    ByRef documentDataList As List(Of DataFromMPOS_Document), _
                                                                    ByRef resultText As String) As Boolean


        Dim stepCheck As String = ""

        Dim currentDocumentID As Integer = 1

        documentDataList = New List(Of DataFromMPOS_Document)

        ' The shop's VAT percent is read outside the Try and applies to every converted document.
        Dim defaultVATPercent As Decimal = ConvertDataMySQL.GetShopVATPercent(dbUtil, conn, shopID)

        Try

            stepCheck = "Get All MaterialID For Document"
            Dim allMaterialStr As New System.Text.StringBuilder
            ' Product IDs from all documents are joined into one comma list; duplicates are kept.
            For Each docData As WebService_mPOS.POSData_InventoryDocument In inventoryDataListFromMPOS
                For Each mData As WebService_mPOS.POSData_DocDetail In docData.xAryInvDocDetail
                    allMaterialStr.Append(mData.iProductID & ", ")
                Next
            Next

            Dim allMaterialIDString As String = allMaterialStr.ToString
            If allMaterialIDString <> "" Then
                allMaterialIDString = Mid(allMaterialIDString, 1, Len(allMaterialIDString) - 2)
            Else
                allMaterialIDString = "-1" ' For No Data In Query
            End If

            Dim dtMaterial As DataTable = ConvertDataMySQL.GetMaterialDataAndUnitRatio(dbUtil, conn, allMaterialIDString)


            'Get UUID of Exist Document in this mpos document list 
            stepCheck = "Get Exist Document From Database."
            Dim dtExistDoc As DataTable = ConvertDataMySQL.GetExistDocumentFromMPOSDocument(dbUtil, conn, inventoryDataListFromMPOS, shopID)


            For Each docData As WebService_mPOS.POSData_InventoryDocument In inventoryDataListFromMPOS

                ' Convert Document Data
                stepCheck = "Convert Document Data"
                Dim posDoc As DataFromMPOS_Document = ConvertMPOSDocumentToPOSDocument(docData.xInvDocument, _
                                                                                        dtExistDoc, _
                                                                                        currentDocumentID, _
                                                                                        defaultVATPercent)

                ' Convert DocDetailData
                stepCheck = "Convert DocDetail"
                ConvertMPOSDocDetailToPOSDocDetail(docData.xAryInvDocDetail, _
                                                   dtMaterial, posDoc)

                stepCheck = "Insert DocumentData Into List"
                documentDataList.Add(posDoc)

                ' Only new documents advance the running number.
                If posDoc.IsExistInDB = False Then
                    currentDocumentID = currentDocumentID + 1
                End If


            Next

        Catch ex As Exception

            resultText = stepCheck & vbLf & ex.ToString
            Return False

        End Try

        resultText = ""
        Return True


    End Function

    ''' <summary>
    ''' Converts one document header. A UUID match in the existing-document table reuses the stored
    ''' DocumentID and ShopID and marks the document as existing; otherwise it gets the given
    ''' running ID and the terminal's shop. Approval and void fields follow the status: 2, 3 and 4
    ''' are approved by the updating staff at the update time, 99 is approved and voided the same
    ''' way, and any other status leaves them empty. Dates equal to Date.MinValue become the literal
    ''' NULL.
    ''' </summary>
    Private Shared Function ConvertMPOSDocumentToPOSDocument(ByVal mposDoc As WebService_mPOS.POSData_Document, _
                                                           ByVal dtExistDocData As DataTable, _
                                                           ByVal currentRunningDocumentID As Integer, _
                                                           ByVal defaultVATPercent As Decimal) As DataFromMPOS_Document

        Dim posDocument As New DataFromMPOS_Document


        ' If DocumentData IsExistInDB
        Dim rData() As DataRow = dtExistDocData.Select("DocumentUDDID = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(mposDoc.szUDID) & "'")

        If rData.Length = 0 Then
            posDocument.DocumentID = currentRunningDocumentID
            posDocument.ShopID = mposDoc.iShopID
            posDocument.IsExistInDB = False
        Else
            posDocument.DocumentID = rData(0)("DocumentID")
            posDocument.ShopID = rData(0)("ShopID")
            posDocument.IsExistInDB = True
        End If

        'Document Part
        posDocument.VendorID = 0
        posDocument.VendorGroupID = 0
        posDocument.VendorShopID = 0
        posDocument.DocumentTypeID = mposDoc.iDocumentTypeID
        posDocument.DocumentStatus = mposDoc.iDocumentStatus

        posDocument.DocumentDate = ConvertDataUtilModule.ReturnDateTimeFromString(mposDoc.szDocumentDate)
        posDocument.DocumentDateString = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(posDocument.DocumentDate)
        posDocument.DocumentYear = mposDoc.iDocumentYear
        posDocument.DocumentMonth = mposDoc.iDocumentMonth
        posDocument.DocumentNumber = mposDoc.iDocumentNo

        ' Product level is set to the terminal's shop ID.
        posDocument.ProductLevelID = mposDoc.iShopID

        posDocument.ToInvID = 0
        posDocument.FromInvID = 0

        posDocument.InvoiceRef = ""
        posDocument.DocumentIDRef = 0
        posDocument.DocIDRefShopID = 0

        If mposDoc.szDocumentRemark Is Nothing Then mposDoc.szDocumentRemark = ""
        posDocument.DocumentNote = mposDoc.szDocumentRemark

        ' Insert and update both take the terminal's updating staff.
        posDocument.InsertBy = mposDoc.iUpdateBy
        posDocument.UpdateBy = mposDoc.iUpdateBy

        Dim dataDate As Date = ConvertDataUtilModule.ReturnDateTimeFromString(mposDoc.szUpdateDate)

        ' Insert and update dates both come from the terminal's update date; an unreadable one
        ' becomes NULL through the checks below.
        posDocument.InsertDate = dataDate
        posDocument.UpdateDate = dataDate

        ' Check Assume Document Status
        Select Case posDocument.DocumentStatus
            Case 2
                ' Auto approved
                posDocument.ApproveBy = mposDoc.iUpdateBy
                posDocument.VoidBy = 0
                posDocument.ApproveDate = dataDate
                posDocument.CancelDate = Date.MinValue

            Case 3, 4 ' Checking
                ' Auto Check
                posDocument.ApproveBy = mposDoc.iUpdateBy
                posDocument.VoidBy = 0
                posDocument.ApproveDate = dataDate
                posDocument.CancelDate = Date.MinValue

            Case 99
                ' Auto Void
                posDocument.ApproveBy = mposDoc.iUpdateBy
                posDocument.VoidBy = mposDoc.iUpdateBy

                posDocument.ApproveDate = dataDate
                posDocument.CancelDate = dataDate

            Case Else ' Wait For Approve
                ' Waiting For Approved
                posDocument.ApproveBy = 0
                posDocument.VoidBy = 0
                posDocument.ApproveDate = Date.MinValue
                posDocument.CancelDate = Date.MinValue

        End Select

        posDocument.ReceiveBy = 0

        If posDocument.InsertDate <> Date.MinValue Then
            posDocument.InsertDateString = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(posDocument.InsertDate)
        Else
            posDocument.InsertDateString = "NULL"
        End If

        If posDocument.UpdateDate <> Date.MinValue Then
            posDocument.UpdateDateString = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(posDocument.UpdateDate)
        Else
            posDocument.UpdateDateString = "NULL"
        End If

        If posDocument.ApproveDate <> Date.MinValue Then
            posDocument.ApproveDateString = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(posDocument.ApproveDate)
        Else
            posDocument.ApproveDateString = "NULL"
        End If

        If posDocument.CancelDate <> Date.MinValue Then
            posDocument.CancelDateString = pRoMiSeUtil.pRoMiSeUtil.FormatDateTimeForMySQL(posDocument.CancelDate)
        Else
            posDocument.CancelDateString = "NULL"
        End If

        posDocument.DocumentVATType = 0
        ' VAT type is always 0 and the percent is the shop default.
        posDocument.DocumentVATPercent = defaultVATPercent

        If mposDoc.szUDID Is Nothing Then mposDoc.szUDID = ""
        posDocument.UDDID = mposDoc.szUDID

        Return posDocument
        ' End Part Convert DocumentData

    End Function

    ''' <summary>
    ''' Converts detail lines, dropping any whose product is not in the material table; DocDetailID
    ''' numbers only the kept lines. Units are matched with the terminal's unit as the large unit,
    ''' falling back to the material's row with both ratios 1; the small-unit amount is quantity
    ''' times small ratio over large ratio. Example: small ratio 12, large 1 and quantity 2 give 24.
    ''' Without a unit row, both unit IDs are the terminal unit and the small amount equals the
    ''' quantity.
    ''' </summary>
    Private Shared Sub ConvertMPOSDocDetailToPOSDocDetail(ByVal mposDocDetailList As List(Of WebService_mPOS.POSData_DocDetail), _
                                                          ByVal dtMaterialData As DataTable, _
                                                          ByRef docData As DataFromMPOS_Document)


        docData.DocDetailList = New List(Of DataFromMPOS_DocDetail)

        Dim materialUnitRatio As Decimal

        Dim cDocDetailData As DataFromMPOS_DocDetail

        Dim docDetailRunning As Integer = 0
        For Each mData As WebService_mPOS.POSData_DocDetail In mposDocDetailList

            cDocDetailData = New DataFromMPOS_DocDetail

            Dim rData() As DataRow = dtMaterialData.Select("MaterialID = " & mData.iProductID)
            ' The material check comes first, so lines with unknown products never consume a
            ' DocDetailID.
            If rData.Length <> 0 Then
                docDetailRunning = docDetailRunning + 1
                cDocDetailData.DocDetailID = docDetailRunning
                cDocDetailData.ProductID = mData.iProductID
                cDocDetailData.Amount = mData.fProductAmount

                cDocDetailData.ProductPricePerUnit = 0
                cDocDetailData.Markup = 0
                cDocDetailData.PricePerUnitBeforeMark = 0
                cDocDetailData.ProductDiscount = 0
                cDocDetailData.ProductTax = 0
                cDocDetailData.ProductTaxType = 0
                cDocDetailData.ProductNetPrice = 0

                ' Add UnitRatio Later
                rData = dtMaterialData.Select("MaterialID = " & mData.iProductID & " AND UnitLargeID = " & mData.iProductUnit)
                If rData.Length = 0 Then
                    rData = dtMaterialData.Select("MaterialID = " & mData.iProductID & " AND UnitLargeRatio = 1 AND UnitSmallRatio= 1")
                End If

                If rData.Length > 0 Then
                    cDocDetailData.UnitName = CStr(rData(0)("UnitLargeName"))
                    cDocDetailData.UnitLargeID = CInt(rData(0)("UnitLargeID"))
                    cDocDetailData.UnitSmallID = CInt(rData(0)("UnitSmallID"))


                    ' A zero large ratio is set to 1 in the shared DataTable row, which avoids
                    ' dividing by zero here and for later lines of the same material.
                    If rData(0)("UnitLargeRatio") = 0 Then rData(0)("UnitLargeRatio") = 1

                    materialUnitRatio = rData(0)("UnitSmallRatio") / rData(0)("UnitLargeRatio")
                    cDocDetailData.UnitSmallAmount = cDocDetailData.Amount * materialUnitRatio

                Else
                    cDocDetailData.UnitName = ""
                    cDocDetailData.UnitLargeID = mData.iProductUnit
                    cDocDetailData.UnitSmallID = mData.iProductUnit
                    cDocDetailData.UnitSmallAmount = mData.fProductAmount
                End If

                ' Insert To MaterialList
                docData.DocDetailList.Add(cDocDetailData)

            End If
        Next

    End Sub

#Region "Generate Stock Document"

    ''' <summary>
    ''' Rebuilds one day's stock documents for a shop from stored sales. A first transaction
    ''' refreshes the sale document history, then the day's material documents are deleted and
    ''' recreated in steps: normal sales, voids, each other payment type, and redeem sales when the
    ''' shop uses that feature. Each create step runs in its own transaction, drops its temp table
    ''' after committing, and on failure rolls back and rethrows so the outer catch logs the error
    ''' and returns False.
    ''' </summary>
    Private Shared Function GenerateStockDocumentFromSaleForOneDay(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                                   ByVal shopID As Integer, ByVal docStaffID As Integer, _
                                                                   ByVal comID As Integer, ByVal saleDate As Date, _
                                                                   ByVal updateDate As String, _
                                                                   ByRef resultText As String) As Boolean

        Dim isShowLog As Boolean = False

        Dim conTrans As MySqlTransaction
        Dim headOrBranchID As Integer
        Dim dtOtherPayment As DataTable
        Dim allOtherSaleDocTypeStr As String

        Dim saleDateString As String
        Dim historyDate As Date

        Dim stepCheck As String = ""
        Dim i As Integer
        Dim j As Integer
        Try

            headOrBranchID = ConvertDataMySQL.GetHeadOrBranch(dbUtil, conn)
            dtOtherPayment = ConvertDataMySQL.ListOtherReceiptHeaderPayment(dbUtil, conn)

            stepCheck = "Clear Sale Material Document "
            If isShowLog Then POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, stepCheck)

            ' Document types deleted and recreated: a fixed list plus the sale and void document
            ' types of every other-payment row, appended as pairs.
            allOtherSaleDocTypeStr = "20, 21,60,61"
            For i = 0 To dtOtherPayment.Rows.Count - 1
                allOtherSaleDocTypeStr = allOtherSaleDocTypeStr & (", " & dtOtherPayment.Rows(i)("SaleDocumentTypeID") & ", " & dtOtherPayment.Rows(i)("VoidDocumentTypeID"))
            Next


            ' Clear SaleMaterialDocument
            conTrans = conn.BeginTransaction(IsolationLevel.Serializable)
            Try
                ' History cut-off: the first day of the sale month moved back one month. Example:
                ' day 15 of a month gives day 1 of the previous month.
                historyDate = saleDate.AddDays(1 - saleDate.Day)
                saleDateString = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(historyDate.AddMonths(-1))
                ConvertDataMySQL.ClearSaleDocumentHistoryFromMPOS(dbUtil, conn, conTrans, shopID, saleDateString)
                ConvertDataMySQL.InsertAllSaleDocumentToSaleDocumentHistoryFromMPOSForOneDay(dbUtil, conn, conTrans, shopID, _
                                                                                             pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate), _
                                                                                             allOtherSaleDocTypeStr)
                conTrans.Commit()
            Catch ex4 As Exception
                ' A failure in the history step is rolled back and not reported; generation
                ' continues with the next step.
                conTrans.Rollback()
            End Try

            ' The day's sale material documents of all listed types are deleted outside any
            ' transaction, before the recreate steps.
            TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.DeleteSaleMaterialDocumentForRecalculateSaleStock(dbUtil, conn, saleDate, saleDate, shopID, allOtherSaleDocTypeStr)


            ' ************ Prepare Data For Normal Sale Stock Document ****************
            stepCheck = "Prepare Data For ReCreate Sale Stock Document For Normal Sale"
            If isShowLog Then POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, stepCheck)
            ' Normal sale documents use type 20, as passed to the create step below.
            TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.PrepareDataForReCreateSaleMaterialStockDocumentForOneDayOneShopForDocument( _
                                                                                                dbUtil, conn, _
                                                                                                shopID, _
                                                                                                8, _
                                                                                                saleDate, comID, _
                                                                                                "2,5,8", _
                                                                                                "1,3,5,4")

            ' [20121213-2] Add [Material Use Check]
            If isShowLog Then
                stepCheck = "Material Use In Sale Count = " & ConvertDataMySQL.CountMaterialUseInSale(dbUtil, conn, comID)
                POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, stepCheck)
            End If

            ' Create Sale Material StockDocument
            conTrans = conn.BeginTransaction(IsolationLevel.Serializable)
            Try
                stepCheck = "Create Sale Stock Document For Normal Sale"
                ' Normal sales are created as document type 20; the temp table is dropped only
                ' after a successful commit.
                TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.CreateSaleStockMaterialForDocument(dbUtil, conn, conTrans, headOrBranchID, _
                                                                                                                            "OrderTransaction", _
                                                                                                                            20, _
                                                                                                                            docStaffID, comID, True, updateDate)

                conTrans.Commit()

                ' Drop Temp Table
                TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.DropSaleDocumentTempTable(dbUtil, conn, comID)

            Catch ex As Exception
                conTrans.Rollback()
                Throw ex
            End Try
            ' ************ End Prepare Data For Normal Sale Stock Document ****************

            ' ************ Prepare Data For Void Sale Stock Document ****************
            stepCheck = "Prepare Data For ReCreate Sale Stock Document For Void"
            If isShowLog Then POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, stepCheck)
            ' Voids are prepared with narrower status lists and created as document type 21.
            TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.PrepareDataForReCreateSaleMaterialStockDocumentForOneDayOneShopForDocument( _
                                                                                                dbUtil, conn, _
                                                                                                shopID, _
                                                                                                8, _
                                                                                                saleDate, comID, _
                                                                                                "2,8", _
                                                                                                "4")
            ' Create Sale Material StockDocument
            conTrans = conn.BeginTransaction(IsolationLevel.Serializable)
            Try

                stepCheck = "Create Sale Stock Document For Void"
                TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.CreateSaleStockMaterialForDocument( _
                                                                                                        dbUtil, conn, conTrans, headOrBranchID, _
                                                                                                        "OrderTransaction", _
                                                                                                        21, _
                                                                                                        docStaffID, comID, True, updateDate)

                conTrans.Commit()

                ' Drop Temp Table
                TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.DropSaleDocumentTempTable(dbUtil, conn, comID)

            Catch ex As Exception
                conTrans.Rollback()

                Throw ex
            End Try
            ' ************ End Prepare Data For Void Sale Stock Document ****************


            ' Generate Stock Document For Other Payment Type
            For j = 0 To dtOtherPayment.Rows.Count - 1

                ' ************ Prepare Data For Other Sale Stock Document ****************
                stepCheck = "Prepare Data For Other Payment (" & dtOtherPayment.Rows(j)("SaleDocumentTypeID") & ")"
                If isShowLog Then POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, stepCheck)
                ' Each other-payment row gets its own prepare and create pass with its sale
                ' document type, and its voids are written with its void document type in the same
                ' transaction.
                TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.PrepareDataForReCreateSaleMaterialStockDocumentForOneDayOneShopForDocument( _
                                                                                                    dbUtil, conn, _
                                                                                                    shopID, _
                                                                                                    CInt(dtOtherPayment.Rows(j)("SaleDocumentTypeID")), _
                                                                                                    saleDate, comID, _
                                                                                                    "11,12,13", _
                                                                                                    "1,3,5,4")
                conTrans = conn.BeginTransaction(IsolationLevel.Serializable)
                Try

                    stepCheck = "Create Data For Other Payment (" & dtOtherPayment.Rows(j)("SaleDocumentTypeID") & ") : Normal Sale"
                    TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.CreateSaleStockMaterialForDocument( _
                                                                                                    dbUtil, conn, conTrans, headOrBranchID, _
                                                                                                    "OrderTransaction", _
                                                                                                    CInt(dtOtherPayment.Rows(j)("SaleDocumentTypeID")), _
                                                                                                    docStaffID, comID, False, updateDate)

                    stepCheck = "Create Data For Other Payment (" & dtOtherPayment.Rows(j)("VoidDocumentTypeID") & ") : Void"
                    TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.CreateAmountAndPriceMaterialDocDetailFromVoid( _
                                                                                                        dbUtil, conn, conTrans, headOrBranchID, _
                                                                                                        -1, -1, shopID, shopID, _
                                                                                                        "OrderTransaction", "OrderDetail", _
                                                                                                        CInt(dtOtherPayment.Rows(j)("SaleDocumentTypeID")), _
                                                                                                        CInt(dtOtherPayment.Rows(j)("VoidDocumentTypeID")), _
                                                                                                        saleDate, docStaffID, comID, "13", _
                                                                                                        "4", _
                                                                                                        updateDate)

                    conTrans.Commit()

                    ' Drop Temp Table
                    TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.DropSaleDocumentTempTable(dbUtil, conn, comID)

                Catch ex As Exception
                    conTrans.Rollback()
                    Throw ex
                End Try


            Next

            ' Redeem Type
            Dim isRedeemFeatureUse As Boolean = ConvertDataMySQL.HasRedeemFeature(dbUtil, conn, shopID)
            ' Redeem sales are rebuilt as document type 60 only when the shop has the redeem
            ' feature.
            If isRedeemFeatureUse Then

                stepCheck = "Prepare Data For Redeem Sale "
                If isShowLog Then POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, stepCheck)
                TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.PrepareDataForReCreateSaleMaterialStockDocumentFromRedeemForOneDayOneShopForDocument( _
                                                                                                                        dbUtil, conn, _
                                                                                                                        shopID, _
                                                                                                                        60, _
                                                                                                                        saleDate, comID, _
                                                                                                                        "2,5,8")

                ' Create Sale Material For Redeem Sale
                conTrans = conn.BeginTransaction(IsolationLevel.Serializable)
                Try

                    stepCheck = "Create Data For Redeem Sale"
                    TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.CreateSaleStockMaterialForDocument( _
                                                                                                        dbUtil, conn, conTrans, headOrBranchID, _
                                                                                                        "", 60, _
                                                                                                        docStaffID, comID, True, updateDate)


                    conTrans.Commit()

                    ' Drop Temp Table
                    TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.DropSaleDocumentTempTable(dbUtil, conn, comID)

                Catch ex As Exception
                    conTrans.Rollback()
                    Throw ex
                End Try
            End If

        Catch ex2 As Exception
            ' The logged error names the sale date and shop along with the failed step.
            resultText = stepCheck & " : " & ex2.ToString

            stepCheck = "Generate Sale Stock Error For One Day : SaleDate = " & Format(saleDate, "dd MMMM yyyy") & _
                        ", ShopID = " & shopID & " : " & resultText
            POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, stepCheck)
            Return False
        End Try

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds stock documents for one imported transaction. Stored documents for its UDDID are
    ''' deleted and temp data is prepared, then in one transaction: document type 8 creates a type
    ''' 20 document and, for statuses 5 and 8, a type 21 void document; any other document type
    ''' creates a stock-only document of that type and, for statuses 12 and 13, a void document with
    ''' the type returned for the transaction's payment.
    ''' </summary>
    Private Shared Function GenerateStockDocumentFromSaleForOneTransaction(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                                           ByVal transData As DataFromMPOS_OrderTransactionInfo, _
                                                                           ByVal docStaffID As Integer, _
                                                                           ByVal updateDate As String, _
                                                                           ByRef resultText As String) As Boolean


        Dim isShowLog As Boolean = False

        Dim conTrans As MySqlTransaction

        Dim stepCheck As String = ""
        Try

            Dim headOrBranchID As Integer = ConvertDataMySQL.GetHeadOrBranch(dbUtil, conn)
            ' Program properties for the transaction's shop and terminal, read with property type
            ' 0, are handed to the prepare step.
            Dim propList As List(Of pRoMiSeProgramProperty.ProgramPropertyFunction.ProgramProperty_Data) = pRoMiSeProgramProperty.ProgramPropertyFunction.ListProgramPropertyIntoList(dbUtil, conn, CType(0, pRoMiSeProgramProperty.ProgramPropertyFunction.PropertyProgramType), transData.ShopID, transData.ComputerID)


            stepCheck = "Clear Sale Material Document "
            If isShowLog Then POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, stepCheck)
            TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.DeleteSaleMaterialDocumentForCalculateStockFromMPOS(dbUtil, conn, transData.TransactionUDDID, pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(transData.SaleDate), transData.ShopID)


            ' ************ Prepare Data For Normal Sale Stock Document ****************
            stepCheck = "Prepare Data For Create Sale Stock Document For Normal Sale For Transaction UDDID = " & transData.TransactionUDDID
            If isShowLog Then POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, stepCheck)

            ' Create Sale Material StockDocument
            TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.PrepareDataForCreateSaleDocumentForOneTransactionForSaleDocument(dbUtil, conn, propList, transData.TransactionID, transData.ComputerID, "OrderTransaction", "OrderDetail", transData.ComputerID, False)

            ' [20121213-2] Add [Material Use Check]
            If isShowLog Then
                stepCheck = "Material Use In Sale Count = " & ConvertDataMySQL.CountMaterialUseInSale(dbUtil, conn, transData.ComputerID)
                POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, stepCheck)
            End If

            conTrans = conn.BeginTransaction(IsolationLevel.Serializable)
            Try

                If transData.DocType = 8 Then

                    stepCheck = "Create Sale Stock Document For Normal Sale"
                    TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.CreateSaleStockMaterialForDocumentFromMPOS(dbUtil, conn, _
                                                                                                                                        conTrans, headOrBranchID, _
                                                                                                                                        "OrderTransaction", transData.TransactionUDDID, _
                                                                                                                                        20, _
                                                                                                                                        docStaffID, transData.ComputerID, True, updateDate)

                    Select Case transData.TransactionStatusID

                        Case 5, 8
                            ' Create Sale Material StockDocument
                            stepCheck = "Create Sale Stock Document For Void For Transaction UDDID = " & transData.TransactionUDDID
                            TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.CreateSaleStockMaterialForDocumentFromMPOS( _
                                                                                                                    dbUtil, conn, _
                                                                                                                    conTrans, headOrBranchID, _
                                                                                                                    "OrderTransaction", transData.TransactionUDDID, _
                                                                                                                    21, _
                                                                                                                    docStaffID, transData.ComputerID, True, updateDate)

                    End Select
                Else

                    ' Create Sale Material StockDocument
                    stepCheck = "Create Sale Stock Document For Normal Sale - Stock Only"
                    TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.CreateSaleStockMaterialForDocumentFromMPOS(dbUtil, conn, _
                                                                                                                                        conTrans, headOrBranchID, _
                                                                                                                                        "OrderTransaction", transData.TransactionUDDID, transData.DocType, _
                                                                                                                                        docStaffID, transData.ComputerID, False, updateDate)

                    Select Case transData.TransactionStatusID

                        Case 12, 13

                            ' Create Sale Material StockDocument
                            stepCheck = "Create Sale Stock Document For Void - Stock Only For Transaction UDDID = " & transData.TransactionUDDID
                            Dim voidDocType As Integer = TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.GetVoidDocumentTypeFromPaymentType(dbUtil, conn, conTrans, transData.TransactionID, transData.ComputerID)
                            TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.CreateAmountAndPriceMaterialDocDetailFromVoid(dbUtil, conn, conTrans, headOrBranchID, _
                                                                                                                                    transData.TransactionID, transData.ComputerID, _
                                                                                                                                    transData.ShopID, transData.StockInvID, transData.TransactionUDDID, _
                                                                                                                                    "OrderTransaction", "OrderDetail", _
                                                                                                                                    transData.DocType, voidDocType, transData.SaleDate, _
                                                                                                                                    docStaffID, transData.ComputerID, "", "", updateDate)

                    End Select
                End If

                ' Temp data for the terminal is dropped only after commit; on failure the rollback
                ' is followed by a rethrow to the outer catch.
                conTrans.Commit()

                ' Drop Temp Table
                TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.DropSaleDocumentTempTable(dbUtil, conn, transData.ComputerID)

            Catch ex As Exception
                conTrans.Rollback()
                Throw ex
            End Try
            ' ************ End Prepare Data For Normal Sale Stock Document ****************


        Catch ex2 As Exception
            ' The logged error names the transaction ID and terminal.
            resultText = stepCheck & " : " & ex2.ToString

            stepCheck = "Generate Sale Stock Error For One Transaction : TransactionID = " & transData.TransactionID & ", ComputerID = " & transData.ComputerID & " : " & resultText

            POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, stepCheck)
            Return False
        End Try

        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Same generation as GenerateStockDocumentFromSaleForOneTransaction, but for a transaction
    ''' already stored, read by ID and terminal; every value comes from that row.
    ''' </summary>
    Public Shared Function GenerateStockDocumentFromSaleForOneTransactionForTest(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, _
                                                                               ByVal transID As Integer, ByVal transComID As Integer, _
                                                                               ByVal docStaffID As Integer, _
                                                                               ByVal updateDate As String, _
                                                                               ByRef resultText As String) As Boolean


        Dim isShowLog As Boolean = False

        Dim conTrans As MySqlTransaction

        Dim dtTransData As DataTable = POSDBSQLFront.POSManageTransaction.GetTransactionDetail(dbUtil, conn, transID, transComID, False)

        ' A transaction that is not found returns False without setting resultText.
        If dtTransData.Rows.Count = 0 Then
            Return False
        End If

        Dim stepCheck As String = ""
        Try

            Dim headOrBranchID As Integer = ConvertDataMySQL.GetHeadOrBranch(dbUtil, conn)
            Dim propList As List(Of pRoMiSeProgramProperty.ProgramPropertyFunction.ProgramProperty_Data) = pRoMiSeProgramProperty.ProgramPropertyFunction.ListProgramPropertyIntoList(dbUtil, conn, CType(0, pRoMiSeProgramProperty.ProgramPropertyFunction.PropertyProgramType), CInt(dtTransData.Rows(0)("ShopID")), CInt(dtTransData.Rows(0)("ComputerID")))

            stepCheck = "Clear Sale Material Document "
            If isShowLog Then POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, stepCheck)
            TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.DeleteSaleMaterialDocumentForCalculateStockFromMPOS(dbUtil, conn, dtTransData.Rows(0)("TransactionUDDID"), pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(dtTransData.Rows(0)("SaleDate")), dtTransData.Rows(0)("StockInvID"))


            ' ************ Prepare Data For Normal Sale Stock Document ****************
            stepCheck = "Prepare Data For Create Sale Stock Document For Normal Sale For Transaction UDDID = " & dtTransData.Rows(0)("TransactionUDDID")
            If isShowLog Then POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, stepCheck)

            ' Create Sale Material StockDocument
            TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.PrepareDataForCreateSaleDocumentForOneTransactionForSaleDocument(dbUtil, conn, propList, dtTransData.Rows(0)("TransactionID"), dtTransData.Rows(0)("ComputerID"), "OrderTransaction", "OrderDetail", dtTransData.Rows(0)("ComputerID"), False)

            ' [20121213-2] Add [Material Use Check]
            If isShowLog Then
                stepCheck = "Material Use In Sale Count = " & ConvertDataMySQL.CountMaterialUseInSale(dbUtil, conn, dtTransData.Rows(0)("ComputerID"))
                POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, stepCheck)
            End If

            conTrans = conn.BeginTransaction(IsolationLevel.Serializable)
            Try

                If dtTransData.Rows(0)("DocType") = 8 Then

                    stepCheck = "Create Sale Stock Document For Normal Sale"
                    TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.CreateSaleStockMaterialForDocumentFromMPOS(dbUtil, conn, _
                                                                                                                                        conTrans, headOrBranchID, _
                                                                                                                                        "OrderTransaction", dtTransData.Rows(0)("TransactionUDDID"), _
                                                                                                                                        20, _
                                                                                                                                        docStaffID, dtTransData.Rows(0)("ComputerID"), True, updateDate)


                    Select Case dtTransData.Rows(0)("TransactionStatusID")

                        Case 5, 8
                            ' Create Sale Material StockDocument
                            stepCheck = "Create Sale Stock Document For Void For Transaction UDDID = " & dtTransData.Rows(0)("TransactionUDDID")
                            TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.CreateSaleStockMaterialForDocumentFromMPOS( _
                                                                                                                    dbUtil, conn, _
                                                                                                                    conTrans, headOrBranchID, _
                                                                                                                    "OrderTransaction", dtTransData.Rows(0)("TransactionUDDID"), _
                                                                                                                    21, _
                                                                                                                    docStaffID, dtTransData.Rows(0)("ComputerID"), True, updateDate)


                    End Select
                Else

                    ' Create Sale Material StockDocument
                    stepCheck = "Create Sale Stock Document For Normal Sale - Stock Only"
                    TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.CreateSaleStockMaterialForDocumentFromMPOS(dbUtil, conn, _
                                                                                                                                        conTrans, headOrBranchID, _
                                                                                                                                        "OrderTransaction", dtTransData.Rows(0)("TransactionUDDID"), dtTransData.Rows(0)("DocType"), _
                                                                                                                                        docStaffID, dtTransData.Rows(0)("ComputerID"), False, updateDate)


                    Select Case dtTransData.Rows(0)("TransactionStatusID")

                        Case 12, 13

                            ' Create Sale Material StockDocument
                            stepCheck = "Create Sale Stock Document For Void - Stock Only For Transaction UDDID = " & dtTransData.Rows(0)("TransactionUDDID")
                            Dim voidDocType As Integer = TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.GetVoidDocumentTypeFromPaymentType(dbUtil, conn, conTrans, dtTransData.Rows(0)("TransactionID"), dtTransData.Rows(0)("ComputerID"))
                            TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.CreateAmountAndPriceMaterialDocDetailFromVoid(dbUtil, conn, conTrans, headOrBranchID, _
                                                                                                                                    dtTransData.Rows(0)("TransactionID"), dtTransData.Rows(0)("ComputerID"), _
                                                                                                                                    dtTransData.Rows(0)("ShopID"), dtTransData.Rows(0)("StockInvID"), dtTransData.Rows(0)("TransactionUDDID"), _
                                                                                                                                    "OrderTransaction", "OrderDetail", _
                                                                                                                                    dtTransData.Rows(0)("DocType"), voidDocType, dtTransData.Rows(0)("SaleDate"), _
                                                                                                                                    docStaffID, dtTransData.Rows(0)("ComputerID"), "", "", updateDate)


                    End Select
                End If

                conTrans.Commit()

                ' Drop Temp Table
                TransferTransAndGenSaleDoc.POSTransferTransactionAndGenerateSaleDocument.DropSaleDocumentTempTable(dbUtil, conn, dtTransData.Rows(0)("ComputerID"))

            Catch ex As Exception
                conTrans.Rollback()
                Throw ex
            End Try
            ' ************ End Prepare Data For Normal Sale Stock Document ****************


        Catch ex2 As Exception
            resultText = stepCheck & " : " & ex2.ToString

            stepCheck = "Generate Sale Stock Error : " & resultText
            POSDBSQLFront.POSUtilSQL.InsertErrorDetail(dbUtil, conn, stepCheck)
            Return False
        End Try

        resultText = ""
        Return True
    End Function
#End Region

#End Region

#Region "Retrieve End Day Data From POS To MPOS"

    ''' <summary>
    ''' Reads one day's sales for a shop and terminal back into the terminal's end-day structure;
    ''' the work is done by ConvertDataUtilModule.
    ''' </summary>
    Public Shared Function RetrieveSaleAllDataInOneDayFromDBToMPOSStructure(ByVal dbUtil As CDBUtil, _
                                                                              ByVal conn As MySqlConnection, _
                                                                              ByVal shopID As Integer, _
                                                                              ByVal computerID As Integer, _
                                                                              ByVal saleDate As Date, _
                                                                              ByRef saleTransactionDataFromMPOS As WebService_mPOS.POSData_EndDaySaleTransaction, _
                                                                              ByRef resultText As String) As Boolean

        ' Convert End Day
        Return ConvertDataUtilModule.GetSaleDataFromDBToMPOSStructure(dbUtil, conn, shopID, computerID, saleDate, _
                                                                      saleTransactionDataFromMPOS, resultText)

    End Function

    ''' <summary>
    ''' Same read for the terminal's most recent day with transactions.
    ''' </summary>
    Public Shared Function RetrieveLastSaleAllDataInOneDayFromDBToMPOSStructure(ByVal dbUtil As CDBUtil, _
                                                                          ByVal conn As MySqlConnection, _
                                                                          ByVal shopID As Integer, _
                                                                          ByVal computerID As Integer, _
                                                                          ByRef saleTransactionDataFromMPOS As WebService_mPOS.POSData_EndDaySaleTransaction, _
                                                                          ByRef resultText As String) As Boolean

        ' When no transaction date is found (Date.MinValue), today's date is used.
        Dim lastDate As Date = ConvertDataMySQL.GetLastDayOfTransaction(dbUtil, conn, shopID, computerID)
        If lastDate = Date.MinValue Then
            lastDate = Now.Date
        End If

        Return ConvertDataUtilModule.GetSaleDataFromDBToMPOSStructure(dbUtil, conn, shopID, computerID, lastDate, saleTransactionDataFromMPOS, resultText)

    End Function
#End Region


End Class
