' Lets a user edit one resource URL's permission entry for a security group. On first load it
' fills the group list, reads the URL and group id from the query string, and loads any stored
' entry into the form through UpdateUI. Update deletes the group's entry for the URL, then re-adds
' it only when Grant is checked, packing popup window options into the target frame text. Update
' and Cancel both finish in GoBack, which acts on the Cancel caption set at first load. The
' starting group id is kept in ViewState so Revert can restore it.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions

Public Class SecEditResGroup
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents txtURL As System.Web.UI.WebControls.TextBox
    Protected WithEvents cmbSecGroup As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnLoad As System.Web.UI.WebControls.Button
    Protected WithEvents Grant As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblMenuName As System.Web.UI.WebControls.Label
    Protected WithEvents txtMenuName As System.Web.UI.WebControls.TextBox
    Protected WithEvents PopupSetting As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblContext As System.Web.UI.WebControls.Label
    Protected WithEvents txtContext As System.Web.UI.WebControls.TextBox
    Protected WithEvents StatusBar As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblMenuType As System.Web.UI.WebControls.Label
    Protected WithEvents cmbMenuType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ScrollBars As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblFrameTarget As System.Web.UI.WebControls.Label
    Protected WithEvents txtFrameTarget As System.Web.UI.WebControls.TextBox
    Protected WithEvents Resizable As System.Web.UI.WebControls.CheckBox
    Protected WithEvents lblDefaultCss As System.Web.UI.WebControls.Label
    Protected WithEvents txtDefaultCss As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblHeight As System.Web.UI.WebControls.Label
    Protected WithEvents cvHeight As System.Web.UI.WebControls.CustomValidator
    Protected WithEvents rfHeight As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents txtHeight As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblMouseOverCss As System.Web.UI.WebControls.Label
    Protected WithEvents txtMouseOverCss As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblWidth As System.Web.UI.WebControls.Label
    Protected WithEvents cvWidth As System.Web.UI.WebControls.CustomValidator
    Protected WithEvents rfWidth As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents txtWidth As System.Web.UI.WebControls.TextBox
    Protected WithEvents ValidationSummary1 As System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents btnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents btnRevert As System.Web.UI.WebControls.Button
    Protected WithEvents btnUpdate As System.Web.UI.WebControls.Button

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

#End Region

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    ''' <summary>
    ''' The Cancel caption becomes "Back" only when SaveReferrer succeeds and the BAK query value is
    ''' "R" in any letter case. GoBack later branches on this caption, so the two literals must stay
    ''' in step.
    ''' </summary>
    Private Sub Page_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            If SaveReferrer(ViewState) Then
                If UCase(Request.QueryString("BAK")) = "R" Then
                    btnCancel.Text = "Back"
                Else
                    btnCancel.Text = "Close"
                End If
            Else
                btnCancel.Text = "Close"
            End If

            PopCombo()
            ' Every "?" in RES becomes "&", then only the first "&" turns back into "?", leaving
            ' one query separator: "a.aspx?x=1?y=2" becomes "a.aspx?x=1&y=2". The ToolTip copy is
            ' the key used to find and delete the stored entry.
            txtURL.ToolTip = Replace(Replace(Request.QueryString("RES"), "?", "&"), "&", "?", 1, 1)
            txtURL.Text = Replace(Replace(Request.QueryString("RES"), "?", "&"), "&", "?", 1, 1)

            ' A missing or non-numeric GID falls back to 0. ViewState keeps the value across
            ' postbacks for Revert.
            If IsNumeric(Request.QueryString("GID")) Then
                ViewState("GID") = Request.QueryString("GID")
            Else
                ViewState("GID") = 0
            End If
            cmbSecGroup.SelectedValue = ViewState("GID")

            UpdateUI()
            ' -1 is the "Default" row added by PopCombo's query. For it, access is always granted
            ' and the group cannot be changed.
            If cmbSecGroup.SelectedValue = -1 Then
                Grant.Checked = True
                Grant.Visible = False
                cmbSecGroup.Enabled = False
                btnLoad.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills the group list with a blank first item, then the query rows. The query adds a
    ''' "Default" row with id -1 ahead of the real groups, and the ORDER BY sorts that row by name
    ''' along with them.
    ''' </summary>
    Private Sub PopCombo()
        On Error GoTo Err_
        Dim rs As DataTable = Nothing
        Dim sSQL As String
        Dim newItem As ListItem
        Dim iRecs As Integer
        Dim r As DataRow
        Dim sErr As String = ""

        cmbSecGroup.Items.Clear()
        sSQL = "SELECT -1 AS SecGroupID, 'Default' AS SecGroupName UNION ALL " &
                    "SELECT SecGroupID, SecGroupName FROM tblSecGroups ORDER BY SecGroupName"
        newItem = New ListItem("", "")
        cmbSecGroup.Items.Add(newItem)

        ' ExecSQLDR returns the row count and fills rs. Rows are read only when that count is
        ' positive.
        iRecs = ExecSQLDR(sSQL, rs, 240, False, sErr)

        If iRecs > 0 Then
            For Each r In rs.Rows
                newItem = New ListItem(r("SecGroupName"), r("SecGroupID"))
                cmbSecGroup.Items.Add(newItem)
            Next
        End If
        Exit Sub

Err_:

    End Sub

    ''' <summary>
    ''' Resets every field to its default, then loads the permission row for the selected group and
    ''' the ToolTip URL. This runs only when the selected value is non-empty and numeric, so the
    ''' blank item just clears the form. Any matching row checks Grant. The remaining fields are
    ''' filled only when the row's MenuName is non-empty.
    ''' </summary>
    Private Sub UpdateUI()
        Dim rs As DataTable
        Dim sSQL As String
        Dim i As Integer
        Dim TFSettings() As String
        Dim singleSetting() As String
        Dim setting As String

        Grant.Checked = False
        txtMenuName.Text = ""
        txtContext.Text = ""
        AssignDDLValue("Text", cmbMenuType, False)

        txtFrameTarget.Text = ""
        txtDefaultCss.Text = ""
        txtMouseOverCss.Text = ""
        PopupSetting.Checked = False
        StatusBar.Checked = True
        ScrollBars.Checked = True
        Resizable.Checked = True
        txtHeight.Text = "0"
        txtWidth.Text = "0"

        If Len(cmbSecGroup.SelectedValue) > 0 And IsNumeric(cmbSecGroup.SelectedValue) Then
            rs = Nothing
            sSQL = "SELECT SecGroupID, RelativeURL, MenuName, MenuType, TargetFrame, DefaultCss, MouseOverCss, Context " &
                    "FROM tblSecGroupPermissions " &
                    "WHERE (SecGroupID = " & cmbSecGroup.SelectedValue & ") AND (RelativeURL =" &
                    SQLQuotes(txtURL.ToolTip, DBType.DBStringN) & ")"

            If ExecSQLDR(sSQL, rs, 240, False, "") > 0 Then
                Grant.Checked = True

                If Len(NZStr(rs.Rows(0)("MenuName"), "")) > 0 Then
                    txtMenuName.Text = NZStr(rs.Rows(0)("MenuName"), "")
                    txtContext.Text = NZStr(rs.Rows(0)("Context"), "")
                    AssignDDLValue(NZStr(rs.Rows(0)("MenuType"), ""), cmbMenuType, False)

                    If Not IsDBNull(rs.Rows(0)("TargetFrame")) Then
                        ' TargetFrame holds either a frame name or "frame|key=value,...". For
                        ' "main|status=no,height=300" the frame is "main", Popup is checked, the
                        ' status bar is unchecked and the height is 300. Unrecognised keys are
                        ' ignored.
                        i = InStr(rs.Rows(0)("TargetFrame"), "|")

                        PopupSetting.Checked = (i > 0)
                        If i > 0 Then
                            txtFrameTarget.Text = Left(rs.Rows(0)("TargetFrame"), i - 1)
                            TFSettings = Regex.Split(Right(rs.Rows(0)("TargetFrame"), Len(rs.Rows(0)("TargetFrame")) - i), ",")
                            For Each setting In TFSettings
                                singleSetting = Regex.Split(setting, "=")
                                Select Case singleSetting(0)
                                    Case "status"
                                        StatusBar.Checked = IIf(singleSetting(1) = "yes", True, False)
                                    Case "scrollbars"
                                        ScrollBars.Checked = IIf(singleSetting(1) = "yes", True, False)
                                    Case "resizable"
                                        Resizable.Checked = IIf(singleSetting(1) = "yes", True, False)
                                    Case "height"
                                        txtHeight.Text = singleSetting(1)
                                    Case "width"
                                        txtWidth.Text = singleSetting(1)
                                End Select
                            Next
                        Else
                            txtFrameTarget.Text = rs.Rows(0)("TargetFrame")
                        End If
                    End If
                    txtDefaultCss.Text = NZStr(rs.Rows(0)("DefaultCss"), "")
                    txtMouseOverCss.Text = NZStr(rs.Rows(0)("MouseOverCss"), "")
                End If
            End If
        End If
        ' A checked, enabled Popup forces the target to "_blank". Otherwise a stored "_blank" is
        ' cleared, so the target only shows a real frame name.
        txtFrameTarget.Text = IIf(PopupSetting.Enabled And PopupSetting.Checked, "_blank", IIf(txtFrameTarget.Text = "_blank", "", txtFrameTarget.Text))
    End Sub

    ''' <summary>
    ''' The entry is deleted by the ToolTip URL, as loaded, and re-added with the text box URL. A
    ''' cleared Grant therefore just removes the entry, and an edited URL moves it.
    ''' </summary>
    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        Dim sTargetFrame As String

        If Me.Page.IsValid = False Then Exit Sub
        RemoveResourceFrGroup(cmbSecGroup.SelectedValue, txtURL.ToolTip)

        If Grant.Checked Then
            sTargetFrame = txtFrameTarget.Text
            If PopupSetting.Checked And PopupSetting.Enabled Then
                ' Builds the window option string. With width 400, height 300 and the status bar
                ' on, top becomes "(screen.height-380)/2" (300 plus 40 plus 40 for the status bar)
                ' and left becomes "(screen.width-400)/2". Both are written as script expressions
                ' on the screen size, followed by width=400 and height=300.
                sTargetFrame = sTargetFrame & "|status=" & IIf(StatusBar.Checked, "yes", "no") & ",scrollbars=" &
                                        IIf(ScrollBars.Checked, "yes", "no") & ",resizable=" & IIf(Resizable.Checked, "yes", "no") &
                                        ",top='+(screen.height-" & CInt(Trim(txtHeight.Text)) + 40 + IIf(StatusBar.Checked, 40, 0) &
                                        ")/2+',left='+(screen.width-" & CInt(Trim(txtWidth.Text)) &
                                        ")/2+',width=" & CInt(Trim(txtWidth.Text)) & ",height=" & CInt(Trim(txtHeight.Text))
            End If
            ' An empty menu name is passed as "". The menu type comes from the drop-down's
            ' selected value.
            AddResourceToGroup(cmbSecGroup.SelectedValue, txtURL.Text, IIf(Len(txtMenuName.Text) > 0, txtMenuName.Text, ""), cmbMenuType.SelectedValue,
                             sTargetFrame, txtDefaultCss.Text, txtMouseOverCss.Text, txtContext.Text)
        End If
        GoBack()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        GoBack()
    End Sub

    Private Sub btnRevert_Click(sender As Object, e As EventArgs) Handles btnRevert.Click
        ' Reselects the group stored at first load and reloads its entry, discarding unsaved
        ' edits.
        cmbSecGroup.SelectedValue = ViewState("GID")
        UpdateUI()
    End Sub

    Private Sub btnLoad_Click(sender As Object, e As EventArgs) Handles btnLoad.Click
        ' Reloads the form from the database for whichever group is now selected.
        UpdateUI()
    End Sub

    Private Function GetFolder(RelURL As String) As String
        If InStr(Right(RelURL, 3), "*.*") > 0 Then
            GetFolder = RelURL
        Else
            GetFolder = Mid(RelURL, 1, InStrRev(RelURL, "/")) & "*.*"
        End If
    End Function

    ''' <summary>
    ''' "Back" returns to the referrer saved in ViewState. "Close" emits script that, if the opener
    ''' window is still open and has an hRefresh field, sets that field to 1 and submits the
    ''' opener's first form, then closes this window.
    ''' </summary>
    Private Sub GoBack()

        Select Case btnCancel.Text
            Case "Back"
                BackToReferrer(ViewState, True, False)
            Case "Close"
                ClientScript.RegisterClientScriptBlock(Me.GetType, "closeme", "<script>" &
                                    "if (window.opener && !window.opener.closed) {" &
                                        "if (window.opener.document.getElementById('hRefresh') != null) {" &
                                            "window.opener.document.getElementById('hRefresh').value = 1;" &
                                            "window.opener.document.forms[0].submit();" &
                                        "}" &
                                    "}" &
                                    vbCrLf & "self.close();" & "</script>")
        End Select
    End Sub
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

End Class
