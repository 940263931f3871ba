<%@ Control Language="C#" %>
<%-- The repeater's entry row. Static "RptrRadDetailsEntry" with Predictable children gives its fields the client ids
     that the code-behind's scripts use (RptrRadDetailsEntry_txtRadOrganDetails, ...), which Mono's repeater items would not.
     Mono's HtmlSelect drops its listed options when the repeater binds, so the positions come from a bound list. --%>
<tr>
    <td><input type="text" id="txtRadOrganDetails" runat="server" ClientIDMode="Predictable" /></td>
    <td><select id="optOrganSpec" runat="server" ClientIDMode="Predictable" DataSource='<%# new[] { "AP", "PA", "Lateral", "Oblique" } %>' /></td>
    <td><input type="text" id="txtRadProcedure" runat="server" ClientIDMode="Predictable" /></td>
    <td><input type="text" id="txttotalViews" runat="server" ClientIDMode="Predictable" /></td>
    <td><input type="checkbox" id="chkfootduplicate" runat="server" ClientIDMode="Predictable" /></td>
    <td><input type="hidden" id="hidFootItemId" runat="server" ClientIDMode="Predictable" />
        <input type="hidden" id="hidFootOrganCode" runat="server" ClientIDMode="Predictable" />
        <input type="hidden" id="hidFootOrgan" runat="server" ClientIDMode="Predictable" />
        <input type="hidden" id="hidFootPosition" runat="server" ClientIDMode="Predictable" />
        <input type="hidden" id="hidFootProcedure" runat="server" ClientIDMode="Predictable" />
        <input type="hidden" id="hidfoottotalviews" runat="server" ClientIDMode="Predictable" />
        <asp:Button ID="btnAddItem" runat="server" CommandName="AddItem" Text="Add" />
        <asp:Button ID="btnClearRow" runat="server" CommandName="ClearRow" Text="Clear" /></td>
</tr>
