<%@ Page Title="Sample Collection" Language="vb" AutoEventWireup="false" CodeBehind="LP_LPLabSampleCollection.aspx.vb" Inherits="LP_LPLabSampleCollection" MasterPageFile="~/src/Site.master" ClientIDMode="Static" %>
<asp:Content ID="Content1" ContentPlaceHolderID="ContentPlaceHolder1" runat="server">
    <style>
        body { font-family: sans-serif; font-size: 13px; }
        .tab { display: inline-block; padding: 4px 12px; border: 1px solid #ccc; cursor: pointer; }
        .tab.active { background: #2a6ebb; color: white; }
        .badge { background: #c00; color: white; border-radius: 8px; padding: 0 5px; }
        .popup { position: fixed; top: 15%; left: 25%; width: 50%; background: white; border: 1px solid #888; padding: 10px; }
        #divMessage { padding: 5px; margin: 5px 0; background: #ffd; border: 1px solid #cc8; }
        .CommonTable { border-collapse: collapse; width: 100%; }
        .CommonTable td, .CommonTable th { border-bottom: 1px solid #ddd; padding: 3px; text-align: left; }
    </style>
    <script>
        function ShowError(type, message) {
            $('#divMessage').text(type + ': ' + message).show();
        }
        function CheckActive() {
            var tab = { Partial: 'SamplePartialButton', Generated: 'SampleGeneratedButton', Rejected: 'SampleRejectButton' }[$('#hidverification').val()] || 'SampleAllButton';
            $('.tab').removeClass('active');
            $('#' + tab).addClass('active');
        }
        function pageLoad() {
            CheckActive();
        }
        function ShowTab(value) {
            $('#hidverification').val(value);
            $('#btnshow').click();
        }
        function CheckAllRequests(box) {
            $('.chkItems').prop('checked', box.checked);
            $('#btdummy').click();
        }
        function CheckAllBarcodeItems() {
            $('[id^=chkBarcodeItems_]').prop('checked', $('#chkAllBarcodeItems').prop('checked'));
        }
        function CheckIfAllcheckboxChecked() {
            var boxes = $('[id^=chkBarcodeItems_]');
            $('#chkAllBarcodeItems').prop('checked', boxes.length > 0 && boxes.filter(':checked').length == boxes.length);
        }
        function CallPageMethod(name, data, done) {
            $.ajax({ type: 'POST', url: location.pathname + '/' + name, data: JSON.stringify(data), contentType: 'application/json; charset=utf-8', dataType: 'json',
                success: function (r) { done(r.d); }, error: function (x) { ShowError('Error', x.statusText); } });
        }
        function PrintBarcode() {
            var rows = [];
            $('[id^=chkBarcodeItems_]:checked').each(function () {
                var i = this.id.split('_')[1];
                rows.push({ BmcSl: $('#hidbmcslno').val(), BmcSlno: $('#hidbmcslno_' + i).val(), PrintQty: $('#txtprintqty_' + i).val(), SampleNo: $('#txtsampleNo_' + i).val(), sampletype: $('#hidSampleType_' + i).val() });
            });
            if (rows.length == 0) { ShowError('Warning', 'Please select a sample'); return; }
            CallPageMethod('BarCodePrint', { SubData: rows }, function (msg) {
                $('#divBarcode').hide();
                ShowError('Info', msg || 'Barcode sent to the printer');
            });
        }
        function DeleteSamples() {
            var keys = ['BillSlno', 'MainPdCode', 'SubPdCode', 'BillCnt', 'SampleNo', 'PatientName', 'PatientID', 'Sampledate', 'SampleName'], rows = [];
            $('#divDelete tr.delrow').has('.chkDel:checked').each(function () {
                var row = { Remarks: $('#txtRemarks').val() }, tr = $(this);
                $.each(keys, function (n, key) { row[key] = tr.find('.' + key).val(); });
                rows.push(row);
            });
            if (rows.length == 0) { ShowError('Warning', 'Please select a sample'); return; }
            CallPageMethod('DeleteEntry', { Data: rows }, function (msg) {
                $('#divDelete').hide();
                ShowError('Info', msg);
                $('#btdummy').click();
            });
        }
    </script>
    <div id="divMessage" style="display: none"></div>
    <asp:UpdateProgress ID="divLoadMessage" runat="server" AssociatedUpdatePanelID="UpdatePanel1">
        <ProgressTemplate>Loading...</ProgressTemplate>
    </asp:UpdateProgress>
    <asp:UpdatePanel ID="UpdatePanel1" runat="server" ClientIDMode="AutoID">
        <ContentTemplate>
            <input type="hidden" id="hidbmcslno" runat="server" />
            <input type="hidden" id="hidbillno" runat="server" />
            <input type="hidden" id="hdnSlno" runat="server" />
            <input type="hidden" id="hidaccepted" runat="server" />
            <input type="hidden" id="hidverification" runat="server" />
            <input type="hidden" id="hidPrslno" runat="server" />
            <div id="DivDate" runat="server">
                From <input type="text" id="txtFdate" runat="server" placeholder="dd/mm/yyyy" />
                To <input type="text" id="txtTdate" runat="server" placeholder="dd/mm/yyyy" />
                <input type="button" id="btnshow" runat="server" value="Show" />
            </div>
            <div>
                <span id="SampleAllButton" runat="server" class="tab" onclick="ShowTab('All');">All</span>
                <span id="SamplePartialButton" runat="server" class="tab" onclick="ShowTab('Partial');">Partial</span>
                <span id="SampleGeneratedButton" runat="server" class="tab" onclick="ShowTab('Generated');">Generated</span>
                <span id="SampleRejectButton" runat="server" class="tab" onclick="ShowTab('Rejected');">Rejected <span id="spnRejectCnt" runat="server" class="badge"></span></span>
            </div>
            <div>
                Patient ID <input type="text" id="txtID" runat="server" />
                Name <input type="text" id="txtPatName" runat="server" />
                Mobile <input type="text" id="txtmobileno" runat="server" />
                Clinic MRN <input type="text" id="txtrefclinicmrnno" runat="server" />
                Sample# <input type="text" id="txtsampleno" runat="server" />
                <asp:Image ID="btnSearch" runat="server" AlternateText="Search" onclick="$('#btnshow').click();" style="cursor: pointer"
                    ImageUrl="data:image/svg+xml,%3Csvg xmlns='http://www.w3.org/2000/svg' width='16' height='16'%3E%3Ccircle cx='6' cy='6' r='4.5' fill='none' stroke='black'/%3E%3Cpath d='M9.5 9.5 15 15' stroke='black'/%3E%3C/svg%3E" />
            </div>
            <asp:Repeater ID="RptBillDetails" runat="server">
                <HeaderTemplate>
                    <table class="CommonTable">
                        <tr><th><input type="checkbox" id="ContentPlaceHolder1_RptBillDetails_chkAll" onclick="CheckAllRequests(this);" /></th>
                            <th>Request#</th><th>Date</th><th>Patient ID</th><th>Name</th><th>Samples</th></tr>
                </HeaderTemplate>
                <ItemTemplate>
                    <tr><td><input type="checkbox" id="chkItems" runat="server" class="chkItems" onclick="$('#btdummy').click();" />
                            <input type="hidden" id="hidPrSlno" runat="server" value='<%# Eval("PR_SLNO") %>' />
                            <input type="hidden" id="hidPatientNo" runat="server" value='<%# Eval("PT_NO") %>' /></td>
                        <td><%# Eval("PR_SLNO") %></td><td><%# Eval("PR_DATE", "{0:dd/MM/yyyy}") %></td><td><%# Eval("PT_NO") %></td>
                        <td><%# HttpUtility.HtmlEncode(TrimData(Eval("PTC_NAME"))) %></td><td><%# Eval("SampleCount") %> / <%# Eval("ActualCount") %></td></tr>
                </ItemTemplate>
                <FooterTemplate></table></FooterTemplate>
            </asp:Repeater>
            <div id="DivMainCont" runat="server">
                <asp:PlaceHolder ID="plhtests" runat="server" />
                <input type="button" id="btnTempButton" runat="server" value="Generate Sample#" onclick="$('#btSave').click();" />
                <asp:Button ID="btSave" runat="server" Text="Save" style="display: none" />
                <input type="button" id="btnbarCode" runat="server" value="Barcode" onclick="$('#divBarcode').show();" style="display: none" />
                <input type="button" id="btndel" runat="server" value="Delete" onclick="$('#divDelete').show();" style="display: none" />
                <input type="button" id="btnRegenerate" runat="server" value="Regenerate" />
                <input type="button" id="btnDispatch" runat="server" value="Dispatch" />
                <input type="submit" id="btdummy" runat="server" style="display: none" />
            </div>
            <div id="divBarcode" class="popup" style="display: none">
                <table class="CommonTable">
                    <thead><tr><th>Sample#</th><th>Print qty</th><th></th><th></th>
                        <th><input type="checkbox" id="chkAllBarcodeItems" runat="server" onclick="CheckAllBarcodeItems();" /></th></tr></thead>
                    <tbody id="tbdybarcode" runat="server"></tbody>
                </table>
                <input type="button" value="Print" onclick="PrintBarcode();" />
                <input type="button" value="Close" onclick="$('#divBarcode').hide();" />
            </div>
            <div id="divDelete" class="popup" style="display: none">
                <table class="CommonTable">
                    <tr><th></th><th>Sample#</th><th>Sample</th><th>Patient</th></tr>
                    <asp:Repeater ID="RptSample" runat="server">
                        <ItemTemplate>
                            <tr class="delrow"><td><input type="checkbox" class="chkDel" /></td><td><%# Eval("SMC_SLNO") %></td><td><%# Eval("SAMPLE") %></td>
                                <td><%# Eval("PT_NO") %> <%# HttpUtility.HtmlEncode(Eval("PTC_NAME")) %>
                                    <input type="hidden" class="BillSlno" value="<%# Eval("PR_SLNO") %>" />
                                    <input type="hidden" class="MainPdCode" value="<%# Eval("PD_CODE") %>" />
                                    <input type="hidden" class="SubPdCode" value="<%# Eval("TSC_PDCODESUB") %>" />
                                    <input type="hidden" class="BillCnt" value="<%# Eval("PRN_ITEMSLNO") %>" />
                                    <input type="hidden" class="SampleNo" value="<%# Eval("SMC_SLNO") %>" />
                                    <input type="hidden" class="PatientName" value="<%# HttpUtility.HtmlEncode(Eval("PTC_NAME")) %>" />
                                    <input type="hidden" class="PatientID" value="<%# Eval("PT_NO") %>" />
                                    <input type="hidden" class="Sampledate" value="<%# Eval("SMC_DATE", "{0:dd/MM/yyyy hh:mm:ss tt}") %>" />
                                    <input type="hidden" class="SampleName" value="<%# Eval("SAMPLE") %>" /></td></tr>
                        </ItemTemplate>
                    </asp:Repeater>
                </table>
                Remarks <input type="text" id="txtRemarks" />
                <input type="button" value="Delete" onclick="DeleteSamples();" />
                <input type="button" value="Close" onclick="$('#divDelete').hide();" />
            </div>
        </ContentTemplate>
    </asp:UpdatePanel>
</asp:Content>
