' Runs a pop-up page that lists the people in one security group, filtered by the first letter of
' their display name and by account status, and returns the chosen person to the window that
' opened it. On the first request the page restores the three filter choices from a per-login
' cookie, fills the group list, applies any group or letter from the query string, and then builds
' the grid. After that, every filter change rebuilds the grid. Clicking a person writes the shown
' text and the login ID into the opener's form fields named by the tid and hid query values, can
' post the opener back, and closes the pop-up.
Imports System.Web
Imports System.Web.UI.WebControls

Public Class PersonPicker
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Call PopUpWindowInit(Me)

        ' Setup runs only on the first request. On postbacks the dropdowns keep their view-state
        ' selections, and the change handlers rebuild the grid.
        If Page.IsPostBack = False Then

            ' Cookie values are applied first, so a Grp or DA value in the query string overrides
            ' the saved choice.
            Call UserSettings(False)
            Call PopulateCmb()

            ' Len of a missing query value is 0, so an absent parameter leaves the current
            ' selection untouched.
            If Len(Request.QueryString("Grp")) > 0 Then
                cmbGroups.SelectedValue = Request.QueryString("Grp")
            End If
            If Len(Request.QueryString("DA")) > 0 Then
                cmbAlpha.SelectedValue = Request.QueryString("DA")
            End If

            Call GenGrid()

        End If

    End Sub

    ''' <summary>
    ''' Fills the group dropdown from tblSecGroups, sorted by name. Because of Resume Next, an error
    ''' in the query or the bind is passed over and the page carries on.
    ''' </summary>
    Private Sub PopulateCmb()

        On Error Resume Next

        Dim dt As DataTable = Nothing

        cmbGroups.Items.Clear()

        Call ExecSQLDR("SELECT SecGroupID, SecGroupName FROM tblSecGroups " & _
            "ORDER BY SecGroupName", dt)

        cmbGroups.DataSource = dt
        cmbGroups.DataBind()

    End Sub

    ''' <summary>
    ''' Builds an in-memory table whose column order (Sel, Name, LoginID) must match the positions
    ''' that AddUserRow writes. The grid is rebound on every call, even when no rows match.
    ''' </summary>
    Private Sub GenGrid()

        Dim dt As New DataTable
        Dim dr As DataRow
        Dim drs As DataTable = Nothing
        Dim strSQL As String = ""

        Call AddColumn("Sel", "", dt)
        Call AddColumn("Name", "", dt)
        Call AddColumn("LoginID", "", dt)

        ' A one-character letter choice adds a prefix filter: "B" gives DispName LIKE 'B%'. Any
        ' other length lists the whole group.
        If Len(cmbAlpha.SelectedValue) = 1 Then
            strSQL = "SELECT tblSecLogins.UserName, tblSecLogins.DispName, " & _
                    "tblSecLogins.LoginID " & _
                "FROM tblSecLogins INNER JOIN " & _
                            "tblSecGroupPersons ON tblSecLogins.LoginID = " & _
            "tblSecGroupPersons.LoginID " & _
                "WHERE (tblSecGroupPersons.SecGroupID=" & Val(cmbGroups.SelectedValue) & ") " & _
                    "AND (tblSecLogins.DispName LIKE '" & Replace(cmbAlpha.SelectedValue, "'", "''") & "%') " & _
                    "AND (tblSecLogins.Status LIKE '" & Replace(ddlAccStatus.SelectedValue, "'", "''") & "') " & _
            "ORDER BY DispName, UserName"
        Else
            strSQL = "SELECT tblSecLogins.UserName, tblSecLogins.DispName, " & _
                    "tblSecLogins.LoginID " & _
                "FROM tblSecLogins INNER JOIN " & _
                            "tblSecGroupPersons ON tblSecLogins.LoginID = " & _
                    "tblSecGroupPersons.LoginID " & _
                "WHERE (tblSecGroupPersons.SecGroupID=" & Val(cmbGroups.SelectedValue) & ")" & _
                    " AND (tblSecLogins.Status LIKE '" & Replace(ddlAccStatus.SelectedValue, "'", "''") & "') " & _
                "ORDER BY DispName, UserName"
        End If

        ' Rows are copied only when ExecSQLDR returns a positive value. Otherwise the no-records
        ' label shows and an empty table is bound.
        If ExecSQLDR(strSQL, drs) > 0 Then
            lblNoRecords.Visible = False
            'Show everyone
            For Each dr In drs.Rows

                Call AddUserRow(CStr(dr("UserName")), CStr(dr("DispName")), _
                    CInt(dr("LoginID")), dt)

            Next
        Else
            lblNoRecords.Visible = True
        End If

        ' DataKeyField lets the item command read a row's login ID by its item index.
        DataGrid1.DataSource = dt
        DataGrid1.DataKeyField = "LoginID"
        DataGrid1.DataBind()

    End Sub

    ''' <summary>
    ''' Appends one row by position: the bare user name in Sel (used as the tooltip), the display
    ''' text in Name, and the ID. For example, "alee" with display name "Ann Lee" shows "Ann Lee
    ''' (alee)".
    ''' </summary>
    Private Sub AddUserRow(ByVal Username As String, _
                            ByVal DispName As String, _
                            ByVal LoginID As Integer, _
                            ByRef dt As DataTable)

        Dim dr As DataRow

        dr = dt.NewRow()
        dr(0) = Username
        dr(1) = DispName & " (" & Username & ")"
        dr(2) = LoginID
        dt.Rows.Add(dr)

        dr = Nothing

    End Sub

    ''' <summary>
    ''' Only data rows are handled, so header and footer rows are skipped. The name is HTML-encoded
    ''' because link text is rendered as markup.
    ''' </summary>
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound

        Dim ctLB As LinkButton

        Select Case e.Item.ItemType

            Case ListItemType.Item, ListItemType.AlternatingItem

                ctLB = CType(e.Item.FindControl("lnkBtn"), LinkButton)
                If ctLB Is Nothing = False Then
                    ctLB.ToolTip = e.Item.DataItem("Sel")
                    ctLB.Text = HttpUtility.HtmlEncode(e.Item.DataItem("Name"))
                End If

        End Select

    End Sub

    Private Sub DataGrid1_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.ItemCommand

        Dim lb As LinkButton

        ' The command name must match the CommandName set on the row link in the grid markup.
        If e.CommandName = "SelectBoarder" Then

            lb = CType(e.CommandSource, LinkButton)
            ' Returns the shown "Name (user)" text (decoded from the link's HTML), not the bare user name.
            Call registerReturnSelectionScript(HttpUtility.HtmlDecode(lb.Text), CInt(DataGrid1.DataKeys(e.Item.ItemIndex)))

        End If

    End Sub

    ''' <summary>
    ''' Each filter handler rebuilds the grid from the current values of all three dropdowns.
    ''' </summary>
    Private Sub cmbGroups_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbGroups.SelectedIndexChanged
        Call GenGrid()
    End Sub

    Private Sub cmbAlpha_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbAlpha.SelectedIndexChanged
        Call GenGrid()
    End Sub

    Private Sub ddlAccStatus_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlAccStatus.SelectedIndexChanged
        Call GenGrid()
    End Sub

    ''' <summary>
    ''' Only saves the current filters as the defaults; the grid is not rebuilt.
    ''' </summary>
    Private Sub lnkDefault_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkDefault.Click
        Call UserSettings(True)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Closes the pop-up without writing anything to the opener.
        ClientScript.RegisterClientScriptBlock(Me.GetType, "CloseMe", "<script>self.close();</script>")
    End Sub

    ''' <summary>
    ''' When Save is True, writes the three filter values into a cookie named from a fixed prefix
    ''' plus the current login ID, expiring fifty years ahead. Otherwise it reads those values back.
    ''' Under Resume Next, a stored value missing from its list makes that one setter fail, and the
    ''' remaining lines still run.
    ''' </summary>
    Private Sub UserSettings(ByVal Save As Boolean)

        On Error Resume Next

        Dim c As HttpCookie

        If Save = True Then
            c = Request.Cookies("BELNEVAN" & Main.GetCurrentLoginID())
            ' Starting from the request's cookie keeps any other values it holds when it is sent
            ' back.
            If c Is Nothing = True Then c = New HttpCookie("BELNEVAN" & Main.GetCurrentLoginID())
            c.Values("TgtPckGrp") = cmbGroups.SelectedValue
            c.Values("TgtPckAlpha") = cmbAlpha.SelectedValue
            c.Values("TgtPckStatus") = ddlAccStatus.SelectedValue
            c.Expires = DateTime.Now.AddYears(50)
            Response.Cookies.Add(c)
        Else
            c = Request.Cookies("BELNEVAN" & Main.GetCurrentLoginID())
            If c Is Nothing = False Then
                cmbGroups.SelectedValue = c.Values("TgtPckGrp")
                cmbAlpha.SelectedValue = c.Values("TgtPckAlpha")
                ddlAccStatus.SelectedValue = c.Values("TgtPckStatus")
            End If
        End If

        c = Nothing

    End Sub

    ''' <summary>
    ''' Builds a script for the opener window. tid and hid are encoded as double-quoted strings and
    ''' used as indexers into the opener's first form. sText is escaped for a single-quoted literal.
    ''' </summary>
    Private Sub registerReturnSelectionScript(ByVal sText As String, ByVal id As Integer)

        Dim sjs As String = "<script>"

        sjs &= "window.opener.document.forms[0][" & HttpUtility.JavaScriptStringEncode(Request.QueryString("tid"), True) & "].value = '" & HttpUtility.JavaScriptStringEncode(sText) & "';"
        sjs &= "window.opener.document.forms[0][" & HttpUtility.JavaScriptStringEncode(Request.QueryString("hid"), True) & "].value = '" & Replace(id, "\", "\\") & "';"

        ' The PostBack flag is added by the text box control when its AutoPostBack is on, so the
        ' opener processes the new value at once.
        If Request.QueryString("PostBack") = "y" Then
            sjs &= " window.opener.__doPostBack('','');"
        End If

        sjs &= " self.close();"
        sjs &= "</script>"

        ' The block is emitted with the page that renders after the item postback, so the script
        ' runs as soon as the pop-up reloads.
        ClientScript.RegisterClientScriptBlock(Me.GetType, "returnVal", sjs)

    End Sub

End Class
