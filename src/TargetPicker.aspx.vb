' Runs in a popup window where the user ticks security groups, or users of one group, to build a
' target string of braced keys such as {key} in txtTarget. On first load it copies the opener's
' field, named by the tid query value, into txtTarget. It then posts back with "Refresh", which
' stores that starting text in txtTarget.ToolTip and redraws the grid. GenGrid builds a key and
' label table, and each checkbox is ticked when its braced key occurs in txtTarget. Ticking or
' clearing a box adds or removes its key through ManageTarget, and Update writes the text back to
' the opener and closes the window.
Imports System.Web
Imports System.Web.UI.WebControls

Public Class TargetPicker

    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
    Protected WithEvents rblType As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents cmbGroups As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cmbAlpha As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lnkDefault As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblNoRecords As System.Web.UI.WebControls.Label
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents txtTarget As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnCancel As System.Web.UI.WebControls.Button
    Protected WithEvents btnRevert As System.Web.UI.WebControls.Button
    Protected WithEvents btnUpdate As System.Web.UI.WebControls.Button

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents body As System.Web.UI.HtmlControls.HtmlGenericControl

#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        Dim JSCode As String

        MainP.PopUpWindowInit(Me)

        If Not Page.IsPostBack Then
            UserSettings(False)     'Load user settings (if any)

            ' Only a caller that names its field via tid gets its value loaded and the Refresh
            ' postback, which is what fills the ToolTip used by Revert.
            If Len(Request.QueryString("tid")) > 0 Then
                'Register JS code to get target value from calling aspx
                JSCode = "<script>"
                ' tid is JavaScript-encoded with quotes so it indexes forms[0] by field name, e.g.
                ' tid=ctl0_txtTarget becomes forms[0]["ctl0_txtTarget"].
                JSCode += "document.getElementById('" & txtTarget.ClientID & "').value = window.opener.document.forms[0][" & HttpUtility.JavaScriptStringEncode(Request.QueryString("tid"), True) & "].value;"
                ' Posts back against the page itself (event source "__Page"), which reaches the
                ' "Refresh" case below.
                JSCode += ClientScript.GetPostBackEventReference(Me, "Refresh")
                JSCode += "</script>"
                ClientScript.RegisterStartupScript(Me.GetType(), "startup", JSCode)
            End If

            PopulateCmb()
            ' A Grp query value overrides any group restored from the cookie and switches the list
            ' to users of that group.
            If Len(Request.QueryString("Grp")) > 0 Then
                rblType.SelectedValue = "U"
                cmbGroups.Enabled = True
                cmbAlpha.Enabled = True
                cmbGroups.SelectedValue = Request.QueryString("Grp")   'Calling app should ensure group is valid
            End If
            GenGrid()
        Else
            ' Only postbacks raised by the page itself, or with no event source, are handled here;
            ' control events are left to their own handlers.
            If Len(Request.Form(postEventSourceID)) = 0 OrElse Request.Form(postEventSourceID) = UniqueID Then
                Select Case Request.Form(postEventArgumentID)

                    Case "Refresh"
                        ' ToolTip keeps the text as loaded from the opener, which btnRevert_Click
                        ' later restores.
                        txtTarget.ToolTip = txtTarget.Text
                        GenGrid()

                End Select
            End If
        End If

        'Always force target into correct format
        txtTarget.Text = CleanTarget(txtTarget.Text)
    End Sub

    ''' <summary>
    ''' Because the list is cleared first and errors are resumed past, a failed query leaves
    ''' cmbGroups empty instead of raising.
    ''' </summary>
    Private Sub PopulateCmb()
        ' Send query to DB to provide option list for combobox

        On Error Resume Next
        Dim strSQL As String
        Dim dtList As DataTable = Nothing

        cmbGroups.Items.Clear()

        strSQL = "SELECT SecGroupID, SecGroupName FROM tblSecGroups ORDER BY SecGroupName"

        ExecSQLDR(strSQL, dtList)
        cmbGroups.DataSource = dtList

        cmbGroups.DataBind()
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from scratch on every call: column Sel holds the key that is written into
    ''' the target as {Sel}, and column Name holds the text shown beside each checkbox.
    ''' </summary>
    Private Sub GenGrid()
        Dim dr As DataRow
        Dim dtComb As DataTable
        Dim dt As DataTable = Nothing
        Dim strSQL As String

        dtComb = New DataTable()

        strSQL = ""

        MainP.AddColumn("Sel", "", dtComb)
        MainP.AddColumn("Name", "", dtComb)

        'Retrieve the required records
        Select Case rblType.SelectedValue

            ' Group mode lists every group, and each group's name serves as both key and label.
            Case "G"
                strSQL = "SELECT SecGroupName FROM tblSecGroups ORDER BY SecGroupName"

            Case "U"
                ' A single-character cmbAlpha value restricts users to display names starting with
                ' it, e.g. "B" gives LIKE 'B%'; any other length lists the whole group. The group
                ' ID goes through CLng(Val()), so a non-numeric value becomes 0.
                If Len(cmbAlpha.SelectedValue) = 1 Then
                    'Filtered by nominated site selection
                    strSQL = "SELECT tblSecLogins.UserName, tblSecLogins.DispName" _
                            & " FROM tblSecLogins INNER JOIN" _
                            & " tblSecGroupPersons ON tblSecLogins.LoginID = tblSecGroupPersons.LoginID" _
                            & " WHERE (tblSecGroupPersons.SecGroupID=" & CLng(Val(cmbGroups.SelectedValue)) & ") AND (tblSecLogins.DispName LIKE '" & Replace(cmbAlpha.SelectedValue, "'", "''") & "%')" _
                            & " ORDER BY DispName, UserName"
                Else
                    strSQL = "SELECT tblSecLogins.UserName, tblSecLogins.DispName" _
                            & " FROM tblSecLogins INNER JOIN" _
                            & " tblSecGroupPersons ON tblSecLogins.LoginID = tblSecGroupPersons.LoginID" _
                            & " WHERE (tblSecGroupPersons.SecGroupID=" & CLng(Val(cmbGroups.SelectedValue)) & ")" _
                            & " ORDER BY DispName, UserName"
                End If
        End Select

        ' A positive return from ExecSQLDR is taken as rows found; otherwise lblNoRecords is shown
        ' and the grid is bound to the empty table, which clears old rows.
        If ExecSQLDR(strSQL, dt) > 0 Then
            lblNoRecords.Visible = False

            For Each dr In dt.Rows
                If rblType.SelectedValue = "G" Then
                    AddGroupRow(CStr(dr("SecGroupName")), dtComb)
                Else
                    AddUserRow(CStr(dr("UserName")), CStr(dr("DispName")), dtComb)
                End If
            Next
        Else
            lblNoRecords.Visible = True
        End If

        DataGrid1.DataSource = dtComb
        DataGrid1.DataBind()
    End Sub

    Private Sub AddGroupRow(ByVal GroupName As String, ByRef dt As DataTable)
        'Add a row to a datatable
        Dim dr As DataRow

        dr = dt.NewRow()
        dr.Item(0) = GroupName
        dr.Item(1) = GroupName

        dt.Rows.Add(dr)
        dr = Nothing
    End Sub

    Private Sub AddUserRow(ByVal Username As String, ByVal DispName As String, ByRef dt As DataTable)
        'Add a row to a datatable
        Dim dr As DataRow

        dr = dt.NewRow()
        dr.Item(0) = Username
        ' The label shows the display name followed by the user name, e.g. "Sales Desk (sdesk)",
        ' while the key stays the bare user name.
        dr.Item(1) = DispName & " (" & Username & ")"

        dt.Rows.Add(dr)
        dr = Nothing
    End Sub

    ''' <summary>
    ''' Wiring CheckedChanged in ItemCreated attaches the handler both when the grid is bound and
    ''' when it is recreated from view state on a postback, so tick changes reach OnChangeHandler.
    ''' </summary>
    Private Sub DataGrid1_ItemCreated(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles DataGrid1.ItemCreated
        Dim chk As CheckBox

        Select Case e.Item.ItemType

            Case ListItemType.AlternatingItem, ListItemType.Item
                chk = CType(e.Item.FindControl("chk"), CheckBox)

                If Not chk Is Nothing Then
                    AddHandler chk.CheckedChanged, AddressOf OnChangeHandler
                End If

        End Select

    End Sub

    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        Dim chk As CheckBox

        Select Case e.Item.ItemType

            Case ListItemType.AlternatingItem, ListItemType.Item
                chk = CType(e.Item.FindControl("chk"), CheckBox)

                If Not chk Is Nothing Then
                    chk.Text = HttpUtility.HtmlEncode(e.Item.DataItem("Name"))
                    ' ToolTip carries the row's key, which OnChangeHandler reads back; the box is
                    ' ticked when "{key}" already occurs in txtTarget, e.g. key ops in
                    ' "{admin}{ops}".
                    chk.ToolTip = e.Item.DataItem("Sel")

                    chk.Checked = InStr(txtTarget.Text, "{" & chk.ToolTip & "}") > 0
                End If

        End Select

    End Sub

    Private Sub OnChangeHandler(ByVal sender As Object, ByVal e As EventArgs)
        Dim chk As CheckBox

        chk = CType(sender, CheckBox)
        ManageTarget(chk.ToolTip, chk.Checked)
    End Sub

    ''' <summary>
    ''' Removing the braced key first means adding never duplicates it. With "{a}{b}", adding b
    ''' gives "{a}{b}" and removing b gives "{a}", each then passed through CleanTarget.
    ''' </summary>
    Private Sub ManageTarget(ByVal Target As String, ByVal AddTgt As Boolean)
        'Add or remove target from text control

        Dim strTarget As String

        strTarget = Replace(txtTarget.Text, "{" & Target & "}", "")

        If AddTgt Then strTarget += "{" & Target & "}"

        txtTarget.Text = CleanTarget(strTarget)

    End Sub

    ''' <summary>
    ''' Group mode ignores the group and letter filters, so they are disabled; user mode re-enables
    ''' them before the grid is rebuilt.
    ''' </summary>
    Private Sub rblType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rblType.SelectedIndexChanged
        Select Case rblType.SelectedValue

            Case "G"
                cmbGroups.Enabled = False
                cmbAlpha.Enabled = False

            Case "U"
                cmbGroups.Enabled = True
                cmbAlpha.Enabled = True

        End Select

        GenGrid()
    End Sub

    Private Sub cmbGroups_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbGroups.SelectedIndexChanged
        GenGrid()
    End Sub

    Private Sub cmbAlpha_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbAlpha.SelectedIndexChanged
        GenGrid()
    End Sub

    Private Sub lnkDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkDefault.Click
        UserSettings(True)    'Save current filters as default
    End Sub

    Private Sub btnRevert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRevert.Click
        ' Restores the text loaded from the opener and redraws the ticks to match it.
        txtTarget.Text = txtTarget.ToolTip
        GenGrid()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Closes the popup without writing anything back to the opener.
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "CloseMe", "<script>self.close();</script>")
    End Sub

    ''' <summary>
    ''' Saves or restores the group and letter filters in a cookie named IGWAS plus the current
    ''' login ID, so each login on the browser keeps its own defaults. On Error Resume Next skips a
    ''' restored value that SelectedValue rejects, as well as any failure while saving.
    ''' </summary>
    Private Sub UserSettings(ByVal Save As Boolean)
        'Retrieve the current users group/site filter settings (if any)
        On Error Resume Next
        Dim myCookie As HttpCookie

        If Save Then
            myCookie = Request.Cookies("IGWAS" & GetCurrentLoginID)

            If myCookie Is Nothing Then myCookie = New HttpCookie("IGWAS" & GetCurrentLoginID)

            myCookie.Values("TgtPckAlpha") = cmbAlpha.SelectedValue
            myCookie.Values("TgtPckGrp") = cmbGroups.SelectedValue
            ' A 50-year expiry makes the cookie persist beyond the browser session.
            myCookie.Expires = DateTime.Now.AddYears(50)

            Response.Cookies.Add(myCookie)
        Else
            myCookie = Request.Cookies("IGWAS" & GetCurrentLoginID)

            If Not myCookie Is Nothing Then
                cmbGroups.SelectedValue = myCookie.Values("TgtPckGrp")
                cmbAlpha.SelectedValue = myCookie.Values("TgtPckAlpha")
            End If
        End If

        myCookie = Nothing
    End Sub

    ''' <summary>
    ''' Both tid and the text are JavaScript-encoded with quotes, so the text becomes a string
    ''' literal assigned to the opener's field. When the opener passed PostBack=y, as
    ''' TargetPickerTextBox does for AutoPostBack, the opener then posts back so its change is
    ''' processed. The popup closes either way.
    ''' </summary>
    Private Sub registerReturnSelectionScript(ByVal sText As String)
        Dim JSCode As String

        'Build the response JS and return to calling window, then close the popup
        JSCode = "<script>"
        JSCode += "window.opener.document.forms[0][" & HttpUtility.JavaScriptStringEncode(Request.QueryString("tid"), True) & "].value = " & HttpUtility.JavaScriptStringEncode(sText, True) & ";"

        If Request.QueryString("PostBack") = "y" Then JSCode += " window.opener.__doPostBack('','');"

        JSCode += " self.close();"

        JSCode = JSCode & "</script>"

        'Register and close
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "returnVal", JSCode)
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        registerReturnSelectionScript(sText:=txtTarget.Text)
    End Sub

End Class
