<%@ Page Language="vb" AutoEventWireup="false" Inherits="CalreDor.SecEditGroup" %>
<!DOCTYPE html>
<html>
<head>
    <title>Group</title>
</head>
<body>
    <form id="Form1" runat="server">
        <h3><asp:Label ID="lblTitle" runat="server" /></h3>
        <table>
            <tr><td>Group ID</td><td><asp:Label ID="lblSecGroupID" runat="server" /></td></tr>
            <tr><td>Group name</td>
                <td><asp:TextBox ID="txtGroupName" runat="server" />
                    <asp:Button ID="btnChange" runat="server" Text="Change" CausesValidation="false" />
                    <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtGroupName" ErrorMessage="A group name is required." Text="*" />
                    <asp:CustomValidator ID="CustomValidator1" runat="server" ControlToValidate="txtGroupName" OnServerValidate="ValidateGroupName" ErrorMessage="The group name is invalid or already taken." Text="*" /></td></tr>
            <tr><td>Start page</td><td><asp:TextBox ID="txtStartURL" runat="server" /></td></tr>
            <tr><td>Start page priority</td><td><asp:TextBox ID="txtStartURLPriority" runat="server" /></td></tr>
        </table>
        <asp:ValidationSummary ID="ValidationSummary1" runat="server" />
        <p>
            <asp:Button ID="btnCancel" runat="server" Text="Close" CausesValidation="false" />
            <asp:Button ID="btnRevert" runat="server" Text="Revert" CausesValidation="false" />
            <asp:Button ID="btnUpdate" runat="server" Text="Save" />
        </p>
    </form>
</body>
</html>
