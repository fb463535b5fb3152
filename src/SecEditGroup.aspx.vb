Option Explicit On
Public Class SecEditGroup
    Inherits System.Web.UI.Page

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        '
        ' CODEGEN: This method call is required by the Web Form Designer
        ' Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            ' We must save the referrer in the ViewState because
            ' the cancel button will dissappear during postback for an edit
            If SaveReferrer(ViewState) Then
                btnCancel.Text = "Back"
            Else
                btnCancel.Text = "Close"
            End If

            ' Get the initial value
            If IsNumeric(Request.QueryString("GID")) Then
                ' The ID lives in ViewState so postbacks (Update, Revert) still know which group
                ' this is. -1 marks a new group.
                ViewState("GID") = Request.QueryString("GID")
            Else
                ViewState("GID") = -1
            End If

            ' Load all the fields into the web form
            LoadInitialData(ViewState("GID"))
        End If

    End Sub

    Private Sub LoadInitialData(Optional ByVal GroupID As Integer = -1)
        On Error GoTo ErrHandler

        Dim dt As DataTable = Nothing
        Dim sql As String = "SELECT SecGroupName, DefaultStartPage, DefaultStartPagePriority FROM tblSecGroups WHERE SecGroupID=" & GroupID

        If GroupID < 0 Then
            ' New Group
            lblTitle.Text = "Add New Group"
            lblSecGroupID.Text = "New Group"

            txtGroupName.Enabled = True
            btnChange.Visible = False

            txtGroupName.Text = ""
            txtStartURL.Text = ""
            txtStartURLPriority.Text = ""
            Exit Sub
        End If

        ' Editing
        lblTitle.Text = "Edit Group"
        lblSecGroupID.Text = GroupID

        ' A disabled TextBox posts no value, so until Change is clicked the name keeps the text
        ' held in view state.
        txtGroupName.Enabled = False        ' disable this until they hit Change
        btnChange.Visible = True

        ' If no row comes back, the fields keep whatever text they already held.
        If ExecSQLDR(sql, dt, 240, False, "") > 0 Then
            txtGroupName.Text = dt.Rows(0).Item("SecGroupName")
            txtStartURL.Text = dt.Rows(0).Item("DefaultStartPage")
            txtStartURLPriority.Text = NZInt(dt.Rows(0).Item("DefaultStartPagePriority"), 0)
        End If
ErrHandler:
    End Sub

    Public Sub ValidateGroupName(ByVal sender As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs)
        ' And keeps a failure already set on args. ViewState("GID") is -1 for a new group, so the
        ' name is checked as belonging to no existing group.
        args.IsValid = IsValidGroupName(args.Value, ViewState("GID")) And args.IsValid

    End Sub

    Private Sub GoBack()
        ' Navigation depends on the caption set in Page_Load, so the captions here and there must
        ' stay identical.
        Select Case btnCancel.Text
            Case "Back"
                BackToReferrer(ViewState, True, False)
            Case "Close"
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "closeme", "<Script>self.close();</Script>")
        End Select

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        GoBack()

    End Sub

    Private Sub btnRevert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRevert.Click
        ' This also disables the name box again and shows Change.
        LoadInitialData(ViewState("GID"))
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        Dim GroupID As Integer

        GroupID = ViewState("GID")

        If Me.Page.IsValid = True And IsValidGroupName(txtGroupName.Text, GroupID) = True Then
            ' It's valid, save it
            If GroupID >= 0 Then
                UpdateGroup(GroupID, txtGroupName.Text, txtStartURL.Text, NZInt(txtStartURLPriority.Text, 0))
            Else
                GroupID = AddNewGroup(txtGroupName.Text, txtStartURL.Text, NZInt(txtStartURLPriority.Text, 0))
                ' Keeping the new ID means another Update before the window closes edits this
                ' group instead of adding a second one.
                ViewState("GID") = GroupID
            End If
            GoBack()
        End If
    End Sub

    Private Sub btnChange_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChange.Click
        ' Enable changing of the group name
        txtGroupName.Enabled = True
        btnChange.Visible = False
    End Sub
End Class
