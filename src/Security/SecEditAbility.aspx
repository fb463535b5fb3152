<%@ Page Language="vb" AutoEventWireup="false" Inherits="CalreDor.SecEditAbility" %>
<!DOCTYPE html>
<html>
<head>
    <title>Module ability</title>
    <style type="text/css">.DGSpecialRow { font-weight: bold } .hgh { background: #eef } .PagingDisabled { color: gray }</style>
</head>
<body>
    <form id="Form1" runat="server">
        <h3><asp:Label ID="lblTitle" runat="server" Text="Module ability" /></h3>
        <table>
            <tr><td>Module</td>
                <td><asp:TextBox ID="txtModule" runat="server" />
                    <asp:RequiredFieldValidator ID="rfvModule" runat="server" ControlToValidate="txtModule" ErrorMessage="A module name is required." Text="*" /></td></tr>
            <tr><td>Ability</td>
                <td><asp:TextBox ID="txtAbility" runat="server" />
                    <asp:RequiredFieldValidator ID="rfvAbility" runat="server" ControlToValidate="txtAbility" ErrorMessage="An ability is required." Text="*" />
                    <asp:Button ID="btnSave" runat="server" Text="Save" /></td></tr>
            <tr id="trFilter" runat="server">
                <td>URL filter</td>
                <td><asp:TextBox ID="txtFilter" runat="server" />
                    <asp:CheckBox ID="cbxShowAll" runat="server" Text="Show All" />
                    <asp:Button ID="btnReload" runat="server" Text="Filter" CausesValidation="false" /></td>
            </tr>
        </table>
        <asp:ValidationSummary ID="vsThisPage" runat="server" />
        <asp:Label ID="lblError" runat="server" />
        <asp:Button ID="btnRefresh" runat="server" Text="Refresh" CausesValidation="false" />
        <asp:Panel ID="pnlPaging" runat="server">
            <asp:LinkButton ID="FirstPage" runat="server" Text="First" CausesValidation="false" />
            <asp:LinkButton ID="PrevPage" runat="server" Text="Prev" CausesValidation="false" />
            Page <asp:DropDownList ID="cmbPage" runat="server" AutoPostBack="true" />
            of <asp:Label ID="lblTotalPages" runat="server" />
            <asp:LinkButton ID="NextPage" runat="server" Text="Next" CausesValidation="false" />
            <asp:LinkButton ID="LastPage" runat="server" Text="Last" CausesValidation="false" />
            (<asp:Label ID="lblResultCount" runat="server" /> URLs)
        </asp:Panel>
        <asp:DataGrid ID="dgURLs" runat="server" AutoGenerateColumns="false" DataKeyField="RelativeURL">
            <ItemStyle CssClass="dgItem" />
            <AlternatingItemStyle CssClass="dgAltItem" />
            <Columns>
                <asp:TemplateColumn HeaderText="Linked">
                    <ItemTemplate><asp:CheckBox ID="cbxSelected" runat="server" AutoPostBack="true" Checked='<%# Not System.Convert.IsDBNull(Eval("ModuleName")) %>' /></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="RelativeURL" HeaderText="URL" />
                <asp:BoundColumn DataField="MenuName" HeaderText="Menu name" />
            </Columns>
        </asp:DataGrid>
        <p><asp:Button ID="btnCancel" runat="server" Text="Close" CausesValidation="false" /></p>
        <input type="hidden" id="hScrollMem" runat="server" />
        <input type="hidden" id="hRefresh" runat="server" />
    </form>
</body>
</html>
