<%@ Page Language="vb" AutoEventWireup="false" Inherits="CalreDor.SecGroupPermissions" %>
<!DOCTYPE html>
<html>
<head>
    <title>Group permissions</title>
    <style type="text/css">.DGSpecialRow { font-weight: bold } .hgh { background: #eef } .PagingDisabled { color: gray }</style>
</head>
<body>
    <form id="Form1" runat="server">
        <h3><asp:Label ID="lblTitle" runat="server" Text="Group permissions" /></h3>
        <table>
            <tr>
                <td valign="top">
                    <asp:DataGrid ID="DataGrid1" runat="server" />
                </td>
                <td valign="top">
                    Group: <asp:Label ID="lblGroup" runat="server" />
                    <asp:Button ID="btnRefresh" runat="server" Text="Refresh" />
                    <asp:RadioButtonList ID="rbView" runat="server" AutoPostBack="true" RepeatDirection="Horizontal">
                        <asp:ListItem Value="AU">Assign users</asp:ListItem>
                        <asp:ListItem Value="GU" Selected="True">Group users</asp:ListItem>
                        <asp:ListItem Value="AP">Assign pages</asp:ListItem>
                        <asp:ListItem Value="GP">Group pages</asp:ListItem>
                        <asp:ListItem Value="AA">Assign abilities</asp:ListItem>
                        <asp:ListItem Value="GA">Group abilities</asp:ListItem>
                    </asp:RadioButtonList>
                    <asp:Panel ID="pnlPaging" runat="server">
                        <asp:LinkButton ID="FirstPage" runat="server" Text="First" />
                        <asp:LinkButton ID="PrevPage" runat="server" Text="Prev" />
                        Page <asp:DropDownList ID="cmbPage" runat="server" AutoPostBack="true" />
                        of <asp:Label ID="lblTotalPages" runat="server" />
                        <asp:LinkButton ID="NextPage" runat="server" Text="Next" />
                        <asp:LinkButton ID="LastPage" runat="server" Text="Last" />
                    </asp:Panel>
                    <asp:Label ID="lblNoRecords" runat="server" Text="No records found." Visible="false" />
                    <asp:DataGrid ID="Datagrid2" runat="server" />
                </td>
            </tr>
        </table>
        <input type="hidden" id="hScrollMem" runat="server" />
    </form>
</body>
</html>
