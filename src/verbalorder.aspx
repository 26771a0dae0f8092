<%@ Page Language="C#" AutoEventWireup="false" Inherits="NS_VerbalOrder" %>
<!DOCTYPE html>
<html>
<head>
    <title>Verbal Orders</title>
    <script src="node_modules/jquery/dist/jquery.min.js"></script>
    <style>
        body { font-family: sans-serif; font-size: 13px; }
        .header div { display: inline-block; margin-right: 14px; font-weight: bold; }
        .panel { border: 1px solid #999; padding: 8px; margin: 8px 0; background: #f4f4f4; }
        #divMsg { display: none; padding: 6px; margin: 6px 0; border: 1px solid; }
        #divMsg.Info { color: green; } #divMsg.Warning { color: #a60; } #divMsg.Error { color: red; }
        table.grid, table.grid td, table.grid th { border: 1px solid #bbb; border-collapse: collapse; padding: 3px; }
    </style>
    <script>
        function ShowError(kind, text) { $('#divMsg').attr('class', kind).text(text).show(); }
        function DrawPicker() { $('#txtEntDate').attr('placeholder', 'dd/MM/yyyy hh:mm:ss AM'); }
        function SetNow() {
            var d = new Date(), p = function (n) { return ('0' + n).slice(-2); };
            $('#txtEntDate').val(p(d.getDate()) + '/' + p(d.getMonth() + 1) + '/' + d.getFullYear() + ' ' + p(d.getHours() % 12 || 12) + ':' +
                p(d.getMinutes()) + ':' + p(d.getSeconds()) + (d.getHours() < 12 ? ' AM' : ' PM'));
        }
        function PickDoctor(box) {
            $('#hiddoccode').val($('#doclist option').filter(function () { return this.value == box.value; }).data('code') || '');
        }
        function ShowButtonDiv() { $('#BtnLoadPrev').show(); }
        function SetDatatableDetails() { $('#DivEditData table').addClass('grid'); }
        function DoubleVerification() { $('#divDblVerif').show(); $('#txtUserName').focus(); }
        function EyewitnessVerification() { $('#divEyewitness').show(); $('#txtEyewitnessNurseUserName').focus(); }
        function CheckDoubleVerification() {
            PageMethods.GetDVUserAuth($('#txtUserName').val(), $('#txtPassword').val(),
                function (xml) { Verified(xml, '#hdnDblVerified', '#hdnDblVerifyUserCode', '#divDblVerif'); });
        }
        function CheckEyewitness() {
            PageMethods.GetEyeWitnessUserAuth($('#txtEyewitnessNurseUserName').val(), $('#txtEyewitnessNursePassword').val(),
                function (xml) { Verified(xml, '#hdnEyeWitnessVerified', '#hdnEyeWitnessNurseCode', '#divEyewitness'); });
        }
        // Once the second person's check passed, clicks again the button that asked for it.
        function Verified(xml, flag, code, panel) {
            var row = $($.parseXML(xml));
            if (row.find('Auth').text() != 'Y') { ShowError('Warning', row.find('ErrMsg').text()); return; }
            $(flag).val('Y'); $(code).val(row.find('UserCode').text()); $(panel).hide();
            $('#' + $('#hdnVerifCalledBy').val()).click();
        }
        function ViewOrder(von) {
            var q = new URLSearchParams(location.search);
            PageMethods.LoadVerbalOrder({ IPNO: q.get('IpNo'), ptno: q.get('Pt_No'), Docode: q.get('DoCode'), VONkey: String(von) },
                function (html) { $('#divViewBody').html(html); $('#divView').show(); });
        }
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager1" runat="server" EnablePageMethods="true" />
        <asp:UpdateProgress ID="divLoadMessage" runat="server"><ProgressTemplate>Loading...</ProgressTemplate></asp:UpdateProgress>
        <div id="divMsg"></div>
        <div id="divView" class="panel" style="display: none">
            <a href="javascript:void(0)" onclick="$('#divView').hide()">Close</a>
            <div id="divViewBody"></div>
        </div>
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
            <ContentTemplate>
                <div class="header panel">
                    Patient ID <div id="Div_Patient_ID" runat="server"></div>
                    Name <div id="Div_Patient_Name" runat="server"></div>
                    IP No <div id="Div_IP_Number" runat="server"></div>
                    Admitted <div id="Div_Admission_Date" runat="server"></div>
                    Doctor <div id="Div_Doctor_Name" runat="server"></div>
                    Station <div id="Div_Nursing_Station" runat="server"></div>
                    Room type <div id="Div_Room_Type" runat="server"></div>
                    Room <div id="Div_Room" runat="server"></div>
                    Bed <div id="Div_Bed_Number" runat="server"></div>
                </div>
                <div id="Div2" runat="server" class="panel">
                    <p>Calling date <input type="text" id="txtEntDate" runat="server" size="24" />
                        <a href="javascript:void(0)" onclick="SetNow()">Now</a>
                        Doctor <input type="text" id="txtDocList" runat="server" list="doclist" onchange="PickDoctor(this)" />
                        <datalist id="doclist">
                            <asp:Repeater ID="RptDoctors" runat="server" DataSourceID="SqlDoctors">
                                <ItemTemplate><option value='<%# Eval("doctor_name") %>' data-code='<%# Eval("do_code") %>'></option></ItemTemplate>
                            </asp:Repeater>
                        </datalist>
                        <asp:SqlDataSource ID="SqlDoctors" runat="server" ProviderName="Npgsql" ConnectionString="<%$ ConnectionStrings:VerbalOrder %>"
                            SelectCommand="SELECT do_code, doctor_name FROM doctor ORDER BY doctor_name" />
                        <label><input type="checkbox" id="ChkVerified" runat="server" /> Re-checked with doctor</label></p>
                    <p>Instructions<br /><textarea id="txtinstructions" runat="server" cols="80" rows="4"></textarea></p>
                    <div id="DivEditData" runat="server" style="display: none"></div>
                    <asp:Button ID="btnSave" runat="server" Text="Save" />
                    <input type="button" id="BtnLoadPrev" runat="server" value="Load prescriptions / investigations" style="display: none" />
                    <input type="hidden" id="hidDefentryDate" runat="server" />
                    <input type="hidden" id="hiddoccode" runat="server" />
                    <input type="hidden" id="hiddivstat" runat="server" />
                    <input type="hidden" id="hdnVerifCalledBy" runat="server" />
                    <input type="hidden" id="hdnEyeWitnessVerified" runat="server" />
                    <input type="hidden" id="hdnEyeWitnessNurseCode" runat="server" />
                    <input type="hidden" id="hdnMode" runat="server" />
                    <input type="hidden" id="hidReqNo" runat="server" />
                    <input type="hidden" id="hidPrescent" runat="server" />
                    <input type="hidden" id="hidInvent" runat="server" />
                    <input type="hidden" id="HidprescEntry" runat="server" />
                    <input type="hidden" id="HidInvestEntry" runat="server" />
                    <input type="hidden" id="hdnVerifReq" runat="server" />
                    <input type="hidden" id="hdnDblVerified" runat="server" />
                    <input type="hidden" id="hdnDblVerifyUserCode" runat="server" />
                </div>
                <div id="divDblVerif" class="panel" style="display: none">
                    Double verification: user name <input type="text" id="txtUserName" runat="server" />
                    password <input type="password" id="txtPassword" runat="server" />
                    <input type="button" value="Verify" onclick="CheckDoubleVerification()" />
                </div>
                <div id="divEyewitness" class="panel" style="display: none">
                    Eyewitness nurse: user name <input type="text" id="txtEyewitnessNurseUserName" runat="server" />
                    password <input type="password" id="txtEyewitnessNursePassword" runat="server" />
                    <input type="button" value="Verify" onclick="CheckEyewitness()" />
                </div>
                <div id="Div3" runat="server">
                    <table class="grid" id="tblOrders">
                        <tr><th>No</th><th>Called date</th><th>Doctor</th><th>Instructions</th><th>Requested by</th><th></th><th></th></tr>
                        <asp:Repeater ID="RptVerbalOrders" runat="server">
                            <ItemTemplate>
                                <tr>
                                    <td><%# Eval("VON_SLNO") %></td>
                                    <td><%# Eval("VOD_CALLDATE", "{0:dd/MM/yyyy hh:mm:ss tt}") %>
                                        <input type="hidden" id="hidEntryDate" runat="server" value='<%# Eval("VOD_CALLDATE", "{0:dd/MM/yyyy hh:mm:ss tt}") %>' /></td>
                                    <td><asp:Label ID="LblDocName" runat="server" Text='<%# Eval("CALLEDDOCTOR") %>' />
                                        <input type="hidden" id="hidCalledDoctor" runat="server" value='<%# Eval("VOC_CALLDOCODE") %>' /></td>
                                    <td><asp:Label ID="LblInstructions" runat="server" Text='<%# HttpUtility.HtmlEncode(Eval("VOC_INSTRCTIONS")) %>' /></td>
                                    <td><%# Eval("VerifFlag") %> <%# Eval("CALLEDNURSE") %>
                                        <input type="hidden" id="hidverified" runat="server" value='<%# Eval("VOC_VERIFYINSTR") %>' />
                                        <input type="hidden" id="hidPrescription" runat="server" value='<%# Eval("VOC_PRESCEXIST") %>' />
                                        <input type="hidden" id="hidInvestigation" runat="server" value='<%# Eval("VOC_INVGSTEXIST") %>' />
                                        <input type="hidden" id="hidCalledNurse" runat="server" value='<%# Eval("VOC_CALLUSCODE") %>' />
                                        <input type="hidden" id="hideditdate" runat="server" value='<%# Eval("EDITDATE") %>' /></td>
                                    <td><asp:LinkButton ID="imgEdit" runat="server" CommandName="EditRow" CommandArgument='<%# Eval("VON_SLNO") %>' Text="Edit" /></td>
                                    <td><a href="javascript:void(0)" onclick='ViewOrder(<%# Eval("VON_SLNO") %>)'>View</a></td>
                                </tr>
                            </ItemTemplate>
                        </asp:Repeater>
                    </table>
                </div>
            </ContentTemplate>
        </asp:UpdatePanel>
    </form>
</body>
</html>
