<%@ Page Language="vb" AutoEventWireup="false" Inherits="CalreDor.PortalLogout" %>
<!DOCTYPE html>
<html>
<head><title>Signed out</title></head>
<body>
    <form id="Form1" runat="server">
        You are signed out. <asp:HyperLink ID="HyperLink1" runat="server">Sign in again</asp:HyperLink>
    </form>
</body>
</html>
