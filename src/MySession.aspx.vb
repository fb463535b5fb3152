Public Class MySession
    Inherits System.Web.UI.Page

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        '
        ' CODEGEN: This method call is required by the Web Form Designer
        ' Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    ''' <summary>
    ''' The response body is only "1" or empty, or a redirect. Page markup is always discarded by
    ''' Response.Clear.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim Key As String = NZStr(Request.QueryString("ImpKey"), "")
        Dim RedirectTo As String = ""
        If Len(Key) > 0 Then
            Response.Clear()
            If ImpersonateUser(Key, RedirectTo) Then
                ' An empty RedirectTo after success means the caller gets "1" as the whole body.
                If Len(RedirectTo) = 0 Then
                    Response.Write("1")
                Else
                    ' Response.Redirect ends the response here, so CompleteRequest below is not
                    ' reached on this path.
                    Response.Redirect(RedirectTo)
                End If
            Else
                ' On failure the body stays empty.
                MainP.ModuleLog("xxxImpersonate failed", modLogging.SeverityLvl.DebugInfo, False, False)
            End If
            System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
        Else
            Response.Clear()
            System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
        End If

    End Sub

End Class
