<%@ Page Language="vb" AutoEventWireup="false" Inherits="CalreDor.SecEditResGroup" %>
<!DOCTYPE html>
<html>
<head>
    <title>Resource permission</title>
    <script type="text/javascript">
        // Popup height and width must be whole numbers (the server converts them with CInt).
        function isWhole(source, args) { args.IsValid = /^\s*\d+\s*$/.test(args.Value); }
    </script>
</head>
<body>
    <form id="Form1" runat="server">
        <h3><asp:Label ID="lblTitle" runat="server" Text="Resource permission" /></h3>
        <table>
            <tr><td>Resource</td>
                <td colspan="3"><asp:TextBox ID="txtURL" runat="server" Width="400px" />
                    <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtURL" ErrorMessage="A resource URL is required." Text="*" /></td></tr>
            <tr><td>Group</td>
                <td colspan="3"><asp:DropDownList ID="cmbSecGroup" runat="server" />
                    <asp:Button ID="btnLoad" runat="server" Text="Load" CausesValidation="false" />
                    <asp:CheckBox ID="Grant" runat="server" Text="Grant" /></td></tr>
            <tr><td><asp:Label ID="lblMenuName" runat="server" Text="Menu name" /></td>
                <td><asp:TextBox ID="txtMenuName" runat="server" /></td>
                <td colspan="2"><asp:CheckBox ID="PopupSetting" runat="server" Text="Popup" /></td></tr>
            <tr><td><asp:Label ID="lblContext" runat="server" Text="Context" /></td>
                <td><asp:TextBox ID="txtContext" runat="server" /></td>
                <td colspan="2"><asp:CheckBox ID="StatusBar" runat="server" Text="Status bar" /></td></tr>
            <tr><td><asp:Label ID="lblMenuType" runat="server" Text="Menu type" /></td>
                <td><asp:DropDownList ID="cmbMenuType" runat="server">
                        <asp:ListItem Value="Text">Text</asp:ListItem>
                        <asp:ListItem Value="Image">Image</asp:ListItem>
                    </asp:DropDownList></td>
                <td colspan="2"><asp:CheckBox ID="ScrollBars" runat="server" Text="Scroll bars" /></td></tr>
            <tr><td><asp:Label ID="lblFrameTarget" runat="server" Text="Target frame" /></td>
                <td><asp:TextBox ID="txtFrameTarget" runat="server" /></td>
                <td colspan="2"><asp:CheckBox ID="Resizable" runat="server" Text="Resizable" /></td></tr>
            <tr><td><asp:Label ID="lblDefaultCss" runat="server" Text="Default CSS" /></td>
                <td><asp:TextBox ID="txtDefaultCss" runat="server" /></td>
                <td><asp:Label ID="lblHeight" runat="server" Text="Height" /></td>
                <td><asp:TextBox ID="txtHeight" runat="server" Width="50px" />
                    <asp:RequiredFieldValidator ID="rfHeight" runat="server" ControlToValidate="txtHeight" ErrorMessage="A popup height is required." Text="*" />
                    <asp:CustomValidator ID="cvHeight" runat="server" ControlToValidate="txtHeight" ClientValidationFunction="isWhole" ErrorMessage="The popup height must be a whole number." Text="*" /></td></tr>
            <tr><td><asp:Label ID="lblMouseOverCss" runat="server" Text="Mouse-over CSS" /></td>
                <td><asp:TextBox ID="txtMouseOverCss" runat="server" /></td>
                <td><asp:Label ID="lblWidth" runat="server" Text="Width" /></td>
                <td><asp:TextBox ID="txtWidth" runat="server" Width="50px" />
                    <asp:RequiredFieldValidator ID="rfWidth" runat="server" ControlToValidate="txtWidth" ErrorMessage="A popup width is required." Text="*" />
                    <asp:CustomValidator ID="cvWidth" runat="server" ControlToValidate="txtWidth" ClientValidationFunction="isWhole" ErrorMessage="The popup width must be a whole number." Text="*" /></td></tr>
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
