''' <summary>
''' Converts one sale day stored in MySQL into the nested WebService_mPOS end-of-day structure, and
''' converts dates to and from the invariant "yyyy-MM-dd HH:mm:ss" text form.
''' GetSaleDataFromDBToMPOSStructure reads each table through ConvertDataMySQL using the same date,
''' shop and computer. It builds the session end-day record, the sessions and the transactions
''' first. Later passes then attach order lines, promotions, payments and answers to each
''' transaction, and detail rows to each cash-out record, by matching TransactionID and ComputerID,
''' so those lists must be filled before the passes that search them. Both date helpers treat
''' DateTime.MinValue and 1900-01-01 00:00:00 as the same empty date.
''' GetCommentInfoListFromDataTable builds comment entries and shares a running order number with
''' its caller by reference.
''' </summary>
Module ConvertDataUtilModule

    ''' <summary>
    ''' Reads a date from text with the invariant culture and maps the empty-date placeholder back
    ''' to DateTime.MinValue, so it reverses ReturnMPOSStringFromDateTime. Text that IsDate rejects
    ''' also gives MinValue instead of an exception.
    ''' </summary>
    Friend Function ReturnDateTimeFromString(ByVal datetimeString As String) As DateTime
        If (IsDate(datetimeString)) Then
            Dim provider As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
            Dim setDateTime As DateTime = Convert.ToDateTime(datetimeString, provider)
            ' The comparison is exact, time included. "1900-01-01 00:00:00" becomes MinValue,
            ' while a 1900-01-01 value with any other time of day is returned as parsed.
            If setDateTime = New DateTime(1900, 1, 1) Then
                setDateTime = DateTime.MinValue
            End If
            Return setDateTime
        End If

        Return DateTime.MinValue
    End Function

    ''' <summary>
    ''' Formats a DateTime as 24-hour "yyyy-MM-dd HH:mm:ss" text. DateTime.MinValue is first
    ''' replaced by 1900-01-01, so an empty date is sent as "1900-01-01 00:00:00". Every null or
    ''' missing date in the export is sent in that form.
    ''' </summary>
    Friend Function ReturnMPOSStringFromDateTime(ByVal dDate As DateTime) As String
        If (dDate = DateTime.MinValue) Then

            dDate = New DateTime(1900, 1, 1)
        End If
        Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        ' The invariant culture keeps the digits and separators fixed whatever the machine's
        ' regional settings are, and "HH" gives hours 00 to 23 with no AM/PM marker.
        Return dDate.ToString("yyyy-MM-dd HH:mm:ss", ci)
    End Function

    ''' <summary>
    ''' Builds the complete end-of-day payload for one sale date and returns True on success. On a
    ''' True result the ByRef output holds the new structure and resultText is "". On a False result
    ''' resultText explains why and the output argument is left as the caller passed it, including
    ''' the early "No Data For This Sale" exit. Every query uses the same shop and sale date. Most
    ''' queries also use computerID, but the fallback end-day query uses only the shop.
    ''' </summary>
    Friend Function GetSaleDataFromDBToMPOSStructure(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, ByVal conn As MySql.Data.MySqlClient.MySqlConnection, ByVal shopID As Integer, ByVal computerID As Integer, ByVal saleDate As Date, ByRef saleTransactionDataFromMPOS As WebService_mPOS.POSData_EndDaySaleTransaction, ByRef resultText As String) As Boolean
        Dim saleTransData As New WebService_mPOS.POSData_EndDaySaleTransaction
        Dim dtTransData As DataTable
        Dim dtOrder As DataTable
        Dim dtOrderLink As DataTable
        Dim dtCommentData As DataTable
        Dim dtCommentDataWithPrice As DataTable
        Dim rowX As DataRow()
        Dim saleOrderData As WebService_mPOS.SaleTable_OrderDetail
        Dim isTopLevelLine As Boolean
        Dim pOrderDetailID As Integer
        Dim saleDateText As String
        Dim stepText As String = ""

        ' Formats the date once so that every ConvertDataMySQL query below filters on exactly the
        ' same day text.
        saleDateText = pRoMiSeUtil.pRoMiSeUtil.FormatDateForMySQL(saleDate)
        ' These collections are created before the Try, so each later pass can call Add without
        ' checking for Nothing, even when a query returns no rows.
        saleTransData.xArySaleTransaction = New List(Of WebService_mPOS.SaleData_SaleTransaction)
        saleTransData.xAryCashInOutTransaction = New List(Of WebService_mPOS.SaleData_CashInOutTransaction)
        saleTransData.xTableSessionEndDay = New WebService_mPOS.SaleTable_SessionEndDay
        saleTransData.xAryTableSession = New List(Of WebService_mPOS.SaleTable_Session)

        ' Each section sets stepText before it starts. When an exception reaches the outer Catch,
        ' resultText can then name the section that was running.
        Try
            'Get SessionEndDay
            stepText = "Retrieve Session End Day"
            ' An exception from the terminal-level end-day query is treated as an empty result, so
            ' control falls through to the shop-wide query instead of aborting the export.
            Try
                dtTransData = ConvertDataMySQL.GetSessionEndTerminalData(dbUtil, conn, saleDateText, shopID, computerID)
            Catch ex As Exception
                dtTransData = New DataTable
            End Try

            ' When no terminal-level end-day row exists, the shop-wide end-day data is used, and
            ' that query does not filter by computerID.
            If (dtTransData.Rows.Count = 0) Then
                dtTransData = ConvertDataMySQL.GetSessionEndDayData(dbUtil, conn, saleDateText, shopID)
            End If
            ' Only the first end-day row is read. A sale date with no end-day row from either
            ' query is reported as having no data, and nothing else is read.
            If (dtTransData.Rows.Count <> 0) Then
                ' SessionDate is passed to the formatter without a DBNull check, unlike
                ' EndDayDateTime below, whose null becomes the 1900-01-01 placeholder.
                saleTransData.xTableSessionEndDay.dtSessionDate = ReturnMPOSStringFromDateTime(dtTransData.Rows(0)("SessionDate"))
                If (IsDBNull(dtTransData.Rows(0)("EndDayDateTime")) = False) Then
                    saleTransData.xTableSessionEndDay.dtEndDayDateTime = ReturnMPOSStringFromDateTime(dtTransData.Rows(0)("EndDayDateTime"))
                Else
                    saleTransData.xTableSessionEndDay.dtEndDayDateTime = ReturnMPOSStringFromDateTime(DateTime.MinValue)
                End If
                saleTransData.xTableSessionEndDay.fTotalAmountReceipt = dtTransData.Rows(0)("TotalPayPrice")
                saleTransData.xTableSessionEndDay.iTotalQtyReceipt = dtTransData.Rows(0)("TotalReceipt")
            Else
                resultText = "No Data For This Sale"
                Return False
            End If

            'Get Session Data
            stepText = "Retrieve Session Info"
            ' Each session row becomes one SaleTable_Session. Null open or close times become the
            ' 1900-01-01 placeholder through DateTime.MinValue.
            dtTransData = ConvertDataMySQL.GetSessionData(dbUtil, conn, saleDateText, shopID, computerID)
            For i = 0 To dtTransData.Rows.Count - 1
                Dim saleTableSession As New WebService_mPOS.SaleTable_Session
                saleTableSession.iSessionID = dtTransData.Rows(i)("SessionID")
                saleTableSession.iComputerID = dtTransData.Rows(i)("ComputerID")
                ' iShopID is filled from the ProductLevelID column of the session query.
                saleTableSession.iShopID = dtTransData.Rows(i)("ProductLevelID")
                If (IsDBNull(dtTransData.Rows(i)("OpenSessionDateTime"))) Then
                    saleTableSession.dtOpenSessionDateTime = ReturnMPOSStringFromDateTime(DateTime.MinValue)
                Else
                    saleTableSession.dtOpenSessionDateTime = ReturnMPOSStringFromDateTime(dtTransData.Rows(i)("OpenSessionDateTime"))
                End If
                If (IsDBNull(dtTransData.Rows(i)("CloseSessionDateTime"))) Then
                    saleTableSession.dtCloseSessionDateTime = ReturnMPOSStringFromDateTime(DateTime.MinValue)
                Else
                    saleTableSession.dtCloseSessionDateTime = ReturnMPOSStringFromDateTime(dtTransData.Rows(i)("CloseSessionDateTime"))
                End If
                saleTableSession.iOpenStaffID = dtTransData.Rows(i)("OpenStaffID")
                saleTableSession.iCloseStaffID = dtTransData.Rows(i)("CloseStaffID")
                saleTableSession.dtSessionDate = ReturnMPOSStringFromDateTime(dtTransData.Rows(i)("SessionDate"))
                saleTableSession.fOpenSessionAmount = dtTransData.Rows(i)("OpenSessionAmount")
                saleTableSession.fCloseSessionAmount = dtTransData.Rows(i)("CloseSessionAmount")
                saleTableSession.iIsEndDaySession = dtTransData.Rows(i)("IsEndDaySession")
                ' A DBNull value cannot be converted to a String field and would throw
                ' InvalidCastException. The cell in the local DataTable is therefore overwritten
                ' with "" before it is copied. The same pattern is used for every nullable text
                ' column below.
                If (IsDBNull(dtTransData.Rows(i)("SessionUDDID")) = True) Then
                    dtTransData.Rows(i)("SessionUDDID") = ""
                End If
                saleTableSession.szSessionUUID = dtTransData.Rows(i)("SessionUDDID")

                saleTransData.xAryTableSession.Add(saleTableSession)
            Next

            'Get Transaction Data
            stepText = "Retrieve Transaction Data"
            ' Each transaction row becomes one SaleData_SaleTransaction whose child lists start
            ' empty. The later order, promotion, payment and question passes search this list to
            ' find where their rows belong.
            dtOrder = ConvertDataMySQL.GetTransactionData(dbUtil, conn, saleDateText, shopID, computerID)
            For i = 0 To dtOrder.Rows.Count - 1
                Dim saleTrans As New WebService_mPOS.SaleData_SaleTransaction
                saleTrans.xOrderTransaction = New WebService_mPOS.SaleTable_OrderTransaction
                saleTrans.xAryOrderDetail = New List(Of WebService_mPOS.SaleTable_OrderDetail)
                saleTrans.xAryOrderPromotion = New List(Of WebService_mPOS.SaleTable_OrderPromotion)
                saleTrans.xAryPaymentDetail = New List(Of WebService_mPOS.SaleTable_PaymentDetail)
                saleTrans.xAryQuestion_AnswerData = New List(Of WebService_mPOS.Question_AnswerData)
                saleTrans.xOrderTransaction.iTransactionID = dtOrder.Rows(i)("TransactionID")
                saleTrans.xOrderTransaction.iComputerID = dtOrder.Rows(i)("ComputerID")
                saleTrans.xOrderTransaction.iShopID = dtOrder.Rows(i)("ShopID")
                saleTrans.xOrderTransaction.iOpenStaffID = dtOrder.Rows(i)("OpenStaffID")
                If (IsDBNull(dtOrder.Rows(i)("OpenTime")) = False) Then
                    saleTrans.xOrderTransaction.dtOpenTime = ReturnMPOSStringFromDateTime(dtOrder.Rows(i)("OpenTime"))
                Else
                    saleTrans.xOrderTransaction.dtOpenTime = ReturnMPOSStringFromDateTime(DateTime.MinValue)
                End If
                If (IsDBNull(dtOrder.Rows(i)("PaidTime")) = False) Then
                    saleTrans.xOrderTransaction.dtCloseTime = ReturnMPOSStringFromDateTime(dtOrder.Rows(i)("PaidTime"))
                Else
                    saleTrans.xOrderTransaction.dtCloseTime = ReturnMPOSStringFromDateTime(DateTime.MinValue)
                End If
                saleTrans.xOrderTransaction.iSaleMode = dtOrder.Rows(i)("SaleMode")
                If (IsDBNull(dtOrder.Rows(i)("QueueName")) = True) Then
                    dtOrder.Rows(i)("QueueName") = ""
                End If
                saleTrans.xOrderTransaction.szQueueName = dtOrder.Rows(i)("QueueName")
                saleTrans.xOrderTransaction.iNoCust = dtOrder.Rows(i)("NoCustomer")
                saleTrans.xOrderTransaction.iTransactionStatusID = dtOrder.Rows(i)("TransactionStatusID")
                saleTrans.xOrderTransaction.iDocType = dtOrder.Rows(i)("DocType")
                saleTrans.xOrderTransaction.iReceiptYear = dtOrder.Rows(i)("ReceiptYear")
                saleTrans.xOrderTransaction.iReceiptMonth = dtOrder.Rows(i)("ReceiptMonth")
                saleTrans.xOrderTransaction.iReceiptID = dtOrder.Rows(i)("ReceiptID")
                ' Reading ReceiptNo has its own Try, so any failure on that one column gives an
                ' empty receipt number instead of stopping the whole export.
                Try
                    If (IsDBNull(dtOrder.Rows(i)("ReceiptNo")) = True) Then
                        dtOrder.Rows(i)("ReceiptNo") = ""
                    End If
                    saleTrans.xOrderTransaction.szReceiptNo = dtOrder.Rows(i)("ReceiptNo")
                Catch ex As Exception
                    saleTrans.xOrderTransaction.szReceiptNo = ""
                End Try
                saleTrans.xOrderTransaction.dtSaleDate = ReturnMPOSStringFromDateTime(dtOrder.Rows(i)("SaleDate"))
                saleTrans.xOrderTransaction.fTransVAT = dtOrder.Rows(i)("TransactionVAT")
                saleTrans.xOrderTransaction.fServiceCharge = dtOrder.Rows(i)("ServiceCharge")
                saleTrans.xOrderTransaction.fServiceChargeVAT = dtOrder.Rows(i)("ServiceChargeVAT")
                saleTrans.xOrderTransaction.fTransactionVatable = dtOrder.Rows(i)("TransactionVATAble")
                saleTrans.xOrderTransaction.fVatPercent = dtOrder.Rows(i)("VATPercent")
                saleTrans.xOrderTransaction.fServiceChargePercent = dtOrder.Rows(i)("ServiceChargePercent")
                saleTrans.xOrderTransaction.iIsCalcServiceCharge = dtOrder.Rows(i)("IsCalculateServiceCharge")
                saleTrans.xOrderTransaction.iSessionID = dtOrder.Rows(i)("SessionID")
                saleTrans.xOrderTransaction.iVoidStaffID = dtOrder.Rows(i)("VoidStaffID")
                If (IsDBNull(dtOrder.Rows(i)("VoidReason")) = False) Then
                    saleTrans.xOrderTransaction.szVoidReason = dtOrder.Rows(i)("VoidReason")
                Else
                    saleTrans.xOrderTransaction.szVoidReason = ""
                End If
                If (IsDBNull(dtOrder.Rows(i)("VoidTime")) = False) Then
                    saleTrans.xOrderTransaction.dtVoidTime = ReturnMPOSStringFromDateTime(dtOrder.Rows(i)("VoidTime"))
                Else
                    saleTrans.xOrderTransaction.dtVoidTime = ReturnMPOSStringFromDateTime(DateTime.MinValue)
                End If
                ' The member fields are filled from the MemberDiscountID and MemberPriceGroupID
                ' columns as shown.
                saleTrans.xOrderTransaction.iMemberID = dtOrder.Rows(i)("MemberDiscountID")
                saleTrans.xOrderTransaction.iMemberDiscountID = dtOrder.Rows(i)("MemberPriceGroupID")
                If (IsDBNull(dtOrder.Rows(i)("TransactionNote")) = False) Then
                    saleTrans.xOrderTransaction.szTransactionNote = dtOrder.Rows(i)("TransactionNote")
                Else
                    saleTrans.xOrderTransaction.szTransactionNote = ""
                End If
                If (IsDBNull(dtOrder.Rows(i)("EJ_SaleTransaction")) = True) Then
                    dtOrder.Rows(i)("EJ_SaleTransaction") = ""
                End If
                saleTrans.xOrderTransaction.szEJ_SaleTransaction = dtOrder.Rows(i)("EJ_SaleTransaction")
                If (IsDBNull(dtOrder.Rows(i)("EJ_VoidTransaction")) = True) Then
                    dtOrder.Rows(i)("EJ_VoidTransaction") = ""
                End If
                saleTrans.xOrderTransaction.szEJ_VoidTransaction = dtOrder.Rows(i)("EJ_VoidTransaction")
                If (IsDBNull(dtOrder.Rows(i)("TransactionUDDID")) = True) Then
                    dtOrder.Rows(i)("TransactionUDDID") = ""
                End If
                saleTrans.xOrderTransaction.szUDID = dtOrder.Rows(i)("TransactionUDDID")

                saleTransData.xArySaleTransaction.Add(saleTrans)
            Next

            'Get SaleData OrderDetail
            stepText = "Retrieve OrderDetail"
            ' The four order-related tables are fetched once for the whole day. Each transaction
            ' then filters them in memory with DataTable.Select, so no further database round
            ' trips are needed.
            dtTransData = ConvertDataMySQL.GetOrderData(dbUtil, conn, saleDateText, shopID, computerID)
            dtOrderLink = ConvertDataMySQL.GetOrderLinkData(dbUtil, conn, saleDateText, shopID, computerID)
            dtCommentData = ConvertDataMySQL.GetOrderCommentData(dbUtil, conn, saleDateText, shopID, computerID)
            dtCommentDataWithPrice = ConvertDataMySQL.GetOrderCommentWithPriceData(dbUtil, conn, saleDateText, shopID, computerID)
            For Each saleTrans As WebService_mPOS.SaleData_SaleTransaction In saleTransData.xArySaleTransaction
                ' The Select filter is built by joining the numeric transaction and computer IDs
                ' into the text, so it finds every order row of this transaction on this computer.
                rowX = dtTransData.Select("TransactionID = " & saleTrans.xOrderTransaction.iTransactionID & " AND ComputerID = " & saleTrans.xOrderTransaction.iComputerID)
                ' The numbering restarts at 1 for each transaction and does not use the database
                ' OrderDetailID. Numbers go out in output order: the line, then each set child
                ' followed by that child's comments, then the line's own comments. For example, a
                ' line with child A (one comment) and child B, plus two comments of its own, gives
                ' line=1, A=2, A's comment=3, B=4, own comments 5 and 6, and the next top-level
                ' line gets 7.
                pOrderDetailID = 1
                For i = 0 To rowX.Length - 1
                    ' A row is treated as nested if the link table lists it as a child, or if the
                    ' priced-comment table lists it. A nested row is skipped here and is output
                    ' only under its parent, and it takes no number in this loop.
                    isTopLevelLine = True
                    'Check Set Child Or Priced Comment
                    Dim nestedLineRows As DataRow()
                    nestedLineRows = dtOrderLink.Select("TransactionID = " & saleTrans.xOrderTransaction.iTransactionID & " AND " & "ComputerID = " & saleTrans.xOrderTransaction.iComputerID & " AND OrderDetailID = " & rowX(i)("OrderDetailID"))
                    If (nestedLineRows.Length <> 0) Then
                        isTopLevelLine = False
                    Else
                        nestedLineRows = dtCommentDataWithPrice.Select("TransactionID = " & saleTrans.xOrderTransaction.iTransactionID & " AND " & "ComputerID = " & saleTrans.xOrderTransaction.iComputerID & " AND OrderDetailID = " & rowX(i)("OrderDetailID"))
                        If (nestedLineRows.Length <> 0) Then
                            isTopLevelLine = False
                        End If
                    End If
                    If (isTopLevelLine = True) Then
                        saleOrderData = New WebService_mPOS.SaleTable_OrderDetail
                        saleOrderData.iTransactionID = rowX(i)("TransactionID")
                        saleOrderData.iComputerID = rowX(i)("ComputerID")
                        saleOrderData.iOrderDetailID = pOrderDetailID
                        pOrderDetailID += 1
                        saleOrderData.iSaleMode = rowX(i)("SaleMode")
                        saleOrderData.iShopID = saleTrans.xOrderTransaction.iShopID
                        saleOrderData.iProductTypeID = rowX(i)("ProductSetType")
                        saleOrderData.iProductID = rowX(i)("ProductID")
                        saleOrderData.fPricePerUnit = rowX(i)("Price")
                        saleOrderData.fRetailPrice = rowX(i)("RetailPrice")
                        saleOrderData.fQty = rowX(i)("Amount")
                        saleOrderData.fSalePrice = rowX(i)("SalePrice")
                        saleOrderData.fMemberDiscountAmount = rowX(i)("MemberDiscount")
                        ' The price discount is the sum of the per-product discount and the
                        ' percentage discount columns. The member discount is kept separately
                        ' above.
                        saleOrderData.fPriceDiscountAmount = rowX(i)("EachProductOtherDiscount") + rowX(i)("OtherPercentDiscount")
                        saleOrderData.iVatType = rowX(i)("VATType")
                        ' The VAT amount is not computed here and is sent as 0. A parent ID of 0
                        ' marks this entry as a top-level line.
                        saleOrderData.fTotalVatAmount = 0
                        saleOrderData.iParentOrderDetailID = 0

                        'Get Order Set Child
                        stepText = "Retrieve OrderLink"
                        saleOrderData.xListChildOrderSetLinkType7 = New List(Of WebService_mPOS.POSData_ChildOrderSetLinkType7Info)
                        Dim rowOrderSetChild As DataRow()
                        ' Set children are link rows whose OrderLinkID equals this line's database
                        ' OrderDetailID. Each child's own OrderDetailID then leads to its
                        ' quantity, price and comments.
                        rowOrderSetChild = dtOrderLink.Select("TransactionID = " & saleTrans.xOrderTransaction.iTransactionID & " AND " & "ComputerID = " & saleTrans.xOrderTransaction.iComputerID & " AND OrderLinkID = " & rowX(i)("OrderDetailID"))
                        For j = 0 To rowOrderSetChild.Length - 1
                            Dim childOrderLink As New WebService_mPOS.POSData_ChildOrderSetLinkType7Info
                            ' The child takes the next number in the shared sequence, after the
                            ' parent and after any earlier child together with that child's
                            ' comments.
                            childOrderLink.iOrderID = pOrderDetailID
                            pOrderDetailID += 1
                            childOrderLink.iPGroupID = rowOrderSetChild(j)("PGroupID")
                            childOrderLink.iSetGroupNo = rowOrderSetChild(j)("SetGroupNo")
                            childOrderLink.iProductID = rowOrderSetChild(j)("ProductID")
                            Dim rowOrderDetail As DataRow()
                            rowOrderDetail = dtTransData.Select("TransactionID = " & saleTrans.xOrderTransaction.iTransactionID & " AND " & "ComputerID = " & saleTrans.xOrderTransaction.iComputerID & " AND OrderDetailID = " & rowOrderSetChild(j)("OrderDetailID"))
                            ' If the child has no matching order row, quantity, price and discount
                            ' are sent as 0 with an empty comment, and the child is still added.
                            If (rowOrderDetail.Length = 0) Then
                                childOrderLink.fProductQty = 0
                                childOrderLink.fProductPrice = 0
                                childOrderLink.fDiscountPrice = 0
                                childOrderLink.szOrderComment = ""
                            Else
                                childOrderLink.fProductQty = rowOrderDetail(0)("Amount")
                                childOrderLink.fProductPrice = rowOrderDetail(0)("Price")
                                ' The discount is the gap between SalePrice and TotalPrice. For
                                ' example, SalePrice 120 and TotalPrice 100 give a discount of 20.
                                childOrderLink.fDiscountPrice = rowOrderDetail(0)("SalePrice") - rowOrderDetail(0)("TotalPrice")
                                If (IsDBNull(rowOrderDetail(0)("Comment")) = True) Then
                                    rowOrderDetail(0)("Comment") = ""
                                End If
                                childOrderLink.szOrderComment = rowOrderDetail(0)("Comment")
                            End If

                            Dim rowComment As DataRow()
                            Dim rowCommentWithPrice As DataRow()
                            ' Plain comments are matched on the child's OrderDetailID. Priced
                            ' comments are separate order rows whose OrderLinkID points at the
                            ' child, which is why the two searches use different columns.
                            rowComment = dtCommentData.Select("TransactionID = " & saleTrans.xOrderTransaction.iTransactionID & " AND " & "ComputerID = " & saleTrans.xOrderTransaction.iComputerID & " AND OrderDetailID = " & rowOrderSetChild(j)("OrderDetailID"))
                            rowCommentWithPrice = dtCommentDataWithPrice.Select("TransactionID = " & saleTrans.xOrderTransaction.iTransactionID & " AND " & "ComputerID = " & saleTrans.xOrderTransaction.iComputerID & " AND OrderLinkID = " & rowOrderSetChild(j)("OrderDetailID"))
                            stepText = "Retrieve Comment For OrderLink"
                            ' pOrderDetailID is passed ByRef, so every comment the helper numbers
                            ' moves the shared counter forward before the next child is numbered.
                            childOrderLink.xListCommentInfo = GetCommentInfoListFromDataTable(saleTrans.xOrderTransaction.iTransactionID, saleTrans.xOrderTransaction.iComputerID, dtTransData, rowCommentWithPrice, rowComment, pOrderDetailID)
                            saleOrderData.xListChildOrderSetLinkType7.Add(childOrderLink)
                        Next
                        Dim rowComment_Order As DataRow()
                        Dim rowCommentWithPrice_Order As DataRow()
                        stepText = "Retrieve Comment For Order"
                        ' The line's own comments are collected after all of its children, so
                        ' their numbers come after the children's numbers, as in the trace above.
                        rowComment_Order = dtCommentData.Select("TransactionID = " & saleTrans.xOrderTransaction.iTransactionID & " AND " & "ComputerID = " & saleTrans.xOrderTransaction.iComputerID & " AND OrderDetailID = " & rowX(i)("OrderDetailID"))
                        rowCommentWithPrice_Order = dtCommentDataWithPrice.Select("TransactionID = " & saleTrans.xOrderTransaction.iTransactionID & " AND " & "ComputerID = " & saleTrans.xOrderTransaction.iComputerID & " AND OrderLinkID = " & rowX(i)("OrderDetailID"))
                        saleOrderData.xListCommentInfo = GetCommentInfoListFromDataTable(saleTrans.xOrderTransaction.iTransactionID, saleTrans.xOrderTransaction.iComputerID, dtTransData, rowCommentWithPrice_Order, rowComment_Order, pOrderDetailID)

                        ' Only top-level lines are added. Set children and priced comments reach
                        ' the output only inside their parent's lists.
                        saleTrans.xAryOrderDetail.Add(saleOrderData)
                    End If
                Next

            Next
            'Get Promotion Discount Data
            stepText = "Retrieve Promotion Discount Detail"
            ' Promotion rows are attached to their transaction by TransactionID and ComputerID.
            ' Their iOrderDetailID is the database OrderDetailID, not the renumbered value given
            ' to order lines above.
            dtTransData = ConvertDataMySQL.GetOrderPromotionData(dbUtil, conn, saleDateText, shopID, computerID)
            For Each saleTrans As WebService_mPOS.SaleData_SaleTransaction In saleTransData.xArySaleTransaction
                rowX = dtTransData.Select("TransactionID = " & saleTrans.xOrderTransaction.iTransactionID & " AND ComputerID = " & saleTrans.xOrderTransaction.iComputerID)
                For i = 0 To rowX.Length - 1
                    Dim salePromotionData As New WebService_mPOS.SaleTable_OrderPromotion
                    salePromotionData.iTransactionID = rowX(i)("TransactionID")
                    salePromotionData.iComputerID = rowX(i)("ComputerID")
                    salePromotionData.iOrderDetailID = rowX(i)("OrderDetailID")
                    salePromotionData.iShopID = saleTrans.xOrderTransaction.iShopID
                    salePromotionData.iDiscountTypeID = rowX(i)("TypeID")
                    salePromotionData.iPromotionID = rowX(i)("PriceGroupID")
                    salePromotionData.fDiscountPrice = rowX(i)("DiscountPrice")
                    salePromotionData.fPriceAfterDiscount = rowX(i)("PriceAfterDiscount")
                    ' VoucherHeader gets the same null-to-empty overwrite, so szCouponHeader is
                    ' never assigned DBNull.
                    If (IsDBNull(rowX(i)("VoucherHeader")) = True) Then
                        rowX(i)("VoucherHeader") = ""
                    End If
                    salePromotionData.szCouponHeader = rowX(i)("VoucherHeader")

                    saleTrans.xAryOrderPromotion.Add(salePromotionData)
                Next
            Next
            'Get Payment Data
            stepText = "Retrieve Payment Detail"
            ' Payment rows are attached to their transaction the same way. PayDetailID is copied
            ' as stored, and PaidByName becomes the remark.
            dtTransData = ConvertDataMySQL.GetPaymentData(dbUtil, conn, saleDateText, shopID, computerID)
            For Each saleTrans As WebService_mPOS.SaleData_SaleTransaction In saleTransData.xArySaleTransaction
                rowX = dtTransData.Select("TransactionID = " & saleTrans.xOrderTransaction.iTransactionID & " AND ComputerID = " & saleTrans.xOrderTransaction.iComputerID)
                For i = 0 To rowX.Length - 1
                    Dim savePaymentData As New WebService_mPOS.SaleTable_PaymentDetail
                    savePaymentData.iPaymentDetailID = rowX(i)("PayDetailID")
                    savePaymentData.iTransactionID = rowX(i)("TransactionID")
                    savePaymentData.iComputerID = rowX(i)("ComputerID")
                    savePaymentData.iShopID = saleTrans.xOrderTransaction.iShopID
                    savePaymentData.iPayTypeID = rowX(i)("PayTypeID")
                    savePaymentData.fPayAmount = rowX(i)("Amount")
                    If (IsDBNull(rowX(i)("CreditCardNo")) = True) Then
                        rowX(i)("CreditCardNo") = ""
                    End If
                    savePaymentData.szCreditCardNo = rowX(i)("CreditCardNo")
                    ' ExpireMonth, ExpireYear, BankName and CreditCardType are copied without
                    ' DBNull checks, unlike CreditCardNo and PaidByName.
                    savePaymentData.iExpireMonth = rowX(i)("ExpireMonth")
                    savePaymentData.iExpireYear = rowX(i)("ExpireYear")
                    savePaymentData.iBankNameID = rowX(i)("BankName")
                    savePaymentData.iCreditCardType = rowX(i)("CreditCardType")
                    savePaymentData.fPaymentVat = rowX(i)("PaymentVAT")
                    If (IsDBNull(rowX(i)("PaidByName")) = True) Then
                        rowX(i)("PaidByName") = ""
                    End If
                    savePaymentData.szRemark = rowX(i)("PaidByName")
                    saleTrans.xAryPaymentDetail.Add(savePaymentData)
                Next
            Next

            'Get Question and Answer Data Type
            stepText = "Retrieve Question Data"
            ' Only answers recorded against the whole transaction are read, because the filter
            ' requires OrderDetailID = 0. Answers recorded against single order lines are not read
            ' here.
            dtTransData = ConvertDataMySQL.GetTransactionQuestionData(dbUtil, conn, saleDateText, shopID, computerID)
            For Each saleTrans As WebService_mPOS.SaleData_SaleTransaction In saleTransData.xArySaleTransaction
                rowX = dtTransData.Select("TransactionID = " & saleTrans.xOrderTransaction.iTransactionID & " AND ComputerID = " & saleTrans.xOrderTransaction.iComputerID & " AND OrderDetailID = " & 0 & " ")
                For i = 0 To rowX.Length - 1
                    Dim saveQuestionData As New WebService_mPOS.Question_AnswerData
                    saveQuestionData.iQuestionID = rowX(i)("QDDID")
                    saveQuestionData.iAnsOptionID = rowX(i)("OptionID")
                    saveQuestionData.fAnsValue = rowX(i)("QDVValue")
                    ' Only QDVText gets the null-to-empty overwrite. QDDID, OptionID and QDVValue
                    ' are copied as they are.
                    If (IsDBNull(rowX(i)("QDVText"))) Then
                        rowX(i)("QDVText") = ""
                    End If
                    saveQuestionData.szAnsText = rowX(i)("QDVText")
                    saleTrans.xAryQuestion_AnswerData.Add(saveQuestionData)
                Next
            Next

            'Get CashOut Data Type
            stepText = "Retrieve CashOut Transaction Data"
            ' dtOrder is reused for the cash-in/out headers. These form a separate top-level list
            ' and are not attached to sale transactions.
            dtOrder = ConvertDataMySQL.GetCashOutTransactionData(dbUtil, conn, saleDateText, shopID, computerID)
            For i = 0 To dtOrder.Rows.Count - 1
                Dim salePaymentInOutDetail As New WebService_mPOS.SaleData_CashInOutTransaction
                salePaymentInOutDetail.xListCashInOutDetail = New List(Of WebService_mPOS.SaleData_CashInOutDetail)
                salePaymentInOutDetail.iTransID = dtOrder.Rows(i)("TransactionID")
                salePaymentInOutDetail.iCompID = dtOrder.Rows(i)("ComputerID")
                salePaymentInOutDetail.iStaffID = dtOrder.Rows(i)("CashOutStaffID")

                If (IsDBNull(dtOrder.Rows(i)("CashOutDate")) = False) Then
                    salePaymentInOutDetail.szCashOutDate = ReturnMPOSStringFromDateTime(dtOrder.Rows(i)("CashOutDate"))
                Else
                    salePaymentInOutDetail.szCashOutDate = ReturnMPOSStringFromDateTime(DateTime.MinValue)
                End If
                If (IsDBNull(dtOrder.Rows(i)("CashOutDateTime")) = False) Then
                    salePaymentInOutDetail.szCashOutDateTime = ReturnMPOSStringFromDateTime(dtOrder.Rows(i)("CashOutDateTime"))
                Else
                    salePaymentInOutDetail.szCashOutDateTime = ReturnMPOSStringFromDateTime(DateTime.MinValue)
                End If
                salePaymentInOutDetail.iStatusID = dtOrder.Rows(i)("TransactionStatusID")
                salePaymentInOutDetail.iDocType = dtOrder.Rows(i)("DocType")
                salePaymentInOutDetail.iReceiptYear = dtOrder.Rows(i)("ReceiptYear")
                salePaymentInOutDetail.iReceiptMonth = dtOrder.Rows(i)("ReceiptMonth")
                salePaymentInOutDetail.iReceiptID = dtOrder.Rows(i)("ReceiptID")
                ' As with sale transactions, a failure while reading ReceiptNo gives an empty
                ' string and does not abort the export.
                Try
                    If (IsDBNull(dtOrder.Rows(i)("ReceiptNo")) = True) Then
                        dtOrder.Rows(i)("ReceiptNo") = ""
                    End If
                    salePaymentInOutDetail.szReceiptNo = dtOrder.Rows(i)("ReceiptNo")
                Catch ex As Exception
                    salePaymentInOutDetail.szReceiptNo = ""
                End Try
                ' CashMovement is copied as an integer into iMovement, and TotalCashOutPrice gives
                ' the header total.
                salePaymentInOutDetail.iMovement = dtOrder.Rows(i)("CashMovement")
                salePaymentInOutDetail.fTotalPrice = dtOrder.Rows(i)("TotalCashOutPrice")
                salePaymentInOutDetail.iSessionID = dtOrder.Rows(i)("SessionID")
                salePaymentInOutDetail.iVoidStaffID = dtOrder.Rows(i)("VoidStaffID")
                If (IsDBNull(dtOrder.Rows(i)("VoidReason")) = False) Then
                    salePaymentInOutDetail.szVoidReason = dtOrder.Rows(i)("VoidReason")
                Else
                    salePaymentInOutDetail.szVoidReason = ""
                End If
                If (IsDBNull(dtOrder.Rows(i)("VoidDateTime")) = False) Then
                    salePaymentInOutDetail.szVoidDateTime = ReturnMPOSStringFromDateTime(dtOrder.Rows(i)("VoidDateTime"))
                Else
                    salePaymentInOutDetail.szVoidDateTime = ReturnMPOSStringFromDateTime(DateTime.MinValue)
                End If
                If (IsDBNull(dtOrder.Rows(i)("TransactionNote")) = False) Then
                    salePaymentInOutDetail.szCashOutNote = dtOrder.Rows(i)("TransactionNote")
                Else
                    salePaymentInOutDetail.szCashOutNote = ""
                End If
                If (IsDBNull(dtOrder.Rows(i)("CashOutUDDID")) = True) Then
                    dtOrder.Rows(i)("CashOutUDDID") = ""
                End If
                salePaymentInOutDetail.szUDDID = dtOrder.Rows(i)("CashOutUDDID")
                saleTransData.xAryCashInOutTransaction.Add(salePaymentInOutDetail)
            Next
            stepText = "Retrieve CashOutOrderDetail"
            ' The cash-out detail rows for the whole day are fetched once and then split among the
            ' headers built above by TransactionID and ComputerID.
            dtTransData = ConvertDataMySQL.GetCashOutOrderData(dbUtil, conn, saleDateText, shopID, computerID)

            For Each salePaymentInOut As WebService_mPOS.SaleData_CashInOutTransaction In saleTransData.xAryCashInOutTransaction
                rowX = dtTransData.Select("TransactionID = " & salePaymentInOut.iTransID & " AND ComputerID = " & salePaymentInOut.iCompID)
                ' Detail rows are numbered from 1 within each cash-out record, in the order Select
                ' returns them, regardless of their database IDs.
                pOrderDetailID = 1
                For i = 0 To rowX.Length - 1
                    Dim paymentInoutDetail As New WebService_mPOS.SaleData_CashInOutDetail
                    paymentInoutDetail.iOrderID = pOrderDetailID
                    pOrderDetailID += 1
                    paymentInoutDetail.iProductID = rowX(i)("ProductID")
                    paymentInoutDetail.fCashOutPrice = rowX(i)("CashOutPrice")
                    paymentInoutDetail.iCashOutType = rowX(i)("CashOutType")
                    paymentInoutDetail.iStatusID = rowX(i)("OrderStatusID")
                    salePaymentInOut.xListCashInOutDetail.Add(paymentInoutDetail)
                Next
            Next

        Catch ex As Exception
            ' The full exception text, stack trace included, follows the step name. The partly
            ' built structure is discarded, and the ByRef output is not assigned.
            resultText = stepText & " : " & ex.ToString
            Return False
        End Try

        ' The output is assigned only after every section has finished without an exception.
        saleTransactionDataFromMPOS = saleTransData
        resultText = ""
        Return True
    End Function

    ''' <summary>
    ''' Turns the comment rows of one order line into POSData_CommentInfo entries. All plain
    ''' comments come first, then all priced comments, and each entry takes the next mposOrderID.
    ''' Because the counter is ByRef, the caller goes on numbering after the last comment. For
    ''' example, entering with 5, two plain comments and one priced comment, the entries get 5, 6
    ''' and 7, and the caller's counter returns as 8. Empty arrays add nothing and leave the counter
    ''' unchanged.
    ''' </summary>
    Private Function GetCommentInfoListFromDataTable(ByVal transID As Integer, ByVal transComID As Integer, ByVal dtOrder As DataTable, ByVal rCommentWithPrice As DataRow(), ByVal rComment As DataRow(), ByRef mposOrderID As Integer) As List(Of WebService_mPOS.POSData_CommentInfo)
        Dim listComment As New List(Of WebService_mPOS.POSData_CommentInfo)
        Dim i As Integer
        For i = 0 To rComment.Length - 1
            Dim commentDet As New WebService_mPOS.POSData_CommentInfo
            commentDet.iOrderID = mposOrderID
            mposOrderID += 1
            commentDet.iCommentID = rComment(i)("CommentID")
            commentDet.fCommentQty = rComment(i)("Amount")
            ' Plain comments carry a quantity but no price or discount, so both are sent as 0.
            commentDet.fCommentPrice = 0
            commentDet.fDiscountPrice = 0
            listComment.Add(commentDet)
        Next
        For i = 0 To rCommentWithPrice.Length - 1
            Dim commentDet As New WebService_mPOS.POSData_CommentInfo
            commentDet.iOrderID = mposOrderID
            mposOrderID += 1
            ' For a priced comment, the row's ProductID is used as the comment ID. Its quantity
            ' and price come from the matching order row, because the comment is stored as an
            ' order line of its own.
            commentDet.iCommentID = rCommentWithPrice(i)("ProductID")
            Dim rowCommentDet As DataRow()
            ' The lookup uses the priced comment's own OrderDetailID within the same transaction
            ' and computer, using the day's full order table passed in by the caller.
            rowCommentDet = dtOrder.Select("TransactionID = " & transID & " AND ComputerID = " & transComID & " AND OrderDetailID = " & rCommentWithPrice(i)("OrderDetailID"))
            ' If the priced comment has no order row, it defaults to quantity 1 with zero price
            ' and discount.
            If (rowCommentDet.Length = 0) Then
                commentDet.fCommentQty = 1
                commentDet.fCommentPrice = 0
                commentDet.fDiscountPrice = 0
            Else
                commentDet.fCommentQty = rowCommentDet(0)("Amount")
                commentDet.fCommentPrice = rowCommentDet(0)("Price")
                ' The discount is calculated the same way as for set children: SalePrice minus
                ' TotalPrice. For example, 30 and 25 give 5.
                commentDet.fDiscountPrice = rowCommentDet(0)("SalePrice") - rowCommentDet(0)("TotalPrice")
            End If
            listComment.Add(commentDet)
        Next

        Return listComment
    End Function
End Module
