<%@ Page Language="vb" AutoEventWireup="false" Inherits="CalreDor.MyMenu2" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Portal</title>
    <script type="text/javascript">
        // Shows the sub-menu of the chosen top menu link and, when a URL is given, opens it in the frame.
        function SelCur(name, url) {
            var subs = document.querySelectorAll('#options div[id$="s"]');
            for (var i = 0; i < subs.length; i++) subs[i].style.display = (subs[i].id == name + 's') ? '' : 'none';
            if (url) document.getElementById('Content').src = url;
        }
        // Opens a sub-menu link in the frame.
        function LinkTo(url, link) {
            document.getElementById('Content').src = url;
        }
    </script>
</head>
<body>
    <form id="Form1" runat="server">
        <input type="hidden" id="hid" runat="server" />
        <div id="menu">
            <asp:Panel ID="Panel1" runat="server">
                <asp:Label ID="lblWelcome" runat="server" Text="Welcome" />
                <asp:Label ID="lblUsername" runat="server" />
                <div id="dvLogin" runat="server"><asp:HyperLink ID="hlnkLogin" runat="server" NavigateUrl="~/Portal/PortalLogin.aspx" Target="Content">Log in</asp:HyperLink></div>
                <div id="dvLogout" runat="server"><asp:HyperLink ID="hlnkLogOut" runat="server" NavigateUrl="~/Portal/PortalLogout.aspx" Target="Content">Log out</asp:HyperLink></div>
                <asp:Button ID="btnTogView" runat="server" Text="Toggle view" />
            </asp:Panel>
            <asp:Literal ID="litTopMenu" runat="server" />
            <div id="options" runat="server"><asp:Literal ID="litSubMenu" runat="server" /></div>
        </div>
        <iframe id="Content" name="Content" runat="server" style="width:100%;height:600px;border:0"></iframe>
    </form>
</body>
</html>
