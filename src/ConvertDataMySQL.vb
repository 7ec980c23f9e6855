Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSMySQL
Imports WebService_mPOS
Imports POSDBSQLFront.POSUtilSQL

''' <summary>
''' Shared helpers that read and rewrite the MySQL sale, session, cash-out and inventory-document
''' tables when mPOS data is imported. Every SQL text is built by concatenation. Date and date-time
''' arguments arrive as ready-made SQL literals such as the output of FormatDateTimeForMySQL, and
''' they are spliced in without added quotes. Text values pass through ReplaceSuitableStringForSQL.
''' Writers that take objTrans run inside the caller's transaction. The StringFor* builders each
''' return one "(...)" value tuple, and callers join many of them for the matching InsertGroupOf*
''' method.
''' </summary>
Friend Class ConvertDataMySQL

    ''' <summary>
    ''' Reports two things for one session date: whether a shop-wide end-day row exists, which is
    ''' the return value, and, through the ByRef flags, whether this computer has an end-terminal
    ''' row and whether that row is already marked ended. When hasEndTerminalTable is False the
    ''' terminal check is skipped, and both flags stay False. The shop-level test ignores
    ''' computerID.
    ''' </summary>
    Public Shared Function IsSessionEndDayExist(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal sessionDate As String, ByVal shopID As Integer, ByVal computerID As Integer, _
                                         ByVal hasEndTerminalTable As Boolean, ByRef endTerminalExist As Boolean, ByRef currentEndTerminalAlreadyEndDay As Boolean) As Boolean
        ' This flag is reset up front because it is only ever set to True below. Without the
        ' reset, a caller's stale True would survive when no terminal row is found.
        currentEndTerminalAlreadyEndDay = False

        Dim sql As String
        '******************************************
        '1. Check Current End Terminal first
        '******************************************
        If (hasEndTerminalTable = True) Then
            ' sessionDate is concatenated as-is, so the caller must pass a complete SQL date
            ' literal. shopID is matched against the ProductLevelID column.
            sql = "Select * From SessionEndTerminalDetail Where ProductLevelID = " & shopID & " AND SessionDate = " & sessionDate & " AND ComputerID = " & computerID
            Dim dtCurrentEndTerminal As DataTable = dbUtil.List(sql, objCnn)
            If (dtCurrentEndTerminal.Rows.Count = 0) Then
                endTerminalExist = False
            Else
                endTerminalExist = True
                ' Only the first matching row is inspected. A row counts as already ended only
                ' when IsEndTerminal equals 1; any other value, such as 0, leaves the flag False.
                If (dtCurrentEndTerminal.Rows(0)("IsEndTerminal") = 1) Then
                    currentEndTerminalAlreadyEndDay = True
                End If
            End If
        Else
            endTerminalExist = False
        End If

        '******************************************
        '2. Check End Day for whole shop later
        '******************************************
        sql = "Select * From SessionEndDayDetail Where ProductLevelID = " & shopID & " AND SessionDate = " & sessionDate
        ' Any row for the shop and date counts as ended, whatever its IsEndDay value is.
        Dim dtEndDay As DataTable = dbUtil.List(sql, objCnn)
        If (dtEndDay.Rows.Count = 0) Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Probes the schema by running "Show Fields" on two tables. A query that fails is taken to
    ''' mean the table is absent. The return value answers for SessionEndTerminalDetail, and the
    ''' ByRef flag answers for SessionEndTerminal_ReimportLog. The two probes are independent, so
    ''' either table can be present without the other.
    ''' </summary>
    Public Shared Function IsTableSessionEndTerminalExist(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByRef isTableEndTerminalLogExist As Boolean) As Boolean

        ' The result rows are discarded. Only success or an exception matters here.
        Dim sql As String = "Show Fields From SessionEndTerminal_ReimportLog "
        Try
            dbUtil.List(sql, objCnn)
            isTableEndTerminalLogExist = True
        Catch ex As Exception
            isTableEndTerminalLogExist = False
        End Try

        sql = "Show Fields From SessionEndTerminalDetail "
        Try
            dbUtil.List(sql, objCnn)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Computes the next SessionID for one computer as the current maximum plus one, read inside
    ''' the caller's transaction so that rows it has just inserted are counted. For example, if the
    ''' computer's highest SessionID is 7, the result is 8. With no sessions for that computer, MAX
    ''' gives NULL and the result is 1.
    ''' </summary>
    Public Shared Function GetNewSessionID(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal computerID As Integer) As Integer
        Dim sql As String = "Select Max(SessionID) + 1 as NewSessionID From Session Where ComputerID = " & computerID
        Dim dt As DataTable = dbUtil.List(sql, objCnn, objTrans)
        If (dt.Rows.Count = 0) Then
            Return 1
        Else
            ' An aggregate query always returns one row, so the NULL case is the usual path for a
            ' computer with no sessions. The zero-row branch above is only a guard.
            If (IsDBNull(dt.Rows(0)("NewSessionID"))) Then
                Return 1
            Else
                Return dt.Rows(0)("NewSessionID")
            End If
        End If

    End Function

    ''' <summary>
    ''' Lists every session of one computer on one date, ordered by SessionID. The caller must pass
    ''' sessionDate as a complete SQL literal.
    ''' </summary>
    Public Shared Function GetExistSessionData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal sessionDate As String, ByVal computerID As Integer) As DataTable

        Dim sql As String = "Select * From Session Where SessionDate = " & sessionDate & " AND ComputerID = " & computerID & " Order By ComputerID, SessionID "
        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Looks up sessions by their UDDID. The UDDID is escaped and quoted here, and the date must
    ''' already be a SQL literal. The result usually holds one row, or none when the session has not
    ''' been imported.
    ''' </summary>
    Public Shared Function GetExistSessionData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal sessionDate As String, ByVal computerID As Integer, ByVal sessionUDDID As String) As DataTable

        Dim sql As String = "Select * From Session Where SessionUDDID = '" & ReplaceSuitableStringForSQL(sessionUDDID) & "' AND SessionDate = " & sessionDate & " AND  ComputerID = " & computerID
        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Batch form of the UDDID lookup. Each ID is escaped, quoted and joined with ", ". For
    ''' example, {"A","B"} becomes 'A', 'B' once the trailing ", " is cut off.
    ''' </summary>
    Public Shared Function GetExistSessionData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal sessionDate As String, ByVal computerID As Integer, ByVal sessionUDDID() As String) As DataTable
        Dim groupOfSessionUDDID As String = ""

        For i As Integer = 0 To sessionUDDID.Length - 1
            groupOfSessionUDDID &= "'" & ReplaceSuitableStringForSQL(sessionUDDID(i)) & "', "
        Next

        ' An empty array would leave "IN ()", which MySQL rejects. Substituting '' keeps the SQL
        ' valid and matches only sessions whose UDDID is the empty string.
        If (groupOfSessionUDDID <> "") Then
            groupOfSessionUDDID = Mid(groupOfSessionUDDID, 1, Len(groupOfSessionUDDID) - 2)
        Else
            groupOfSessionUDDID = "''"
        End If

        Dim sql As String = "Select * From Session Where SessionUDDID IN (" & groupOfSessionUDDID & ") AND SessionDate = " & sessionDate & " AND  ComputerID = " & computerID
        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Returns DiscountAmount for a promotion price group, or 0 when the group has no row. With
    ''' several rows, only the first one returned is used.
    ''' </summary>
    Public Shared Function GetPromotionDiscountAmount(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal priceGroupID As Integer) As Decimal

        Dim sql As String = "Select * From PromotionPriceGroup Where PriceGroupID = " & priceGroupID
        Dim dt As DataTable = dbUtil.List(sql, objCnn)

        If dt.Rows.Count = 0 Then Return 0

        ' The column value is converted implicitly to Decimal. A NULL DiscountAmount here would
        ' raise a conversion error rather than return 0.
        Return dt.Rows(0)("DiscountAmount")

    End Function

    ''' <summary>
    ''' groupOfProductID must be a ready-made comma list such as "1, 2, 3". A product matches when
    ''' saleDate lies within FromDate..ToDate, both ends included. A product with overlapping price
    ''' ranges yields several rows.
    ''' </summary>
    Public Shared Function GetProductPrice(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal saleDate As String, ByVal groupOfProductID As String) As DataTable

        Dim sql As String = "Select * From ProductPrice Where ProductID IN (" & groupOfProductID & ") AND FromDate <= " & saleDate & " AND ToDate >= " & saleDate
        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' groupOfCouponHeader is inserted verbatim into the IN list. The caller must quote and escape
    ''' the values if the column is textual.
    ''' </summary>
    Public Shared Function GetCouponVoucherDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupOfCouponHeader As String) As DataTable

        Dim sql As String = "Select * From VoucherDetail Where VoucherHeader IN (" & groupOfCouponHeader & ") "
        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Archives the current end-terminal figures before they are replaced. An INSERT ... SELECT
    ''' copies the existing SessionEndTerminalDetail row into the "Last" columns and pairs it with
    ''' the incoming mPOS totals in the "New" columns. Because the "Last" side is read from the live
    ''' row, this must run before that row is deleted. With no matching detail row, the SELECT
    ''' yields nothing and no log row is written. Returns what sqlExecute returns.
    ''' </summary>
    Public Shared Function InsertSessionEndTerminalReImportLog(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal shopID As Integer, ByVal computerID As Integer, _
                                                             ByVal mposSessionEndDay As SaleTable_SessionEndDay, ByVal updateDate As String) As Integer

        Dim sessionDate As String = FormatDateTimeForMySQL(ReturnDateTimeFromString(mposSessionEndDay.dtSessionDate))

        Dim endDayDateTime As String
        ' For a Date, Nothing is Date.MinValue, so this tests whether the string parsed to a real
        ' date. If it did not, NULL is written as the new end time.
        If (CDate(mposSessionEndDay.dtEndDayDateTime) <> Nothing) Then
            endDayDateTime = FormatDateTimeForMySQL(ReturnDateTimeFromString(mposSessionEndDay.dtEndDayDateTime))
        Else
            endDayDateTime = "NULL"
        End If

        ' LogID restarts for each (date, shop, computer). The first reimport gets 1 and the next
        ' gets 2. Reading inside objTrans makes earlier logs from the same transaction count.
        Dim sql As String = "Select Max(LogID) as MaxLogID From SessionEndTerminal_ReimportLog Where SessionDate = " & sessionDate & " AND ProductLevelID = " & shopID & " AND ComputerID = " & computerID
        Dim dt As DataTable = dbUtil.List(sql, objCnn, objTrans)

        Dim logID As Integer
        If (dt.Rows.Count = 0) Then
            logID = 1
        Else
            If (IsDBNull(dt.Rows(0)("MaxLogID"))) Then
                logID = 1
            Else
                logID = dt.Rows(0)("MaxLogID") + 1
            End If

        End If

        ' updateDate becomes ReimportTime and must already be a SQL literal. The receipt count and
        ' amount come from the mPOS end-day object, while the "Last" values come from the selected
        ' row.
        sql = "Insert INTO SessionEndTerminal_ReimportLog(LogID, SessionDate, ProductLevelID, ComputerID, NewEndTerminalDateTime, NewTotalReceipt, NewTotalPayPrice, LastEndTerminalDateTime, " & _
              "LastTotalReceipt, LastTotalPayPrice, ReimportTime) Select " & _
               logID & ", SessionDate, ProductLevelID, ComputerID, " & _
               endDayDateTime & ", " & _
               mposSessionEndDay.iTotalQtyReceipt & ", " & _
               mposSessionEndDay.fTotalAmountReceipt & ", EndTerminalDateTime, TotalReceipt, TotalPayPrice, " & updateDate & " From SessionEndTerminalDetail Where SessionDate = " & sessionDate & " AND ProductLevelID = " & shopID & " AND ComputerID = " & computerID

        Return dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Writes the imported mPOS sessions, then optionally one end-terminal row and one shop end-day
    ''' row. New sessions get server IDs that continue from GetNewSessionID. Because transInfoList
    ''' and cashOutTransInfoList are remapped in place, transactions saved afterwards carry the new
    ''' IDs, so they must be inserted after this call. Sessions already in the database keep their
    ''' ID and are deleted and re-inserted.
    ''' </summary>
    Public Shared Function InsertNewSessionAndSessionEndDayData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal shopID As Integer, _
                                                  ByVal sessionInfoList As List(Of DataFromMPOS_SessionInfo), ByVal mposSessionInfoList As List(Of SaleTable_Session), ByVal mposSessionEndDay As SaleTable_SessionEndDay, _
                                                  ByVal hasEndTerminalTable As Boolean, ByVal insertSessionEndTerminal As Boolean, ByVal insertSessionEndDay As Boolean, ByVal updateDate As String, _
                                                  ByRef transInfoList As List(Of DataFromMPOS_OrderTransactionInfo), ByRef cashOutTransInfoList As List(Of DataFromMPOS_CashOutTransactionInfo)) As Integer


        ' These two stay 0 unless some imported session has iIsEndDaySession = 1. The end-terminal
        ' and end-day rows are then written with staff 0 and computer 0.
        Dim endDayComputerID As Integer = 0
        Dim endDayStaffID As Integer = 0
        Dim endDayStatus As Integer

        Dim alreadyExistInDB As Boolean
        Dim sessionID As Integer
        Dim sessionComputerID As Integer = -1
        Dim sql As String
        Dim sessionDate As String
        Dim endDayDateTime As String
        Dim newSessionID As Integer = -1
        Dim sessionDateTime As Date
        Dim openSessionDateTime As String
        Dim closeSessionDateTime As String

        ' An empty session list also cancels the end-terminal insert below, since there is no
        ' computer to attribute it to. The end-day insert can still run.
        If (mposSessionInfoList.Count <> 0) Then

            ' The end-terminal row uses the first session's computer. The list is treated as
            ' coming from a single terminal.
            sessionComputerID = mposSessionInfoList(0).iComputerID

            For i As Integer = 0 To mposSessionInfoList.Count - 1

                Dim tmpMPOSSession As SaleTable_Session = mposSessionInfoList(i)

                sessionID = -1

                ' Matches each mPOS session to its prepared info by UUID. Only the first match is
                ' used.
                For Each sessionInfo As DataFromMPOS_SessionInfo In sessionInfoList

                    If (sessionInfo.MPOSSessionUDDID = tmpMPOSSession.szSessionUUID) Then

                        If (sessionInfo.AlreadyExistInDB = False) Then
                            alreadyExistInDB = False

                            ' The base ID is fetched once, from the first new session, and every
                            ' later new session is offset from it. This assumes all new sessions
                            ' share that session's computer.
                            If (newSessionID = -1) Then
                                newSessionID = GetNewSessionID(dbUtil, objCnn, objTrans, sessionInfo.SessionComputerID)
                            End If

                            ' sessionInfo.SessionID holds a 1-based local number. With a base of
                            ' 8, local sessions 1, 2 and 3 become 8, 9 and 10.
                            sessionID = newSessionID + sessionInfo.SessionID - 1

                            ' Remaps transactions from the local session number to the server ID.
                            ' Rewriting one list entry at a time keeps the local numbers of other
                            ' sessions untouched, because new IDs are at least the base and so
                            ' higher than small local numbers.
                            For Each transInfo As DataFromMPOS_OrderTransactionInfo In transInfoList
                                If (transInfo.SessionID = sessionInfo.SessionID) Then
                                    transInfo.SessionID = sessionID
                                End If
                            Next

                            For Each cashOutTransInfo As DataFromMPOS_CashOutTransactionInfo In cashOutTransInfoList
                                If (cashOutTransInfo.SessionID = sessionInfo.SessionID) Then
                                    cashOutTransInfo.SessionID = sessionID
                                End If
                            Next

                        Else
                            ' An existing session keeps its stored ID. Transactions referring to
                            ' it are not touched.
                            sessionID = sessionInfo.SessionID
                            alreadyExistInDB = True
                        End If

                        Exit For
                    End If

                Next

                ' Open and close times that fail to parse become SQL NULL instead of
                ' Date.MinValue.
                sessionDateTime = ReturnDateTimeFromString(tmpMPOSSession.dtOpenSessionDateTime)
                If (sessionDateTime = Nothing) Then
                    openSessionDateTime = "NULL"
                Else
                    openSessionDateTime = FormatDateTimeForMySQL(sessionDateTime)
                End If

                sessionDateTime = ReturnDateTimeFromString(tmpMPOSSession.dtCloseSessionDateTime)
                If (sessionDateTime = Nothing) Then
                    closeSessionDateTime = "NULL"
                Else
                    closeSessionDateTime = FormatDateTimeForMySQL(sessionDateTime)
                End If

                sessionDate = FormatDateTimeForMySQL(ReturnDateTimeFromString(tmpMPOSSession.dtSessionDate))

                ' An existing row is removed first so that the plain INSERT below does not collide
                ' with it. Together the two steps act as an overwrite.
                If (alreadyExistInDB = True) Then
                    sql = "Delete From Session Where SessionID = " & sessionID & " AND ComputerID = " & tmpMPOSSession.iComputerID
                    dbUtil.sqlExecute(sql, objCnn, objTrans)
                End If


                ' Column order in this VALUES list must follow the column list exactly. Only the
                ' UUID is quoted here; the dates arrive as literals or NULL.
                sql = "Insert INTO Session(SessionID, ComputerID, SessionUDDID, OpenStaffID, CloseStaffID, OpenSessionDateTime, CloseSessionDateTime, SessionDate, " & _
                      "OpenSessionAmount, CloseSessionAmount, ProductLevelID, SessionUpdateDate, IsEndDaySession) VALUES(" & _
                       sessionID & ", " & _
                       tmpMPOSSession.iComputerID & ", '" & _
                       ReplaceSuitableStringForSQL(tmpMPOSSession.szSessionUUID) & "', " & _
                       tmpMPOSSession.iOpenStaffID & ", " & _
                       tmpMPOSSession.iCloseStaffID & ", " & _
                       openSessionDateTime & ", " & _
                       closeSessionDateTime & ", " & _
                       sessionDate & ", " & _
                       tmpMPOSSession.fOpenSessionAmount & ", " & _
                       tmpMPOSSession.fCloseSessionAmount & ", " & _
                       shopID & ", " & _
                       updateDate & ", " & _
                       tmpMPOSSession.iIsEndDaySession & ") "

                dbUtil.sqlExecute(sql, objCnn, objTrans)

                ' If several sessions are flagged as end-day, the last one in list order supplies
                ' the computer and closing staff.
                If (tmpMPOSSession.iIsEndDaySession = 1) Then
                    endDayComputerID = tmpMPOSSession.iComputerID
                    endDayStaffID = tmpMPOSSession.iCloseStaffID
                End If

            Next

        Else
            ' insertSessionEndTerminal is ByVal, so this only affects the decision below, not the
            ' caller's variable.
            sessionComputerID = -1
            insertSessionEndTerminal = False
        End If

        ' A missing or unparsable dtSessionDate skips the insert silently.
        If (insertSessionEndTerminal = True) Then

            ' The end-day time decides the status. A real time gives IsEndTerminal 1 with that
            ' time, and a missing one gives 0 with NULL.
            If (CDate(mposSessionEndDay.dtSessionDate) <> Nothing) Then
                If (CDate(mposSessionEndDay.dtEndDayDateTime) <> Nothing) Then
                    endDayDateTime = FormatDateTimeForMySQL(ReturnDateTimeFromString(mposSessionEndDay.dtEndDayDateTime))
                    endDayStatus = 1
                Else
                    endDayDateTime = "NULL"
                    endDayStatus = 0
                End If
                ' This uses the date-only formatter, unlike the date-time formatter used for the
                ' Session rows above.
                sessionDate = FormatDateForMySQL(ReturnDateTimeFromString(mposSessionEndDay.dtSessionDate))

                sql = "Insert INTO SessionEndTerminalDetail(SessionDate, ProductLevelID, ComputerID, IsEndTerminal, EndTerminalStaffID, EndTerminalDateTime,  TotalReceipt, TotalPayPrice) VALUES(" & _
                        sessionDate & ", " & _
                        shopID & ", " & _
                        sessionComputerID & ", " & _
                        endDayStatus & ", " & _
                        endDayStaffID & ", " & _
                        endDayDateTime & ", " & _
                        mposSessionEndDay.iTotalQtyReceipt & ", " & _
                        mposSessionEndDay.fTotalAmountReceipt & ") "

                dbUtil.sqlExecute(sql, objCnn, objTrans)
            End If

        End If

        ' Builds the shop-wide end-day row. The staff and computer are taken from the end-day
        ' session found in the loop above.
        If (insertSessionEndDay = True) Then
            If (CDate(mposSessionEndDay.dtSessionDate) <> Nothing) Then

                If (CDate(mposSessionEndDay.dtEndDayDateTime) <> Nothing) Then
                    endDayDateTime = FormatDateTimeForMySQL(ReturnDateTimeFromString(mposSessionEndDay.dtEndDayDateTime))
                    endDayStatus = 1
                Else
                    endDayDateTime = "NULL"
                    endDayStatus = 0
                End If

                sessionDate = FormatDateForMySQL(ReturnDateTimeFromString(mposSessionEndDay.dtSessionDate))

                Dim totalReceipt As Decimal
                Dim totalPayPrice As Decimal

                ' Totals come from all end-terminal rows for the shop and date, which includes the
                ' row just inserted in this transaction. For example, terminals with 40 and 25
                ' receipts give TotalReceipt 65.
                If (hasEndTerminalTable = True) Then
                    sql = "Select Sum(TotalReceipt) as TotalReceipt, Sum(TotalPayPrice) as TotalPayPrice From SessionEndTerminalDetail Where ProductLevelID = " & shopID & " AND SessionDate = " & sessionDate
                    Dim dtSessionEnd As DataTable = dbUtil.List(sql, objCnn, objTrans)
                    ' SUM over no rows returns one row of NULLs, so the NULL test is the path
                    ' actually taken when no terminal rows exist. -1 marks "no server total".
                    If (dtSessionEnd.Rows.Count = 0) OrElse IsDBNull(dtSessionEnd.Rows(0)("TotalReceipt")) Then
                        totalPayPrice = -1
                        totalReceipt = -1
                    Else
                        totalReceipt = dtSessionEnd.Rows(0)("TotalReceipt")
                        totalPayPrice = dtSessionEnd.Rows(0)("TotalPayPrice")
                    End If
                Else
                    totalPayPrice = -1
                    totalReceipt = -1
                End If

                ' This falls back to the mPOS figures when no server sum was available. A genuine
                ' sum of exactly -1 would also be replaced.
                If (totalReceipt = -1) Then
                    totalReceipt = mposSessionEndDay.iTotalQtyReceipt
                End If

                If (totalPayPrice = -1) Then
                    totalPayPrice = mposSessionEndDay.fTotalAmountReceipt
                End If

                ' "Insert" without INTO is accepted by MySQL. endDayComputerID is 0 when no
                ' session carried the end-day flag.
                sql = "Insert SessionEndDayDetail(SessionDate, ProductLevelID, IsEndDay, EndDayStaffID, EndDayDateTime, TotalReceipt, TotalPayPrice, EndDayComputerID) VALUES(" & _
                       sessionDate & ", " & _
                       shopID & ", " & _
                       endDayStatus & ", " & _
                       endDayStaffID & ", " & _
                       endDayDateTime & ", " & _
                       totalReceipt & ", " & _
                       totalPayPrice & ", " & _
                       endDayComputerID & ") "

                dbUtil.sqlExecute(sql, objCnn, objTrans)

            End If

        End If

    End Function

    ''' <summary>
    ''' Builds one value tuple for InsertGroupOfOrderProductLink. The order must match
    ''' OrderSpaProductSetLinkDetail's column list: order, transaction, computer, product, link,
    ''' commission price, commission VAT, group, set group, then flexible amount. The decimals are
    ''' converted to text by the &amp; operator.
    ''' </summary>
    Public Shared Function StringForOrderProductLink(ByVal orderID As Integer, ByVal transID As Integer, ByVal transComID As Integer, ByVal productID As Integer, ByVal orderLinkID As Integer, ByVal commPrice As Decimal, _
                                         ByVal commPriceVAT As Decimal, ByVal pGroupID As Integer, ByVal setGroupNo As Integer, ByVal amountInFlexPerUnit As Integer) As String

        Return "(" & orderID & ", " & transID & ", " & transComID & ", " & productID & ", " & orderLinkID & ", " & _
                     commPrice & ", " & commPriceVAT & ", " & pGroupID & ", " & setGroupNo & ", " & amountInFlexPerUnit & ")"

    End Function

    ''' <summary>
    ''' Bulk-inserts the tuples. The caller joins them with ", ", for example "(1, ...), (2, ...)".
    ''' An empty string would produce invalid SQL.
    ''' </summary>
    Public Shared Function InsertGroupOfOrderProductLink(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfOrderLink As String) As Integer

        Dim sql As String = "Insert INTO OrderSpaProductSetLinkDetail(OrderDetailID, TransactionID, ComputerID, ProductID, OrderLinkID, CommissionPrice, CommissionPriceVAT, PGroupID, SetGroupNo, AmountInFlexiblePerUnit) VALUES " & _
                             groupOfOrderLink
        dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Tuple for OrderProductLinkDetail. Unlike StringForOrderProductLink, it has no commission
    ''' price columns, so the two builders cannot be mixed within one insert.
    ''' </summary>
    Public Shared Function StringForOrderProductLinkWithPrice(ByVal orderID As Integer, ByVal transID As Integer, ByVal transComID As Integer, ByVal productID As Integer, ByVal orderLinkID As Integer, _
                                         ByVal pGroupID As Integer, ByVal setGroupNo As Integer, ByVal amountInFlexPerUnit As Integer) As String

        Return "(" & orderID & ", " & transID & ", " & transComID & ", " & productID & ", " & orderLinkID & ", " & _
                     pGroupID & ", " & setGroupNo & ", " & amountInFlexPerUnit & ")"

    End Function

    ''' <summary>
    ''' Multi-row insert into OrderProductLinkDetail using tuples from
    ''' StringForOrderProductLinkWithPrice, inside the caller's transaction.
    ''' </summary>
    Public Shared Function InsertGroupOfOrderProductLinkWithPrice(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfOrderLink As String) As Integer

        Dim sql As String = "Insert INTO OrderProductLinkDetail(OrderDetailID, TransactionID, ComputerID, ProductID, OrderLinkID, PGroupID, SetGroupNo, AmountInFlexiblePerUnit) VALUES " & _
                             groupOfOrderLink
        dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Six-column tuple in OrderCommentWithPriceDetail order: order, transaction, computer,
    ''' product, set type, link.
    ''' </summary>
    Public Shared Function StringForOrderCommentWithPriceDetail(ByVal orderID As Integer, ByVal transID As Integer, ByVal transComID As Integer, ByVal productID As Integer, _
                                                ByVal productSetType As Integer, ByVal orderLinkID As Integer) As String

        Return "(" & orderID & ", " & transID & ", " & transComID & ", " & productID & ", " & productSetType & ", " & orderLinkID & ")"

    End Function

    ''' <summary>
    ''' Multi-row insert of the comment-with-price tuples. The argument must hold at least one
    ''' tuple.
    ''' </summary>
    Public Shared Function InsertGroupOfOrderCommentWithPriceDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfOrderComment As String) As Integer

        Dim sql As String = "Insert INTO OrderCommentWithPriceDetail(OrderDetailID, TransactionID, ComputerID, ProductID, ProductSetType, OrderLinkID) VALUES " & _
                             groupOfOrderComment
        dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Tuple for OrderCommentDetail. Only commentCode is text, so it is the only value that is
    ''' escaped and quoted. shopID fills the ShopID column.
    ''' </summary>
    Public Shared Function StringForOrderCommentDetail(ByVal orderID As Integer, ByVal transID As Integer, ByVal transComID As Integer, ByVal commentID As Integer, _
                                                ByVal commentCode As String, ByVal amount As Integer, ByVal shopID As Integer) As String

        Return "(" & orderID & ", " & transID & ", " & transComID & ", " & commentID & ", '" & ReplaceSuitableStringForSQL(commentCode) & "', " & amount & ", " & shopID & ")"

    End Function

    ''' <summary>
    ''' Multi-row insert of OrderCommentDetail tuples built by StringForOrderCommentDetail.
    ''' </summary>
    Public Shared Function InsertGroupOfOrderCommentDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfOrderComment As String) As Integer

        Dim sql As String = "Insert INTO OrderCommentDetail(OrderDetailID, TransactionID, ComputerID, CommentID, CommentCode, Amount, ShopID) VALUES " & groupOfOrderComment
        dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Tuple for OrderPromotionDiscountDetail. Here the transaction and computer come before
    ''' orderID, unlike the link builders, matching that table's column list.
    ''' </summary>
    Public Shared Function StringForOrderPromotionDiscount(ByVal transID As Integer, ByVal transComID As Integer, ByVal orderID As Integer, ByVal typeID As Integer, ByVal priceGroupID As Integer, _
                                                    ByVal discountNo As Integer, ByVal linkID As Integer, ByVal voucherID As Integer, ByVal calculateOrder As Integer, _
                                                    ByVal otherPercentDiscount As Decimal, ByVal discountPrice As Decimal, ByVal priceAfterDiscount As Decimal) As String

        Return "(" & transID & ", " & _
               transComID & ", " & _
               orderID & ", " & _
               typeID & ", " & _
               priceGroupID & ", " & _
               discountNo & ", " & _
               linkID & ", " & _
               voucherID & ", " & _
               calculateOrder & ", " & _
               otherPercentDiscount & ", " & _
               discountPrice & ", " & _
               priceAfterDiscount & ") "

    End Function

    ''' <summary>
    ''' Multi-row insert of promotion discount tuples, in the column order TransactionID,
    ''' ComputerID, OrderDetailID and onward.
    ''' </summary>
    Public Shared Function InsertGroupOfOrderPromotionDiscount(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfOrderPromotionDiscount As String) As Integer

        Dim sql As String = "Insert INTO OrderPromotionDiscountDetail(TransactionID, ComputerID, OrderDetailID, TypeID, PriceGroupID, DiscountNo, LinkID, VoucherID, CalculateOrder, OtherPercentDiscount, DiscountPrice, PriceAfterDiscount) VALUES " & _
                              groupOfOrderPromotionDiscount
        dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Tuple for PayByVoucher. IsSale is always written as 0 and AlreadyExportToHQ as 0, so there
    ''' are two constants that the caller cannot set. The voucher number and reference are escaped
    ''' and quoted.
    ''' </summary>
    Public Shared Function StringForPayByVoucher(ByVal transID As Integer, ByVal transComID As Integer, ByVal voucherID As Integer, ByVal voucherTypeID As Integer, _
                                  ByVal voucherComputerID As Integer, ByVal couponVoucherNo As String, ByVal reuseCoupon As Integer, _
                                  ByVal referenceNo As String, ByVal originalAmount As Decimal, ByVal usedAmount As Decimal, _
                                  ByVal typeID As Integer, ByVal priceGroupID As Integer) As String

        Return "(" & transID & ", " & transComID & ", " & voucherID & ", " & voucherTypeID & ", " & _
                voucherComputerID & ", '" & _
                ReplaceSuitableStringForSQL(couponVoucherNo) & "', " & reuseCoupon & ", '" & _
                ReplaceSuitableStringForSQL(referenceNo) & "', " & _
                originalAmount & ", " & _
                usedAmount & ", " & _
                "0" & ", " & typeID & ", " & priceGroupID & ", 0) "

    End Function

    ''' <summary>
    ''' Multi-row insert into PayByVoucher. The fourteen columns line up with
    ''' StringForPayByVoucher's fourteen values.
    ''' </summary>
    Public Shared Function InsertGroupOfPayByVoucher(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfPayByVoucher As String) As Integer

        Dim sql As String = "Insert INTO PayByVoucher(TransactionID, ComputerID, VoucherID, VoucherTypeID, VoucherComputerID, CouponVoucherNo, ReuseCoupon, ReferenceNo, OriginalAmount, UsedAmount, IsSale, TypeID, PriceGroupID, AlreadyExportToHQ) VALUES " & _
                             groupOfPayByVoucher
        dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Tuple for OrderDetail. The caller supplies only the sale-relevant values; the others are
    ''' fixed. MinimumPrice, OtherProductGroupID, ProductTotalPriceRoundingType, PrintGroup,
    ''' VoidStaffID, NoPrintBill, NoRePrintOrder, StaffID, SubRoomID, DurationTime, PrintStatus and
    ''' ProcessID are 0. OtherFoodName and PrinterID are '', DiscountAllow is 1, and StartTime is
    ''' NULL. submitDateTime must be a SQL literal.
    ''' </summary>
    Public Shared Function StringForOrderDetail(ByVal transID As Integer, ByVal transComID As Integer, ByVal orderID As Integer, ByVal productID As Integer, ByVal productSetType As Integer, _
                                         ByVal orderStatusID As Integer, ByVal saleMode As Integer, ByVal amount As Decimal, ByVal price As Decimal, ByVal retailPrice As Decimal, _
                                         ByVal orderComment As String, ByVal promoPriceID As Integer, ByVal promoNPriceID As Integer, ByVal orderStaffID As Integer, ByVal orderComID As Integer, _
                                         ByVal orderTableID As Integer, ByVal vatType As Integer, ByVal hasServiceCharge As Integer, ByVal submitDateTime As String) As String

        Return "(" & transID & ", " & _
               transComID & ", " & _
               orderID & ", " & _
               productID & ", " & _
               productSetType & ", " & _
               orderStatusID & ", " & _
               saleMode & ", " & _
               amount & ", " & _
               price & ", " & _
               retailPrice & ", " & _
               "0" & ", '" & _
               ReplaceSuitableStringForSQL(orderComment) & "', '', " & _
               "0" & ", " & _
               "1" & ", " & _
               "0" & ", '', " & _
               "0" & ", " & _
               promoPriceID & ", " & _
               promoNPriceID & ", " & _
               orderStaffID & ", " & _
               orderComID & ", " & _
               orderTableID & ", " & _
                "0" & ", " & _
               vatType & ", " & _
                "0" & ", " & _
                "0" & ", " & _
                "0" & ", " & _
                "0" & ", " & _
                "NULL" & ", " & _
                "0" & ", " & _
                hasServiceCharge & ", " & _
                "0" & ", " & _
                "0" & ", " & _
                submitDateTime & ") "

    End Function

    ''' <summary>
    ''' Multi-row insert into OrderDetail. Its 35 columns must stay in step with the 35 values that
    ''' StringForOrderDetail emits.
    ''' </summary>
    Public Shared Function InsertGroupOfOrderDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfOrderDetail As String) As Integer

        Dim sql As String = "Insert INTO OrderDetail(TransactionID, ComputerID, OrderDetailID, ProductID, ProductSetType, OrderStatusID, SaleMode, Amount, Price, RetailPrice, MinimumPrice, Comment, OtherFoodName, OtherProductGroupID, DiscountAllow, ProductTotalPriceRoundingType, " & _
                       "PrinterID, PrintGroup, PromotionPriceID, PromotionNPriceID, OrderStaffID, OrderComputerID, OrderTableID, VoidStaffID, VATType, NoPrintBill, NoRePrintOrder, StaffID, SubRoomID, StartTime, DurationTime, HasServiceCharge, PrintStatus, ProcessID, SubmitOrderDateTime) VALUES " & _
                        groupOfOrderDetail
        dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Tuple for OrderDiscountDetail. productID fills the FoodID column, and the discount
    ''' components are written as given, without any recomputation of totals.
    ''' </summary>
    Public Shared Function StringForOrderDiscountDetail(ByVal transID As Integer, ByVal transComID As Integer, ByVal orderID As Integer, ByVal productID As Integer, _
                                                 ByVal memberDiscount As Decimal, ByVal staffDiscount As Decimal, ByVal couponDiscount As Decimal, _
                                                 ByVal otherPercentDiscount As Decimal, ByVal eachProductDiscount As Decimal, ByVal voucherDiscount As Decimal, _
                                                 ByVal pricePromotionDiscount As Decimal, ByVal salePrice As Decimal, ByVal totalRetailPrice As Decimal, ByVal totalPrice As Decimal) As String

        Return "(" & transID & ", " & _
               transComID & ", " & _
               orderID & ", " & _
               productID & ", " & _
               memberDiscount & ", " & _
               staffDiscount & ", " & _
               couponDiscount & ", " & _
               otherPercentDiscount & ", " & _
               eachProductDiscount & ", " & _
               voucherDiscount & ", " & _
               pricePromotionDiscount & ", " & _
               salePrice & ", " & _
               totalRetailPrice & ", " & _
               totalPrice & ") "

    End Function

    ''' <summary>
    ''' Multi-row insert of OrderDiscountDetail tuples.
    ''' </summary>
    Public Shared Function InsertGroupOfOrderDiscountDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfOrderDiscountDetail As String) As Integer

        Dim sql As String = "Insert INTO OrderDiscountDetail(TransactionID, ComputerID, OrderDetailID, FoodID, MemberDiscount, StaffDiscount, CouponDiscount, OtherPercentDiscount, EachProductOtherDiscount, VoucherDiscount, PricePromotionDiscount, SalePrice, TotalRetailPrice, TotalPrice) VALUES " & _
                             groupOfOrderDiscountDetail
        dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Tuple for PayDetail. SmartCardID, SmartCardType, CardProductLevelID, ChequeNumber, Paid and
    ''' PrepaidDiscountPercent are written as 0, and ChequeDate as NULL. bankName is an Integer
    ''' written to BankName.
    ''' </summary>
    Public Shared Function StringForPayDetail(ByVal transID As Integer, ByVal transComID As Integer, ByVal payID As Integer, ByVal payType As Integer, _
                                       ByVal amount As Decimal, ByVal creditCardNo As String, ByVal expireMonth As Integer, ByVal expireYear As Integer, _
                                       ByVal bankName As Integer, ByVal creditCardType As Integer, ByVal paidByName As String, ByVal paymentVAT As Decimal, ByVal isFromEDC As Integer) As String

        Return "(" & transID & ", " & _
               transComID & ", " & _
               payID & ", " & _
               payType & ", " & _
               amount & ", " & _
               "0" & ", " & _
               "0" & ", " & _
               "0" & ", '" & _
               ReplaceSuitableStringForSQL(creditCardNo) & "', " & _
               expireMonth & ", " & _
               expireYear & ", " & _
               "0" & ", " & _
               "NULL" & ", " & _
               bankName & ", " & _
               creditCardType & ", '" & _
               ReplaceSuitableStringForSQL(paidByName) & "', " & _
               "0" & ", " & _
               paymentVAT & ", " & _
               "0" & ", " & _
               isFromEDC & ") "

    End Function

    ''' <summary>
    ''' Multi-row insert into PayDetail. The parameter name says order detail, but it carries
    ''' payment tuples from StringForPayDetail.
    ''' </summary>
    Public Shared Function InsertGroupOfPayDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfOrderDetail As String) As Integer

        Dim sql As String = "Insert INTO PayDetail(TransactionID, ComputerID, PayDetailID, PayTypeID, Amount, SmartCardID, SmartCardType, CardProductLevelID, CreditCardNo, ExpireMonth, ExpireYear, ChequeNumber, ChequeDate, " & _
                            "BankName, CreditCardType, PaidByName, Paid, PaymentVAT, PrepaidDiscountPercent, IsFromEDC) VALUES " & _
                             groupOfOrderDetail
        dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Tuple for QuestionDefineDetail. OrderDetailID is fixed at 0, so answers attach to the whole
    ''' transaction, and QDVDate is NULL.
    ''' </summary>
    Public Shared Function StringForQuestionDetail(ByVal transID As Integer, ByVal transComID As Integer, ByVal qddID As Integer, ByVal optionID As Integer, _
                                       ByVal textValue As String, ByVal value As Decimal) As String

        Return "(0, " & transID & ", " & transComID & ", " & qddID & ", " & optionID & ", '" & _
                     ReplaceSuitableStringForSQL(textValue) & "', " & value & ", NULL) "

    End Function

    ''' <summary>
    ''' Multi-row insert of question answers built by StringForQuestionDetail.
    ''' </summary>
    Public Shared Function InsertGroupOfQuestionDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfQuestionDetail As String) As Integer

        Dim sql As String = "Insert INTO QuestionDefineDetail(OrderDetailID, TransactionID, ComputerID, QDDID, OptionID, QDVText, QDVValue, QDVDate) VALUES " & _
                             groupOfQuestionDetail
        dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Tuple for OrderTransaction. Time and date arguments must already be SQL literals or "NULL".
    ''' noCustomer fills both NoCustomer and NoCustomerWhenOpen. HasOrder is written as 1,
    ''' ReserveTime and the Begin/End/PrintWarning times as NULL, ReferenceNo as '', and most
    ''' discount IDs as 0. The optional ReceiptNo value is appended last, and its column is added by
    ''' InsertGroupOfOrderTransaction.
    ''' </summary>
    Public Shared Function StringForOrderTransaction(ByVal dtTransField As DataTable, ByVal transID As Integer, ByVal transComID As Integer, ByVal openTime As String, _
                                       ByVal openStaffID As Integer, ByVal paidTime As String, ByVal paidStaffID As Integer, _
                                       ByVal closeTime As String, ByVal transStatusID As Integer, ByVal saleMode As Integer, ByVal transName As String, ByVal queueName As String, _
                                       ByVal noCustomer As Integer, ByVal docType As Integer, ByVal receiptYear As Integer, _
                                       ByVal receiptMonth As Integer, ByVal receiptID As Integer, ByVal receiptNo As String, ByVal saleDate As String, _
                                       ByVal shopID As Integer, ByVal stockInvID As Integer, ByVal transVAT As Decimal, ByVal transExcludeVAT As Decimal, _
                                       ByVal serviceCharge As Decimal, ByVal serviceChargeVAT As Decimal, ByVal otherIncome As Decimal, ByVal otherIncomeVAT As Decimal, ByVal transVATAble As Decimal, _
                                receiptRetailPrice As Decimal, receiptSalePrice As Decimal, receiptPayPrice As Decimal, receiptDiscount As Decimal, _
                                receiptTotalAmount As Decimal, vatPercent As Decimal, serviceChargePercent As Decimal, isCalServiceCharge As Integer, _
                                       ByVal sessionID As Integer, ByVal closeComID As Integer, ByVal voidStaffID As Integer, _
                                       ByVal voidReason As String, ByVal voidTime As String, ByVal memberDiscountID As Integer, ByVal memberPriceGroupID As Integer, ByVal transNote As String, ByVal updateDate As String, _
                                          ByVal EJTrans As String, ByVal EJVoidTrans As String, ByVal transUDDID As String) As String

        ' Tuple and column list stay aligned only when InsertGroupOfOrderTransaction receives the
        ' same dtTransField. Otherwise one side has a ReceiptNo value that the other lacks, and
        ' the value count no longer matches.
        Dim fieldReceiptNo As String = ""
        If (HasFieldInDataTable(dtTransField, "ReceiptNo") = True) Then
            fieldReceiptNo &= ", '" & ReplaceSuitableStringForSQL(receiptNo) & "'"
        End If

        Return "(" & transID & ", " & _
                        transComID & ", NULL, " & _
                        "0, " & _
                        openTime & ", " & _
                        openStaffID & ", " & _
                        paidTime & ", " & _
                        paidStaffID & ", " & _
                        closeTime & ", " & _
                        "0" & ", " & _
                        "0" & ", " & _
                        "0" & ", " & _
                        transStatusID & ", " & _
                        saleMode & ", '" & _
                        ReplaceSuitableStringForSQL(transName) & "', '" & _
                        ReplaceSuitableStringForSQL(queueName) & "', " & _
                        noCustomer & ", " & _
                        noCustomer & ", " & _
                        docType & ", " & _
                        receiptYear & ", " & _
                        receiptMonth & ", " & _
                        receiptID & ", " & _
                        saleDate & ", " & _
                        shopID & ", " & _
                        stockInvID & ", " & _
                        transVAT & ", " & _
                        transExcludeVAT & ", " & _
                        serviceCharge & ", " & _
                        serviceChargeVAT & ", " & _
                        otherIncome & ", " & _
                        otherIncomeVAT & ", " & _
                        transVATAble & ", " & _
                        receiptRetailPrice & ", " & _
                        receiptSalePrice & ", " & _
                        receiptPayPrice & ", " & _
                        receiptDiscount & ", " & _
                        receiptTotalAmount & ", " & _
                        vatPercent & ", " & _
                        serviceChargePercent & ", " & _
                        isCalServiceCharge & ", " & _
                        sessionID & ", " & _
                        closeComID & ", " & _
                        voidStaffID & ", '" & _
                        ReplaceSuitableStringForSQL(voidReason) & "', " & _
                        voidTime & ", " & _
                        memberDiscountID & ", " & _
                        "0" & ", " & _
                        memberPriceGroupID & ", " & _
                        "0" & ", " & _
                        "0" & ", " & _
                         "0" & ", " & _
                         "0" & ", " & _
                         "0" & ", " & _
                         "1" & ", " & _
                         "0" & ", " & _
                        "0" & ", " & _
                        "0" & ", '" & _
                        ReplaceSuitableStringForSQL(transNote) & "', " & _
                        "0" & ", " & _
                        updateDate & ", " & _
                        "NULL" & ", " & _
                         "NULL" & ", " & _
                         "NULL" & ", " & _
                         "0" & ", " & _
                         "0" & ", " & _
                         "0" & ", " & _
                         "0" & ", " & _
                         "0" & ", " & _
                         "0" & ", '" & _
                         "', " & _
                         "0" & ", " & _
                        "0" & ", '" & _
                         ReplaceSuitableStringForSQL(EJTrans) & "', '" & _
                         ReplaceSuitableStringForSQL(EJVoidTrans) & "', '" & _
                         ReplaceSuitableStringForSQL(transUDDID) & "'" & _
                         fieldReceiptNo & ") "

    End Function

    ''' <summary>
    ''' Multi-row insert into OrderTransaction. ReceiptNo is appended to the column list only when
    ''' dtTransField shows that field, mirroring StringForOrderTransaction.
    ''' </summary>
    Public Shared Function InsertGroupOfOrderTransaction(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtTransField As DataTable, ByVal groupOfOrderTransaction As String) As Integer

        Dim fieldName As String = ""
        If (HasFieldInDataTable(dtTransField, "ReceiptNo") = True) Then
            fieldName &= ", ReceiptNo"
        End If

        Dim sql As String = "Insert INTO OrderTransaction(TransactionID, ComputerID, ReserveTime, ReserveStaffID, OpenTime, OpenStaffID, PaidTime, PaidStaffID, CloseTime, CommStaffID, " & _
                            "OtherPercentDiscount, OtherAmountDiscount, TransactionStatusID, SaleMode, TransactionName, QueueName, NoCustomer, NoCustomerWhenOpen, DocType, ReceiptYear, " & _
                            "ReceiptMonth, ReceiptID, SaleDate, ShopID, StockInvID, TransactionVAT, TransactionExcludeVAT, ServiceCharge, ServiceChargeVAT, OtherIncome, OtherIncomeVAT, TransactionVATAble, " & _
                            "ReceiptProductRetailPrice, ReceiptSalePrice, ReceiptPayPrice, ReceiptDiscount, ReceiptTotalAmount, VATPercent, ServiceChargePercent, IsCalculateServiceCharge, SessionID, " & _
                            "CloseComputerID, VoidStaffID, VoidReason, VoidTime, MemberDiscountID, MemberPriceDiscountID, MemberPriceGroupID, StaffDiscountID, StaffPriceGroupID, CouponDiscountID, " & _
                            "CouponDiscountTypeID, CalculateProductFromMainPrice, HasOrder, NoPrintBillDetail, BillDetailReferenceNo, CallForCheckBill, TransactionNote, CurrentAccessComputer, " & _
                            "UpdateDate, BeginTime, EndTime, PrintWarningTime, PrintBeginTime, AlreadyCalculateStock, AlreadyExportToHQ, TableID, IsSplitTransaction, IsFromOtherTransaction, ReferenceNo, " & _
                            "FromDepositTransactionID, FromDepositComputerID, EJ_SaleTransaction, EJ_VoidTransaction, TransactionUDDID" & fieldName & ") VALUES " & _
                             groupOfOrderTransaction
        dbUtil.sqlExecute(sql, objCnn, objTrans)
    End Function

    ''' <summary>
    ''' Deletes the listed transactions and their child rows in every sale detail table. It works in
    ''' batches that never mix computers and that close when a row index is a multiple of 2000. Rows
    ''' should arrive ordered by ComputerID, as ClearSaleAndSessionDateInDB supplies them, so that
    ''' each computer forms one run. An empty table does nothing.
    ''' </summary>
    Public Shared Function ClearSaleTransactionDataInDB(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtClearTransaction As DataTable) As Boolean

        Dim clear As Boolean
        Dim selectedComID As Integer
        Dim groupOfTransactionID As String
        Dim sql As String

        If (dtClearTransaction.Rows.Count > 0) Then
            selectedComID = dtClearTransaction.Rows(0)("ComputerID")
            groupOfTransactionID = ""
            ' The loop runs one step past the last row, to Rows.Count, so that the final batch is
            ' flushed. That extra step exits before touching Rows(i).
            For i As Integer = 0 To dtClearTransaction.Rows.Count
                If (i = 0) Then
                    clear = False
                ElseIf (i = dtClearTransaction.Rows.Count) Then
                    clear = True
                ElseIf (selectedComID <> dtClearTransaction.Rows(i)("ComputerID")) Then
                    clear = True
                ElseIf (i Mod 2000 = 0) Then
                    clear = True
                Else
                    clear = False
                End If

                If (clear = True) Then
                    ' Cuts the trailing ", " left by the append below. For example, "10, 11, "
                    ' becomes "10, 11".
                    groupOfTransactionID = Mid(groupOfTransactionID, 1, Len(groupOfTransactionID) - 2)
                    ' Child tables are cleared before OrderTransaction, so that no detail rows
                    ' outlive their header at any point in the transaction.
                    sql = "Delete From OrderDetail Where TransactionID IN (" & groupOfTransactionID & ") AND ComputerID = " & selectedComID
                    dbUtil.sqlExecute(sql, objCnn, objTrans)

                    sql = "Delete From OrderDiscountDetail Where TransactionID IN (" & groupOfTransactionID & ") AND ComputerID = " & selectedComID
                    dbUtil.sqlExecute(sql, objCnn, objTrans)

                    sql = "Delete From PayDetail Where TransactionID IN (" & groupOfTransactionID & ") AND ComputerID = " & selectedComID
                    dbUtil.sqlExecute(sql, objCnn, objTrans)

                    sql = "Delete From PayByVoucher Where TransactionID IN (" & groupOfTransactionID & ") AND ComputerID = " & selectedComID
                    dbUtil.sqlExecute(sql, objCnn, objTrans)

                    sql = "Delete From OrderSpaProductSetLinkDetail Where TransactionID IN (" & groupOfTransactionID & ") AND ComputerID = " & selectedComID
                    dbUtil.sqlExecute(sql, objCnn, objTrans)

                    sql = "Delete From OrderProductLinkDetail Where TransactionID IN (" & groupOfTransactionID & ") AND ComputerID = " & selectedComID
                    dbUtil.sqlExecute(sql, objCnn, objTrans)

                    sql = "Delete From OrderPromotionDiscountDetail Where TransactionID IN (" & groupOfTransactionID & ") AND ComputerID = " & selectedComID
                    dbUtil.sqlExecute(sql, objCnn, objTrans)

                    sql = "Delete From OrderTransactionOtherIncomeDetail Where TransactionID IN (" & groupOfTransactionID & ") AND ComputerID = " & selectedComID
                    dbUtil.sqlExecute(sql, objCnn, objTrans)

                    sql = "Delete From OrderCommentDetail Where TransactionID IN (" & groupOfTransactionID & ") AND ComputerID = " & selectedComID
                    dbUtil.sqlExecute(sql, objCnn, objTrans)

                    sql = "Delete From OrderCommentWithPriceDetail Where TransactionID IN (" & groupOfTransactionID & ") AND ComputerID = " & selectedComID
                    dbUtil.sqlExecute(sql, objCnn, objTrans)

                    sql = "Delete From EDC_PaymentInfo Where TransactionID IN (" & groupOfTransactionID & ") AND ComputerID = " & selectedComID
                    dbUtil.sqlExecute(sql, objCnn, objTrans)

                    sql = "Delete From QuestionDefineDetail Where TransactionID IN (" & groupOfTransactionID & ") AND ComputerID = " & selectedComID
                    dbUtil.sqlExecute(sql, objCnn, objTrans)

                    sql = "Delete From OrderTransaction Where TransactionID IN (" & groupOfTransactionID & ") AND ComputerID = " & selectedComID
                    dbUtil.sqlExecute(sql, objCnn, objTrans)

                    groupOfTransactionID = ""
                End If

                If (i = dtClearTransaction.Rows.Count) Then
                    Exit For
                End If

                ' This updates the current computer only after any flush, so the batch just
                ' deleted used the previous computer's ID.
                selectedComID = dtClearTransaction.Rows(i)("ComputerID")
                groupOfTransactionID &= dtClearTransaction.Rows(i)("TransactionID") & ", "

            Next
        End If


    End Function

    ''' <summary>
    ''' Same batching as ClearSaleTransactionDataInDB (per computer, flushed at multiples of 2000,
    ''' final flush at i = Rows.Count), applied to the cash-out detail and header tables. The input
    ''' should be ordered by ComputerID.
    ''' </summary>
    Public Shared Function ClearCashOutTransactionDataInDB(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal dtClearCashOutTransaction As DataTable) As Boolean

        Dim clear As Boolean
        Dim selectedComID As Integer
        Dim groupOfTransactionID As String
        Dim sql As String

        If (dtClearCashOutTransaction.Rows.Count > 0) Then
            selectedComID = dtClearCashOutTransaction.Rows(0)("ComputerID")
            groupOfTransactionID = ""
            For i As Integer = 0 To dtClearCashOutTransaction.Rows.Count
                If (i = 0) Then
                    clear = False
                ElseIf (i = dtClearCashOutTransaction.Rows.Count) Then
                    clear = True
                ElseIf (selectedComID <> dtClearCashOutTransaction.Rows(i)("ComputerID")) Then
                    clear = True
                ElseIf (i Mod 2000 = 0) Then
                    clear = True
                Else
                    clear = False
                End If

                If (clear = True) Then
                    groupOfTransactionID = Mid(groupOfTransactionID, 1, Len(groupOfTransactionID) - 2)
                    ' The detail rows go before their CashOutOrderTransaction headers.
                    sql = "Delete From CashOutOrderDetail Where TransactionID IN (" & groupOfTransactionID & ") AND ComputerID = " & selectedComID
                    dbUtil.sqlExecute(sql, objCnn, objTrans)

                    sql = "Delete From CashOutOrderTransaction Where TransactionID IN (" & groupOfTransactionID & ") AND ComputerID = " & selectedComID
                    dbUtil.sqlExecute(sql, objCnn, objTrans)

                    groupOfTransactionID = ""
                End If

                If (i = dtClearCashOutTransaction.Rows.Count) Then
                    Exit For
                End If

                selectedComID = dtClearCashOutTransaction.Rows(i)("ComputerID")
                groupOfTransactionID &= dtClearCashOutTransaction.Rows(i)("TransactionID") & ", "

            Next
        End If

    End Function

    ''' <summary>
    ''' Removes the shop-wide end-day row for the date and, when the terminal table exists, this
    ''' computer's end-terminal row. Other computers' terminal rows remain.
    ''' </summary>
    Public Shared Function DeleteSessionEndDayAndEndTerminal(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal saleDate As String, ByVal shopID As Integer, ByVal computerID As Integer, ByVal hasEndTerminalTableExist As Boolean) As Boolean

        Dim sql As String = "Delete From SessionEndDayDetail Where SessionDate = " & saleDate & " AND ProductLevelID = " & shopID
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        If (hasEndTerminalTableExist = True) Then
            sql = "Delete From SessionEndTerminalDetail Where SessionDate = " & saleDate & " AND ProductLevelID = " & shopID & " AND ComputerID = " & computerID
            dbUtil.sqlExecute(sql, objCnn, objTrans)
        End If

    End Function

    ''' <summary>
    ''' Lists every transaction closed on this computer for the date, including rows with ReceiptID
    ''' 0, unlike GetTransactionData.
    ''' </summary>
    Public Shared Function GetAllTransactionForThisSaleDate(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal saleDate As String, ByVal shopID As Integer, ByVal closeComputerID As Integer) As DataTable

        Dim sql As String = "Select * From OrderTransaction Where SaleDate = " & saleDate & " AND ShopID = " & shopID & " AND CloseComputerID = " & closeComputerID
        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Wipes one sale date before a re-import. It deletes sale and cash-out transactions, sessions,
    ''' the end-day row and this computer's end-terminal row. With the terminal table present, the
    ''' transaction and session deletes are limited to computerID; without it, they cover the whole
    ''' shop. The end-day row is always removed shop-wide.
    ''' </summary>
    Public Shared Function ClearSaleAndSessionDateInDB(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal saleDate As String, ByVal shopID As Integer, ByVal computerID As Integer, ByVal hasEndTerminalTableExist As Boolean) As Boolean

        Dim fieldCloseComputerID, fieldComputerID As String

        ' The terminal table's presence is used as the switch between per-computer and whole-shop
        ' clearing.
        If (hasEndTerminalTableExist = True) Then
            fieldCloseComputerID = " AND CloseComputerID = " & computerID
            fieldComputerID = " AND ComputerID = " & computerID
        Else
            fieldCloseComputerID = " "
            fieldComputerID = " "
        End If

        ' Sorting by ComputerID gives ClearSaleTransactionDataInDB the contiguous runs it batches
        ' on. Selecting inside objTrans sees this transaction's own changes.
        Dim sql As String = "Select TransactionID, ComputerID From OrderTransaction Where SaleDate = " & saleDate & " AND ShopID = " & shopID & fieldCloseComputerID & " Order By ComputerID, TransactionID "
        Dim dtClearTransaction As DataTable = dbUtil.List(sql, objCnn, objTrans)
        ClearSaleTransactionDataInDB(dbUtil, objCnn, objTrans, dtClearTransaction)

        sql = "Select TransactionID, ComputerID From CashOutOrderTransaction Where CashOutDate = " & saleDate & " AND ShopID = " & shopID & fieldComputerID & " Order By ComputerID, TransactionID "
        Dim dtClearCashOutTransaction As DataTable = dbUtil.List(sql, objCnn, objTrans)
        ClearCashOutTransactionDataInDB(dbUtil, objCnn, objTrans, dtClearCashOutTransaction)

        ' Recomputed with the same result as before. Session rows filter on ComputerID, the owning
        ' computer.
        If (hasEndTerminalTableExist = True) Then
            fieldComputerID = " AND ComputerID = " & computerID
        Else
            fieldComputerID = " "
        End If

        ' This runs after the transactions are cleared, so the sessions go last among the sale
        ' data.
        sql = "Delete From Session Where SessionDate = " & saleDate & " AND ProductLevelID = " & shopID & fieldComputerID
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        sql = "Delete From SessionEndDayDetail Where SessionDate = " & saleDate & " AND ProductLevelID = " & shopID
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        If (hasEndTerminalTableExist = True) Then
            sql = "Delete From SessionEndTerminalDetail Where SessionDate = " & saleDate & " AND ProductLevelID = " & shopID & " AND ComputerID = " & computerID
            dbUtil.sqlExecute(sql, objCnn, objTrans)
        End If

    End Function

    ''' <summary>
    ''' Returns the discount priority table sorted ascending by Priority.
    ''' </summary>
    Public Shared Function GetDiscountPriority(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable

        Dim sql As String = "Select * From DiscountPriority Order By Priority "
        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Multi-row insert into Document. Its 46 columns must match StringForDocument's output order.
    ''' </summary>
    Public Shared Function InsertGroupOfDocument(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfDocument As String) As Integer

        Dim sql As String

        sql = "Insert INTO Document(DocumentID, ShopID, VendorID, VendorGroupID, VendorShopID, DocumentTypeID, DocumentYear, DocumentMonth, DocumentNumber, " & _
              "DocumentDate, InputBy, UpdateBy, ApproveBy, VoidBy, ReceiveBy, DocumentStatus, InvoiceRef, DocumentIDRef, DocIDRefShopID, ProductLevelID, ToInvID, " & _
              "FromInvID, FromTemplateID, FromTemplateShopID, CompareAmountFromType, Remark, TermOfPayment, DueDate, " & _
              "DocumentHeader, CreditDay, InsertDate, UpdateDate, ApproveDate, " & _
              "CancelDate, NewSend, CurrentAccessStaff, OtherPercentDiscount, OtherAmountDiscount, DocumentVATType, VATPercent, " & _
              "DocumentBatchID, DocumentBatchShopID, AlreadyExportToHQ, AlreadyExportToBranch, IsUpdateDocDetail, DocumentUDDID) VALUES " & _
               groupOfDocument

        dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Tuple for Document. docStatus sits after docNo in the parameters but is written in the
    ''' DocumentStatus position, after the staff IDs. CompareAmountFromType, TermOfPayment,
    ''' DocumentHeader, CreditDay, NewSend, CurrentAccessStaff, both discounts and both export flags
    ''' are 0. DueDate is NULL, and IsUpdateDocDetail is 1. The date arguments must be SQL literals.
    ''' </summary>
    Public Shared Function StringForDocument(ByVal docID As Integer, ByVal docShopID As Integer, ByVal vendorID As Integer, ByVal vendorGroupID As Integer, _
                                      ByVal vendorShopID As Integer, _
                                      ByVal docType As Integer, _
                                      ByVal docYear As Integer, ByVal docMonth As Integer, ByVal docNo As Integer, ByVal docStatus As Integer, _
                                      ByVal docDate As String, ByVal inputBy As Integer, ByVal updateBy As Integer, _
                                      ByVal approveBy As Integer, ByVal voidBy As Integer, ByVal receiveBy As Integer, ByVal invoiceRef As String, ByVal docIDRef As Integer, _
                                      ByVal docIDRefShopID As Integer, ByVal productLevelID As Integer, _
                                      ByVal toInvID As Integer, ByVal fromInvID As Integer, ByVal fromTemplateID As Integer, ByVal fromTemplatShopID As Integer, _
                                      ByVal docNote As String, ByVal insertDate As String, ByVal updateDate As String, ByVal approveDate As String, _
                                      ByVal cancelDate As String, ByVal docVATType As Integer, ByVal docVATPercent As Decimal, ByVal docBatchID As Integer, _
                                      ByVal docBatchShopID As Integer, ByVal docUDDID As String) As String

        Return "(" & docID & ", " & docShopID & ", " & vendorID & ", " & vendorGroupID & ", " & vendorShopID & ", " & docType & ", " & docYear & ", " & docMonth & ", " & docNo & ", " & _
                docDate & ", " & inputBy & ", " & updateBy & ", " & approveBy & ", " & voidBy & ", " & receiveBy & ", " & docStatus & ", '" & ReplaceSuitableStringForSQL(invoiceRef) & "', " & docIDRef & ", " & _
                docIDRefShopID & ", " & productLevelID & ", " & toInvID & ", " & fromInvID & ", " & fromTemplateID & ", " & fromTemplatShopID & ", " & "0" & ", '" & ReplaceSuitableStringForSQL(docNote) & "', " & _
                "0" & ", " & "NULL" & ", " & "0" & ", " & "0" & ", " & _
                insertDate & ", " & updateDate & ", " & approveDate & ", " & cancelDate & ", " & "0" & ", " & "0" & ", " & "0" & ", " & "0" & ", " & docVATType & ", " & docVATPercent & ", " & docBatchID & ", " & docBatchShopID & ", " & "0" & ", " & _
                "0" & ", " & "1" & ", '" & ReplaceSuitableStringForSQL(docUDDID) & "' ) "

    End Function

    ''' <summary>
    ''' Multi-row insert into DocDetail. Its 22 columns line up with StringForDocDetail's values.
    ''' </summary>
    Public Shared Function InsertGroupOfDocDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfDocDetail As String) As Integer

        Dim sql As String = "Insert INTO DocDetail(DocumentID, ShopID, DocDetailID, ProductID, " & _
                             "SupplierMaterialCode, ProductUnit, ProductAmount, ProductDiscount, ProductTax, ProductPricePerUnit, " & _
                             "MarkUp, PricePerUnitBeforeMark, ProductTaxType, UnitName, UnitSmallAmount, RequestSmallAmount, PrepareSmallAmount, TransferSmallAmount, " & _
                             "ROSmallAmount, DefaultInCompare, UnitID, ProductNetPrice) VALUES " & _
                             groupOfDocDetail

        dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Tuple for DocDetail. unitSmallID fills ProductUnit and SupplierMaterialCode is ''. The
    ''' Request/Prepare/Transfer/RO small amounts are 0, and DefaultInCompare is 1.
    ''' </summary>
    Public Shared Function StringForDocDetail(ByVal docID As Integer, ByVal docShopID As Integer, ByVal docDetailID As Integer, ByVal productID As Integer, ByVal unitSmallID As Integer, ByVal productAmount As Decimal, _
                                       ByVal productDiscount As Decimal, ByVal productTax As Decimal, ByVal productPricePerUnit As Decimal, ByVal markUp As Decimal, ByVal priceBeforeMark As Decimal, _
                                       ByVal taxType As Integer, ByVal unitName As String, ByVal unitSmallAmount As Decimal, ByVal unitID As Integer, ByVal productNetPrice As Decimal) As String

        Return "(" & docID & ", " & docShopID & ", " & docDetailID & ", " & productID & ", " & "'" & "'" & ", " & unitSmallID & ", " & productAmount & ", " & _
                productDiscount & ", " & productTax & ", " & productPricePerUnit & ", " & markUp & ", " & priceBeforeMark & ", " & _
                taxType & ", '" & ReplaceSuitableStringForSQL(unitName) & "', " & unitSmallAmount & ", " & "0" & ", " & "0" & ", " & "0" & ", " & "0" & ", " & "1" & ", " & unitID & ", " & _
                productNetPrice & ") "

    End Function

    ''' <summary>
    ''' Returns each material with every undeleted unit ratio reachable from its small unit, plus
    ''' the large unit's name. The output is ordered by material and then by ratio. A material with
    ''' no ratio rows is absent from the result because of the inner joins.
    ''' </summary>
    Public Shared Function GetMaterialDataAndUnitRatio(ByVal dbutil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal groupOfMaterial As String) As DataTable

        Dim sql As String = "Select m.MaterialID, m.MaterialName, m.MaterialCode, m.MaterialDeptID, ul.UnitLargeName, ur.* From Materials m, UnitRatio ur, UnitLarge ul Where m.MaterialID IN (" & _
                            groupOfMaterial & ") AND m.UnitSmallID = ur.UnitSmallID AND ur.UnitLargeID = ul.UnitLargeID AND  ur.Deleted = 0 Order By m.MaterialID, ur.UnitLargeRatio, ur.UnitSmallRatio "
        Return dbutil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Finds which mPOS documents already exist for the shop. The UDDIDs are loaded into a scratch
    ''' table named ImportMPOSDocument followed by the shopID, joined with Document on UDDID and
    ''' shop, and then dropped. None of this uses a transaction. The returned columns are
    ''' DocumentID, ShopID and DocumentUDDID.
    ''' </summary>
    Public Shared Function GetExistDocumentFromMPOSDocument(ByVal dbutil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal mposDocList As List(Of POSData_InventoryDocument), ByVal shopID As Integer) As DataTable

        ' Dropping first clears a table left behind by an earlier run that stopped before its
        ' final drop.
        Dim sql As String = "Drop Table If Exists ImportMPOSDocument" & shopID & ";"
        dbutil.sqlExecute(sql, objCnn)

        sql = "Create Table If Not Exists ImportMPOSDocument" & shopID & " (" & _
              "DocumentUDDID varchar(50) NULL); "
        dbutil.sqlExecute(sql, objCnn)

        ' An empty list still creates and queries the scratch table, so the caller receives a
        ' DataTable with the three columns and no rows.
        If (mposDocList.Count > 0) Then
            Dim sqlDetail As New Text.StringBuilder
            Dim adjustForBigData As Boolean
            Dim countForBigData As Integer
            ' As in the clear routines, the loop runs to Count so that the last partial batch is
            ' flushed.
            For i As Integer = 0 To mposDocList.Count
                If (i = 0) Then
                    adjustForBigData = False
                ElseIf (i = mposDocList.Count) Then
                    adjustForBigData = True
                ElseIf (countForBigData > 500) Then
                    adjustForBigData = True
                Else
                    adjustForBigData = False
                End If


                If (adjustForBigData = True) Then
                    sql = sqlDetail.ToString
                    If (sql <> "") Then
                        ' Cuts the trailing ", " from "('a'), ('b'), " to form a valid multi-row
                        ' VALUES list.
                        sql = "Insert INTO ImportMPOSDocument" & shopID & "(DocumentUDDID) VALUES" & Mid(sql, 1, Len(sql) - 2)
                        dbutil.sqlExecute(sql, objCnn)
                    End If
                    sqlDetail = New Text.StringBuilder
                    countForBigData = 0
                End If

                If (i = mposDocList.Count) Then
                    Exit For
                End If

                ' The UDDID comes from the document's xInvDocument and is escaped before quoting.
                sqlDetail.Append("('" & ReplaceSuitableStringForSQL(mposDocList(i).xInvDocument.szUDID) & "'), ")
                countForBigData += 1
            Next
        End If

        ' Matching also requires d.ShopID to equal shopID, so a UDDID known only under another
        ' shop is not reported.
        sql = "Select d.DocumentID, d.ShopID, d.DocumentUDDID From ImportMPOSDocument" & shopID & " im, Document d Where im.DocumentUDDID = d.DocumentUDDID AND d.ShopID = " & shopID & " Order By d.DocumentID, d.ShopID "
        Dim dt As DataTable = dbutil.List(sql, objCnn)

        ' The scratch table is dropped after the read, so a later call for the same shop starts
        ' from empty.
        sql = "Drop Table If Exists ImportMPOSDocument" & shopID & ";"
        dbutil.sqlExecute(sql, objCnn)

        Return dt

    End Function

    ''' <summary>
    ''' Transaction counterpart of GetExistDocumentFromMPOSDocument. It uses the scratch table
    ''' ImportMPOSTransaction followed by the shopID, with the same 501-row batches, and joins on
    ''' TransactionUDDID within the shop. The returned columns are TransactionID, ComputerID and
    ''' TransactionUDDID, ordered by computer and ID.
    ''' </summary>
    Public Shared Function GetExistTransactionFromMPOSTransaction(ByVal dbutil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal mposTransList As List(Of SaleData_SaleTransaction), ByVal shopID As Integer) As DataTable

        ' An empty list returns a DataTable with no columns, not the usual three-column shape, so
        ' callers must not index columns before checking the row count.
        If (mposTransList.Count = 0) Then Return New DataTable

        Dim sql As String = "Drop Table If Exists ImportMPOSTransaction" & shopID & ";"
        dbutil.sqlExecute(sql, objCnn)

        sql = "Create Table If Not Exists ImportMPOSTransaction" & shopID & " (" & _
              "TransactionUDDID varchar(50) NULL); "
        dbutil.sqlExecute(sql, objCnn)

        If (mposTransList.Count > 0) Then
            Dim sqlDetail As New Text.StringBuilder
            Dim adjustForBigData As Boolean
            Dim countForBigData As Integer
            For i As Integer = 0 To mposTransList.Count
                If (i = 0) Then
                    adjustForBigData = False
                ElseIf (i = mposTransList.Count) Then
                    adjustForBigData = True
                ElseIf (countForBigData > 500) Then
                    adjustForBigData = True
                Else
                    adjustForBigData = False
                End If


                If (adjustForBigData = True) Then
                    sql = sqlDetail.ToString
                    If (sql <> "") Then
                        sql = "Insert INTO ImportMPOSTransaction" & shopID & "(TransactionUDDID) VALUES" & Mid(sql, 1, Len(sql) - 2)
                        dbutil.sqlExecute(sql, objCnn)
                    End If
                    sqlDetail = New Text.StringBuilder
                    countForBigData = 0
                End If

                If (i = mposTransList.Count) Then
                    Exit For
                End If

                sqlDetail.Append("('" & ReplaceSuitableStringForSQL(mposTransList(i).xOrderTransaction.szUDID) & "'), ")
                countForBigData += 1
            Next
        End If

        ' The result is ordered by ComputerID and TransactionID, which is the ordering
        ' ClearSaleTransactionDataInDB needs if the rows are passed to it.
        sql = "Select ot.TransactionID, ot.ComputerID, ot.TransactionUDDID From ImportMPOSTransaction" & shopID & " im, OrderTransaction ot Where im.TransactionUDDID = ot.TransactionUDDID AND ot.ShopID = " & shopID & " Order By ot.ComputerID, ot.TransactionID "
        Dim dt As DataTable = dbutil.List(sql, objCnn)

        sql = "Drop Table If Exists ImportMPOSTransaction" & shopID & ";"
        dbutil.sqlExecute(sql, objCnn)

        Return dt

    End Function

    ''' <summary>
    ''' Cash-out counterpart of the lookup above. It uses the scratch table
    ''' ImportMPOSCashOutTransaction followed by the shopID, matches CashOutUDDID within the shop,
    ''' and returns a column-less table for an empty list.
    ''' </summary>
    Public Shared Function GetExistCashOutTransactionFromMPOSTransaction(ByVal dbutil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal mposCashOutTransList As List(Of SaleData_CashInOutTransaction), ByVal shopID As Integer) As DataTable

        If (mposCashOutTransList.Count = 0) Then Return New DataTable

        Dim sql As String = "Drop Table If Exists ImportMPOSCashOutTransaction" & shopID & ";"
        dbutil.sqlExecute(sql, objCnn)

        sql = "Create Table If Not Exists ImportMPOSCashOutTransaction" & shopID & " (" & _
              "CashOutUDDID varchar(50) NULL); "
        dbutil.sqlExecute(sql, objCnn)

        If (mposCashOutTransList.Count > 0) Then
            Dim sqlDetail As New Text.StringBuilder
            Dim adjustForBigData As Boolean
            Dim countForBigData As Integer
            For i As Integer = 0 To mposCashOutTransList.Count
                If (i = 0) Then
                    adjustForBigData = False
                ElseIf (i = mposCashOutTransList.Count) Then
                    adjustForBigData = True
                ElseIf (countForBigData > 500) Then
                    adjustForBigData = True
                Else
                    adjustForBigData = False
                End If


                If (adjustForBigData = True) Then
                    sql = sqlDetail.ToString
                    If (sql <> "") Then
                        sql = "Insert INTO ImportMPOSCashOutTransaction" & shopID & "(CashOutUDDID) VALUES" & Mid(sql, 1, Len(sql) - 2)
                        dbutil.sqlExecute(sql, objCnn)
                    End If
                    sqlDetail = New Text.StringBuilder
                    countForBigData = 0
                End If

                If (i = mposCashOutTransList.Count) Then
                    Exit For
                End If

                sqlDetail.Append("('" & ReplaceSuitableStringForSQL(mposCashOutTransList(i).szUDDID) & "'), ")
                countForBigData += 1
            Next
        End If

        sql = "Select ot.TransactionID, ot.ComputerID, ot.CashOutUDDID From ImportMPOSCashOutTransaction" & shopID & " im, CashOutOrderTransaction ot Where im.CashOutUDDID = ot.CashOutUDDID AND ot.ShopID = " & shopID & " Order By ot.ComputerID, ot.TransactionID "
        Dim dt As DataTable = dbutil.List(sql, objCnn)

        sql = "Drop Table If Exists ImportMPOSCashOutTransaction" & shopID & ";"
        dbutil.sqlExecute(sql, objCnn)

        Return dt

    End Function

    ''' <summary>
    ''' Reads the shop's VAT rate from CompanyProfile, keyed by CompanyID = shopID.
    ''' </summary>
    Public Shared Function GetShopVATPercent(ByVal dbutil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As Decimal

        Dim sql As String = "Select CompanyVAT From CompanyProfile Where CompanyID = " & shopID
        Dim dt As DataTable = dbutil.List(sql, objCnn)
        If (dt.Rows.Count = 0) Then
            ' With no profile row the rate defaults to 7. A NULL CompanyVAT in an existing row is
            ' not covered by this default.
            Return 7
        Else
            Return dt.Rows(0)("CompanyVAT")
        End If

    End Function

    ''' <summary>
    ''' Removes the listed documents from Document, DocDetail and DocDetailTemp for one shop.
    ''' groupOfDocumentID must be a non-empty comma list such as "3, 4". These statements are issued
    ''' without objTrans.
    ''' </summary>
    Public Shared Function DeleteExistDocumentData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfDocumentID As String, ByVal shopID As Integer) As Integer

        Dim sql As String = "Delete From Document Where DocumentID IN (" & groupOfDocumentID & ") AND ShopID = " & shopID
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Delete From DocDetail Where DocumentID IN (" & groupOfDocumentID & ") AND ShopID = " & shopID
        dbUtil.sqlExecute(sql, objCnn)

        sql = "Delete From DocDetailTemp Where DocumentID IN (" & groupOfDocumentID & ") AND ShopID = " & shopID
        dbUtil.sqlExecute(sql, objCnn)

    End Function

    ''' <summary>
    ''' Lists the sale and void document types mapped to each active pay type whose TypeID is above
    ''' 9. Pay types without a mapping row are excluded by the join.
    ''' </summary>
    Public Shared Function ListOtherReceiptHeaderPayment(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable

        Dim sql As String = "Select ptd.PayTypeID, ptd.SaleDocumentTypeID, ptd.VoidDocumentTypeID From PayType pt, PaymentTypeMaterialDocument ptd Where pt.TypeID > 9 AND pt.Deleted = 0 AND ptd.PayTypeID = pt.TypeID "
        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Returns HeadOrBranch from the first Property row, or 0 when the table is empty.
    ''' </summary>
    Public Shared Function GetHeadOrBranch(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Integer

        Dim sql As String = "Select HeadOrBranch From Property "
        Dim dt As DataTable = dbUtil.List(sql, objCnn)
        If (dt.Rows.Count = 0) Then Return 0

        Return dt.Rows(0)("HeadOrBranch")

    End Function

    ''' <summary>
    ''' False when the shop has no ProductLevel row or its flag is 0. Any other value, such as 1 or
    ''' 2, gives True.
    ''' </summary>
    Public Shared Function HasRedeemFeature(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer) As Boolean

        Dim sql As String = "Select HasRedeemFeature From ProductLevel Where ProductLevelID = " & shopID

        Dim dtRedeem As DataTable = dbUtil.List(sql, objCnn)
        If (dtRedeem.Rows.Count = 0) Then
            Return False
        ElseIf (dtRedeem.Rows(0)("HasRedeemFeature") = 0) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' The table name is "MaterialUseInSale" followed by the POS computer ID, for example
    ''' MaterialUseInSale5. The rows are fetched and counted on the client.
    ''' </summary>
    Public Shared Function CountMaterialUseInSale(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal posComID As Integer) As Integer

        Dim sql As String = "Select * From MaterialUseInSale" & posComID
        Dim dt As DataTable = dbUtil.List(sql, objCnn)

        Return dt.Rows.Count

    End Function

    ''' <summary>
    ''' Appends a message to ConvertMPOSLog, stamped with the server's current time, outside any
    ''' transaction.
    ''' </summary>
    Public Shared Function InsertConvertMPOSDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal convertMessage As String) As Integer

        ' Every apostrophe is removed before escaping, so "it's" is logged as "its".
        Dim found As Integer = InStr(convertMessage, "'")
        Dim tmpConvertMessage As String = convertMessage
        While (found > 0)
            tmpConvertMessage = Mid(tmpConvertMessage, 1, found - 1) & Mid(tmpConvertMessage, found + 1)
            found = InStr(tmpConvertMessage, "'")
        End While

        ' The log time comes from the database server clock, not the local machine's clock.
        Dim sql As String = "Insert INTO ConvertMPOSLog(MPOSLog, LogTime) Values ('" & ReplaceSuitableStringForSQL(tmpConvertMessage) & "', " & FormatDateTimeForMySQL(GetServerCurrentDateTime(dbUtil, objCnn)) & ") "
        dbUtil.sqlExecute(sql, objCnn)

    End Function

    ''' <summary>
    ''' Same as the overload above, but both the time lookup and the insert run inside objTrans, so
    ''' the log row is rolled back together with the caller's work.
    ''' </summary>
    Public Shared Function InsertConvertMPOSDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal convertMessage As String) As Integer

        Dim found As Integer = InStr(convertMessage, "'")
        Dim tmpConvertMessage As String = convertMessage
        While (found > 0)
            tmpConvertMessage = Mid(tmpConvertMessage, 1, found - 1) & Mid(tmpConvertMessage, found + 1)
            found = InStr(tmpConvertMessage, "'")
        End While

        Dim sql As String = "Insert INTO ConvertMPOSLog(MPOSLog, LogTime) Values ('" & ReplaceSuitableStringForSQL(tmpConvertMessage) & "', " & FormatDateTimeForMySQL(GetServerCurrentDateTime(dbUtil, objCnn, objTrans)) & ") "
        dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Returns the column metadata of OrderTransactionFront, one row per field.
    ''' </summary>
    Public Shared Function GetTransactionFieldData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable

        Dim sql As String = "Show Fields From OrderTransactionFront "
        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Removes history rows dated strictly before beforeDate for one shop. Rows on beforeDate
    ''' itself are kept.
    ''' </summary>
    Public Shared Function ClearSaleDocumentHistoryFromMPOS(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal shopID As Integer, ByVal beforeDate As String) As Integer

        Dim sql As String = "Delete From SaleDocumentHistoryForMPOS Where DocumentDate < " & beforeDate & " AND ProductLevelID = " & shopID
        dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Returns the latest SaleDate closed on this computer, or Nothing, which is Date.MinValue,
    ''' when the computer has no transactions.
    ''' </summary>
    Public Shared Function GetLastDayOfTransaction(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal shopID As Integer, ByVal comID As Integer) As Date

        Dim sql As String = "Select Max(SaleDate) as SaleDate From OrderTransaction Where ShopID = " & shopID & " AND CloseComputerID = " & comID
        Dim dt As DataTable = dbUtil.List(sql, objCnn)

        If (dt.Rows.Count = 0) Then
            ' MAX over no rows gives NULL in a single row, so this is the branch taken for a
            ' computer with no sales.
            Return Nothing
        ElseIf (IsDBNull(dt.Rows(0)("SaleDate")) = False) Then
            Return dt.Rows(0)("SaleDate")
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Rebuilds one day's history for the given document types. saleDocType is a comma list of type
    ''' IDs.
    ''' </summary>
    Public Shared Function InsertAllSaleDocumentToSaleDocumentHistoryFromMPOSForOneDay(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal shopID As Integer, ByVal docDate As String, ByVal saleDocType As String) As Integer

        Dim sql As String

        ' Deletes the history for every UDDID that has detail rows on that day, whatever its
        ' status. Documents that are no longer in status 2 therefore drop out, because the insert
        ' below re-adds status 2 only.
        sql = "Delete From SaleDocumentHistoryForMPOS Where SaleDocumentUDDID IN (Select Distinct DocumentUDDID  From Document d, DocDetail dd  Where d.ProductLevelID = " & shopID & " AND d.DocumentDate = " & docDate & " AND  d.DocumentTypeID IN (" & saleDocType & ") AND d.DocumentUDDID <> '' AND d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID) "
        dbUtil.sqlExecute(sql, objCnn, objTrans)

        ' Quantities are summed per document, product and unit. For example, two detail lines of 3
        ' and 2 small units of the same product and unit give one row with 5.
        sql = "Insert INTO SaleDocumentHistoryForMPOS(SaleDocumentUDDID, ProductLevelID, DocumentDate, MaterialID, UnitSmallAmount, " & _
              " UnitName, UnitID) Select d.DocumentUDDID, d.ProductLevelID, d.DocumentDate, dd.ProductID, Sum(dd.UnitSmallAmount), dd.UnitName, dd.UnitID From Document d, " & _
              "DocDetail dd Where d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID AND d.DocumentDate = " & docDate & " AND  d.ProductLevelID = " & shopID & " AND d.DocumentTypeID IN (" & saleDocType & ") " & _
              "AND d.DocumentStatus = 2 AND  d.DocumentUDDID <> '' Group " & _
              "By  d.DocumentUDDID, d.ProductLevelID, d.DocumentDate, dd.ProductID, dd.UnitName, dd.UnitID "
        dbUtil.sqlExecute(sql, objCnn, objTrans)


    End Function

    ''' <summary>
    ''' Lists one computer's sessions for a shop and date, in SessionID order.
    ''' </summary>
    Public Shared Function GetSessionData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal sessionDate As String, ByVal shopID As Integer, ByVal comID As Integer) As DataTable

        Dim sql As String = "Select * From Session Where ProductLevelID = " & shopID & " AND SessionDate = " & sessionDate & " AND  ComputerID = " & comID & " Order By ComputerID, SessionID "
        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Reads this computer's end-terminal row for a shop and date.
    ''' </summary>
    Public Shared Function GetSessionEndTerminalData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal sessionDate As String, ByVal shopID As Integer, ByVal comID As Integer) As DataTable
        Dim sql As String

        ' The alias adds EndDayDateTime as a copy of EndTerminalDateTime, so the result can be
        ' read with the column name that end-day rows use.
        sql = "Select s.*, s.EndTerminalDateTime as EndDayDateTime From SessionEndTerminalDetail s Where ProductLevelID = " & shopID & " AND SessionDate = " & sessionDate & " AND ComputerID = " & comID

        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Returns the shop-wide end-day rows for the date, without any computer filter.
    ''' </summary>
    Public Shared Function GetSessionEndDayData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal sessionDate As String, ByVal shopID As Integer) As DataTable

        Dim sql As String = "Select * From SessionEndDayDetail Where ProductLevelID = " & shopID & " AND SessionDate = " & sessionDate
        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Documents with DocumentNumber 0 are excluded, leaving only numbered documents of that shop
    ''' and date.
    ''' </summary>
    Public Shared Function GetDocumentData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docDate As String, ByVal shopID As Integer) As DataTable

        Dim sql As String = "Select * From Document Where ShopID = " & shopID & " AND DocumentDate = " & docDate & " AND DocumentNumber <> 0 Order By ShopID, DocumentID "
        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Detail lines of the same numbered documents that GetDocumentData returns, ordered so that
    ''' they group by document.
    ''' </summary>
    Public Shared Function GetDocDetailData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal docDate As String, ByVal shopID As Integer) As DataTable

        Dim sql As String = "Select dd.* From Document d, DocDetail dd Where d.ShopID = " & shopID & " AND d.DocumentDate = " & docDate & " AND d.DocumentNumber <> 0 AND " & _
                            " d.DocumentID = dd.DocumentID AND d.ShopID = dd.ShopID " & _
                            " Order By dd.ShopID, dd.DocumentID, dd.DocDetailID "

        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Reads the transactions that have a receipt (ReceiptID not 0) and were closed on this
    ''' computer for the date. The child readers below use the same filter, so their rows belong to
    ''' this set.
    ''' </summary>
    Public Shared Function GetTransactionData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal saleDate As String, ByVal shopID As Integer, ByVal comID As Integer) As DataTable

        Dim sql As String = "Select * From OrderTransaction " & _
                            "Where ShopID = " & shopID & " AND SaleDate = " & saleDate & " AND ReceiptID <> 0 AND CloseComputerID = " & comID & _
                            " Order By ComputerID, TransactionID "
        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Each row combines an order line with its discount row. Because the joins are inner joins, an
    ''' order line without an OrderDiscountDetail row is omitted.
    ''' </summary>
    Public Shared Function GetOrderData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal saleDate As String, ByVal shopID As Integer, ByVal comID As Integer) As DataTable

        Dim sql As String = "Select od.*, odd.* From OrderTransaction ot, OrderDetail od, OrderDiscountDetail odd " & _
                            "Where ot.ShopID = " & shopID & " AND ot.SaleDate = " & saleDate & " AND ot.ReceiptID <> 0 AND ot.CloseComputerID = " & comID & _
                            " AND " & _
                            " ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID AND " & _
                            " od.TransactionID = odd.TransactionID AND od.ComputerID = odd.ComputerID AND od.OrderDetailID = odd.OrderDetailID " & _
                            " Order By ot.ComputerID, ot.TransactionID "

        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Payments of the receipted transactions closed on this computer, ordered by transaction.
    ''' </summary>
    Public Shared Function GetPaymentData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal saleDate As String, ByVal shopID As Integer, ByVal comID As Integer) As DataTable

        Dim sql As String = "Select pd.* From OrderTransaction ot, PayDetail pd " & _
                            "Where ot.ShopID = " & shopID & " AND ot.SaleDate = " & saleDate & " AND ot.ReceiptID <> 0 AND ot.CloseComputerID = " & comID & _
                            " AND " & _
                            " ot.TransactionID = pd.TransactionID AND ot.ComputerID = pd.ComputerID " & _
                            " Order By ot.ComputerID, ot.TransactionID "

        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Promotion discount rows for the same receipted transactions.
    ''' </summary>
    Public Shared Function GetOrderPromotionData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal saleDate As String, ByVal shopID As Integer, ByVal comID As Integer) As DataTable

        ' The voucher join applies only to TypeID 4 or 5 and matches LinkID to VoucherTypeID. For
        ' other types, VoucherHeader is NULL. A link matching several voucher rows repeats the
        ' discount row once per match.
        Dim sql As String = "Select op.*, vd.VoucherHeader From OrderTransaction ot INNER JOIN OrderPromotionDiscountDetail op ON ot.TransactionID = op.TransactionID AND ot.ComputerID = op.ComputerID  " & _
                            "LEFT OUTER JOIN VoucherDetail vd ON op.LinkID = vd.VoucherTypeID AND op.TypeID IN (4, 5) " & _
            "Where ot.ShopID = " & shopID & " AND ot.SaleDate = " & saleDate & " AND ot.ReceiptID <> 0 AND ot.CloseComputerID = " & comID & _
            "  Order By op.ComputerID, op.TransactionID, op.OrderDetailID "

        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Combines the link rows from both link tables in one result.
    ''' </summary>
    Public Shared Function GetOrderLinkData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal saleDate As String, ByVal shopID As Integer, ByVal comID As Integer) As DataTable

        ' UNION drops rows that are identical in all seven columns. The final Order By uses the
        ' union's unqualified column names.
        Dim sql As String = "Select op.TransactionID, op.ComputerID, op.OrderDetailID, op.OrderLinkID, op.PGroupID, op.SetGroupNo, op.ProductID From OrderTransaction ot, OrderSpaProductSetLinkDetail op " & _
                            "Where ot.ShopID = " & shopID & " AND ot.SaleDate = " & saleDate & " AND ot.ReceiptID <> 0 AND ot.CloseComputerID = " & comID & _
                            " AND " & _
                            " ot.TransactionID = op.TransactionID AND ot.ComputerID = op.ComputerID " & _
                            " UNION " & _
                            "Select op.TransactionID, op.ComputerID, op.OrderDetailID, op.OrderLinkID, op.PGroupID, op.SetGroupNo, op.ProductID From OrderTransaction ot, OrderProductLinkDetail op " & _
                            "Where ot.ShopID = " & shopID & " AND ot.SaleDate = " & saleDate & " AND ot.ReceiptID <> 0 AND ot.CloseComputerID = " & comID & _
                            " AND " & _
                            " ot.TransactionID = op.TransactionID AND ot.ComputerID = op.ComputerID " & _
                            " Order By ComputerID, TransactionID, OrderLinkID "

        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Comment rows of the receipted transactions closed on this computer.
    ''' </summary>
    Public Shared Function GetOrderCommentData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal saleDate As String, ByVal shopID As Integer, ByVal comID As Integer) As DataTable

        Dim sql As String = "Select op.* From OrderTransaction ot, OrderCommentDetail op " & _
                            "Where ot.ShopID = " & shopID & " AND ot.SaleDate = " & saleDate & " AND ot.ReceiptID <> 0 AND ot.CloseComputerID = " & comID & _
                            " AND " & _
                            " ot.TransactionID = op.TransactionID AND ot.ComputerID = op.ComputerID " & _
                            " Order By ot.ComputerID, ot.TransactionID "
        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Comment-with-price rows for the same transaction set.
    ''' </summary>
    Public Shared Function GetOrderCommentWithPriceData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal saleDate As String, ByVal shopID As Integer, ByVal comID As Integer) As DataTable

        Dim sql As String = "Select op.* From OrderTransaction ot, OrderCommentWithPriceDetail op " & _
                            "Where ot.ShopID = " & shopID & " AND ot.SaleDate = " & saleDate & " AND ot.ReceiptID <> 0 AND ot.CloseComputerID = " & comID & _
                            " AND " & _
                            " ot.TransactionID = op.TransactionID AND ot.ComputerID = op.ComputerID " & _
                            " Order By ot.ComputerID, ot.TransactionID "
        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Question answers for the same transaction set.
    ''' </summary>
    Public Shared Function GetTransactionQuestionData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal saleDate As String, ByVal shopID As Integer, ByVal comID As Integer) As DataTable

        Dim sql As String = "Select op.* From OrderTransaction ot, QuestionDefineDetail op " & _
                            "Where ot.ShopID = " & shopID & " AND ot.SaleDate = " & saleDate & " AND ot.ReceiptID <> 0 AND ot.CloseComputerID = " & comID & _
                            " AND " & _
                            " ot.TransactionID = op.TransactionID AND ot.ComputerID = op.ComputerID " & _
                            " Order By ot.ComputerID, ot.TransactionID "
        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Multi-row insert into CashOutOrderTransaction. Its 22 columns match
    ''' StringForCashOutTransaction.
    ''' </summary>
    Public Shared Function InsertGroupOfCashOutTransaction(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfCashOutTransaction As String) As Integer

        Dim sql As String = "Insert INTO CashOutOrderTransaction(TransactionID, ComputerID, CashOutUDDID, SessionID, CashOutDate, CashOutStaffID, CashOutDateTime, TotalCashOutPrice, " & _
                            "TransactionStatusID, CashMovement, ShopID, DocType, ReceiptYear, ReceiptMonth, ReceiptID, ReceiptNo, TransactionNote, CashOutReference, VoidStaffID, " & _
                            "VoidReason, VoidDateTime, UpdateDate) VALUES " & _
                             groupOfCashOutTransaction
        dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Tuple for CashOutOrderTransaction. The UDDID, receipt number, note, reference and void
    ''' reason are escaped and quoted. cashOutDate, cashOutDateTime, voidDateTime and updateDate
    ''' must already be SQL literals or "NULL".
    ''' </summary>
    Public Shared Function StringForCashOutTransaction(ByVal transID As Integer, ByVal transComID As Integer, ByVal cashOutUDDID As String, ByVal sessionID As Integer, _
                                                ByVal cashOutDate As String, ByVal cashOutStaffID As Integer, ByVal cashOutDateTime As String, ByVal totalCashOutPrice As Decimal, _
                                                ByVal transStatusID As Integer, ByVal cashMovement As Integer, ByVal shopID As Integer, docType As Integer, ByVal receiptYear As Integer, ByVal receiptMonth As Integer, _
                                                ByVal receiptID As Integer, ByVal receiptNo As String, ByVal transNote As String, ByVal cashOutReference As String, _
                                                ByVal voidStaffID As Integer, ByVal voidReason As String, ByVal voidDateTime As String, ByVal updateDate As String) As String

        Return "(" & transID & ", " & _
                transComID & ", '" & _
                ReplaceSuitableStringForSQL(cashOutUDDID) & "', " & _
                sessionID & ", " & _
                cashOutDate & ", " & _
                cashOutStaffID & ", " & _
                cashOutDateTime & ", " & _
                totalCashOutPrice & ", " & _
                transStatusID & ", " & _
                cashMovement & ", " & _
                shopID & ", " & _
                docType & ", " & _
                receiptYear & ", " & _
                receiptMonth & ", " & _
                receiptID & ", '" & _
                ReplaceSuitableStringForSQL(receiptNo) & "', '" & _
                ReplaceSuitableStringForSQL(transNote) & "', '" & _
                ReplaceSuitableStringForSQL(cashOutReference) & "', " & _
                voidStaffID & ", '" & _
                ReplaceSuitableStringForSQL(voidReason) & "', " & _
                voidDateTime & ", " & _
                updateDate & ") "

    End Function

    ''' <summary>
    ''' Multi-row insert into CashOutOrderDetail using tuples from StringForCashOutOrderDetail.
    ''' </summary>
    Public Shared Function InsertGroupOfCashOutOrderDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal groupOfCashOutOrderDetail As String) As Integer

        Dim sql As String = "Insert INTO CashOutOrderDetail(TransactionID, ComputerID, OrderDetailID, ProductID, ProductCode, ProductName, CashOutPrice, CashOutType, OrderStatusID) VALUES " & _
                            groupOfCashOutOrderDetail
        dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Tuple for CashOutOrderDetail. The product code and name are stored as text with each row.
    ''' </summary>
    Public Shared Function StringForCashOutOrderDetail(ByVal transID As Integer, ByVal transComID As Integer, ByVal orderDetailID As Integer, ByVal productID As Integer, ByVal productCode As String, _
                                                ByVal productName As String, ByVal cashOutPrice As Decimal, ByVal cashOutType As Integer, ByVal orderStatusID As Integer) As String

        Return "(" & transID & ", " & _
               transComID & ", " & _
               orderDetailID & ", " & _
               productID & ", '" & _
               ReplaceSuitableStringForSQL(productCode) & "', '" & _
               ReplaceSuitableStringForSQL(productName) & "', " & _
               cashOutPrice & ", " & _
               cashOutType & ", " & orderStatusID & ") "

    End Function

    ''' <summary>
    ''' Returns every CashOutProducts row, unfiltered.
    ''' </summary>
    Public Shared Function GetAllCashOutProduct(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As DataTable

        Dim sql As String = "Select * From CashOutProducts "
        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Receipted cash-out transactions for the date. This filters on ComputerID, since cash-out
    ''' rows have no CloseComputerID.
    ''' </summary>
    Public Shared Function GetCashOutTransactionData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal saleDate As String, ByVal shopID As Integer, ByVal comID As Integer) As DataTable

        Dim sql As String = "Select * From CashOutOrderTransaction " & _
                            "Where ShopID = " & shopID & " AND CashOutDate = " & saleDate & " AND ReceiptID <> 0 AND ComputerID = " & comID & _
                            " Order By ComputerID, TransactionID "
        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Detail lines of the cash-out transactions returned by GetCashOutTransactionData.
    ''' </summary>
    Public Shared Function GetCashOutOrderData(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal saleDate As String, ByVal shopID As Integer, ByVal comID As Integer) As DataTable

        Dim sql As String = "Select od.* From CashOutOrderTransaction ot, CashOutOrderDetail od " & _
                            "Where ot.ShopID = " & shopID & " AND ot.CashOutDate = " & saleDate & " AND ot.ReceiptID <> 0 AND ot.ComputerID = " & comID & _
                            " AND " & _
                            " ot.TransactionID = od.TransactionID AND ot.ComputerID = od.ComputerID " & _
                            " Order By ot.ComputerID, ot.TransactionID "

        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' A "Show Table Status" filtered by name returns one row when the table exists and none when
    ''' it does not, so no exception is involved.
    ''' </summary>
    Public Shared Function IsSessionSaleSummaryDetailExist(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection) As Boolean

        Dim sql As String = "Show Table Status Where Name = 'SessionSaleSummaryDetail' "
        Dim dt As DataTable = dbUtil.List(sql, objCnn)

        If (dt.Rows.Count = 0) Then
            Return False
        Else
            Return True
        End If


    End Function

    ''' <summary>
    ''' Reads the summary row or rows for one date and ProductLevelID.
    ''' </summary>
    Public Shared Function GetSessionSaleSummaryDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal sessionDate As String, ByVal productLevelID As Integer) As DataTable

        Dim sql As String = "Select * From SessionSaleSummaryDetail Where SessionDate = " & sessionDate & " AND ProductLevelID = " & productLevelID

        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Groups the day's receipts with DocType 8 by status. Each group gives a receipt count and the
    ''' sum of ReceiptPayPrice, for example one row for sales and one for voids.
    ''' </summary>
    Public Shared Function GetSaleSummaryFromTransaction(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal saleDate As String, ByVal shopID As Integer) As DataTable

        Dim sql As String = "Select TransactionStatusID, Count(*) as NoReceipt, Sum(ReceiptPayPrice) as TotalPayPrice From OrderTransaction Where ShopID = " & shopID & " AND SaleDate = " & saleDate & " AND ReceiptID <> 0 AND DocType = 8 Group by TransactionStatusID "
        Return dbUtil.List(sql, objCnn)

    End Function

    ''' <summary>
    ''' Inserts a fresh summary row. An existing row for the same date and level should first be
    ''' removed with DeleteSessionSaleSummaryDetail, or changed with UpdateSessionSaleSummaryDetail.
    ''' </summary>
    Public Shared Function AddNewSessionSaleSummaryDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal sessionDate As String, ByVal productLevelID As Integer, _
                                                   ByVal totalSaleReceipt As Integer, ByVal totalSalePrice As Decimal, ByVal totalVoidReceipt As Integer, ByVal totalVoidSalePrice As Decimal, _
                                                   ByVal endDayStatus As Integer, ByVal updateDate As String) As Integer

        Dim sql As String

        sql = "Insert INTO SessionSaleSummaryDetail(SessionDate, ProductLevelID, TotalSaleReceipt, TotalSalePrice, TotalVoidReceipt, TotalVoidSalePrice, EndDayStatus, UpdateDate) VALUES(" & _
        sessionDate & ", " & _
        productLevelID & ", " & _
        totalSaleReceipt & ", " & _
        totalSalePrice & ", " & _
        totalVoidReceipt & ", " & _
        totalVoidSalePrice & ", " & _
        endDayStatus & ", " & _
        updateDate & ") "

        Return dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' The Delete is issued through dbUtil.List inside objTrans, and whatever List returns is
    ''' passed back.
    ''' </summary>
    Public Shared Function DeleteSessionSaleSummaryDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, _
                                                   ByVal sessionDate As String, ByVal productLevelID As Integer) As DataTable

        Dim sql As String = "Delete From SessionSaleSummaryDetail Where SessionDate = " & sessionDate & " AND ProductLevelID = " & productLevelID
        Return dbUtil.List(sql, objCnn, objTrans)

    End Function

    ''' <summary>
    ''' Overwrites the totals, status and update time of the existing summary row for that date and
    ''' level. When no such row exists, nothing changes.
    ''' </summary>
    Public Shared Function UpdateSessionSaleSummaryDetail(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal objTrans As MySqlTransaction, ByVal sessionDate As String, ByVal productLevelID As Integer, _
                                                   ByVal totalSaleReceipt As Integer, ByVal totalSalePrice As Decimal, ByVal totalVoidReceipt As Integer, ByVal totalVoidSalePrice As Decimal, _
                                                   ByVal endDayStatus As Integer, ByVal updateDate As String) As Integer

        Dim sql As String

        sql = "Update SessionSaleSummaryDetail Set TotalSaleReceipt = " & totalSaleReceipt & ", " & _
        "TotalSalePrice = " & totalSalePrice & ", " & _
        "TotalVoidReceipt = " & totalVoidReceipt & ", " & _
        "TotalVoidSalePrice = " & totalVoidSalePrice & ", " & _
        "EndDayStatus = " & endDayStatus & ", " & _
        "UpdateDate = " & updateDate & " Where SessionDate = " & sessionDate & " AND ProductLevelID = " & productLevelID

        Return dbUtil.sqlExecute(sql, objCnn, objTrans)

    End Function

End Class
