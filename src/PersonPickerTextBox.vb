' Provides a composite web control that shows a chosen person as "DispName (UserName)" in a text
' box, keeps the login ID in a hidden input, and adds an image that opens PersonPicker.aspx in a
' pop-up. The pop-up URL carries the client IDs of the text box and the hidden field, so the
' picker writes its choice straight into them. It can also carry a postback flag, a default group
' and a letter. Setting LoginID looks up the display text in the database, and reading it parses
' the hidden field. Members call EnsureChildControls before touching children. Render copies size
' and style onto the text box and hides the image when ReadOnly.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

<ToolboxData("<{0}:PersonPickerTextBox runat=server></{0}:PersonPickerTextBox>")> _
<DefaultProperty("LoginID")> _
Public Class PersonPickerTextBox
    Inherits WebControl
    Implements INamingContainer

    ''' <summary>
    ''' Holds the login ID as text, with -1 meaning no one. The picker also fills it in the browser.
    ''' </summary>
    Private hfld As New HtmlControls.HtmlInputHidden
    Private WithEvents txtPerson As New TextBox
    Private img As New Image
    Public Event OnChange As EventHandler

    ''' <summary>
    ''' Returns True only for a positive ID whose lookup gives non-empty text, which it writes into
    ''' DispOutput. A property passed ByRef, such as txtPerson.Text, receives the value after the
    ''' call. On an error, control jumps to L0 and the function returns False.
    ''' </summary>
    Private Function GetDispData(ByVal LoginID As Integer, ByRef DispOutput As String) As Boolean

        On Error GoTo L0

        If LoginID <= 0 Then Return False

        DispOutput = NZStr(ExecSQLScalar("SELECT DispName + ' (' + UserName + ')' FROM tblSecLogins WHERE LoginID=" & LoginID), "")

        Return (Len(DispOutput) > 0)

L0:

    End Function

    <Bindable(True)> _
    <Category("Data")> _
    Public Property LoginID() As Integer

        Get
            On Error Resume Next
            EnsureChildControls()
            ' An empty or non-numeric hidden value makes CInt fail. Resume Next then reaches the
            ' next line, which returns -1.
            Return CInt(hfld.Value)
            Return -1
        End Get
        Set(ByVal value As Integer)
            On Error Resume Next
            EnsureChildControls()
            ' An ID of zero or less clears the text and stores -1. A positive ID with no matching
            ' login also stores -1.
            If value > 0 Then
                If GetDispData(value, txtPerson.Text) Then
                    hfld.Value = value
                Else
                    hfld.Value = -1
                End If
            Else
                txtPerson.Text = ""
                hfld.Value = -1
            End If
        End Set

    End Property

    <Bindable(True)> _
    <Category("Data")> _
    Public Property DefaultGroupID() As Integer

        Get
            On Error Resume Next
            EnsureChildControls()
            ' Returns -1 when nothing is stored, so PopUpCode leaves out the Grp parameter.
            Return IIf(Len(ViewState("DG" & txtPerson.ClientID)) > 0, CInt(ViewState("DG" & txtPerson.ClientID)), -1)
        End Get
        Set(ByVal value As Integer)
            On Error Resume Next
            EnsureChildControls()
            ViewState("DG" & txtPerson.ClientID) = value
        End Set

    End Property

    <Bindable(True)> _
    <Category("Data")> _
    Public Property DefaultAlphaSort() As String

        Get
            On Error Resume Next
            EnsureChildControls()
            ' Returns the stored letter. When it is empty, PopUpCode leaves out the DA parameter.
            Return CStr(ViewState("DA" & txtPerson.ClientID))
        End Get
        Set(ByVal value As String)
            On Error Resume Next
            EnsureChildControls()
            ViewState("DA" & txtPerson.ClientID) = value
        End Set

    End Property

    ''' <summary>
    ''' This client ID and TextboxClientID are passed to the pop-up as hid and tid, so they must
    ''' match the rendered element IDs.
    ''' </summary>
    <Bindable(False)> _
    <Category("Appearance")> _
    Public ReadOnly Property HiddenFieldClientID() As String
        Get
            EnsureChildControls()
            Return hfld.ClientID
        End Get
    End Property

    <Bindable(True)> _
    <Category("Appearance")> _
    Public ReadOnly Property Text() As String
        Get
            EnsureChildControls()
            Return txtPerson.Text
        End Get
    End Property

    <Bindable(False)> _
    <Category("Appearance")> _
    Public ReadOnly Property TextboxClientID() As String
        Get
            EnsureChildControls()
            Return txtPerson.ClientID
        End Get
    End Property

    <Bindable(True)> _
    <Category("Appearance")> _
    Public Property PickerImageUrl() As String
        Get
            Return img.ImageUrl
        End Get
        Set(ByVal value As String)
            img.ImageUrl = value
        End Set
    End Property

    <Bindable(True)> _
    <Category("Appearance")> _
    Public Property PickerImageCssClass() As String
        Get
            Return img.CssClass
        End Get
        Set(ByVal value As String)
            img.CssClass = value
        End Set
    End Property

    <Bindable(True)> _
    <Category("Behavior")> _
    Public Property AutoPostBack() As Boolean
        Get
            Return txtPerson.AutoPostBack
        End Get
        Set(ByVal value As Boolean)
            txtPerson.AutoPostBack = value
        End Set
    End Property

    <Bindable(True)> _
    <Category("Behavior")> _
    Public Overrides Property Enabled() As Boolean

        Get
            ' Always reports enabled, and setting it throws. Use ReadOnly to stop picking instead.
            Return True
        End Get
        Set(ByVal value As Boolean)
            Throw New Exception("Cannot disable control - this behaviour is by design")
        End Set

    End Property

    <Bindable(True)>
    <Category("Behavior")>
    Public Property [ReadOnly]() As Boolean
        Get
            On Error Resume Next
            ' When nothing is stored, CBool(Nothing) is False, so the control is editable by
            ' default.
            Return CBool(ViewState("RO"))
            Return True
        End Get
        Set(ByVal value As Boolean)
            ViewState("RO") = value
        End Set
    End Property

    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)

        On Error Resume Next
        EnsureChildControls()
        If Width.IsEmpty = False Then
            Select Case Width.Type
                Case UnitType.Pixel
                    ' A pixel width leaves 30 pixels for the image: a 200px control gets a 170px
                    ' text box. Other units are copied unchanged.
                    txtPerson.Width = Unit.Pixel(CInt(Width.Value - 30))
                Case Else
                    txtPerson.Width = Width
            End Select
        Else
            txtPerson.Width = Width
        End If
        txtPerson.Height = Height
        txtPerson.CssClass = CssClass

        ' When ReadOnly, the text box is disabled and the image is hidden, so the pop-up cannot be
        ' opened.
        If [ReadOnly] = False Then
            txtPerson.Enabled = True
            img.ToolTip = "Click here to open person picker dialog"
            img.Attributes.Add("OnClick", PopUpCode)
        Else
            txtPerson.Enabled = False
            img.Visible = False
        End If
        ' Renders the outer tag and then the children in the order they were added: hidden field,
        ' text box, image.
        MyBase.Render(output)

    End Sub
    ''' <summary>
    ''' The fixed IDs keep the client IDs the same across requests, so posted values map back to
    ''' these children.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()

        hfld.ID = "hfld"
        Controls.Add(hfld)

        txtPerson.ID = "txtPerson"
        Controls.Add(txtPerson)

        Controls.Add(img)

    End Sub

    ''' <summary>
    ''' Opens the picker from server code by writing the pop-up script straight into the response,
    ''' for example after a button postback.
    ''' </summary>
    Public Sub PopUpSelection()
        Page.Response.Write("<script>" & PopUpCode() & "</script>")
    End Sub

    Private Function PopUpCode() As String

        ' The URL is rebuilt on each call from the current AutoPostBack, DefaultGroupID and
        ' DefaultAlphaSort values.
        Dim strOnClick As String = MainP.JSPopupWindowCall( _
            Main.GetReqAppPath() & "/Security/Pickers/PersonPicker.aspx?tid=" & Me.TextboxClientID & "&hid=" & Me.HiddenFieldClientID & _
                IIf(txtPerson.AutoPostBack, "&PostBack=y", "") & _
                IIf(DefaultGroupID >= 0, "&Grp=" & DefaultGroupID, "") & _
                IIf(Len(DefaultAlphaSort) > 0, "&DA=" & DefaultAlphaSort, ""), _
            "winPicker", 400, 500, True, True, False, True)

        Return strOnClick

    End Function

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        ' Text is only set by the picker, never typed. Read-only in the browser alone: a read-only
        ' TextBox would drop the value that the picker posts back.
        txtPerson.Attributes("readonly") = "readonly"
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' TextChanged fires on a postback when the posted text differs from the previous value, and it
    ''' is passed on as OnChange.
    ''' </summary>
    Private Sub txtPerson_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPerson.TextChanged
        RaiseEvent OnChange(Me, e)
    End Sub

    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
        EnsureChildControls()
        ' Without an HTTP context, a fixed relative image path is used. Otherwise the default
        ' image comes from the session's skin path. An image URL that is already set is kept in
        ' both cases.
        If HttpContext.Current Is Nothing Then
            If Len(img.ImageUrl) = 0 Then img.ImageUrl = "../../styles/default/images/find.gif"
        Else
            If Len(img.ImageUrl) = 0 Then img.ImageUrl = HttpContext.Current.Session("SkinPath") & "/images/find.gif"
        End If
        MyBase.OnInit(e)
    End Sub

End Class
