' Decides which page the page's content element loads, then builds the top menu and submenus the
' current login may see. Page_Load picks the source in a fixed order: a one-shot redirect kept in
' a cookie, then the last page from the CurPage cookie, then the login page. It highlights the
' matching top menu through a startup script. On first load it either sends mobile visitors to the
' mobile page or shows login state and calls UpdateMenu. UpdateMenu walks permission rows and uses
' GenTopMenu, GenSubMenu and genBreadCrumbFromMenuName for the markup, and IsLocalFrameUrl checks
' any cookie-supplied URL before it becomes the source.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text.RegularExpressions
Imports InfoSoftGlobal

Public Class MyMenu2
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents hid As Global.System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents litTopMenu As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents lblUsername As Global.System.Web.UI.WebControls.Label
    Protected WithEvents dvLogin As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents hlnkLogin As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents dvLogout As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents hlnkLogOut As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents options As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents litSubMenu As Global.System.Web.UI.WebControls.Literal
    ''' <summary>
    ''' Element whose src attribute Page_Load sets to choose the page shown in the content area; the
    ''' same value drives the top-menu highlight.
    ''' </summary>
    Protected WithEvents Content As Global.System.Web.UI.HtmlControls.HtmlContainerControl

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents btnTogView As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lblWelcome As Global.System.Web.UI.WebControls.Label

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A Redirect query value is stored in a cookie and the browser is sent back to index.aspx,
        ' so the next request picks it up in the branch below.
        If Len(Request.QueryString("Redirect")) > 0 Then
            SaveCookieSetting("IGWAS", "redirect2", Request.QueryString("Redirect"), 100)
            Response.Redirect("index.aspx")
            HttpContext.Current.ApplicationInstance.CompleteRequest()
        End If
        ' The stored redirect wins over CurPage. It is cleared after one use, so later loads fall
        ' through to CurPage or the login page.
        If Len(GetCookieSetting("IGWAS", "redirect2", "")) > 0 Then
            Dim redirectUrl As String = GetCookieSetting("IGWAS", "redirect2", "")
            If IsLocalFrameUrl(redirectUrl) Then
                Content.Attributes("src") = redirectUrl
            Else
                Content.Attributes("src") = GetReqAppPath() & LoginPage
            End If
            SaveCookieSetting("IGWAS", "redirect2", "", 100)
        ElseIf HttpContext.Current.Request.Cookies("CurPage") IsNot Nothing Then
            Dim curPageUrl As String = Server.UrlDecode(Request.Cookies("CurPage").Value)
            ' CurPage is honoured only for a logged-in user (login ID above zero) and only when it
            ' resolves to this host; otherwise the login page is shown.
            If GetCurrentLoginID() > 0 AndAlso IsLocalFrameUrl(curPageUrl) Then
                Content.Attributes("src") = curPageUrl
            Else
                Content.Attributes("src") = GetReqAppPath() & LoginPage
            End If
        Else
            Content.Attributes("src") = GetReqAppPath() & LoginPage
        End If
        Dim TopMenuReference As String = ""
        ' The resolved src is a full path including the application path, which
        ' GetTopMenuReference strips before matching.
        If GetTopMenuReference(Content.Attributes("src"), TopMenuReference) Then
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "syncMenu", "<script>SelCur('" & TopMenuReference & "');</script>")
        End If
        ' On postbacks the content source and highlight are still recomputed, but the login
        ' display and menus are not rebuilt here.
        If Not Page.IsPostBack Then
            ' VB's And does not short-circuit, so all three checks run on every first load.
            If HasMobileAccess And IsMobileAccess() And _
            GetMobileAccessPreference() <> MobileAccessPref.PreferDefault Then
                If Len(GetCurContext()) <= 0 Then
                    SetCurContext(MobileContext)
                End If
                Content.Attributes("src") = ""
                Response.Redirect("index_Mobile.aspx")
            Else
                If GetCurrentLoginID() > 0 Then
                    lblUsername.Text = GetCurrentDispName()

                    dvLogout.Visible = True
                    hlnkLogOut.Visible = True
                    options.Visible = True
                Else
                    lblUsername.Text = "Guest"

                    dvLogout.Visible = False
                    hlnkLogOut.Visible = False
                    options.Visible = False
                End If
                ' Login controls are always the inverse of the logout controls, so exactly one of
                ' the two is shown.
                dvLogin.Visible = Not dvLogout.Visible
                hlnkLogin.Visible = Not hlnkLogOut.Visible

                UpdateMenu(GetCurrentLoginID)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Finds a menu name among the current login's permissions whose RelativeURL starts with the
    ''' given path, and turns its first segment into a top-link id. For example, "My Stuff\Orders"
    ''' gives "lnkMyStuff", which matches the id GenTopMenu builds. If no row matches, the function
    ''' ends without Return and yields False.
    ''' </summary>
    Private Function GetTopMenuReference(ByVal Path As String, ByRef TopMenuReference As String) As Boolean
        Dim strSQL As String = "SELECT TOP 1 tsgp.MenuName " & _
                    "FROM tblSecGroupPermissions tsgp " & _
                    "INNER JOIN tblSecGroupPersons tsgps ON tsgps.SecGroupID = tsgp.SecGroupID " & _
                    "WHERE LEN(ISNULL(tsgp.MenuName, '')) > 0 " & _
                        "AND RelativeURL LIKE " & SQLQuotes(Replace(Path, GetReqAppPath(), "", 1, 1, CompareMethod.Text) & "%", DBType.DBStringN) & " " & _
                        "AND tsgps.LoginID = " & GetCurrentLoginID()
        Dim rtnstr As String = NZStr(ExecSQLScalar(strSQL, 240, False, ""), "")
        If Len(rtnstr) > 0 Then
            TopMenuReference = "lnk" & Replace(Split(rtnstr, "\")(0), " ", "")
            Return True
        End If
    End Function
    ''' <summary>
    ''' Fills litTopMenu and litSubMenu from permission rows for the login or the guest group. The
    ''' loop relies on the ORDER BY MenuName, which places a top-level name such as "Reports" ahead
    ''' of its "Reports\..." children. It always returns an empty string.
    ''' </summary>
    Private Function UpdateMenu(ByVal LoginID As Integer) As String
        Dim errstr As String = ""
        Dim dt As DataTable = Nothing
        Dim dr As DataRow = Nothing
        Dim strTopMenuAdd As String = ""
        Dim preMenuFrame As String = ""
        Dim preURL As String = ""
        Dim lastStrSubMenu As String = ""
        Dim strSubMenu As String = ""
        Dim index As Int16
        Dim strSQL As String
        ' When a context is set, rows tagged {context} or {All} qualify. Otherwise only rows with
        ' no context or tagged {All} qualify.
        If Len(GetCurContext()) > 0 Then
            strSQL = "SELECT DISTINCT tblSecGroupPermissions.MenuName, tblSecGroupPermissions.RelativeURL, tblSecGroupPermissions.MenuType, " & _
                       "tblSecGroupPermissions.TargetFrame, " & _
                       "ISNULL(tblSecGroupPermissions.DefaultCss,'') AS DefaultCSS, " & _
                       "ISNULL(tblSecGroupPermissions.MouseOverCss,'') AS MouseOverCSS " & _
                       "FROM tblSecGroupPermissions INNER JOIN tblSecGroups ON tblSecGroupPermissions.SecGroupID = tblSecGroups.SecGroupID " & _
                       "LEFT OUTER JOIN tblSecGroupPersons ON tblSecGroups.SecGroupID = tblSecGroupPersons.SecGroupID " & _
                       "WHERE (LEN(tblSecGroupPermissions.MenuName)>0) AND ((tblSecGroupPersons.LoginID=" & LoginID & ") OR (tblSecGroupPermissions.SecGroupID=" & GuestGroupID & ")) AND (tblSecGroupPermissions.Context LIKE " & SQLQuotes("%{" & GetCurContext() & "}%", DBType.DBStringN) & " OR tblSecGroupPermissions.Context LIKE N'%{All}%') " & _
                       "ORDER BY tblSecGroupPermissions.MenuName"
        Else
            strSQL = "SELECT DISTINCT tblSecGroupPermissions.MenuName, tblSecGroupPermissions.RelativeURL, tblSecGroupPermissions.MenuType, " & _
                       "tblSecGroupPermissions.TargetFrame, " & _
                       "ISNULL(tblSecGroupPermissions.DefaultCss,'') AS DefaultCSS, " & _
                       "ISNULL(tblSecGroupPermissions.MouseOverCss,'') AS MouseOverCSS " & _
                       "FROM tblSecGroupPermissions INNER JOIN tblSecGroups ON tblSecGroupPermissions.SecGroupID = tblSecGroups.SecGroupID " & _
                       "LEFT OUTER JOIN tblSecGroupPersons ON tblSecGroups.SecGroupID = tblSecGroupPersons.SecGroupID " & _
                       "WHERE (LEN(tblSecGroupPermissions.MenuName)>0) AND ((tblSecGroupPersons.LoginID=" & LoginID & ") OR (tblSecGroupPermissions.SecGroupID=" & GuestGroupID & ")) AND (LEN(ISNULL(tblSecGroupPermissions.Context, ''))=0 OR tblSecGroupPermissions.Context LIKE N'%{All}%') " & _
                       "ORDER BY tblSecGroupPermissions.MenuName"
        End If

        ' If the query call does not return a positive value, both literals are set to empty
        ' strings.
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            Dim dtrowLast As DataRow
            ' Sentinel row added after the real rows. Its non-empty DefaultCss makes the loop
            ' flush the last group's submenu, and its name "last" stops it from becoming a top
            ' link.
            dtrowLast = dt.NewRow
            dtrowLast("MenuName") = "last"
            dtrowLast("DefaultCss") = "last"
            dt.Rows.Add(dtrowLast)
            Dim menuname As String
            For Each dr In dt.Rows
                menuname = NZStr(dr("MenuName"), "")
                If InStr(menuname, "\") > 0 Then

                    ' A child is kept only if its first segment exactly matches the current
                    ' top-level name. Children of skipped or unknown parents are dropped.
                    If preMenuFrame = Split(menuname, "\")(0) Then
                        strSubMenu &= GenSubMenu(menuname, GetReqAppPath & NZStr(dr("RelativeURL"), ""), NZStr(dr("DefaultCSS"), ""), "", NZStr(dr("TargetFrame"), ""), index)
                    End If
                Else
                    ' A top-level row with an empty DefaultCSS is ignored entirely and does not
                    ' start a new group.
                    If Len(NZStr(dr("DefaultCSS"), "")) > 0 Then

                        ' Closes the previous group: its id is that top link's id plus "s", its
                        ' Home entry links to the parent's URL, and the collected children follow.
                        lastStrSubMenu &= "<div class='submenu' id='lnk" & RemSpaces(preMenuFrame) & "s' style='display:none'>" & _
                            "<ul>" & _
                            "<li class='first curlink'><a href='#' class='SubLink' onclick=""javascript:LinkTo('" & preURL & "',this);return false""><DIV class='SubIcon DefaultHome'></DIV>Home</a>" & _
                            "<span class=""breadcrumb"">" & genBreadCrumbFromMenuName(preMenuFrame) & "</span></li>" & _
                            strSubMenu & _
                            "</ul>" & _
                            "</div>"
                        strSubMenu = ""
                        If NZStr(dr("MenuName"), "") <> "last" Then
                            preMenuFrame = NZStr(dr("MenuName"), "")
                            preURL = GetReqAppPath() & NZStr(dr("RelativeURL"), "")
                            ' Index starts at 0, so the first top link gets 1. Later children
                            ' receive it for their popup variable names.
                            index += 1
                            strTopMenuAdd &= GenTopMenu(NZStr(dr("MenuName"), ""), preURL, NZStr(dr("DefaultCSS"), ""), index)
                        End If
                    End If
                End If
            Next
        End If
        litTopMenu.Text = strTopMenuAdd
        litSubMenu.Text = lastStrSubMenu
        dr = Nothing
        dt = Nothing
        Return errstr
    End Function
    ''' <summary>
    ''' Only names with exactly two segments (one backslash) produce an item; deeper or flat names
    ''' return an empty string.
    ''' </summary>
    Private Function GenSubMenu(ByVal MenuName As String, ByVal LinkURL As String, ByVal DefaultCSS As String, ByVal MouseOverCSS As String, ByVal TargetFrame As String, ByVal index As Int16) As String
        Dim retString As String = ""
        Dim path() As String = Split(MenuName, "\")
        Dim onClick As String = ""
        If path.Length = 2 Then
            ' Strips every non-alphanumeric character; "Reports\Sales Q1" becomes
            ' "ReportsSalesQ1". The result is used as the icon class when no DefaultCSS is given,
            ' and inside the popup variable name.
            Dim name As String = Regex.Replace(MenuName, "[^a-zA-Z0-9]", "")
            If Len(DefaultCSS) = 0 Then
                DefaultCSS = name
            End If
            Dim txt As String = "<DIV class='SubIcon " & DefaultCSS & "'></DIV>" & HttpUtility.HtmlEncode(path(1))
            If Len(TargetFrame) > 0 Then
                Dim tarindex As Integer = InStr(TargetFrame, "|")
                ' Text after the first "|" becomes the window.open feature string. With
                ' TargetFrame "new|width=800" and index 3, the popup opens as "MP3ReportsSalesQ1"
                ' with features "width=800".
                If tarindex > 0 Then
                    Dim newWinVar As String = "MP" & index & name
                    onClick = """javascript:var " & newWinVar & " = window.open('" & LinkURL & "','" & newWinVar & "','" & Right(TargetFrame, Len(TargetFrame) - tarindex) & "');" & newWinVar & ".focus();return false;"""
                End If
            Else
                onClick = """javascript:LinkTo('" & LinkURL & "',this);return false"""
            End If
            retString = retString & vbCrLf & "<li><a href='#' class='SubLink' onclick=" & onClick & ">" & txt & "</a><span class=""breadcrumb"">" & genBreadCrumbFromMenuName(MenuName) & "</span></li>"

        End If
        Return retString
    End Function
    ''' <summary>
    ''' Joins the trimmed segments with " \ ", so "Reports\ Sales " gives "Reports \ Sales". The
    ''' result is HTML-encoded once at the end.
    ''' </summary>
    Private Function genBreadCrumbFromMenuName(ByVal MenuName As String) As String
        Dim strBreadCrumb As String = ""
        Dim menus() As String = Split(MenuName, "\")
        For i = 0 To menus.Length - 1
            strBreadCrumb &= IIf(Len(strBreadCrumb) = 0, "", " \ ") & menus(i).Trim(New Char() {" "c})
        Next
        Return HttpUtility.HtmlEncode(strBreadCrumb)
    End Function
    Private Function GenTopMenu(ByVal MenuName As String, ByVal LinkURL As String, ByVal DefaultCSS As String, ByVal index As Int16) As String
        Dim retstr As String
        ' This id must equal the "lnk" value GetTopMenuReference derives and the prefix of the
        ' submenu div ids in UpdateMenu, since all three strip spaces the same way.
        Dim name As String = "lnk" & RemSpaces(MenuName)
        retstr = vbCrLf & "<a id=""" & name & """ href=""javascript:SelCur('" & name & "','" & LinkURL & "')"" class='link'>" & _
                 "<DIV class='linkcrvL'><DIV class='linkcrvR'><DIV class='linktxt'><DIV class='Icon " & DefaultCSS & "'></DIV>" & _
                 "<span class=""text"">" & HttpUtility.HtmlEncode(MenuName) & "</span></DIV></DIV></DIV></a>"
        Return retstr
    End Function
    Private Function RemSpaces(ByVal str As String) As String
        Return Replace(str, " ", "")
    End Function
    ''' <summary>
    ''' Accepts a URL for the content element only if it resolves to http or https on the current
    ''' request's host, compared case-insensitively. The port is not compared.
    ''' </summary>
    Private Function IsLocalFrameUrl(ByVal url As String) As Boolean
        If Len(url) = 0 Then Return False
        For Each c As Char In url
            ' Control characters are rejected before trimming, so they cannot be hidden inside or
            ' around the value.
            If Char.IsControl(c) Then Return False
        Next
        Dim trimmed As String = url.Trim()
        ' Browsers may treat a leading backslash like a slash, so "\\" or "/\" could name another
        ' host; both forms are refused outright.
        If trimmed.StartsWith("\") OrElse trimmed.StartsWith("/\") Then Return False
        Dim target As Uri = Nothing
        ' Relative values resolve against the current request URL, so "page.aspx" passes. A
        ' protocol-relative URL naming another host fails the host check below.
        If Not Uri.TryCreate(Request.Url, trimmed, target) Then Return False
        Return (target.Scheme = Uri.UriSchemeHttp OrElse target.Scheme = Uri.UriSchemeHttps) AndAlso _
            String.Equals(target.Host, Request.Url.Host, StringComparison.OrdinalIgnoreCase)
    End Function
End Class
