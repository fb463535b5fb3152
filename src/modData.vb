Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Globalization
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
		Return GetPagingDT(NZInt(cmbPage.SelectedValue, 0), iPageSize)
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
		Return GetPagingSQL(NZInt(cmbPage.SelectedValue, 0), iPageSize)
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
		Dim strSQL As String = "SELECT " & strFields & " FROM " & strFrom & CStr(IIf(Len(strWhere) > 0, " WHERE " & strWhere, "")) & CStr(IIf(Len(strGroupBy) > 0, " GROUP BY " & strGroupBy, ""))
		' A derived table takes no ORDER BY of its own, so the inner query is ordered only when it stands alone.
		If Len(strOriAlias) > 0 And Len(strExtJoin) > 0 Then
			strSQL = "SELECT " & strOriAlias & ".*" & CStr(IIf(Len(strExtFields) > 0, ", " & strExtFields, "")) & " FROM (" & strSQL & ") " & strOriAlias & " " & strExtJoin & CStr(IIf(Len(strExtWhere) > 0, " WHERE " & strExtWhere, "")) & CStr(IIf(Len(strExtOrderBy) > 0, " ORDER BY " & strExtOrderBy, ""))
		Else
			strSQL &= " ORDER BY " & strOrderBy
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
			cmbPage.Items.Clear()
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

Module modData

    'Change your DB connection string if your connection is different
    Friend ConnStr As String = System.Configuration.ConfigurationManager.ConnectionStrings("BizSense").ConnectionString

    ''' <summary>
    ''' Specifies the DB datatype of the parameter to be created, for STRUCTURED QUERIES
    ''' </summary>
    ''' <remarks>Datatypes available are:<br />
    ''' DBString - Standard string type for ASCII<br />
    ''' DBStringN - Native/Unicode string type for Unicode<br />
    ''' DBDate - Date datatype (will remove time)<br />
    ''' DBDateTime - Datetime datatype including time<br /> 
    ''' DBNumeric - Numeric datatype<br />
    ''' DBFunction - A function, not a quoted value, not for PREPARED STATEMENTS<br />
    ''' DBBit - Single bit datatype<br /> 
    ''' DBGuid - Unique Identifier (GUID) datatype<br /> 
    ''' </remarks>
    Friend Enum DBType
        DBString = 1
        DBStringN = 2
        DBDate = 3
        DBDateTime = 4
        DBShortDateTime = 5
        DBNumeric = 6
        DBFunction = 7
        DBBit = 8
        DBGuid = 9
    End Enum


#Region "DDL Population"
    ''' <summary>
    ''' Call PG_PopulateListItems in Page Load to try to populate any DDL that has attribute upd_sql with the Selected Value, to be called only on Not Page.IsPostBack (DDLs need to be populated only once)<br />
    ''' </summary>
    Friend Sub PG_PopulateListItems(ByRef CtrlColl As ControlCollection)
        Dim pWC As WebControls.ListControl
        Dim pRCB As Telerik.Web.UI.RadComboBox
        For Each Ctl As Control In CtrlColl
            pWC = TryCast(Ctl, WebControls.ListControl)
            If pWC IsNot Nothing Then
                PG_TryPopulateList(pWC)
            Else
                pRCB = TryCast(Ctl, Telerik.Web.UI.RadComboBox)
                If pRCB IsNot Nothing Then
                    PG_TryPopulateList(pRCB)
                End If
            End If
            If Ctl.HasControls() Then PG_PopulateListItems(Ctl.Controls)
        Next
    End Sub
    Friend Sub PG_TryPopulateList(ByRef ListCtrl As WebControls.ListControl)
        'sel_sql attribute will have a complete SELECT SQL with sanitized columns up to MSSQL 2000 (including):<br />
        'AttributeSELECT statement either: SELECT [DataValueField], [DataTextField] FROM [LookUpTable] ORDER BY [Text]<br />
        'OR: SELECT [DataTextField] FROM [LookUpTable] ORDER BY [Text]<br />
        'if DataValueField then it MUST be 1st and DataTextField must be 2nd column<br />
        'only one column for data value and for text to avoid issues<br />
        Dim SelectSQL As String = ListCtrl.Attributes("sel_sql")
        If SelectSQL Is Nothing Then Exit Sub
        SelectSQL = modData.CheckSanitizeSelectSQL(SelectSQL)
        If Len(SelectSQL) <= 0 Then Exit Sub
        _PopulateListItems(ListCtrl, SelectSQL)
    End Sub
    Friend Sub PG_TryPopulateList(ByRef RadCB As Telerik.Web.UI.RadComboBox)
        'sel_sql attribute will have a complete SELECT SQL with sanitized columns up to MSSQL 2000 (including):<br />
        'AttributeSELECT statement either: SELECT [DataValueField], [DataTextField] FROM [LookUpTable] ORDER BY [Text]<br />
        'OR: SELECT [DataTextField] FROM [LookUpTable] ORDER BY [Text]<br />
        'if DataValueField then it MUST be 1st and DataTextField must be 2nd column<br />
        'only one column for data value and for text to avoid issues<br />
        Dim SelectSQL As String = RadCB.Attributes("sel_sql")
        If SelectSQL Is Nothing Then Exit Sub
        SelectSQL = modData.CheckSanitizeSelectSQL(SelectSQL)
        If Len(SelectSQL) <= 0 Then Exit Sub
        _PopulateListItems(RadCB, SelectSQL)
    End Sub
    Private Sub _PopulateListItems(ByRef ListCtrl As WebControls.ListControl, ByVal SelectSQL As String)
        Dim DT As Data.DataTable = Nothing
        Dim DR As Data.DataRow, ei As Exception
        Dim DataValOrdInd As Integer, DataTextOrdInd As Integer
        Dim eValOrd As Exception, eTxtOrd As Exception
        Dim TempDR As Data.DataRow, eAL As Exception
        If ExecSQLDR(SelectSQL, DT) > 0 Then
            If DT.Columns.Count = 1 Then
                For Each DR In DT.Rows
                    Try
                        ListCtrl.Items.Add(New WebControls.ListItem(NZStr(DR(0))))
                    Catch ei
                    End Try
                Next
            ElseIf DT.Columns.Count > 1 Then
                Try
                    DataValOrdInd = DT.Columns(ListCtrl.DataValueField).Ordinal
                Catch eValOrd
                    DataValOrdInd = 0
                End Try
                Try
                    DataTextOrdInd = DT.Columns(ListCtrl.DataTextField).Ordinal
                Catch eTxtOrd
                    DataTextOrdInd = 1
                End Try
                For Each TempDR In DT.Rows
                    'TempDR each row of data in DT
                    Try
                        ListCtrl.Items.Add(New WebControls.ListItem(NZStr(TempDR(DataTextOrdInd)), NZStr(TempDR(DataValOrdInd))))
                    Catch eAL
                    End Try
                Next
            End If
        End If
    End Sub
    Private Sub _PopulateListItems(ByRef RadCB As Telerik.Web.UI.RadComboBox, ByVal SelectSQL As String)
        Dim DT As Data.DataTable = Nothing
        Dim DR As Data.DataRow, ei As Exception
        Dim DataValOrdInd As Integer, DataTextOrdInd As Integer
        Dim eValOrd As Exception, eTxtOrd As Exception
        Dim TempDR As Data.DataRow, eAL As Exception
        If ExecSQLDR(SelectSQL, DT) > 0 Then
            If DT.Columns.Count = 1 Then
                For Each DR In DT.Rows
                    Try
                        RadCB.Items.Add(New Telerik.Web.UI.RadComboBoxItem(NZStr(DR(0))))
                    Catch ei
                    End Try
                Next
            ElseIf DT.Columns.Count > 1 Then
                Try
                    DataValOrdInd = DT.Columns(RadCB.DataValueField).Ordinal
                Catch eValOrd
                    DataValOrdInd = 0
                End Try
                Try
                    DataTextOrdInd = DT.Columns(RadCB.DataTextField).Ordinal
                Catch eTxtOrd
                    DataTextOrdInd = 1
                End Try
                For Each TempDR In DT.Rows
                    'TempDR each row of data in DT
                    Try
                        RadCB.Items.Add(New Telerik.Web.UI.RadComboBoxItem(NZStr(TempDR(DataTextOrdInd)), NZStr(TempDR(DataValOrdInd))))
                    Catch eAL
                    End Try
                Next
            End If
        End If
    End Sub
    ''' <summary>
    ''' Call PG_TryAssignListItems in Page_PreRender or OnPreRender to assign all ListControl with attribute sel_tryval with the Selected Value, to be called AFTER DDL list has been refreshed<br />
    ''' </summary>
    Friend Sub PG_TryAssignListItems(ByRef CtrlColl As ControlCollection)
        Dim pWC As WebControls.ListControl
        Dim pRCB As Telerik.Web.UI.RadComboBox
        For Each Ctl As Control In CtrlColl
            pWC = TryCast(Ctl, WebControls.ListControl)
            If pWC IsNot Nothing Then
                PG_TryAssignList(pWC)
            Else
                pRCB = TryCast(Ctl, Telerik.Web.UI.RadComboBox)
                If pRCB IsNot Nothing Then
                    PG_TryAssignList(pRCB)
                End If
            End If
            If Ctl.HasControls() Then PG_TryAssignListItems(Ctl.Controls)
        Next
    End Sub
    Friend Sub PG_TryAssignList(ByRef ListCtrl As WebControls.ListControl)
        Dim SelectVal As String = ListCtrl.Attributes("sel_tryval")
        If SelectVal Is Nothing Then Exit Sub
        ListCtrl.ClearSelection()
        AssignDDL(SelectVal, ListCtrl)
    End Sub

    Friend Sub PG_TryAssignList(ByRef RadCB As Telerik.Web.UI.RadComboBox)
        Dim SelectVal As String = RadCB.Attributes("sel_tryval")
        If SelectVal Is Nothing Then Exit Sub
        Dim FoundInd As Integer = RadCB.FindItemIndexByValue(SelectVal)
        If FoundInd >= 0 Then
            RadCB.SelectedIndex = FoundInd
        Else
            FoundInd = RadCB.FindItemIndexByText(SelectVal)
            If FoundInd >= 0 Then RadCB.SelectedIndex = FoundInd
        End If
    End Sub

#End Region

#Region "Select"
    ''' <summary>
    ''' Call PG_GetSelectDataTable to obtain Select DataTable from a set of ControlCollection, to be called manually by user's code<br />
    ''' Otherwise for oneself code, call PG_GetSelectSQL or PG_GetSelectPartSQL for better efficiency<br />
    ''' Field attribute is sel_fld ; Alias attribute is sel_alias ; sel_grp attribute should specify the GROUP<br />
    ''' Format = Standard (sel_alias is null) then "[field]", else "[field] AS [sel_alias]"<br />
    ''' feature is only available in MSSQL 2005 and above<br />
    ''' </summary>
    Friend Function PG_GetSelectDataTable(ByRef CtrlColl As ControlCollection, ByVal sel_grp As String, ByVal FromSQL As String, ByVal WhereSQL As String, Optional AdditionalSelectFields As String = "") As DataTable
        Dim DT As Data.DataTable = Nothing
        Dim SelectSQL As String = PG_GetSelectSQL(CtrlColl, sel_grp, FromSQL, WhereSQL, AdditionalSelectFields)
        ExecSQLDR(SelectSQL, DT)
        Return DT
    End Function
    ''' <summary>
    ''' Call PG_GetSelectSQL to obtain whole SelectSQL from a set of ControlCollection<br />
    ''' Otherwise for oneself code, call PG_GetSelectPartSQL for better efficiency<br />
    ''' Field attribute is sel_fld ; Alias attribute is sel_alias ; sel_grp attribute should specify the GROUP<br />
    ''' Format = Standard (sel_alias is null) then "[field]", else "[field] AS [sel_alias]"<br />
    ''' feature is only available in MSSQL 2005 and above<br />
    ''' </summary>
    Friend Function PG_GetSelectSQL(ByRef CtrlColl As ControlCollection, ByVal sel_grp As String, ByVal FromSQL As String, ByVal WhereSQL As String, Optional AdditionalSelectFields As String = "") As String
        Dim OutputSelectSQL As String = String.Empty
        Dim SelectPartSQL As String = String.Empty
        PG_GetSelectPartSQL(CtrlColl, sel_grp, SelectPartSQL)
        If Len(AdditionalSelectFields) > 0 Then SelectPartSQL &= IIf(Len(SelectPartSQL) > 0, ",", "") & AdditionalSelectFields
        If Len(SelectPartSQL) > 0 Then
            OutputSelectSQL = "SELECT " & SelectPartSQL & " FROM " & FromSQL & " WHERE " & WhereSQL
        End If
        Return OutputSelectSQL
    End Function
    ''' <summary>
    ''' Call PG_GetSelectPartSQL to obtain part of SelectSQL from a set of ControlCollection<br />
    ''' Field attribute is sel_fld ; Alias attribute is sel_alias ; sel_grp attribute should specify the GROUP<br />
    ''' Format = Standard (sel_alias is null) then "[field]", else "[field] AS [sel_alias]"<br />
    ''' feature is only available in MSSQL 2005 and above<br />
    ''' </summary>
    Friend Sub PG_GetSelectPartSQL(ByRef CtrlColl As ControlCollection, ByVal sel_grp As String, ByRef SelectPartSQL As String)
        If SelectPartSQL Is Nothing Then SelectPartSQL = ""
        Dim WC As WebControls.WebControl, ctrl As Control, GrpStr As String, FldStr As String, AliasStr As String
        For Each ctrl In CtrlColl
            WC = TryCast(ctrl, WebControls.WebControl)
            If WC IsNot Nothing Then
                GrpStr = NZStr(WC.Attributes("sel_grp"))
                FldStr = WC.Attributes("sel_fld")
                If FldStr IsNot Nothing And StrComp(GrpStr, sel_grp, vbTextCompare) = 0 Then
                    FldStr = CheckSanitizeField(FldStr, True)
                    If Len(FldStr) > 2 AndAlso InStr(SelectPartSQL, FldStr, vbTextCompare) <= 0 Then
                        AliasStr = CheckSanitizeField(WC.Attributes("sel_alias"))
                        If Len(AliasStr) > 0 Then AliasStr = " AS " & AliasStr
                        If Len(SelectPartSQL) > 0 Then
                            SelectPartSQL &= ("," & FldStr) & AliasStr
                        Else
                            SelectPartSQL = FldStr & AliasStr
                        End If
                    End If
                End If
            End If
            If ctrl.HasControls() Then PG_GetSelectPartSQL(ctrl.Controls, sel_grp, SelectPartSQL)
        Next
    End Sub
#End Region

#Region "Upsert"
    ''' <summary>
    ''' Call PG_GetUpsertPartSQL to get INSERT INTO SQL then Inserts if there is no data, and will UPDATE if data exist<br />
    ''' Field attribute is upd_fld ; upd_grp attribute specifies the group of controls to save ; upd_dbtype attribute specified DB type
    ''' </summary>
    ''' <param name="TryUpdateFirstThenInsert">Depending on probability, if UPDATE is expected to take place mostly then use TryUpdateFirstThenInsert = True else if INSERT is expected mostly then set to False. If unsure, use TryUpdateFirstThenInsert = True.</param>
    ''' <param name="AddnUpdateSetStatements">Additional Update SET statements</param>
    ''' <param name="AddnInsertFieldPartSQL">Additional Insert Field SQL</param>
    ''' <param name="AddnInsertValuePartSQL">Additional Insert Value SQL</param>
    Friend Function PG_GetUpsertPartSQL(ByRef CtrlColl As ControlCollection, ByVal upd_grp As String, ByVal TableName As String, ByVal WhereSQL As String, ByVal TryUpdateFirstThenInsert As Boolean, Optional ByVal AddnUpdateSetStatements As String = "", Optional ByVal AddnInsertFieldPartSQL As String = "", Optional ByVal AddnInsertValuePartSQL As String = "") As String
        Dim OutputUpsertSQL As String = String.Empty
        Dim UpdatePartSQL As String = String.Empty
        Dim InsertSQL As String = String.Empty, UpdateSQL As String = String.Empty
        PG_GetUpsertPartSQL(CtrlColl, upd_grp, AddnInsertFieldPartSQL, AddnInsertValuePartSQL, UpdatePartSQL)
        If Len(AddnInsertFieldPartSQL) > 0 And Len(AddnInsertValuePartSQL) > 0 And Len(UpdatePartSQL) > 0 Then
            InsertSQL = "INSERT INTO " & TableName & " (" & AddnInsertFieldPartSQL & ") VALUES (" & AddnInsertValuePartSQL & ")"
            If Len(AddnUpdateSetStatements) > 0 Then
                'If additional update statements exist then append after UpdatePartSQL
                UpdatePartSQL &= (IIf(Len(UpdatePartSQL) > 0, ",", "") & AddnUpdateSetStatements)
            End If
            UpdateSQL = "UPDATE " & TableName & " SET " & UpdatePartSQL & " WHERE " & WhereSQL
            If TryUpdateFirstThenInsert Then
                'Try UPDATE first then INSERT - mainly UPDATE expected
                OutputUpsertSQL = UpdateSQL & " IF @@ROWCOUNT=0 " & InsertSQL & ";"
            Else
                'Mainly TryInsertFirstThenUpdate - mainly INSERT expected, (therefore TryInsertFirstThenUpdate)
                OutputUpsertSQL = "BEGIN TRY " & InsertSQL & " END TRY BEGIN CATCH END CATCH IF @@ROWCOUNT=0 " & UpdateSQL & ";"
            End If
        End If
        Return OutputUpsertSQL
    End Function
    ''' <summary>
    ''' Call PG_GetInsertSQL to get full valid INSERT INTO SQL<br />
    ''' Field attribute is upd_fld ; upd_grp attribute specifies the group of controls to save ; upd_dbtype attribute specified DB type
    ''' </summary>
    ''' <param name="AdditionalFieldPartSQL">Additional Insert Field SQL</param>
    ''' <param name="AdditionalValuePartSQL">Additional Insert Value SQL</param>
    Friend Function PG_GetInsertSQL(ByRef CtrlColl As ControlCollection, ByVal upd_grp As String, ByVal TableName As String, Optional AdditionalFieldPartSQL As String = "", Optional AdditionalValuePartSQL As String = "") As String
        Dim OutputInsertSQL As String = String.Empty
        PG_GetInsertPartSQL(CtrlColl, upd_grp, AdditionalFieldPartSQL, AdditionalValuePartSQL)
        If Len(AdditionalFieldPartSQL) > 0 Then
            OutputInsertSQL = "INSERT INTO " & TableName & " (" & AdditionalFieldPartSQL & ") VALUES (" & AdditionalValuePartSQL & ")"
        End If
        Return OutputInsertSQL
    End Function
    ''' <summary>
    ''' Call PG_GetUpdateSQL to get full valid UPDATE SQL<br />
    ''' Field attribute is upd_fld ; upd_grp attribute specifies the group of controls to save ; upd_dbtype attribute specified DB type
    ''' </summary>
    ''' <param name="AdditionalSetStatements">Additional Update SET statements</param>
    Friend Function PG_GetUpdateSQL(ByRef CtrlColl As ControlCollection, ByVal upd_grp As String, ByVal TableNameOrAlias As String, ByVal WhereSQL As String, Optional ByVal FromSQL As String = "", Optional ByVal AdditionalSetStatements As String = "") As String
        Dim OutputUpdateSQL As String = String.Empty
        Dim UpdatePartSQL As String = String.Empty
        PG_GetUpdatePartSQL(CtrlColl, upd_grp, UpdatePartSQL)
        If Len(AdditionalSetStatements) > 0 Then
            'If additional set statements exist then append after UpdatePartSQL
            UpdatePartSQL &= (IIf(Len(UpdatePartSQL) > 0, ",", "") & AdditionalSetStatements)
        End If
        If Len(UpdatePartSQL) > 0 Then
            If Len(FromSQL) > 0 Then
                OutputUpdateSQL = "UPDATE " & TableNameOrAlias & " SET " & UpdatePartSQL & " FROM " & FromSQL & " WHERE " & WhereSQL
            Else
                OutputUpdateSQL = "UPDATE " & TableNameOrAlias & " SET " & UpdatePartSQL & " WHERE " & WhereSQL
            End If
        End If
        Return OutputUpdateSQL
    End Function
    ''' <summary>
    ''' Call PG_GetUpsertPartSQL to get WebControls FieldSQL, ValueSQL and UpdateSQL for Upsert (useful if you want to run several upsert SQLs in one single query)<br />
    ''' Field attribute is upd_fld ; upd_grp attribute specifies the group of controls to save ; upd_dbtype attribute specified DB type
    ''' </summary>
    Friend Sub PG_GetUpsertPartSQL(ByRef CtrlColl As ControlCollection, ByVal upd_grp As String, ByRef InsertFieldPartSQL As String, ByRef InsertValuePartSQL As String, ByRef UpdatePartSQL As String, Optional ByRef _UpdFieldList As String = "")
        Dim WC As WebControls.WebControl, ctrl As Control, GrpStr As String
        For Each ctrl In CtrlColl
            WC = TryCast(ctrl, WebControls.WebControl)
            If WC IsNot Nothing Then
                GrpStr = NZStr(WC.Attributes("upd_grp"))
                If StrComp(GrpStr, upd_grp, vbTextCompare) = 0 Then
                    PG_GetUpdatePartSQL(WC, UpdatePartSQL, _UpdFieldList)
                    PG_GetInsertPartSQL(WC, InsertFieldPartSQL, InsertValuePartSQL)
                End If
            End If
            If ctrl.HasControls() Then PG_GetUpsertPartSQL(ctrl.Controls, upd_grp, InsertFieldPartSQL, InsertValuePartSQL, UpdatePartSQL, _UpdFieldList)
        Next
    End Sub
    ''' <summary>
    ''' Call PG_GetUpdatePartSQL to get WebControls partial UpdateSQL (useful if you want to run several update SQLs in one single query)<br />
    ''' Field attribute is upd_fld ; upd_grp attribute specifies the group of controls to save ; upd_dbtype attribute specified DB type
    ''' </summary>
    Friend Sub PG_GetUpdatePartSQL(ByRef CtrlColl As ControlCollection, ByVal upd_grp As String, ByRef UpdatePartSQL As String, Optional ByRef _UpdFieldList As String = "")
        Dim WC As WebControls.WebControl, ctrl As Control, GrpStr As String
        For Each ctrl In CtrlColl
            WC = TryCast(ctrl, WebControls.WebControl)
            If WC IsNot Nothing Then
                GrpStr = NZStr(WC.Attributes("upd_grp"))
                If StrComp(GrpStr, upd_grp, vbTextCompare) = 0 Then
                    PG_GetUpdatePartSQL(WC, UpdatePartSQL, _UpdFieldList)
                End If
            End If
            If ctrl.HasControls() Then PG_GetUpdatePartSQL(ctrl.Controls, upd_grp, UpdatePartSQL, _UpdFieldList)
        Next
    End Sub
    ''' <summary>
    ''' Call PG_GetInsertPartSQL to get WebControls partial InsertSQL (useful if you want to run several insert SQLs in one single query)<br />
    ''' Field attribute is upd_fld ; upd_grp attribute specifies the group of controls to save ; upd_dbtype attribute specified DB type
    ''' </summary>
    Friend Sub PG_GetInsertPartSQL(ByRef CtrlColl As ControlCollection, ByVal upd_grp As String, ByRef InsertFieldPartSQL As String, ByRef InsertValuePartSQL As String)
        Dim WC As WebControls.WebControl, ctrl As Control, GrpStr As String
        For Each ctrl In CtrlColl
            WC = TryCast(ctrl, WebControls.WebControl)
            If WC IsNot Nothing Then
                GrpStr = NZStr(WC.Attributes("upd_grp"))
                If StrComp(GrpStr, upd_grp, vbTextCompare) = 0 Then
                    PG_GetInsertPartSQL(WC, InsertFieldPartSQL, InsertValuePartSQL)
                End If
            End If
            If ctrl.HasControls() Then PG_GetInsertPartSQL(ctrl.Controls, upd_grp, InsertFieldPartSQL, InsertValuePartSQL)
        Next
    End Sub

    Private Sub PG_GetUpdatePartSQL(ByRef WC As WebControls.WebControl, ByRef UpdatePartSQL As String, Optional ByRef _UpdFieldList As String = "")
        Dim FldStr As String = WC.Attributes("upd_fld")
        If FldStr Is Nothing Then Exit Sub
        FldStr = CheckSanitizeField(FldStr)
        If Len(FldStr) <= 2 Then Exit Sub
        If InStr(_UpdFieldList, FldStr, vbTextCompare) > 0 Then Exit Sub
        Dim DBDataStr As String = _GetControlData(WC)
        Dim DBType As DBType = _GetDBTypeFrString(WC.Attributes("upd_dbtype"))
        Dim CtrlEmptySetTo As String = NZStr(WC.Attributes("upd_ifempty"))
        If Len(DBDataStr) > 0 Then
            If Len(UpdatePartSQL) > 0 Then UpdatePartSQL &= ","
            UpdatePartSQL = UpdatePartSQL & FldStr & "=" & SQLQuotes(DBDataStr, DBType)
            _UpdFieldList &= FldStr
        ElseIf StrComp(CtrlEmptySetTo, "null", vbTextCompare) = 0 Then
            If Len(UpdatePartSQL) > 0 Then UpdatePartSQL &= ","
            UpdatePartSQL = UpdatePartSQL & FldStr & "=" & "NULL"
            _UpdFieldList &= FldStr
        ElseIf StrComp(CtrlEmptySetTo, "skip", vbTextCompare) = 0 Then

        Else
            If Len(UpdatePartSQL) > 0 Then UpdatePartSQL &= ","
            UpdatePartSQL = UpdatePartSQL & FldStr & "=" & SQLQuotes(CtrlEmptySetTo, DBType)
            _UpdFieldList &= FldStr
        End If
    End Sub

    Private Sub PG_GetInsertPartSQL(ByRef WC As WebControls.WebControl, ByRef FieldPartSQL As String, ByRef ValuePartSQL As String)
        Dim FldStr As String = WC.Attributes("upd_fld")
        If FldStr Is Nothing Then Exit Sub
        FldStr = CheckSanitizeField(FldStr)
        If Len(FldStr) <= 2 Then Exit Sub
        If InStr(FieldPartSQL, FldStr, vbTextCompare) > 0 Then
            'already in the list
            Exit Sub
        End If
        Dim DBDataStr As String = _GetControlData(WC)
        Dim DBType As DBType = _GetDBTypeFrString(WC.Attributes("upd_dbtype"))
        Dim CtrlEmptySetTo As String = NZStr(WC.Attributes("upd_ifempty"))
        If Len(DBDataStr) > 0 Then
            'data exists, save as normal
            If Len(FieldPartSQL) > 0 Then FieldPartSQL &= ","
            If Len(ValuePartSQL) > 0 Then ValuePartSQL &= ","
            FieldPartSQL = FieldPartSQL & FldStr
            ValuePartSQL = ValuePartSQL & SQLQuotes(DBDataStr, DBType)
        ElseIf StrComp(CtrlEmptySetTo, "null", vbTextCompare) = 0 Then
            'null
            If Len(FieldPartSQL) > 0 Then FieldPartSQL &= ","
            If Len(ValuePartSQL) > 0 Then ValuePartSQL &= ","
            FieldPartSQL = FieldPartSQL & FldStr
            ValuePartSQL = ValuePartSQL & "NULL"
        ElseIf StrComp(CtrlEmptySetTo, "skip", vbTextCompare) = 0 Then
            'do nothing/skip
        Else
            'empty, save default value (if any) or do nothing
            If Len(FieldPartSQL) > 0 Then FieldPartSQL &= ","
            If Len(ValuePartSQL) > 0 Then ValuePartSQL &= ","
            FieldPartSQL = FieldPartSQL & FldStr
            ValuePartSQL = ValuePartSQL & SQLQuotes(CtrlEmptySetTo, DBType)
        End If
    End Sub

    Friend Function _GetControlData(ByVal WebCtrl As WebControls.WebControl) As String
        Dim TextB As WebControls.TextBox = TryCast(WebCtrl, WebControls.TextBox)
        If TextB IsNot Nothing Then Return TextB.Text
        Dim DDL As WebControls.ListControl = TryCast(WebCtrl, WebControls.ListControl)
        If DDL IsNot Nothing Then Return DDL.SelectedValue
        Dim CB As WebControls.CheckBox = TryCast(WebCtrl, WebControls.CheckBox)
        If CB IsNot Nothing Then
            If CB.Checked Then Return "1" Else Return "0"
        End If
        Dim TB As Telerik.Web.UI.RadTextBox = TryCast(WebCtrl, Telerik.Web.UI.RadTextBox)
        If TB IsNot Nothing Then Return TB.Text
        Dim RDP As Telerik.Web.UI.RadDatePicker = TryCast(WebCtrl, Telerik.Web.UI.RadDatePicker)
        If RDP IsNot Nothing Then
            If Not RDP.IsEmpty Then
                Return NZStr(Format(RDP.DbSelectedDate, "d MMM yyyy"))
            Else
                Return ""
            End If
        End If
        Dim RCB As Telerik.Web.UI.RadComboBox = TryCast(WebCtrl, Telerik.Web.UI.RadComboBox)
        If RCB IsNot Nothing Then Return RCB.SelectedValue
        Return ""
    End Function

    Private Function _GetDBTypeFrString(ByVal strDBType As String) As DBType
        If strDBType Is Nothing Then Return DBType.DBStringN
        Select Case LCase(strDBType)
            Case "nstr", "dbstringn"
                Return DBType.DBStringN
            Case "str", "dbstring"
                Return DBType.DBString
            Case "date", "dbdate"
                Return DBType.DBDate
            Case "datetime", "dbdatetime"
                Return DBType.DBDateTime
            Case "shortdatetime", "dbshortdatetime"
                Return DBType.DBShortDateTime
            Case "num", "numeric", "dbnumeric"
                Return DBType.DBNumeric
            Case Else
                Return DBType.DBStringN
        End Select
    End Function

#End Region

#Region "Add Command Parameters / Update SQL String"
    'for Developers:
    'More Commonly used subs:
    'AddInsertField, AddUpdField, CheckNothing, SQLQuotes

    Friend Function AssignDDL(ByVal Value As Object, ByVal NameOfDDL As String, ByRef ASPXPage As Page, Optional ByVal AddIfNotPresent As Boolean = True, Optional ByVal Text As String = "", Optional ByVal Index As Integer = 0, Optional ByVal IgnoreCase As Boolean = True) As Boolean
        Dim DDL As WebControls.ListControl = ASPXPage.FindControl(NameOfDDL)
        If DDL IsNot Nothing Then
            Return AssignDDL(Value, DDL, AddIfNotPresent, Text, Index, IgnoreCase)
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns a True/False if assignment of value to a DDL has been successful, and will place the value into the appropriate index, value and text as the Value/Text specified
    ''' </summary>
    Friend Function AssignDDL(ByVal Value As Object, ByRef DDL As WebControls.ListControl, Optional ByVal AddIfNotPresent As Boolean = True, Optional ByVal Text As String = "", Optional ByVal Index As Integer = 0, Optional ByVal IgnoreCase As Boolean = True) As Boolean
        On Error GoTo L0
        Dim LI As WebControls.ListItem
        Dim retVal As Boolean = False
        'First try normal select to Value
        LI = DDL.Items.FindByValue(NZStr(Value))
        If LI IsNot Nothing Then
            DDL.SelectedValue = NZStr(Value)
            Return True
        Else
            If IgnoreCase Then
                'First try case insensitive select
                For Each LI In DDL.Items
                    If UCase(LI.Value) = UCase(NZStr(Value)) Then
                        DDL.SelectedValue = LI.Value
                        Return True
                    End If
                Next
            End If
            If AddIfNotPresent Then
                Index = Math.Max(Math.Min(Index, DDL.Items.Count), 0)
                If Len(Text) > 0 Then
                    DDL.Items.Insert(Index, New WebControls.ListItem(Text, NZStr(Value)))
                Else
                    DDL.Items.Insert(Index, New WebControls.ListItem(NZStr(Value), NZStr(Value)))
                End If
                DDL.SelectedIndex = Index
                Return True
            Else
                Return retVal
            End If
        End If
L0:
        Return False
    End Function
    Friend Function CheckDateVal(ByVal DateVal As String) As String
        Dim WorkDate As New Date
        If ParseDate(DateVal, WorkDate) Then
            Return GetDateStr(WorkDate)
        Else
            Return ""
        End If
    End Function
    Friend Function GetDateStr(ByVal DateVal As Date) As String
        Return (Right("0" & DateVal.Day, 2) & "/" & Right("0" & DateVal.Month, 2) & "/" & DateVal.Year)
    End Function
    Friend Function ParseDate(ByVal DateStrDDMMYYYY As String) As Date
        Dim WorkDate As New Date
        If ParseDate(DateStrDDMMYYYY, WorkDate) Then
            Return WorkDate
        Else
            Return Nothing
        End If
    End Function
    Friend Function ParseDate(ByVal DateStrDDMMYYYY As String, ByRef ParsedDate As Date) As Boolean
        On Error GoTo L0
        Dim DateParts() As String, boolVal As Boolean = False
        If InStr(DateStrDDMMYYYY, "-") > 0 Then
            DateParts = Split(DateStrDDMMYYYY, "-", , vbBinaryCompare)
        ElseIf InStr(DateStrDDMMYYYY, "\") > 0 Then
            DateParts = Split(DateStrDDMMYYYY, "\", , vbBinaryCompare)
        ElseIf InStr(DateStrDDMMYYYY, "/") > 0 Then
            DateParts = Split(DateStrDDMMYYYY, "/", , vbBinaryCompare)
        Else
            'Assume DDMMYY with no separator
            ReDim DateParts(2)
            DateParts(0) = Left(DateStrDDMMYYYY, 2)
            DateParts(1) = Mid(DateStrDDMMYYYY, 3, 2)
            DateParts(2) = Mid(DateStrDDMMYYYY, 5, 4)
        End If
        DateParts(1) = MonthName(NZInt(DateParts(1)), True)
        If Len(DateParts(1)) = 0 Then Return False
        ParsedDate = CDate(DateParts(0) & " " & DateParts(1) & " " & DateParts(2))
        Return True
L0:
        boolVal = False
    End Function

    'Add/Update field to partial SQL for use
    Friend Sub AddUpdField(ByRef PartSQL As String, ByVal FieldData As Object, ByVal FieldName As String, Optional ByVal DataType As DBType = DBType.DBStringN, Optional SaveNULL As Boolean = False)
        FieldName = SanitizeField(FieldName)
        If CheckNothing(FieldData, DataType) = False Then
            PartSQL = IIf(Len(PartSQL) > 0, PartSQL & ",", "") & FieldName & "=" & SQLQuotes(FieldData, DataType)
        ElseIf SaveNULL Then
            PartSQL = IIf(Len(PartSQL) > 0, PartSQL & ",", "") & FieldName & "=" & "NULL"
        End If
    End Sub

    'Add field to Insert SQL Statement
    Friend Sub AddInsertField(ByRef FieldSQL As String, ByRef ValueSQL As String, ByVal FieldData As Object, ByVal FieldName As String, Optional ByVal DataType As DBType = DBType.DBStringN)
        'data must not be Nothing
        If CheckNothing(FieldData, DataType) = False Then
            FieldName = SanitizeField(FieldName)
            FieldSQL = IIf(Len(FieldSQL) > 0, FieldSQL & ",", "") & FieldName
            ValueSQL = IIf(Len(ValueSQL) > 0, ValueSQL & ",", "") & SQLQuotes(FieldData, DataType)
        End If
    End Sub

    'Add field to Select String Statement
    Friend Sub AddSelField(ByRef FieldSQL As String, ByVal FieldData As Object, ByVal FieldName As String)
        If FieldData IsNot Nothing Then
            FieldName = SanitizeField(FieldName)
            FieldSQL = IIf(Len(FieldSQL) > 0, FieldSQL & ",", "") & FieldName
        End If
    End Sub
#End Region

#Region "Check and return Value for Field"
    Friend Function CheckNothing(ByVal Data As Object, ByVal DataType As DBType) As Boolean
        On Error Resume Next
        Select Case DataType
            Case DBType.DBDate, DBType.DBDateTime, DBType.DBShortDateTime, DBType.DBGuid
                If Data = Nothing Then Return True
            Case DBType.DBNumeric, DBType.DBBit
            Case Else
                If Data Is Nothing Then Return True
        End Select
    End Function

    Friend Function SQLQuotes(ByVal Data As Object, Optional ByVal DataType As DBType = DBType.DBStringN) As String
        Dim DateStr As String, ValidDate As Date
        Select Case DataType
            Case DBType.DBString
                If TypeOf (Data) Is Guid Then
                    If Data = Nothing Then Return "NULL"
                    Return "'" & DirectCast(Data, Guid).ToString("D") & "'"
                Else
                    Data = Replace(Data, Chr(146), "'")
                    Return "'" & Replace(Data, "'", "''") & "'"
                End If
            Case DBType.DBStringN
                If TypeOf (Data) Is Guid Then
                    If Data = Nothing Then Return "NULL"
                    Return "N'" & DirectCast(Data, Guid).ToString("D") & "'"
                Else
                    Data = Replace(Data, Chr(146), "'")
                    Return "N'" & Replace(Data, "'", "''") & "'"
                End If
            Case DBType.DBDate
                If TypeOf (Data) Is DateTime OrElse TypeOf (Data) Is Date Then
                    If Data IsNot Nothing Then
                        Return "'" & Format(CDate(Data), "d MMM yyyy") & "'"
                    Else
                        Return "NULL"
                    End If
                Else
                    'ddd, mmm dd, yyyy - dd/mm/yyyy /mm/dd/yyyy recognized by SQL server
                    DateStr = Replace(Replace(Data, "\", "-"), "/", "-")
                    ValidDate = Nothing
                    If Len(DateStr) = 10 AndAlso UBound(Split(DateStr, "-", , vbBinaryCompare)) = 2 AndAlso Date.TryParseExact(DateStr, "dd-MM-yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, ValidDate) Then
                        Return "'" & Format(ValidDate, "d MMM yyyy") & "'"
                    ElseIf Len(DateStr) = 9 AndAlso UBound(Split(DateStr, "-", , vbBinaryCompare)) = 2 AndAlso Date.TryParseExact(DateStr, "d-MM-yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, ValidDate) Then
                        Return "'" & Format(ValidDate, "d MMM yyyy") & "'"
                    ElseIf Len(DateStr) = 8 AndAlso UBound(Split(DateStr, "-", , vbBinaryCompare)) = 2 AndAlso Date.TryParseExact(DateStr, "d-M-yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, ValidDate) Then
                        Return "'" & Format(ValidDate, "d MMM yyyy") & "'"
                    ElseIf IsDate(Data) Then
                        Return "'" & Format(CDate(Data), "d MMM yyyy") & "'"
                    Else 'bad data
                        Return "NULL"
                    End If
                End If
            Case DBType.DBDateTime
                If IsDate(Data) Then
                    Return "'" & Format(CDate(Data), "yyyy-MM-ddTHH:mm:ss.fff") & "'"
                Else
                    Return "NULL"
                End If
            Case DBType.DBShortDateTime
                If IsDate(Data) Then
                    Return "'" & Format(CDate(Data), "d MMM yyyy hh:mm tt") & "'"
                Else
                    Return "NULL"
                End If
            Case DBType.DBNumeric
                If IsNumeric(Data) Then
                    Return _NumericLiteral(Data)
                Else
                    Return "NULL"
                End If
            Case DBType.DBFunction
                Return NZStr(Data)
            Case DBType.DBBit
                Select Case LCase(Data)
                    Case "1", "-1", "checked", "yes", "true"
                        Return "1"
                    Case "", "0", "no", "false"
                        Return "0"
                    Case Else
                        Return "NULL"
                End Select
            Case DBType.DBGuid
                If TypeOf (Data) Is Guid Then
                    If Data = Nothing Then Return "NULL"
                    Return "'" & DirectCast(Data, Guid).ToString("D") & "'"
                Else
                    Data = Replace(Data, Chr(146), "'")
                    Return "'" & Replace(Data, "'", "''") & "'"
                End If
            Case Else
                Return ""
        End Select
    End Function

    Private Function _NumericLiteral(ByVal Data As Object) As String
        Try
            Return CDec(Data).ToString(CultureInfo.InvariantCulture)
        Catch ex As Exception
            Dim DblVal As Double = CDbl(Data)
            If Double.IsNaN(DblVal) OrElse Double.IsInfinity(DblVal) Then Return "NULL"
            Return DblVal.ToString("R", CultureInfo.InvariantCulture)
        End Try
    End Function
#End Region

#Region "Stored Procedure Parameters and other generic DB ops - related"

    Friend Function SPI(ByVal Name As String, ByVal Value As Object) As SqlClient.SqlParameter
        Dim SQLParam As SqlClient.SqlParameter = New SqlClient.SqlParameter(Name, Value)
        SQLParam.Value = Value
        SQLParam.Direction = ParameterDirection.Input
        Return SQLParam
    End Function
    Friend Function SPO(ByVal Name As String, ByVal Value As Object) As SqlClient.SqlParameter
        Dim SQLParam As SqlClient.SqlParameter = New SqlClient.SqlParameter(Name, Value)
        SQLParam.Value = Value
        SQLParam.Direction = ParameterDirection.Output
        Return SQLParam
    End Function
    Friend Function SPO(ByVal Name As String, DBT As SqlDbType) As SqlClient.SqlParameter
        Dim SQLParam As SqlClient.SqlParameter = New SqlClient.SqlParameter(Name, DBT)
        If SQLParam.SqlDbType = SqlDbType.NVarChar Then SQLParam.Size = -1
        SQLParam.Direction = ParameterDirection.Output
        Return SQLParam
    End Function
    Friend Function SPIO(ByVal Name As String, ByVal Value As Object) As SqlClient.SqlParameter
        Dim SQLParam As SqlClient.SqlParameter = New SqlClient.SqlParameter(Name, Value)
        SQLParam.Value = Value
        SQLParam.Direction = ParameterDirection.InputOutput
        Return SQLParam
    End Function

    Friend Function GetSQLCnn() As SqlConnection
        'Return connection pool
        Return GetSQLCnnCustom(ConnStr)
    End Function

    Friend Function GetNextNo(ByVal Key As String, ByVal Tbl As String, Optional ByVal Cond As String = "", Optional ByVal TimeoutSecs As Integer = 240) As Integer
        'Default Timeout normally 10 - 30 secs => 240secs more than enough
        'Generates the next sequentially number that is not currently present in a table based on Key, Table, Condition
        'CAUTION: if assumptive Key field is of numeric data type is wrong then wrong result will be produced - ERROR TRAP not present
        'To implement transaction-based Non-Repeating value generation, implement GetNextNo with Upd Sproc option to output these identifiers
        Return GetNextNoCustom(Key, Tbl, Cond, ConnStr, TimeoutSecs)
    End Function

    Friend Function ExecSQLNonQuery(ByVal strSQL As String, Optional ByVal TimeoutSecs As Integer = 240, Optional ByVal DoNotLogError As Boolean = False, Optional ByRef SQLErrMsg As String = "") As Integer
        'strSQL - the SQL statement
        'ConnStr - the connection string (program defined by the programmer)
        'TimeoutSecs - (Default 240secs) is the timeout for CommandTimeout
        'DoNotLogError - used when trapping error within module, usually restricted to prevent SQL injection attempts from getting logged
        'SQLErrMsg - Set to SQL Error Message
        Return ExecSQLNonQueryCustom(strSQL, ConnStr, TimeoutSecs, DoNotLogError, SQLErrMsg)
    End Function

    Friend Function ExecSQLScalar(ByVal strSQL As String, Optional ByVal TimeoutSecs As Integer = 240, Optional ByVal DoNotLogError As Boolean = False, Optional ByRef SQLErrMsg As String = "") As Object
        'strSQL - the SQL statement
        'ConnStr - the connection string (program defined by the programmer)
        'TimeoutSecs - (Default 240secs) is the timeout for CommandTimeout
        'DoNotLogError - used when trapping error within module, usually restricted to prevent SQL injection attempts from getting logged
        'SQLErrMsg - Set to SQL Error Message
        '   Note: Use NZStr to convert object into string safely, or convert into required datatype as needed 
        Return ExecSQLScalarCustom(strSQL, ConnStr, TimeoutSecs, DoNotLogError, SQLErrMsg)
    End Function

    Friend Function ExecSQLDR(ByVal strSQL As String, ByRef DT As DataTable, Optional ByVal TimeoutSecs As Integer = 240, Optional ByVal DoNotLogError As Boolean = False, Optional ByRef SQLErrMsg As String = "") As Integer
        'DataTable Version
        'strSQL - the SQL statement
        'ConnStr - the connection string (program defined by the programmer)
        'TimeoutSecs - (Default 240secs) is the timeout for CommandTimeout
        'DoNotLogError - used when trapping error within module, usually restricted to prevent SQL injection attempts from getting logged
        'SQLErrMsg - Set to SQL Error Message
        'DT - can be pre-instantiated
        Return ExecSQLDRCustom(strSQL, DT, ConnStr, TimeoutSecs, DoNotLogError, SQLErrMsg)
    End Function
    Friend Function ExecSQLDR(ByVal strSQL As String, ByRef DS As DataSet, Optional ByVal TimeoutSecs As Integer = 240, Optional ByVal DoNotLogError As Boolean = False, Optional ByRef SQLErrMsg As String = "") As Integer
        'DataSet version
        'strSQL - the SQL statement
        'ConnStr - the connection string (program defined by the programmer)
        'TimeoutSecs - (Default 240secs) is the timeout for CommandTimeout
        'DoNotLogError - used when trapping error within module, usually restricted to prevent SQL injection attempts from getting logged
        'SQLErrMsg - Set to SQL Error Message
        'DS - can be pre-instantiated
        Return ExecSQLDRCustom(strSQL, DS, ConnStr, TimeoutSecs, DoNotLogError, SQLErrMsg)
    End Function

    Friend Function ExecSQLSPNonQuery(ByVal SPName As String, ByRef SQLParams() As SqlClient.SqlParameter, Optional ByVal TimeoutSecs As Integer = 240, Optional ByVal DoNotLogError As Boolean = False, Optional ByRef SQLErrMsg As String = "") As Integer
        'SPName - the stored procedure name
        'ConnStr - the connection string (program defined by the programmer)
        'TimeoutSecs - (Default 240secs) is the timeout for CommandTimeout
        'DoNotLogError - used when trapping error within module, usually restricted to prevent SQL injection attempts from getting logged
        'SQLErrMsg - Set to SQL Error Message
        Return ExecSQLSPNonQueryCustom(SPName, SQLParams, ConnStr, TimeoutSecs, DoNotLogError, SQLErrMsg)
    End Function
    Friend Function ExecSQLSPDR(ByVal SPName As String, ByRef SQLParams() As SqlClient.SqlParameter, ByRef DT As DataTable, Optional ByVal TimeoutSecs As Integer = 240, Optional ByVal DoNotLogError As Boolean = False, Optional ByRef SQLErrMsg As String = "") As Integer
        'SPName - the stored procedure name
        'ConnStr - the connection string (program defined by the programmer)
        'TimeoutSecs - (Default 240secs) is the timeout for CommandTimeout
        'DoNotLogError - used when trapping error within module, usually restricted to prevent SQL injection attempts from getting logged
        'SQLErrMsg - Set to SQL Error Message
        'DT - can be pre-instantiated
        Return ExecSQLSPDRCustom(SPName, SQLParams, DT, ConnStr, TimeoutSecs, DoNotLogError, SQLErrMsg)
    End Function

    Friend Function ExecSQLBulkCopy(ByRef SourceDT As DataTable, ByVal DestTableName As String, ByVal SrcCol() As String, ByVal DestCol() As String, Optional ByVal DoNotLogError As Boolean = False, Optional ByRef SQLErrMsg As String = "") As Integer
        'After accepting all inputs, the dt Source values will be inserted into the Dest table using ConnStr. 
        'Use SrcCol() and DestCol() to provide a mapping of the source column to the destination column, 
        'or null value to both to map them automatically by order of column.
        'RowsAffected = -1 on error
        Return ExecSQLBulkCopyCustom(SourceDT, DestTableName, SrcCol, DestCol, ConnStr, DoNotLogError, SQLErrMsg)
    End Function

    Friend Function GetNextNoSvc(ByVal Key As String, ByVal Tbl As String, Optional ByVal Cond As String = "", Optional ByVal TimeoutSecs As Integer = 240) As Integer
        Return GetNextNoCustom(Key, Tbl, Cond, System.Configuration.ConfigurationManager.ConnectionStrings("BizSense_Services").ConnectionString, TimeoutSecs)
    End Function
    Friend Function ExecSQLNonQuerySvc(ByVal strSQL As String, Optional ByVal TimeoutSecs As Integer = 240, Optional ByVal DoNotLogError As Boolean = False) As Integer
        Dim SQLErrMsg As String = ""
        Return ExecSQLNonQueryCustom(strSQL, System.Configuration.ConfigurationManager.ConnectionStrings("BizSense_Services").ConnectionString, TimeoutSecs, DoNotLogError, SQLErrMsg)
    End Function
    Friend Function ExecSQLScalarSvc(ByVal strSQL As String, Optional ByVal TimeoutSecs As Integer = 240, Optional ByVal DoNotLogError As Boolean = False) As Object
        Dim SQLErrMsg As String = ""
        Return ExecSQLScalarCustom(strSQL, System.Configuration.ConfigurationManager.ConnectionStrings("BizSense_Services").ConnectionString, TimeoutSecs, DoNotLogError, SQLErrMsg)
    End Function
    Friend Function ExecSQLDRSvc(ByVal strSQL As String, ByRef DT As DataTable, Optional ByVal TimeoutSecs As Integer = 240, Optional ByVal DoNotLogError As Boolean = False) As Integer
        Dim SQLErrMsg As String = ""
        Return ExecSQLDRCustom(strSQL, DT, System.Configuration.ConfigurationManager.ConnectionStrings("BizSense_Services").ConnectionString, TimeoutSecs, DoNotLogError, SQLErrMsg)
    End Function
    Friend Function ExecSQLDRSvc(ByVal strSQL As String, ByRef DS As DataSet, Optional ByVal TimeoutSecs As Integer = 240, Optional ByVal DoNotLogError As Boolean = False) As Integer
        Dim SQLErrMsg As String = ""
        Return ExecSQLDRCustom(strSQL, DS, System.Configuration.ConfigurationManager.ConnectionStrings("BizSense_Services").ConnectionString, TimeoutSecs, DoNotLogError, SQLErrMsg)
    End Function
    Friend Function GetNextNoWF(ByVal Key As String, ByVal Tbl As String, Optional ByVal Cond As String = "", Optional ByVal TimeoutSecs As Integer = 240) As Integer
        Return GetNextNoCustom(Key, Tbl, Cond, System.Configuration.ConfigurationManager.ConnectionStrings("BizSense_WF").ConnectionString, TimeoutSecs)
    End Function
    Friend Function ExecSQLNonQueryWF(ByVal strSQL As String, Optional ByVal TimeoutSecs As Integer = 240, Optional ByVal DoNotLogError As Boolean = False) As Integer
        Dim SQLErrMsg As String = ""
        Return ExecSQLNonQueryCustom(strSQL, System.Configuration.ConfigurationManager.ConnectionStrings("BizSense_WF").ConnectionString, TimeoutSecs, DoNotLogError, SQLErrMsg)
    End Function
    Friend Function ExecSQLScalarWF(ByVal strSQL As String, Optional ByVal TimeoutSecs As Integer = 240, Optional ByVal DoNotLogError As Boolean = False) As Object
        Dim SQLErrMsg As String = ""
        Return ExecSQLScalarCustom(strSQL, System.Configuration.ConfigurationManager.ConnectionStrings("BizSense_WF").ConnectionString, TimeoutSecs, DoNotLogError, SQLErrMsg)
    End Function
    Friend Function ExecSQLDRWF(ByVal strSQL As String, ByRef DT As DataTable, Optional ByVal TimeoutSecs As Integer = 240, Optional ByVal DoNotLogError As Boolean = False) As Integer
        Dim SQLErrMsg As String = ""
        Return ExecSQLDRCustom(strSQL, DT, System.Configuration.ConfigurationManager.ConnectionStrings("BizSense_WF").ConnectionString, TimeoutSecs, DoNotLogError, SQLErrMsg)
    End Function
    Friend Function ExecSQLDRWF(ByVal strSQL As String, ByRef DS As DataSet, Optional ByVal TimeoutSecs As Integer = 240, Optional ByVal DoNotLogError As Boolean = False) As Integer
        Dim SQLErrMsg As String = ""
        Return ExecSQLDRCustom(strSQL, DS, System.Configuration.ConfigurationManager.ConnectionStrings("BizSense_WF").ConnectionString, TimeoutSecs, DoNotLogError, SQLErrMsg)
    End Function

    Friend Function GetSQLCnnCustom(ByVal DataConnStr As String) As SqlConnection
        'Return connection pool
        Return New SqlConnection(DataConnStr)
    End Function

    Friend Function GetNextNoCustom(ByVal Key As String, ByVal Tbl As String, ByVal Cond As String, ByVal DataConnStr As String, Optional ByVal TimeoutSecs As Integer = 240) As Integer
        'Default Timeout normally 10 - 30 secs => 240secs more than enough
        'Generates the next sequentially number that is not currently present in a table based on Key, Table, Condition
        'CAUTION: if assumptive Key field is of numeric data type is wrong then wrong result will be produced - ERROR TRAP not present
        'To implement transaction-based Non-Repeating value generation, implement GetNextNo with Upd Sproc option to output these identifiers
        On Error Resume Next
        Dim strSQL As String = "SELECT TOP 1 " & Key & " FROM " & Tbl & " " & Cond & " ORDER BY " & Key & " DESC", NextNo As Integer = 1
        NextNo = NZInt(ExecSQLScalarCustom(strSQL, DataConnStr, TimeoutSecs, False, "")) + 1 'db error returns nothing
        Return NextNo
    End Function

    Friend Function ExecSQLNonQueryCustom(ByVal strSQL As String, ByVal DataConnStr As String, Optional ByVal TimeoutSecs As Integer = 240, Optional ByVal DoNotLogError As Boolean = False, Optional ByRef SQLErrMsg As String = "") As Integer
        'Assuming that any error is due to invalid SQL script, the table, columns, etc are dynamically generated
        'Error trapping is usually not required, however if using dynamic data you need it to prevent run-time error
        'This sub DOES NOT cater output parameters
        SQLErrMsg = ""
        Dim SQLNonQCnn As SqlConnection = Nothing
        Dim cmdSQL As SqlCommand
        Try
            SQLNonQCnn = New SqlConnection(DataConnStr)
            cmdSQL = New SqlCommand(strSQL, SQLNonQCnn)
            cmdSQL.CommandTimeout = TimeoutSecs
            SQLNonQCnn.Open()
            ExecSQLNonQueryCustom = cmdSQL.ExecuteNonQuery
        Catch SQLE As SqlException
            ExecSQLNonQueryCustom = -1
            SQLErrMsg = "ExecSQLNonQueryCustom Err LineNo: " & SQLE.LineNumber & " ErrNo/Msg: " & SQLE.Number & " / " & SQLE.Message
            If DoNotLogError = False Then
                If SQLE.Number = -2 Then
                    MainP.ModuleLog(SQLErrMsg & vbCrLf & "   SQL: " & strSQL, modLogging.SeverityLvl.ErrorNotify, True, True) 'Log File on Timeout error
                Else
                    MainP.ModuleLog(SQLErrMsg & vbCrLf & "   SQL: " & strSQL, modLogging.SeverityLvl.ErrorNotify, False, False) 'No Log File
                End If
            End If
        Catch SqlE As Exception
            ExecSQLNonQueryCustom = -1
            SQLErrMsg = "ExecSQLNonQueryCustom Err ErrMsg: " & SqlE.Message
            If Not DoNotLogError Then MainP.ModuleLog(SQLErrMsg & vbCrLf & "   SQL: " & strSQL, modLogging.SeverityLvl.ErrorNotify, False, False) 'No Log File
        Finally
            SQLNonQCnn.Close()
            cmdSQL = Nothing
            SQLNonQCnn = Nothing
        End Try
    End Function

    Friend Function ExecSQLScalarCustom(ByVal strSQL As String, ByVal DataConnStr As String, Optional ByVal TimeoutSecs As Integer = 240, Optional ByVal DoNotLogError As Boolean = False, Optional ByRef SQLErrMsg As String = "") As Object
        'Assuming that any error is due to invalid SQL script, the table, columns, etc are dynamically generated
        'Error trapping is usually not required, however if using dynamic data you need it to prevent run-time error
        'This sub DOES NOT cater output parameters
        SQLErrMsg = ""
        Dim SQLScalarCnn As SqlConnection = Nothing
        Dim cmdSQL As SqlCommand
        Try
            SQLScalarCnn = New SqlConnection(DataConnStr)
            cmdSQL = New SqlCommand(strSQL, SQLScalarCnn)
            cmdSQL.CommandTimeout = TimeoutSecs
            SQLScalarCnn.Open()
            ExecSQLScalarCustom = cmdSQL.ExecuteScalar
        Catch SQLE As SqlException
            ExecSQLScalarCustom = Nothing
            SQLErrMsg = "ExecSQLScalarCustom Err LineNo: " & SQLE.LineNumber & " ErrNo/Msg: " & SQLE.Number & " / " & SQLE.Message
            If DoNotLogError = False Then
                If SQLE.Number = -2 Then
                    MainP.ModuleLog(SQLErrMsg & vbCrLf & "   SQL: " & strSQL, modLogging.SeverityLvl.ErrorNotify, True, True) 'Log File on Timeout error
                Else
                    MainP.ModuleLog(SQLErrMsg & vbCrLf & "   SQL: " & strSQL, modLogging.SeverityLvl.ErrorNotify, False, False) 'No Log File
                End If
            End If
        Catch SqlE As Exception
            ExecSQLScalarCustom = Nothing
            SQLErrMsg = "ExecSQLScalarCustom Err ErrMsg: " & SqlE.Message
            If Not DoNotLogError Then MainP.ModuleLog(SQLErrMsg & vbCrLf & "   SQL: " & strSQL, modLogging.SeverityLvl.ErrorNotify, False, False) 'No Log File
        Finally
            SQLScalarCnn.Close()
            cmdSQL = Nothing
            SQLScalarCnn = Nothing
        End Try
    End Function

    Friend Function ExecSQLDRCustom(ByVal strSQL As String, ByRef DT As DataTable, ByVal DataConnStr As String, Optional ByVal TimeoutSecs As Integer = 240, Optional ByVal DoNotLogError As Boolean = False, Optional ByRef SQLErrMsg As String = "") As Integer
        'DataTable Version
        'Assuming that any error is due to invalid SQL script, the table, columns, etc are dynamically generated
        'Error handling using Try/Catch is not used here due to performance issues
        'Error trapping is usually not required, however if using dynamic data you need it to prevent run-time error
        'Problem of using Try/Catch is that it is not optimized. In this case, we will default our error code to first occured to be -1, if success then set to 0 (like VB6 On Error Resume...)
        'This sub DOES NOT cater output parameters
        On Error GoTo L1
        SQLErrMsg = ""
        Dim CmdAdp As New SqlDataAdapter(strSQL, DataConnStr)
        CmdAdp.SelectCommand.CommandTimeout = TimeoutSecs
        If DT Is Nothing Then DT = New DataTable
        ExecSQLDRCustom = CmdAdp.Fill(DT)
L0:
        CmdAdp = Nothing
        Exit Function
L1:
        ExecSQLDRCustom = -1
        SQLErrMsg = "ExecSQLDRCustom (DataTable) Err ErrNo/Msg: " & Err.Number & " / " & Err.Description
        If DoNotLogError Then GoTo L0
        If Err.Number = -2 Then
            MainP.ModuleLog(SQLErrMsg & vbCrLf & "   SQL: " & strSQL, modLogging.SeverityLvl.ErrorNotify, True, True) 'Log File on Timeout error
        Else
            MainP.ModuleLog(SQLErrMsg & vbCrLf & "   SQL: " & strSQL, modLogging.SeverityLvl.ErrorNotify, False, False) 'No Log File
        End If
        GoTo L0
    End Function
    Friend Function ExecSQLDRCustom(ByVal strSQL As String, ByRef DS As DataSet, ByVal DataConnStr As String, Optional ByVal TimeoutSecs As Integer = 240, Optional ByVal DoNotLogError As Boolean = False, Optional ByRef SQLErrMsg As String = "") As Integer
        'DataSet version
        'Assuming that any error is due to invalid SQL script, the table, columns, etc are dynamically generated
        'Error handling using Try/Catch is not used here due to performance issues
        'Error trapping is usually not required, however if using dynamic data you need it to prevent run-time error
        'Problem of using Try/Catch is that it is not optimized. In this case, we will default our error code to first occured to be -1, if success then set to 0 (like VB6 On Error Resume...)
        'This sub DOES NOT cater output parameters
        On Error GoTo L1
        SQLErrMsg = ""
        Dim CmdAdp As New SqlDataAdapter(strSQL, DataConnStr)
        CmdAdp.SelectCommand.CommandTimeout = TimeoutSecs
        If DS Is Nothing Then DS = New DataSet
        ExecSQLDRCustom = CmdAdp.Fill(DS)
L0:
        CmdAdp = Nothing
        Exit Function
L1:
        ExecSQLDRCustom = -1
        SQLErrMsg = "ExecSQLDRCustom (DataSet) Err ErrNo/Msg: " & Err.Number & " / " & Err.Description
        If DoNotLogError Then GoTo L0
        If Err.Number = -2 Then
            MainP.ModuleLog(SQLErrMsg & vbCrLf & "   SQL: " & strSQL, modLogging.SeverityLvl.ErrorNotify, True, True) 'Log File on Timeout error
        Else
            MainP.ModuleLog(SQLErrMsg & vbCrLf & "   SQL: " & strSQL, modLogging.SeverityLvl.ErrorNotify, False, False) 'No Log File
        End If
        GoTo L0
    End Function

    Friend Function ExecSQLSPNonQueryCustom(ByVal SPName As String, ByRef SQLParams() As SqlClient.SqlParameter, ByVal DataConnStr As String, Optional ByVal TimeoutSecs As Integer = 240, Optional ByVal DoNotLogError As Boolean = False, Optional ByRef SQLErrMsg As String = "") As Integer
        'Assuming that any error is due to invalid SQL script, the table, columns, etc are dynamically generated
        'Error trapping is usually not required, however if using dynamic data you need it to prevent run-time error
        'This sub DOES NOT cater output parameters
        SQLErrMsg = ""
        Dim SQLNonQCnn As SqlConnection = Nothing
        Dim cmdSQL As SqlCommand
        Try
            SQLNonQCnn = New SqlConnection(DataConnStr)
            cmdSQL = New SqlCommand(SPName, SQLNonQCnn)
            cmdSQL.CommandTimeout = TimeoutSecs
            cmdSQL.CommandType = CommandType.StoredProcedure
            cmdSQL.Parameters.AddRange(SQLParams)
            SQLNonQCnn.Open()
            ExecSQLSPNonQueryCustom = cmdSQL.ExecuteNonQuery
        Catch SQLE As SqlException
            ExecSQLSPNonQueryCustom = -1
            SQLErrMsg = "ExecSQLSPNonQueryCustom Err LineNo: " & SQLE.LineNumber & " ErrNo/Msg: " & SQLE.Number & " / " & SQLE.Message
            If DoNotLogError = False Then
                If SQLE.Number = -2 Then
                    MainP.ModuleLog(SQLErrMsg & vbCrLf & "   SPName: " & SPName, modLogging.SeverityLvl.ErrorNotify, True, True) 'Log File on Timeout error
                Else
                    MainP.ModuleLog(SQLErrMsg & vbCrLf & "   SPName: " & SPName, modLogging.SeverityLvl.ErrorNotify, False, False) 'No Log File
                End If
            End If
        Catch SqlE As Exception
            ExecSQLSPNonQueryCustom = -1
            SQLErrMsg = "ExecSQLSPNonQueryCustom Err ErrMsg: " & SqlE.Message
            If Not DoNotLogError Then MainP.ModuleLog(SQLErrMsg & vbCrLf & "   SPName: " & SPName, modLogging.SeverityLvl.ErrorNotify, False, False) 'No Log File
        Finally
            SQLNonQCnn.Close()
            cmdSQL = Nothing
            SQLNonQCnn = Nothing
        End Try
    End Function

    Friend Function ExecSQLSPDRCustom(ByVal SPName As String, ByRef SQLParams() As SqlClient.SqlParameter, ByRef DT As DataTable, ByVal DataConnStr As String, Optional ByVal TimeoutSecs As Integer = 240, Optional ByVal DoNotLogError As Boolean = False, Optional ByRef SQLErrMsg As String = "") As Integer
        'Assuming that any error is due to invalid SQL script, the table, columns, etc are dynamically generated
        'Error trapping is usually not required, however if using dynamic data you need it to prevent run-time error
        'This sub DOES NOT cater output parameters
        SQLErrMsg = ""
        Dim SQLNonQCnn As SqlConnection = Nothing, cmdSQL As SqlCommand, CmdAdp As SqlDataAdapter
        Try
            SQLNonQCnn = New SqlConnection(DataConnStr)
            cmdSQL = New SqlCommand(SPName, SQLNonQCnn)
            cmdSQL.CommandTimeout = TimeoutSecs
            cmdSQL.CommandType = CommandType.StoredProcedure
            cmdSQL.Parameters.AddRange(SQLParams)
            CmdAdp = New SqlDataAdapter
            CmdAdp.SelectCommand = cmdSQL
            If DT Is Nothing Then DT = New DataTable
            SQLNonQCnn.Open()
            ExecSQLSPDRCustom = CmdAdp.Fill(DT)
        Catch SQLE As SqlException
            ExecSQLSPDRCustom = -1
            SQLErrMsg = "ExecSQLSPDRCustom Err LineNo: " & SQLE.LineNumber & " ErrNo/Msg: " & SQLE.Number & " / " & SQLE.Message
            If DoNotLogError = False Then
                If SQLE.Number = -2 Then
                    MainP.ModuleLog(SQLErrMsg & vbCrLf & "   SPName: " & SPName, modLogging.SeverityLvl.ErrorNotify, True, True) 'Log File on Timeout error
                Else
                    MainP.ModuleLog(SQLErrMsg & vbCrLf & "   SPName: " & SPName, modLogging.SeverityLvl.ErrorNotify, False, False) 'No Log File
                End If
            End If
        Catch SqlE As Exception
            ExecSQLSPDRCustom = -1
            SQLErrMsg = "ExecSQLSPDRCustom Err ErrMsg: " & SqlE.Message
            If Not DoNotLogError Then MainP.ModuleLog(SQLErrMsg & vbCrLf & "   SPName: " & SPName, modLogging.SeverityLvl.ErrorNotify, False, False) 'No Log File
        Finally
            SQLNonQCnn.Close()
            cmdSQL = Nothing
            SQLNonQCnn = Nothing
            CmdAdp = Nothing
        End Try
    End Function

    Friend Function ExecSQLBulkCopyCustom(ByRef SourceDT As DataTable, ByVal DestTableName As String, ByVal SrcCol() As String, ByVal DestCol() As String, ByVal DestDataConnStr As String, Optional ByVal DoNotLogError As Boolean = False, Optional ByRef SQLErrMsg As String = "") As Integer
        'After accepting all inputs, the dt Source values will be inserted into the Dest table using ConnStr. 
        'Use SrcCol() and DestCol() to provide a mapping of the source column to the destination column, 
        'or null value to both to map them automatically by order of column.
        'RowsAffected = -1 on error
        Dim BulkCopy As SqlBulkCopy, DestConn As SqlConnection = Nothing
        Dim RowsAffected As Integer = 0, i As Integer
        SQLErrMsg = ""
        DestConn = Nothing
        BulkCopy = Nothing
        Try
            DestConn = New SqlConnection(DestDataConnStr)
            DestConn.Open()
            BulkCopy = New SqlBulkCopy(DestConn)
            BulkCopy.DestinationTableName = DestTableName
            If SrcCol IsNot Nothing Then
                For i = LBound(SrcCol) To UBound(SrcCol)
                    BulkCopy.ColumnMappings.Add(SrcCol(i), DestCol(i))
                Next
            End If
            BulkCopy.WriteToServer(SourceDT)
            RowsAffected = SourceDT.Rows.Count 'only possible to returns the number of rows in the source dt, B4 the load, SqlBulkCopy is quite a black box
        Catch SQLE As SqlException
            SQLErrMsg = "ExecSQLBulkCopyCustom Err LineNo: " & SQLE.LineNumber & " ErrNo/Msg: " & SQLE.Number & " / " & SQLE.Message
            If DoNotLogError = False Then
                If SQLE.Number = -2 Then
                    MainP.ModuleLog(SQLErrMsg & vbCrLf & "   DestTableName: " & DestTableName, modLogging.SeverityLvl.ErrorNotify, True, True) 'Log File on Timeout error
                Else
                    MainP.ModuleLog(SQLErrMsg & vbCrLf & "   DestTableName: " & DestTableName, modLogging.SeverityLvl.ErrorNotify, False, False) 'No Log File
                End If
            End If
            RowsAffected = -1
        Catch SqlE As Exception
            SQLErrMsg = "ExecSQLBulkCopyCustom Err ErrMsg: " & SqlE.Message
            If Not DoNotLogError Then MainP.ModuleLog(SQLErrMsg & vbCrLf & "   DestTableName: " & DestTableName, modLogging.SeverityLvl.ErrorNotify, False, False) 'No Log File
            RowsAffected = -1
        Finally
            If BulkCopy IsNot Nothing Then BulkCopy.Close()
            If DestConn IsNot Nothing Then DestConn.Close()
            BulkCopy = Nothing
            DestConn = Nothing
        End Try
        Return RowsAffected
    End Function

    Friend Function CheckNaughtySQL(ByVal strSQL As String, Optional ByVal DenyEXEC As Boolean = True) As Boolean
        If InStr(strSQL, "--", vbTextCompare) <= 0 AndAlso
            InStr(strSQL, "/*", vbTextCompare) <= 0 AndAlso
            InStr(strSQL, "*/", vbTextCompare) <= 0 AndAlso
            InStr(strSQL, "ALTER ", vbTextCompare) <= 0 AndAlso
            InStr(strSQL, "DROP ", vbTextCompare) <= 0 AndAlso
            (DenyEXEC = False OrElse InStr(strSQL, "EXEC ", vbTextCompare) <= 0) AndAlso
            (InStr(strSQL, "INSERT ", vbTextCompare) <= 0 AndAlso InStr(strSQL, "DELETE ", vbTextCompare) <= 0) Then Return False
        Return True
    End Function

#End Region

#Region "SQL / DB sanitation and char not allowed removal"
    'Check if SELECT SQL statement is valid (not sanitized statements from VisualSQLSel/VSS and DBGridSQLSel/DGSS, just simple verification that the string does not contain SQL startline --, SQL inline /* etc)
    Friend Function CheckSanitizeSelectSQL(ByVal SelectSQL As String) As String
        If SelectSQL Is Nothing Then Return "" 'Do nothing on invalid string
        If InStr(SelectSQL, "--") > 0 Then Return "" 'return nothing as SELECT are supposedly sanitized already via VSS and DGSS except for /*,*/ and -- SQL options
        If InStr(SelectSQL, "/*") > 0 Then Return ""
        If InStr(SelectSQL, "*/") > 0 Then Return ""
        Return SelectSQL
    End Function

    'Remove xml troublesome characters, by removing everything from the string except the most common acceptable characters.
    Friend Function RemoveTroublesomeXMLCharacters(ByVal inString As String) As String
        If inString Is Nothing Then Return Nothing
        Dim current As Char
        Dim BuildString As New System.Text.StringBuilder
        For i As Integer = 0 To inString.Length - 1
            current = inString(i)
            If System.Xml.XmlConvert.IsXmlChar(current) Then
                BuildString.Append(current)
            End If
        Next
        Return BuildString.ToString
    End Function

    'Input Sanitization
    Friend Function CheckSanitizeDBObj(ByVal DBObjName As String, Optional ByVal AddDBObjBracketing As Boolean = True, Optional ByVal AllowPrefix As Boolean = True, Optional ByVal RaiseError As Boolean = True) As String
        'this function is mainly for reserve word errors in MSSQL (so if already bracketed then will assume already valid!)
        'This function will not remove [] bracketing from DBObjName
        'But, if AddDBObjBracketing setting is false then will still insert a Dot prefix for standard [Object.table] format.
        If DBObjName Is Nothing Then Return ""
        If Len(DBObjName) = 0 Then Return ""

        'Remove all extensions of SQL escape sequences first
        'SQL coding standard prohibits a [object.table] type name to be written as [object].[table] as it is considered sloppy coding
        'Therefore, for more efficient padding, the order of removal should be the following:
        '-- fully explained
        '; fully explains a sql statement ended
        '/* [*\] double sloppy and inefficient coding
        '| 
        '' reduce to single ' to cause soft error (most times it is coding error?) or some queries like rem but mostly a coding error
        If RaiseError Then
            If InStr(DBObjName, "--") > 0 Then Err.Raise(10001,, "Illegal character in DBObjName")
            If InStr(DBObjName, ";") > 0 Then Err.Raise(10001,, "Illegal character in DBObjName")
            If InStr(DBObjName, "/*") > 0 Then Err.Raise(10001,, "Illegal character in DBObjName")
            If InStr(DBObjName, "*\") > 0 Then Err.Raise(10001,, "Illegal character in DBObjName")
            If InStr(DBObjName, "|") > 0 Then Err.Raise(10001,, "Illegal character in DBObjName")
            If InStr(DBObjName, "'") > 0 Then Err.Raise(10001,, "Illegal character in DBObjName")
        Else
            DBObjName = Replace(DBObjName, "--", "")
            DBObjName = Replace(DBObjName, ";", "")
            DBObjName = Replace(DBObjName, "/*", "")
            DBObjName = Replace(DBObjName, "*\", "")
            DBObjName = Replace(DBObjName, "|", "")
            DBObjName = Replace(DBObjName, "'", "")
        End If
        If AddDBObjBracketing Then
            Dim ssr() As String
            'Remove all extensions
            If InStr(DBObjName, "].[") > 0 Then
                DBObjName = Replace(DBObjName, "].[", "|")
                DBObjName = Replace(DBObjName, "[", "")
                DBObjName = Replace(DBObjName, "]", "")
                ssr = Split(DBObjName, "|")
            Else
                DBObjName = Replace(DBObjName, "[", "")
                DBObjName = Replace(DBObjName, "]", "")
                ssr = Split(DBObjName, ".")
            End If
            If UBound(ssr) = 0 Or (AllowPrefix = False) Then Return ("[" & ssr(0) & "]") Else Return ("[" & ssr(0) & "].[" & ssr(1) & "]")
        Else
            Return DBObjName
        End If
    End Function

    Friend Function CheckSanitizeField(ByVal Fieldname As String, Optional ByVal AllowFieldPrefix As Boolean = False) As String
        Return CheckSanitizeDBObj(Fieldname, True, AllowFieldPrefix, True)
    End Function

    Friend Function SanitizeField(ByVal Fieldname As String, Optional ByVal MaxLength As Integer = 30, Optional ByVal AddFieldBracketing As Boolean = True) As String
        'Remove extended character, bracketting, Dot Prefixing f.eg. [field1],[field2] => Field1
        'SanitizeField of more than Max SQL Column Name Length is not recommended and cause error
        On Error Resume Next
        If MaxLength > 0 Then Fieldname = Left(Fieldname, MaxLength)
        Return CheckSanitizeDBObj(Fieldname, AddFieldBracketing, False, False)
    End Function

    'Removes everything that is not 0-9 a-z A-Z _ or -
    Friend Function OnlyAlphaNum(ByVal InputStr As String) As String
        Return Regex.Replace(InputStr, "[^a-zA-Z0-9_\-]", "")
    End Function

#End Region

#Region "NZ functions"
    'Convert empty string to DBNull, else return the string
    Friend Function StrNZ(ByVal Value As String) As Object
        On Error Resume Next
        If Len(Value) = 0 Then Return DBNull.Value Else Return Value
    End Function

    'Convert null value to default
    Friend Function NZStr(ByVal Value As Object, Optional ByVal DefaultStr As String = "") As String
        On Error Resume Next
        NZStr = DefaultStr
        If IsDBNull(Value) = False Then
            If Value IsNot Nothing Then
                NZStr = CStr(Value)
            End If
        End If
    End Function

    'Convert null value to default
    Friend Function NZInt(ByVal Value As Object, Optional ByVal DefaultInt As Integer = 0) As Integer
        On Error Resume Next
        NZInt = DefaultInt
        If IsDBNull(Value) = False Then
            If Value IsNot Nothing Then
                NZInt = CInt(Value)
            End If
        End If
    End Function

    'Convert null value to default
    Friend Function NZLng(ByVal Value As Object, Optional ByVal DefaultLng As Long = 0) As Long
        On Error Resume Next
        NZLng = DefaultLng
        If IsDBNull(Value) = False Then
            If Value IsNot Nothing Then
                NZLng = CLng(Value)
            End If
        End If
    End Function

    'Convert null value to default
    Friend Function NZByte(ByVal Value As Object, Optional ByVal DefaultByte As Byte = 0) As Byte
        On Error Resume Next
        NZByte = DefaultByte
        If IsDBNull(Value) = False Then
            If Value IsNot Nothing Then
                NZByte = CByte(Value)
            End If
        End If
    End Function

    'Convert null value to default
    Friend Function NZSng(ByVal Value As Object, Optional ByVal DefaultSng As Single = 0) As Single
        On Error Resume Next
        NZSng = DefaultSng
        If IsDBNull(Value) = False Then
            If Value IsNot Nothing Then
                NZSng = CSng(Value)
            End If
        End If
    End Function

    'Convert null value to default
    Friend Function NZDbl(ByVal Value As Object, Optional ByVal DefaultDbl As Double = 0) As Double
        On Error Resume Next
        NZDbl = DefaultDbl
        If IsDBNull(Value) = False Then
            If Value IsNot Nothing Then
                NZDbl = CDbl(Value)
            End If
        End If
    End Function

    'Convert null value to default
    Friend Function NZDec(ByVal Value As Object, Optional ByVal DefaultValue As Decimal = 0) As Decimal
        On Error Resume Next
        NZDec = DefaultValue
        If IsDBNull(Value) = False Then
            If Value IsNot Nothing Then
                NZDec = CDec(Value)
            End If
        End If
    End Function

    'Convert null value to default
    Friend Function NZDate(ByVal Value As Object, ByVal DefaultDate As Date) As Date
        On Error Resume Next
        NZDate = DefaultDate
        If IsDBNull(Value) = False Then
            If Value IsNot Nothing Then
                NZDate = CDate(Value)
            End If
        End If
    End Function

    'Convert null value to default, parse to date based on DateFormat
    Friend Function NZDate(ByVal Value As Object, ByVal DefaultDate As Date, ByVal DateFormat As String) As Date
        On Error Resume Next
        NZDate = DefaultDate
        If IsDBNull(Value) = False Then
            If Value IsNot Nothing Then
                NZDate = Date.ParseExact(CStr(Value), DateFormat, CultureInfo.InvariantCulture)
            End If
        End If
    End Function

    'Convert null value to default
    Friend Function NZBool(ByVal Value As Object, Optional ByVal DefaultValue As Boolean = False) As Boolean
        On Error Resume Next
        NZBool = DefaultValue
        If IsDBNull(Value) = False Then
            If Value IsNot Nothing Then
                NZBool = CBool(Value)
            End If
        End If
    End Function

    'Convert null value to default
    Friend Function NZGuid(ByVal Value As Object, Optional ByVal DefaultValue As Guid = Nothing) As Guid
        On Error GoTo L0
        If IsDBNull(Value) = False Then
            If Value IsNot Nothing Then
                If TypeOf (Value) Is Guid Then Return CType(Value, Guid) 'No parse required
                Return System.Guid.Parse(Value) 'parse as string
            End If
        End If
L0:
        Return DefaultValue
    End Function
#End Region

End Module
