' Edits one module/ability pair and the set of relative URLs linked to it. On first load, the
' querystring supplies the names, filter, show-all flag, start page and scroll memory. The filter
' is stored in ViewState, and CheckModuleAbility then chooses between add and edit mode. In edit
' mode, LoadData builds a paged DGPaging2 grid over group permission URLs. Each row's checkbox
' links or unlinks its URL at once. ViewState keys CurModule, CurAbility, Filter, ShowAll and Pg
' carry state across postbacks, and the button captions decide what the Save and Cancel handlers
' do.
Imports Telerik.Web.UI
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Public Class SecEditAbility
    Inherits System.Web.UI.Page

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here
        ' Cleared first, so that the messages LoadData sets below and those of the control handlers are kept.
        lblError.Text = ""
        If Not IsPostBack Then
            ' The caption chosen here is what btnCancel_Click switches on, so both sides must use
            ' the same strings.
            If SaveReferrer(ViewState) Then btnCancel.Text = "Back" Else btnCancel.Text = "Close"

            'if we were called with cmScrollMem in the querystring then restore it
            If Len(Request.QueryString("SM")) > 0 Then
                ' Only keeps scroll memory whose part before the first "|" is "dvDG", the same
                ' format ResetScrollMem writes.
                If Left(Request.QueryString("SM"), InStr(Request.QueryString("SM"), "|") - 1) = "dvDG" Then hScrollMem.Value = Request.QueryString("SM")
            End If

            'load context from querystring
            txtModule.Text = Request.QueryString("M")
            txtAbility.Text = Request.QueryString("A")
            txtFilter.Text = Request.QueryString("F")
            ' The flag only overrides the checkbox when present: a value converting to 1 checks
            ' it, any other value unchecks it.
            If Request.QueryString("S") <> "" Then cbxShowAll.Checked = (NZInt(Request.QueryString("S"), 1) = 1)
            ViewState("Pg") = NZInt(Request.QueryString("Pg"), 0)

            'remember filter
            SaveFilter()

            'go to the requested mode
            CheckModuleAbility(True)
        Else
            'Refresh button pressed on DG to override scroll memory
            If NZInt(hRefresh.Value, 0) > 0 Then
                ' Cleared so that later postbacks do not rebuild the grid again.
                hRefresh.Value = 0
                LoadData(DGPaging2.Paging.RegenGridOnly)
            End If
            ' Pg is removed on every postback, so the querystring page only applies to the first
            ' LoadData.
            ViewState.Remove("Pg")
            'add highlight event if page got recycled because scroll memory does not take care of this if the page was loaded fresh
            MainP.HighlightRowOnHover(dgURLs, False, 0)
        End If
    End Sub

    Private Sub ResetScrollMem()
        hScrollMem.Value = "dvDG|0|0"
    End Sub

    ''' <summary>
    ''' Builds nothing unless the filter row is visible, which CheckModuleAbility only allows in
    ''' edit mode.
    ''' </summary>
    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging2.Paging = DGPaging2.Paging.RegenPagingAndGrid)
        If trFilter.Visible Then
            Dim tDGP As New DGPaging2(dgURLs, pnlPaging, lblError)
            tDGP.strFields = "ModuleName, Ability, GP.RelativeURL, ISNULL(MenuName,'') AS MenuName"
            ' The module and ability tests sit in the ON clause so that, with ShowAll = 1, the
            ' RIGHT OUTER join keeps every permission URL, leaving ModuleName NULL where the URL
            ' is not linked. The INNER join shows linked URLs only.
            tDGP.strFrom = "tblSecModuleAbilities MA " & IIf(ViewState("ShowAll") = 1, "RIGHT OUTER", "INNER") & " JOIN tblSecGroupPermissions GP ON MA.RelativeURL = GP.RelativeURL AND MA.ModuleName = " & SQLQuotes(txtModule.Text, DBType.DBStringN) & " AND MA.Ability = " & SQLQuotes(txtAbility.Text, DBType.DBStringN)
            ' The filter is a prefix match: a filter of "admin/" becomes LIKE 'admin/%'.
            tDGP.strWhere = "SecGroupID = -1" & IIf(Len(ViewState("Filter")) > 0, " AND GP.RelativeURL LIKE " & SQLQuotes(ViewState("Filter") & "%", DBType.DBStringN), "")
            ' The key field fills dgURLs.DataKeys, which cbx_CheckedChanged reads to find the
            ' row's URL.
            tDGP.strKeyField = "GP.RelativeURL"
            tDGP.strOrderBy = "GP.RelativeURL"

            tDGP.GenGrid(PagingOpt, False, NZInt(ViewState("Pg"), 0))
            MainP.HighlightRowOnHover(dgURLs, True, 0)
            dgURLs.Visible = pnlPaging.Visible
            ' Overwrites rather than appends to any earlier message.
            If dgURLs.Items.Count = 0 Then lblError.Text = "No matching records found.<br>Please refine your search.<br>"
        End If
    End Sub

    ''' <summary>
    ''' With CheckRequired False, Mode stays False, so the names become editable and the grid is
    ''' hidden. This is how the "Edit" caption unlocks them.
    ''' </summary>
    Private Sub CheckModuleAbility(Optional ByVal CheckRequired As Boolean = True)
        Dim Mode As Boolean  'false means add mode, true means edit mode
        Dim tName As String
        Dim tAbility As String

        tName = Trim(txtModule.Text)
        tAbility = Trim(txtAbility.Text)
        If Len(tName) > 0 And Len(tAbility) > 0 And CheckRequired Then
            'rename module/ability
            If (ViewState("CurModule") <> tName Or ViewState("CurAbility") <> tAbility) And Len(NZStr(ViewState("CurModule"), "")) > 0 And Len(NZStr(ViewState("CurAbility"), "")) > 0 Then MainP.RenameModuleAbility(ViewState("CurModule"), ViewState("CurAbility"), tName, tAbility)
            ' Writes the trimmed values back so the boxes match what is stored in ViewState.
            txtModule.Text = tName
            txtAbility.Text = tAbility

            ViewState("CurModule") = tName
            ViewState("CurAbility") = tAbility
            btnSave.Text = "Edit"
            Mode = True
        End If

        btnRefresh.Visible = Mode
        trFilter.Visible = Mode
        pnlPaging.Visible = Mode
        dgURLs.Visible = Mode

        txtModule.ReadOnly = Mode
        txtAbility.ReadOnly = Mode
        ' Always called, but LoadData does nothing while the filter row is hidden.
        LoadData()
    End Sub

    Private Sub SaveFilter()
        ViewState("ShowAll") = IIf(cbxShowAll.Checked, 1, 0)
        ViewState("Filter") = txtFilter.Text
    End Sub

    Private Sub btnReload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReload.Click
        SaveFilter()
        LoadData()
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Validate()
        If Not IsValid Then Exit Sub

        ' The caption drives a cycle: "Edit" unlocks the names and turns the button into "Update",
        ' and "Update" commits through CheckModuleAbility, which sets it back to "Edit".
        Select Case UCase(btnSave.Text)
            Case "SAVE", "UPDATE"
                'save handled by CheckModuleAbility
                CheckModuleAbility()
            Case "EDIT"
                btnSave.Text = "Update"
                CheckModuleAbility(False)
        End Select
    End Sub

    Private Sub cbx_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim tCB As CheckBox
        Dim tDGI As DataGridItem
        Dim tRelativeURL As String
        Dim MatchFound As Boolean

        tCB = sender
        ' Assumes the checkbox sits directly in a table cell, whose parent is the grid row.
        tDGI = tCB.Parent.Parent
        tRelativeURL = CType(dgURLs.DataKeys(tDGI.ItemIndex), String)
        If tCB.Checked Then
            If MainP.AddModuleAbilityURL(txtModule.Text, txtAbility.Text, tRelativeURL) > 0 Then
                ' Linked rows get the same highlight that dgURLs_ItemDataBound gives rows with a
                ' ModuleName.
                tDGI.CssClass = "DGSpecialRow"
            Else
                lblError.Text = "Error inserting module ability url<br>"
            End If
        Else
            'remove URL from this permission ability
            If MainP.RemoveModuleAbilityURL(txtModule.Text, txtAbility.Text, tRelativeURL) > 0 Then
                ' Restores the alternating style by row parity: index 3 gets dgAltItem, and index
                ' 4 gets dgItem.
                tDGI.CssClass = IIf(tDGI.ItemIndex Mod 2 = 0, "dgItem", "dgAltItem")
            Else
                lblError.Text = "Error deleting module ability url<br>"
            End If
            ' When only linked URLs are listed, an unlinked URL no longer matches the INNER join,
            ' so the grid is rebuilt to drop it.
            If Not CBool(ViewState("ShowAll")) Then LoadData(DGPaging2.Paging.RegenGridOnly)
        End If

    End Sub

    Private Sub dgURLs_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgURLs.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or _
            e.Item.ItemType = ListItemType.Item Then

            Dim drv As Object = e.Item.DataItem
            'Highlight special row
            If Not IsDBNull(drv("ModuleName")) Then
                e.Item.CssClass = "DGSpecialRow"
            End If

        End If
    End Sub

    Private Sub dgURLs_ItemCreated(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles dgURLs.ItemCreated
        If e.Item.ItemType = ListItemType.AlternatingItem Or _
            e.Item.ItemType = ListItemType.Item Then
            'hook up selected button
            AddHandler CType(e.Item.FindControl("cbxSelected"), CheckBox).CheckedChanged, AddressOf cbx_CheckedChanged
        End If
    End Sub


    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        ' Each paging action scrolls the grid back to the top, because its contents change.
        ResetScrollMem()
        LoadData(DGPaging2.Paging.RegenGridOnly)
    End Sub

    Private Sub FirstPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        ResetScrollMem()
        LoadData(DGPaging2.Paging.GotoFirstPage)
    End Sub

    Private Sub PreviousPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PrevPage.Click
        ResetScrollMem()
        LoadData(DGPaging2.Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NextPage.Click
        ResetScrollMem()
        LoadData(DGPaging2.Paging.GotoNextPage)
    End Sub

    Private Sub LastPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LastPage.Click
        ResetScrollMem()
        LoadData(DGPaging2.Paging.GotoLastPage)
    End Sub

    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        ResetScrollMem()
        LoadData(DGPaging2.Paging.RegenGridOnly)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Select Case btnCancel.Text
            Case "Back"
                ' Returns to the page stored by SaveReferrer on first load.
                BackToReferrer(ViewState, True, False)
            Case "Close"
                ' Emits a script that closes the browser window this page was opened in.
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "closeme", "<Script>self.close();</Script>")
        End Select
    End Sub


End Class
