<%@ Page Language="vb" AutoEventWireup="false" %>
<%@ Register TagPrefix="cd" Namespace="CalreDor" Assembly="CalreDor" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Access-aware controls</title>
    <cd:PageResource ID="prStyles" runat="server" res="/site.css, /menu.css" />
</head>
<body>
    <form id="Form1" runat="server">
        <h3>Access-aware controls</h3>
        <p>Each control below is shown only when the signed-in user may open its URL.</p>
        <p>
            <cd:RedirectButton ID="btnNewUser" runat="server" Text="New user" URL="SecEditUser.aspx"
                Redirect="true" IsPopup="true" PWidth="600" PHeight="500" Resizable="true" Scrollable="true" />
            <cd:RedirectImageButton ID="imgPermissions" runat="server" ImageUrl="../images/groups.gif" AlternateText="Group permissions"
                URL="~/Security/SecGrpPermissions.aspx" Redirect="true" />
            <cd:RedirectLinkButton ID="lnkNewGroup" runat="server" Text="New group" URL="SecEditGroup.aspx"
                Redirect="true" AutoPostBack="true" IsPopup="true" PWidth="500" PHeight="300" />
            <cd:RedirectLinkButton ID="lnkRestricted" runat="server" Text="Restricted page" URL="~/Restricted/Secret.aspx" Redirect="true" />
        </p>
        <p>The same controls given a full address:
            <cd:RedirectButton ID="btnFullURL" runat="server" Text="Edit group" URL="http://localhost/Security/SecEditGroup.aspx" Redirect="true" />
            <cd:RedirectLinkButton ID="lnkFullURL" runat="server" Text="Edit user" URL="https://localhost/Security/SecEditUser.aspx" Redirect="true" />
            <cd:RedirectImageButton ID="imgFullURL" runat="server" ImageUrl="../images/groups.gif" AlternateText="Edit ability" URL="http://localhost/Security/SecEditAbility.aspx" Redirect="true" />
        </p>
        <p>Person: <cd:PersonPickerTextBox ID="ppPerson" runat="server" Width="250px" /></p>
        <p>Targets: <cd:TargetPickerTextBox ID="tpTargets" runat="server" Width="300px" /></p>
        <p><asp:Button ID="btnPost" runat="server" Text="Post back" /></p>
    </form>
</body>
</html>
