' Reports hotel sales and voided sales to a remote IRD bill API as JSON. It works on either
' point-of-sale receipts or front-desk transactions, depending on the constructor flag. For a
' single id, a private query method builds one summary row of buyer, invoice and tax figures. A
' Send method then maps that row onto BillViewModel or BillReturnViewModel and posts it, and when
' the response text contains "200" it calls InsertFlags to set the record's isird_sync and
' isird_realtime columns. The GetAllNonSyncedData methods list unsynced sales or returns from both
' sources in one table, and GetNepaliDate converts dates through the DateMiti table for the fiscal
' year and the dates that are sent.
Imports System.Web.Script.Serialization
Imports eZeeCommonLib
Imports eZeeNextGen.Core
Imports System.Linq

Namespace Syncer
''' <summary>
''' An instance is tied to one data source for its whole life through the read-only POS flag,
''' although the two GetAllNonSyncedData methods ignore that flag and always read both sources. All
''' working objects are held in instance fields that each call replaces and then clears. Separate
''' instances can therefore run side by side, but one instance should serve one caller at a time.
''' </summary>
Public Class clsIRD_Nepal
#Region "Ctr"
    ''' <summary>
    ''' Shared by every query method. Each one assigns a fresh clsDataOperation here before adding
    ''' parameters, and the bill-view queries set it back to Nothing in Finally. SendBillViewModel
    ''' calls a query method and then InsertFlags on this same field, so one call must be finished
    ''' with it before another starts. GetFlags and InsertFlags leave their object in place after
    ''' returning.
    ''' </summary>
    Private objDO As eZeeCommonLib.clsDataOperation
    ''' <summary>
    ''' Holds the rows from the most recent Send call, taken from the query method's return value.
    ''' Unlike the other Send fields, it is not cleared in Finally, so it still refers to the last
    ''' result afterwards. If the query failed, it is an empty DataSet with no tables, and Tables(0)
    ''' throws inside the Send method.
    ''' </summary>
    Private dsData As DataSet
    ''' <summary>
    ''' Endpoint for the current Send call, built from the configured base address. This field, the
    ''' serializer and the web client below exist only for the duration of one Send call and are set
    ''' to Nothing in its Finally block, so other methods must not rely on them.
    ''' </summary>
    Private objURI As Uri
    ''' <summary>
    ''' Serializes each view model twice per row: once with the real password for the request body,
    ''' and once with the password masked for the log.
    ''' </summary>
    Private objJS_Serializer As JavaScriptSerializer
    ''' <summary>
    ''' Posts the request body. The text it returns is the only success signal the Send methods
    ''' check.
    ''' </summary>
    Private objNGWC As NGWebClient
    ''' <summary>
    ''' Mirrors isird_sync for the last id read by GetFlags. InsertFlags writes the database column
    ''' without touching this field, and setting the property changes only memory; nothing in this
    ''' class writes it back.
    ''' </summary>
    Private mblnIsSync As Boolean = False
    ''' <summary>
    ''' Meaningful after GetFlags returns True. After a False return it may still hold the previous
    ''' id's value, or the new value if only the second column failed to convert, because the two
    ''' fields are assigned one after the other.
    ''' </summary>
    Public Property _IsSync() As Boolean
        Get
            Return mblnIsSync
        End Get
        Set(ByVal value As Boolean)
            mblnIsSync = value
        End Set
    End Property
    ''' <summary>
    ''' Mirrors isird_realtime from GetFlags in the same way as the sync flag. The Send methods do
    ''' not read it; they take the real-time flag as an argument.
    ''' </summary>
    Private mblnIsRealTime As Boolean = False
    Public Property _IsRealTime() As Boolean
        Get
            Return mblnIsRealTime
        End Get
        Set(ByVal value As Boolean)
            mblnIsRealTime = value
        End Set
    End Property
    ''' <summary>
    ''' Set once by the constructor. True routes GetFlags, InsertFlags and the single-id queries to
    ''' posreceipt_master keyed by receiptunkid; False routes them to fdtran_info keyed by
    ''' tranunkid. An id must be used with an instance of the matching kind, because each id is
    ''' looked up only in its own table.
    ''' </summary>
    Private ReadOnly mblnIsPOS As Boolean
    Public ReadOnly Property _IsPOS() As Boolean
        Get
            Return mblnIsPOS
        End Get
    End Property
    ''' <summary>
    ''' Passed along with the method name to DisplayError, so logged or shown errors can be traced
    ''' to this class.
    ''' </summary>
    Private ReadOnly mstrModuleName As String = "clsIRD_Nepal"
#End Region
#Region "Constructor"
    ''' <summary>
    ''' Defaults to the front-desk source; pass True for point-of-sale receipts. The source cannot
    ''' be switched afterwards, so code that handles both kinds needs two instances.
    ''' </summary>
    Public Sub New(Optional ByVal IsPOS As Boolean = False)
        mblnIsPOS = IsPOS
    End Sub
#End Region
#Region "Methods"
    ''' <summary>
    ''' Reads both IRD flags for one id into the fields behind _IsSync and _IsRealTime, and returns
    ''' True on success. If no row matches, Rows(0) throws. A NULL flag fails the Boolean
    ''' conversion. A query error is rethrown from ErrorMessage. Each of these failures is logged
    ''' and returns False, so no exception ever reaches the caller.
    ''' </summary>
    Public Function GetFlags(ByVal intUnkId As Integer) As Boolean
        Dim dsList As New DataSet
        Dim strQ As String = ""
        ' A new data object per call means parameters from earlier calls never carry over into
        ' this query.
        objDO = New eZeeCommonLib.clsDataOperation
        Try
            ' Both branches read the same two columns and differ only in table and key column. The
            ' parameter name added in each branch must match that branch's WHERE clause.
            If mblnIsPOS = True Then
                strQ = "SELECT isird_sync, isird_realtime " & _
                   "FROM posreceipt_master " & _
                   "WHERE receiptunkid = @receiptunkid "
                objDO.AddParameter("@receiptunkid", SqlDbType.Int, eZeeDataType.INT_SIZE, intUnkId)
            Else
                strQ = "SELECT isird_sync, isird_realtime " & _
                    "FROM fdtran_info " & _
                    "WHERE tranunkid = @tranunkid "
                objDO.AddParameter("@tranunkid", SqlDbType.Int, eZeeDataType.INT_SIZE, intUnkId)
            End If
            ' ErrorMessage is checked after the call, and a non-empty value is rethrown so that
            ' the Catch handles a failed query like any other error.
            dsList = objDO.ExecQuery(strQ, "List")
            If objDO.ErrorMessage <> "" Then
                Throw New Exception(objDO.ErrorMessage)
            End If

            ' Column 0 is isird_sync and column 1 is isird_realtime, in SELECT order. The column
            ' order in both query texts must stay in step with these two assignments, which
            ' convert the values to Boolean.
            mblnIsSync = dsList.Tables(0).Rows(0)(0)
            mblnIsRealTime = dsList.Tables(0).Rows(0)(1)

            Return True
        Catch ex As Exception
            ' Errors are logged rather than shown; the False return is the caller's only signal.
            DisplayError.Log("GetFlags", mstrModuleName, ex)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Despite its name, this runs an UPDATE on the existing row's two flag columns and never
    ''' creates a row. An id that matches nothing updates zero rows and still returns True, because
    ''' only ErrorMessage is checked. The Send methods call it after a successful post, passing True
    ''' for sync and their own real-time flag.
    ''' </summary>
    Public Function InsertFlags(ByVal intUnkId As Integer, ByVal blnIsSync As Boolean, ByVal blnIsRealTime As Boolean) As Boolean
        objDO = New eZeeCommonLib.clsDataOperation
        Try
            Dim strQ As String = ""
            If mblnIsPOS = True Then
                strQ = "UPDATE posreceipt_master SET " & _
                    "  isird_sync = @isird_sync " & _
                    ", isird_realtime = @isird_realtime " & _
                    "WHERE receiptunkid = @receiptunkid "
                objDO.AddParameter("@receiptunkid", SqlDbType.Int, eZeeDataType.INT_SIZE, intUnkId)
            Else
                strQ = "UPDATE fdtran_info SET " & _
                    "  isird_sync = @isird_sync " & _
                    ", isird_realtime = @isird_realtime " & _
                    "WHERE tranunkid = @tranunkid "
                objDO.AddParameter("@tranunkid", SqlDbType.Int, eZeeDataType.INT_SIZE, intUnkId)
            End If
            ' The flag parameters are shared by both branches and added after the key, so both
            ' UPDATE texts must use the names @isird_sync and @isird_realtime.
            objDO.AddParameter("@isird_sync", SqlDbType.Bit, eZeeDataType.BIT_SIZE, blnIsSync)
            objDO.AddParameter("@isird_realtime", SqlDbType.Bit, eZeeDataType.BIT_SIZE, blnIsRealTime)
            ' The affected-row count from ExecNonQuery is not read; success means only that no
            ' error message was set.
            objDO.ExecNonQuery(strQ)
            If objDO.ErrorMessage <> "" Then
                Throw New Exception(objDO.ErrorMessage)
            End If

            Return True
        Catch ex As Exception
            DisplayError.Log("InsertFlags", mstrModuleName, ex)
            Return False
        End Try
    End Function
#Region "BillView"
    Private Function GetDataBillViewModel(ByVal intUnkId As Integer, Optional ByVal blnIsRealTime As Boolean = True) As DataSet
        Dim dsList As New DataSet
        Dim strQ As String = ""
        objDO = New eZeeCommonLib.clsDataOperation
        Try
            objDO.ClearParameters()

            ' @fDate is today converted to the Nepali calendar and passed as MM/dd/yyyy text, and
            ' fiscal_year is derived from it. Months 1 to 3 belong to a year that began in the
            ' previous year. For Nepali 08/15/2080 the month is over 3, giving '2080' + '.0' +
            ' '81' = 2080.081. For 02/10/2081 the result is also 2080.081. The fiscal year
            ' therefore reflects the day the query runs, not the invoice date. MONTH and YEAR read
            ' the text through SQL Server's implicit conversion.
            objDO.AddParameter("@fDate", SqlDbType.NVarChar, eZeeDataType.DATETIME_SIZE, GetNepaliDate(Today).ToString("MM/dd/yyyy"))

            ' Each branch builds its own SQL and adds only its own key parameter. @fDate and
            ' @isrealtime are added outside the branch, so both SQL texts must use exactly those
            ' names.
            If mblnIsPOS = True Then
                ' Line amounts are summed in the derived table, one row per receipt. Lines with
                ' isvoid = 1 are left out, and tax_exempted_sales sums only the lines with
                ' taxexcempt2 = 1. total_sales adds the line totals with tax,
                ' narration and surcharge_amount, then subtracts the item and bill discounts. For
                ' example, lines worth 1000 with 130 tax, a 50 surcharge and a 100 discount give
                ' 1080. Because of the LEFT JOIN, a receipt with no live lines still returns a row
                ' with zero line totals. A walk-in (guestunkid NULL or -1) is named from the
                ' receipt's own firstname, then lastname. A registered guest is named from
                ' posguest_master. 'Anonymous' applies only when both names are NULL, not when
                ' they are empty, and a NULL reg_no becomes '123456789'.
                strQ = "SELECT " & _
                    "(SELECT hotel_registration5 FROM cfhotel_master) AS seller_pan " & _
                    ", ISNULL(reg_no,'123456789') AS buyer_pan " & _
                    ",  CASE WHEN ISNULL(posreceipt_master.guestunkid,-1) = -1 THEN ISNULL(posreceipt_master.firstname , " & _
                    "ISNULL(posreceipt_master.lastname, 'Anonymous')) " & _
                    "ELSE ISNULL(posguest_master.first_name , ISNULL(posguest_master.last_name, 'Anonymous')) " & _
                    "END AS buyer_name " & _
                    ", (CASE WHEN (MONTH(@fDate)) <= 3 THEN CONVERT(VARCHAR(4), YEAR(@fDate) - 1) + '.0' " & _
                    "+ CONVERT(VARCHAR(4), YEAR(@fDate) % 100) ELSE CONVERT(VARCHAR(4), YEAR(@fDate)) + '.0' " & _
                    "+ CONVERT(VARCHAR(4), (YEAR(@fDate) % 100) + 1) END) AS fiscal_year " & _
                    ", receipt_no AS invoice_number " & _
                    ", receipt_datetime AS invoice_date " & _
                    ", SUM(ISNULL(taxable_sales,0) + ISNULL(narration,0) + ISNULL(surcharge_amount,0) - (ISNULL(posreceipt_master.total_itemdiscount,0) + ISNULL(posreceipt_master.discount,0))) AS total_sales " & _
                    ", SUM(ISNULL(taxable_sales_vat,0)) as taxable_sales_vat " & _
                    ", SUM(ISNULL(total_tax2,0)) AS vat " & _
                    ", 0 AS excisable_amount " & _
                    ", 0 As excise " & _
                    ", 0 AS taxable_sales_hst " & _
                    ", 0 AS hst " & _
                    ", 0 AS amount_for_esf " & _
                    ", 0 AS esf " & _
                    ", 0 AS export_sales " & _
                    ", SUM(ISNULL(tax_exempted_sales,0)) AS tax_exempted_sales " & _
                    ", @isrealtime AS isrealtime " & _
                    ", GETDATE() AS datetimeClient " & _
                "FROM posreceipt_master " & _
                "   LEFT JOIN ( " & _
                "       SELECT " & _
                "           SUM((posreceipt_tran.rate * posreceipt_tran.quantity) + total_tax) AS taxable_sales " & _
                "           , SUM((posreceipt_tran.rate * posreceipt_tran.quantity) + tax1_amount) AS taxable_sales_vat " & _
                "           , SUM(CASE taxexcempt2 WHEN 1 THEN (posreceipt_tran.rate * posreceipt_tran.quantity) + tax1_amount ELSE 0 END) AS tax_exempted_sales " & _
                "           ,receiptunkid " & _
                "       FROM posreceipt_tran " & _
                "       WHERE isvoid = 0 AND receiptunkid = @receiptunkid " & _
                "       GROUP BY receiptunkid " & _
                "   ) AS posreceipt_tran ON posreceipt_tran.receiptunkid = posreceipt_master.receiptunkid " & _
                "   LEFT JOIN posguest_master ON posguest_master.guestunkid =  posreceipt_master.guestunkid " & _
                "WHERE posreceipt_master.receiptunkid = @receiptunkid AND posreceipt_master.isvoid = 0 " & _
                "GROUP BY posreceipt_master.receiptunkid , receipt_no , receipt_datetime , ISNULL(reg_no,'123456789') " & _
                ",  CASE WHEN ISNULL(posreceipt_master.guestunkid,-1) = -1 THEN ISNULL(posreceipt_master.firstname , " & _
                "ISNULL(posreceipt_master.lastname, 'Anonymous')) " & _
                "ELSE ISNULL(posguest_master.first_name , ISNULL(posguest_master.last_name, 'Anonymous')) " & _
                "END  , taxable_sales_vat "
                ' Used twice in the SQL: once inside the derived table and once on the master row.
                ' Restricting the derived table keeps the line sums to this receipt. A voided
                ' receipt returns no row, so nothing is sent for it. The seller_pan subquery must
                ' yield at most one cfhotel_master row, or SQL Server raises an error.
                objDO.AddParameter("@receiptunkid", SqlDbType.Int, eZeeDataType.INT_SIZE, intUnkId)
            Else
                ' Room rent from fdrental_info and each extra charge from fdcharges_tran come in
                ' as separate rows and are grouped back into one row per transaction. Only
                ' checked-out, non-voided, non-cancelled, non-no-show transactions qualify. In the
                ' charges branch, the isvoid = 0 test on fdcharges_tran also drops transactions
                ' that have no charges. The outer rent > 0 filter discards zero amounts and rent
                ' rows whose LEFT JOIN found nothing. Worked row with tax2 > 0: rent 5000,
                ' discount 500, FlatDiscount 200, tax1 450 and tax2 676 give total_sales 5626,
                ' taxable_sales_vat 4750 and tax_exempted_sales 0. With tax2 = 0 the same row
                ' counts 4950 as exempt. FlatDiscount sums the transaction's fddiscount_tran rows
                ' and comes off taxable_sales_vat once, when a row is taxable. A guest with no
                ' custom_no is sent with an empty buyer_pan, because the inner query already turns
                ' NULL into ''.
                strQ = "SELECT " & _
                    "(SELECT hotel_registration5 FROM cfhotel_master) AS seller_pan, " & _
                             "ISNULL(a.CustPanNo,'123456789') AS buyer_pan, " & _
                             "ISNULL(a.Partyname,'Anonymous') AS buyer_name, " & _
                             "(CASE WHEN (MONTH(@fDate)) <= 3 THEN CONVERT(VARCHAR(4), YEAR(@fDate) - 1) + '.0' " & _
                                    "+ CONVERT(VARCHAR(4), YEAR(@fDate) % 100) " & _
                                    "ELSE CONVERT(VARCHAR(4), YEAR(@fDate)) + '.0' " & _
                                    "+ CONVERT(VARCHAR(4), (YEAR(@fDate) % 100) + 1) " & _
                                    "END) AS fiscal_year, " & _
                             "a.BillNo AS invoice_number, " & _
                             "a.Date AS invoice_date, " & _
                             "SUM(rent - a.discount + a.tax1 + a.tax2) AS total_sales, " & _
                             "SUM(CASE WHEN tax2 > 0 THEN (a.rent - discount + tax1) ELSE 0 END) - MAX(CASE WHEN tax2 > 0 THEN FlatDiscount ELSE 0 END) AS taxable_sales_vat, " & _
                             "SUM(tax2) AS vat, " & _
                             "0 AS excisable_amount, " & _
                             "0 AS excise, " & _
                             "0 AS taxable_sales_hst, " & _
                             "0 AS hst, " & _
                             "0 AS amount_for_esf, " & _
                             "0 AS esf, " & _
                             "0 AS export_sales, " & _
                             "SUM(a.tax_exempted_sales) AS tax_exempted_sales, " & _
                             "@isrealtime AS isrealtime, " & _
                             "GETDATE() AS datetimeClient " & _
                      "FROM ( " & _
                      "SELECT fdtran_info.chkout_date AS Date, " & _
                      "fdtran_info.tranunkid, " & _
                             "CASE " & _
                                 "WHEN ISNULL(fdcityledger_master.account_name, '') <> '' THEN ISNULL(fdcityledger_master.account_name, '') " & _
                                 "ELSE ISNULL(fdguest_master.first_name + ' ' + fdguest_master.last_name, 'Anonymous') " & _
                             "END AS Partyname, " & _
                             "ISNULL(dbo.fdguest_master.custom_no, '') AS CustPanNo, " & _
                             "ISNULL(fdtran_info.bill_no, '') AS BillNo, " & _
                             "ISNULL(rent, 0) AS rent, " & _
                             "ISNULL(discount, 0) AS discount, " & _
                             "ISNULL((Select sum(fddiscount_tran.discount_amount) from fddiscount_tran where fddiscount_tran.tranunkid = fdtran_info.tranunkid),0) AS FlatDiscount, " & _
                             "ISNULL(tax1, 0) AS tax1, " & _
                             "ISNULL(tax2, 0) tax2, " & _
                             "ISNULL(tax3, 0) tax3, " & _
                             "ISNULL(tax4, 0) tax4, " & _
                             "ISNULL(tax5, 0) tax5, " & _
                             "CASE WHEN ISNULL(tax2, 0) > 0 " & _
                                  "THEN 0 " & _
                                  "ELSE ISNULL(rent, 0) - ISNULL(discount, 0) + ISNULL(tax1, 0) " & _
                             "END AS tax_exempted_sales " & _
                             "FROM fdtran_info " & _
                             "LEFT JOIN fdrental_info ON fdtran_info.tranunkid = fdrental_info.tranunkid " & _
                             "LEFT JOIN fdguest_master ON fdtran_info.guestunkid = fdguest_master.guestunkid " & _
                             "LEFT JOIN cfdeskuser_master AS chkOutuser ON chkOutuser.userunkid = fdtran_info.chkout_userunkid " & _
                             "LEFT JOIN cfdeskuser_master AS chkInuser ON chkInuser.userunkid = chkin_userunkid " & _
                             "LEFT JOIN fdcityledger_master ON fdcityledger_master.accountunkid = fdtran_info.accountunkid " & _
                             "LEFT JOIN fdfolio_tran ON fdfolio_tran.foliotranunkid = fdtran_info.foliotranunkid " & _
                             "WHERE fdtran_info.tranunkid = @tranunkid " & _
                                   "AND ISNULL(ischeckout, 0) = 1 " & _
                                   "AND ISNULL(fdtran_info.isvoid, 0) = 0 " & _
                                   "AND ISNULL(iscancel, 0) = 0 " & _
                                   "AND ISNULL(isnoshow, 0) = 0 " & _
                             "UNION ALL " & _
                             "SELECT " & _
                             "fdtran_info.chkout_date AS Date, " & _
                             "fdtran_info.tranunkid, " & _
                                   "CASE " & _
                                       "WHEN ISNULL(fdcityledger_master.account_name, '') <> '' THEN ISNULL(fdcityledger_master.account_name, '') " & _
                                       "ELSE ISNULL(fdguest_master.first_name + ' ' + fdguest_master.last_name, 'Anonymous') " & _
                                   "END AS Partyname, " & _
                                   "ISNULL(dbo.fdguest_master.custom_no, '') AS CustPanNo, " & _
                                   "ISNULL(bill_no, '') AS BillNo, " & _
                                   "ISNULL(fdcharges_tran.charge_amount, 0) AS rent, " & _
                                   "ISNULL(discount_amount, 0) AS discount, " & _
                                   "ISNULL((Select sum(fddiscount_tran.discount_amount) from fddiscount_tran where fddiscount_tran.tranunkid = fdtran_info.tranunkid),0) AS FlatDiscount, " & _
                                   "ISNULL(tax1_amount, 0) AS tax1, " & _
                                   "ISNULL(tax2_amount, 0) AS tax2, " & _
                                   "ISNULL(tax3_amount, 0) AS tax3, " & _
                                   "ISNULL(tax4_amount, 0) AS tax4, " & _
                                   "ISNULL(tax5_amount, 0) AS tax5, " & _
                                   "CASE WHEN ISNULL(tax2_amount, 0) > 0 " & _
                                  "THEN 0 " & _
                                  "ELSE ISNULL(fdcharges_tran.charge_amount, 0) - ISNULL(discount_amount, 0) + ISNULL(tax1_amount, 0) " & _
                                   "END AS tax_exempted_sales " & _
                             "FROM fdtran_info " & _
                             "LEFT JOIN fdcharges_tran ON fdtran_info.tranunkid = fdcharges_tran.tranunkid " & _
                             "LEFT JOIN fdguest_master ON fdtran_info.guestunkid = fdguest_master.guestunkid " & _
                             "LEFT JOIN cfdeskuser_master AS chkOutuser ON chkOutuser.userunkid = fdtran_info.chkout_userunkid " & _
                             "LEFT JOIN cfdeskuser_master AS chkInuser ON chkInuser.userunkid = fdtran_info.chkin_userunkid " & _
                             "LEFT JOIN fdcityledger_master ON fdcityledger_master.accountunkid = fdtran_info.accountunkid " & _
                             "WHERE fdtran_info.tranunkid = @tranunkid " & _
                                   "AND ISNULL(ischeckout, 0) = 1 " & _
                                   "AND fdcharges_tran.isvoid = 0 " & _
                                   "AND ISNULL(fdtran_info.isvoid, 0) = 0 " & _
                                   "AND ISNULL(iscancel, 0) = 0 " & _
                                   "AND ISNULL(isnoshow, 0) = 0 " & _
                "       ) AS a " & _
                "       WHERE a.rent > 0 " & _
                "GROUP BY a.tranunkid, a.Date, ISNULL(a.CustPanNo,'123456789'), ISNULL(a.Partyname,'Anonymous'), a.BillNo "

                ' @tranunkid restricts both halves of the inner UNION ALL to the one transaction.
                ' Both halves carry the same Date, CustPanNo, Partyname and BillNo for that
                ' transaction, so the outer GROUP BY folds room rent and every charge into a
                ' single row. Only tax1 and tax2 reach the output columns, even though the inner
                ' rows select tax1 to tax5.
                objDO.AddParameter("@tranunkid", SqlDbType.Int, eZeeDataType.INT_SIZE, intUnkId)
            End If

            ' IIf returns an Object, so the Bit parameter receives a boxed 1 or 0. The value comes
            ' back unchanged in the isrealtime column, and SendBillViewModel copies it into the
            ' payload.
            objDO.AddParameter("@isrealtime", SqlDbType.Bit, eZeeDataType.BIT_SIZE, IIf(blnIsRealTime = True, 1, 0))

            ' The result table is named List, and callers read it as Tables(0).
            dsList = objDO.ExecQuery(strQ, "List")
            If objDO.ErrorMessage <> "" Then
                Throw New Exception(objDO.ErrorMessage)
            End If

            Return dsList
        Catch ex As Exception
            DisplayError.Log("GetDataBillViewModel", mstrModuleName, ex)
            ' Returning the empty DataSet instead of throwing moves the failure to the caller:
            ' SendBillViewModel's Tables(0) access then throws and is reported there.
            Return dsList
        Finally
            ' Clearing the shared field here means InsertFlags, which the Send loop calls next,
            ' creates its own data object instead of reusing this one.
            objDO = Nothing
        End Try
    End Function
    Private Function GetDataBillViewReturnModel(ByVal intUnkId As Integer, Optional ByVal blnIsRealTime As Boolean = True) As DataSet
        Dim dsList As New DataSet
        Dim strQ As String = ""
        objDO = New eZeeCommonLib.clsDataOperation
        Try
            objDO.ClearParameters()
            ' For a receipt, ref_invoice_number and credit_note_number both carry receipt_no, and
            ' credit_note_date is the time of the query, not of the void. reason_for_return is
            ' voidreason, or an empty string when it is NULL. fiscal_year is 'F/Y ' plus a span
            ' around the server's Gregorian year: for 2024, months 1 to 3 give F/Y 2023-24 and
            ' later months give F/Y 2024-25. Lines still live on a voided receipt are left out of
            ' the sums.
            If mblnIsPOS = True Then
                strQ = "SELECT  " & _
                       " @username AS username " & _
                       ", @password AS password " & _
                       ", (SELECT hotel_registration5 FROM cfhotel_master) AS seller_pan " & _
                                       ", ISNULL(reg_no,'123456789') AS buyer_pan " & _
                                       ",  CASE WHEN ISNULL(posreceipt_master.guestunkid,-1) = -1 THEN ISNULL(posreceipt_master.firstname , " & _
                                       "ISNULL(posreceipt_master.lastname, 'Anonymous')) " & _
                                       "ELSE ISNULL(posguest_master.first_name , ISNULL(posguest_master.last_name, 'Anonymous')) " & _
                                       "END AS buyer_name " & _
                                       ", 'F/Y '  + (CASE WHEN (MONTH(GETDATE())) <= 3 THEN CONVERT(VARCHAR(4), YEAR(GETDATE()) - 1) " & _
                                       "+ '-' " & _
                                       "+ CONVERT(VARCHAR(4), YEAR(GETDATE()) % 100) " & _
                                       "ELSE CONVERT(VARCHAR(4), YEAR(GETDATE())) " & _
                                       "+ '-' + CONVERT(VARCHAR(4), (YEAR(GETDATE()) % 100) + 1) " & _
                                       "END) AS fiscal_year " & _
                                       ", receipt_no AS ref_invoice_number " & _
                                       ", receipt_no AS credit_note_number " & _
                                       ", GETDATE() AS credit_note_date " & _
                                       ", ISNULL(voidreason,'') AS reason_for_return " & _
                                       ", SUM(ISNULL(taxable_sales,0) + ISNULL(narration,0) + ISNULL(surcharge_amount,0) - (ISNULL(posreceipt_master.total_itemdiscount,0) + ISNULL(posreceipt_master.discount,0))) AS total_sales " & _
                                       ", SUM(ISNULL(taxable_sales_vat,0)) as taxable_sales_vat " & _
                                       ", SUM(ISNULL(total_tax2,0)) AS vat " & _
                                       ", 0 AS excisable_amount " & _
                                       ", 0 As excise " & _
                                       ", 0 AS taxable_sales_hst " & _
                                       ", 0 AS hst " & _
                                       ", 0 AS amount_for_esf " & _
                                       ", 0 AS esf " & _
                                       ", 0 AS export_sales " & _
                                       ", SUM(ISNULL(tax_exempted_sales,0)) AS tax_exempted_sales " & _
                                       ", @isrealtime AS isrealtime " & _
                                       ", GETDATE() AS datetimeClient " & _
                                       ", posreceipt_master.receiptunkid AS unkid " & _
                                 "FROM posreceipt_master " & _
                                 "   LEFT JOIN ( " & _
                                 "       SELECT " & _
                                 "           SUM((posreceipt_tran.rate * posreceipt_tran.quantity) + total_tax) AS taxable_sales " & _
                                 "           , SUM((posreceipt_tran.rate * posreceipt_tran.quantity) + tax1_amount) AS taxable_sales_vat " & _
                                 "           , SUM(CASE taxexcempt2 WHEN 1 THEN (posreceipt_tran.rate * posreceipt_tran.quantity) + tax1_amount ELSE 0 END) AS tax_exempted_sales " & _
                                 "           ,receiptunkid " & _
                                 "       FROM posreceipt_tran " & _
                                 "       WHERE isvoid = 1 AND receiptunkid = @receiptunkid " & _
                                 "       GROUP BY receiptunkid " & _
                                 "   ) AS posreceipt_tran ON posreceipt_tran.receiptunkid = posreceipt_master.receiptunkid " & _
                                 "   LEFT JOIN posguest_master ON posguest_master.guestunkid =  posreceipt_master.guestunkid " & _
                                 "WHERE posreceipt_master.receiptunkid = @receiptunkid AND posreceipt_master.isvoid = 1 " & _
                                 "GROUP BY posreceipt_master.receiptunkid , receipt_no , receipt_datetime , ISNULL(reg_no,'123456789') " & _
                                 ",  CASE WHEN ISNULL(posreceipt_master.guestunkid,-1) = -1 THEN ISNULL(posreceipt_master.firstname , " & _
                "ISNULL(posreceipt_master.lastname, 'Anonymous')) " & _
                "ELSE ISNULL(posguest_master.first_name , ISNULL(posguest_master.last_name, 'Anonymous')) " & _
                "END  , taxable_sales_vat , voidreason , posreceipt_master.receiptunkid "
                ' Filters both the derived line sums and the master row. A receipt that is not
                ' voided returns no row, and the Send loop then posts nothing.
                objDO.AddParameter("@receiptunkid", SqlDbType.Int, eZeeDataType.INT_SIZE, intUnkId)
            Else
                ' A front-desk credit note needs ischeckout = 1 together with isvoid = 1 on the
                ' transaction. In the charges half, only charges with isvoid = 1 contribute.
                ' cancel_date becomes credit_note_date and cancelation_no becomes
                ' credit_note_number. The rent > 0 filter and the grouping work as in the sale
                ' query, with CR_note_no, reason_for_return and unkid added so each transaction
                ' still yields one row.
                strQ = "SELECT @username AS username, " & _
                                  "@password AS password, " & _
                                  "(SELECT hotel_registration5 FROM cfhotel_master) AS seller_pan, " & _
                                   "ISNULL(a.CustPanNo,'123456789') AS buyer_pan, " & _
                                   "ISNULL(a.Partyname,'Anonymous') AS buyer_name, " & _
                                   "'F/Y ' + (CASE WHEN (MONTH(GETDATE())) <= 3 " & _
                                                      "THEN CONVERT(VARCHAR(4), YEAR(GETDATE()) - 1) + '-' + CONVERT(VARCHAR(4), YEAR(GETDATE()) % 100) " & _
                                                      "ELSE CONVERT(VARCHAR(4), YEAR(GETDATE())) + '-' + CONVERT(VARCHAR(4), (YEAR(GETDATE()) % 100) + 1) " & _
                                                  "END) AS fiscal_year, " & _
                                   "a.BillNo AS ref_invoice_number, " & _
                                   "a.CR_note_no AS credit_note_number, " & _
                                   "a.Date AS credit_note_date, " & _
                                   "a.reason_for_return, " & _
                                   "SUM(rent - a.discount + a.tax1 + a.tax2) AS total_sales, " & _
                                   "SUM(CASE WHEN tax2 > 0 THEN (a.rent - discount + tax1) ELSE 0 END) - MAX(CASE WHEN tax2 > 0 THEN FlatDiscount ELSE 0 END) AS taxable_sales_vat, " & _
                                   "SUM(tax2) AS vat, " & _
                                   "0 AS excisable_amount, " & _
                                   "0 AS excise, " & _
                                   "0 AS taxable_sales_hst, " & _
                                   "0 AS hst, " & _
                                   "0 AS amount_for_esf, " & _
                                   "0 AS esf, " & _
                                   "0 AS export_sales, " & _
                                   "SUM(a.tax_exempted_sales) AS tax_exempted_sales, " & _
                                   "@isrealtime AS isrealtime, " & _
                                   "GETDATE() AS datetimeClient, " & _
                                   "a.unkid " & _
                                   "FROM (SELECT " & _
                                            "fdtran_info.cancel_date AS Date, " & _
                                            "fdtran_info.tranunkid, " & _
                                            "CASE WHEN ISNULL(fdcityledger_master.account_name, '') <> '' THEN ISNULL(fdcityledger_master.account_name, '') " & _
                                                 "ELSE ISNULL(fdguest_master.first_name + ' ' + fdguest_master.last_name, 'Anonymous') " & _
                                            "END AS Partyname, " & _
                                            "ISNULL(dbo.fdguest_master.custom_no, '') AS CustPanNo, " & _
                                            "ISNULL(fdtran_info.bill_no, '') AS BillNo, " & _
                                            "ISNULL(fdtran_info.cancelation_no, '') AS CR_note_no, " & _
                                            "ISNULL(rent, 0) AS rent, " & _
                                            "ISNULL(discount, 0) AS discount, " & _
                                            "ISNULL((Select sum(fddiscount_tran.discount_amount) from fddiscount_tran where fddiscount_tran.tranunkid = fdtran_info.tranunkid),0) AS FlatDiscount, " & _
                                            "ISNULL(tax1, 0) AS tax1, " & _
                                            "ISNULL(tax2, 0) tax2, " & _
                                            "ISNULL(tax3, 0) tax3, " & _
                                            "ISNULL(tax4, 0) tax4, " & _
                                            "ISNULL(tax5, 0) tax5, " & _
                                            "CASE WHEN ISNULL(tax2, 0) > 0 " & _
                                                "THEN 0 ELSE ISNULL(rent, 0) - ISNULL(discount, 0) + ISNULL(tax1, 0) END AS tax_exempted_sales, " & _
                                            "ISNULL(fdtran_info.voidreason,'') AS reason_for_return, " & _
                                            "fdtran_info.tranunkid AS unkid " & _
                                        "FROM fdtran_info " & _
                                            "LEFT JOIN fdrental_info ON fdtran_info.tranunkid = fdrental_info.tranunkid " & _
                                            "LEFT JOIN fdguest_master ON fdtran_info.guestunkid = fdguest_master.guestunkid " & _
                                            "LEFT JOIN cfdeskuser_master AS chkOutuser ON chkOutuser.userunkid = fdtran_info.chkout_userunkid " & _
                                            "LEFT JOIN cfdeskuser_master AS chkInuser ON chkInuser.userunkid = chkin_userunkid " & _
                                            "LEFT JOIN fdcityledger_master ON fdcityledger_master.accountunkid = fdtran_info.accountunkid " & _
                                            "LEFT JOIN fdfolio_tran ON fdfolio_tran.foliotranunkid = fdtran_info.foliotranunkid " & _
                                        "WHERE fdtran_info.tranunkid = @tranunkid " & _
                                            "AND ISNULL(ischeckout, 0) = 1 " & _
                                            "AND ISNULL(fdtran_info.isvoid, 0) = 1 " & _
                                            "AND ISNULL(iscancel, 0) = 0 " & _
                                            "AND ISNULL(isnoshow, 0) = 0 " & _
                                        "UNION ALL " & _
                                        "SELECT fdtran_info.cancel_date AS Date, " & _
                                            "fdtran_info.tranunkid, " & _
                                            "CASE WHEN ISNULL(fdcityledger_master.account_name, '') <> '' THEN ISNULL(fdcityledger_master.account_name, '') ELSE ISNULL(fdguest_master.first_name + ' ' + fdguest_master.last_name, 'Anonymous') " & _
                                            "END AS Partyname, " & _
                                            "ISNULL(dbo.fdguest_master.custom_no, '') AS CustPanNo, " & _
                                            "ISNULL(bill_no, '') AS BillNo, " & _
                                            "ISNULL(fdtran_info.cancelation_no, '') AS CR_note_no, " & _
                                            "ISNULL(fdcharges_tran.charge_amount, 0) AS rent, " & _
                                            "ISNULL(discount_amount, 0) AS discount, " & _
                                            "ISNULL((Select sum(fddiscount_tran.discount_amount) from fddiscount_tran where fddiscount_tran.tranunkid = fdtran_info.tranunkid),0) AS FlatDiscount, " & _
                                            "ISNULL(tax1_amount, 0) AS tax1, " & _
                                            "ISNULL(tax2_amount, 0) AS tax2, " & _
                                            "ISNULL(tax3_amount, 0) AS tax3, " & _
                                            "ISNULL(tax4_amount, 0) AS tax4, " & _
                                            "ISNULL(tax5_amount, 0) AS tax5, " & _
                                        "CASE WHEN ISNULL(tax2_amount, 0) > 0 " & _
                                        "THEN 0 " & _
                                        "ELSE ISNULL(fdcharges_tran.charge_amount, 0) - ISNULL(discount_amount, 0) + ISNULL(tax1_amount, 0) " & _
                                        "END AS tax_exempted_sales, " & _
                                            "ISNULL(fdtran_info.voidreason,'') AS reason_for_return, " & _
                                            "fdtran_info.tranunkid AS unkid " & _
                                        "FROM fdtran_info " & _
                                            "LEFT JOIN fdcharges_tran ON fdtran_info.tranunkid = fdcharges_tran.tranunkid " & _
                                            "LEFT JOIN fdguest_master ON fdtran_info.guestunkid = fdguest_master.guestunkid " & _
                                            "LEFT JOIN cfdeskuser_master AS chkOutuser ON chkOutuser.userunkid = fdtran_info.chkout_userunkid " & _
                                            "            LEFT JOIN cfdeskuser_master AS chkInuser ON chkInuser.userunkid = fdtran_info.chkin_userunkid " & _
                                            "            LEFT JOIN fdcityledger_master ON fdcityledger_master.accountunkid = fdtran_info.accountunkid " & _
                                        "WHERE fdtran_info.tranunkid = @tranunkid " & _
                                            "AND ISNULL(ischeckout, 0) = 1 " & _
                                            "AND ISNULL(fdcharges_tran.isvoid, 0) = 1 " & _
                                            "AND ISNULL(fdtran_info.isvoid, 0) = 1 " & _
                                            "AND ISNULL(iscancel, 0) = 0 " & _
                                        "AND ISNULL(isnoshow, 0) = 0 " & _
                        ") AS a " & _
                        "WHERE a.rent > 0 " & _
                        "GROUP BY a.tranunkid, a.Date, ISNULL(a.CustPanNo,'123456789'), ISNULL(a.Partyname,'Anonymous'), a.BillNo, a.CR_note_no, a.reason_for_return, a.unkid "

                objDO.AddParameter("@tranunkid", SqlDbType.Int, eZeeDataType.INT_SIZE, intUnkId)
            End If

            objDO.AddParameter("@isrealtime", SqlDbType.Bit, eZeeDataType.BIT_SIZE, IIf(blnIsRealTime = True, 1, 0))

            ' The credentials come from Parameter._Object and are selected back as the username
            ' and password columns, which SendBillViewReturnModel copies into its payload. The
            ' sale query has no such columns, so its Send method reads Parameter directly.
            objDO.AddParameter("@username", SqlDbType.NVarChar, eZeeDataType.DESC_SIZE, Parameter._Object._IRDNepalUserName)
            objDO.AddParameter("@password", SqlDbType.NVarChar, eZeeDataType.DESC_SIZE, Parameter._Object._IRDNepalPassword)

            dsList = objDO.ExecQuery(strQ, "List")
            If objDO.ErrorMessage <> "" Then
                Throw New Exception(objDO.ErrorMessage)
            End If

            Return dsList
        Catch ex As Exception
            DisplayError.Log("GetDataBillViewReturnModel", mstrModuleName, ex)
            ' As in the sale query, a failure returns an empty DataSet, and the error surfaces in
            ' the Send method.
            Return dsList
        Finally
            objDO = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists every sale still waiting for the IRD: POS receipts and front-desk transactions that
    ''' are not void and whose isird_sync is 0, merged into one List table. Application names the
    ''' source ('POS' or 'FD'), and unkid carries receiptunkid or tranunkid, which is the pair a
    ''' caller needs to pick the matching instance kind. isrealtime is fixed at 0. On failure, the
    ''' error goes to DisplayError.Show and an empty DataSet is returned.
    ''' </summary>
    Public Function GetAllNonSyncedData_BillView(Optional ByVal dtFrom As Date = Nothing, Optional ByVal dtTo As Date = Nothing) As DataSet
        Dim dsList As New DataSet
        Dim strQ As String = ""
        objDO = New eZeeCommonLib.clsDataOperation
        Try
            ' UNION ALL matches columns by position and takes the result names from this first
            ' SELECT. Both halves must keep the same order: Application, seller_pan, buyer_pan,
            ' buyer_name, fiscal_year, invoice_number, invoice_date, the eleven amount columns,
            ' isrealtime, datetimeClient and unkid. Here the derived table sums live lines for
            ' every receipt, and the join then keeps only the unsynced, non-voided ones.
            strQ = "SELECT 'POS' AS Application " & _
            ",(SELECT hotel_registration5 FROM cfhotel_master) AS seller_pan " & _
                    ", ISNULL(reg_no,'123456789') AS buyer_pan " & _
                    ",  CASE WHEN ISNULL(posreceipt_master.guestunkid,-1) = -1 THEN ISNULL(posreceipt_master.firstname , " & _
                    "ISNULL(posreceipt_master.lastname, 'Anonymous')) " & _
                    "ELSE ISNULL(posguest_master.first_name , ISNULL(posguest_master.last_name, 'Anonymous')) " & _
                    "END AS buyer_name " & _
                    ", 'F/Y '  + (CASE WHEN (MONTH(GETDATE())) <= 3 THEN CONVERT(VARCHAR(4), YEAR(GETDATE()) - 1) " & _
                    "+ '-' " & _
                    "+ CONVERT(VARCHAR(4), YEAR(GETDATE()) % 100) " & _
                    "ELSE CONVERT(VARCHAR(4), YEAR(GETDATE())) " & _
                    "+ '-' + CONVERT(VARCHAR(4), (YEAR(GETDATE()) % 100) + 1) " & _
                    "END) AS fiscal_year " & _
                    ", receipt_no AS invoice_number " & _
                    ", receipt_datetime AS invoice_date " & _
                    ", SUM(ISNULL(taxable_sales,0) + ISNULL(narration,0) + ISNULL(surcharge_amount,0) " & _
                    "- (ISNULL(posreceipt_master.total_itemdiscount,0) + ISNULL(posreceipt_master.discount,0))) AS total_sales " & _
                    ", SUM(ISNULL(taxable_sales_vat,0)) as taxable_sales_vat " & _
                    ", SUM(ISNULL(total_tax2,0)) AS vat " & _
                    ", 0 AS excisable_amount " & _
                    ", 0 As excise " & _
                    ", 0 AS taxable_sales_hst " & _
                    ", 0 AS hst " & _
                    ", 0 AS amount_for_esf " & _
                    ", 0 AS esf " & _
                    ", 0 AS export_sales " & _
                    ", SUM(ISNULL(tax_exempted_sales,0)) AS tax_exempted_sales " & _
                    ", 0 AS isrealtime " & _
                    ", GETDATE() AS datetimeClient " & _
                    ", posreceipt_master.receiptunkid AS unkid " & _
                "FROM posreceipt_master " & _
                "   LEFT JOIN ( " & _
                "       SELECT " & _
                "           SUM((posreceipt_tran.rate * posreceipt_tran.quantity) + total_tax) AS taxable_sales " & _
                "           , SUM((posreceipt_tran.rate * posreceipt_tran.quantity) + tax1_amount) AS taxable_sales_vat " & _
                "           , SUM(CASE taxexcempt2 WHEN 1 THEN (posreceipt_tran.rate * posreceipt_tran.quantity) + tax1_amount ELSE 0 END) AS tax_exempted_sales " & _
                "           ,receiptunkid " & _
                "       FROM posreceipt_tran " & _
                "       WHERE isvoid = 0 " & _
                "       GROUP BY receiptunkid " & _
                "   ) AS posreceipt_tran ON posreceipt_tran.receiptunkid = posreceipt_master.receiptunkid " & _
                "   LEFT JOIN posguest_master ON posguest_master.guestunkid =  posreceipt_master.guestunkid " & _
                "WHERE posreceipt_master.isird_sync = 0 AND posreceipt_master.isvoid = 0 "

            ' The date range is applied only when both bounds are given. Date's default value
            ' counts as Nothing, so leaving either bound out returns every unsynced receipt
            ' regardless of date. Style 112 turns receipt_datetime into yyyymmdd text, and BETWEEN
            ' compares it with the parameters as text. Both bounds are inclusive whole days when
            ' the parameters use the same yyyymmdd form.
            If dtFrom <> Nothing AndAlso dtTo <> Nothing Then
                strQ += "AND (CONVERT(CHAR(8),receipt_datetime,112) BETWEEN @dtFrom AND @dtTo) "
            End If

            ' The GROUP BY must list every non-aggregated POS column in the SELECT. Adding a plain
            ' POS column to the SELECT means adding it here as well, and the same rule holds for
            ' the front-desk grouping further on.
            strQ += "GROUP BY posreceipt_master.receiptunkid , receipt_no , receipt_datetime " & _
                    ",  CASE WHEN ISNULL(posreceipt_master.guestunkid,-1) = -1 THEN ISNULL(posreceipt_master.firstname , " & _
                    "ISNULL(posreceipt_master.lastname, 'Anonymous')) " & _
                    "ELSE ISNULL(posguest_master.first_name , ISNULL(posguest_master.last_name, 'Anonymous')) " & _
                    "END  , taxable_sales_vat " & _
                    ", ISNULL(reg_no,'123456789') "

            ' This front-desk half differs from the single-transaction query in how CustPanNo is
            ' found. A transaction on a city-ledger account with a non-empty account_name uses
            ' that account's registration_no1; otherwise it uses the guest's custom_no, and either
            ' becomes '' when NULL. The fiscal year here follows GETDATE() in the 'F/Y ' form, not
            ' the Nepali @fDate used for a single sale.
            strQ += "UNION ALL " & _
                    "SELECT 'FD' AS Application, (SELECT hotel_registration5 FROM cfhotel_master) AS seller_pan, " & _
                             "ISNULL(a.CustPanNo,'123456789') AS buyer_pan, " & _
                             "ISNULL(a.Partyname,'Anonymous') AS buyer_name, " & _
                             "'F/Y ' + (CASE WHEN (MONTH(GETDATE())) <= 3 THEN CONVERT(VARCHAR(4), YEAR(GETDATE()) - 1) + '-' + CONVERT(VARCHAR(4), YEAR(GETDATE()) % 100) " & _
                                    "ELSE CONVERT(VARCHAR(4), YEAR(GETDATE())) + '-' + CONVERT(VARCHAR(4), (YEAR(GETDATE()) % 100) + 1) " & _
                                    "END) AS fiscal_year, " & _
                             "a.BillNo AS invoice_number, " & _
                             "a.Date AS invoice_date, " & _
                             "SUM(rent - a.discount + a.tax1 + a.tax2) AS total_sales, " & _
                             "SUM(CASE WHEN tax2 > 0 THEN (a.rent - discount + tax1) ELSE 0 END) - MAX(CASE WHEN tax2 > 0 THEN FlatDiscount ELSE 0 END) AS taxable_sales_vat, " & _
                             "SUM(tax2) AS vat, " & _
                             "0 AS excisable_amount, " & _
                             "0 AS excise, " & _
                             "0 AS taxable_sales_hst, " & _
                             "0 AS hst, " & _
                             "0 AS amount_for_esf, " & _
                             "0 AS esf, " & _
                             "0 AS export_sales, " & _
                             "SUM(a.tax_exempted_sales) AS tax_exempted_sales, " & _
                             "0 AS isrealtime, " & _
                             "GETDATE() AS datetimeClient, " & _
                             "a.tranunkid AS unkid " & _
                      "FROM ( " & _
                      "SELECT fdtran_info.chkout_date AS Date, " & _
                      "fdtran_info.tranunkid, " & _
                             "CASE " & _
                                 "WHEN ISNULL(fdcityledger_master.account_name, '') <> '' THEN ISNULL(fdcityledger_master.account_name, '') " & _
                                 "ELSE ISNULL(fdguest_master.first_name + ' ' + fdguest_master.last_name, 'Anonymous') " & _
                             "END AS Partyname, " & _
                             "CASE " & _
                                 "WHEN ISNULL(fdcityledger_master.account_name, '') <> '' THEN ISNULL(fdcityledger_master.registration_no1, '') " & _
                                 "ELSE ISNULL(fdguest_master.custom_no, '') " & _
                             "END AS CustPanNo, " & _
                             "ISNULL(fdtran_info.bill_no, '') AS BillNo, " & _
                             "ISNULL(rent, 0) AS rent, " & _
                             "ISNULL(discount, 0) AS discount, " & _
                             "ISNULL((Select sum(fddiscount_tran.discount_amount) from fddiscount_tran where fddiscount_tran.tranunkid = fdtran_info.tranunkid),0) AS FlatDiscount, " & _
                             "ISNULL(tax1, 0) AS tax1, " & _
                             "ISNULL(tax2, 0) tax2, " & _
                             "ISNULL(tax3, 0) tax3, " & _
                             "ISNULL(tax4, 0) tax4, " & _
                             "ISNULL(tax5, 0) tax5, " & _
                             "CASE WHEN ISNULL(tax2, 0) > 0 " & _
                                  "THEN 0 " & _
                                  "ELSE  (ISNULL(rent, 0) - ISNULL(discount, 0) + ISNULL(tax1, 0)) " & _
                             "END AS tax_exempted_sales " & _
                             "FROM fdtran_info " & _
                             "LEFT JOIN fdrental_info ON fdtran_info.tranunkid = fdrental_info.tranunkid " & _
                             "LEFT JOIN fdguest_master ON fdtran_info.guestunkid = fdguest_master.guestunkid " & _
                             "LEFT JOIN cfdeskuser_master AS chkOutuser ON chkOutuser.userunkid = fdtran_info.chkout_userunkid " & _
                             "LEFT JOIN cfdeskuser_master AS chkInuser ON chkInuser.userunkid = chkin_userunkid " & _
                             "LEFT JOIN fdcityledger_master ON fdcityledger_master.accountunkid = fdtran_info.accountunkid " & _
                             "LEFT JOIN fdfolio_tran ON fdfolio_tran.foliotranunkid = fdtran_info.foliotranunkid " & _
                             "WHERE fdtran_info.isird_sync = 0 " & _
                                   "AND ISNULL(ischeckout, 0) = 1 " & _
                                   "AND ISNULL(fdtran_info.isvoid, 0) = 0 " & _
                                   "AND ISNULL(iscancel, 0) = 0 " & _
                                   "AND ISNULL(isnoshow, 0) = 0 "

            ' The range is repeated in each half of the inner UNION ALL because each half has its
            ' own WHERE. Both halves filter on chkout_date, the same date that is reported as
            ' invoice_date.
            If dtFrom <> Nothing AndAlso dtTo <> Nothing Then
                strQ += "AND (CONVERT(CHAR(8),fdtran_info.chkout_date,112) BETWEEN @dtFrom AND @dtTo) "
            End If

            ' In this charges half, the exempt test is tax2_amount > 0 without ISNULL. A NULL
            ' tax2_amount makes the test unknown, which falls to ELSE, so the result matches the
            ' ISNULL form used in the other queries. Transactions with no non-voided charges add
            ' no rows here, because isvoid = 0 is tested on the joined charge.
            strQ += "UNION ALL " & _
                             "SELECT fdtran_info.chkout_date AS Date, " & _
                             "fdtran_info.tranunkid, " & _
                                   "CASE " & _
                                       "WHEN ISNULL(fdcityledger_master.account_name, '') <> '' THEN ISNULL(fdcityledger_master.account_name, '') " & _
                                       "ELSE ISNULL(fdguest_master.first_name + ' ' + fdguest_master.last_name, 'Anonymous') " & _
                                   "END AS Partyname, " & _
                                   "CASE " & _
                                       "WHEN ISNULL(fdcityledger_master.account_name, '') <> '' THEN ISNULL(fdcityledger_master.registration_no1, '') " & _
                                       "ELSE ISNULL(fdguest_master.custom_no, '') " & _
                                   "END AS CustPanNo, " & _
                                   "ISNULL(bill_no, '') AS BillNo, " & _
                                   "ISNULL(fdcharges_tran.charge_amount, 0) AS rent, " & _
                                   "ISNULL(discount_amount, 0) AS discount, " & _
                                   "ISNULL((Select sum(fddiscount_tran.discount_amount) from fddiscount_tran where fddiscount_tran.tranunkid = fdtran_info.tranunkid),0) AS FlatDiscount, " & _
                                   "ISNULL(tax1_amount, 0) AS tax1, " & _
                                   "ISNULL(tax2_amount, 0) AS tax2, " & _
                                   "ISNULL(tax3_amount, 0) AS tax3, " & _
                                   "ISNULL(tax4_amount, 0) AS tax4, " & _
                                   "ISNULL(tax5_amount, 0) AS tax5, " & _
                                   "CASE WHEN tax2_amount > 0 " & _
                                  "THEN 0 " & _
                                  "ELSE  (ISNULL(fdcharges_tran.charge_amount, 0) - ISNULL(discount_amount, 0) + ISNULL(tax1_amount, 0)) " & _
                                   "END AS tax_exempted_sales " & _
                             "FROM fdtran_info " & _
                             "LEFT JOIN fdcharges_tran ON fdtran_info.tranunkid = fdcharges_tran.tranunkid " & _
                             "LEFT JOIN fdguest_master ON fdtran_info.guestunkid = fdguest_master.guestunkid " & _
                             "LEFT JOIN cfdeskuser_master AS chkOutuser ON chkOutuser.userunkid = fdtran_info.chkout_userunkid " & _
                             "LEFT JOIN cfdeskuser_master AS chkInuser ON chkInuser.userunkid = fdtran_info.chkin_userunkid " & _
                             "LEFT JOIN fdcityledger_master ON fdcityledger_master.accountunkid = fdtran_info.accountunkid " & _
                             "WHERE fdtran_info.isird_sync = 0 " & _
                                   "AND ISNULL(ischeckout, 0) = 1 " & _
                                   "AND fdcharges_tran.isvoid = 0 " & _
                                   "AND ISNULL(fdtran_info.isvoid, 0) = 0 " & _
                                   "AND ISNULL(iscancel, 0) = 0 " & _
                                   "AND ISNULL(isnoshow, 0) = 0 "

            If dtFrom <> Nothing AndAlso dtTo <> Nothing Then
                strQ += "AND (CONVERT(CHAR(8),fdtran_info.chkout_date,112) BETWEEN @dtFrom AND @dtTo) "
            End If

            ' This closes the inner UNION ALL. Rows with rent of 0 or less drop out, and each
            ' transaction collapses to one row. unkid is a.tranunkid, which is already part of the
            ' grouping.
            strQ += ") AS a " & _
                    "WHERE a.rent > 0 " & _
                    "GROUP BY a.tranunkid, a.Date, ISNULL(a.CustPanNo,'123456789'), ISNULL(a.Partyname,'Anonymous'), a.BillNo "

            ' Both parameters are added whether or not the range text was appended; when it was
            ' not appended, the SQL never reads them.
            objDO.AddParameter("@dtFrom", SqlDbType.NVarChar, eZeeDataType.DATETIME_SIZE, eZeeDate.convertDate(dtFrom))
            objDO.AddParameter("@dtTo", SqlDbType.NVarChar, eZeeDataType.DATETIME_SIZE, eZeeDate.convertDate(dtTo))

            dsList = objDO.ExecQuery(strQ, "List")
            If objDO.ErrorMessage <> "" Then
                Throw New Exception(objDO.ErrorMessage)
            End If

            Return dsList
        Catch ex As Exception
            DisplayError.Show("GetAllNonSyncedData_BillView", mstrModuleName, ex)
            Return dsList
        Finally
            objDO = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists every voided sale not yet synced, front-desk transactions first and POS receipts
    ''' second. The columns follow the single-id return query, with Application added in front.
    ''' Every row carries the configured credentials, and isrealtime is fixed at 1, whereas the
    ''' plain sale list uses 0. On failure, the error is shown and an empty DataSet is returned.
    ''' </summary>
    Public Function GetAllNonSyncedData_BillViewReturn(Optional ByVal dtFrom As Date = Nothing, Optional ByVal dtTo As Date = Nothing) As DataSet
        Dim dsList As New DataSet
        Dim strQ As String = ""
        objDO = New eZeeCommonLib.clsDataOperation
        Try
            ' Column order for both halves is: Application, username, password, seller_pan,
            ' buyer_pan, buyer_name, fiscal_year, ref_invoice_number, credit_note_number,
            ' credit_note_date, reason_for_return, the eleven amounts, isrealtime, datetimeClient
            ' and unkid. This FD SELECT comes first, so it names the result columns. Here
            ' CustPanNo is the guest's custom_no only, without the city-ledger registration_no1
            ' used in the sale list.
            strQ = "SELECT 'FD' AS Application, " & _
                        "@username AS username, " & _
                        "@password AS password, " & _
                        "(SELECT hotel_registration5 FROM cfhotel_master) AS seller_pan, " & _
                                         "ISNULL(a.CustPanNo,'123456789') AS buyer_pan, " & _
                                         "ISNULL(a.Partyname,'Anonymous') AS buyer_name, " & _
                                         "'F/Y ' + (CASE WHEN (MONTH(GETDATE())) <= 3 " & _
                                                            "THEN CONVERT(VARCHAR(4), YEAR(GETDATE()) - 1) + '-' + CONVERT(VARCHAR(4), YEAR(GETDATE()) % 100) " & _
                                                            "ELSE CONVERT(VARCHAR(4), YEAR(GETDATE())) + '-' + CONVERT(VARCHAR(4), (YEAR(GETDATE()) % 100) + 1) " & _
                                                        "END) AS fiscal_year, " & _
                                         "a.BillNo AS ref_invoice_number, " & _
                                         "a.CR_note_no AS credit_note_number, " & _
                                         "a.Date AS credit_note_date, " & _
                                         "a.reason_for_return, " & _
                                         "SUM(rent - a.discount + a.tax1 + a.tax2) AS total_sales, " & _
                                         "SUM(CASE WHEN tax2 > 0 THEN (a.rent - discount + tax1) ELSE 0 END) - MAX(CASE WHEN tax2 > 0 THEN FlatDiscount ELSE 0 END) AS taxable_sales_vat, " & _
                                         "SUM(tax2) AS vat, " & _
                                         "0 AS excisable_amount, " & _
                                         "0 AS excise, " & _
                                         "0 AS taxable_sales_hst, " & _
                                         "0 AS hst, " & _
                                         "0 AS amount_for_esf, " & _
                                         "0 AS esf, " & _
                                         "0 AS export_sales, " & _
                                         "SUM(a.tax_exempted_sales) AS tax_exempted_sales, " & _
                                         "1 AS isrealtime, " & _
                                         "GETDATE() AS datetimeClient, " & _
                                         "a.unkid " & _
                                         "FROM (SELECT fdtran_info.cancel_date AS Date, " & _
                                                      "fdtran_info.tranunkid, " & _
                                                      "CASE " & _
                                                           "WHEN ISNULL(fdcityledger_master.account_name, '') <> '' THEN ISNULL(fdcityledger_master.account_name,'') " & _
                                                           "ELSE ISNULL(fdguest_master.first_name + ' ' + fdguest_master.last_name, 'Anonymous') " & _
                                                      "END AS Partyname, " & _
                                                      "ISNULL(dbo.fdguest_master.custom_no, '') AS CustPanNo, " & _
                                                      "ISNULL(fdtran_info.bill_no, '') AS BillNo, " & _
                                                      "ISNULL(fdtran_info.cancelation_no, '') AS CR_note_no, " & _
                                                      "ISNULL(rent, 0) AS rent, " & _
                                                      "ISNULL(discount, 0) AS discount, " & _
                                                      "ISNULL((Select sum(fddiscount_tran.discount_amount) from fddiscount_tran where fddiscount_tran.tranunkid = fdtran_info.tranunkid),0) AS FlatDiscount, " & _
                                                      "ISNULL(tax1, 0) AS tax1, " & _
                                                      "ISNULL(tax2, 0) tax2, " & _
                                                      "ISNULL(tax3, 0) tax3, " & _
                                                      "ISNULL(tax4, 0) tax4, " & _
                                                      "ISNULL(tax5, 0) tax5," & _
                                                      "CASE WHEN ISNULL(tax2, 0) > 0 " & _
                                                           "THEN 0 ELSE ISNULL(rent, 0) - ISNULL(discount, 0) + ISNULL(tax1, 0) END AS tax_exempted_sales, " & _
                                                      "ISNULL(fdtran_info.voidreason,'') AS reason_for_return, " & _
                                                      "fdtran_info.tranunkid AS unkid " & _
                                                  "FROM fdtran_info LEFT JOIN fdrental_info ON fdtran_info.tranunkid = fdrental_info.tranunkid " & _
                                                  "LEFT JOIN fdguest_master ON fdtran_info.guestunkid = fdguest_master.guestunkid " & _
                                                  "LEFT JOIN cfdeskuser_master AS chkOutuser On chkOutuser.userunkid = fdtran_info.chkout_userunkid " & _
                                                  "LEFT JOIN cfdeskuser_master AS chkInuser ON chkInuser.userunkid = chkin_userunkid " & _
                                                  "LEFT JOIN fdcityledger_master ON fdcityledger_master.accountunkid = fdtran_info.accountunkid " & _
                                                  "LEFT JOIN fdfolio_tran ON fdfolio_tran.foliotranunkid = fdtran_info.foliotranunkid " & _
                                             "WHERE fdtran_info.isird_sync = 0 " & _
                                                   "AND ISNULL(ischeckout, 0) = 1 " & _
                                                   "AND ISNULL(fdtran_info.isvoid, 0) = 1 " & _
                                                   "AND ISNULL(iscancel, 0) = 0 " & _
                                                   "AND ISNULL(isnoshow, 0) = 0 "

            ' The range filters front-desk returns on chkout_date, while credit_note_date comes
            ' from cancel_date. A void is therefore selected by its checkout day.
            If dtFrom <> Nothing AndAlso dtTo <> Nothing Then
                strQ += "AND (CONVERT(CHAR(8),fdtran_info.chkout_date,112) BETWEEN @dtFrom AND @dtTo) "
            End If

            strQ += "UNION ALL " & _
                                "SELECT fdtran_info.cancel_date AS Date, " & _
                                       "fdtran_info.tranunkid, " & _
                                       "CASE WHEN ISNULL(fdcityledger_master.account_name, '') <> '' THEN ISNULL(fdcityledger_master.account_name, '') " & _
                                            "ELSE ISNULL(fdguest_master.first_name + ' ' + fdguest_master.last_name, 'Anonymous') " & _
                                        "END AS Partyname, " & _
                                        "ISNULL(dbo.fdguest_master.custom_no, '') AS CustPanNo, " & _
                                        "ISNULL(bill_no, '') AS BillNo, " & _
                                        "ISNULL(fdtran_info.cancelation_no, '') AS CR_note_no, " & _
                                        "ISNULL(fdcharges_tran.charge_amount, 0) AS rent, " & _
                                        "ISNULL(discount_amount, 0) AS discount, " & _
                                        "ISNULL((Select sum(fddiscount_tran.discount_amount) from fddiscount_tran where fddiscount_tran.tranunkid = fdtran_info.tranunkid),0) AS FlatDiscount, " & _
                                        "ISNULL(tax1_amount, 0) AS tax1, " & _
                                        "ISNULL(tax2_amount, 0) AS tax2, " & _
                                        "ISNULL(tax3_amount, 0) AS tax3, " & _
                                        "ISNULL(tax4_amount, 0) AS tax4, " & _
                                        "ISNULL(tax5_amount, 0) AS tax5, " & _
                                        "CASE WHEN ISNULL(tax2_amount, 0) > 0 " & _
                                            "THEN 0 " & _
                                            "ELSE ISNULL(fdcharges_tran.charge_amount, 0) - ISNULL(discount_amount, 0) + ISNULL(tax1_amount, 0) END AS tax_exempted_sales, " & _
                                        "ISNULL(fdtran_info.voidreason,'') AS reason_for_return, " & _
                                        "fdtran_info.tranunkid AS unkid " & _
                                    "FROM fdtran_info " & _
                                    "LEFT JOIN fdcharges_tran ON fdtran_info.tranunkid = fdcharges_tran.tranunkid " & _
                                    "LEFT JOIN fdguest_master ON fdtran_info.guestunkid = fdguest_master.guestunkid " & _
                                    "LEFT JOIN cfdeskuser_master AS chkOutuser ON chkOutuser.userunkid = fdtran_info.chkout_userunkid " & _
                                    "LEFT JOIN cfdeskuser_master AS chkInuser ON chkInuser.userunkid = fdtran_info.chkin_userunkid " & _
                                    "LEFT JOIN fdcityledger_master ON fdcityledger_master.accountunkid = fdtran_info.accountunkid " & _
                                    "WHERE fdtran_info.isird_sync = 0 " & _
                                        "AND ISNULL(ischeckout, 0) = 1 " & _
                                        "AND fdcharges_tran.isvoid = 1 " & _
                                        "AND ISNULL(fdtran_info.isvoid, 0) = 1 " & _
                                        "AND ISNULL(iscancel, 0) = 0 " & _
                                        "AND ISNULL(isnoshow, 0) = 0 "

            ' Only charges with isvoid = 1 are kept. A NULL isvoid, or a transaction with no
            ' charge row at all, fails this test, so that charge half adds nothing.
            If dtFrom <> Nothing AndAlso dtTo <> Nothing Then
                strQ += "AND (CONVERT(CHAR(8),fdtran_info.chkout_date,112) BETWEEN @dtFrom AND @dtTo) "
            End If

            ' The front-desk rent filter and grouping end here, before the POS SELECT is appended
            ' to the same UNION ALL. In the POS half, the derived sums cover voided lines of every
            ' receipt, and the join keeps only receipts that are both voided and unsynced.
            strQ += ") AS a WHERE a.rent > 0 " & _
                               "GROUP BY a.tranunkid, a.Date, ISNULL(a.CustPanNo,'123456789'), ISNULL(a.Partyname,'Anonymous'), a.BillNo, a.CR_note_no, a.reason_for_return, a.unkid " & _
                       "UNION ALL " & _
                       "SELECT 'POS' AS Application " & _
                           ", @username AS username " & _
                           ",@password AS password " & _
                           ",(SELECT hotel_registration5 FROM cfhotel_master) AS seller_pan " & _
                                           ", ISNULL(reg_no,'123456789') AS buyer_pan " & _
                                           ",  CASE WHEN ISNULL(posreceipt_master.guestunkid,-1) = -1 THEN ISNULL(posreceipt_master.firstname , " & _
                                           "ISNULL(posreceipt_master.lastname, 'Anonymous')) " & _
                                           "ELSE ISNULL(posguest_master.first_name , ISNULL(posguest_master.last_name, 'Anonymous')) " & _
                                           "END AS buyer_name " & _
                                           ", 'F/Y '  + (CASE WHEN (MONTH(GETDATE())) <= 3 THEN CONVERT(VARCHAR(4), YEAR(GETDATE()) - 1) " & _
                                           "+ '-' " & _
                                           "+ CONVERT(VARCHAR(4), YEAR(GETDATE()) % 100) " & _
                                           "ELSE CONVERT(VARCHAR(4), YEAR(GETDATE())) " & _
                                           "+ '-' + CONVERT(VARCHAR(4), (YEAR(GETDATE()) % 100) + 1) " & _
                                           "END) AS fiscal_year " & _
                                           ", receipt_no AS ref_invoice_number " & _
                                           ", receipt_no AS credit_note_number " & _
                                           ", GETDATE() AS credit_note_date " & _
                                           ", ISNULL(voidreason,'') AS reason_for_return " & _
                                           ", SUM(ISNULL(taxable_sales,0) + ISNULL(narration,0) + ISNULL(surcharge_amount,0) - (ISNULL(posreceipt_master.total_itemdiscount,0) + ISNULL(posreceipt_master.discount,0))) AS total_sales " & _
                                           ", SUM(ISNULL(taxable_sales_vat,0)) as taxable_sales_vat " & _
                                           ", SUM(ISNULL(total_tax2,0)) AS vat " & _
                                           ", 0 AS excisable_amount " & _
                                           ", 0 As excise " & _
                                           ", 0 AS taxable_sales_hst " & _
                                           ", 0 AS hst " & _
                                           ", 0 AS amount_for_esf " & _
                                           ", 0 AS esf " & _
                                           ", 0 AS export_sales " & _
                                           ", SUM(ISNULL(tax_exempted_sales,0)) AS tax_exempted_sales " & _
                                           ", 1 AS isrealtime " & _
                                           ", GETDATE() AS datetimeClient " & _
                                           ", posreceipt_master.receiptunkid AS unkid " & _
                                     "FROM posreceipt_master " & _
                                     "   LEFT JOIN ( " & _
                                     "       SELECT " & _
                                     "           SUM((posreceipt_tran.rate * posreceipt_tran.quantity) + total_tax) AS taxable_sales " & _
                                     "           , SUM((posreceipt_tran.rate * posreceipt_tran.quantity) + tax1_amount) AS taxable_sales_vat " & _
                                     "           , SUM(CASE taxexcempt2 WHEN 1 THEN (posreceipt_tran.rate * posreceipt_tran.quantity) + tax1_amount ELSE 0 END) AS tax_exempted_sales " & _
                                     "           ,receiptunkid " & _
                                     "       FROM posreceipt_tran " & _
                                     "       WHERE isvoid = 1 " & _
                                     "       GROUP BY receiptunkid " & _
                                     "   ) AS posreceipt_tran ON posreceipt_tran.receiptunkid = posreceipt_master.receiptunkid " & _
                                     "   LEFT JOIN posguest_master ON posguest_master.guestunkid =  posreceipt_master.guestunkid " & _
                                     "WHERE posreceipt_master.isird_sync = 0 AND posreceipt_master.isvoid = 1 "

            ' The POS range uses receipt_datetime, which is the time of the sale rather than of
            ' the void.
            If dtFrom <> Nothing AndAlso dtTo <> Nothing Then
                strQ += "AND (CONVERT(CHAR(8),receipt_datetime,112) BETWEEN @dtFrom AND @dtTo) "
            End If

            ' voidreason and receiptunkid join the grouping because reason_for_return and unkid
            ' are selected without aggregation.
            strQ += "GROUP BY posreceipt_master.receiptunkid , receipt_no , receipt_datetime " & _
                            ", ISNULL(reg_no,'123456789')" & _
                            ", CASE WHEN ISNULL(posreceipt_master.guestunkid,-1) = -1 THEN ISNULL(posreceipt_master.firstname , " & _
                                "ISNULL(posreceipt_master.lastname, 'Anonymous')) " & _
                                "ELSE ISNULL(posguest_master.first_name , ISNULL(posguest_master.last_name, 'Anonymous')) " & _
                            "END  , taxable_sales_vat , voidreason , posreceipt_master.receiptunkid "

            objDO.AddParameter("@dtFrom", SqlDbType.NVarChar, eZeeDataType.DATETIME_SIZE, eZeeDate.convertDate(dtFrom))
            objDO.AddParameter("@dtTo", SqlDbType.NVarChar, eZeeDataType.DATETIME_SIZE, eZeeDate.convertDate(dtTo))

            ' Parameters are added only after the whole text is built. @username and @password
            ' appear in both halves and receive one value each, read from Parameter._Object at
            ' this point.
            objDO.AddParameter("@username", SqlDbType.NVarChar, eZeeDataType.DESC_SIZE, Parameter._Object._IRDNepalUserName)
            objDO.AddParameter("@password", SqlDbType.NVarChar, eZeeDataType.DESC_SIZE, Parameter._Object._IRDNepalPassword)

            dsList = objDO.ExecQuery(strQ, "List")
            If objDO.ErrorMessage <> "" Then
                Throw New Exception(objDO.ErrorMessage)
            End If

            Return dsList
        Catch ex As Exception
            DisplayError.Show("GetAllNonSyncedData_BillViewReturn", mstrModuleName, ex)
            Return dsList
        Finally
            objDO = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Send DataSet to Web Server in JSON Format
    ''' Parameters intUnkId - unique id of transaction/receipt
    ''' blnIsRealTime - set to False if service/non-sync transaction
    ''' </summary>
    Public Sub SendBillViewModel(ByVal intUnkId As Integer, Optional ByVal blnIsRealTime As Boolean = True)
        ' The method builds the endpoint, fetches the summary for the id, and then for each row
        ' fills a BillViewModel, serializes it, logs a masked copy, posts it, and marks the record
        ' synced on success. At most one row comes back, because the query filters and groups by
        ' the id. An id that does not qualify sends nothing and leaves the flags unchanged. Any
        ' exception, including a missing DateMiti date, stops the loop and is shown rather than
        ' thrown.
        Try
            ' The path starts with '/', so Uri resolution replaces any path in the configured base
            ' address and keeps only its scheme, host and port. A base address that ends in a
            ' sub-folder still posts to /api/bill at the root.
            objURI = New Uri(New Uri(Parameter._Object._IRDNepalURL), "/api/bill")
            objJS_Serializer = New JavaScriptSerializer
            objNGWC = New NGWebClient

            ' GetDataBillViewModel reads mblnIsPOS, so the id must belong to the source this
            ' instance was built for.
            dsData = GetDataBillViewModel(intUnkId, blnIsRealTime)

            For Each drRow As DataRow In dsData.Tables(0).Rows
                Dim objBV As New BillViewModel

                ' The amount columns are assigned straight from the DataRow, relying on VB's
                ' implicit conversion to the model's property types. The seven fixed-zero columns
                ' arrive as SQL integers.
                objBV.amount_for_esf = drRow("amount_for_esf")
                objBV.buyer_name = drRow("buyer_name")
                objBV.buyer_pan = drRow("buyer_pan")

                ' The 'hh' and 'tt' patterns give a 12-hour clock with the current culture's AM/PM
                ' designator, so a server time of 14:05:09 becomes 02:05:09 PM after the
                ' yyyy.MM.dd part. This value is the database server's GETDATE(), not the local
                ' clock, and it stays in the Gregorian calendar.
                objBV.datetimeClient = Format(drRow("datetimeClient"), "yyyy.MM.dd hh:mm:ss tt")
                objBV.esf = drRow("esf")
                objBV.excisable_amount = drRow("excisable_amount")
                objBV.excise = drRow("excise")
                objBV.export_sales = drRow("export_sales")
                ' For a single sale, fiscal_year arrives as the Nepali-based text built from
                ' @fDate, such as 2080.081, and is passed through unchanged.
                objBV.fiscal_year = drRow("fiscal_year")
                objBV.hst = drRow("hst")

                objBV.invoice_number = drRow("invoice_number")
                ' The invoice date is sent in the Nepali calendar via the DateMiti lookup. A date
                ' with no DateMiti entry throws, and the bill is not sent.
                objBV.invoice_date = Format(GetNepaliDate(drRow("invoice_date")), "yyyy.MM.dd")

                objBV.isrealtime = drRow("isrealtime")
                objBV.seller_pan = drRow("seller_pan")
                objBV.tax_exempted_sales = drRow("tax_exempted_sales")
                objBV.taxable_sales_vat = drRow("taxable_sales_vat")
                objBV.taxable_sales_hst = drRow("taxable_sales_hst")
                objBV.total_sales = drRow("total_sales")
                objBV.vat = drRow("vat")

                ' The sale query returns no credentials, so they are read from Parameter._Object
                ' for each row.
                objBV.username = Parameter._Object._IRDNepalUserName
                objBV.password = Parameter._Object._IRDNepalPassword

                ' The order matters here. The request body is serialized while the real password
                ' is set, the password is then masked only for the logged copy, and it is restored
                ' before the next use. Serializing after the mask would post the placeholder text.
                Dim strData As String = objJS_Serializer.Serialize(objBV)
                Dim strPassword As String = objBV.password
                objBV.password = "********"
                WriteLog(objJS_Serializer.Serialize(objBV), Logger.menIO.In)
                objBV.password = strPassword
                Dim oData As New Dictionary(Of String, String)
                Dim strResponse As String = objNGWC.ExecuteHttpPost(objURI.AbsoluteUri, strData, oData, "text/json")

                ' Any response text that contains the characters 200, wherever they appear, counts
                ' as success. The flags are written for intUnkId, which is the same id the query
                ' filtered on. A failed post leaves isird_sync at 0, so the record still appears
                ' in GetAllNonSyncedData_BillView.
                If strResponse.Contains("200") Then
                    InsertFlags(intUnkId, True, blnIsRealTime)
                End If

                ' The response is logged whether or not it counted as success, after the flags
                ' have been written.
                WriteLog(strResponse, Logger.menIO.Out)
            Next
        Catch ex As Exception
            DisplayError.Show("SendBillViewModel", mstrModuleName, ex)
        Finally
            objURI = Nothing
            objJS_Serializer = Nothing
            objNGWC = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Send DataSet to Web Server in JSON Format
    ''' Parameters intUnkId - unique id of transaction/receipt
    ''' blnIsRealTime - set to False if service/non-sync transaction
    ''' </summary>
    Public Sub SendBillViewReturnModel(ByVal intUnkId As Integer, Optional ByVal blnIsRealTime As Boolean = True)
        ' Follows the same flow as SendBillViewModel, but against /api/billreturn and with the
        ' credit-note row from GetDataBillViewReturnModel. The credentials come from the row's
        ' username and password columns. Text columns go through Convert.ToString, which turns
        ' DBNull into an empty string. On success, the same InsertFlags call sets isird_sync, the
        ' column the sale also uses. A record already marked synced therefore does not appear in
        ' GetAllNonSyncedData_BillViewReturn.
        Try
            ' As with the sale endpoint, the leading '/' discards any path in the base address.
            objURI = New Uri(New Uri(Parameter._Object._IRDNepalURL), "/api/billreturn")
            objJS_Serializer = New JavaScriptSerializer
            objNGWC = New NGWebClient

            dsData = GetDataBillViewReturnModel(intUnkId, blnIsRealTime)

            For Each drRow As DataRow In dsData.Tables(0).Rows
                Dim objBV As New BillReturnViewModel

                objBV.username = Convert.ToString(drRow("username"))
                objBV.password = Convert.ToString(drRow("password"))
                objBV.amount_for_esf = drRow("amount_for_esf")
                objBV.buyer_name = Convert.ToString(drRow("buyer_name"))
                objBV.buyer_pan = Convert.ToString(drRow("buyer_pan"))

                objBV.datetimeClient = Format(drRow("datetimeClient"), "yyyy.MM.dd hh:mm:ss tt")
                objBV.esf = drRow("esf")
                objBV.excisable_amount = drRow("excisable_amount")
                objBV.excise = drRow("excise")
                objBV.export_sales = drRow("export_sales")
                objBV.fiscal_year = drRow("fiscal_year")
                objBV.hst = drRow("hst")
                objBV.ref_invoice_number = Convert.ToString(drRow("ref_invoice_number"))
                objBV.credit_note_number = Convert.ToString(drRow("credit_note_number"))
                ' credit_note_date is converted to Nepali yyyy.MM.dd through DateMiti. For POS
                ' this is today's date; for front desk it is cancel_date. A NULL cancel_date
                ' throws on conversion to Date, which ends the call before anything is posted.
                objBV.credit_note_date = Format(GetNepaliDate(drRow("credit_note_date")), "yyyy.MM.dd")
                objBV.reason_for_return = Convert.ToString(drRow("reason_for_return"))
                objBV.isrealtime = drRow("isrealtime")
                objBV.seller_pan = Convert.ToString(drRow("seller_pan"))
                objBV.tax_exempted_sales = drRow("tax_exempted_sales")
                objBV.taxable_sales_vat = drRow("taxable_sales_vat")
                objBV.taxable_sales_hst = drRow("taxable_sales_hst")
                objBV.total_sales = drRow("total_sales")
                objBV.vat = drRow("vat")

                Dim strData As String = objJS_Serializer.Serialize(objBV)
                Dim strPassword As String = objBV.password
                objBV.password = "********"
                WriteLog(objJS_Serializer.Serialize(objBV), Logger.menIO.In)
                objBV.password = strPassword
                Dim oData As New Dictionary(Of String, String)
                Dim strResponse As String = objNGWC.ExecuteHttpPost(objURI.AbsoluteUri, strData, oData, "text/json")

                If strResponse.Contains("200") Then
                    InsertFlags(intUnkId, True, blnIsRealTime)
                End If

                WriteLog(strResponse, Logger.menIO.Out)
            Next
        Catch ex As Exception
            DisplayError.Show("SendBillViewReturnModel", mstrModuleName, ex)
        Finally
            objURI = Nothing
            objJS_Serializer = Nothing
            objNGWC = Nothing
        End Try
    End Sub

#End Region
    ''' <summary>
    ''' Converts a Gregorian date to its Nepali counterpart by finding the DateMiti row whose M_Date
    ''' falls on the same day. The comparison uses style 112 yyyymmdd text, so the input's time of
    ''' day does not affect which row matches. The result is a Date holding the Nepali year, month
    ''' and day, meant for formatting rather than Gregorian arithmetic. Unlike the query methods,
    ''' this method shows the error and rethrows it, so callers abort.
    ''' </summary>
    Public Function GetNepaliDate(ByVal dtEnglishDate As Date) As Date
        Dim objData As New eZeeCommonLib.clsDataOperation
        Dim ds As New DataSet
        Dim dtConvertedDate As Date
        Try
            ' The parameter is named @NepaliDate but carries the Gregorian input as text from
            ' eZeeDate.convertDate. That text is compared with CONVERT(CHAR(8), M_Date, 112).
            objData.AddParameter("@NepaliDate", SqlDbType.NVarChar, eZeeDataType.DATETIME_SIZE, eZeeDate.convertDate(dtEnglishDate))

            ' Only row 0 is read, so any further DateMiti rows for the same day are ignored.
            ds = objData.ExecQuery("SELECT M_Miti FROM DateMiti WHERE CONVERT(CHAR(8),M_Date,112) = @NepaliDate", "List")

            If objData.ErrorMessage <> "" Then
                ' A query error becomes a DataOperationException carrying the error number. The
                ' outer Catch shows it and throws it on.
                Throw New eZeeCommonLib.DataOperationException(objData.ErrorNumber, objData.ErrorMessage)
            End If

            ' When DateMiti has no row for the date, Rows(0) throws; the error is shown and
            ' thrown on to the caller. A NULL M_Miti skips the conversion and returns Date's
            ' default of 1 January of year 1 at midnight, which callers format as 0001.01.01.
            If IsDBNull(ds.Tables(0).Rows(0).Item(0)) = False Then
                Try
                    ' The direct conversion succeeds when M_Miti is already a date, or text the
                    ' current culture can parse as one. Otherwise the split fallback below runs.
                    dtConvertedDate = ds.Tables(0).Rows(0).Item(0)
                Catch ex As Exception
                    Dim dtTemp As String() = CStr(ds.Tables(0).Rows(0).Item(0)).Split(CChar("/"))
                    ' This fallback runs when M_Miti cannot be converted directly. The value is
                    ' split on '/'; the third part becomes the year, the second the month and the
                    ' first the day. Parts 15, 05 and 2080 therefore give 15 May 2080. Fewer than
                    ' three parts throws into the outer Catch.
                    dtConvertedDate = New Date(CInt(dtTemp(2)), CInt(dtTemp(1)), CInt(dtTemp(0)))
                End Try
                ' eZeeDate.ReplaceTime receives the converted date and the original input. Every
                ' caller in this class formats only the date part of the result, as MM/dd/yyyy or
                ' yyyy.MM.dd.
                dtConvertedDate = eZeeDate.ReplaceTime(dtConvertedDate, dtEnglishDate)
            End If
            Return dtConvertedDate
        Catch ex As Exception
            DisplayError.Show("GetNepaliDate", mstrModuleName, ex)
            Throw
        Finally
            objData = Nothing
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Wraps Logger.WriteLog with the fixed name IRD_Nepal_Log. The Send methods call it with
    ''' menIO.In for the masked outgoing payload and with menIO.Out for the response text.
    ''' </summary>
    Public Sub WriteLog(ByVal strLog As String, ByVal enIO As Logger.menIO)
        Logger.WriteLog("IRD_Nepal_Log", strLog, "IRD_Nepal_Log", True, enIO)
    End Sub
End Class
End Namespace
