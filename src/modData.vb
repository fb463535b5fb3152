Imports System.Web.Caching
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Module modCacheHelper
	'Any file named like Cache_*.txt will be treated as a dependency file.
	'If the file is changed/removed, the cache will be invalidated.

	Friend Sub InvalidateAllCacheFileDependencies()
		' Errors are ignored, so a missing LogDir or a locked file just leaves that file
		' untouched.
		On Error Resume Next
		Dim diLogs As New IO.DirectoryInfo(LogDir)
		' Appending a line changes each marker file, which invalidates every cached item that
		' depends on it.
		For Each fiDep As IO.FileInfo In diLogs.GetFiles("Cache_*.txt")
			_CreateCacheDepFile(fiDep.FullName, "Invalidating All Cache")
		Next
	End Sub
	Friend Sub InvalidateCacheFileDependency(Category As String, Key As String)
		Dim strPath As String = LogDir & "\Cache_" & _CleanFileName(Category & "." & Key) & ".txt"
		_CreateCacheDepFile(strPath, "Invalidating Cache")
	End Sub
	Friend Sub InvalidateCacheFileDependencyGroup(Category As String)
		Dim diLogs As New IO.DirectoryInfo(LogDir)
		' This matches names built as Category.Key by the methods below, so every key of the
		' category is touched.
		For Each fiDep As IO.FileInfo In diLogs.EnumerateFiles("Cache_" & _CleanFileName(Category) & ".*.txt")
			_CreateCacheDepFile(fiDep.FullName, "Invalidating Cache")
		Next
	End Sub
	Friend Function GetCacheFileDependency(Category As String, Key As String, Optional LogData As String = "") As CacheDependency
		On Error GoTo L0
		Dim cdFile As CacheDependency = Nothing
		Dim strPath As String = LogDir & "\Cache_" & _CleanFileName(Category & "." & Key) & ".txt"

		' CacheDependency needs a file to watch, so a missing file is created by the write below.
		If Not IO.File.Exists(strPath) Then
			LogData = "Creating file" & vbNewLine & LogData
		End If

		If Len(LogData) > 0 Then
			_CreateCacheDepFile(strPath, LogData)
		End If
		' The marker file is written before the dependency is created, so this write does not
		' invalidate the new dependency itself. It does invalidate any earlier entries that depend
		' on the same file.
		cdFile = New CacheDependency(strPath)

		Return cdFile
L0:
		MainP.ModuleLog("Err " & Err.Number & " in GetCacheFileDependency: " & Err.Description & vbNewLine & "Filename: " & strPath, SeverityLvl.ErrorNotify, False, False)
		Return Nothing
	End Function

	Private Function _CleanFileName(filename As String) As String
		Dim strOut As String = filename
		' Invalid file name characters are dropped and the name is cut at 250 characters. Keys
		' that differ only in those characters, or only after the cut, share one marker file.
		strOut = String.Concat(strOut.Split(IO.Path.GetInvalidFileNameChars(), StringSplitOptions.RemoveEmptyEntries))
		If strOut.Length > 250 Then strOut = strOut.Substring(0, 250)
		Return strOut
	End Function

	Private Sub _CreateCacheDepFile(FullPath As String, LogData As String)
		On Error GoTo L0
		' AppendText creates the file if it does not exist.
		Dim TW As IO.TextWriter = IO.File.AppendText(FullPath)
		TW.Write(CStr(Now) & " -> " & LogData & vbNewLine)
		TW.Close()
L0:
		TW = Nothing
	End Sub
End Module

Friend Class DGPaging2
	Friend Enum Paging
		RegenPagingAndGrid = 0
		RegenPagingOnly = 1
		RegenGridOnly = 2
		GotoFirstPage = 3
		GotoPrevPage = 4
		GotoNextPage = 5
		GotoLastPage = 6
	End Enum

	Private PC As Panel
	Private Ctrl As Control
	Private CtrlType As ControlType
	Private lblNR As Label
	Private cmbPage As DropDownList
	Private FirstPage As LinkButton
	Private NextPage As LinkButton
	Private PrevPage As LinkButton
	Private LastPage As LinkButton
	Private lblTotalPages As Label
	Private lblResultCount As Label
	Private Enum ControlType
		Rpt = 1
		Dg = 2
	End Enum

	Friend Sub New()
	End Sub
	Friend Sub New(PanelControls As Panel, lblNoRecords As Label)
		Ctrl = Nothing
		PC = PanelControls
		lblNR = lblNoRecords
		' With no data control, GenGrid only maintains the paging controls.
		CtrlType = ControlType.Rpt 'Bypass Grid related things
		cmbPage = TryCast(PC.FindControl("cmbPage"), DropDownList)
		FirstPage = TryCast(PC.FindControl("FirstPage"), LinkButton)
		NextPage = TryCast(PC.FindControl("NextPage"), LinkButton)
		PrevPage = TryCast(PC.FindControl("PrevPage"), LinkButton)
		LastPage = TryCast(PC.FindControl("LastPage"), LinkButton)
		lblTotalPages = TryCast(PC.FindControl("lblTotalPages"), Label)
		If PC.FindControl("lblResultCount") IsNot Nothing Then lblResultCount = TryCast(PC.FindControl("lblResultCount"), Label)

		' A ddlPageSize control overrides the default, and a non-numeric value gives 0.
		If PC.FindControl("ddlPageSize") IsNot Nothing Then iPageSize = NZInt(DirectCast(PC.FindControl("ddlPageSize"), DropDownList).SelectedValue, 0) Else iPageSize = 20
		ChkInit()
	End Sub
	Friend Sub New(ByVal Repeater1 As System.Web.UI.WebControls.Repeater, PageSize As Integer, PanelControls As Panel, lblNoRecords As Label)
		Ctrl = Repeater1
		PC = PanelControls
		lblNR = lblNoRecords
		CtrlType = ControlType.Rpt
		cmbPage = TryCast(PC.FindControl("cmbPage"), DropDownList)
		FirstPage = TryCast(PC.FindControl("FirstPage"), LinkButton)
		NextPage = TryCast(PC.FindControl("NextPage"), LinkButton)
		PrevPage = TryCast(PC.FindControl("PrevPage"), LinkButton)
		LastPage = TryCast(PC.FindControl("LastPage"), LinkButton)
		lblTotalPages = TryCast(PC.FindControl("lblTotalPages"), Label)
		If PC.FindControl("lblResultCount") IsNot Nothing Then lblResultCount = TryCast(PC.FindControl("lblResultCount"), Label)
		If PC.FindControl("ddlPageSize") IsNot Nothing Then iPageSize = NZInt(DirectCast(PC.FindControl("ddlPageSize"), DropDownList).SelectedValue, 0) Else iPageSize = PageSize
		ChkInit()
	End Sub
	Friend Sub New(DataGrid1 As DataGrid, PanelControls As Panel, lblNoRecords As Label)
		Ctrl = DataGrid1
		PC = PanelControls
		lblNR = lblNoRecords
		CtrlType = ControlType.Dg
		cmbPage = TryCast(PC.FindControl("cmbPage"), DropDownList)
		FirstPage = TryCast(PC.FindControl("FirstPage"), LinkButton)
		NextPage = TryCast(PC.FindControl("NextPage"), LinkButton)
		PrevPage = TryCast(PC.FindControl("PrevPage"), LinkButton)
		LastPage = TryCast(PC.FindControl("LastPage"), LinkButton)
		lblTotalPages = TryCast(PC.FindControl("lblTotalPages"), Label)
		If PC.FindControl("lblResultCount") IsNot Nothing Then lblResultCount = TryCast(PC.FindControl("lblResultCount"), Label)
		If PC.FindControl("ddlPageSize") IsNot Nothing Then iPageSize = NZInt(DirectCast(PC.FindControl("ddlPageSize"), DropDownList).SelectedValue, 0) Else iPageSize = DataGrid1.PageSize
		ChkInit()
	End Sub
	Private Sub ChkInit()
		If lblNR Is Nothing Then lblNR = New Label
		If cmbPage Is Nothing Then cmbPage = New DropDownList
		If FirstPage Is Nothing Then FirstPage = New LinkButton
		If NextPage Is Nothing Then NextPage = New LinkButton
		If PrevPage Is Nothing Then PrevPage = New LinkButton
		If LastPage Is Nothing Then LastPage = New LinkButton
		If lblTotalPages Is Nothing Then lblTotalPages = New Label
	End Sub
	Friend Sub GenGrid(Optional PagingFunc As Paging = Paging.RegenPagingAndGrid, Optional bShowGridHeaderWhenNoData As Boolean = False, Optional gotoPage As Integer = -1)
		On Error GoTo L0
		Select Case PagingFunc
			Case Paging.RegenPagingOnly
				BindPaging()
				' The page list is rebuilt first, so the requested page must be one of the new
				' items. Otherwise the error is logged and the bind is skipped.
				If gotoPage > 0 Then cmbPage.SelectedValue = CStr(gotoPage)
			Case Paging.RegenPagingAndGrid
				BindPaging()
				If gotoPage > 0 Then cmbPage.SelectedValue = CStr(gotoPage)
			Case Paging.GotoFirstPage
				cmbPage.SelectedValue = "1"
			Case Paging.GotoPrevPage
				' At the ends the link is blocked on the client by PageLinkUpdate, so this step
				' does not run from page 1 or the last page.
				cmbPage.SelectedValue = NZStr(NZInt(cmbPage.SelectedValue, 0) - 1, "")
			Case Paging.GotoNextPage
				cmbPage.SelectedValue = NZStr(NZInt(cmbPage.SelectedValue, 0) + 1, "")
			Case Paging.GotoLastPage
				' The value comes from lblTotalPages as set by BindPaging.
				cmbPage.SelectedValue = lblTotalPages.Text
		End Select

		' The link states are refreshed after the selection changes so they match the new page.
		PageLinkUpdate(False)

		' With no records the list is empty and SelectedValue is empty, so nothing is bound unless
		' bShowGridHeaderWhenNoData is set.
		If PagingFunc <> Paging.RegenPagingOnly And ((Len(cmbPage.SelectedValue) > 0 And IsNumeric(cmbPage.SelectedValue)) Or bShowGridHeaderWhenNoData) Then
			If Ctrl IsNot Nothing Then
				Select Case CtrlType
					Case ControlType.Rpt
						DirectCast(Ctrl, Repeater).DataSource = GetPagingDT()
					Case ControlType.Dg
						DirectCast(Ctrl, DataGrid).DataSource = GetPagingDT()
				End Select
				Ctrl.DataBind()
			End If
		End If
		Exit Sub
L0:
		MainP.ModuleLog("DGPaging2 GenGrid Error: " & Err.Number & "/" & Err.Description, SeverityLvl.ErrorNotify, False, False)
	End Sub

	Friend Function GetPagingDT() As DataTable
		Dim dt As DataTable = GetPagingDT(NZInt(cmbPage.SelectedValue, 0), iPageSize)
		Return dt
	End Function

	Friend Function GetPagingDT(PageNo As Integer, PageSize As Integer) As DataTable
		On Error GoTo L0
		Dim dt As DataTable
		Dim strSQL As String = GetPagingSQL(PageNo, PageSize)
		dt = Nothing
		ExecSQLDR(strSQL, dt, 240, False, "")
		Return dt
L0:
		MainP.ModuleLog("DGPaging2 GetPagingDT Error: " & Err.Number & "/" & Err.Description, SeverityLvl.ErrorNotify, False, False)
		Return dt
	End Function

	Friend Function GetPagingTotalRecordsCount() As Integer
		On Error GoTo L0
		Dim strSQL As String = GetPagingTotalRecordsCountSQL()
		' If the count fails it returns 0, which BindPaging shows as no records.
		Return NZInt(ExecSQLScalar(strSQL, 240, False, ""), 0)
L0:
		MainP.ModuleLog("DGPaging2 GetPagingTotalRecordsCount Error: " & Err.Number & "/" & Err.Description, SeverityLvl.ErrorNotify, False, False)
		Return 0
	End Function
	''' <summary>
	''' Callers fill these before GenGrid. The text is placed into the SQL as given.
	''' </summary>
	Public strFields, strFrom, strKeyField, strWhere, strOrderBy, strPagingCnt, strOriAlias, strExtFields, strGroupBy As String
	Public strExtJoin, strExtWhere, strExtOrderBy As String
	Public bDisinctResultCount As Boolean
	Public iPageSize As Integer

	Friend Function GetPagingTotalRecordsCountSQL() As String
		' The count SQL is built once and kept in strPagingCnt, so later changes to strWhere or
		' strFrom only take effect after strPagingCnt is cleared.
		If Len(strPagingCnt) = 0 Then
			strPagingCnt =
			"SELECT Count(" & CStr(IIf(bDisinctResultCount, "DISTINCT ", "")) & strKeyField & ") " & _
			"FROM " & strFrom & CStr(IIf(Len(strWhere) > 0, " WHERE " & strWhere, ""))
		End If
		Return strPagingCnt
	End Function

	Friend Function GetPagingSQL() As String
		Dim strSQL As String = GetPagingSQL(NZInt(cmbPage.SelectedValue, 0), iPageSize)
		Return strSQL
	End Function

	Friend Function GetPagingSQL(PageNo As Integer, PageSize As Integer) As String
		' ROW_NUMBER needs an ordering, so it falls back to the key field.
		If Len(strOrderBy) = 0 Then strOrderBy = strKeyField
		Dim strSQL, strCoreSQL, strWhereRange As String
		' Page 1, or any page number below 1, takes the first PageSize rows by __RowNo. Later
		' pages take a closed range, e.g. page 3 at size 20 gives __RowNo BETWEEN 41 AND 60.
		If (PageNo - 1) * PageSize > 0 Then
			strWhereRange = "__RowNo BETWEEN " & CStr((PageNo - 1) * PageSize + 1) & " AND " & CStr(PageNo * PageSize)
			strCoreSQL = "SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY " & strOrderBy & ") AS __RowNo, " & strFields & " FROM " & strFrom & CStr(IIf(Len(strWhere) > 0, " WHERE " & strWhere, "")) & CStr(IIf(Len(strGroupBy) > 0, " GROUP BY " & strGroupBy, "")) & ") Res WHERE " & strWhereRange & " ORDER BY __RowNo"
		Else
			strCoreSQL = "SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY " & strOrderBy & ") AS __RowNo, " & strFields & " FROM " & strFrom & CStr(IIf(Len(strWhere) > 0, " WHERE " & strWhere, "")) & CStr(IIf(Len(strGroupBy) > 0, " GROUP BY " & strGroupBy, "")) & ") Res WHERE __RowNo<=" & CStr(PageSize) & " ORDER BY __RowNo"
		End If

		' The outer query wraps only the current page's rows. Without strExtOrderBy it has no
		' ORDER BY of its own.
		If Len(strOriAlias) > 0 And Len(strExtJoin) > 0 Then
			strSQL = "SELECT " & strOriAlias & ".*" & CStr(IIf(Len(strExtFields) > 0, ", " & strExtFields, "")) & " FROM (" & strCoreSQL & ") " & strOriAlias & " " & strExtJoin & CStr(IIf(Len(strExtWhere) > 0, " WHERE " & strExtWhere, "")) & CStr(IIf(Len(strExtOrderBy) > 0, " ORDER BY " & strExtOrderBy, ""))
		Else
			strSQL = strCoreSQL
		End If
		Return strSQL
	End Function
	''' <summary>
	''' This returns the same query without paging.
	''' </summary>
	Friend Function GetAllDataSQL() As String
		If Len(strOrderBy) = 0 Then strOrderBy = strKeyField
		Dim strSQL As String = "SELECT " & strFields & " FROM " & strFrom & CStr(IIf(Len(strWhere) > 0, " WHERE " & strWhere, "")) & CStr(IIf(Len(strGroupBy) > 0, " GROUP BY " & strGroupBy, "")) & " ORDER BY " & strOrderBy
		If Len(strOriAlias) > 0 And Len(strExtJoin) > 0 Then
			strSQL = "SELECT " & strOriAlias & ".*" & CStr(IIf(Len(strExtFields) > 0, ", " & strExtFields, "")) & " FROM (" & strSQL & ") " & strOriAlias & " " & strExtJoin & CStr(IIf(Len(strExtWhere) > 0, " WHERE " & strExtWhere, "")) & CStr(IIf(Len(strExtOrderBy) > 0, " ORDER BY " & strExtOrderBy, ""))
		End If
		Return strSQL
	End Function

	Private Sub BindPaging()
		On Error GoTo L0
		Dim resultCount, numberOfPages, iPageNo As Integer
		resultCount = GetPagingTotalRecordsCount()
		If lblResultCount IsNot Nothing Then lblResultCount.Text = CStr(resultCount)
		' This rounds up, e.g. 45 records at size 20 gives 44 \ 20 + 1 = 3 pages. If iPageSize is
		' 0, the division raises, the error is logged and the panel is hidden.
		numberOfPages = (resultCount - 1) \ iPageSize + 1

		If resultCount > 0 Then
			lblNR.Text = ""
			lblNR.Visible = False
			lblTotalPages.Text = CStr(numberOfPages)

			cmbPage.Items.Clear()
			For iPageNo = 1 To numberOfPages
				cmbPage.Items.Add(New ListItem(CStr(iPageNo), CStr(iPageNo)))
			Next
			PC.Visible = True
		Else
			' Don't show paging panel, and show lblNoRecords if there's something there.
			If Len(lblNR.Text) <= 0 Then lblNR.Text = "No records found.<br />"
			lblNR.Visible = True
			PC.Visible = False
		End If
		Exit Sub
L0:
		MainP.ModuleLog("DGPaging2 BindPaging Error: " & Err.Number & "/" & Err.Description, SeverityLvl.ErrorNotify, False, False)
		PC.Visible = False
	End Sub

	Friend Sub PageLinkUpdate(Optional ByVal DisablePaging As Boolean = False)
		'Enable/Disable paging
		If cmbPage.Items.Count > 0 And Not DisablePaging Then
			cmbPage.Enabled = True
			If NZInt(cmbPage.SelectedValue, 0) = 1 Then
				'First Page
				FirstPage.CssClass = "PagingDisabled"
				PrevPage.CssClass = "PagingDisabled"
				' Returning false cancels the link's postback on the client. Removing the
				' attribute restores it.
				FirstPage.Attributes.Add("OnClick", "return false")
				PrevPage.Attributes.Add("OnClick", "return false")
				If NZInt(lblTotalPages.Text, 0) > 1 Then
					'Not only one page
					NextPage.CssClass = "PagingEnabled"
					LastPage.CssClass = "PagingEnabled"
					NextPage.Attributes.Remove("OnClick")
					LastPage.Attributes.Remove("OnClick")
				Else
					'Only one page
					NextPage.CssClass = "PagingDisabled"
					LastPage.CssClass = "PagingDisabled"
					NextPage.Attributes.Add("OnClick", "return false")
					LastPage.Attributes.Add("OnClick", "return false")
				End If
			Else
				FirstPage.CssClass = "PagingEnabled"
				PrevPage.CssClass = "PagingEnabled"
				FirstPage.Attributes.Remove("OnClick")
				PrevPage.Attributes.Remove("OnClick")
				If NZInt(cmbPage.SelectedValue, 0) <> NZInt(lblTotalPages.Text, 0) Then
					'Not last page
					NextPage.CssClass = "PagingEnabled"
					LastPage.CssClass = "PagingEnabled"
					NextPage.Attributes.Remove("OnClick")
					LastPage.Attributes.Remove("OnClick")
				Else
					'Last page
					NextPage.CssClass = "PagingDisabled"
					LastPage.CssClass = "PagingDisabled"
					NextPage.Attributes.Add("OnClick", "return false")
					LastPage.Attributes.Add("OnClick", "return false")
				End If
			End If
		Else
			cmbPage.Enabled = False
			FirstPage.CssClass = "PagingDisabled"
			PrevPage.CssClass = "PagingDisabled"
			FirstPage.Attributes.Add("OnClick", "return false")
			PrevPage.Attributes.Add("OnClick", "return false")
			NextPage.CssClass = "PagingDisabled"
			LastPage.CssClass = "PagingDisabled"
			NextPage.Attributes.Add("OnClick", "return false")
			LastPage.Attributes.Add("OnClick", "return false")
		End If
	End Sub

End Class
