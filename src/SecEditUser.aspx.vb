' Adds or edits one login record and its security group membership. On the first request Page_Load
' reads the LID query value into ViewState and LoadInitialData fills the fields, the list of
' assigned groups and a drop-down of groups still available. Later postbacks move groups between
' the list box and the drop-down, with Everyone held in the list. btnUpdate_Click saves the user
' fields, the failed-login limit and an optional password, rebuilds the group rows, then leaves
' through GoBack. GoBack's behaviour depends on the Cancel caption set in Page_Load.
Imports System.Web.UI.WebControls


Public Class SecEditUser
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
    Protected WithEvents lblLoginID As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents CustomValidator1 As System.Web.UI.WebControls.CustomValidator
    Protected WithEvents txtUserName As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnChange As System.Web.UI.WebControls.Button
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents txtDisplayName As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmbStatus As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RangeValidator1 As System.Web.UI.WebControls.RangeValidator
    Protected WithEvents lblFailedLogins As System.Web.UI.WebControls.Label
    Protected WithEvents txtMaxFailedLogins As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMobile As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmbSecType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnTestMobile As System.Web.UI.WebControls.Button
    Protected WithEvents cmbAddGroup As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lstSecGroups As System.Web.UI.WebControls.ListBox
    Protected WithEvents CompareValidator1 As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents RequiredFieldValidator3 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents txtPassword1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPassword2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents ValidationSummary1 As System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents lblErrMsg As System.Web.UI.WebControls.Label
    Protected WithEvents btnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents btnRevert As System.Web.UI.WebControls.Button
    Protected WithEvents btnUpdate As System.Web.UI.WebControls.Button

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblErrMsg.Text = ""
        If Not IsPostBack Then
            ' The caption chosen here also picks GoBack's exit. "Back" returns to the saved
            ' referrer, and only when BAK is R in either case. "Close" runs a script that closes
            ' the window.
            If Main.SaveReferrer(ViewState) = True Then
                If UCase(Request.QueryString("BAK")) = "R" Then
                    btnCancel.Text = "Back"
                Else
                    btnCancel.Text = "Close"
                End If
            Else
                btnCancel.Text = "Close"
            End If

            ' A missing or non-numeric LID becomes "0", which LoadInitialData treats as add mode;
            ' for example ?LID=abc shows "Add New User". Every later handler reads LID from
            ' ViewState, not from the query string.
            If IsNumeric(Request.QueryString("LID")) Then
                ViewState("LID") = Request.QueryString("LID")
            Else
                ViewState("LID") = "0"
            End If

            LoadInitialData(ViewState("LID"))

        End If
    End Sub

    Sub ValidateUsername(ByVal sender As Object, ByVal args As ServerValidateEventArgs)
        ' The result is ANDed with the current IsValid, so an earlier failure is not overwritten
        ' by a passing username check.
        args.IsValid = Main.IsValidUsername(args.Value, ViewState("LID")) And args.IsValid
    End Sub

    Private Sub LoadInitialData(Optional ByVal LoginID As Integer = 0)
        ' Any error stops loading with a message, and Save stays off until the data loads in full.
        On Error GoTo LoadInitialDataERR

        Dim SQL As String = ""
        Dim dt As DataTable = Nothing

        btnUpdate.Enabled = False
        ' This is cleared first, so a failed or empty lookup leaves no name from an earlier load.
        ViewState("UserName") = ""

        lstSecGroups.Items.Clear()

        cmbAddGroup.Items.Clear()
        ' The blank first item lets picking a real group raise SelectedIndexChanged, and it is the
        ' item cmbAddGroup_SelectedIndexChanged resets the selection to.
        cmbAddGroup.Items.Add("")

        ' A LoginID of zero or less is add mode. The username is editable, RequiredFieldValidator3
        ' is on, and the list starts with only the Everyone group.
        If LoginID <= 0 Then
            lblTitle.Text = "Add New User"
            lblLoginID.Text = "New User"
            txtUserName.Enabled = True
            btnChange.Visible = False
            RequiredFieldValidator3.Enabled = True
            'Add users to Everyone SecGroup
            AddToList(Main.GetSecGroupName(MainP.EveryoneGroupID), MainP.EveryoneGroupID)
        Else
            lblTitle.Text = "Edit User"
            lblLoginID.Text = CStr(LoginID)
            txtUserName.Enabled = False
            btnChange.Visible = True
            RequiredFieldValidator3.Enabled = False

            SQL = "SELECT UserName, DispName, Status, MaxFailedLogins, FailedLogins, EnhSecMobile FROM tblSecLogins WHERE LoginID=" & CStr(LoginID)
            If ExecSQLDR(SQL, dt) > 0 Then
                ViewState("UserName") = dt.Rows(0).Item("UserName")
                txtUserName.Text = CStr(dt.Rows(0).Item("UserName"))
                lblFailedLogins.Text = NZStr(dt.Rows(0).Item("FailedLogins"), "")
                txtMaxFailedLogins.Text = NZStr(dt.Rows(0).Item("MaxFailedLogins"), "")
                txtDisplayName.Text = NZStr(dt.Rows(0).Item("DispName"), "")
                cmbStatus.SelectedValue = CStr(dt.Rows(0).Item("Status"))
                ' EnhSecMobile holds the type code as its first character followed by the number,
                ' the same form btnUpdate_Click builds. For example "X123" splits into type "X"
                ' and number "123". A value of one character or less is ignored, so both parts
                ' exist.
                If Len(NZStr(dt.Rows(0).Item("EnhSecMobile"), "")) > 1 Then
                    cmbSecType.SelectedValue = Left(CStr(dt.Rows(0).Item("EnhSecMobile")), 1)
                    txtMobile.Text = Mid(CStr(dt.Rows(0).Item("EnhSecMobile")), 2)
                End If
            End If

            'SecGroups
            dt = Nothing
            Dim dr As DataRow
            SQL = "SELECT tblSecGroupPersons.SecGroupID, tblSecGroups.SecGroupName FROM tblSecGroupPersons INNER JOIN tblSecGroups ON tblSecGroupPersons.SecGroupID = tblSecGroups.SecGroupID	WHERE tblSecGroupPersons.LoginID=" & CStr(LoginID) & " ORDER BY tblSecGroups.SecGroupName"
            If ExecSQLDR(SQL, dt) > 0 Then
                For Each dr In dt.Rows
                    AddToList(CStr(dr.Item("SecGroupName")), CInt(dr.Item("SecGroupID")))
                Next
            End If
        End If

        'Add SecGroups Combo
        dt = Nothing
        Dim dr2 As DataRow
        SQL = "SELECT SecGroupID, SecGroupName FROM tblSecGroups ORDER BY SecGroupName"
        If ExecSQLDR(SQL, dt) > 0 Then
            For Each dr2 In dt.Rows
                ' The Guest group is never offered. Contains matches on both text and value, so
                ' groups already in the list box are left out of the drop-down.
                If GuestGroupID <> NZInt(dr2.Item("SecGroupID"), 0) Then
                    Dim LI As New ListItem(CStr(dr2.Item("SecGroupName")), CStr(dr2.Item("SecGroupID")))
                    If lstSecGroups.Items.Contains(LI) = False Then
                        cmbAddGroup.Items.Add(LI)
                    End If
                End If
            Next
        End If

        btnUpdate.Enabled = True
LoadInitialDataEND:
        Exit Sub
LoadInitialDataERR:
        lblErrMsg.Text = "The user could not be loaded: " & HttpUtility.HtmlEncode(Err.Description)
    End Sub

    Private Sub AddToList(ByVal SecGroupName As String, ByVal SecGroupID As Integer)
        Dim LI As New ListItem(SecGroupName, CStr(SecGroupID))
        lstSecGroups.Items.Add(LI)
        LI = Nothing
    End Sub

    ''' <summary>
    ''' Moving a group here means it is removed from the drop-down, so it cannot be added twice.
    ''' Choosing the blank item does nothing.
    ''' </summary>
    Private Sub cmbAddGroup_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbAddGroup.SelectedIndexChanged
        If Len(cmbAddGroup.SelectedValue) > 0 Then
            Dim LI As New ListItem(cmbAddGroup.SelectedItem.Text, cmbAddGroup.SelectedItem.Value)
            lstSecGroups.Items.Add(LI)
            lstSecGroups.SelectedIndex = -1
            cmbAddGroup.Items.Remove(cmbAddGroup.SelectedItem)
            cmbAddGroup.SelectedValue = ""
        End If
    End Sub

    Private Sub lstSecGroups_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstSecGroups.SelectedIndexChanged
        If Len(lstSecGroups.SelectedValue) > 0 Then
            ' Clicking Everyone is ignored, so that group can never leave the list. Any other
            ' group moves back to the drop-down.
            If lstSecGroups.SelectedItem.Value <> EveryoneGroupID Then 'If not everyone
                Dim LI As New ListItem(lstSecGroups.SelectedItem.Text, lstSecGroups.SelectedItem.Value)
                cmbAddGroup.Items.Add(LI)
                lstSecGroups.Items.Remove(lstSecGroups.SelectedItem)
                lstSecGroups.SelectedIndex = -1
            End If
        End If
    End Sub

    Private Sub btnRevert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRevert.Click
        ' Reloads from the database, throwing away unsaved edits to the fields and the group
        ' lists.
        LoadInitialData(ViewState("LID"))
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        GoBack()
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        ' ViewState holds LID as text, and it is converted to Integer here.
        Dim LoginID As Integer = ViewState("LID")
        ' Uniqueness is checked again on the server. The name must also equal OnlyValidUserName's
        ' result for it, so a name that function would change is not saved, and this method sets
        ' no message for that case.
        If Page.IsValid = True And Main.IsValidUsername(txtUserName.Text, LoginID) And txtUserName.Text = OnlyValidUserName(txtUserName.Text) Then
            ' Stored as type code plus number, for example "X" and "123" give "X123". An empty
            ' number stores an empty string.
            Dim mobile As String = IIf(Len(txtMobile.Text) > 0, cmbSecType.SelectedValue & txtMobile.Text, "")
            If LoginID > 0 Then 'Update current user
                Main.UpdateUser(LoginID, txtDisplayName.Text, cmbStatus.SelectedValue, mobile)
                ' A blank or non-numeric limit is passed as -1.
                Main.UpdateUserMaxFailedLogins(LoginID, IIf(IsNumeric(Trim(txtMaxFailedLogins.Text)), Trim(txtMaxFailedLogins.Text), -1))
                ' The password is changed only when one was typed, so leaving it blank keeps the
                ' current password.
                If Len(txtPassword1.Text) > 0 Then
                    Main.ChangeUsernamePassword(LoginID, txtPassword1.Text, txtUserName.Text)
                End If
            Else    'Add new user
                ' AddNewUser's return decides everything after it. A value of zero or less skips
                ' the limit, the groups and GoBack, so the page stays open.
                LoginID = Main.AddNewUser(txtUserName.Text, txtDisplayName.Text, cmbStatus.SelectedValue, txtPassword1.Text, mobile, lblErrMsg.Text)
                If LoginID > 0 Then
                    Main.UpdateUserMaxFailedLogins(LoginID, IIf(IsNumeric(Trim(txtMaxFailedLogins.Text)), Trim(txtMaxFailedLogins.Text), -1))
                End If
            End If
            If LoginID > 0 Then
                'Remove and update groups 
                Main.RemoveUserGroups(LoginID)
                For Each LI As ListItem In lstSecGroups.Items
                    If LI.Value <> EveryoneGroupID Then
                        Main.AddUserToGroup(LoginID, CInt(LI.Value))
                    End If
                Next
                GoBack()
            End If
        End If
    End Sub

    Private Sub GoBack()
        ' Any caption other than "Back" or "Close" makes this do nothing.
        Select Case btnCancel.Text
            Case "Back"
                Main.BackToReferrer(ViewState)
            Case "Close"
                ClientScript.RegisterClientScriptBlock(Me.GetType, "closeme", "<Script>self.close();</Script>")
        End Select
    End Sub

    Private Sub btnChange_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChange.Click
        ' Unlocks the username on an existing user and turns on RequiredFieldValidator3 for the
        ' next save.
        txtUserName.Enabled = True
        RequiredFieldValidator3.Enabled = True
        btnChange.Visible = False
    End Sub

    Private Sub btnTestMobile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestMobile.Click
        ' Sends the test to the number only, without the type code, and only when a number was
        ' entered.
        If Len(txtMobile.Text) > 0 Then
            SendSMS(txtMobile.Text, "iSecure Test Message")
        End If
    End Sub

End Class
