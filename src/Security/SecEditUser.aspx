<%@ Page Language="vb" AutoEventWireup="false" Inherits="CalreDor.SecEditUser" %>
<!DOCTYPE html>
<html>
<head>
    <title>User</title>
</head>
<body>
    <form id="Form1" runat="server">
        <h3><asp:Label ID="lblTitle" runat="server" /></h3>
        <table>
            <tr><td>Login ID</td><td><asp:Label ID="lblLoginID" runat="server" /></td></tr>
            <tr><td>User name</td>
                <td><asp:TextBox ID="txtUserName" runat="server" />
                    <asp:Button ID="btnChange" runat="server" Text="Change" CausesValidation="false" />
                    <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="txtUserName" ErrorMessage="A user name is required." Text="*" />
                    <asp:CustomValidator ID="CustomValidator1" runat="server" ControlToValidate="txtUserName" OnServerValidate="ValidateUsername" ErrorMessage="The user name is invalid or already taken." Text="*" /></td></tr>
            <tr><td>Display name</td>
                <td><asp:TextBox ID="txtDisplayName" runat="server" />
                    <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtDisplayName" ErrorMessage="A display name is required." Text="*" /></td></tr>
            <tr><td>Status</td>
                <td><asp:DropDownList ID="cmbStatus" runat="server">
                        <asp:ListItem Value="A">Active</asp:ListItem>
                        <asp:ListItem Value="D">Disabled</asp:ListItem>
                        <asp:ListItem Value="E">External (directory)</asp:ListItem>
                    </asp:DropDownList></td></tr>
            <tr><td>Failed logins</td><td><asp:Label ID="lblFailedLogins" runat="server" /></td></tr>
            <tr><td>Max failed logins</td>
                <td><asp:TextBox ID="txtMaxFailedLogins" runat="server" />
                    <asp:RangeValidator ID="RangeValidator1" runat="server" ControlToValidate="txtMaxFailedLogins" Type="Integer" MinimumValue="0" MaximumValue="9999" ErrorMessage="Max failed logins must be a whole number." Text="*" /></td></tr>
            <tr><td>Mobile</td>
                <td><asp:DropDownList ID="cmbSecType" runat="server">
                        <asp:ListItem Value="-">No pass-key</asp:ListItem>
                        <asp:ListItem Value="X">Pass-key always</asp:ListItem>
                        <asp:ListItem Value="n">Pass-key when untrusted</asp:ListItem>
                        <asp:ListItem Value="k">Key when untrusted</asp:ListItem>
                    </asp:DropDownList>
                    <asp:TextBox ID="txtMobile" runat="server" />
                    <asp:Button ID="btnTestMobile" runat="server" Text="Test Mobile" CausesValidation="false" /></td></tr>
            <tr><td>Groups</td>
                <td>Add: <asp:DropDownList ID="cmbAddGroup" runat="server" AutoPostBack="true" /><br />
                    <asp:ListBox ID="lstSecGroups" runat="server" AutoPostBack="true" Rows="6" /> (select to remove)</td></tr>
            <tr><td>Password</td>
                <td><asp:TextBox ID="txtPassword1" runat="server" TextMode="Password" />
                    <asp:RequiredFieldValidator ID="RequiredFieldValidator3" runat="server" ControlToValidate="txtPassword1" ErrorMessage="A password is required." Text="*" /></td></tr>
            <tr><td>Confirm password</td>
                <td><asp:TextBox ID="txtPassword2" runat="server" TextMode="Password" />
                    <asp:CompareValidator ID="CompareValidator1" runat="server" ControlToValidate="txtPassword2" ControlToCompare="txtPassword1" ErrorMessage="The passwords do not match." Text="*" /></td></tr>
        </table>
        <asp:ValidationSummary ID="ValidationSummary1" runat="server" />
        <asp:Label ID="lblErrMsg" runat="server" />
        <p>
            <asp:Button ID="btnCancel" runat="server" Text="Close" CausesValidation="false" />
            <asp:Button ID="btnRevert" runat="server" Text="Revert" CausesValidation="false" />
            <asp:Button ID="btnUpdate" runat="server" Text="Save" />
        </p>
    </form>
</body>
</html>
