' Provides two ASP.NET server controls. PageResource turns a comma-separated list of resource
' paths into link tags prefixed with the session's SkinPath. RedirectButton keeps its settings in
' ViewState, derives an app-relative FullURL from URL, and hides itself when the access check for
' that URL fails. It opens the target through MainP.JSPopupWindowCall, either from the client
' onClick or from a script written after a postback click. SetAccessibility is rerun whenever URL
' or DontCheckSecurity changes, which their setters do.
Option Explicit On
Imports Telerik.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Text.RegularExpressions


<ToolboxData("<{0}:PageResource runat=server></{0}:PageResource>"), _
   DefaultProperty("Text")> _
Public Class PageResource
    Inherits Web.UI.WebControls.Literal
    'EXAMPLE: <web:PageResource ID="PageResource1" runat="server" res="res/css/1.css" />
    ' rel/type is optional and will default to stylesheet and text/css

    Dim _rel As String
    ''' <summary>
    ''' All three fields start as Nothing; empty rel and type get their defaults in Render, not
    ''' here.
    ''' </summary>
    Dim _type As String
    Dim _res As String

    ''' <summary>
    ''' DefaultValue only informs the designer; the stylesheet default is actually applied in
    ''' Render.
    ''' </summary>
    <Bindable(True)> _
    <DefaultValue("stylesheet")> _
    <Category("PageResource")> _
    Public Property rel() As String
        Get
            Return Me._rel
        End Get
        Set(ByVal value As String)
            Me._rel = value
        End Set
    End Property

    <Bindable(True)> _
    <DefaultValue("text/css")> _
    <Category("PageResource")> _
    Public Property [type]() As String
        Get
            Return Me._type
        End Get
        Set(ByVal value As String)
            Me._type = value
        End Set
    End Property

    <Bindable(True)> _
    <Category("PageResource")> _
    Public Property res() As String
        Get
            Return Me._res
        End Get
        Set(ByVal value As String)
            Me._res = value
        End Set
    End Property

    ''' <summary>
    ''' Example: res "a.css, ,b.css" with SkinPath "skins/blue/" renders two links, to
    ''' skins/blue/a.css and skins/blue/b.css, and the blank entry is skipped after trimming.
    ''' Defaults written into _rel and _type stay on the instance, and an empty res leaves the
    ''' literal blank.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        Dim t As String

        If Len(_res) > 0 Then
            If Len(_rel) = 0 Then _rel = "stylesheet"
            If Len(_type) = 0 Then _type = "text/css"

            Dim comp() As String = Split(_res, ",")
            t = ""
            Dim RelativeBasePath As String = CStr(System.Web.HttpContext.Current.Session("SkinPath"))
            For i As Integer = LBound(comp) To UBound(comp)
                comp(i) = Trim(comp(i))
                If Len(comp(i)) > 0 Then
                    t = t & "<link href=""" & RelativeBasePath & comp(i) & """ type=""" & _type & """ rel=""" & _rel & """ />"
                End If
            Next
            Me.Text = t
        Else
            Me.Text = ""
        End If
        MyBase.Render(writer)
    End Sub
End Class

<ToolboxData("<{0}:RedirectButton runat=server></{0}:RedirectButton>"), _
   DefaultProperty("Text")> _
Public Class RedirectButton
    Inherits System.Web.UI.WebControls.Button
    Implements INamingContainer

    ''' <summary>
    ''' Hides Button's Click; OnClick below raises only this event and does not call the base
    ''' OnClick.
    ''' </summary>
    Public Shadows Event Click As System.EventHandler
    <Bindable(False), Category("Behavior")> _
    Public Property DontCheckSecurity As Boolean
        Get
            ' With no stored value, CBool(Nothing) gives False without error, so the second Return
            ' runs only when the stored value cannot be converted; the getters below with this
            ' shape work the same way, so unset PHeight and PWidth read as 0.
            On Error Resume Next
            Return CBool(Me.ViewState("XChkSec"))
            Return True
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("XChkSec") = Value
            ' Access depends on this flag, so it is recomputed at once.
            SetAccessibility()
        End Set
    End Property

    <Bindable(False), Category("Behavior")> _
    Public Property Redirect As Boolean
        Get
            On Error Resume Next
            Return CBool(Me.ViewState("Redirect"))
            Return True
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("Redirect") = Value
        End Set
    End Property
    <Bindable(False), Category("Popup")> _
    Public Property IsPopup As Boolean
        Get
            On Error Resume Next
            Return CBool(Me.ViewState("IsPopup"))
            Return False
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("IsPopup") = Value
        End Set
    End Property

    <Bindable(False), Category("Popup")> _
    Public Property Resizable As Boolean
        Get
            On Error Resume Next
            Return CBool(Me.ViewState("Resizable"))
            Return False
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("Resizable") = Value
        End Set
    End Property

    <Bindable(False), Category("Popup")> _
    Public Property Scrollable As Boolean
        Get
            On Error Resume Next
            Return CBool(Me.ViewState("Scrollable"))
            Return False
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("Scrollable") = Value
        End Set
    End Property
    <Bindable(False), Category("Popup")> _
    Public Property Statusbar As Boolean
        Get
            On Error Resume Next
            Return CBool(Me.ViewState("Statusbar"))
            Return False
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("Statusbar") = Value
        End Set
    End Property

    <Bindable(False), Category("Popup")> _
    Public Property PHeight As Integer
        Get
            On Error Resume Next
            Return CInt(Me.ViewState("PHeight"))
            Return 600
        End Get
        Set(ByVal Value As Integer)
            Me.ViewState("PHeight") = Value
        End Set
    End Property

    <Bindable(False), Category("Popup")> _
    Public Property PWidth As Integer
        Get
            On Error Resume Next
            Return CInt(Me.ViewState("PWidth"))
            Return 800
        End Get
        Set(ByVal Value As Integer)
            Me.ViewState("PWidth") = Value
        End Set
    End Property

    <Bindable(False), Category("Popup")> _
    Public Property WindowID As String
        Get
            On Error Resume Next
            ' An explicit Window value wins; otherwise a popup targets a window named after the
            ' ClientID and a non-popup targets "_self".
            Return CStr(IIf(Len(Me.ViewState("Window")) = 0, IIf(Me.IsPopup, Me.ClientID, "_self"), Me.ViewState("Window")))
            Return CStr(IIf(Me.IsPopup, Me.ClientID, "_self"))
        End Get
        Set(ByVal Value As String)
            Me.ViewState("Window") = Value
        End Set
    End Property

    <Bindable(False), Category("Data")> _
    Public Property URL As String
        Get
            On Error Resume Next
            Return CStr(Me.ViewState("URL"))
            Return ""
        End Get
        Set(ByVal Value As String)
            On Error Resume Next
            Me.ViewState("URL") = Value
            ' Cleared so that FullURL is recomputed from the new URL before the access check runs.
            Me.ViewState("FullURL") = Nothing
            SetAccessibility()
        End Set
    End Property

    <Bindable(False), Category("Data")> _
    Public ReadOnly Property FullURL As String
        Get
            ' Computed once and cached in ViewState until URL changes; the result is app-relative,
            ' with the first occurrence of Main.GetReqAppPath removed case-insensitively.
            If Me.ViewState("FullURL") Is Nothing Then
                Try
                    If Regex.IsMatch(Me.URL, "https?\:\/\/", _
                       RegexOptions.IgnoreCase Or RegexOptions.Singleline) Or Left(Me.URL, 1) = "/" Then 'Complete URL (scheme and host dropped)
                        Me.ViewState("FullURL") = Replace(ResolveUrl(Regex.Replace(Me.URL, "^https?\:\/\/[^/]*", "", RegexOptions.IgnoreCase)), Main.GetReqAppPath, "", 1, 1, CompareMethod.Text)
                    ElseIf Left(Me.URL, 1) = "/" Then 'Already full URL (must remove app path)
                        Me.ViewState("FullURL") = Replace(Me.URL, Main.GetReqAppPath, "", 1, 1, CompareMethod.Text)
                    ElseIf Left(Me.URL, 1) = "~" Then 'Replace with app path
                        Me.ViewState("FullURL") = Mid(Me.URL, 2)
                    ElseIf Left(Me.URL, 3) = "../" Then 'Tranverse directory support for JSPopupWindowCall()
                        Dim plainHref As String = Left(System.Web.HttpContext.Current.Request.Path, InStrRev(System.Web.HttpContext.Current.Request.Path, "/")) & Me.URL
                        Dim pattern As String = "\/[^/\.]*?\/\.\.\/"
                        Dim m As Match = Regex.Match(plainHref, pattern)
                        While m.Success
                            plainHref = Replace(plainHref, m.Value, "/")
                            m = Regex.Match(plainHref, pattern)
                        End While
                        If Left(plainHref, 4) = "/../" Then 'Should not be able to traverse out past wwwroot
                            MainP.ModuleLog("URL Error, tranversing pass wwwroot: " & plainHref, modLogging.SeverityLvl.DebugInfo, False, False)
                        End If
                        Me.ViewState("FullURL") = Replace(plainHref, Main.GetReqAppPath, "", 1, 1, CompareMethod.Text) 'The above handles the transverse window back path
                    Else
                        ' A plain relative URL is resolved against the current request's folder,
                        ' and then the app path is removed.
                        Me.ViewState("FullURL") = Replace(Left(System.Web.HttpContext.Current.Request.Path, InStrRev(System.Web.HttpContext.Current.Request.Path, "/")) & Me.URL, Main.GetReqAppPath, "", 1, 1, CompareMethod.Text) 'Relative URL (same dir as req page) (remove app path)
                    End If
                Catch ex As Exception
                    ' Nothing is not treated as a cached value, so the next read computes it
                    ' again.
                    Me.ViewState("FullURL") = Nothing
                End Try
            End If
            Return modData.NZStr(Me.ViewState("FullURL"), "")
        End Get
    End Property

    <Bindable(False), Category("Behavior")> _
    Public Property AutoPostBack As Boolean
        Get
            On Error Resume Next
            Return CBool(Me.ViewState("AutoPostBack"))
            Return True
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("AutoPostBack") = Value
        End Set
    End Property

    ''' <summary>
    ''' The onClick script depends on two flags. With AutoPostBack off and Redirect on, it opens the
    ''' target client-side and returns false to stop the postback. With AutoPostBack on, the script
    ''' is empty and OnClick handles the redirect after the postback. With both off, it is only
    ''' "return false;", so the click does nothing. Me.Visible here uses the access-aware override
    ''' below.
    ''' </summary>
    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
        On Error Resume Next
        Me.EnsureChildControls()
        If Me.Visible Then
            Me.Attributes.Remove("onClick")
            Me.Attributes.Add("onClick", CStr(IIf(Not Me.AutoPostBack And Me.Redirect, MainP.JSPopupWindowCall(Main.GetReqAppPath() & Me.FullURL, Me.WindowID, Me.PWidth, Me.PHeight, Me.Resizable, Me.Scrollable, Me.Statusbar, Me.IsPopup), "") & IIf(Me.AutoPostBack, "", "return false;")))
            MyBase.Render(output)
        End If
    End Sub

    ''' <summary>
    ''' The script is written straight to the response during event processing, so it comes before
    ''' the page's rendered markup.
    ''' </summary>
    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        RaiseEvent Click(Me, e)
        If Me.Redirect Then
            System.Web.HttpContext.Current.Response.Write("<script>" & MainP.JSPopupWindowCall(Main.GetReqAppPath() & Me.FullURL, Me.WindowID, Me.PWidth, Me.PHeight, Me.Resizable, Me.Scrollable, Me.Statusbar, Me.IsPopup) & "</script>")
        End If
    End Sub
    ''' <summary>
    ''' Access is computed before the base init, so Visible already means something during later
    ''' stages.
    ''' </summary>
    Protected Overrides Sub OnInit(e As EventArgs)
        Me.SetAccessibility()
        MyBase.OnInit(e)
    End Sub
    ''' <summary>
    ''' DontCheckSecurity grants access without calling Main.CheckMyAccess. Otherwise the query
    ''' string is stripped first, so "report.aspx?id=5" is checked as "report.aspx". Under On Error
    ''' Resume Next, a check that throws leaves the stored flag unchanged.
    ''' </summary>
    Private Sub SetAccessibility()
        On Error Resume Next
        If Me.DontCheckSecurity = True Then
            Me.ViewState("CanAccess") = True
        Else
            Dim qmpos As Integer = InStr(Me.FullURL, "?")
            If qmpos > 0 Then
                Me.ViewState("CanAccess") = Main.CheckMyAccess(Left(Me.FullURL, qmpos - 1), True)
            Else
                Me.ViewState("CanAccess") = Main.CheckMyAccess(Me.FullURL, True)
            End If
        End If
    End Sub
    ' Overridden Visible property setter and getter
    Public Overrides Property Visible() As Boolean
        Get
            ' The button is visible only when both the base Visible and the stored access flag are
            ' true; the check runs lazily if no flag is stored yet.
            If Me.ViewState("CanAccess") = Nothing Then Me.SetAccessibility()
            Return MyBase.Visible And Me.ViewState("CanAccess")
        End Get
        Set(ByVal State As Boolean)
            MyBase.Visible = State
        End Set
    End Property
End Class
