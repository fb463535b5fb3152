' An image button that opens an application page, either through script placed in its onClick
' attribute or through script written to the response after a server-side click, and that stays
' hidden when the current user may not reach the target. FullURL turns URL into a path relative to
' the application and caches it in view state. SetAccessibility passes that path, minus any query
' string, to CheckMyAccess and stores the answer as CanAccess, which Visible combines with the
' base visibility. Setting URL or DontCheckSecurity clears or recomputes these cached values, and
' Render and OnClick both pass FullURL and the popup settings to MainP.JSPopupWindowCall.
Imports System.Web.UI
Imports System.Security.Permissions
Imports System.Web.UI.WebControls
Imports System.ComponentModel
Imports System.Web


<DefaultProperty("Text"), ToolboxData("<{0}:RedirectImageButton runat=server></{0}:RedirectImageButton>")> _
Public Class RedirectImageButton
    Inherits System.Web.UI.WebControls.ImageButton
    Implements System.Web.UI.INamingContainer


    ''' <summary>
    ''' Hides the base Click event; OnClick raises only this one, so handlers attached through the
    ''' base ImageButton type are not called.
    ''' </summary>
    Public Shadows Event Click As ImageClickEventHandler
    <Category("Behavior"), Bindable(False)> _
    Public Property DontCheckSecurity() As Boolean
        Get
            On Error Resume Next
            ' A missing entry converts to False, so the access check runs unless the flag is set
            ' to True; the Return True below is reached only if the conversion raises.
            Return CBool(ViewState("XChkSec"))
            Return True
        End Get
        Set(ByVal value As Boolean)
            ViewState("XChkSec") = value
            ' Access is recomputed at once, so Visible reflects the new flag without waiting for
            ' OnInit.
            SetAccessibility()
        End Set
    End Property


    <Category("Behavior"), Bindable(False)> _
    Public Property Redirect() As Boolean
        Get
            On Error Resume Next
            Return CBool(ViewState("Redirect"))
            Return True
        End Get
        Set(ByVal value As Boolean)
            ViewState("Redirect") = value
        End Set
    End Property
    <Category("Popup"), Bindable(False)> _
    Public Property IsPopup() As Boolean
        Get
            On Error Resume Next
            Return CBool(ViewState("IsPopup"))
            Return False
        End Get
        Set(ByVal value As Boolean)
            ViewState("IsPopup") = value
        End Set
    End Property
    <Bindable(False), Category("Popup")> _
    Public Property Resizable() As Boolean
        Get
            On Error Resume Next
            Return CBool(ViewState("Resizable"))
            Return False
        End Get
        Set(ByVal value As Boolean)
            ViewState("Resizable") = value
        End Set
    End Property
    <Category("Popup"), Bindable(False)> _
    Public Property Scrollable() As Boolean
        Get
            On Error Resume Next
            Return CBool(ViewState("Scrollable"))
            Return False
        End Get
        Set(ByVal value As Boolean)
            ViewState("Scrollable") = value
        End Set
    End Property
    <Bindable(False), Category("Popup")> _
    Public Property Statusbar() As Boolean
        Get
            On Error Resume Next
            Return CBool(ViewState("Statusbar"))
            Return False
        End Get
        Set(ByVal value As Boolean)
            ViewState("Statusbar") = value
        End Set
    End Property
    <Category("Popup"), Bindable(False)> _
    Public Property PHeight() As Integer
        Get
            On Error Resume Next
            ' An unset height reads 0, since CInt of a missing entry is 0; 600 is returned only
            ' when the stored value cannot be converted.
            Return CInt(ViewState("PHeight"))
            Return 600
        End Get
        Set(ByVal value As Integer)
            ViewState("PHeight") = value
        End Set
    End Property
    <Category("Popup"), Bindable(False)> _
    Public Property PWidth() As Integer
        Get
            On Error Resume Next
            Return CInt(ViewState("PWidth"))
            Return 800
        End Get
        Set(ByVal value As Integer)
            ViewState("PWidth") = value
        End Set
    End Property
    <Category("Popup"), Bindable(False)> _
    Public Property WindowID() As String
        Get
            On Error Resume Next
            ' Len of a missing entry is 0, so with no window set a popup targets a window named
            ' after this control's ClientID and a non-popup targets _self.
            Return IIf(Len(ViewState("Window")) = 0, IIf(IsPopup, Me.ClientID, "_self"), ViewState("Window"))
            Return IIf(IsPopup, Me.ClientID, "_self")
        End Get
        Set(ByVal value As String)
            ViewState("Window") = value
        End Set
    End Property
    <Category("Data"), Bindable(False)> _
    Public Property URL() As String
        Get
            On Error Resume Next
            Return ViewState("URL")
            Return ""
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            ViewState("URL") = value
            ' Clears the cached FullURL so the next read rebuilds it from the new URL, then
            ' re-runs the access check against it.
            ViewState("FullURL") = Nothing
            SetAccessibility()
        End Set
    End Property
    <Category("Data"), Bindable(False)> _
    Public ReadOnly Property FullURL() As String
        Get
            ' Computed once and cached in view state until URL is set again; the result has the
            ' first case-insensitive match of GetReqAppPath() removed, so it is relative to the
            ' application root.
            If ViewState("FullURL") Is Nothing Then
                Try
                    If System.Text.RegularExpressions.Regex.IsMatch(URL, "https?\:\/\/", System.Text.RegularExpressions.RegexOptions.IgnoreCase + System.Text.RegularExpressions.RegexOptions.Singleline) Or Left(URL, 1) = "/" Then
                        ' Scheme and host are dropped, so the path is checked and linked like any other.
                        ViewState("FullURL") = Replace(Me.ResolveUrl(System.Text.RegularExpressions.Regex.Replace(URL, "^https?\:\/\/[^/]*", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)), GetReqAppPath(), "", 1, 1, vbTextCompare)
                    ElseIf Left(URL, 1) = "/" Then
                        ViewState("FullURL") = Replace(URL, GetReqAppPath(), "", 1, 1, vbTextCompare)
                    ElseIf Left(URL, 1) = "~" Then
                        ViewState("FullURL") = Mid(URL, 2)
                    ElseIf Left(URL, 3) = "../" Then
                        ' Appends the URL to the current request's directory, e.g. path
                        ' /app/a/b/page.aspx and URL ../x.aspx give /app/a/b/../x.aspx.
                        Dim NewHREF As String = Left(HttpContext.Current.Request.Path, InStrRev(HttpContext.Current.Request.Path, "/")) & URL
                        Dim RegexFilter As String = "\/[^/\.]*?\/\.\.\/"
                        Dim Re As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(NewHREF, RegexFilter)
                        ' Each pass collapses a segment followed by /../ into /, so
                        ' /app/a/b/../x.aspx becomes /app/a/x.aspx; Replace swaps every copy of
                        ' the matched text, and segments containing a dot are not collapsed.
                        Do While Re.Success
                            NewHREF = Replace(NewHREF, Re.Value, "/")
                            Re = System.Text.RegularExpressions.Regex.Match(NewHREF, RegexFilter)
                        Loop
                        ' More ../ steps than directories leaves a leading /../; this is only
                        ' logged, and the path is still stored.
                        If Left(NewHREF, 4) = "/../" Then
                            MainP.ModuleLog("URL Error, tranversing pass wwwroot: " & NewHREF, modLogging.SeverityLvl.DebugInfo, False, False)
                        End If
                        ViewState("FullURL") = Replace(NewHREF, GetReqAppPath(), "", 1, 1, vbTextCompare)
                    Else
                        ' A bare relative name is joined to the current request's directory, so
                        ' x.aspx requested from /app/a/page.aspx becomes /app/a/x.aspx before the
                        ' application path is removed.
                        ViewState("FullURL") = Replace(Left(HttpContext.Current.Request.Path, InStrRev(HttpContext.Current.Request.Path, "/")) & URL, GetReqAppPath(), "", 1, 1, vbTextCompare)
                    End If
                Catch ex As Exception
                    ' On any failure nothing is cached, so the property returns an empty string
                    ' and tries again on the next read.
                    ViewState("FullURL") = Nothing
                End Try
            End If
            Return NZStr(ViewState("FullURL"), "")
        End Get
    End Property
    <Category("Behavior"), Bindable(False)> _
    Public Property AutoPostBack() As Boolean
        Get
            On Error Resume Next
            Return CBool(ViewState("AutoPostBack"))
            Return True
        End Get
        Set(ByVal value As Boolean)
            ViewState("AutoPostBack") = value
        End Set
    End Property

    Protected Overrides Sub Render(ByVal output As HtmlTextWriter)


        On Error Resume Next
        Me.EnsureChildControls()
        ' Visible includes the access check, so a control the user cannot reach renders nothing.
        If Me.Visible Then
            Me.Attributes.Remove("onClick")
            ' Not binds tighter than And, so popup script is emitted only when AutoPostBack is off
            ' and Redirect is on. With AutoPostBack off the handler ends in return false to stop
            ' the postback; with it on the handler is empty and the click posts back. IIf
            ' evaluates both branches, so JSPopupWindowCall runs even when its result is dropped.
            Me.Attributes.Add("onClick", IIf(Not AutoPostBack And Redirect, MainP.JSPopupWindowCall(GetReqAppPath() & FullURL, WindowID, PWidth, PHeight, Resizable, Scrollable, Statusbar, IsPopup), "") & IIf(AutoPostBack, "", "return false;"))
            MyBase.Render(output)
        End If

    End Sub

    Protected Overrides Sub OnClick(ByVal e As ImageClickEventArgs)

        ' Subscribers run before the redirect script is built, so they can still change URL or the
        ' popup settings it uses.
        RaiseEvent Click(Me, e)
        If Redirect Then
            ' The script is written straight into the response during event handling, so it lands
            ' ahead of the page markup rendered later.
            HttpContext.Current.Response.Write("<script>" & MainP.JSPopupWindowCall(GetReqAppPath() & FullURL, WindowID, PWidth, PHeight, Resizable, Scrollable, Statusbar, IsPopup) & "</script>")
        End If

    End Sub

    Protected Overrides Sub OnInit(ByVal e As EventArgs)

        ' Runs before the base initialisation, so CanAccess reflects the URL and DontCheckSecurity
        ' values assigned from markup.
        SetAccessibility()
        MyBase.OnInit(e)

    End Sub

    Private Sub SetAccessibility()

        ' If CheckMyAccess raises, CanAccess keeps its previous value.
        On Error Resume Next
        If DontCheckSecurity Then
            ViewState("CanAccess") = True
        Else
            ' The query string is cut off before the check, e.g. /a/x.aspx?id=3 is checked as
            ' /a/x.aspx.
            Dim i As Integer = InStr(FullURL, "?")
            If i > 0 Then
                ViewState("CanAccess") = CheckMyAccess(Left(FullURL, i - 1), True)
            Else
                ViewState("CanAccess") = CheckMyAccess(FullURL, True)
            End If
        End If

    End Sub

    Public Overrides Property Visible() As Boolean
        Get
            ' Compared with = against Nothing, a stored False also matches, so a denied result is
            ' re-checked on every read; the check also runs here if OnInit has not stored one yet.
            If Me.ViewState("CanAccess") = Nothing Then SetAccessibility()
            ' Effective visibility needs both the base flag and CanAccess; the setter below
            ' changes only the base flag.
            Return MyBase.Visible And Me.ViewState("CanAccess")
        End Get
        Set(ByVal value As Boolean)
            MyBase.Visible = value
        End Set
    End Property


End Class
