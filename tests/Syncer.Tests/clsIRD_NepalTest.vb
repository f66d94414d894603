Imports System.IO
Imports System.Web.Script.Serialization
Imports eZeeNextGen.Core
Imports NUnit.Framework
Imports Syncer

''' <summary>
''' Each test starts from empty tables of the PostgreSQL stand-in, with the hotel's PAN, inserts its
''' own rows and answers the posts with ApiListener.
''' </summary>
<TestFixture>
Public Class clsIRD_NepalTest
    ''' <summary>
    ''' Stored as hotel_registration5 of the single cfhotel_master row; every bill is expected to
    ''' send it back as seller_pan.
    ''' </summary>
    Private Const HOTEL_PAN As String = "600012345"
    ''' <summary>
    ''' One listener for the whole fixture; its Url is written into Parameter._Object before each
    ''' test.
    ''' </summary>
    Private mobjApi As ApiListener

    ''' <summary>
    ''' Started once, because each new listener takes a new port and the settings would have to
    ''' follow it.
    ''' </summary>
    <TestFixtureSetUp>
    Public Sub StartApi()
        mobjApi = New ApiListener
    End Sub

    <TestFixtureTearDown>
    Public Sub StopApi()
        mobjApi.Dispose()
    End Sub

    <SetUp>
    Public Sub EmptyDatabase()
        ' Empties every table the tests touch, so ids such as 1 and 10 can be reused and the lists
        ' hold only this test's rows.
        Exec("TRUNCATE cfhotel_master, posreceipt_master, posreceipt_tran, posguest_master, fdtran_info, fdrental_info, " &
             "fdcharges_tran, fddiscount_tran, fdguest_master, fdcityledger_master, fdfolio_tran, cfdeskuser_master, DateMiti")
        Exec("INSERT INTO cfhotel_master (hotel_registration5) VALUES (@p0)", HOTEL_PAN)
        ' Gives dates of Today a Miti row; without one GetNepaliDate throws, so the receipt dated
        ' Today in the logging test needs it.
        AddMiti(Today, "2080-05-15")
        ' Parameter._Object is shared by the whole process, so this points every clsIRD_Nepal the
        ' test creates at the listener.
        Parameter._Object._IRDNepalURL = mobjApi.Url
        ' Resets the answer, since a test may leave behind a failure body or other text.
        mobjApi.Answer = "200"
        mobjApi.Paths.Clear()
        mobjApi.Bodies.Clear()
    End Sub

    Private Shared Function Query(ByVal strSql As String, ByVal ParamArray values() As Object) As DataTable
        Dim objDO As New eZeeCommonLib.clsDataOperation
        For i As Integer = 0 To values.Length - 1
            objDO.AddParameter("@p" & i, SqlDbType.Variant, 0, values(i))
        Next
        Dim ds As DataSet = objDO.ExecQuery(strSql, "List")
        Assert.AreEqual("", objDO.ErrorMessage)
        Return ds.Tables("List")
    End Function

    ''' <summary>
    ''' Goes through Query so that inserts and updates get the same error check.
    ''' </summary>
    Private Shared Sub Exec(ByVal strSql As String, ByVal ParamArray values() As Object)
        Query(strSql, values)
    End Sub

    ''' <summary>
    ''' Returns "sync,realtime", such as "1,0". Rows(0) throws if no row has that id.
    ''' </summary>
    Private Shared Function Flags(ByVal strTable As String, ByVal strIdColumn As String, ByVal intId As Integer) As String
        Dim dr As DataRow = Query("SELECT isird_sync, isird_realtime FROM " & strTable & " WHERE " & strIdColumn & " = @p0", intId).Rows(0)
        Return dr(0) & "," & dr(1)
    End Function

    ''' <summary>
    ''' The tests store both the yyyy-MM-dd and the dd/MM/yyyy text forms here.
    ''' </summary>
    Private Shared Sub AddMiti(ByVal dtDate As Date, ByVal strMiti As String)
        Exec("INSERT INTO DateMiti (M_Date, M_Miti) VALUES (@p0, @p1)", dtDate, strMiti)
    End Sub

    ''' <summary>
    ''' A walk-in's receipt: lines worth 1000 with 130 tax, a 50 surcharge and a 100 discount.
    ''' </summary>
    Private Shared Sub AddReceipt(ByVal intId As Integer, ByVal dtDate As Date, ByVal intVoid As Integer, Optional ByVal intSync As Integer = 0)
        ' @p5 (0) fills both narration and total_itemdiscount. The receipt number "R-" plus the id
        ' becomes a bill's invoice_number, and for a voided receipt both its credit note and
        ' reference number.
        Exec("INSERT INTO posreceipt_master (receiptunkid, receipt_no, receipt_datetime, firstname, reg_no, narration, surcharge_amount, " &
             "total_itemdiscount, discount, total_tax2, isvoid, voidreason, isird_sync) " &
             "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p5, @p7, @p8, @p9, @p10, @p11)",
             intId, "R-" & intId, dtDate, "Ram", "301234567", 0, 50, 100, 130, intVoid, "Wrong table", intSync)
        ' One taxable line, 250 x 4 = 1000, with 130 tax. tax1_amount and taxexcempt2 share @p4
        ' (0), and isvoid follows the master's.
        Exec("INSERT INTO posreceipt_tran (receiptunkid, rate, quantity, total_tax, tax1_amount, taxexcempt2, isvoid) " &
             "VALUES (@p0, @p1, @p2, @p3, @p4, @p4, @p5)", intId, 250, 4, 130, 0, intVoid)
    End Sub

    ''' <summary>
    ''' A tax-exempt line worth 200 on that receipt.
    ''' </summary>
    Private Shared Sub AddExemptLine(ByVal intId As Integer, ByVal intVoid As Integer)
        ' 100 x 2 = 200 with no tax; taxexcempt2 = 1 marks the line exempt, so the tests expect
        ' 200 as tax_exempted_sales and total_sales rising from 1080 to 1280.
        Exec("INSERT INTO posreceipt_tran (receiptunkid, rate, quantity, total_tax, tax1_amount, taxexcempt2, isvoid) " &
             "VALUES (@p0, @p1, @p2, @p3, @p3, @p4, @p5)", intId, 100, 2, 0, 1, intVoid)
    End Sub

    ''' <summary>
    ''' A checked-out stay with rent 5000, discount 500, tax1 450 and tax2 676, cancelled the next day.
    ''' </summary>
    Private Shared Sub AddStay(ByVal intId As Integer, ByVal dtCheckOut As Date, ByVal intVoid As Integer, Optional ByVal intSync As Integer = 0)
        ' custom_no becomes the stay's buyer_pan; first and last name joined become buyer_name.
        Exec("INSERT INTO fdguest_master (guestunkid, first_name, last_name, custom_no) VALUES (@p0, @p1, @p2, @p3)",
             intId, "Sita", "Sharma", "302345678")
        ' guestunkid equals tranunkid. bill_no "B-"+id is the invoice number and the credit note's
        ' reference, and cancelation_no "CN-"+id is the credit note number. cancel_date falls one
        ' day after checkout and supplies credit_note_date.
        Exec("INSERT INTO fdtran_info (tranunkid, guestunkid, chkout_date, bill_no, ischeckout, isvoid, cancel_date, cancelation_no, " &
             "voidreason, isird_sync) VALUES (@p0, @p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
             intId, dtCheckOut, "B-" & intId, 1, intVoid, dtCheckOut.AddDays(1), "CN-" & intId, "Guest disputed", intSync)
        ' On its own the stay totals 5000 - 500 + 450 + 676 = 5626.
        Exec("INSERT INTO fdrental_info (tranunkid, rent, discount, tax1, tax2) VALUES (@p0, @p1, @p2, @p3, @p4)", intId, 5000, 500, 450, 676)
    End Sub

    ''' <summary>
    ''' Flat discounts of 150 and 50 on that stay.
    ''' </summary>
    Private Shared Sub AddFlatDiscounts(ByVal intId As Integer)
        ' Two rows adding up to 200.
        Exec("INSERT INTO fddiscount_tran (tranunkid, discount_amount) VALUES (@p0, @p1), (@p0, @p2)", intId, 150, 50)
    End Sub

    ''' <summary>
    ''' The 'F/Y' fiscal year of today, in which credit notes and the lists are sent: it turns over after March.
    ''' </summary>
    Private Shared Function FiscalYear() As String
        ' January to March belong to the fiscal year that began the April before, so February
        ' gives the previous year; a year of 2023 gives "F/Y 2023-24".
        Dim intYear As Integer = If(Today.Month <= 3, Today.Year - 1, Today.Year)
        Return "F/Y " & intYear & "-" & (intYear Mod 100 + 1)
    End Function

    Private Function LastPosted() As Dictionary(Of String, Object)
        ' Last throws if nothing has been posted since SetUp cleared Bodies.
        Return CType(New JavaScriptSerializer().DeserializeObject(mobjApi.Bodies.Last()), Dictionary(Of String, Object))
    End Function

    <Test>
    Public Sub SendBillViewModelPostsAPosReceiptAndFlagsItOnAn200Answer()
        ' This is the bill's own day; its Miti 2080-10-06 comes back as invoice_date 2080.10.06.
        AddMiti(#1/20/2024#, "2080-10-06")
        AddReceipt(1, #1/20/2024 10:00:00 AM#, 0)
        ' True selects the point-of-sale receipt tables, as the flags read back from
        ' posreceipt_master show.
        Dim objIRD As New clsIRD_Nepal(True)

        ' An answer other than 200 leaves both flags at 0, even though the post itself arrived.
        mobjApi.Answer = "{""status"":104}"
        objIRD.SendBillViewModel(1, False)
        Assert.AreEqual("0,0", Flags("posreceipt_master", "receiptunkid", 1))
        Assert.IsFalse(CBool(LastPosted()("isrealtime")))

        mobjApi.Answer = "200"
        ' A 200 answer sets both flags, with realtime following the second argument, True here.
        objIRD.SendBillViewModel(1, True)
        Assert.AreEqual("1,1", Flags("posreceipt_master", "receiptunkid", 1))
        CollectionAssert.AreEqual({"/api/bill", "/api/bill"}, mobjApi.Paths)
        Dim dicBill As Dictionary(Of String, Object) = LastPosted()
        Assert.AreEqual(1080, CDbl(dicBill("total_sales")))
        Assert.AreEqual(1000, CDbl(dicBill("taxable_sales_vat")))
        Assert.AreEqual(130, CDbl(dicBill("vat")))
        Assert.AreEqual("Ram", dicBill("buyer_name"))
        Assert.AreEqual("301234567", dicBill("buyer_pan"))
        Assert.AreEqual(HOTEL_PAN, dicBill("seller_pan"))
        ' The dotted Nepali year, unlike the "F/Y" form used by credit notes and the lists.
        Assert.AreEqual("2080.081", dicBill("fiscal_year"))
        Assert.AreEqual("R-1", dicBill("invoice_number"))
        Assert.AreEqual("2080.10.06", dicBill("invoice_date"))
        Assert.IsTrue(CBool(dicBill("isrealtime")))
        ' Taken from the IRDNepalUserName and IRDNepalPassword settings of the test configuration.
        Assert.AreEqual("hotel_user", dicBill("username"))
        Assert.AreEqual("s3cret", dicBill("password"))

        ' With an exempt line too, the receipt is still one bill with its master amounts once.
        AddExemptLine(1, 0)
        ' An already flagged receipt is still posted when asked, which makes a third post.
        objIRD.SendBillViewModel(1, True)
        Assert.AreEqual(3, mobjApi.Paths.Count)
        dicBill = LastPosted()
        ' 1080 plus 200 from the exempt line.
        Assert.AreEqual(1280, CDbl(dicBill("total_sales")))
        Assert.AreEqual(130, CDbl(dicBill("vat")))
        Assert.AreEqual(200, CDbl(dicBill("tax_exempted_sales")))
    End Sub

    <Test>
    Public Sub SendBillViewModelPostsAFrontDeskStayWithRentChargeAndFlatDiscount()
        AddMiti(#2/5/2024#, "2080-10-22")
        AddStay(10, #2/5/2024 11:00:00 AM#, 0)
        ' tax1_amount and isvoid share @p3 (0), so the charge has no tax1 and is not void; its own
        ' total is 1000 - 100 + 117 = 1017.
        Exec("INSERT INTO fdcharges_tran (tranunkid, charge_amount, discount_amount, tax1_amount, tax2_amount, isvoid) " &
             "VALUES (@p0, @p1, @p2, @p3, @p4, @p3)", 10, 1000, 100, 0, 117)
        AddFlatDiscounts(10)
        ' A missing last name makes buyer_name "Anonymous" rather than a partial name.
        Exec("UPDATE fdguest_master SET last_name = NULL")

        ' False selects the front-desk tables; a 200 answer without realtime gives flags 1,0.
        Call New clsIRD_Nepal(False).SendBillViewModel(10, False)

        Assert.AreEqual("1,0", Flags("fdtran_info", "tranunkid", 10))
        Dim dicBill As Dictionary(Of String, Object) = LastPosted()
        ' Rent 5000 - 500 + 450 + 676 and charge 1000 - 100 + 117; the flat 150 + 50 comes off the
        ' taxable amount once.
        Assert.AreEqual(6643, CDbl(dicBill("total_sales")))
        ' 5650 works out as rent 5000 - 500 + tax1 450, plus charge 1000 - 100 + tax1 0, less the
        ' flat 200.
        Assert.AreEqual(5650, CDbl(dicBill("taxable_sales_vat")))
        ' The two tax2 amounts, 676 + 117.
        Assert.AreEqual(793, CDbl(dicBill("vat")))
        Assert.AreEqual(0, CDbl(dicBill("tax_exempted_sales")))
        Assert.AreEqual("Anonymous", dicBill("buyer_name"))
        Assert.AreEqual("302345678", dicBill("buyer_pan"))
        Assert.AreEqual("B-10", dicBill("invoice_number"))
        ' The 11:00 checkout still finds the Miti row stored at midnight, so the lookup goes by
        ' day.
        Assert.AreEqual("2080.10.22", dicBill("invoice_date"))
        Assert.AreEqual("2080.081", dicBill("fiscal_year"))
    End Sub

    <Test>
    Public Sub SendBillViewReturnModelPostsCreditNotesForVoidedReceiptsAndStays()
        ' A voided receipt with a voided exempt line, then a voided stay that also has flat
        ' discounts.
        AddReceipt(2, #1/20/2024#, 1)
        AddExemptLine(2, 1)
        AddStay(11, #2/5/2024#, 1)
        AddFlatDiscounts(11)
        ' The Miti row for the day after checkout, the stay's cancel_date, gives credit_note_date
        ' 2080.10.23.
        AddMiti(#2/6/2024#, "2080-10-23")

        Call New clsIRD_Nepal(True).SendBillViewReturnModel(2, False)
        Dim dicPos As Dictionary(Of String, Object) = LastPosted()
        Call New clsIRD_Nepal(False).SendBillViewReturnModel(11, False)
        Dim dicFd As Dictionary(Of String, Object) = LastPosted()

        CollectionAssert.AreEqual({"/api/billreturn", "/api/billreturn"}, mobjApi.Paths)
        ' Realtime False in both calls, so a 200 answer leaves "1,0" on each table.
        Assert.AreEqual("1,0", Flags("posreceipt_master", "receiptunkid", 2))
        Assert.AreEqual("1,0", Flags("fdtran_info", "tranunkid", 11))
        Assert.AreEqual("R-2", dicPos("credit_note_number"))
        Assert.AreEqual("R-2", dicPos("ref_invoice_number"))
        Assert.AreEqual("Wrong table", dicPos("reason_for_return"))
        ' The voided lines still count: 1000 + 130 + 50 - 100 + 200.
        Assert.AreEqual(1280, CDbl(dicPos("total_sales")))
        Assert.AreEqual("Sita Sharma", dicFd("buyer_name"))
        Assert.AreEqual("CN-11", dicFd("credit_note_number"))
        Assert.AreEqual("B-11", dicFd("ref_invoice_number"))
        Assert.AreEqual("Guest disputed", dicFd("reason_for_return"))
        Assert.AreEqual("2080.10.23", dicFd("credit_note_date"))
        ' Only the stay's 5626; the flat discounts do not change total_sales.
        Assert.AreEqual(5626, CDbl(dicFd("total_sales")))
        For Each dicNote As Dictionary(Of String, Object) In {dicPos, dicFd}
            Assert.AreEqual("hotel_user", dicNote("username"))
            Assert.AreEqual("s3cret", dicNote("password"))
            Assert.AreEqual(FiscalYear(), dicNote("fiscal_year"))
        Next
    End Sub

    <Test>
    Public Sub InsertFlagsAndGetFlagsRoundTripOnBothTables()
        AddReceipt(3, #1/20/2024#, 0)
        AddStay(12, #2/5/2024#, 0)
        Dim objPos As New clsIRD_Nepal(True)
        Dim objFd As New clsIRD_Nepal(False)

        ' The arguments are id, sync and realtime, as the rows read back show; True reports
        ' success.
        Assert.IsTrue(objPos.InsertFlags(3, True, False))
        Assert.IsTrue(objFd.InsertFlags(12, False, True))

        Assert.AreEqual("1,0", Flags("posreceipt_master", "receiptunkid", 3))
        Assert.AreEqual("0,1", Flags("fdtran_info", "tranunkid", 12))
        ' GetFlags loads the row's flags into _IsSync and _IsRealTime and returns True when the
        ' row exists; an unknown id gives False.
        Assert.IsTrue(objPos.GetFlags(3))
        Assert.IsTrue(objPos._IsSync AndAlso Not objPos._IsRealTime)
        Assert.IsTrue(objFd.GetFlags(12))
        Assert.IsTrue(Not objFd._IsSync AndAlso objFd._IsRealTime)
        Assert.IsFalse(objFd.GetFlags(99))
    End Sub

    ''' <summary>
    ''' Checks that every listed row has today's "F/Y" fiscal year, then returns the rows as sorted
    ''' Application+unkid tokens, such as "FD10 POS1".
    ''' </summary>
    Private Shared Function Listed(ByVal ds As DataSet) As String
        For Each dr As DataRow In ds.Tables(0).Rows
            Assert.AreEqual(FiscalYear(), dr("fiscal_year"))
        Next
        Return String.Join(" ", ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(dr) dr("Application") & dr("unkid")).OrderBy(Function(s) s))
    End Function

    <Test>
    Public Sub GetAllNonSyncedDataListsUnsentBillsAndCreditNotesOfBothApplications()
        AddReceipt(1, #1/10/2024 11:59:00 PM#, 0)
        ' Already synced, so it is never listed.
        AddReceipt(2, #1/12/2024#, 0, 1)
        ' Voided and unsent, so it belongs in the credit note lists only.
        AddReceipt(3, #1/14/2024#, 1)
        AddExemptLine(1, 0)
        AddExemptLine(3, 1)
        AddStay(10, #1/15/2024#, 0)
        ' A stay outside the January ranges.
        AddStay(11, #3/1/2024#, 0)
        AddStay(12, #1/16/2024#, 1)
        AddFlatDiscounts(12)
        AddStay(13, #3/2/2024#, 1)
        ' Voided but already synced, so it is never listed.
        AddStay(14, #1/17/2024#, 1, 1)
        ' The parameterless constructor is enough for the lists, which cover both applications.
        Dim objIRD As New clsIRD_Nepal

        ' Unsent bills that are not void, both POS and FD; POS2 drops out as synced, and the void
        ' rows drop out.
        Assert.AreEqual("FD10 FD11 POS1", Listed(objIRD.GetAllNonSyncedData_BillView()))
        ' Receipt 1, late on the 10th, falls inside a range that starts on the 10th; the March
        ' stay drops out.
        Assert.AreEqual("FD10 POS1", Listed(objIRD.GetAllNonSyncedData_BillView(#1/10/2024#, #1/31/2024#)))
        ' Unsent voided rows only; FD14 is left out as synced.
        Assert.AreEqual("FD12 FD13 POS3", Listed(objIRD.GetAllNonSyncedData_BillViewReturn()))
        Assert.AreEqual("FD12 POS3", Listed(objIRD.GetAllNonSyncedData_BillViewReturn(#1/1/2024#, #1/31/2024#)))
        ' The March range keeps only the stay voided in March.
        Assert.AreEqual("FD13", Listed(objIRD.GetAllNonSyncedData_BillViewReturn(#3/1/2024#, #3/31/2024#)))
    End Sub

    <Test>
    Public Sub GetNepaliDateReadsDateMitiWithTheEnglishDatesTime()
        AddMiti(#1/20/2024#, "2080-10-06")
        AddMiti(#2/1/2024#, "15/05/2080")
        Dim objIRD As New clsIRD_Nepal

        ' The Miti's year, month and day come back with the English date's time of day.
        Assert.AreEqual(#10/6/2080 2:30:00 PM#, objIRD.GetNepaliDate(#1/20/2024 2:30:00 PM#))
        ' Text that does not read as a date: day, month and year from its three parts.
        Assert.AreEqual(#5/15/2080 9:15:00 AM#, objIRD.GetNepaliDate(#2/1/2024 9:15:00 AM#))
        ' With no DateMiti row for the date, GetNepaliDate throws rather than returning a default.
        Assert.Throws(Of IndexOutOfRangeException)(Sub() objIRD.GetNepaliDate(#3/1/2024#))
    End Sub

    <Test>
    Public Sub WriteLogRecordsTheMaskedRequestAndTheAnswer()
        Dim strLog As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log", "IRD_Nepal_Log.txt")
        ' Deleted first because the log is appended to, and the line count below must come from
        ' this send alone.
        If File.Exists(strLog) Then File.Delete(strLog)
        AddReceipt(4, Today, 0)
        ' Logged exactly as answered.
        mobjApi.Answer = "200 saved"

        Call New clsIRD_Nepal(True).SendBillViewModel(4, False)

        Dim strLines As String() = File.ReadAllLines(strLog)
        ' Two lines: the request marked In and the answer marked Out, each after LogFolder's
        ' timestamp.
        Assert.AreEqual(2, strLines.Length)
        StringAssert.Contains(" In IRD_Nepal_Log: {", strLines(0))
        ' Only the logged request is masked; the posted body still carries the real password, as
        ' the first test checks.
        StringAssert.Contains("""password"":""********""", strLines(0))
        StringAssert.DoesNotContain("s3cret", strLines(0))
        StringAssert.EndsWith(" Out IRD_Nepal_Log: 200 saved", strLines(1))
    End Sub
End Class
