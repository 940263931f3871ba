<%@ Page Language="C#" AutoEventWireup="false" Inherits="EMR_RadiologyOrderingMaster" %>
<%@ Register TagPrefix="uc" TagName="EntryRow" Src="RadiologyEntryRow.ascx" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Radiology Ordering Master</title>
    <script src="../Scripts/jquery.min.js"></script>
    <style>
        #divImage { position: relative; display: inline-block; }
        #canvasImgRadimage { position: absolute; left: 0; top: 0; cursor: crosshair; }
        #dlgConfirm { display: none; border: 1px solid #888; padding: 8px; }
        .removed td { text-decoration: line-through; color: #999; }
    </style>
    <script>
        // Scripts that the code-behind registers on a full postback run before the form's controls exist.
        function Setwindow() { $(function () { $('#txtRadType').focus(); }); }
        function ShowError(type, message) { $(function () { $('#divMessage').text(type + ': ' + message); }); }
        function ShowDialog() { $(function () { $('#dlgConfirm').show(); }); }
        function points(coords) { return (coords || '').match(/-?\d+(\.\d+)?/g) || []; }
        function paint() {
            var c = document.getElementById('canvasImgRadimage');
            if (!c) return;
            var p = points($('#txtCoords').val()), g = c.getContext('2d');
            g.clearRect(0, 0, c.width, c.height);
            if (p.length < 2) return;
            g.strokeStyle = 'red'; g.lineWidth = 2; g.beginPath(); g.moveTo(p[0], p[1]);
            for (var i = 2; i + 1 < p.length; i += 2) g.lineTo(p[i], p[i + 1]);
            g.closePath(); g.stroke();
        }
        function draw(coords) {
            $(function () {
                coords = points(coords).join(',');
                $('#txtCoords').val(coords);
                paint();
                PageMethods.GetImageMap({ Coords: coords }, function (map) { $('#divMap').html(map); $('#ImgRadimage').attr('usemap', '#map1'); });
            });
        }
        function clearcanvas() { $(function () { $('#txtCoords').val(''); $('#divMap').empty(); paint(); }); }
        function LoadImagePath() {
            $(function () {
                var img = document.getElementById('ImgRadimage'), c = document.getElementById('canvasImgRadimage');
                if (img && c) { c.width = img.width; c.height = img.height; paint(); }
            });
        }
        $(document)
            .on('change', '#txtRadType', function () { $('#hdnRadType').val(this.value); $('#btnRadDetNew').removeAttr('disabled'); $('#Btnradtype').click(); })
            .on('change', '#txtRadDesc', function () { $('#hdnRadDescript').val(''); $('#btnRadDetNew').removeAttr('disabled'); $('#btnDummy').click(); })
            .on('change', '#RptrRadDetailsEntry_txtRadOrganDetails', function () { $('#RptrRadDetailsEntry_hidFootOrganCode, #RptrRadDetailsEntry_hidFootOrgan').val(this.value); })
            .on('change', '#RptrRadDetailsEntry_txtRadProcedure', function () { $('#RptrRadDetailsEntry_hidFootProcedure').val(this.value); })
            .on('click', '#canvasImgRadimage', function (e) { draw(points($('#txtCoords').val()).concat([Math.round(e.offsetX), Math.round(e.offsetY)]).join(',')); })
            .on('click', '#btnYes', function () { $('#confirm_value').val('Yes'); $('#hdnPosClear').val('Y'); $('#dlgConfirm').hide(); $('#btncheck').click(); })
            .on('click', '#btnNo', function () { $('#dlgConfirm').hide(); });
        document.addEventListener('load', function (e) { if (e.target.id == 'ImgRadimage') LoadImagePath(); }, true);
    </script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:ScriptManager ID="ScriptManager2" runat="server" EnablePageMethods="true" />
        <input type="hidden" id="confirm_value" runat="server" />
        <div id="dlgConfirm">
            <div id="divconfirmation" runat="server"></div>
            <button type="button" id="btnYes">Yes</button> <button type="button" id="btnNo">No</button>
        </div>
        <div id="divMessage"></div>
        <asp:UpdateProgress ID="updateProgress1" runat="server"><ProgressTemplate>Please wait...</ProgressTemplate></asp:UpdateProgress>
        <input type="hidden" id="hdnImgEditor" runat="server" />
        <asp:FileUpload ID="ImageUpload" runat="server" /> <asp:Button ID="btAdd" runat="server" Text="Upload" />
        <asp:UpdatePanel ID="UpdatePanel1" runat="server">
            <ContentTemplate>
                <div id="divImage"><img id="ImgRadimage" runat="server" alt="" /><canvas id="canvasImgRadimage"></canvas></div>
                <div id="divMap"></div>
                <input type="hidden" id="txtCoords" runat="server" />
                <input type="hidden" id="txtprevposX" runat="server" />
                <input type="hidden" id="txtFilename" runat="server" />
                <input type="hidden" id="hdnPosClear" runat="server" value="N" />
                <table>
                    <tr><td><span id="lblRadType" runat="server">Radiology type</span></td><td><input type="text" id="txtRadType" runat="server" /></td></tr>
                    <tr><td><span id="lblRadDesc" runat="server">Description</span></td>
                        <td><input type="text" id="txtRadDesc" runat="server" /><input type="hidden" id="hdnRadDescript" runat="server" /></td></tr>
                    <tr><td><span id="lblRadShortName" runat="server">Short name</span></td><td><input type="text" id="txtRadShortName" runat="server" /></td></tr>
                    <tr><td><span id="lblRadStatus" runat="server">Status</span></td>
                        <td><select id="optRadStatus" runat="server"><option value="Y">Active</option><option value="N">Inactive</option></select></td></tr>
                </table>
                <input type="hidden" id="hdnRadType" runat="server" />
                <input type="hidden" id="hdnMode" runat="server" />
                <asp:Repeater ID="RptrRadDetailsEntry" runat="server">
                    <HeaderTemplate>
                        <table id="tblViews"><tr><th>View</th><th>Position</th><th>CPT description</th><th>Total views</th><th>Duplicate</th><th></th></tr>
                    </HeaderTemplate>
                    <ItemTemplate>
                        <tr class='<%# Eval("Cancelled").ToString() == "1" ? "removed" : "view" %>'>
                            <td><input type="hidden" id="hdnItemId" runat="server" value='<%# Eval("Slno") %>' />
                                <input type="hidden" id="hdnOrgan" runat="server" value='<%# Eval("Organ") %>' />
                                <input type="hidden" id="hdnPosition" runat="server" value='<%# Eval("Position") %>' />
                                <input type="hidden" id="hdnProcedure" runat="server" value='<%# Eval("ProDescript") %>' />
                                <input type="hidden" id="hdnCancelled" runat="server" value='<%# Eval("Cancelled") %>' />
                                <input type="hidden" id="hdnTotalviews" runat="server" value='<%# Eval("PON_TotalViews") %>' />
                                <input type="hidden" id="hdnduplicate" runat="server" value='<%# Eval("PEC_Allowduplicate") %>' />
                                <input type="hidden" id="hdnPoCode" runat="server" value='<%# Eval("PO_CODE") %>' />
                                <input type="hidden" id="hdnProCode" runat="server" value='<%# Eval("PD_CODE") %>' />
                                <%# Eval("Organ") %></td>
                            <td><%# Eval("Position") %></td>
                            <td><%# Eval("ProDescript") %></td>
                            <td><%# Eval("PON_TotalViews") %></td>
                            <td><%# Eval("PEC_Allowduplicate") %></td>
                            <td><asp:LinkButton ID="lnkEdit" runat="server" CommandName="EditRow" CommandArgument='<%# Eval("Slno") %>' Text="Edit" />
                                <asp:LinkButton ID="lnkDelete" runat="server" CommandName="DeleteRow" CommandArgument='<%# Eval("Slno") %>' Text="Delete" /></td>
                        </tr>
                    </ItemTemplate>
                    <FooterTemplate><uc:EntryRow ID="RptrRadDetailsEntry" runat="server" ClientIDMode="Static" /></table></FooterTemplate>
                </asp:Repeater>
            </ContentTemplate>
            <Triggers>
                <asp:AsyncPostBackTrigger ControlID="btnRadDetNew" />
                <asp:AsyncPostBackTrigger ControlID="btnDummy" />
                <asp:AsyncPostBackTrigger ControlID="Btnradtype" />
                <asp:AsyncPostBackTrigger ControlID="btncheck" />
            </Triggers>
        </asp:UpdatePanel>
        <button type="button" id="btnRadDetNew" runat="server">New</button>
        <asp:Button ID="btnRadDetSave" runat="server" Text="Save" UseSubmitBehavior="false"
            OnClientClick="this.disabled = true; $('#btncheck').click(); return false;" />
        <button type="button" id="btnRadDetClose" runat="server" onclick="window.close();">Close</button>
        <button type="button" id="btnDummy" runat="server" style="display: none"></button>
        <button type="button" id="Btnradtype" runat="server" style="display: none"></button>
        <input type="button" id="btncheck" runat="server" style="display: none" />
    </form>
</body>
</html>
