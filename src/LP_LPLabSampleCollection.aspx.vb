Imports System.Web
Imports System.Web.Services
Imports System.Web.Configuration
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Linq

Imports System.Collections.Generic
Imports System.Collections
Imports System.Configuration
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain

Partial Class LP_LPLabSampleCollection
    Inherits System.Web.UI.Page

    Public BarCodePopup As String
    Dim mhCodeValue As String
    Dim counterCode As String
    Dim hdprSlno As String = ""
    Dim userCode As String
    Dim billDate As DateTime
    Dim decimalCount As Integer = 2
    ''' <summary>
    ''' Shared helper for every request-level chore on this page: session checks, injecting client
    ''' script, parsing and formatting dates, reading the client IP and writing to the log file.
    ''' </summary>
    Dim _genFn As New GenFunction
    Dim FinYr As String
    Public Timeval As String = ""
    Dim dSender As Button
    Dim DE As EventArgs
    ''' <summary>
    ''' CheckLPSession runs before anything else so every path below can read the Session keys it
    ''' relies on (LPRHCode, HoCode, UserCode).
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        _genFn.CheckLPSession()

        ' The first load fills the date range and binds the request list. Every postback instead
        ' rebuilds the dynamic test table from the checked repeater rows. That table and its
        ' checkboxes are created in code, so they must be recreated on each request. Otherwise
        ' btSave_Click, btnRegenerate_ServerClick and ValidatePage would find no controls by ID,
        ' and the browser's posted checkbox states would have nothing to bind to.
        If IsPostBack = False Then
            ' Both boxes use the invariant culture with the "dd/MM/yyyy" pattern, so the
            ' separators stay as slashes whatever the server culture. This is the same pattern
            ' LoadRequestDetails uses when it parses them back.
            txtFdate.Value = DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            txtTdate.Value = DateTime.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            LoadRequestDetails()
            ' CheckActive is a page script that runs once, after the initial bind only.
            _genFn.RunScript(Me, "CheckActive();", True)

        Else
            LoadDetlRep()
        End If
    End Sub
    ''' <summary>
    ''' Page_Load has already rebuilt the detail table from the old repeater rows. This handler
    ''' re-queries and rebinds the repeater, then clears the placeholder and rebuilds the detail
    ''' table. That way the details follow the checkbox states of the newly bound rows, not the
    ''' previous list.
    ''' </summary>
    Protected Sub btnshow_ServerClick(sender As Object, e As EventArgs) Handles btnshow.ServerClick
        LoadRequestDetails()
        plhtests.Controls.Clear()
        LoadDetlRep()
    End Sub
    ''' <summary>
    ''' The order matters: LoadDetlRep writes the quoted list of selected request serials into
    ''' hidbmcslno, and LoadSampleCollectionGrid then reads that list back.
    ''' </summary>
    Protected Sub btdummy_ServerClick(sender As Object, e As EventArgs) Handles btdummy.ServerClick
        LoadDetlRep()
        LoadSampleCollectionGrid(hidbmcslno.Value)
    End Sub
    ''' <summary>
    ''' Fills the request repeater for the date range and the text filters. The hidverification mode
    ''' ("Rejected", "Partial", "Generated" or anything else) decides which action buttons appear
    ''' and which rows are kept. It also refreshes the badge that counts rejected requests.
    ''' </summary>
    Public Sub LoadRequestDetails()
        Try

            Dim DtPendingReq As DataTable
            Dim DtBillDetails As DataTable
            Dim fdate As New DateTime
            Dim _ToDate As New DateTime
            Dim LPBLL As New LabPortalBLL
            ' ConvertToDate fills fdate and _ToDate by reference from the two text boxes, using
            ' the same "dd/MM/yyyy" pattern they were written with.
            _genFn.ConvertToDate(txtFdate.Value, fdate, "dd/MM/yyyy")
            _genFn.ConvertToDate(txtTdate.Value, _ToDate, "dd/MM/yyyy")

            ' For example, a From date of 05/03 with a To date of 01/03 shows the warning, resets
            ' both boxes to today and returns at once. The repeater and the rejected badge are
            ' left as they were on the previous bind.
            If fdate > _ToDate Then
                _genFn.RunScript(Me, "ShowError('Warning','From date should not be greater than To date')", True)
                txtFdate.Value = _genFn.GetDateString(DateTime.Now, "dd/MM/yyyy")
                txtTdate.Value = _genFn.GetDateString(DateTime.Now, "dd/MM/yyyy")
                Exit Sub
            End If

            Dim PatientId As String = ""

            ' A typed patient number is normalised through PatientBLL and written back, so the box
            ' shows the same form that is sent to the query. An empty box leaves PatientId as ""
            ' (no patient filter).
            If txtID.Value.Trim.Length > 0 Then
                PatientId = (New PatientBLL).PatientNumberConvert(txtID.Value)
                txtID.Value = PatientId
            End If

            Dim Rejected As String = ""

            ' Rejected mode hides the barcode, delete, dispatch and generate buttons, and hides
            ' the repeater's select-all box through its rendered client ID. btnRegenerate is not
            ' set here; GetBillDetailsByBillNo shows it later, once a selected request has no rows
            ' still lacking a sample number.
            If hidverification.Value = "Rejected" Then
                Rejected = "Y"
                btnbarCode.Visible = False
                btndel.Visible = False
                btnDispatch.Visible = False
                btnTempButton.Visible = False

                _genFn.RunScript(Me, "$('#ContentPlaceHolder1_RptBillDetails_chkAll').hide();", True)
            Else
                btnbarCode.Visible = True
                btndel.Visible = True
                btnDispatch.Visible = True
                btnTempButton.Visible = True
                btnRegenerate.Visible = False
                _genFn.RunScript(Me, "$('#ContentPlaceHolder1_RptBillDetails_chkAll').show();", True)
            End If

            ' Single quotes in the typed filters are doubled before they reach the BLL. Rejected
            ' is "Y" in Rejected mode and "" otherwise.
            DtPendingReq = LPBLL.GetPendingProcedureRequestsForSampleGeneration(Session("LPRHCode"), Session("HoCode"), fdate, _ToDate, PatientId.Replace("'", "''"), txtPatName.Value.Replace("'", "''"), txtmobileno.Value.Replace("'", "''"), txtrefclinicmrnno.Value.Replace("'", "''"), txtsampleno.Value.Replace("'", "''"), Rejected)
            ' This drops every request for which GetPendingproceduresDetails returns no rows, so
            ' only requests that still have procedure details reach the repeater.
            DtPendingReq = CheckIfSamplesFullyAccepted(DtPendingReq)
            Dim DtAllocatedSlno As New DataTable
            If DtPendingReq.Rows.Count > 0 Then

                ' The split compares SampleCount with ActualCount. For example, 2 of 3 or 0 of 0
                ' counts as Partial, while 3 of 3 counts as Generated. Any other mode keeps every
                ' row. Select().CopyToDataTable throws when nothing matches, so each branch checks
                ' Length first. With no match, the empty table made above is bound and the
                ' repeater shows no rows.
                If hidverification.Value = "Partial" Then
                    If DtPendingReq.Select("SampleCount<>ActualCount or SampleCount=0").Length > 0 Then
                        DtAllocatedSlno = DtPendingReq.Select("SampleCount<>ActualCount or SampleCount=0").CopyToDataTable
                    End If
                ElseIf hidverification.Value = "Generated" Then
                    If DtPendingReq.Select("SampleCount=ActualCount and SampleCount<>0").Length > 0 Then
                        DtAllocatedSlno = DtPendingReq.Select("SampleCount=ActualCount and SampleCount<>0").CopyToDataTable
                    End If
                Else
                    DtAllocatedSlno = DtPendingReq
                End If
            End If
            RptBillDetails.DataSource = DtAllocatedSlno
            RptBillDetails.DataBind()

            ' The second query always passes "Y", so the badge counts rejected requests within the
            ' same filters whatever the current mode. The badge is hidden when the count is zero.
            Dim dt As DataTable = LPBLL.GetPendingProcedureRequestsForSampleGeneration(Session("LPRHCode"), Session("HoCode"), fdate, _ToDate, PatientId.Replace("'", "''"), txtPatName.Value.Replace("'", "''"), txtmobileno.Value.Replace("'", "''"), txtrefclinicmrnno.Value.Replace("'", "''"), txtsampleno.Value.Replace("'", "''"), "Y")
            If dt.Rows.Count > 0 Then
                spnRejectCnt.InnerHtml = dt.Rows.Count
                spnRejectCnt.Visible = True
            Else
                spnRejectCnt.InnerHtml = ""
                spnRejectCnt.Visible = False
            End If
        Catch ex As Exception
            _genFn.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            _genFn.RunScript(Me, "ShowError('Warning','Error on loading results ');", True)
        End Try
    End Sub
    ''' <summary>
    ''' Builds a comma-separated list of single-quoted request serials from the checked repeater
    ''' rows. For example, checked rows 101 and 105 give "'101','105'" once the trailing comma is
    ''' trimmed. Inner quotes are doubled so the list can go straight into an SQL-style IN clause.
    ''' It is kept in hidbmcslno, where GetBillDetailsByBillNo uses it in a DataTable filter and
    ''' btdummy and GenerateSampleNumber pass it to LoadSampleCollectionGrid.
    ''' </summary>
    Public Sub LoadDetlRep()
        Dim PrSlNo As String = ""
        Dim PtNo As String = ""
        For Itm As Integer = 0 To RptBillDetails.Items.Count - 1
            Dim chk As HtmlInputCheckBox = DirectCast(RptBillDetails.Items(Itm).FindControl("chkItems"), HtmlInputCheckBox)

            If chk.Checked = True Then
                PrSlNo = PrSlNo & "'" & DirectCast(RptBillDetails.Items(Itm).FindControl("hidPrSlno"), HtmlInputHidden).Value.Replace("'", "''") & "',"
                PtNo = PtNo & "'" & DirectCast(RptBillDetails.Items(Itm).FindControl("hidPatientNo"), HtmlInputHidden).Value.Replace("'", "''") & "',"
            End If
        Next
        PrSlNo = PrSlNo.TrimEnd(",")
        hidbmcslno.Value = PrSlNo
        PtNo = PtNo.TrimEnd(",")

        LoadTest(PtNo, PrSlNo)
    End Sub
    ''' <summary>
    ''' With no request selected, an empty DataTable is drawn. The placeholder then still holds a
    ''' tblRequestDetails with only its header row.
    ''' </summary>
    Private Sub LoadTest(Optional PtNo As String = "", Optional PrSlNo As String = "")
        Dim SampleCollectionBLL As New SampleCollectionBLL
        If PrSlNo <> "" Then
            GetBillDetailsByBillNo(PrSlNo, Session("HoCode"), Session("LPRHCode"))
        Else
            DrawTest(New DataTable)
        End If

    End Sub
    ''' <summary>
    ''' Loads the procedure rows for the quoted serial list and works out each row's duration in
    ''' minutes. It then draws the test table and sets the generate, delete and regenerate buttons
    ''' according to whether any selected row still lacks a sample number.
    ''' </summary>
    Private Sub GetBillDetailsByBillNo(ByVal PrSlNo As String, Optional ByVal MhCode As String = "", Optional ByVal RhCode As String = "")
        Dim dRowQuantity As Integer = 0
        Dim DtSub As New DataTable
        Dim dTotalAllowable As Double
        Dim drHead As DataRow
        Dim sAge As String
        Dim sSex As String = ""
        Dim sServiceNo As String = ""
        Dim sDoCode As String = ""
        Dim dRowReceived As Integer = 0
        Dim dRowActual As Integer = 0
        Dim dRowTotal As Integer
        Dim SampleCollectionBLL As New SampleCollectionBLL
        Dim LPBLL As New LabPortalBLL
        Try
            _genFn.CheckSession()
            Dim DtHead As DataTable
            drHead = Nothing
            Dim Rejected As String = "N"

            Dim RejectRequest As String = ""
            ' Only Rejected mode asks the BLL for rejected details; every other mode passes "".
            If hidverification.Value = "Rejected" Then
                RejectRequest = "Y"
            End If
            Dim DtData As New DataTable
            DtHead = LPBLL.GetPendingproceduresDetails(PrSlNo, MhCode, RhCode, RejectRequest)

            ' The new column has no type given, so it stores strings. Examples: Duration 2 with
            ' Dur_Type "D" gives 2*24*60 = 2880. Duration 3 with "H" gives 180. Any other type
            ' copies Duration as it is. A null Dur_Type leaves calcduration as DBNull.
            DtHead.Columns.Add("calcduration")
            If DtHead.Rows.Count > 0 Then
                For row As Integer = 0 To DtHead.Rows.Count - 1
                    drHead = DtHead.Rows(row)

                    If Not IsDBNull(DtHead.Rows(row)("Dur_Type")) Then
                        If DtHead.Rows(row)("Dur_Type") = "D" Then
                            drHead("calcduration") = (drHead("Duration") * 24) * 60
                        ElseIf DtHead.Rows(row)("Dur_Type") = "H" Then
                            drHead("calcduration") = (drHead("Duration") * 60)
                        Else
                            drHead("calcduration") = drHead("Duration")
                        End If
                    End If
                Next

                Dim dv As New DataView(DtHead)
                Dim DtBillHead As DataTable = dv.ToTable(True, "PT_NO", "PRD_DATE", "PROMASTSLNO", "SMC_SLNO")
                ' ToTable with distinct=True removes rows that repeat across all listed columns.
                ' DrawTest reads these columns by name, so the list must include every column it
                ' uses.
                Dim DtSubDRs As DataTable = dv.ToTable(True, "Sample", "Main", "Sub", "SMC_SLNO", "Dur_Type", "PROMASTSLNO", "PD_CODE", "TSC_PDCODESUB", "calcduration", "Duration", "PRN_ITEMSLNO", "LABOUTLET", "PT_NO", "PTC_NAME", "REFDOCCODE")

                DrawTest(DtSubDRs)
                ' The filter checks whether any selected request still has a row without a sample
                ' number. For example, hidbmcslno "'101','105'" gives "[PROMASTSLNO] IN
                ' ('101','105') AND [SMC_SLNO] IS NULL". An empty hidbmcslno cannot reach this
                ' line, because LoadTest only calls this method when the list is non-empty.
                Dim SmcCnt As Integer = DtHead.Select("[PROMASTSLNO] IN (" & hidbmcslno.Value & ") AND [SMC_SLNO] IS NULL").Count
                btnRegenerate.Visible = False

                ' If some rows still lack numbers, generation is enabled and delete is hidden. If
                ' every row has a number, generation is disabled. In normal mode delete and
                ' barcode are then revealed by removing their inline display style; in Rejected
                ' mode only regenerate is shown.
                If SmcCnt > 0 Then
                    btnTempButton.Disabled = False
                    btndel.Visible = False
                Else
                    btnTempButton.Disabled = True

                    If RejectRequest <> "Y" Then
                        btndel.Visible = True
                        btndel.Style.Remove("display")
                        btnbarCode.Style.Remove("display")
                    Else
                        btnRegenerate.Visible = True
                    End If


                End If
            End If
            dRowReceived = 0
            dRowTotal = 0
        Catch ex As Exception
            _genFn.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            _genFn.RunScript(Me, "ShowError('Warning','Error on loading results ');", True)
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds tblRequestDetails in plhtests. There is one header row, then one patient band per
    ''' distinct request, then one detail row per data row. SlNo runs from 1 across all requests and
    ''' is the suffix of every control ID in a row. GenerateSampleNumber, ValidatePage and
    ''' btnRegenerate_ServerClick rely on this when they look up rows 1 to TotalCount-1. The DtSub
    ''' parameter is not read.
    ''' </summary>
    Private Sub DrawTest(ByVal DtData As DataTable, Optional ByVal DtSub As DataTable = Nothing)

        Dim tbl As New Table
        Dim HdTotal As Integer
        Dim PtSlno As Integer
        Dim SlNo As Integer = 1
        Dim dr As DataRow
        ' The placeholder is cleared first so it never holds two controls with the ID
        ' tblRequestDetails, which the readers find through FindControl.
        plhtests.Controls.Clear()
        tbl.CellPadding = "5"
        tbl.CellSpacing = "0"
        tbl.Attributes.Add("class", "CommonTable TblDetl")
        tbl.ID = "tblRequestDetails"
        tbl.Style.Add("margin-bottom", "25px")
        tbl.Style.Add("margin-top", "2px")
        tbl.Style.Add("line-height", "15px")
        tbl.Style.Add("cursor", "pointer")
        tbl.Style.Add("text-align", "left")
        tbl.Style.Add("width", "100%")

        Dim thRhead As New TableRow
        thRhead.Style.Add("background-color", "#e3e2e2")
        thRhead.TableSection = TableRowSection.TableHeader

        Dim thSlno As New TableCell
        thSlno.Style.Add("width", "4%")
        thSlno.Text = "<b>Sl#</b>"
        thRhead.Controls.Add(thSlno)

        Dim thSample As New TableCell
        thSample.Style.Add("width", "10%")
        thSample.Text = "<b>Sample</b>"
        thRhead.Controls.Add(thSample)

        Dim thMain As New TableCell
        thMain.Style.Add("width", "10%")
        thMain.Text = "<b>Main</b>"
        thRhead.Controls.Add(thMain)

        Dim thSub As New TableCell
        thSub.Style.Add("width", "10%")
        thSub.Text = "<b>Sub</b>"
        thRhead.Controls.Add(thSub)

        Dim thsno As New TableCell
        thsno.Style.Add("width", "10%")
        thsno.Text = "<b>Generate Sample#</b>"
        thRhead.Controls.Add(thsno)

        Dim thDurn As New TableCell
        thDurn.Style.Add("width", "10%")
        thDurn.Text = "<b>Duration</b>"
        thRhead.Controls.Add(thDurn)
        Dim createRow As Boolean = False

        tbl.Controls.Add(thRhead)

        ' Records each sub procedure code already pre-checked anywhere in the table, across all
        ' patients. Later rows with the same code start unchecked.
        Dim al As New ArrayList

        If Not IsNothing(DtData) Then
            If DtData.Rows.Count > 0 Then

                Dim dv As New DataView(DtData)
                ' The distinct request, patient and name triples drive the patient bands. They are
                ' also kept in ViewState as HeaderTable, and the generate, validate and regenerate
                ' paths treat its absence as "No selection found".
                Dim DtHead As DataTable = dv.ToTable(True, "PROMASTSLNO", "PT_NO", "PTC_NAME")

                ViewState("HeaderTable") = DtHead
                HdTotal = 1


                If Not IsNothing(DtHead) Then
                    For i As Integer = 0 To DtHead.Rows.Count - 1
                        Dim bmcSlno As New ArrayList
                        Dim cnt As Integer = 1
                        Dim trPatient As New TableRow

                        Dim btcell As New TableCell
                        Dim DoCode As String = ""
                        Dim Gcode As String = ""
                        Dim pdcode As Object = Nothing
                        btcell.Style.Add("padding", "2px")
                        btcell.Style.Add("font-size", "12px")
                        btcell.Style.Add("text-align", "left")
                        btcell.Style.Add("background-color", "#dddddd8f")
                        btcell.Attributes.Add("class", "EnableSelection HeadClass")
                        ' For a non-null patient number, the patient is looked up and Rows(0) is
                        ' read directly. The lookup is therefore expected to return at least one
                        ' row for every patient number shown.
                        Dim PatientId As Object = DtHead.Rows(i)("PT_NO")
                        If Not IsDBNull(PatientId) Then
                            Dim PatientBLL As New PatientBLL
                            Dim DtPatient As DataTable = PatientBLL.GetPatientById(PatientId, "", "", "", "")
                            If Not IsDBNull(DtPatient.Rows(0)("DO_CODE")) Then
                                Gcode = CType(DtPatient.Rows(0)("DO_CODE"), String)

                            End If


                        End If





                        btcell.ColumnSpan = "9"

                        ' The name is HTML-encoded because a TableCell's Text is rendered as raw
                        ' markup. Long names are clipped by CSS at 150px, and the full name stays
                        ' in the title tooltip.
                        btcell.Text = "<div style='float:left;'> <b>Patient ID </b>" & DtHead.Rows(i)("PT_NO") & " -  " & "</div>" & "<div style='margin-left: 5px;max-width:150px;overflow:hidden;text-overflow:ellipsis;float:left;' title='" & HttpUtility.HtmlEncode(DtHead.Rows(i)("PTC_NAME").ToString) & "'>" & HttpUtility.HtmlEncode(DtHead.Rows(i)("PTC_NAME").ToString) & "</div>"
                        trPatient.Controls.Add(btcell)
                        tbl.Controls.Add(trPatient)

                        Dim j As Integer = 0
                        Dim cb As Integer = 0


                        Dim TstCountArr As New ArrayList


                        ' Selects the data rows that belong to this band's request.
                        ' CopyToDataTable would throw on an empty result, but every DtHead value
                        ' was taken from DtData itself, so each filter matches at least one row.
                        Dim DtFilter As DataTable = DtData.Select("PROMASTSLNO='" & DtHead.Rows(i)("PROMASTSLNO").ToString & "'").CopyToDataTable
                        If Not IsNothing(DtFilter) Then
                            For Each drData As DataRow In DtFilter.Rows
                                Dim tr1 As New TableRow


                                Dim tdSlno As New TableCell
                                tdSlno.Style.Add("width", "4%")
                                ' SlNo is not reset per patient. For example, two requests with 2
                                ' and 3 rows are numbered 1 to 5.
                                tdSlno.Text = SlNo.ToString
                                tr1.Controls.Add(tdSlno)


                                Dim td_Sample As New TableCell
                                td_Sample.Style.Add("width", "10%")
                                td_Sample.Attributes.Add("valign", "top")
                                Dim newsample As New Label

                                ' Sample, Main, Sub and Duration text longer than 10 characters is
                                ' cut to its first 10 characters plus "...". For example, "Whole
                                ' Blood EDTA" (16 characters) shows "Whole Bloo...". The text is
                                ' then proper-cased, and the full value stays in the title
                                ' tooltip.
                                Dim sampleAlias As String = drData("Sample").ToString
                                If sampleAlias.Trim.Length > 10 Then
                                    sampleAlias = Left(sampleAlias, 10).Trim + "..."
                                End If

                                newsample.Text = StrConv(sampleAlias, VbStrConv.ProperCase)
                                newsample.ID = "lblSample_" + CStr(SlNo)
                                newsample.Attributes.Add("title", drData("Sample").ToString)

                                td_Sample.Controls.Add(newsample)

                                tr1.Controls.Add(td_Sample)



                                Dim td_Main As New TableCell


                                td_Main.Style.Add("width", "10%")
                                td_Main.Attributes.Add("valign", "top")

                                Dim newMain As New HtmlGenericControl("div")
                                Dim mainalias As String = drData("Main").ToString
                                If mainalias.Trim.Length > 10 Then
                                    mainalias = Left(mainalias, 10).Trim + "..."
                                End If
                                newMain.Style.Add("max-width", "60px")
                                newMain.Style.Add("text-overflow", "ellipsis")
                                newMain.Style.Add("overflow", "hidden")
                                newMain.Style.Add("white-space", "nowrap")
                                newMain.InnerHtml = StrConv(mainalias, VbStrConv.ProperCase)
                                newMain.ID = "lblMain_" + CStr(SlNo)
                                newMain.Attributes.Add("title", drData("Main").ToString)

                                td_Main.Controls.Add(newMain)

                                tr1.Controls.Add(td_Main)


                                Dim td_Sub As New TableCell
                                td_Sub.Style.Add("width", "10%")
                                td_Sub.Attributes.Add("valign", "top")
                                td_Sub.Attributes.Add("class", "EnableSelection")

                                Dim subTypDiv As New HtmlGenericControl("div")
                                Dim subAlias As String = drData("Sub").ToString
                                If subAlias.Trim.Length > 10 Then
                                    subAlias = Left(subAlias, 10).Trim + "..."
                                End If
                                subTypDiv.Style.Add("max-width", "60px")
                                subTypDiv.Style.Add("text-overflow", "ellipsis")
                                subTypDiv.Style.Add("overflow", "hidden")
                                subTypDiv.Style.Add("white-space", "nowrap")
                                ' The sub name is set through InnerText, which encodes it; the
                                ' main name above is set through InnerHtml.
                                subTypDiv.InnerText = StrConv(subAlias, VbStrConv.ProperCase)
                                subTypDiv.ID = "lblSub_" + CStr(SlNo)
                                subTypDiv.Attributes.Add("title", drData("Sub").ToString)

                                td_Sub.Controls.Add(subTypDiv)
                                tr1.Controls.Add(td_Sub)

                                Dim td_SampleNo As New TableCell
                                td_SampleNo.Style.Add("width", "10%")
                                td_SampleNo.Attributes.Add("valign", "top")

                                ' The read-only box shows the sample number already generated, or
                                ' stays blank when SMC_SLNO is null.
                                Dim txtSlno As New TextBox
                                If Not IsDBNull(drData("SMC_SLNO")) Then
                                    txtSlno.Text = drData("SMC_SLNO")
                                Else
                                    txtSlno.Text = ""
                                End If
                                txtSlno.ID = "txtSampleNo_" + CStr(SlNo)
                                txtSlno.Style.Add("width", "45%")
                                txtSlno.Style.Add("border", "none")
                                txtSlno.Style.Add("box-shadow", "none")
                                txtSlno.Style.Add("background", "white")
                                txtSlno.ReadOnly = True
                                td_SampleNo.Controls.Add(txtSlno)

                                Dim myCheck As New HtmlInputCheckBox

                                ' A row that already has a sample number is disabled. It is
                                ' checked only in Rejected mode, so regeneration picks it up. A
                                ' row without a number is checked unless an earlier row had the
                                ' same sub procedure code. For example, sub codes A, B, A give
                                ' checked, checked, unchecked, so a shared sub code is not
                                ' generated twice by default.
                                If Not IsDBNull(drData("SMC_SLNO")) Then
                                    If hidverification.Value = "Rejected" Then
                                        myCheck.Checked = True
                                    Else
                                        myCheck.Checked = False
                                    End If
                                    myCheck.Disabled = True
                                Else
                                    If al.Contains(drData("tsc_pdcodesub").ToString) = True Then
                                        myCheck.Checked = False
                                    Else
                                        myCheck.Checked = True
                                    End If
                                    al.Add(drData("tsc_pdcodesub").ToString)
                                End If

                                ' Each ID ends in the row's SlNo. Renaming any ID here also means
                                ' changing the matching string in GenerateSampleNumber,
                                ' ValidatePage and btnRegenerate_ServerClick.
                                myCheck.ID = "ChkGenSlno_" + CStr(SlNo)
                                myCheck.Attributes.Add("class", "chkselall")
                                myCheck.Style.Add("margin-bottom", "2px")
                                td_SampleNo.Controls.Add(myCheck)

                                tr1.Controls.Add(td_SampleNo)


                                Dim td_Duration As New TableCell
                                td_Duration.Style.Add("width", "10%")

                                td_Duration.Attributes.Add("valign", "top")

                                Dim dvDuration As New Label
                                Dim duration As String = drData("Duration").ToString
                                If duration.Trim.Length > 10 Then
                                    duration = Left(duration, 10).Trim + "..."
                                End If
                                Dim durationtype As String = drData("Dur_Type").ToString
                                If durationtype.Trim.Length > 10 Then
                                    durationtype = Left(durationtype, 10).Trim + "..."
                                End If
                                dvDuration.Text = duration + durationtype
                                td_Duration.Controls.Add(dvDuration)

                                tr1.Controls.Add(td_Duration)

                                ' A near-zero-width cell carries the row's keys as hidden inputs.
                                ' The postback handlers read them back by ID to build their DTOs.
                                Dim tdhidden As New TableCell
                                tdhidden.Style.Add("width", "0.01%")
                                tdhidden.Attributes.Add("valign", "top")
                                Dim hidPrSlnoItem As New HtmlInputHidden
                                hidPrSlnoItem.ID = "hidpr_slno_" + CStr(SlNo)
                                hidPrSlnoItem.Value = drData("PROMASTSLNO").ToString
                                tdhidden.Controls.Add(hidPrSlnoItem)
                                Dim hidpdcode As New HtmlInputHidden

                                hidpdcode.ID = "hidMainpdcode_" + CStr(SlNo)
                                hidpdcode.Value = drData("PD_CODE").ToString
                                tdhidden.Controls.Add(hidpdcode)


                                Dim hidPatientID As New HtmlInputHidden
                                hidPatientID.ID = "hdnPatientID_" + CStr(SlNo)
                                hidPatientID.Value = drData("PT_NO").ToString
                                tdhidden.Controls.Add(hidPatientID)


                                Dim hdnrefDocode As New HtmlInputHidden
                                ' This ID has no underscore before the number, and
                                ' btnRegenerate_ServerClick looks it up in exactly that form.
                                hdnrefDocode.ID = "hdnrefDocode" + CStr(SlNo)
                                hdnrefDocode.Value = drData("REFDOCCODE").ToString
                                tdhidden.Controls.Add(hdnrefDocode)

                                Dim hidmainpdcode As New HtmlInputHidden

                                hidmainpdcode.ID = "hidpdcodemn_" + CStr(SlNo)
                                hidmainpdcode.Value = drData("PD_CODE").ToString
                                tdhidden.Controls.Add(hidmainpdcode)

                                Dim hidsubpdcode As New HtmlInputHidden

                                hidsubpdcode.ID = "hidsubpdcode_" + CStr(SlNo)
                                hidsubpdcode.Value = drData("TSC_PDCODESUB").ToString
                                tdhidden.Controls.Add(hidsubpdcode)


                                Dim hidbmccount As New HtmlInputHidden

                                hidbmccount.ID = "hidbmccount_" + CStr(SlNo)
                                hidbmccount.Value = drData("PRN_ITEMSLNO").ToString
                                tdhidden.Controls.Add(hidbmccount)


                                Dim SmcSlno As New HtmlInputHidden

                                SmcSlno.ID = "hidSmcSlno_" + CStr(SlNo)
                                ' For a DBNull SMC_SLNO, ToString gives an empty string, so a row
                                ' without a number posts an empty value.
                                SmcSlno.Value = drData("SMC_SLNO").ToString
                                tdhidden.Controls.Add(SmcSlno)
                                Dim hidOuCode As New HtmlInputHidden

                                ' Both hidden fields hold LABOUTLET. GenerateSampleNumber uses the
                                ' first as OriginalOuCode and the second, trimmed, as
                                ' DestinationOutlet.
                                hidOuCode.ID = "hidOuCode_" + CStr(SlNo)
                                hidOuCode.Value = drData("LABOUTLET").ToString
                                tdhidden.Controls.Add(hidOuCode)

                                Dim hidLocation As New HtmlInputHidden

                                hidLocation.ID = "hidLocation_" + CStr(SlNo)
                                hidLocation.Value = drData("LABOUTLET").ToString
                                tdhidden.Controls.Add(hidLocation)

                                tr1.Controls.Add(tdhidden)
                                tbl.Controls.Add(tr1)
                                SlNo += 1
                            Next


                        End If

                    Next
                    ' TotalCount ends at one more than the number of detail rows. For example, 3
                    ' rows leave SlNo at 4, and the readers loop from 1 to TotalCount-1 = 3.
                    ViewState("TotalCount") = SlNo
                End If
            End If
        End If
        plhtests.Controls.Add(tbl)
    End Sub
    ''' <summary>
    ''' When this runs, Page_Load has already rebuilt the table, and the posted checkbox states have
    ''' been applied to it.
    ''' </summary>
    Protected Sub btSave_Click(sender As Object, e As EventArgs) Handles btSave.Click
        GenerateSampleNumber()
    End Sub
    ''' <summary>
    ''' prSlno is the quoted serial list from hidbmcslno. Only samples not yet dispatched are kept.
    ''' For each distinct sample number, request serial and sample type it writes a raw HTML row for
    ''' the barcode dialog; IDs carry a zero-based index i, and the print quantity defaults to 1.
    ''' RptSample is bound to all samples not yet dispatched.
    ''' </summary>
    Private Sub LoadSampleCollectionGrid(prSlno As String)

        Dim sampleBLL As SampleCollectionBLL = New SampleCollectionBLL
        Dim LPBLL As New LabPortalBLL

        Dim dtSamples As DataTable = LPBLL.GetSamples(prSlno)
        If Not IsNothing(dtSamples) Then
            If dtSamples.Rows.Count > 0 Then
                ' If every sample is already dispatched, the table becomes Nothing. The else
                ' branch below then empties both the barcode body and the repeater.
                If dtSamples.Select("SMC_DISPATCHED is null").Count > 0 Then
                    dtSamples = dtSamples.Select("SMC_DISPATCHED is null").CopyToDataTable()
                Else
                    dtSamples = Nothing
                End If
            End If
        End If

        ' The barcode body is cleared before any rows are added, so rows from a previous request
        ' are not left behind when nothing qualifies.
        tbdybarcode.InnerHtml = String.Empty
        Dim strBarcode As String = ""

        If Not IsNothing(dtSamples) AndAlso dtSamples.Rows.Count > 0 Then
            btndel.Style.Remove("display")
            btnbarCode.Style.Remove("display")
            Dim i As Integer = 0
            Dim dv As New DataView(dtSamples)
            ' Distinct over sample number, request and sample type gives one barcode line per
            ' sample number, even when several procedure rows share it.
            For Each dr As DataRow In dv.ToTable(True, "SMC_SLNO", "PR_SLNO", "SAMPLE").Rows
                strBarcode = strBarcode & "<tr><td><input type='text' id='txtsampleNo_" & i & "' value='" & dr("SMC_SLNO") & "' style='border: none;width: 80%;' /> </td>" & _
                        "<td><input type='text' id='txtprintqty_" & i & "'style='width: 25%;' value='1' /></td><td><input type='hidden' id='hidbmcslno_" & i & "'style='width: 25%;' value='" & dr("PR_SLNO") & "' /></td><td><input type='hidden' id='hidSampleType_" & i & "'style='width: 25%;' value='" & dr("SAMPLE") & "' /></td><td><input style='text-align:center' type='checkbox' runat='server' id='chkBarcodeItems_" & i & "' onclick='CheckIfAllcheckboxChecked();' /></td></tr>"
                i = i + 1
            Next
            tbdybarcode.InnerHtml = strBarcode

            RptSample.DataSource = dtSamples
            RptSample.DataBind()
        Else
            RptSample.DataSource = Nothing
            RptSample.DataBind()
            tbdybarcode.InnerHtml = strBarcode
        End If

    End Sub
    ''' <summary>
    ''' Validates the selection and gathers one SampleCollectionDto per checked row of the dynamic
    ''' table. It sends them to the BLL in a single batch call. On success it redraws the details
    ''' and the barcode grid; on failure it shows an error and re-enables the generate button.
    ''' </summary>
    Private Sub GenerateSampleNumber()
        Dim LPBLL As New LabPortalBLL
        Try
            ' ValidatePage shows its own message when it fails, so this method then does nothing
            ' further. When it passes, at least one row is checked, so SampleList is never empty
            ' when sent.
            If ValidatePage() = True Then
                Dim SampleList As New List(Of SampleCollectionDto)
                Dim tbl As Table = CType(plhtests.FindControl("tblRequestDetails"), Table)
                Dim DthHead As DataTable = ViewState("HeaderTable")
                If IsNothing(DthHead) Then
                    _genFn.RunScript(Me, "ShowError('Warning','No selection found');", False)
                    Exit Sub
                End If
                Dim Totcnt As Double = Val(ViewState("TotalCount"))
                ' The loop covers exactly the rows DrawTest numbered, 1 to TotalCount-1. Rows
                ' disabled because they already have a number are skipped while unchecked.
                For row As Integer = 1 To Totcnt - 1
                    Dim sampleDto As New SampleCollectionDto
                    Dim chk As HtmlInputCheckBox = CType(tbl.FindControl("ChkGenSlno_" + CStr(row)), HtmlInputCheckBox)
                    If chk.Checked = True Then
                        sampleDto.BillSlno = CType(tbl.FindControl("hidpr_slno_" + CStr(row)), HtmlInputHidden).Value
                        sampleDto.MainPdCode = CType(tbl.FindControl("hidMainpdcode_" + CStr(row)), HtmlInputHidden).Value
                        sampleDto.SubPdCode = CType(tbl.FindControl("hidsubpdcode_" + CStr(row)), HtmlInputHidden).Value
                        sampleDto.UserCode = Session("UserCode").ToString.Trim
                        sampleDto.MultiHospitalCode = Session("HoCode").ToString.Trim
                        sampleDto.OriginalOuCode = CType(tbl.FindControl("hidOuCode_" + CStr(row)), HtmlInputHidden).Value
                        sampleDto.BillCnt = CType(tbl.FindControl("hidbmccount_" + CStr(row)), HtmlInputHidden).Value
                        ' Every DTO gets the fixed flags Marked "Y" and OutsideTest "N", blank
                        ' remarks and AppName "LR". MachineName holds the client's IP address.
                        ' Environment.UserDomainName is the domain of the server process, not the
                        ' browser's.
                        sampleDto.Marked = "Y"
                        sampleDto.OutsideTest = "N"
                        sampleDto.OutsideTestRemarks = ""
                        sampleDto.DestinationOutlet = CType(tbl.FindControl("hidLocation_" + CStr(row)), HtmlInputHidden).Value.Trim
                        sampleDto.UserDomainName = Environment.UserDomainName
                        sampleDto.MachineName = _genFn.GetClientIPAddress
                        sampleDto.AppName = "LR"
                        SampleList.Add(sampleDto)
                    End If
                Next

                Dim HasSampleGenerated As Boolean = LPBLL.GenerateMultiSampleNumber(SampleList)

                If HasSampleGenerated = True Then
                    _genFn.RunScript(Me, "ShowError('Info','Sample Number Generated Successfully.')", False)
                    ' After generation, the details are drawn again from fresh data, so the new
                    ' numbers appear and their checkboxes become disabled. LoadDetlRep also
                    ' refreshes hidbmcslno before the barcode grid reads it.
                    LoadDetlRep()
                    LoadSampleCollectionGrid(hidbmcslno.Value)

                Else
                    _genFn.RunScript(Me, "ShowError('Error','Failed to Generate Sample Number.')", False)
                    ' On failure the expiry element is hidden and generation is re-enabled, so the
                    ' user can try again.
                    _genFn.RunScript(Me, "$('#divExpTime').hide();", True)
                    btnTempButton.Disabled = False
                End If
            End If

        Catch ex As Exception
            _genFn.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            _genFn.RunScript(Me, "ShowError('Error','Failed to Generate Sample Number.')", False)
        End Try
    End Sub
    ''' <summary>
    ''' Returns "" for DBNull. A value longer than 30 characters after trimming becomes its first 30
    ''' characters plus "...". For example, a 35-character text becomes 33 characters. Any other
    ''' value is returned unchanged and converted to String by the return type.
    ''' </summary>
    Public Function TrimData(ByVal Val As Object) As String

        If IsDBNull(Val) Then
            Return ""
        ElseIf Val.ToString.Trim.Length > 30 Then
            Return Val.ToString.Substring(0, 30) & "..."
        Else
            Return Val
        End If
    End Function
    ''' <summary>
    ''' Counts the unchecked rows among 1 to TotalCount-1 and fails when every row is unchecked. For
    ''' example, TotalCount 4 with three unchecked rows gives 3 = 4-1 and fails. Rows disabled
    ''' because they already have a sample number count as unchecked, so a table where every row is
    ''' already numbered also fails.
    ''' </summary>
    Private Function ValidatePage() As Boolean
        Dim CheckSel As New ArrayList

        Dim tbl As Table = CType(plhtests.FindControl("tblRequestDetails"), Table)
        Dim DthHead As DataTable = ViewState("HeaderTable")

        If IsNothing(DthHead) Then
            _genFn.RunScript(Me, "ShowError('Warning','No selection found');", False)
            Return False
        End If
        Dim Totcnt As Double = Val(ViewState("TotalCount"))

        For row As Integer = 1 To Totcnt - 1
            Dim chk As HtmlInputCheckBox = CType(tbl.FindControl("ChkGenSlno_" + CStr(row)), HtmlInputCheckBox)
            If chk.Checked = False Then
                CheckSel.Add(1)
            End If
        Next

        If CheckSel.Count = Totcnt - 1 Then
            _genFn.RunScript(Me, "ShowError('Error','Please select a procedure')", False)
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Keeps only the request rows that still have procedure details. It queries
    ''' GetPendingproceduresDetails once per row, so there is one BLL round trip per request. The
    ''' table passed in is changed in place and returned. On any exception the error is logged and
    ''' Nothing is returned.
    ''' </summary>
    Private Function CheckIfSamplesFullyAccepted(DtBillDetails As DataTable) As DataTable
        Dim DtPendingReq As DataTable
        Dim SampleCollectionBLL As New SampleCollectionBLL
        Dim LPBLL As New LabPortalBLL

        Try
            _genFn.CheckSession()
            Dim DTTest As DataTable
            Dim recs As New List(Of DataRow)
            Dim Rejected As String = ""

            If hidverification.Value = "Rejected" Then
                Rejected = "Y"
            End If
            If DtBillDetails.Rows.Count > 0 Then
                For Each dr As DataRow In DtBillDetails.Rows
                    ' Each serial is wrapped in single quotes to match the quoted-list format
                    ' GetPendingproceduresDetails receives from LoadDetlRep. For example, PR_SLNO
                    ' 101 becomes "'101'".
                    Dim PrSlNo As String = "'" & dr("PR_SLNO").ToString.Replace("'", "''") & "'"

                    DTTest = LPBLL.GetPendingproceduresDetails(PrSlNo, Session("HoCode"), Session("LPRHCode"), Rejected)
                    ' Rows are collected first and removed after the loop, because removing from
                    ' DataTable.Rows inside a For Each over it throws an exception (collection
                    ' modified).
                    If DTTest.Rows.Count <= 0 Then
                        recs.Add(dr)
                    End If
                Next

                For Each r As DataRow In recs
                    DtBillDetails.Rows.Remove(r)
                Next
            End If
            DtPendingReq = DtBillDetails
        Catch ex As Exception
            _genFn.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            DtPendingReq = Nothing
        End Try
        Return DtPendingReq
    End Function
    ''' <summary>
    ''' A page method called from client script with one dictionary per barcode line. The keys read
    ''' are BmcSl, BmcSlno, PrintQty, SampleNo and, in the first mode, sampletype. The lab outlet is
    ''' taken from Session LbCode, or looked up from HoCode when that key is missing. An app setting
    ''' then picks one of two label layouts, the labels are saved through SaveBarCodeData, and its
    ''' trimmed message is returned.
    ''' </summary>
    <WebMethod()> _
    Public Shared Function BarCodePrint(SubData As List(Of Dictionary(Of String, String))) As String
        Dim Msg As String = ""
        Dim gen As New GenFunction
        Dim BarCodeList As New List(Of SampleCollectionPrintDto)

        Dim LabOutLetcode As String = ""
        Dim PrintType As String = ""
        Dim groupviewtype As Object
        Dim LPBLL As New LabPortalBLL
        If IsNothing(System.Web.HttpContext.Current.Session("LbCode")) = True Then
            LabOutLetcode = (New LabResultBLL).GetLabOutLet(System.Web.HttpContext.Current.Session("HoCode").ToString().Trim).Trim
        Else
            LabOutLetcode = System.Web.HttpContext.Current.Session("LbCode").ToString()
        End If
        groupviewtype = (New LabResultBLL).GetLabParameter(System.Web.HttpContext.Current.Session("HoCode"), LabOutLetcode)

        PrintType = groupviewtype.GroupwiseView
        ' An app setting value of 0 gives one label per submitted line. Any other number gives one
        ' label per distinct sample code for each line.
        Dim FlagBarcodeSample As Integer = ConfigurationManager.AppSettings("LabResultBarcodeBasedonSample")
        If IsNothing(FlagBarcodeSample) = True Then
            FlagBarcodeSample = 0
        End If

        If FlagBarcodeSample = 0 Then

            ' Sample details are fetched once, for the first distinct BmcSl value only. Each
            ' line's BmcSlno is then looked up in that single result.
            Dim LstbmdSlno As List(Of String) = SubData.Where(Function(dict) dict.ContainsKey("BmcSl")).Select(Function(dict) dict("BmcSl")).Distinct().ToList()

            Dim dtSampleCont As DataTable = LPBLL.GetSampleDetails(LstbmdSlno(0))
            If dtSampleCont.Rows.Count > 0 Then
                Dim dvSample As DataView = New DataView(dtSampleCont)
                For Each dict As Dictionary(Of String, String) In SubData
                    Dim BarCodeDto As New SampleCollectionPrintDto
                    ' The distinct projection is filtered by the line's BmcSlno, and only Rows(0)
                    ' of the match is used. CopyToDataTable throws if a line's BmcSlno is not in
                    ' the fetched details.
                    Dim dtSam As DataTable = dvSample.ToTable(True, "PT_NO", "PTC_NAME", "BMD_DATE", "PTN_YEARAGE", "PTN_MONTHAGE", "PTN_DAYAGE", "PTC_SEX", "BMC_SLNO", "BM_NO", "BMC_CACR", "Prefix", "BMC_IPOP", "PGC_ALIAS", "SMC_DATE", "PDC_BARCODECHAR", "DOC_NAME", "PTC_SERVNO").Select("[BMC_SLNO]='" & dict("BmcSlno").Trim & "'").CopyToDataTable
                    Dim Gender As String = ""

                    Dim age As String = ""
                    Dim Billtype As String = ""

                    Dim PatType As String = ""
                    Dim Msno As String = ""
                    Dim DoctorName As String = ""
                    DoctorName = dtSam.Rows(0)("DOC_NAME")
                    Msno = If(Not IsDBNull(dtSam.Rows(0)("PTC_SERVNO")), dtSam.Rows(0)("PTC_SERVNO"), "")


                    ' Gender codes: "M" gives Male, "F" gives Female, and any other non-null code
                    ' gives Others. A null leaves the gender blank.
                    If Not IsDBNull(dtSam.Rows(0)("PTC_SEX")) Then
                        Select Case dtSam.Rows(0)("PTC_SEX")
                            Case "M"
                                Gender = "Male"
                            Case "F"
                                Gender = "Female"
                            Case Else
                                Gender = "Others"
                        End Select
                    End If

                    If Not IsDBNull(dtSam.Rows(0)("BMC_CACR")) Then
                        Select Case dtSam.Rows(0)("BMC_CACR")
                            Case "C"
                                Billtype = "Cash"
                            Case "R"
                                Billtype = "Credit"
                            Case "M"
                                Billtype = "Complimentary"
                            Case "I"
                                Billtype = "IP"
                            Case "O"
                                Billtype = "OP Credit"
                            Case Else

                        End Select

                    End If


                    ' Age is shown in years only when the year part is above zero. Otherwise it
                    ' joins the months and days with a space. For example, 0/3/12 gives "3M 12D",
                    ' 0/0/5 gives "5D", and all zeros give "".
                    If dtSam.Rows(0)("PTN_YEARAGE") > 0 Then


                        If age <> "" Then
                            age = age & " / "
                        End If

                        age = age & dtSam.Rows(0)("PTN_YEARAGE") & "Y"
                    Else
                        If dtSam.Rows(0)("PTN_MONTHAGE") > 0 Then


                            If age <> "" Then
                                age = age & " "
                            End If

                            age = age & dtSam.Rows(0)("PTN_MONTHAGE") & "M"
                        End If

                        If dtSam.Rows(0)("PTN_DAYAGE") > 0 Then

                            If age <> "" Then
                                age = age & " "
                            End If

                            age = age & dtSam.Rows(0)("PTN_DAYAGE") & "D"
                        End If
                    End If

                    ' Any BMC_IPOP value other than "I" is labelled OP.
                    If dtSam.Rows(0)("BMC_IPOP") = "I" Then
                        PatType = "IP"
                    Else
                        PatType = "OP"
                    End If

                    Dim barcodechar As String = ""

                    ' The barcode character is wrapped in brackets and appended to the group
                    ' alias. For example, alias "X" with character "Y" gives "X(Y)". A null
                    ' character leaves just the alias.
                    If Not IsDBNull(dtSam.Rows(0)("PDC_BARCODECHAR")) Then
                        barcodechar = "(" & dtSam.Rows(0)("PDC_BARCODECHAR") & ")"
                    Else
                        barcodechar = ""
                    End If
                    BarCodeDto.Age = age
                    BarCodeDto.BillType = Billtype
                    BarCodeDto.Gender = Gender
                    BarCodeDto.NoCopy = dict("PrintQty").Trim
                    BarCodeDto.Ptno = dtSam.Rows(0)("PT_NO").ToString()
                    ' The prefix and name are joined by a dot with no space. For example, "Mr" and
                    ' "NAME" give "Mr.NAME".
                    BarCodeDto.Ptname = dtSam.Rows(0)("Prefix").ToString() & "." & dtSam.Rows(0)("PTC_NAME").ToString()
                    BarCodeDto.SampleNo = dict("SampleNo").Trim
                    BarCodeDto.Bilno = dtSam.Rows(0)("BM_NO").ToString()
                    BarCodeDto.UserCode = System.Web.HttpContext.Current.Session("UserCode").ToString().Trim()
                    BarCodeDto.PType = PatType
                    BarCodeDto.SampleChar = dtSam.Rows(0)("PGC_ALIAS").ToString() & barcodechar
                    ' SMC_DATE is formatted and then parsed back into SampleDate with the same
                    ' "dd/MM/yyyy hh:mm tt" pattern. The stored label date therefore carries no
                    ' more precision than that pattern.
                    gen.ConvertToDate(gen.GetDateString(dtSam.Rows(0)("SMC_DATE").ToString(), "dd/MM/yyyy hh:mm tt"), BarCodeDto.SampleDate, "dd/MM/yyyy hh:mm tt")
                    BarCodeDto.ServiceNo = Msno
                    BarCodeDto.DocName = DoctorName
                    BarCodeDto.bmcslno = dtSam.Rows(0)("BMC_SLNO").ToString()
                    ' Only the per-line layout fills SampleType; the per-code layout below leaves
                    ' it unset.
                    BarCodeDto.SampleType = dict("sampletype")
                    BarCodeList.Add(BarCodeDto)
                Next

            End If

            ' A blank BLL result becomes "" for the client; any other text is passed back trimmed.
            Dim result As String = LPBLL.SaveBarCodeData(BarCodeList)
            If result.Trim.Length > 0 Then
                Msg = result.Trim
            Else
                Msg = ""
            End If

        Else


            Dim LstbmdSlno As List(Of String) = SubData.Where(Function(dict) dict.ContainsKey("BmcSl")).Select(Function(dict) dict("BmcSl")).Distinct().ToList()

            Dim dtSampleCont As DataTable = LPBLL.GetSampleDetails(LstbmdSlno(0))
            If dtSampleCont.Rows.Count > 0 Then
                Dim dvSample As DataView = New DataView(dtSampleCont)
                For Each dict As Dictionary(Of String, String) In SubData
                    Dim dtSam As DataTable = dvSample.ToTable(True, "PT_NO", "PTC_NAME", "BMD_DATE", "PTN_YEARAGE", "PTN_MONTHAGE", "PTN_DAYAGE", "PTC_SEX", "BMC_SLNO", "BM_NO", "BMC_CACR", "Prefix", "BMC_IPOP", "PGC_ALIAS", "SMC_DATE", "PDC_BARCODECHAR", "DOC_NAME", "PTC_SERVNO").Select("[BMC_SLNO]='" & dict("BmcSlno").Trim & "'").CopyToDataTable
                    ' SM_CODE is made distinct over all fetched details, not just this line's
                    ' BmcSlno. Each submitted line therefore produces one label for every sample
                    ' code in the fetched result.
                    Dim dtSampleCol As DataTable = dvSample.ToTable(True, "SM_CODE")
                    Dim Gender As String = ""
                    Dim AlSampleCode As ArrayList
                    Dim age As String = ""
                    Dim Billtype As String = ""

                    Dim PatType As String = ""
                    Dim Msno As String = ""
                    Dim DoctorName As String = ""
                    DoctorName = dtSam.Rows(0)("DOC_NAME")
                    Msno = If(Not IsDBNull(dtSam.Rows(0)("PTC_SERVNO")), dtSam.Rows(0)("PTC_SERVNO"), "")


                    If Not IsDBNull(dtSam.Rows(0)("PTC_SEX")) Then
                        Select Case dtSam.Rows(0)("PTC_SEX")
                            Case "M"
                                Gender = "Male"
                            Case "F"
                                Gender = "Female"
                            Case Else
                                Gender = "Others"
                        End Select
                    End If

                    If Not IsDBNull(dtSam.Rows(0)("BMC_CACR")) Then
                        Select Case dtSam.Rows(0)("BMC_CACR")
                            Case "C"
                                Billtype = "Cash"
                            Case "R"
                                Billtype = "Credit"
                            Case "M"
                                Billtype = "Complimentary"
                            Case "I"
                                Billtype = "IP"
                            Case "O"
                                Billtype = "OP Credit"
                            Case Else

                        End Select

                    End If


                    If dtSam.Rows(0)("PTN_YEARAGE") > 0 Then


                        If age <> "" Then
                            age = age & " / "
                        End If

                        age = age & dtSam.Rows(0)("PTN_YEARAGE") & "Y"
                    Else
                        If dtSam.Rows(0)("PTN_MONTHAGE") > 0 Then


                            If age <> "" Then
                                age = age & " "
                            End If

                            age = age & dtSam.Rows(0)("PTN_MONTHAGE") & "M"
                        End If

                        If dtSam.Rows(0)("PTN_DAYAGE") > 0 Then

                            If age <> "" Then
                                age = age & " "
                            End If

                            age = age & dtSam.Rows(0)("PTN_DAYAGE") & "D"
                        End If
                    End If

                    If dtSam.Rows(0)("BMC_IPOP") = "I" Then
                        PatType = "IP"
                    Else
                        PatType = "OP"
                    End If

                    Dim barcodechar As String = ""

                    If Not IsDBNull(dtSam.Rows(0)("PDC_BARCODECHAR")) Then
                        barcodechar = "(" & dtSam.Rows(0)("PDC_BARCODECHAR") & ")"
                    Else
                        barcodechar = ""
                    End If


                    ' For each sample code, the MAINALIAS of every fetched row with that code is
                    ' joined with commas. For example, two rows with aliases "CBC" and "ESR" give
                    ' "CBC,ESR". This replaces the bracketed barcode character used in the other
                    ' layout.
                    For Each dr As DataRow In dtSampleCol.Rows
                        Dim BarCodeDto As New SampleCollectionPrintDto
                        Dim alphdr() As DataRow
                        Dim AlChar As String = ""
                        alphdr = dtSampleCont.Select("[SM_CODE]='" & dr("SM_CODE") & "'")
                        For Each drs As DataRow In alphdr
                            AlChar = AlChar & drs("MAINALIAS") & ","
                        Next
                        AlChar = AlChar.TrimEnd(",")
                        BarCodeDto.Age = age
                        BarCodeDto.BillType = Billtype
                        BarCodeDto.Gender = Gender
                        BarCodeDto.NoCopy = dict("PrintQty").Trim
                        BarCodeDto.Ptno = dtSam.Rows(0)("PT_NO").ToString()
                        BarCodeDto.Ptname = dtSam.Rows(0)("Prefix").ToString() & "." & dtSam.Rows(0)("PTC_NAME").ToString()
                        BarCodeDto.SampleNo = dict("SampleNo").Trim
                        BarCodeDto.Bilno = dtSam.Rows(0)("BM_NO").ToString()
                        BarCodeDto.UserCode = System.Web.HttpContext.Current.Session("UserCode").ToString().Trim()
                        BarCodeDto.PType = PatType
                        BarCodeDto.SampleChar = AlChar
                        gen.ConvertToDate(gen.GetDateString(dtSam.Rows(0)("SMC_DATE").ToString(), "dd/MM/yyyy hh:mm tt"), BarCodeDto.SampleDate, "dd/MM/yyyy hh:mm tt")
                        BarCodeDto.ServiceNo = Msno
                        BarCodeDto.DocName = DoctorName
                        BarCodeDto.bmcslno = dtSam.Rows(0)("BMC_SLNO").ToString()
                        BarCodeList.Add(BarCodeDto)

                    Next

                Next

            End If

            Dim result As String = LPBLL.SaveBarCodeData(BarCodeList)
            If result.Trim.Length > 0 Then
                Msg = result.Trim
            Else
                Msg = ""
            End If
        End If


        Return Msg

    End Function
    ''' <summary>
    ''' A page method that builds one SampleCollectionDto per dictionary and passes the whole list
    ''' to DeleteSampleNumber. It returns the string "Success" or "Failure". A missing key or a bad
    ''' value throws an exception, which is logged and reported as "Failure".
    ''' </summary>
    <WebMethod()> _
    Public Shared Function DeleteEntry(ByVal Data As List(Of Dictionary(Of String, String))) As String
        Dim resultMsg As String
        Dim Dtodata As New List(Of SampleCollectionDto)
        Dim gen As New GenFunction
        Dim LPBLL As New LabPortalBLL

        Try


            For Each dict As Dictionary(Of String, String) In Data


                Dim DtoItem As New SampleCollectionDto

                DtoItem.BillSlno = dict("BillSlno").Trim() ' HidBmcSLno
                DtoItem.MainPdCode = dict("MainPdCode").Trim() 'PdCode
                DtoItem.SubPdCode = dict("SubPdCode").Trim() 'sPdCode
                DtoItem.UserCode = System.Web.HttpContext.Current.Session("UserCode").ToString().Trim()
                DtoItem.MultiHospitalCode = System.Web.HttpContext.Current.Session("HoCode").ToString().Trim()
                DtoItem.BillCnt = dict("BillCnt").Trim() 'PrnItemSlno
                DtoItem.SampleNo = dict("SampleNo").Trim() 'SampleNo
                ' UserName, UserDomainName and the client IP are stored for auditing. The two
                ' Environment values describe the server process; the portal user is identified by
                ' Session UserCode.
                DtoItem.UserName = Environment.UserName
                DtoItem.UserDomainName = Environment.UserDomainName
                DtoItem.MachineName = gen.GetClientIPAddress
                DtoItem.Remarks = dict("Remarks").Trim() 'Remarks
                DtoItem.PatientName = dict("PatientName").Trim() 'PatientName
                DtoItem.PatientID = dict("PatientID").Trim() 'PatientID
                ' Sampledate is parsed with seconds, "dd/MM/yyyy hh:mm:ss tt", unlike the minute
                ' pattern BarCodePrint uses, so the client must send this longer form.
                gen.ConvertToDate(dict("Sampledate").Trim(), DtoItem.Sampledate, "dd/MM/yyyy hh:mm:ss tt") 'Sampledate
                ' The AppName embeds the assembly version reported by
                ' AssemblyInfo.GetVersionNumber.
                DtoItem.AppName = "Lab Result " & AssemblyInfo.GetVersionNumber() & " MSC"
                DtoItem.SampleName = dict("SampleName").Trim()


                Dtodata.Add(DtoItem)
            Next
            Dim returns As Boolean = LPBLL.DeleteSampleNumber(Dtodata)
            If returns = True Then
                resultMsg = "Success"
            Else
                resultMsg = "Failure"
            End If

        Catch ex As Exception
            gen.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            resultMsg = "Failure"
        End Try
        Return resultMsg

    End Function

    ''' <summary>
    ''' Re-bills the checked rows of the detail table. The button only appears in Rejected mode,
    ''' where rows that already have numbers start checked. It creates one LabBillingDto for each
    ''' run of checked rows that share a main procedure code and saves them in one call. It then
    ''' rebinds the request list and redraws the details.
    ''' </summary>
    Protected Sub btnRegenerate_ServerClick(sender As Object, e As EventArgs) Handles btnRegenerate.ServerClick

        Try
            Dim lPBLL As New LabPortalBLL
            Dim billingDtoList As List(Of LabBillingDto) = New List(Of LabBillingDto)
            ' The reference hospital code comes from the first row of the lookup. It stays "" when
            ' the lookup returns Nothing or no rows.
            Dim dtReferenceHospital As DataTable = lPBLL.GetReferenceHospital(Session("LPRHCode"))
            Dim RhCode As String = ""
            If dtReferenceHospital IsNot Nothing Then
                If dtReferenceHospital.Rows.Count > 0 Then
                    RhCode = dtReferenceHospital.Rows(0)("RH_CODE").ToString()
                End If
            End If


            Dim tbl As Table = CType(plhtests.FindControl("tblRequestDetails"), Table)
            Dim DthHead As DataTable = ViewState("HeaderTable")

            If IsNothing(DthHead) Then
                _genFn.RunScript(Me, "ShowError('Warning','No selection found');", False)
                Exit Sub
            End If
            Dim Totcnt As Double = Val(ViewState("TotalCount"))
            Dim MasterType As String = ""
            Dim DtlCode As String = ""

            ' MasterType is updated only on checked rows, so unchecked rows between them do not
            ' split a run. For example, checked rows with main codes P1, P1, P2, P1 give three
            ' DTOs: P1, P2, P1.
            For row As Double = 1 To Totcnt - 1
                Dim BilDto As New LabBillingDto
                Dim chk As HtmlInputCheckBox = CType(tbl.FindControl("ChkGenSlno_" + CStr(row)), HtmlInputCheckBox)
                If chk.Checked = True Then
                    If MasterType <> CType(tbl.FindControl("hidMainpdcode_" + CStr(row)), HtmlInputHidden).Value Then
                        ' Every DTO gets the default doctor, module "LP", priority "L", quantity
                        ' "1", a blank package code and the row's referring doctor.
                        BilDto.DO_CODE = lPBLL.FillDefaultDoctor()
                        BilDto.PD_CODE = CType(tbl.FindControl("hidMainpdcode_" + CStr(row)), HtmlInputHidden).Value
                        BilDto.PRC_MHCODE = Session("HoCode")
                        BilDto.PRC_MODULE = "LP"
                        BilDto.PRC_PRIORITY = "L"
                        BilDto.PRN_ITEMSLNO = CType(tbl.FindControl("hidbmccount_" + CStr(row)), HtmlInputHidden).Value
                        BilDto.PRN_QTY = "1"
                        BilDto.PT_NO = CType(tbl.FindControl("hdnPatientID_" + CStr(row)), HtmlInputHidden).Value
                        BilDto.REMARKS = ""
                        BilDto.US_CODE = Session("UserCode")
                        BilDto.PRC_RHCODE = RhCode
                        BilDto.PRC_RFDOCODE = CType(tbl.FindControl("hdnrefDocode" + CStr(row)), HtmlInputHidden).Value
                        BilDto.PK_CODE = ""

                        ' DtlCode ends as the request serial of the last DTO created, and that
                        ' single value is passed to SaveBillingDetail with the list.
                        DtlCode = CType(tbl.FindControl("hidpr_slno_" + CStr(row)), HtmlInputHidden).Value
                        billingDtoList.Add(BilDto)

                    End If
                    MasterType = CType(tbl.FindControl("hidMainpdcode_" + CStr(row)), HtmlInputHidden).Value
                End If
            Next
            ' An empty return from SaveBillingDetail counts as a failure and shows the
            ' select-a-procedure message; any other return counts as saved.
            If lPBLL.SaveBillingDetail("", billingDtoList, DtlCode) = "" Then
                _genFn.RunScript(Me, "ShowError('Error','Please select a procedure')", False)
                Exit Sub
            End If
            _genFn.RunScript(Me, "ShowError('Info','Data Saved Successfully');", False)
            ' After saving, the list is re-queried and the placeholder is cleared before the
            ' details are redrawn, so the table reflects the newly billed state.
            LoadRequestDetails()
            plhtests.Controls.Clear()
            LoadDetlRep()

        Catch ex As Exception
            _genFn.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl, ex, "", "")
            _genFn.RunScript(Me, "ShowError('Error','Failed to Save Data');", False)
        End Try
    End Sub
End Class
