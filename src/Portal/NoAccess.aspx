<%@ Page Language="vb" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>No access</title></head>
<body>
    <p>You do not have access to <%= Server.HtmlEncode(Request.QueryString.ToString()) %>.</p>
    <p><a href="PortalLogin.aspx">Sign in as another user</a> or <a href="../index.aspx">go back to the portal</a>.</p>
</body>
</html>
