' Ends the portal session when the page loads and sends the browser on to the portal login page.
Imports System.Web

Public Class PortalLogout
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents HyperLink1 As System.Web.UI.WebControls.HyperLink

#End Region

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here

        Response.ClearHeaders()
        LogoutUser(False, True)
        MainP._SaveRememberMeDetails(False, "")

        HyperLink1.NavigateUrl = GetReqAppPath() + "/Portal/PortalLogin.aspx"
        ' The Refresh header makes the browser load the login page after 2 seconds, and HyperLink1
        ' shows the same URL for manual use.
        Response.AppendHeader("Refresh", "2; URL=" & HyperLink1.NavigateUrl)
    End Sub


End Class
