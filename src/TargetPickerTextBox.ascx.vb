' A composite control made of a multi-line textbox holding a target list and an image that opens
' the target picker popup. The popup is given the textbox's client ID as tid, plus PostBack=y when
' AutoPostBack is on, so it can write its result straight into this textbox and post the page
' back. Text changes on the server are relayed as the OnChange event. Disabling is refused;
' ReadOnly instead disables the textbox and hides the image at render time.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

<DefaultProperty("Text"), _
    ToolboxData("<{0}:TargetPickerTextBox runat=server></{0}:TargetPickerTextBox>")> _
Public Class TargetPickerTextBox
    Inherits WebControl
    Implements INamingContainer

#Region " Web Form Designer Generated Code "

    Private WithEvents txtTarget As New TextBox
    Private img As New Image

#End Region

    'Ramps up event to form load
    Public Event OnChange As EventHandler

    <Bindable(True), Category("Appearance")> _
    Public Property Text() As String
        Get
            ' Child controls are created in CreateChildControls, so accessors that touch txtTarget
            ' call EnsureChildControls first.
            EnsureChildControls()
            Return txtTarget.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            ' Values pass through CleanTarget on the way in, while the getter returns the stored
            ' text as it is.
            txtTarget.Text = CleanTarget(Value)
        End Set
    End Property

    Public Sub AppendTarget(ByVal MoreTarget As String)
        'Adds a new target to the current target (less repeats)
        _AppendTarget(MoreTarget)
    End Sub

    ''' <summary>
    ''' Merges MoreTarget into Text as "; "-separated items, skipping ones already present and
    ''' sorting the result. For example, Text "b" and MoreTarget "a; b" give items b and a, sorted
    ''' into "a; b; ", which the Text setter then passes through CleanTarget. An empty MoreTarget
    ''' still normalises Text before returning.
    ''' </summary>
    Private Sub _AppendTarget(ByVal MoreTarget As String)
        'Adds a new target to the current target (less repeats)
        Dim strTargets() As String
        Dim tempArray As ArrayList
        Dim i As Integer
        Dim strTarget As String

        Text = CleanTarget(Text)

        If MoreTarget = "" Then Exit Sub

        MoreTarget = CleanTarget(MoreTarget)

        'Use an arraylist for strings that do not already exist in the target (less dups)
        tempArray = New ArrayList(Regex.Split(Text, "; "))

        strTargets = Regex.Split(MoreTarget, "; ")
        For Each strTarget In strTargets
            If Not tempArray.Contains(strTarget) Then tempArray.Add(strTarget)
        Next strTarget

        strTarget = ""
        tempArray.Sort()
        For i = 0 To tempArray.Count - 1
            strTarget &= tempArray(i) & "; "
        Next i

        Text = strTarget

    End Sub

    <Bindable(False), Category("Appearance")> _
    Public ReadOnly Property TextboxClientID() As String
        Get
            EnsureChildControls()
            ' This is the client ID the picker popup receives as tid, so it must match the
            ' rendered textbox.
            Return txtTarget.ClientID
        End Get
    End Property

#Region " PickerImageUrl: Exposes target lookup button's Image.ImageUrl "

    <Bindable(True), Category("Appearance")> _
    Public Property PickerImageUrl() As String
        Get
            Return img.ImageUrl
        End Get
        Set(ByVal Value As String)
            img.ImageUrl = Value
        End Set

    End Property

#End Region

#Region " PickerImageCssClass: Exposes target lookup button's Image.CssClass "

    <Bindable(True), Category("Appearance")> _
    Public Property PickerImageCssClass() As String
        Get
            Return img.CssClass
        End Get
        Set(ByVal Value As String)
            img.CssClass = Value
        End Set

    End Property

#End Region

#Region " AutoPostBack: Exposes the child textbox's functionality "

    <Bindable(True), Category("Behavior")> _
    Public Property AutoPostBack() As Boolean
        Get
            Return txtTarget.AutoPostBack
        End Get
        Set(ByVal Value As Boolean)
            txtTarget.AutoPostBack = Value
        End Set
    End Property

#End Region

#Region " Enabled: Block user setting to false "

    <Bindable(True), Category("Behavior")> _
    Public Overrides Property Enabled() As Boolean
        Get
            ' Assigning the property name sets the getter's return value, so Enabled always reads
            ' True.
            Enabled = True 'Always refuse to be disabled (readonly instead)
        End Get
        Set(ByVal Value As Boolean)
            ' Any assignment throws, even an assignment of True.
            Throw New Exception("Cannot disable control - this behaviour is by design")
        End Set
    End Property

#End Region

#Region " ReadOnly: lets user set us to readonly "

    <Bindable(True), Category("Behavior")> _
    Public Property [ReadOnly]() As Boolean
        Get
            Dim oReadonly
            oReadonly = True
            On Error Resume Next
            ' The flag lives in ViewState under "RO" so it survives postbacks; if the conversion
            ' fails, On Error Resume Next leaves the True default.
            oReadonly = CBool(Me.ViewState("RO"))
            [ReadOnly] = oReadonly
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("RO") = Value
        End Set
    End Property

#End Region

    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
        On Error Resume Next

        EnsureChildControls()

        If Width.IsEmpty = False Then
            'Ensure the textbox takes the dimensions specified for the encosing control
            Select Case Width.Type

                Case UnitType.Pixel
                    ' A pixel width is reduced by 30 for the inner textbox, e.g. 200px gives
                    ' 170px, while other unit types are copied unchanged.
                    txtTarget.Width = Unit.Pixel(Width.Value - 30)

                Case Else
                    txtTarget.Width = Width

            End Select
        Else
            txtTarget.Width = Width
        End If

        txtTarget.Height = Height
        txtTarget.CssClass = CssClass

        If [ReadOnly] = False Then
            txtTarget.Enabled = True

            img.ToolTip = "Click here to open target picker dialog"

            ' The picker opens on the client only: the image's onclick runs the popup script
            ' without a postback.
            img.Attributes.Add("OnClick", PopUpCode())
        Else
            txtTarget.Enabled = False
            img.Visible = False
        End If

        MyBase.Render(output)
    End Sub

    Protected Overrides Sub CreateChildControls()
        ' A fixed ID keeps the textbox's client ID stable across requests, which the popup's tid
        ' depends on.
        txtTarget.ID() = "txtTarget"


        Controls.Add(txtTarget)

        Controls.Add(img)
    End Sub

    ''' <summary>
    ''' Writes the popup script straight into the response, so the picker opens when the browser
    ''' reads the page.
    ''' </summary>
    Public Sub PopUpSelection()
        'Gets results from target picker and replaces current text
        Page.Response.Write("<script>" + PopUpCode() + "</script>")
    End Sub

    Private Function PopUpCode() As String
        Dim strURL As String

        ' PostBack=y tells the picker to call the opener's __doPostBack after writing the value,
        ' so TextChanged and OnChange fire on the server.
        strURL = (GetReqAppPath() + "/Security/Pickers/TargetPicker.aspx?tid=" & TextboxClientID) _
            & IIf(txtTarget.AutoPostBack, "&PostBack=y", "")            'Force popup window to postback against target parent
        Return MainP.JSPopupWindowCall(strURL, "winPicker", 400, 500, True, True, False, True)
    End Function

    ''' <summary>
    ''' Multi-line mode is set on every load and overrides any TextMode given earlier.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        'Nope we need multiline... sorry!
        txtTarget.TextMode = TextBoxMode.MultiLine
        MyBase.OnLoad(e)
    End Sub

    Private Sub txtTarget_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtTarget.TextChanged
        'Pass Change event to client
        RaiseEvent OnChange(Me, e)

    End Sub

    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
        EnsureChildControls()

        ' With no HTTP context, at design time, a relative default image is used; at run time the
        ' default comes from the session's SkinPath. In both cases an ImageUrl that is already set
        ' is kept.
        If HttpContext.Current Is Nothing Then
            'We are in VS Designer
            If Len(img.ImageUrl) = 0 Then img.ImageUrl = "../../styles/default/images/find.gif"
        Else
            'We are within a web request
            If Len(img.ImageUrl) = 0 Then img.ImageUrl = HttpContext.Current.Session("SkinPath") & "/images/find.gif"
        End If
        MyBase.OnInit(e)
    End Sub

End Class
