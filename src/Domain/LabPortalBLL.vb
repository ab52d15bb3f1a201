Imports Cylaza.Mediware.CAS.Core
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>The referring clinic's side of the lab: its requests, their samples, labels and re-orders.
    ''' Lists of request numbers arrive as the page builds them: '12','13'.</summary>
    Public Class LabPortalBLL

        ' A request item and sub test (a test without sub tests is its own) with its sample, if any.
        Private Const ItemsSql As String =
            "FROM request r JOIN patient p ON p.pt_no = r.pt_no " &
            "JOIN request_item ri ON ri.pr_slno = r.pr_slno JOIN test t ON t.pd_code = ri.pd_code " &
            "LEFT JOIN sample_type st ON st.sm_code = t.sm_code " &
            "LEFT JOIN test_component tc ON tc.pd_code = ri.pd_code " &
            "LEFT JOIN test sub ON sub.pd_code = COALESCE(tc.sub_pdcode, ri.pd_code) " &
            "LEFT JOIN sample s ON s.pr_slno = ri.pr_slno AND s.prn_itemslno = ri.prn_itemslno AND s.sub_pdcode = sub.pd_code "

        ''' <summary>One row a request of the clinic in the hospital dated from..to, with the filters given;
        ''' Rejected "Y": only those with a rejected sample not yet re-ordered.</summary>
        Public Function GetPendingProcedureRequestsForSampleGeneration(ByVal RhCode As String, ByVal MhCode As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime,
                ByVal PtNo As String, ByVal PatientName As String, ByVal MobileNo As String, ByVal RefMrNo As String, ByVal SampleNo As String, ByVal Rejected As String) As DataTable
            ' An empty filter matches everything: the patient number, mobile and clinic record
            ' number match exactly, and the name matches anywhere in the name, ignoring case.
            ' Dates compare as dates, so both ends count whatever the time. SampleCount counts
            ' items with at least one sample row and ActualCount all items. For example, TGLU and
            ' TURE with only TGLU sampled give 1 and 2. Undouble undoes the page's quote doubling
            ' before binding.
            Return FillTable("SELECT r.pr_slno::text AS ""PR_SLNO"", r.pr_date AS ""PR_DATE"", r.pt_no AS ""PT_NO"", p.ptc_name AS ""PTC_NAME"", " &
                "p.ptc_mobile AS ""PTC_MOBILE"", p.ptc_refmrno AS ""PTC_REFMRNO"", " &
                "(SELECT count(*) FROM request_item i WHERE i.pr_slno = r.pr_slno AND EXISTS (SELECT 1 FROM sample s WHERE s.pr_slno = i.pr_slno AND s.prn_itemslno = i.prn_itemslno)) AS ""SampleCount"", " &
                "(SELECT count(*) FROM request_item i WHERE i.pr_slno = r.pr_slno) AS ""ActualCount"" " &
                "FROM request r JOIN patient p ON p.pt_no = r.pt_no " &
                "WHERE r.rh_code = @p0 AND r.mh_code = @p1 AND r.pr_date::date BETWEEN @p2::date AND @p3::date " &
                "AND (@p4 = '' OR r.pt_no = @p4) AND (@p5 = '' OR p.ptc_name ILIKE '%' || @p5 || '%') " &
                "AND (@p6 = '' OR p.ptc_mobile = @p6) AND (@p7 = '' OR p.ptc_refmrno = @p7) " &
                "AND (@p8 = '' OR EXISTS (SELECT 1 FROM sample s WHERE s.pr_slno = r.pr_slno AND s.smc_slno = @p8)) " &
                "AND (@p9 <> 'Y' OR EXISTS (SELECT 1 FROM sample s WHERE s.pr_slno = r.pr_slno AND s.smc_status = 'R' AND s.smc_reordered IS NULL)) " &
                "ORDER BY r.pr_slno",
                RhCode, MhCode, FromDate, ToDate, Undouble(PtNo), Undouble(PatientName), Undouble(MobileNo), Undouble(RefMrNo), Undouble(SampleNo), Rejected)
        End Function

        ''' <summary>One row a request item and sub test still waiting for the lab's acceptance;
        ''' Rejected "Y": the rejected ones not yet re-ordered.</summary>
        Public Function GetPendingproceduresDetails(ByVal PrSlnoList As String, ByVal MhCode As String, ByVal RhCode As String, ByVal Rejected As String) As DataTable
            ' ItemsSql gives one row a sub test, and a test without components stands for itself.
            ' TCBC gives THB and TWBC; TURE gives TURE. Rejected "Y" keeps rows whose sample has
            ' status R and has not been re-ordered. Otherwise it keeps rows with no sample or a
            ' sample without status. The list becomes a text array, matched against the request
            ' number cast to text.
            Return FillTable("SELECT r.pt_no AS ""PT_NO"", p.ptc_name AS ""PTC_NAME"", r.pr_date AS ""PRD_DATE"", r.pr_slno::text AS ""PROMASTSLNO"", " &
                "s.smc_slno AS ""SMC_SLNO"", st.sm_name AS ""Sample"", t.pd_name AS ""Main"", sub.pd_name AS ""Sub"", t.pd_durtype AS ""Dur_Type"", " &
                "t.pd_duration AS ""Duration"", ri.pd_code AS ""PD_CODE"", sub.pd_code AS ""TSC_PDCODESUB"", ri.prn_itemslno::text AS ""PRN_ITEMSLNO"", " &
                "r.ou_code AS ""LABOUTLET"", r.rfdocode AS ""REFDOCCODE"" " & ItemsSql &
                "WHERE r.pr_slno::text = ANY(@p0) AND r.mh_code = @p1 AND r.rh_code = @p2 AND " &
                "CASE WHEN @p3 = 'Y' THEN s.smc_status = 'R' AND s.smc_reordered IS NULL ELSE s.smc_id IS NULL OR s.smc_status IS NULL END " &
                "ORDER BY r.pr_slno, ri.prn_itemslno, sub.pd_code",
                SplitQuotedList(PrSlnoList), MhCode, RhCode, Rejected)
        End Function

        ''' <summary>One row a sampled request item and sub test.</summary>
        Public Function GetSamples(ByVal PrSlnoList As String) As DataTable
            ' The smc_id test drops rows without a sample, so the LEFT JOIN to sample acts as an
            ' inner join here. Sorting by sample number puts the tests that share a number next to
            ' each other.
            Return FillTable("SELECT s.smc_slno AS ""SMC_SLNO"", r.pr_slno::text AS ""PR_SLNO"", st.sm_name AS ""SAMPLE"", s.smc_dispatched AS ""SMC_DISPATCHED"", " &
                "ri.pd_code AS ""PD_CODE"", s.sub_pdcode AS ""TSC_PDCODESUB"", ri.prn_itemslno::text AS ""PRN_ITEMSLNO"", r.pt_no AS ""PT_NO"", " &
                "p.ptc_name AS ""PTC_NAME"", s.smc_date AS ""SMC_DATE"" " & ItemsSql &
                "WHERE r.pr_slno::text = ANY(@p0) AND s.smc_id IS NOT NULL ORDER BY s.smc_slno, ri.prn_itemslno",
                SplitQuotedList(PrSlnoList))
        End Function

        ''' <summary>What a barcode label shows, one row a sampled main test.</summary>
        Public Function GetSampleDetails(ByVal PrSlnoList As String) As DataTable
            ' No sub test column is selected, so DISTINCT folds TCBC's THB and TWBC rows, sampled
            ' at one time, into one label row. Age comes from age() of the date of birth, split
            ' into years, months and days, with 0 for each when the birth date is missing. The
            ' request number fills both BMC_SLNO and BM_NO.
            Return FillTable("SELECT DISTINCT r.pt_no AS ""PT_NO"", p.ptc_name AS ""PTC_NAME"", r.pr_date AS ""BMD_DATE"", " &
                "COALESCE(date_part('year', age(p.ptd_dob)), 0)::int AS ""PTN_YEARAGE"", COALESCE(date_part('month', age(p.ptd_dob)), 0)::int AS ""PTN_MONTHAGE"", " &
                "COALESCE(date_part('day', age(p.ptd_dob)), 0)::int AS ""PTN_DAYAGE"", p.ptc_sex AS ""PTC_SEX"", r.pr_slno::text AS ""BMC_SLNO"", " &
                "r.pr_slno::text AS ""BM_NO"", r.pr_cacr AS ""BMC_CACR"", p.ptc_prefix AS ""Prefix"", r.pr_ipop AS ""BMC_IPOP"", t.pg_alias AS ""PGC_ALIAS"", " &
                "s.smc_date AS ""SMC_DATE"", t.pd_barcodechar AS ""PDC_BARCODECHAR"", COALESCE(d.do_name, '') AS ""DOC_NAME"", p.ptc_servno AS ""PTC_SERVNO"", " &
                "t.sm_code AS ""SM_CODE"", t.pd_alias AS ""MAINALIAS"" " & ItemsSql & "LEFT JOIN doctor d ON d.do_code = r.do_code " &
                "WHERE r.pr_slno::text = ANY(@p0) AND s.smc_id IS NOT NULL ORDER BY ""BMC_SLNO"", ""SMC_DATE"", ""MAINALIAS""",
                SplitQuotedList(PrSlnoList))
        End Function

        ''' <summary>Gives the ticked tests of one request that share a sample type one new sample number.</summary>
        Public Function GenerateMultiSampleNumber(ByVal Samples As List(Of SampleCollectionDto)) As Boolean
            ' An empty list returns False before any connection is opened.
            If Samples.Count = 0 Then Return False
            ' All numbers and inserts share one transaction. An exception before Commit disposes
            ' it uncommitted, so no sample row of the call stays. Sequence values taken by nextval
            ' are not given back.
            Using Connection As NpgsqlConnection = OpenConnection(), Transaction As NpgsqlTransaction = Connection.BeginTransaction()
                ' Maps "request|sample type" to the number given to that group in this call.
                Dim SampleTypes As New Dictionary(Of String, String)
                For Each Sample As SampleCollectionDto In Samples
                    ' The type comes from the main test, so every sub test of TCBC shares TCBC's
                    ' type. A test code not found gives "", which still forms a group.
                    Dim SampleType As String = Convert.ToString(NewCommand(Connection, Transaction, "SELECT sm_code FROM test WHERE pd_code = @p0", {Sample.MainPdCode}).ExecuteScalar())
                    ' For example, request 12 with TCBC and TGLU (both TBL) gives key "12|TBL" for
                    ' each, so one number; TURE gives "12|TUR" and a second number.
                    Dim GroupKey As String = Sample.BillSlno & "|" & SampleType
                    If Not SampleTypes.ContainsKey(GroupKey) Then
                        SampleTypes(GroupKey) = Convert.ToString(NewCommand(Connection, Transaction, "SELECT nextval('sample_number_seq')", {}).ExecuteScalar())
                    End If
                    ' One sample row per sub test, and BillCnt becomes the item number the row
                    ' joins on.
                    NewCommand(Connection, Transaction, "INSERT INTO sample (smc_slno, pr_slno, prn_itemslno, sub_pdcode, ou_code, us_code) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)",
                        {SampleTypes(GroupKey), CInt(Sample.BillSlno), CInt(Sample.BillCnt), Sample.SubPdCode, Sample.DestinationOutlet, Sample.UserCode}).ExecuteNonQuery()
                Next
                Transaction.Commit()
            End Using
            Return True
        End Function

        ''' <summary>Queues the labels for the label printer; returns "" or a message for the user.</summary>
        Public Function SaveBarCodeData(ByVal Labels As List(Of SampleCollectionPrintDto)) As String
            ' The message is returned to the caller as is, and nothing is stored.
            If Labels.Count = 0 Then Return "No sample found to print"
            ' Every label goes in under one transaction, so either all rows are queued or, on an
            ' exception, none.
            Using Connection As NpgsqlConnection = OpenConnection(), Transaction As NpgsqlTransaction = Connection.BeginTransaction()
                For Each Label As SampleCollectionPrintDto In Labels
                    NewCommand(Connection, Transaction, "INSERT INTO barcode_print (pt_no, ptc_name, age, gender, bill_type, patient_type, bill_no, bmc_slno, sample_no, " &
                        "sample_char, sample_type, no_copy, sample_date, service_no, doc_name, us_code) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15)",
                        {Label.Ptno, Label.Ptname, Label.Age, Label.Gender, Label.BillType, Label.PType, Label.Bilno, Label.bmcslno, Label.SampleNo,
                         Label.SampleChar, Label.SampleType, CInt(Label.NoCopy), Label.SampleDate, Label.ServiceNo, Label.DocName, Label.UserCode}).ExecuteNonQuery()
                Next
                Transaction.Commit()
            End Using
            Return ""
        End Function

        ''' <summary>Removes the tests' sample numbers and logs each removal; False, and nothing removed, when one is no longer there.</summary>
        Public Function DeleteSampleNumber(ByVal Samples As List(Of SampleCollectionDto)) As Boolean
            ' An empty list commits nothing and returns True.
            Using Connection As NpgsqlConnection = OpenConnection(), Transaction As NpgsqlTransaction = Connection.BeginTransaction()
                For Each Sample As SampleCollectionDto In Samples
                    ' A row is removed only when request, item, sub test and sample number all
                    ' match. When none matches, Return leaves the Using before Commit, so
                    ' deletions already made in this call are rolled back with the transaction.
                    If NewCommand(Connection, Transaction, "DELETE FROM sample WHERE pr_slno = @p0 AND prn_itemslno = @p1 AND sub_pdcode = @p2 AND smc_slno = @p3",
                            {CInt(Sample.BillSlno), CInt(Sample.BillCnt), Sample.SubPdCode, Sample.SampleNo}).ExecuteNonQuery() = 0 Then Return False
                    ' The log row is written in the same transaction as its deletion, so a
                    ' rolled-back deletion leaves no log row.
                    NewCommand(Connection, Transaction, "INSERT INTO sample_delete_log (smc_slno, pr_slno, prn_itemslno, pd_code, sub_pdcode, pt_no, ptc_name, smc_date, " &
                        "sample_name, remarks, us_code, mh_code, user_name, domain_name, machine_name, app_name) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14, @p15)",
                        {Sample.SampleNo, CInt(Sample.BillSlno), CInt(Sample.BillCnt), Sample.MainPdCode, Sample.SubPdCode, Sample.PatientID, Sample.PatientName, Sample.Sampledate,
                         Sample.SampleName, Sample.Remarks, Sample.UserCode, Sample.MultiHospitalCode, Sample.UserName, Sample.UserDomainName, Sample.MachineName, Sample.AppName}).ExecuteNonQuery()
                Next
                Transaction.Commit()
            End Using
            Return True
        End Function

        Public Function GetReferenceHospital(ByVal RhCode As String) As DataTable
            Return FillTable("SELECT rh_code AS ""RH_CODE"", rh_name AS ""RH_NAME"" FROM ref_hospital WHERE rh_code = @p0", RhCode)
        End Function

        ''' <summary>
        ''' Among doctors flagged default, the lowest code wins; GetScalar gives "" when there is
        ''' none.
        ''' </summary>
        Public Function FillDefaultDoctor() As String
            Return GetScalar("SELECT do_code FROM doctor WHERE do_default = 'Y' ORDER BY do_code LIMIT 1")
        End Function

        ''' <summary>Stores the tests as a request (a new one when PrSlno is ""), sent to the old request's lab outlet,
        ''' and marks the old request's rejected samples as re-ordered. Returns the request number.</summary>
        Public Function SaveBillingDetail(ByVal PrSlno As String, ByVal Tests As List(Of LabBillingDto), ByVal OldPrSlno As String) As String
            ' An empty list stores nothing and gives "", the same value the caller passes for "no
            ' request yet".
            If Tests.Count = 0 Then Return ""
            Using Connection As NpgsqlConnection = OpenConnection(), Transaction As NpgsqlTransaction = Connection.BeginTransaction()
                Dim Head As LabBillingDto = Tests(0)
                If PrSlno = "" Then
                    ' The outlet is copied from the old request by subquery, and is NULL when that
                    ' request is missing. OldPrSlno goes through CInt, so it must be numeric.
                    ' RETURNING hands back the new request number.
                    PrSlno = Convert.ToString(NewCommand(Connection, Transaction, "INSERT INTO request (mh_code, rh_code, pt_no, do_code, rfdocode, ou_code, pr_module, pr_priority, us_code) " &
                        "VALUES (@p0, @p1, @p2, @p3, @p4, (SELECT ou_code FROM request WHERE pr_slno = @p5), @p6, @p7, @p8) RETURNING pr_slno",
                        {Head.PRC_MHCODE, Head.PRC_RHCODE, Head.PT_NO, Head.DO_CODE, Head.PRC_RFDOCODE, CInt(OldPrSlno), Head.PRC_MODULE, Head.PRC_PRIORITY, Head.US_CODE}).ExecuteScalar())
                End If
                ' Each insert takes the request's highest item number plus one, so TCBC then TGLU
                ' on a new request become items 1 and 2. An existing request continues after its
                ' last item.
                For Each Test As LabBillingDto In Tests
                    NewCommand(Connection, Transaction, "INSERT INTO request_item (pr_slno, prn_itemslno, pd_code, prn_qty, prn_remarks) " &
                        "SELECT @p0, COALESCE(max(prn_itemslno), 0) + 1, @p1, @p2, @p3 FROM request_item WHERE pr_slno = @p0",
                        {CInt(PrSlno), Test.PD_CODE, CInt(Test.PRN_QTY), Test.REMARKS}).ExecuteNonQuery()
                Next
                ' Every rejected sample of the old request is flagged, whichever tests were
                ' passed. The flag takes them out of the rejected filters above.
                NewCommand(Connection, Transaction, "UPDATE sample SET smc_reordered = 'Y' WHERE pr_slno = @p0 AND smc_status = 'R'", {CInt(OldPrSlno)}).ExecuteNonQuery()
                Transaction.Commit()
            End Using
            Return PrSlno
        End Function
    End Class
End Namespace
