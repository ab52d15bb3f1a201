''' <summary>The sample collection page's jobs, driven over HTTP against the running site.</summary>
Public Class SampleCollectionTests

    ''' <summary>The day Offset days from today as the page writes it.</summary>
    Private Shared Function Day(ByVal Offset As Integer) As String
        ' Invariant culture keeps the slashes literal whatever the server culture, so the text
        ' matches the page's own date fields.
        Return Date.Today.AddDays(Offset).ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
    End Function

    <Fact>
    Public Sub OpeningThePage_ListsTodaysPendingRequestsAndTheRejectedBadge()
        ' A request without a session must be sent to the sign-in stub before any data is set up.
        Assert.Contains("stubs/SignIn.aspx", Site.RedirectOf(Site.PageUrl))

        ' Each test makes its own clinic, so requests left by other tests never show in its lists.
        Dim Clinic As String = NewClinic()
        Dim First As String = NewPatient("Asha Menon"), Second As String = NewPatient("Ravi Kumar")
        Dim Today1 As Integer = NewRequest(Clinic, First, 0, "TGLU")
        Dim Today2 As Integer = NewRequest(Clinic, Second, 0, "TURE")
        ' LastWeek lies outside the default today-to-today range; RejectedToday counts in the
        ' badge but is not listed.
        Dim LastWeek As Integer = NewRequest(Clinic, First, 7, "TGLU")
        Dim RejectedToday As Integer = NewRequest(Clinic, Second, 0, "TGLU")
        AddSample(RejectedToday, "R")

        Dim Browser As New Site
        Browser.SignIn(Clinic)
        Dim Today As String = Day(0)
        Assert.Equal(Today, Browser.Value("txtFdate"))
        Assert.Equal(Today, Browser.Value("txtTdate"))
        Assert.Equal({Today1, Today2}, Browser.ListedRequests())
        Assert.Contains(First, Browser.Html)
        Assert.Contains("Ravi Kumar", Browser.Html)
        Assert.Matches("id=""spnRejectCnt""[^>]*>1</span>", Browser.Html)
    End Sub

    <Fact>
    Public Sub Search_EachFilterAndTheDateRangeNarrowTheList()
        Dim Clinic As String = NewClinic()
        Dim Meera As String = NewPatient("Meera Pillai", "9000000001", "MRN-A"), Vikram As String = NewPatient("Vikram Das", "9000000002", "MRN-B")
        Dim MeeraToday As Integer = NewRequest(Clinic, Meera, 0, "TGLU")
        Dim VikramToday As Integer = NewRequest(Clinic, Vikram, 0, "TURE")
        Dim MeeraEarlier As Integer = NewRequest(Clinic, Meera, 3, "TGLU")
        Dim SampleNo As String = AddSample(VikramToday, DBNull.Value)
        Dim Browser As New Site
        Browser.SignIn(Clinic)

        ' Types the number in lower case without leading zeros. For example, PT004512 becomes
        ' "pt4512", and the page must turn it back into the stored PT plus six digits.
        Dim Typed As String = "pt" & CInt(Meera.Substring(2))
        Browser.PostBack("btnshow", ("txtID", Typed))
        Assert.Equal(Meera, Browser.Value("txtID"))
        Assert.Equal({MeeraToday}, Browser.ListedRequests())
        ' Each postback empties the previous filter, so only one filter narrows the list at a
        ' time.
        Browser.PostBack("btnshow", ("txtID", ""), ("txtPatName", "vikram"))
        Assert.Equal({VikramToday}, Browser.ListedRequests())
        Browser.PostBack("btnshow", ("txtPatName", ""), ("txtmobileno", "9000000001"))
        Assert.Equal({MeeraToday}, Browser.ListedRequests())
        Browser.PostBack("btnshow", ("txtmobileno", ""), ("txtrefclinicmrnno", "MRN-B"))
        Assert.Equal({VikramToday}, Browser.ListedRequests())
        Browser.PostBack("btnshow", ("txtrefclinicmrnno", ""), ("txtsampleno", SampleNo))
        Assert.Equal({VikramToday}, Browser.ListedRequests())
        ' From three days back to yesterday leaves out both of today's requests and takes in
        ' MeeraEarlier, so both ends count.
        Browser.PostBack("btnshow", ("txtsampleno", ""), ("txtFdate", Day(-3)), ("txtTdate", Day(-1)))
        Assert.Equal({MeeraEarlier}, Browser.ListedRequests())
    End Sub

    <Fact>
    Public Sub Search_FromLaterThanTo_WarnsAndResetsBothDatesToToday()
        Dim Browser As New Site
        Browser.SignIn(NewClinic())
        ' Only From moves, two days ahead of To, which stays at today.
        Browser.PostBack("btnshow", ("txtFdate", Day(2)))
        Assert.Contains("ShowError('Warning','From date should not be greater than To date')", Browser.Html)
        Assert.Equal(Day(0), Browser.Value("txtFdate"))
        Assert.Equal(Day(0), Browser.Value("txtTdate"))
    End Sub

    <Fact>
    Public Sub Tabs_SplitTheRequestsBySampleState()
        Dim Clinic As String = NewClinic(), Patient As String = NewPatient("Tab Patient")
        ' Deleting item 2's sample leaves item 1 sampled, so SampleCount 1 against ActualCount 2
        ' marks the request as partly sampled.
        Dim PartlySampled As Integer = NewRequest(Clinic, Patient, 0, "TGLU", "TURE")
        AddSample(PartlySampled, DBNull.Value)
        Scalar("DELETE FROM sample WHERE pr_slno = @p0 AND prn_itemslno = 2", PartlySampled)
        Dim NotSampled As Integer = NewRequest(Clinic, Patient, 0, "TGLU")
        Dim Sampled As Integer = NewRequest(Clinic, Patient, 0, "TURE")
        AddSample(Sampled, DBNull.Value)
        ' The accepted request and the rejected one are expected in neither the default list nor
        ' the Partial and Generated tabs.
        AddSample(NewRequest(Clinic, Patient, 0, "TGLU"), "A")
        Dim Rejected As Integer = NewRequest(Clinic, Patient, 0, "TURE")
        AddSample(Rejected, "R")
        Dim Browser As New Site
        Browser.SignIn(Clinic)

        Assert.Equal({PartlySampled, NotSampled, Sampled}, Browser.ListedRequests())
        Browser.PostBack("btnshow", ("hidverification", "Partial"))
        Assert.Equal({PartlySampled, NotSampled}, Browser.ListedRequests())
        Browser.PostBack("btnshow", ("hidverification", "Generated"))
        Assert.Equal({Sampled}, Browser.ListedRequests())
        Assert.Contains("id=""btnTempButton""", Browser.Html)
        Browser.PostBack("btnshow", ("hidverification", "Rejected"))
        Assert.Equal({Rejected}, Browser.ListedRequests())
        ' On the rejected tab, select-all is hidden by script and the four action buttons are not
        ' rendered.
        Assert.Contains("$('#ContentPlaceHolder1_RptBillDetails_chkAll').hide();", Browser.Html)
        For Each Hidden As String In {"btnTempButton", "btnbarCode", "btndel", "btnDispatch"}
            Assert.DoesNotContain("id=""" & Hidden & """", Browser.Html)
        Next
    End Sub

    <Fact>
    Public Sub TickingRequests_ShowsTheirTestsAndSamples()
        Dim Clinic As String = NewClinic()
        Dim Asha As String = NewPatient("Asha D'Souza"), Binu As String = NewPatient("Binu Test")
        ' TCBC and TCBC2 share THB, so THB stands twice among the five sub test rows.
        Dim Pending As Integer = NewRequest(Clinic, Asha, 0, "TCBC", "TCBC2", "TURE")
        Dim Generated As Integer = NewRequest(Clinic, Binu, 0, "TGLU")
        Dim SampleNo As String = AddSample(Generated, DBNull.Value)
        Dim Browser As New Site
        Browser.SignIn(Clinic)

        Browser.PostBack("btdummy", (Browser.RequestTick(Pending), "on"))
        Assert.Contains("<b>Patient ID </b>" & Asha, Browser.Html)
        ' The apostrophe must come out HTML-encoded as &#39; in both the title and the text.
        Assert.Contains("title='Asha D&#39;Souza'>Asha D&#39;Souza</div>", Browser.Html)
        ' 4H joins TCBC's duration 4 with its duration type H.
        Assert.Matches("(?s)title=""Blood"">Blood</span>.*?title=""Blood Count"".*?title=""Haemoglobin"".*?>4H<", Browser.Html)
        ' TCBC: THB, TWBC; TCBC2: TGLU, THB (standing twice: not ticked); TURE
        Dim Ticks = Browser.Inputs().Where(Function(i) i.Name.Contains("ChkGenSlno_")).Select(Function(i) i.Checked).ToList()
        ' Rows are sorted by item and sub test: THB, TWBC, then TGLU, THB, then TURE. The repeated
        ' THB is the one left unticked.
        Assert.Equal({True, True, True, False, True}, Ticks)
        Assert.DoesNotMatch("id=""btnTempButton""[^>]*disabled", Browser.Html)
        Assert.DoesNotContain("id=""btndel""", Browser.Html)

        Browser.PostBack("btdummy", (Browser.RequestTick(Generated), "on"))
        Assert.Contains("<b>Patient ID </b>" & Binu, Browser.Html)
        ' A generated number shows in its box, followed by a disabled tick.
        Assert.Matches("value=""" & SampleNo & """[^>]*/>\s*<input[^>]*disabled", Browser.Html)
        Assert.Equal({SampleNo}, Browser.BarcodeRows().Select(Function(r) r("SampleNo")))
        Assert.Equal({SampleNo}, Browser.DeleteRows().Select(Function(r) r("SampleNo")))

        ' Posting Nothing unticks Pending, leaving only Generated ticked, so Generate turns
        ' disabled and Delete appears.
        Browser.PostBack("btdummy", (Browser.RequestTick(Pending), Nothing))
        Assert.Matches("id=""btnTempButton""[^>]*disabled", Browser.Html)
        Assert.Matches("id=""btndel""[^>]*value=""Delete"" />", Browser.Html)
    End Sub

    <Fact>
    Public Sub GenerateSampleNumbers_OneNumberASampleTypeOfARequest()
        Dim Clinic As String = NewClinic()
        Dim Request As Integer = NewRequest(Clinic, NewPatient("Gen Patient"), 0, "TCBC", "TGLU", "TURE")
        Dim Browser As New Site
        Browser.SignIn(Clinic)
        Browser.PostBack("btdummy", (Browser.RequestTick(Request), "on"))

        Dim Ticks = Browser.Inputs().Where(Function(i) i.Name.Contains("ChkGenSlno_")).Select(Function(i) i.Name).ToList()
        ' Posting every tick as Nothing unticks them all, which must warn and store no sample.
        Browser.PostBack("btSave", Ticks.Select(Function(Name) (Name, CStr(Nothing))).ToArray())
        Assert.Contains("ShowError('Error','Please select a procedure')", Browser.Html)
        Assert.Equal(0L, Scalar("SELECT count(*) FROM sample WHERE pr_slno = @p0", Request))

        Browser.PostBack("btSave", Ticks.Select(Function(Name) (Name, "on")).ToArray())
        Assert.Contains("ShowError('Info','Sample Number Generated Successfully.')", Browser.Html)
        ' Four rows: THB, TWBC and TGLU under one blood number, and TURE under its own.
        Assert.Equal(4L, Scalar("SELECT count(*) FROM sample WHERE pr_slno = @p0", Request))
        Dim Blood As String = CStr(Scalar("SELECT string_agg(DISTINCT smc_slno, ',') FROM sample WHERE pr_slno = @p0 AND sub_pdcode IN ('THB', 'TWBC', 'TGLU')", Request))
        Dim Urine As String = CStr(Scalar("SELECT string_agg(DISTINCT smc_slno, ',') FROM sample WHERE pr_slno = @p0 AND sub_pdcode = 'TURE'", Request))
        Assert.DoesNotContain(",", Blood)
        Assert.NotEqual(Blood, Urine)
        Assert.Equal({Blood, Blood, Blood, Urine}, Browser.Inputs().Where(Function(i) i.Name.Contains("txtSampleNo_")).Select(Function(i) i.Value))
        ' Barcode rows are one per sample number, not per test.
        Assert.Equal({Blood, Urine}.OrderBy(Function(n) n), Browser.BarcodeRows().Select(Function(r) r("SampleNo")).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub PrintBarcodes_QueuesALabelASampleOrASampleType()
        Dim Clinic As String = NewClinic()
        Dim Patient As String = NewPatient("Label Patient"), Other As String = NewPatient("Other Patient")
        Dim Request As Integer = NewRequest(Clinic, Patient, 0, "TCBC", "TURE")
        Dim OtherRequest As Integer = NewRequest(Clinic, Other, 0, "TGLU")
        Dim Browser As New Site
        Browser.SignIn(Clinic)
        Browser.PostBack("btdummy", (Browser.RequestTick(Request), "on"), (Browser.RequestTick(OtherRequest), "on"))
        Browser.PostBack("btSave")
        Dim Rows = Browser.BarcodeRows()
        ' Two numbers for Request (blood, urine) and one for OtherRequest.
        Assert.Equal(3, Rows.Count)

        Assert.Equal("", Browser.CallMethod("BarCodePrint", "SubData", Rows))
        Dim BloodSample As String = CStr(Scalar("SELECT smc_slno FROM sample WHERE pr_slno = @p0 AND sub_pdcode = 'THB'", Request))
        ' Born on 1 January, the patient has already had this year's birthday, so the age in years
        ' is the year difference; prefix and name join as "Mr.".
        Assert.Equal(Patient & "|Mr.Label Patient|" & (Date.Today.Year - 1990) & "Y|Male|Cash|OP|1|Duty Doctor|SVC1|" & Date.Today.ToString("yyyy-MM-dd"),
            CStr(Scalar("SELECT concat_ws('|', pt_no, ptc_name, age, gender, bill_type, patient_type, no_copy, doc_name, service_no, sample_date::date) FROM barcode_print WHERE sample_no = @p0", BloodSample)))
        Assert.Equal(1L, Scalar("SELECT count(*) FROM barcode_print WHERE bmc_slno = @p0", CStr(OtherRequest)))
        Assert.Equal(3L, Scalar("SELECT count(*) FROM barcode_print WHERE bmc_slno IN (@p0, @p1)", CStr(Request), CStr(OtherRequest)))

        ' The setting changes how labels are built; Finally restores it, so later tests see the
        ' default.
        Site.SetAppSetting("LabResultBarcodeBasedonSample", "1")
        Try
            Browser.SignIn(Clinic)
            Browser.PostBack("btdummy", (Browser.RequestTick(Request), "on"))
            Assert.Equal("", Browser.CallMethod("BarCodePrint", "SubData", Browser.BarcodeRows().Where(Function(r) r("SampleNo") = BloodSample)))
            Assert.Equal("CBC|URE", CStr(Scalar("SELECT string_agg(sample_char, '|' ORDER BY sample_char) FROM barcode_print WHERE bmc_slno = @p0 AND sample_type IS NULL", CStr(Request))))
        Finally
            Site.SetAppSetting("LabResultBarcodeBasedonSample", "0")
        End Try
    End Sub

    <Fact>
    Public Sub DeleteSampleNumbers_RemovesAndLogsThem()
        Dim Clinic As String = NewClinic()
        ' Double quotes in the name check that it reaches the log row unchanged.
        Dim Request As Integer = NewRequest(Clinic, NewPatient("Del ""Dee"" Patient"), 0, "TGLU", "TURE")
        Dim SampleNo As String = AddSample(Request, DBNull.Value)
        Dim Browser As New Site
        Browser.SignIn(Clinic)
        Browser.PostBack("btdummy", (Browser.RequestTick(Request), "on"))
        Dim Row = Browser.DeleteRows().First(Function(r) r("SubPdCode") = "TURE")
        Row("Remarks") = "wrong tube"

        Assert.Equal("Success", Browser.CallMethod("DeleteEntry", "Data", {Row}))
        Assert.Equal(0L, Scalar("SELECT count(*) FROM sample WHERE pr_slno = @p0 AND sub_pdcode = 'TURE'", Request))
        ' The log row must carry the signed-in user, the client address and the app name with the
        ' assembly version.
        Assert.Equal("Del ""Dee"" Patient|wrong tube|TESTER|127.0.0.1|Lab Result 1.0.0.0 MSC|" & Date.Today.ToString("yyyy-MM-dd"),
            CStr(Scalar("SELECT concat_ws('|', ptc_name, remarks, us_code, machine_name, app_name, smc_date::date) FROM sample_delete_log WHERE pr_slno = @p0", Request)))
        Browser.PostBack("btdummy")
        ' After the deletion TGLU keeps its number and TURE's box is empty.
        Assert.Equal({SampleNo, ""}, Browser.Inputs().Where(Function(i) i.Name.Contains("txtSampleNo_")).Select(Function(i) i.Value))

        ' The same row again finds nothing to delete, so the page must report Failure.
        Assert.Equal("Failure", Browser.CallMethod("DeleteEntry", "Data", {Row}))
    End Sub

    <Fact>
    Public Sub Regenerate_ReordersTheRejectedTestsAsANewRequest()
        Dim Clinic As String = NewClinic(), Patient As String = NewPatient("Redo Patient")
        Dim Rejected As Integer = NewRequest(Clinic, Patient, 0, "TCBC", "TGLU")
        AddSample(Rejected, "R")
        Dim Browser As New Site
        Browser.SignIn(Clinic)
        Browser.PostBack("btnshow", ("hidverification", "Rejected"))
        Browser.PostBack("btdummy", (Browser.RequestTick(Rejected), "on"))

        ' Regenerate must store the rejected tests as a new request that keeps the doctor,
        ' referrer and outlet of the old one, with items in the old order.
        Browser.PostBack("btnRegenerate")
        Assert.Contains("ShowError('Info','Data Saved Successfully');", Browser.Html)
        Dim NewRequestNo As Integer = CInt(Scalar("SELECT max(pr_slno) FROM request WHERE rh_code = @p0", Clinic))
        Assert.Equal(Patient & "|DR01|REF9|LAB01|TCBC,TGLU", CStr(Scalar("SELECT concat_ws('|', pt_no, do_code, rfdocode, ou_code, " &
            "(SELECT string_agg(pd_code, ',' ORDER BY prn_itemslno) FROM request_item i WHERE i.pr_slno = r.pr_slno)) FROM request r WHERE pr_slno = @p0", NewRequestNo)))
        ' The old request's samples are now flagged as re-ordered, so the rejected tab is empty.
        Assert.Empty(Browser.ListedRequests())
        Browser.PostBack("btnshow", ("hidverification", "All"))
        ' The new request has no samples yet and shows under All.
        Assert.Equal({NewRequestNo}, Browser.ListedRequests())
    End Sub
End Class
