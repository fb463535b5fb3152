Imports System.Data
Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class SecGroupPermissions
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private designerPlaceholderDeclaration As System.Object
    Private strFields, strFrom, strKeyField, strWhere, strOrderBy, strPagingCnt As String

    Private Enum [Paging]
        RegenPaging
        RegenGridOnly
        GotoFirstPage
        GotoPrevPage
        GotoNextPage
        GotoLastPage
    End Enum

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Page.IsPostBack = False Then
            ' On first load a scroll position passed back as SM is kept only when the text before
            ' its first "|" is "bd", the same prefix that ResetScrollMem writes as "bd|0|0".
            If Len(Request.QueryString("SM")) > 0 AndAlso Microsoft.VisualBasic.Left(Request.QueryString("SM"), InStr(Request.QueryString("SM"), "|") - 1) = "bd" Then hScrollMem.Value = Request.QueryString("SM")

            ' The selected group lives in ViewState so postbacks keep it without the query string;
            ' anything that is not numeric falls back to EveryoneGroupID.
            If IsNumeric(Request.QueryString("GID")) Then
                ViewState("SecGrpID") = Request.QueryString("GID")
            Else
                ViewState("SecGrpID") = EveryoneGroupID
            End If
            If Len(Request.QueryString("VIEW")) > 0 Then rbView.SelectedValue = Request.QueryString("VIEW")

            'The action links carry the session's token (TK): an action runs only with the current token and then
            'issues a new one, so neither a link made elsewhere nor a reload of an action's page runs it again
            If Len(NZStr(Session("SecGrpTK"), "")) = 0 Then Session("SecGrpTK") = Guid.NewGuid.ToString("N")
            ' The token is replaced before any action runs and before GenSubGrid builds the grid
            ' further down, so the links rendered in this response already carry the new token.
            ' Each test below is independent, so one request can carry several actions and they
            ' run in this order.
            If NZStr(Request.QueryString("TK"), "") = Session("SecGrpTK") Then
                Session("SecGrpTK") = Guid.NewGuid.ToString("N")
                If Len(Request.QueryString("R_LID")) > 0 And IsNumeric(Request.QueryString("R_LID")) Then
                    RemoveUserFrGroup(Request.QueryString("R_LID"), ViewState("SecGrpID"))
                End If
                If Len(Request.QueryString("A_LID")) > 0 And IsNumeric(Request.QueryString("A_LID")) Then
                    AddUserToGroup(Request.QueryString("A_LID"), ViewState("SecGrpID"))
                End If
                ' AddResourceRow writes "&" in a URL as "?" so the URL survives as a single query
                ' value. This turns every "?" into "&" and then only the first "&" back into "?".
                ' For example, "page.aspx?a=1?b=2" becomes "page.aspx&a=1&b=2" and then
                ' "page.aspx?a=1&b=2".
                If Len(Replace(Replace(Request.QueryString("R_URL"), "?", "&"), "&", "?", 1, 1)) > 0 Then
                    RemoveResourceFrGroup(ViewState("SecGrpID"), Replace(Replace(Request.QueryString("R_URL"), "?", "&"), "&", "?", 1, 1))
                End If
                If Len(Request.QueryString("R_M")) > 0 And Len(Request.QueryString("R_A")) > 0 Then
                    RemoveGroupModuleAbility(Request.QueryString("R_M"), Request.QueryString("R_A"), ViewState("SecGrpID"))
                End If
                If Len(Request.QueryString("A_M")) > 0 And Len(Request.QueryString("A_A")) > 0 Then
                    AddGroupModuleAbility(Request.QueryString("A_M"), Request.QueryString("A_A"), ViewState("SecGrpID"))
                End If
                If Len(Request.QueryString("MARESET")) > 0 Then ResetGroupUrl(ViewState("SecGrpID"))
                If Len(Request.QueryString("MAUPDATE")) > 0 Then UpdateGroupUrl(ViewState("SecGrpID"))
                If Len(Request.QueryString("SYNCH")) > 0 Then UpdateSecDB("", True)
                If Len(Request.QueryString("REMOVE")) > 0 Then RemoveDeadLinks()
            End If

            ' On first load the detail grid is built here. On postbacks the paging, view and
            ' refresh handlers rebuild it instead, and they run after Page_Load.
            GenSubGrid()
        Else
            'When events are postback triggered
            'we will need to reset the highlighting
            'effect on the datagrid
            HighlightRowOnHover(DataGrid1, False, 0)
            ' Both grids are called with False and 0 here and are then rebound, either by
            ' GenGroupList below or by an event handler.
            HighlightRowOnHover(Datagrid2, False, 0)
        End If
        ' The group list runs on every request. Posted values are loaded before Load, so after a
        ' view change it already counts for the new view.
        GenGroupList()
    End Sub

    ''' <summary>
    ''' The value starts with "bd", so it passes the prefix check in Page_Load, and it puts the
    ''' scroll back at the top whenever a different page of rows is shown.
    ''' </summary>
    Private Sub ResetScrollMem()
        hScrollMem.Value = "bd|0|0"
    End Sub
    ''' <summary>
    ''' Every view code is built with RegenPaging, so the row count and page list are recomputed
    ''' from the current group and view.
    ''' </summary>
    Private Sub GenSubGrid()
        Select Case UCase(rbView.SelectedValue)
            Case "AU", "GU"   'Assign User / Group User
                GenUserGrid(Paging.RegenPaging)
            Case "AP", "GP"   'Assign Page / Group Page
                GenResourceGrid(Paging.RegenPaging)
            Case "AA", "GA"   'Assign Ability / Group Ability
                GenModuleAbilityGrid(Paging.RegenPaging)
        End Select
    End Sub
    ''' <summary>
    ''' Fills DataGrid1 with one link per group, each followed by a count that depends on the view.
    ''' The count is members for the user views, permission URLs for the page views and ability rows
    ''' for the ability views.
    ''' </summary>
    Private Sub GenGroupList()
        Dim tbl As New DataTable
        Dim rowP As DataRow
        Dim strGroup As String = ""
        Dim rs As System.Data.DataTable = Nothing
        Dim row As DataRow
        Select Case UCase(rbView.SelectedValue)
            Case "AU", "GU"   'Assign User / Group User
                ' The LEFT OUTER JOIN keeps groups with no members, and COUNT of the joined
                ' LoginID gives them 0.
                strGroup = "SELECT tblSecGroups.SecGroupID, tblSecGroups.SecGroupName, " &
                            "COUNT(tblSecGroupPersons.LoginID) AS GrpCnt " &
                            "FROM tblSecGroups LEFT OUTER JOIN tblSecGroupPersons ON " &
                            "tblSecGroups.SecGroupID = tblSecGroupPersons.SecGroupID " &
                            "GROUP BY tblSecGroups.SecGroupID, tblSecGroups.SecGroupName ORDER BY tblSecGroups.SecGroupName"
            Case "AP", "GP"   'Assign Page / Group Page
                ' The UNION ALL adds a "Default" entry for SecGroupID -1. GROUP BY yields that row
                ' only when tblSecGroupPermissions holds rows with -1.
                strGroup = "(SELECT tblSecGroups.SecGroupID, tblSecGroups.SecGroupName, " &
                            "COUNT(tblSecGroupPermissions.RelativeURL) AS GrpCnt FROM tblSecGroups" &
                            " LEFT OUTER JOIN tblSecGroupPermissions ON tblSecGroups.SecGroupID = tblSecGroupPermissions.SecGroupID" &
                            " GROUP BY tblSecGroups.SecGroupID, tblSecGroups.SecGroupName" &
                            " UNION ALL" &
                            " SELECT SecGroupID AS SecGroupID, 'Default' AS SecGroupName, COUNT(SecGroupID) AS GrpCnt" &
                            " FROM tblSecGroupPermissions WHERE SecGroupID = -1 GROUP BY SecGroupID)" &
                            " ORDER BY tblSecGroups.SecGroupName"
            Case "AA", "GA"   'Assign Ability / Group Ability
                strGroup = "SELECT G.SecGroupID, G.SecGroupName, COUNT(GAW.ModuleName) AS GrpCnt FROM tblSecGroups G LEFT OUTER JOIN tblSecGroupAbilityWizard GAW ON G.SecGroupID = GAW.SecGroupID GROUP BY G.SecGroupID, G.SecGroupName ORDER BY G.SecGroupName"
        End Select
        ' The heading shows the selected group's name, HTML-encoded because it is data from the
        ' database.
        lblGroup.Text = HttpUtility.HtmlEncode(GetSecGroupName(ViewState("SecGrpID")))

        AddColumn("Groups", "", tbl)
        AddColumn("Cmd", "", tbl)

        ' A first cell starting with "SPANALL" tells DataGrid1_ItemDataBound to remove the marker
        ' and let this cell span the whole row.
        rowP = tbl.NewRow
        rowP(0) = "SPANALL<IMG SRC='../images/plus.gif'><A HREF='SecEditGroup.aspx?VIEW=" & rbView.SelectedValue & "'>Add New Group</A>"
        tbl.Rows.Add(rowP)
        rowP = Nothing


        ' Rows are added only when ExecSQLDR returns a positive value. Otherwise the grid holds
        ' just the "Add New Group" row.
        If ExecSQLDR(strGroup, rs, 240, False, "") > 0 Then
            For Each row In rs.Rows
                AddGroupRow(NZStr(row("SecGroupID"), ""), NZStr(row("SecGroupName"), ""), NZStr(row("GrpCnt"), ""), tbl)
            Next
        End If

        DataGrid1.DataSource = tbl
        DataGrid1.DataBind()
        HighlightRowOnHover(DataGrid1, True, 1)
    End Sub
    ''' <summary>
    ''' Each row links back to this page with the group's ID and the current view, so choosing a
    ''' group keeps the view. Only the name is HTML-encoded; the ID and count go into the markup as
    ''' they are.
    ''' </summary>
    Private Sub AddGroupRow(ByVal SecGroupID As String, ByVal SecGroupName As String, ByRef SGPCnt As String, ByRef tbl As DataTable)
        Dim rowM As DataRow

        rowM = tbl.NewRow
        rowM(0) = "<IMG SRC='../images/groups.gif'><A HREF='SecGrpPermissions.aspx?GID=" & SecGroupID & "&VIEW=" & rbView.SelectedValue & "'>" & HttpUtility.HtmlEncode(SecGroupName) & " (" & SGPCnt & ")</A>"
        rowM(1) = "<A HREF='SecEditGroup.aspx?GID=" & SecGroupID & "&VIEW=" & rbView.SelectedValue & "'>Edit</A>"
        tbl.Rows.Add(rowM)
        rowM = Nothing
    End Sub
    ''' <summary>
    ''' Builds Datagrid2 for the ability views. It sets the shared query parts, lets BindPaging or
    ''' the PagingFunc case choose the page in cmbPage, then fetches only that page's rows.
    ''' </summary>
    Private Sub GenModuleAbilityGrid(Optional PagingFunc As Paging = Paging.RegenPaging)
        Dim tbl As New DataTable
        Dim row As DataRow
        Dim strSQL As String = ""

        AddColumn("Module Name", "", tbl)
        AddColumn("Ability", "", tbl)
        AddColumn("Cmd", "", tbl)

        row = tbl.NewRow
        ' The reset and update links go back to this page with MARESET or MAUPDATE and the session
        ' token, which Page_Load checks before calling ResetGroupUrl or UpdateGroupUrl.
        row(0) = "SPANALL<IMG SRC='../images/plus.gif'><A HREF='SecEditAbility.aspx?GID=" & ViewState("SecGrpID") & "&VIEW=" & rbView.SelectedValue & "'>Add Module Ability</A>" & _
        " <IMG SRC='../images/synchfiles.gif'><A HREF='SecGrpPermissions.aspx?MARESET=Y&GID=" & ViewState("SecGrpID") & "&VIEW=" & rbView.SelectedValue & "&TK=" & Session("SecGrpTK") & "'>Reset Group URL</A>" & _
        " <IMG SRC='../images/synchfiles.gif'><A HREF='SecGrpPermissions.aspx?MAUPDATE=Y&GID=" & ViewState("SecGrpID") & "&VIEW=" & rbView.SelectedValue & "&TK=" & Session("SecGrpTK") & "'>Update Group URL</A>"
        tbl.Rows.Add(row)
        row = Nothing

        Select Case UCase(rbView.SelectedValue)
            Case "AA"   'Assign Ability
                ' The key joins module and ability with '<>' so that BindPaging's COUNT sees one
                ' value per pair.
                strKeyField = "AllModuleAbility.ModuleName+'<>'+AllModuleAbility.Ability"
                strFields = "AllModuleAbility.ModuleName, AllModuleAbility.Ability, FilterModuleAbility.SecGroupID"
                ' For "AA", every distinct module/ability pair is right-joined to this group's
                ' rows. An unassigned pair comes back with a null SecGroupID, which
                ' AddModuleAbilityRow turns into an "Add to Group" link.
                strFrom = "(SELECT ModuleName, Ability, SecGroupID FROM tblSecGroupAbilityWizard " &
                            "WHERE (SecGroupID=" & ViewState("SecGrpID") & ")) FilterModuleAbility " &
                            "RIGHT OUTER JOIN (SELECT ModuleName, Ability FROM tblSecModuleAbilities " &
                            "GROUP BY ModuleName, Ability) AllModuleAbility " &
                            "ON FilterModuleAbility.ModuleName = AllModuleAbility.ModuleName " &
                            "AND FilterModuleAbility.Ability = AllModuleAbility.Ability"
                strOrderBy = "AllModuleAbility.ModuleName, AllModuleAbility.Ability"
            Case "GA"   'Group Ability
                strKeyField = "ModuleName+'<>'+Ability"
                strFields = "ModuleName, Ability, SecGroupID"
                strFrom = "tblSecGroupAbilityWizard"
                strWhere = "(SecGroupID=" & ViewState("SecGrpID") & ")"
                strOrderBy = "ModuleName, Ability"
        End Select

        ' RegenPaging recounts the rows and rebuilds the page list. The Goto cases move the
        ' selection one step or to an end, and RegenGridOnly keeps whatever page cmbPage already
        ' shows. The page links are disabled at the ends, so Prev and Next stay inside the list.
        Select Case PagingFunc
            Case Paging.RegenPaging
                Call BindPaging()
            Case Paging.GotoFirstPage
                cmbPage.SelectedValue = "1"
            Case Paging.GotoPrevPage
                cmbPage.SelectedValue = CInt(cmbPage.SelectedValue) - 1
            Case Paging.GotoNextPage
                cmbPage.SelectedValue = CInt(cmbPage.SelectedValue) + 1
            Case Paging.GotoLastPage
                cmbPage.SelectedValue = lblTotalPages.Text
        End Select

        ' Refreshes the First/Prev/Next/Last buttons for the page just chosen, before the rows are
        ' fetched.
        Call PageLinkUpdate()

        ' pnlPaging is hidden when BindPaging counted no rows, and then only the header row is
        ' bound.
        If pnlPaging.Visible Then
            Dim PageSize As Integer = Datagrid2.PageSize
            ' With PageSize 20 and page 3, StartRowCnt is 40 and the clause below reads "__RowNo
            ' BETWEEN 41 AND 60". On page 1 StartRowCnt is 0, so the other branch asks for
            ' __RowNo<=20.
            Dim StartRowCnt As Integer = (NZInt(cmbPage.SelectedValue, 0) - 1) * PageSize
            Dim strPagingClause As String
            Dim rs As System.Data.DataTable = Nothing

            If StartRowCnt > 0 Then
                strPagingClause = "__RowNo BETWEEN " & StartRowCnt + 1 & " AND " & NZInt(cmbPage.SelectedValue, 0) * PageSize
                ' ROW_NUMBER must be ordered the same way as the count in BindPaging, so that page
                ' boundaries match the page list.
                strSQL = "SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY " & strOrderBy & ") AS __RowNo, " &
                         strFields & " FROM " & strFrom & IIf(Len(strWhere) > 0, " WHERE " & strWhere, "") & ") Res WHERE " _
                         & strPagingClause & " ORDER BY __RowNo"
            Else
                strSQL = "SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY " & strOrderBy & ") AS __RowNo, " &
                         strFields & " FROM " & strFrom & IIf(Len(strWhere) > 0, " WHERE " & strWhere, "") & ") Res WHERE __RowNo<=" _
                         & PageSize & " ORDER BY __RowNo"
            End If

            If ExecSQLDR(strSQL, rs, 240, False, "") > 0 Then
                For Each row In rs.Rows
                    Call AddModuleAbilityRow(NZStr(row("SecGroupID"), ""), CStr(row("ModuleName")), NZStr(row("Ability"), ""), tbl)
                Next
            End If
            ' AddModuleAbilityRow keeps the last module name in ViewState to blank out repeats.
            ' Clearing it here stops the next build, even in a later request, from blanking its
            ' first row.
            ViewState.Remove("LastModuleName")
        End If

        Datagrid2.DataSource = tbl
        Datagrid2.DataBind()
        HighlightRowOnHover(Datagrid2, True, 1)

    End Sub
    ''' <summary>
    ''' Module names are shown only on the first of consecutive rows for the same module. Rows
    ''' (M1,A), (M1,B), (M2,A) show "M1", "", "M2", so rows must arrive sorted by module name.
    ''' </summary>
    Private Sub AddModuleAbilityRow(ByVal SecGroupID As String, ByVal ModuleName As String, ByVal Ability As String, ByRef tbl As DataTable)
        ' Every command link carries the group, view, current page (PGN, which BindPaging restores
        ' on first load) and the session token that Page_Load requires.
        Dim suffix As String = "&GID=" & ViewState("SecGrpID") & "&VIEW=" & rbView.SelectedValue & "&PGN=" & cmbPage.SelectedValue & "&TK=" & Session("SecGrpTK")
        Dim row As DataRow
        Dim strModuleName As String
        row = tbl.NewRow
        If NZStr(ViewState("LastModuleName"), "") = ModuleName Then
            strModuleName = ""
        Else
            ViewState("LastModuleName") = ModuleName
            strModuleName = ModuleName
        End If
        row(0) = HttpUtility.HtmlEncode(strModuleName)
        row(1) = HttpUtility.HtmlEncode(Ability)
        ' A non-empty SecGroupID means the pair is already in this group, so "Remove fr Group" is
        ' offered; otherwise "Add to Group" is offered. Both run through Page_Load's R_M/R_A or
        ' A_M/A_A handling. The onclick appends the current hScrollMem value as SM at click time.
        If Len(SecGroupID) > 0 Then
            row(2) = "<A HREF='SecGrpPermissions.aspx?R_M=" & HttpUtility.UrlEncode(ModuleName) & "&R_A=" & HttpUtility.UrlEncode(Ability) & suffix & "' onclick='this.href=this.href+""&SM=""+document.getElementById(""hScrollMem"").value;'>Remove fr Group</A>" &
                " / <A HREF='SecEditAbility.aspx?M=" & HttpUtility.UrlEncode(ModuleName) & "&A=" & HttpUtility.UrlEncode(Ability) & suffix & "&S=0' onclick='this.href=this.href+""&SM=""+document.getElementById(""hScrollMem"").value;'>Edit</A>"
        Else
            row(2) = "<A HREF='SecGrpPermissions.aspx?A_M=" & HttpUtility.UrlEncode(ModuleName) & "&A_A=" & HttpUtility.UrlEncode(Ability) & suffix & "' onclick='this.href=this.href+""&SM=""+document.getElementById(""hScrollMem"").value;'>Add to Group</A>" &
                " / <A HREF='SecEditAbility.aspx?M=" & HttpUtility.UrlEncode(ModuleName) & "&A=" & HttpUtility.UrlEncode(Ability) & suffix & "&S=0' onclick='this.href=this.href+""&SM=""+document.getElementById(""hScrollMem"").value;'>Edit</A>"
        End If
        tbl.Rows.Add(row)
        row = Nothing
    End Sub
    ''' <summary>
    ''' Builds Datagrid2 for the page views with the same counting, paging and fetch steps as
    ''' GenModuleAbilityGrid, using permission URLs as the rows.
    ''' </summary>
    Private Sub GenResourceGrid(Optional PagingFunc As Paging = Paging.RegenPaging)
        Dim tbl As New DataTable
        Dim row As DataRow
        Dim strSQL As String = ""

        AddColumn("Resource", "", tbl)
        AddColumn("Menu Name", "", tbl)
        AddColumn("Cmd", "", tbl)

        row = tbl.NewRow
        ' The resync and dead-link links reach UpdateSecDB and RemoveDeadLinks through Page_Load,
        ' and only with the session token.
        row(0) = "SPANALL<IMG SRC='../images/plus.gif'><A HREF='SecEditResGroup.aspx?BAK=R&GID=" & ViewState("SecGrpID") & "&VIEW=" & rbView.SelectedValue & "'>Add Custom Resource</A>" & _
        " <IMG SRC='../images/synchfiles.gif'><A HREF='SecGrpPermissions.aspx?SYNCH=Y&GID=" & ViewState("SecGrpID") & "&VIEW=" & rbView.SelectedValue & "&TK=" & Session("SecGrpTK") & "'>Resync Application Files</A>" & _
        " <IMG SRC='../images/dellink.gif'><A HREF='SecGrpPermissions.aspx?REMOVE=Y&GID=" & ViewState("SecGrpID") & "&VIEW=" & rbView.SelectedValue & "&TK=" & Session("SecGrpTK") & "'>Remove Dead Links</A>"
        tbl.Rows.Add(row)
        row = Nothing

        Select Case UCase(rbView.SelectedValue)
            Case "AP"   'Assign Page
                strKeyField = "AllURL.RelativeURL"
                strFields = "AllURL.RelativeURL, FilterURL.MenuName, AllURL.Deadlink, FilterURL.SecGroupID"
                ' For "AP", the right side lists every RelativeURL with its Deadlink flag across
                ' all groups, and the left side supplies MenuName and SecGroupID only where this
                ' group has the URL.
                strFrom = "(SELECT RelativeURL, MenuName, SecGroupID FROM tblSecGroupPermissions" & _
                            " WHERE (SecGroupID=" & ViewState("SecGrpID") & ")) FilterURL" & _
                            " RIGHT OUTER JOIN (SELECT RelativeURL, Deadlink FROM tblSecGroupPermissions" & _
                            " GROUP BY RelativeURL, Deadlink) AllURL" & _
                            " ON FilterURL.RelativeURL = AllURL.RelativeURL"
                strOrderBy = "AllURL.RelativeURL"
            Case "GP"   'Group Page
                strKeyField = "RelativeURL"
                strFields = "RelativeURL, MenuName, DeadLink, SecGroupID"
                strFrom = "tblSecGroupPermissions"
                strWhere = "(SecGroupID=" & ViewState("SecGrpID") & ")"
                strOrderBy = "RelativeURL"
        End Select

        Select Case PagingFunc
            Case Paging.RegenPaging
                Call BindPaging()
            Case Paging.GotoFirstPage
                cmbPage.SelectedValue = "1"
            Case Paging.GotoPrevPage
                cmbPage.SelectedValue = CInt(cmbPage.SelectedValue) - 1
            Case Paging.GotoNextPage
                cmbPage.SelectedValue = CInt(cmbPage.SelectedValue) + 1
            Case Paging.GotoLastPage
                cmbPage.SelectedValue = lblTotalPages.Text
        End Select

        Call PageLinkUpdate()

        If pnlPaging.Visible Then
            Dim PageSize As Integer = Datagrid2.PageSize
            Dim StartRowCnt As Integer = (NZInt(cmbPage.SelectedValue, 0) - 1) * PageSize
            Dim strPagingClause As String
            Dim rs As System.Data.DataTable = Nothing

            If StartRowCnt > 0 Then
                strPagingClause = "__RowNo BETWEEN " & StartRowCnt + 1 & " AND " & NZInt(cmbPage.SelectedValue, 0) * PageSize
                strSQL = "SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY " & strOrderBy & ") AS __RowNo, " &
                         strFields & " FROM " & strFrom & IIf(Len(strWhere) > 0, " WHERE " & strWhere, "") & ") Res WHERE " _
                         & strPagingClause & " ORDER BY __RowNo"
            Else
                strSQL = "SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY " & strOrderBy & ") AS __RowNo, " &
                         strFields & " FROM " & strFrom & IIf(Len(strWhere) > 0, " WHERE " & strWhere, "") & ") Res WHERE __RowNo<=" _
                         & PageSize & " ORDER BY __RowNo"
            End If

            If ExecSQLDR(strSQL, rs, 240, False, "") > 0 Then
                For Each row In rs.Rows
                    Call AddResourceRow(NZStr(row("SecGroupID"), ""), CStr(row("RelativeURL")), NZStr(row("MenuName"), ""), NZStr(row("DeadLink"), ""), tbl)
                Next
            End If
        End If

        Datagrid2.DataSource = tbl
        Datagrid2.DataBind()
        HighlightRowOnHover(Datagrid2, True, 1)

    End Sub
    ''' <summary>
    ''' The folder icon is used when the URL's last three characters are "*.*". A DeadLink value
    ''' equal to "T", compared without regard to case, adds a bold "(dead)" tag.
    ''' </summary>
    Private Sub AddResourceRow(ByVal SecGroupID As String, ByVal RelURL As String, ByVal MenuName As String, ByVal DeadLink As String, ByRef tbl As DataTable)
        Dim suffix As String = "&GID=" & ViewState("SecGrpID") & "&VIEW=" & rbView.SelectedValue & "&PGN=" & cmbPage.SelectedValue & "&TK=" & Session("SecGrpTK")
        Dim row As DataRow
        row = tbl.NewRow
        If InStr(Microsoft.VisualBasic.Right(RelURL, 3), "*.*") > 0 Then
            row(0) = "<IMG SRC='../images/folder.gif'>" & HttpUtility.HtmlEncode(RelURL) & IIf(StrComp(DeadLink, "T", vbTextCompare) = 0, " <B>(dead)</B>", "")
        Else
            row(0) = "<IMG SRC='../images/fileaspx.gif'>" & HttpUtility.HtmlEncode(RelURL) & IIf(StrComp(DeadLink, "T", vbTextCompare) = 0, " <B>(dead)</B>", "")
        End If
        row(1) = HttpUtility.HtmlEncode(MenuName)
        ' For SecGroupID -1 the remove link is wrapped in a hidden span, so the Default entry
        ' shows only Edit. Every "&" in the URL is written as "?" so the URL stays one query
        ' value; Page_Load reverses this for R_URL.
        If Len(SecGroupID) > 0 Then
            row(2) = "<span" & IIf(NZInt(SecGroupID, 0) = -1, " style=""display:none""", "") & "><A HREF='SecGrpPermissions.aspx?R_URL=" & Replace(RelURL, "&", "?") & suffix & "' onclick='this.href=this.href+""&SM=""+document.getElementById(""hScrollMem"").value;'>Remove fr Group</A> " &
                "/ </span><A HREF='SecEditResGroup.aspx?BAK=R&RES=" & Replace(RelURL, "&", "?") & suffix & "' onclick='this.href=this.href+""&SM=""+document.getElementById(""hScrollMem"").value;'>Edit</A>"
        Else
            ' A URL not in the group is not added directly. The link opens SecEditResGroup with
            ' the URL and the return values.
            row(2) = "<A HREF='SecEditResGroup.aspx?BAK=R&RES=" & Replace(RelURL, "&", "?") & suffix & "' onclick='this.href=this.href+""&SM=""+document.getElementById(""hScrollMem"").value;'>Add to Group</A>"
        End If
        tbl.Rows.Add(row)
        row = Nothing
    End Sub
    ''' <summary>
    ''' Builds Datagrid2 for the user views. Both views sort by UserName and count LoginID, and they
    ''' differ only in the join below.
    ''' </summary>
    Private Sub GenUserGrid(Optional PagingFunc As Paging = Paging.RegenPaging)
        Dim tbl As New DataTable
        Dim row As DataRow
        Dim strSQL As String = ""

        AddColumn("Username", "", tbl)
        AddColumn("Display Name", "", tbl)
        AddColumn("Status", "", tbl)
        AddColumn("Cmd", "", tbl)

        row = tbl.NewRow
        row(0) = "SPANALL<IMG SRC='../images/plus.gif'><A HREF='SecEditUser.aspx?BAK=R&GID=" & ViewState("SecGrpID") & "&VIEW=" & rbView.SelectedValue & "'>Create New User</A>"
        tbl.Rows.Add(row)
        row = Nothing

        strKeyField = "tblSecLogins.LoginID"
        strOrderBy = "tblSecLogins.UserName"
        Select Case UCase(rbView.SelectedValue)
            Case "AU"   'Assign User
                strFields = "tblSecLogins.UserName, tblSecLogins.DispName, tblSecLogins.Status, tblSecLogins.LoginID, SGP.SecGroupID"
                ' For "AU", every login is left-joined to this group's membership, so non-members
                ' come back with a null SecGroupID and get an "Add to Group" link.
                strFrom = "tblSecLogins LEFT OUTER JOIN " &
                            "(SELECT LoginID, SecGroupID " &
                            "FROM tblSecGroupPersons WHERE SecGroupID=" & ViewState("SecGrpID") & _
                            ") SGP ON tblSecLogins.LoginID = SGP.LoginID"
            Case "GU"   'Group User
                strFields = "tblSecLogins.UserName, tblSecLogins.DispName, tblSecLogins.Status, tblSecLogins.LoginID, tblSecGroupPersons.SecGroupID"
                ' For "GU", the inner join and the WHERE clause keep only this group's members.
                strFrom = "tblSecGroupPersons INNER JOIN tblSecLogins ON tblSecGroupPersons.LoginID = tblSecLogins.LoginID"
                strWhere = "(SecGroupID=" & ViewState("SecGrpID") & ")"
        End Select

        Select Case PagingFunc
            Case Paging.RegenPaging
                Call BindPaging()
            Case Paging.GotoFirstPage
                cmbPage.SelectedValue = "1"
            Case Paging.GotoPrevPage
                cmbPage.SelectedValue = CInt(cmbPage.SelectedValue) - 1
            Case Paging.GotoNextPage
                cmbPage.SelectedValue = CInt(cmbPage.SelectedValue) + 1
            Case Paging.GotoLastPage
                cmbPage.SelectedValue = lblTotalPages.Text
        End Select

        Call PageLinkUpdate()

        If pnlPaging.Visible Then
            Dim PageSize As Integer = Datagrid2.PageSize
            Dim StartRowCnt As Integer = (NZInt(cmbPage.SelectedValue, 0) - 1) * PageSize
            Dim strPagingClause As String
            Dim rs As System.Data.DataTable = Nothing

            If StartRowCnt > 0 Then
                strPagingClause = "__RowNo BETWEEN " & StartRowCnt + 1 & " AND " & NZInt(cmbPage.SelectedValue, 0) * PageSize
                strSQL = "SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY " & strOrderBy & ") AS __RowNo, " &
                         strFields & " FROM " & strFrom & IIf(Len(strWhere) > 0, " WHERE " & strWhere, "") & ") Res WHERE " _
                         & strPagingClause & " ORDER BY __RowNo"
            Else
                strSQL = "SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY " & strOrderBy & ") AS __RowNo, " &
                         strFields & " FROM " & strFrom & IIf(Len(strWhere) > 0, " WHERE " & strWhere, "") & ") Res WHERE __RowNo<=" _
                         & PageSize & " ORDER BY __RowNo"
            End If

            If ExecSQLDR(strSQL, rs, 240, False, "") > 0 Then
                For Each row In rs.Rows
                    ' LoginID and UserName are converted with CInt and CStr, while the remaining
                    ' columns go through NZStr with "" as the fallback.
                    Call AddUserRow(NZStr(row("SecGroupID"), ""), CInt(row("LoginID")), CStr(row("UserName")), _
                                NZStr(row("DispName"), ""), NZStr(row("Status"), ""), tbl)
                Next
            End If
        End If

        Datagrid2.DataSource = tbl
        Datagrid2.DataBind()
        HighlightRowOnHover(Datagrid2, True, 1)
    End Sub
    ''' <summary>
    ''' Writes one user row. Username and display name are HTML-encoded, and the command links carry
    ''' the LoginID as R_LID or A_LID, which Page_Load checks as numeric before acting.
    ''' </summary>
    Private Sub AddUserRow(ByVal SecGroupID As String, ByVal LoginID As Integer, ByVal UserName As String, _
                ByVal DispName As String, ByVal Status As String, ByRef tbl As DataTable)
        Dim suffix As String = "&GID=" & ViewState("SecGrpID") & "&VIEW=" & rbView.SelectedValue & "&PGN=" & cmbPage.SelectedValue & "&TK=" & Session("SecGrpTK")
        Dim row As DataRow

        row = tbl.NewRow
        row(0) = HttpUtility.HtmlEncode(UserName)
        row(1) = HttpUtility.HtmlEncode(DispName)
        row(2) = Status
        If Len(SecGroupID) > 0 Then
            row(3) = "<A HREF='SecGrpPermissions.aspx?R_LID=" & LoginID & suffix & "' onclick='this.href=this.href+""&SM=""+document.getElementById(""hScrollMem"").value;'>Remove fr Group</A>" & _
                    " / <A HREF='SecEditUser.aspx?BAK=R&LID=" & LoginID & suffix & "' onclick='this.href=this.href+""&SM=""+document.getElementById(""hScrollMem"").value;'>Edit</A>"
        Else
            row(3) = "<A HREF='SecGrpPermissions.aspx?A_LID=" & LoginID & suffix & "' onclick='this.href=this.href+""&SM=""+document.getElementById(""hScrollMem"").value;'>Add to Group</A>" & _
                    " / <A HREF='SecEditUser.aspx?BAK=R&LID=" & LoginID & suffix & "' onclick='this.href=this.href+""&SM=""+document.getElementById(""hScrollMem"").value;'>Edit</A>"
        End If
        tbl.Rows.Add(row)
        row = Nothing
    End Sub
    Private Sub DataGrid1_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles DataGrid1.ItemDataBound
        Select Case e.Item.ItemType
            Case ListItemType.Header
                e.Item.Cells(1).Width = Unit.Pixel(40)
            Case ListItemType.Item, ListItemType.AlternatingItem
                ' The marker is the seven letters of "SPANALL", so Mid from position 8 keeps the
                ' rest of the cell's text.
                If InStr(e.Item.Cells(0).Text, "SPANALL") = 1 Then
                    e.Item.Cells(0).Text = Mid(e.Item.Cells(0).Text, 8)   'Remove SPANALL tag
                    e.Item.Cells(0).ColumnSpan = e.Item.Cells.Count 'Force column 1 to span
                    ' Each removal shifts the remaining cells left, so index 1 is removed Count-1
                    ' times. With 2 cells, one removal leaves just the spanning cell.
                    For i As Integer = 1 To e.Item.Cells.Count - 1  'Remove other cells
                        e.Item.Cells.RemoveAt(1)
                    Next
                End If
        End Select
    End Sub
    Private Sub Datagrid2_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles Datagrid2.ItemDataBound
        Select Case e.Item.ItemType
            Case ListItemType.Header
                ' The user views have four columns, so their widths are set on cells 2 and 3. The
                ' other views have three columns and set only the command cell.
                Select Case UCase(rbView.SelectedValue)
                    Case "AU", "GU"             'Assign User / Group User
                        e.Item.Cells(2).Width = Unit.Pixel(50)
                        e.Item.Cells(3).Width = Unit.Pixel(150)
                    Case "AP", "GP"             'Assign Page / Group Page
                        e.Item.Cells(2).Width = Unit.Pixel(150)
                    Case "AA", "GA"             'Assign Ability / Group Ability
                        e.Item.Cells(2).Width = Unit.Pixel(150)
                End Select
            Case ListItemType.Item, ListItemType.AlternatingItem
                If InStr(e.Item.Cells(0).Text, "SPANALL") = 1 Then
                    e.Item.Cells(0).Text = Mid(e.Item.Cells(0).Text, 8)   'Remove SPANALL tag
                    e.Item.Cells(0).ColumnSpan = e.Item.Cells.Count 'Force column 1 to span
                    For i As Integer = 1 To e.Item.Cells.Count - 1  'Remove other cells
                        e.Item.Cells.RemoveAt(1)
                    Next
                Else
                    ' Rows whose command cell contains "Remove" are already in the group and get
                    ' the DGSpecialRow style. The user grid's command cell is index 3; the others
                    ' use index 2.
                    Select Case UCase(rbView.SelectedValue)
                        Case "AU", "GU"             'Assign User / Group User
                            If InStr(e.Item.Cells(3).Text, "Remove") > 0 Then e.Item.CssClass = "DGSpecialRow"
                        Case "AP", "GP", "AA", "GA" 'Assign/Group Page, Assign/Group Ability
                            If InStr(e.Item.Cells(2).Text, "Remove") > 0 Then e.Item.CssClass = "DGSpecialRow"
                    End Select
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Counts the rows for the query parts set by the calling Gen*Grid and rebuilds cmbPage with
    ''' one entry per page. It also shows either the paging panel or the no-records label. Any error
    ''' jumps to PagingError and leaves the controls as they were.
    ''' </summary>
    Private Sub BindPaging()
        On Error GoTo PagingError

        Dim PageCnt, RowCnt, PageSize As Integer
        Dim Granularity As Integer = 1
        Dim strSQL As String = "SELECT Count(" & strKeyField & ") FROM " & strFrom & _
        IIf(Len(strWhere) > 0, " WHERE " & strWhere, "")
        RowCnt = NZInt(ExecSQLScalar(strSQL, 240, False, ""), 0)
        PageSize = Datagrid2.PageSize

        ' Integer division rounds up to whole pages. With PageSize 20, 41 rows give 40\20+1 = 3
        ' pages and 40 rows give 39\20+1 = 2 pages.
        PageCnt = (RowCnt - 1) \ PageSize + 1

        If RowCnt > 0 Then
            lblTotalPages.Text = PageCnt
            cmbPage.Items.Clear()
            ' Granularity is 1, so every page number is listed.
            For i As Integer = 1 To PageCnt Step Granularity
                cmbPage.Items.Add(New ListItem(CStr(i), CStr(i)))
            Next

            ' PGN from a command link is honoured only on first load, so a return from an action
            ' shows the same page. It is capped at the number of pages in case rows were removed.
            If IsNumeric(Request.QueryString("PGN")) And IsPostBack = False Then
                cmbPage.SelectedValue = Math.Min(CInt(Request.QueryString("PGN")), cmbPage.Items.Count)
            End If
            lblNoRecords.Visible = False
            pnlPaging.Visible = True
        Else
            lblNoRecords.Visible = True
            pnlPaging.Visible = False
        End If

        Exit Sub

PagingError:
    End Sub
    ''' <summary>
    ''' On page 1, First and Prev are disabled, and Next and Last are enabled only when there is
    ''' more than one page. On any other page, First and Prev are enabled, and Next and Last are
    ''' disabled only on the last page.
    ''' </summary>
    Private Sub PageLinkUpdate()
        If pnlPaging.Visible Then
            If CInt(cmbPage.SelectedValue) = 1 Then
                FirstPage.Enabled = False
                PrevPage.Enabled = False
                NextPage.Enabled = CInt(lblTotalPages.Text) > 1
                LastPage.Enabled = NextPage.Enabled
            Else
                FirstPage.Enabled = True
                PrevPage.Enabled = True
                NextPage.Enabled = Not (CInt(cmbPage.SelectedValue) = CInt(lblTotalPages.Text))
                LastPage.Enabled = NextPage.Enabled
            End If
        End If
    End Sub
    ''' <summary>
    ''' Every paging handler first resets the scroll position and then rebuilds the grid for the
    ''' current view, so the new page starts at the top.
    ''' </summary>
    Private Sub FirstPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        ResetScrollMem()
        Select Case UCase(rbView.SelectedValue)
            Case "AU", "GU"   'Assign User / Group User
                Call GenUserGrid(Paging.GotoFirstPage)
            Case "AP", "GP"   'Assign Page / Group Page
                Call GenResourceGrid(Paging.GotoFirstPage)
            Case "AA", "GA"   'Assign Ability / Group Ability
                Call GenModuleAbilityGrid(Paging.GotoFirstPage)
        End Select
    End Sub
    Private Sub PreviousPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrevPage.Click
        ResetScrollMem()
        Select Case UCase(rbView.SelectedValue)
            Case "AU", "GU"   'Assign User / Group User
                Call GenUserGrid(Paging.GotoPrevPage)
            Case "AP", "GP"   'Assign Page / Group Page
                Call GenResourceGrid(Paging.GotoPrevPage)
            Case "AA", "GA"   'Assign Ability / Group Ability
                Call GenModuleAbilityGrid(Paging.GotoPrevPage)
        End Select
    End Sub
    Private Sub NextPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextPage.Click
        ResetScrollMem()
        Select Case UCase(rbView.SelectedValue)
            Case "AU", "GU"   'Assign User / Group User
                Call GenUserGrid(Paging.GotoNextPage)
            Case "AP", "GP"   'Assign Page / Group Page
                Call GenResourceGrid(Paging.GotoNextPage)
            Case "AA", "GA"   'Assign Ability / Group Ability
                Call GenModuleAbilityGrid(Paging.GotoNextPage)
        End Select
    End Sub
    Private Sub LastPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LastPage.Click
        ResetScrollMem()
        Select Case UCase(rbView.SelectedValue)
            Case "AU", "GU"   'Assign User / Group User
                Call GenUserGrid(Paging.GotoLastPage)
            Case "AP", "GP"   'Assign Page / Group Page
                Call GenResourceGrid(Paging.GotoLastPage)
            Case "AA", "GA"   'Assign Ability / Group Ability
                Call GenModuleAbilityGrid(Paging.GotoLastPage)
        End Select
    End Sub
    ''' <summary>
    ''' Choosing a page from the list uses RegenGridOnly, which keeps the page list and the chosen
    ''' page rather than recounting.
    ''' </summary>
    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        ResetScrollMem()
        Select Case UCase(rbView.SelectedValue)
            Case "AU", "GU"   'Assign User / Group User
                Call GenUserGrid(Paging.RegenGridOnly)
            Case "AP", "GP"   'Assign Page / Group Page
                Call GenResourceGrid(Paging.RegenGridOnly)
            Case "AA", "GA"   'Assign Ability / Group Ability
                Call GenModuleAbilityGrid(Paging.RegenGridOnly)
        End Select
    End Sub
    ''' <summary>
    ''' Switching views recounts and rebuilds the detail grid. The group list was already rebuilt
    ''' for the new view in Page_Load.
    ''' </summary>
    Private Sub rbView_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbView.SelectedIndexChanged
        ResetScrollMem()
        Call GenSubGrid()
    End Sub

    ''' <summary>
    ''' Refresh rebuilds the detail grid with a fresh row count.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        Call ResetScrollMem()
        Call GenSubGrid()
    End Sub
End Class
