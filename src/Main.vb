Imports System.Data.SqlClient
Imports System.Web

'Session, access and account logic: settings (InitApp), the request guard's checks, log-in/log-out,
'impersonation and the user/group/resource maintenance used by the admin pages.
Module Main

    ''' <summary>
    ''' Stored as an integer in the IGWAS cookie. GetMobileAccessPreference returns PreferDefault
    ''' only when the cookie holds 1; any other value, or no cookie, gives PreferMobile.
    ''' </summary>
    Friend Enum MobileAccessPref
        PreferMobile = 0
        PreferDefault = 1
    End Enum

    ''' <summary>
    ''' Serialises InitApp. AllInitted is tested inside the lock, so a caller that waited while
    ''' another loaded the settings returns True at once instead of loading them again.
    ''' </summary>
    Private ReadOnly _InitLock As New Object
    'Session keys of a log-in that waits for its passkey (EnhKeyChk) or the usage terms
    Private ReadOnly _LoginProcessKeys() As String = {"EnhKeyChk", "LP_LoginID", "LP_UserName", "LP_DispName", "LP_LDAPUsername", "LP_RememberMe", "LP_Notify", "LP_Expiry", "LP_Step"}
    'Session keys of a signed-in user
    Private ReadOnly _LoginKeys() As String = {"LoginID", "DispName", "UserName", "LDAPUsername", "EntityID", "DefaultRoleID", "SecTimeout", "RecipientString", "SkinPath"}

#Region " Settings "

    ''' <summary>
    ''' Copies the appSettings into the module's fields and builds the bypass set. It also runs
    ''' InitPDP and, on request, the web part lookup. ForceReInit reloads even after a successful
    ''' load. AllInitted is set in the Finally block, so a load that failed is not retried unless
    ''' ForceReInit is passed. The early return gives True whatever ErrMsg holds.
    ''' </summary>
    Friend Function InitApp(ByVal ForceReInit As Boolean, ByVal LoadWebParts As Boolean, Optional ByRef ErrMsg As String = "") As Boolean
        SyncLock _InitLock
            If AllInitted AndAlso Not ForceReInit Then Return True
            Initting = True
            Try
                LoginPage = _Cfg("LoginPage", "/Portal/PortalLogin.aspx")
                LogoutPage = _Cfg("LogoutPage", "/Portal/PortalLogout.aspx")
                ' Falls back to the LoginPage value read just above, so this line must stay after
                ' it.
                LogoutRedirectToPage = _Cfg("LogoutRedirectToPage", LoginPage)
                NoAccessPage = _Cfg("NoAccessPage", "/Portal/NoAccess.aspx")
                FramePage = _Cfg("FramePage", "/index.aspx")
                PollScriptPath = _Cfg("PollScriptPath", "")
                PollInterval = _Cfg("PollInterval", "")
                SaveRefScriptPath = _Cfg("SaveRefScriptPath", "")
                FramesMode = _CfgBool("FramesMode", False)
                ' Read as a number, not through _CfgBool. NZInt's fallback of 0 applies to text
                ' that is not a number.
                ForceHTTPS = NZInt(_Cfg("ForceHTTPS", "0"), 0)
                HasMobileAccess = _CfgBool("HasMobileAccess", False)
                SessionRequireIPAddrMatch = _CfgBool("SessionRequireIPAddrMatch", False)
                SMSHostIP = _Cfg("SMSHostIP", "127.0.0.1")
                SMSHostPort = NZInt(_Cfg("SMSHostPort", "0"), 0)
                SMSSvcID = NZInt(_Cfg("SMSSvcID", "0"), 0)
                IPTrustFilter = _Cfg("IPTrustFilter", "")
                ' Both patterns match the characters that are not allowed. The user name default
                ' allows word characters, ".", "@" and "-". The group default also allows space,
                ' "&", "(", ")" and "\".
                InValidUserNamePattern = _Cfg("InValidUserNamePattern", "[^\w.@-]")
                InValidGroupNamePattern = _Cfg("InValidGroupNamePattern", "[^\w .@&()\\-]")
                ' _HasPermission checks grants of GuestGroupID for visitors who are not signed in.
                ' For signed-in users it checks EveryoneGroupID plus the groups they belong to.
                ' AddNewUser puts every new login into EveryoneGroupID.
                GuestGroupID = NZInt(_Cfg("GuestGroupID", "1"), 1)
                EveryoneGroupID = NZInt(_Cfg("EveryoneGroupID", "2"), 2)
                ' The field's current value is the default. When the setting is missing, a reload
                ' keeps the earlier text. _FillMsg fills {{DispName}}, {{Passkey}} and
                ' {{DateTime}} in these templates.
                NotifyMsg = _Cfg("NotifyMsg", NotifyMsg)
                PasskeyMsg = _Cfg("PasskeyMsg", PasskeyMsg)
                LoginSuccMsg = _Cfg("LoginSuccMsg", "Login successful.")
                LoginFailMsg = _Cfg("LoginFailMsg", "Invalid username or password.")
                LoginDisabledMsg = _Cfg("LoginDisabledMsg", "This account is disabled. Please contact your administrator.")
                LoginEnhMsg = _Cfg("LoginEnhMsg", "A passkey has been sent to your mobile phone. Please enter it to continue.")
                ' When set, _FinishLogin stops a log-in at the usage terms step (result 3) until
                ' LoginUserTnCApproval is called.
                AcceptUsageTerms_URL = _Cfg("AcceptUsageTerms_URL", "")
                AllowRememberMe = _CfgBool("AllowRememberMe", False)
                DebugLvl = NZInt(_Cfg("DebugLvl", "0"), 0)
                ManagedEXT = _Cfg("ManagedEXT", "")
                SynchExclDir = _Cfg("SynchExclDir", "")
                ExtAuthPath = _Cfg("ExtAuthPath", "")
                ExtAuthDomain = _Cfg("ExtAuthDomain", "")
                ExtAuthSyncSecGroups = _CfgBool("ExtAuthSyncSecGroups", False)
                ExtAuthAutoGroup = _CfgDict("ExtAuthAutoGroup")
                ' The same keys joined by bars. For example, a setting of "Staff,Guests" becomes
                ' "Staff|Guests", in the dictionary's own key order.
                ExtAuthAutoGroupStr = String.Join("|", ExtAuthAutoGroup.Keys)
                ExtAuthAutoGroupExcl = _CfgDict("ExtAuthAutoGroupExcl")
                ExtAuthUserGroupSyncSP = _CfgDict("ExtAuthUserGroupSyncSP")
                ExtAuthNewUserPostCreateSP = _CfgDict("ExtAuthNewUserPostCreateSP")

                'Physical root of the web server: the application's folder less its virtual path
                Dim AppDir As String = NZStr(HttpRuntime.AppDomainAppPath, "").TrimEnd("\"c, "/"c)
                Dim VDir As String = Replace(GetReqAppPath(), "/", IO.Path.DirectorySeparatorChar)
                If Len(VDir) > 0 AndAlso AppDir.EndsWith(VDir, StringComparison.OrdinalIgnoreCase) Then AppDir = Left(AppDir, Len(AppDir) - Len(VDir))
                ' A RootIIS setting, when present, overrides the derived folder.
                RootIIS = _Cfg("RootIIS", AppDir)

                'Pages served without any session check: the setting's list and the log-in/out and no-access pages
                Dim Bypass As New Concurrent.ConcurrentDictionary(Of String, Boolean)
                ' Keys are trimmed and lower-cased. CheckMyAccess looks up the lower-cased
                ' application-relative path, so entries must be written in that form, for example
                ' "/Public/Help.aspx". Empty entries, such as those left by an empty BypassPages
                ' setting, are skipped.
                For Each P As String In Split(_Cfg("BypassPages", "") & "," & LoginPage & "," & LogoutPage & "," & NoAccessPage, ",")
                    If Len(Trim(P)) > 0 Then Bypass(LCase(Trim(P))) = True
                Next
                ' The set is built in a local variable and assigned in one step. Requests running
                ' during a reload therefore see the old set or the new one, never a half-filled
                ' set.
                BypassPagesH = Bypass

                InitPDP()
                ' Only when LoadWebParts is set; otherwise the existing web part lookup stays as
                ' it is.
                If LoadWebParts Then RefreshWebPartLoookup()
            Catch ex As Exception
                ErrMsg = "InitApp: " & ex.Message
                ' The error is logged and InitApp still returns normally; callers learn of it
                ' through the False result and ErrMsg.
                ModuleLog(ErrMsg, SeverityLvl.ErrorLogOnly, True, True)
            Finally
                Initting = False
                ' Set in Finally, so it is set even when loading failed part way. Fields read
                ' before the error keep their new values; the rest keep their old ones.
                AllInitted = True
            End Try
        End SyncLock
        Return Len(ErrMsg) = 0
    End Function

    ''' <summary>
    ''' A missing setting and a setting of "" both give the default, so a setting cannot replace a
    ''' non-empty default with an empty value.
    ''' </summary>
    Private Function _Cfg(ByVal Key As String, ByVal DefaultValue As String) As String
        Dim V As String = System.Configuration.ConfigurationManager.AppSettings(Key)
        If Len(V) = 0 Then Return DefaultValue
        Return V
    End Function

    Private Function _CfgBool(ByVal Key As String, ByVal DefaultValue As Boolean) As Boolean
        ' Trimmed and case-insensitive. For example, " Yes" gives True and "OFF" gives False,
        ' while "2", "y" or a missing setting give DefaultValue.
        Select Case LCase(Trim(_Cfg(Key, "")))
            Case "1", "-1", "true", "yes", "on" : Return True
            Case "0", "false", "no", "off" : Return False
        End Select
        Return DefaultValue
    End Function

    'A "|" or "," separated list as dictionary keys
    Private Function _CfgDict(ByVal Key As String) As Dictionary(Of String, Boolean)
        ' Keys ignore case. For example, "a, B|c|A" becomes the keys a, B and c: commas turn into
        ' bars, entries are trimmed, and the duplicate "A" lands on the existing "a".
        Dim D As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        For Each Item As String In Split(Replace(_Cfg(Key, ""), ",", "|"), "|")
            If Len(Trim(Item)) > 0 Then D(Trim(Item)) = True
        Next
        Return D
    End Function

    'Loads tblSecWebParts into the web part lookup that AppSecureMod reads, and marks it in Cache("WP");
    'the cache entry expires so that new and removed web parts are picked up
    Friend Sub RefreshWebPartLoookup()
        Dim DT As DataTable = Nothing
        ' On a failed query the routine ends here. The existing lookup and the "WP" cache entry
        ' stay as they were.
        If ExecSQLDR("SELECT WebPartID, HandlerURL, AllowedExternalDomains, ReqSecretKey, CacheDurationS, CacheOnParams, LogType FROM tblSecWebParts", DT, 240, False, "") < 0 Then Exit Sub
        Dim Found As New HashSet(Of String)
        For Each DR As DataRow In DT.Rows
            Dim WPI As New WebPartInfo
            WPI.HandlerURL = NZStr(DR("HandlerURL"), "")
            WPI.CacheDurationS = NZInt(DR("CacheDurationS"), 0)
            WPI.CacheOnParams = NZStr(DR("CacheOnParams"), "")
            WPI.LogType = NZInt(DR("LogType"), 0)
            WPI.SecretKey = NZStr(DR("ReqSecretKey"), "")
            ' Bars are wrapped around the lower-cased list, so each entry, including the first and
            ' the last, sits between two bars. For example, "A.com|b.com" becomes "|a.com|b.com|".
            WPI.AllowedDomains = "|" & LCase(Trim(NZStr(DR("AllowedExternalDomains"), ""))) & "|"
            Found.Add(LCase(NZStr(DR("WebPartID"), "")))
            ' Keyed by the lower-cased ID. A row whose ID repeats another's, ignoring case,
            ' replaces the earlier entry.
            _WebParts(LCase(NZStr(DR("WebPartID"), ""))) = WPI
        Next
        ' Entries loaded before but missing from this read are dropped, so deleted web parts stop
        ' resolving.
        For Each K As String In _WebParts.Keys
            If Not Found.Contains(K) Then _WebParts.TryRemove(K, Nothing)
        Next
        ' Emptied on every refresh, together with the reload of _WebParts.
        _NotWebPart.Clear()
        ' Absolute expiry ten minutes from now, with no sliding renewal, so reads do not keep the
        ' entry alive.
        HttpRuntime.Cache.Insert("WP", DT, Nothing, Now.AddMinutes(10), Caching.Cache.NoSlidingExpiration)
    End Sub

#End Region

#Region " Request and session details "

    'The application's virtual path without a trailing "/" ("" at the site root)
    Friend Function GetReqAppPath() As String
        ' Cached after the first call that finds a virtual path. Without one (no ASP.NET host) the
        ' result is "" and nothing is cached. For example, "/Portal/" gives "/Portal" and "/"
        ' gives "".
        If Not InitMyAppPath Then
            Dim P As String = HttpRuntime.AppDomainAppVirtualPath
            If P Is Nothing Then Return ""
            MyAppPath = P.TrimEnd("/"c)
            InitMyAppPath = True
        End If
        Return MyAppPath
    End Function

    'The requested path relative to the application (after any rewrite), kept in Items("ReqRelURL") for the access log
    Friend Function GetReqRelPath() As String
        Dim C As HttpContext = HttpContext.Current
        If C Is Nothing Then Return ""
        Dim R As String = C.Request.Path, A As String = GetReqAppPath()
        ' The prefix test ignores case. For example, Request.Path "/Portal/Home/a.aspx" with the
        ' application path "/Portal" gives "/Home/a.aspx". At the site root, A is "" and the path
        ' is kept whole.
        If Len(A) > 0 AndAlso StrComp(Left(R, Len(A)), A, CompareMethod.Text) = 0 Then R = Mid(R, Len(A) + 1)
        C.Items("ReqRelURL") = R
        Return R
    End Function

    ''' <summary>
    ''' Returns Nothing, rather than failing, when there is no request or the handler has no session
    ''' state. The Get* readers below then fall back to -1 or "".
    ''' </summary>
    Private Function _Sess(ByVal Key As String) As Object
        Dim C As HttpContext = HttpContext.Current
        If C Is Nothing OrElse C.Session Is Nothing Then Return Nothing
        Return C.Session(Key)
    End Function

    Friend Function GetCurrentLoginID() As Integer
        Return NZInt(_Sess("LoginID"), -1)
    End Function

    Friend Function GetCurrentUserName() As String
        Return NZStr(_Sess("UserName"), "")
    End Function

    Friend Function GetCurrentDispName() As String
        Return NZStr(_Sess("DispName"), "")
    End Function

    Friend Function GetCurrentEntityID() As Integer
        Return NZInt(_Sess("EntityID"), -1)
    End Function

    Friend Function GetCurrentDefaultRoleID() As Integer
        Return NZInt(_Sess("DefaultRoleID"), -1)
    End Function

    'The client's device identifier, sent as a "DeviceID" header, cookie or request value
    Friend Function GetCurrentDeviceID() As String
        Dim C As HttpContext = HttpContext.Current
        If C Is Nothing Then Return ""
        ' The header wins. The HttpRequest indexer on the next line then searches the query
        ' string, form, cookies and server variables in turn.
        Dim D As String = NZStr(C.Request.Headers("DeviceID"), "")
        If Len(D) = 0 Then D = NZStr(C.Request("DeviceID"), "")
        ' Cut to at most 100 characters.
        Return Left(D, 100)
    End Function

    'The menu context of this session, else the site's BELNEVAN_Context setting
    Friend Function GetCurContext() As String
        Return NZStr(_Sess("CurContext"), NZStr(BELNEVAN_Context, ""))
    End Function

    Friend Sub SetCurContext(ByVal Context As String)
        ' Needs a current request with session state; unlike the readers, there is no Nothing
        ' check here.
        HttpContext.Current.Session("CurContext") = Context
    End Sub

    Friend Function IsMobileAccess() As Boolean
        ' A missing User-Agent is treated as "" and so counts as desktop.
        Return Regex.IsMatch(NZStr(HttpContext.Current.Request.UserAgent, ""), "Mobi|Android|iPhone|iPad|iPod|BlackBerry|Windows Phone|Opera Mini", RegexOptions.IgnoreCase)
    End Function

    'The user's choice of view on a mobile device, kept in the IGWAS cookie (MobileAccessPref)
    Friend Function GetMobileAccessPreference() As MobileAccessPref
        If NZInt(GetCookieSetting("IGWAS", "MobileAccessPref", ""), 0) = MobileAccessPref.PreferDefault Then Return MobileAccessPref.PreferDefault
        Return MobileAccessPref.PreferMobile
    End Function

#End Region

#Region " Access checks "

    'True while the session holds a signed-in user whose security time-out has not passed (renewed here);
    'with SessionRequireIPAddrMatch the request must come from the address the log-in came from
    Friend Function CheckValidLoggedInSession() As Boolean
        Dim C As HttpContext = HttpContext.Current
        If C Is Nothing OrElse C.Session Is Nothing Then Return False
        Dim LoginID As Integer = NZInt(C.Session("LoginID"), -1)
        If LoginID <= 0 Then Return False
        ' Only a stored Date that lies in the past ends the session. A missing or non-Date
        ' SecTimeout counts as still valid.
        Dim Valid As Boolean = Not (TypeOf C.Session("SecTimeout") Is Date AndAlso Now > CDate(C.Session("SecTimeout")))
        If Valid AndAlso SessionRequireIPAddrMatch Then
            ' Compares the address kept in tblSecSessions for this session and login with the
            ' request's address. Case is ignored. When there is no row, "" is compared with the
            ' address, which fails unless the address is also empty.
            Valid = StrComp(NZStr(_ScalarP("SELECT IPAddr FROM tblSecSessions WHERE SessionID=@s AND LoginID=@l", SPI("@s", C.Session.SessionID), SPI("@l", LoginID)), ""), NZStr(C.Request.UserHostAddress, ""), CompareMethod.Text) = 0
        End If
        If Not Valid Then
            ' Passing False removes only the signed-in user's keys. A log-in still waiting for its
            ' passkey or terms stays in the session.
            _EndLogin(False)
            Return False
        End If
        ' The window is renewed on each valid check and runs ten seconds past the session
        ' time-out. For example, Timeout 20 minutes gives 20 × 60 + 10 = 1210 seconds from now.
        C.Session("SecTimeout") = Now.AddSeconds(C.Session.Timeout * 60 + 10)
        Return True
    End Function

    ''' <summary>
    ''' -1 makes _HasPermission check the guest group only.
    ''' </summary>
    Friend Function CheckGuestAccess(ByVal RelURL As String) As Boolean
        Return _HasPermission(RelURL, -1)
    End Function

    ''' <summary>
    ''' Zero and negative IDs are refused before any query, so -1 can never reach the user check.
    ''' </summary>
    Friend Function CheckUserAccess(ByVal LoginID As Integer, ByVal RelURL As String) As Boolean
        If LoginID <= 0 Then Return False
        Return _HasPermission(RelURL, LoginID)
    End Function

    'Web parts are granted in tblSecWebPartPermissions, by the group rules of _HasPermission
    Friend Function CheckGuestAccessWebPart(ByVal WebPartID As String) As Boolean
        Return _HasWebPartPermission(WebPartID, -1)
    End Function

    Friend Function CheckUserAccessWebPart(ByVal LoginID As Integer, ByVal WebPartID As String) As Boolean
        If LoginID <= 0 Then Return False
        Return _HasWebPartPermission(WebPartID, LoginID)
    End Function

    'Whether the current session may open an application-relative URL (query ignored)
    Friend Function CheckMyAccess(ByVal RelURL As String, Optional ByVal IncludeGuest As Boolean = True) As Boolean
        RelURL = NZStr(RelURL, "")
        ' For example, "/Home/a.aspx?x=1" becomes "/Home/a.aspx". The bypass lookup lower-cases
        ' this but does not trim it, unlike the stored keys.
        If InStr(RelURL, "?") > 0 Then RelURL = Left(RelURL, InStr(RelURL, "?") - 1)
        If BypassPagesH.ContainsKey(LCase(RelURL)) Then Return True
        ' The guest grant is checked before the session, so pages that guests may open never touch
        ' the signed-in session or its time-out.
        If IncludeGuest AndAlso CheckGuestAccess(RelURL) Then Return True
        Return CheckValidLoggedInSession() AndAlso CheckUserAccess(GetCurrentLoginID(), RelURL)
    End Function

    'Same for a web part, given its ID or a URL ending in it
    Friend Function CheckMyAccessWebPart(ByVal URL As String, Optional ByVal IncludeGuest As Boolean = True) As Boolean
        Dim ID As String = NZStr(URL, "")
        If InStr(ID, "?") > 0 Then ID = Left(ID, InStr(ID, "?") - 1)
        ' Keeps the text after the last "/". For example, "/wp/Weather?z=1" gives "Weather", and a
        ' URL ending in "/" gives "" and is refused.
        ID = Mid(ID, InStrRev(ID, "/") + 1)
        If Len(ID) = 0 Then Return False
        If IncludeGuest AndAlso CheckGuestAccessWebPart(ID) Then Return True
        Return CheckValidLoggedInSession() AndAlso CheckUserAccessWebPart(GetCurrentLoginID(), ID)
    End Function

    'A grant in tblSecGroupPermissions matches the path itself, the path with a query ("/p.aspx?x=1"),
    'or a folder above it ("/dir/*.*", "/*.*"), case-insensitively. LoginID -1 checks the guest group;
    'a user has his groups and the Everyone group.
    Private Function _HasPermission(ByVal RelURL As String, ByVal LoginID As Integer) As Boolean
        Dim U As String = LCase(Trim(NZStr(RelURL, "")))
        Dim i As Integer = InStr(U, "?")
        If i > 0 Then U = Left(U, i - 1)
        If Len(U) = 0 Then Return False
        If Left(U, 1) <> "/" Then U = "/" & U
        ' Five fixed parameters, so the first folder parameter is named "@c" & ChrW(70), which is
        ' "@cF".
        Dim Ps As New List(Of SqlParameter) From {SPI("@g", IIf(LoginID > 0, EveryoneGroupID, GuestGroupID)), SPI("@l", LoginID), SPI("@q", U & "?"), SPI("@n", Len(U) + 1), SPI("@cA", U)}
        Dim InList As String = "@cA"
        i = InStrRev(U, "/")
        Do While i > 0
            InList &= ",@c" & ChrW(65 + Ps.Count)      'names of one length: none is the start of another
            Ps.Add(SPI("@c" & ChrW(65 + Ps.Count), Left(U, i) & "*.*"))
            If i = 1 OrElse Ps.Count > 25 Then Exit Do
            i = InStrRev(U, "/", i - 1)
        Loop
        ' LOWER on the column, with U already lower-cased, makes both tests ignore case. A
        ' query-carrying grant such as "/p.aspx?x=1" allows the page whatever query the request
        ' has, because the query was stripped above.
        Return NZInt(_ScalarP("SELECT COUNT(*) FROM tblSecGroupPermissions WHERE (SecGroupID=@g OR SecGroupID IN (SELECT SecGroupID FROM tblSecGroupPersons WHERE LoginID=@l)) " &
                              "AND (LOWER(RelativeURL) IN (" & InList & ") OR LOWER(LEFT(RelativeURL, @n))=@q)", Ps.ToArray()), 0) > 0
    End Function

    Private Function _HasWebPartPermission(ByVal WebPartID As String, ByVal LoginID As Integer) As Boolean
        ' Exact match on the lower-cased, trimmed ID. There are no folder or wildcard forms here,
        ' unlike page grants.
        Return NZInt(_ScalarP("SELECT COUNT(*) FROM tblSecWebPartPermissions WHERE (SecGroupID=@g OR SecGroupID IN (SELECT SecGroupID FROM tblSecGroupPersons WHERE LoginID=@l)) AND LOWER(WebPartID)=@w",
                              SPI("@g", IIf(LoginID > 0, EveryoneGroupID, GuestGroupID)), SPI("@l", LoginID), SPI("@w", LCase(Trim(NZStr(WebPartID, ""))))), 0) > 0
    End Function

#End Region

#Region " Log-in / log-out "

    'Return values (JSON.ashx answers 10000 + value when not 1):
    '  1 signed in (NewFlowID: the URL to go to); 0 refused (ErrMsg says why);
    '  2 passkey sent by SMS, call LoginUser2FA (NewFlowID "Login2FA");
    '  3 usage terms to accept, call LoginUserTnCApproval / LoginUserTnCNoApproval (NewFlowID: the terms URL)
    Friend Function LoginUser(ByVal UserName As String, ByVal Password As String, ByRef ErrMsg As String, Optional ByVal Redirect As Boolean = True, Optional ByRef NewFlowID As String = "", Optional ByVal RememberMe As Object = False) As Integer
        On Error GoTo L_ERR
        ' Any earlier log-in still waiting for a passkey or terms is dropped first, so its LP_
        ' values cannot mix with this one's.
        ResetLoginProcess()
        ' The default for every early Return 0 below; only the disabled-account and SMS-failure
        ' paths replace it.
        ErrMsg = LoginFailMsg
        UserName = Trim(NZStr(UserName, ""))
        Password = NZStr(Password, "")
        ' Empty input is refused without recording a failed log-in.
        If Len(UserName) = 0 OrElse Len(Password) = 0 Then Return 0

        Dim DT As DataTable = Nothing
        ' DT holds the login's row even when the password is wrong. For an unknown name it holds
        ' no rows, so LoginID stays -1 and Status stays "".
        Dim PwdOK As Boolean = _ReadLogin(UserName, Password, DT)
        Dim LoginID As Integer = -1, DispName As String = "", Status As String = "", Mobile As String = "", LDAPUsername As String = "", LDAPErr As String = ""
        If DT.Rows.Count > 0 Then
            LoginID = NZInt(DT.Rows(0)("LoginID"), -1)
            UserName = NZStr(DT.Rows(0)("UserName"), UserName)
            DispName = NZStr(DT.Rows(0)("DispName"), "")
            Status = UCase(NZStr(DT.Rows(0)("Status"), ""))
            Mobile = NZStr(DT.Rows(0)("EnhSecMobile"), "")
        End If

        If Status = "E" OrElse (LoginID <= 0 AndAlso Len(ExtAuthPath) > 0) Then
            'Directory account (a new one is created by _LDAPLogin)
            If Not _LDAPLogin(UserName, Password, LoginID, DispName, ExtAuthSyncSecGroups, LDAPErr) OrElse LoginID <= 0 Then
                UpdateLoginFailure(UserName)
                Return 0
            End If
            ' Stored as "<ExtAuthDomain>\<user name>".
            LDAPUsername = ExtAuthDomain & "\" & UserName
        ElseIf Not PwdOK Then
            ' A wrong local password is charged against the LoginID only for an active account.
            ' Other statuses are recorded by name with -1.
            UpdateLoginFailure(UserName, IIf(Status = "A", LoginID, -1))
            Return 0
        ElseIf Status <> "A" Then
            UpdateLoginFailure(UserName)
            ErrMsg = LoginDisabledMsg
            Return 0
        End If

        Dim KeyType As String = "", KeyMobile As String = ""
        ' GetEnhKeyConfig chooses KeyType and the number to use. Below, "K" sends a passkey and
        ' "N" sends a notice after log-in; any other value does neither.
        GetEnhKeyConfig(Mobile, KeyType, KeyMobile)
        With HttpContext.Current.Session
            ' Staged under the LP_ keys only. The session counts as signed in only after
            ' _FinishLogin calls _UpdateLoginSuccess.
            .Item("LP_LoginID") = LoginID
            .Item("LP_UserName") = UserName
            .Item("LP_DispName") = DispName
            .Item("LP_LDAPUsername") = LDAPUsername
            ' True only when SQLQuotes renders RememberMe as the bit "1".
            .Item("LP_RememberMe") = (SQLQuotes(RememberMe, DBType.DBBit) = "1")
            .Item("LP_Notify") = IIf(KeyType = "N", KeyMobile, "")
            If KeyType = "K" Then
                Dim Passkey As String = GenEnhKey()
                .Item("EnhKeyChk") = Passkey
                ' The passkey is accepted for ten minutes (checked in LoginUser2FA).
                .Item("LP_Expiry") = Now.AddMinutes(10)
                If Not _TrySendSMS(KeyMobile, _FillMsg(PasskeyMsg, DispName, Passkey)) Then
                    ' A passkey that was not delivered leaves nothing pending, so the user must
                    ' start the log-in again.
                    ResetLoginProcess()
                    ErrMsg = "The passkey could not be sent. Please try again later."
                    Return 0
                End If
                ErrMsg = LoginEnhMsg
                NewFlowID = "Login2FA"
                Return 2
            End If
        End With
        ' No passkey step, so the log-in completes now, or stops at the usage terms with result 3.
        Return _FinishLogin(Redirect, NewFlowID, ErrMsg, False)
L_ERR:
        ' Any runtime error in the steps above ends here: it is logged, the pending log-in is
        ' cleared, and the result is 0 with ErrMsg left at its last value.
        ModuleLog("LoginUser Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorLogOnly)
        ResetLoginProcess()
        Return 0
    End Function

    'Second step: the passkey sent by SMS. A wrong or late passkey counts as a failed log-in and ends the log-in.
    Friend Function LoginUser2FA(ByVal OTP As String, ByRef ErrMsg As String, Optional ByVal Redirect As Boolean = True, Optional ByRef NewFlowID As String = "") As Integer
        On Error GoTo L_ERR
        ErrMsg = LoginFailMsg
        ' Both the stored passkey and a staged LoginID are needed; otherwise nothing is charged as
        ' a failure.
        If Not HasSessionEnhKey() OrElse NZInt(_Sess("LP_LoginID"), -1) <= 0 Then
            ErrMsg = "No log-in is waiting for a passkey."
            Return 0
        End If
        With HttpContext.Current.Session
            ' The passkey is compared after trimming the input, with case counting
            ' (CompareMethod.Binary).
            If Now > CDate(.Item("LP_Expiry")) OrElse StrComp(Trim(NZStr(OTP, "")), CStr(.Item("EnhKeyChk")), CompareMethod.Binary) <> 0 Then
                ' The LoginID is charged only for local accounts; directory log-ins, with
                ' LP_LDAPUsername set, are recorded by name with -1.
                UpdateLoginFailure(NZStr(.Item("LP_UserName"), ""), IIf(Len(NZStr(.Item("LP_LDAPUsername"), "")) = 0, NZInt(.Item("LP_LoginID"), -1), -1))
                Return 0
            End If
            ' Removed once it has matched, so the same passkey cannot complete a second log-in.
            ' The other LP_ values stay for _FinishLogin and a possible terms step.
            .Remove("EnhKeyChk")
        End With
        Return _FinishLogin(Redirect, NewFlowID, ErrMsg, False)
L_ERR:
        ModuleLog("LoginUser2FA Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorLogOnly)
        ResetLoginProcess()
        Return 0
    End Function

    Friend Function LoginUserTnCApproval(Optional ByVal Redirect As Boolean = True, Optional ByRef NewFlowID As String = "") As Integer
        ' LP_Step "T" is set only by _FinishLogin when it stops at the terms, so this cannot skip
        ' the password or passkey steps.
        If NZStr(_Sess("LP_Step"), "") <> "T" Then Return 0
        LogChanges("tblSecLogins", NZStr(_Sess("LP_LoginID"), ""), "AcceptUsageTerms", AcceptUsageTerms_URL)
        ' TnCApproved True lets _FinishLogin pass the terms test and sign the user in.
        Return _FinishLogin(Redirect, NewFlowID, "", True)
    End Function

    'The user declined the usage terms: the log-in ends and the log-in page is next
    Friend Function LoginUserTnCNoApproval(Optional ByVal Redirect As Boolean = True, Optional ByRef NewFlowID As String = "") As Integer
        If NZStr(_Sess("LP_Step"), "") <> "T" Then Return 0
        ResetLoginProcess()
        ' The login page is prefixed with the application path; NewFlowID carries it back even
        ' when Redirect is False.
        NewFlowID = GetReqAppPath() & LoginPage
        If Redirect Then RedirectToURL(NewFlowID, False)
        Return 0
    End Function

    'Completes the log-in waiting in the session (or stops at the usage terms)
    Private Function _FinishLogin(ByVal Redirect As Boolean, ByRef NewFlowID As String, ByRef ErrMsg As String, ByVal TnCApproved As Boolean) As Integer
        Dim S As SessionState.HttpSessionState = HttpContext.Current.Session
        Dim LoginID As Integer = NZInt(S("LP_LoginID"), -1)
        If LoginID <= 0 Then Return 0
        ' Result 3 leaves every LP_ value in place for LoginUserTnCApproval or
        ' LoginUserTnCNoApproval.
        If Len(AcceptUsageTerms_URL) > 0 AndAlso Not TnCApproved Then
            S("LP_Step") = "T"
            ' A URL containing "://" is used as it is; any other is prefixed with the application
            ' path. For example, "/Terms.aspx" becomes "/Portal/Terms.aspx".
            NewFlowID = IIf(InStr(AcceptUsageTerms_URL, "://") > 0, "", GetReqAppPath()) & AcceptUsageTerms_URL
            ErrMsg = "Please accept the terms of use to continue."
            If Redirect Then RedirectToURL(NewFlowID, False)
            Return 3
        End If
        Dim UserName As String = NZStr(S("LP_UserName"), ""), DispName As String = NZStr(S("LP_DispName"), "")
        ' CBool of a missing value gives False.
        Dim Notify As String = NZStr(S("LP_Notify"), ""), RememberMe As Boolean = CBool(S("LP_RememberMe"))
        ' Any row left under this session ID is removed before _UpdateLoginSuccess records the new
        ' log-in.
        _ExecP("DELETE FROM tblSecSessions WHERE SessionID=@s", Nothing, SPI("@s", S.SessionID))
        NewFlowID = ""
        If _UpdateLoginSuccess(LoginID, DispName, UserName, NZStr(S("LP_LDAPUsername"), ""), Redirect, NewFlowID) = 0 Then
            ErrMsg = LoginFailMsg
            Return 0
        End If
        _SaveRememberMeDetails(RememberMe, UserName)
        If Len(NewFlowID) = 0 Then NewFlowID = GetReqAppPath() & FramePage
        ' Sent only after a successful log-in; a failed send is logged by _TrySendSMS and does not
        ' undo the log-in.
        If Len(Notify) > 0 Then _TrySendSMS(Notify, _FillMsg(NotifyMsg, DispName, ""))
        ErrMsg = LoginSuccMsg
        Return 1
    End Function

    Private Function _FillMsg(ByVal Template As String, ByVal DispName As String, ByVal Passkey As String) As String
        ' {{DateTime}} is the server's local time in the pattern "d MMM yyyy HH:mm:ss". A template
        ' without a placeholder is returned unchanged.
        Return Replace(Replace(Replace(Template, "{{DispName}}", DispName), "{{Passkey}}", Passkey), "{{DateTime}}", Format(Now, "d MMM yyyy HH:mm:ss"))
    End Function

    Private Function _TrySendSMS(ByVal Mobile As String, ByVal Message As String) As Boolean
        Try
            ' An exception from SendSMS becomes a False result, so callers handle a throw and a
            ' refusal the same way.
            Return SendSMS(Mobile, Message)
        Catch ex As Exception
            ModuleLog("SendSMS to " & Mobile & " failed: " & ex.Message, SeverityLvl.ErrorLogOnly)
            Return False
        End Try
    End Function

    'Clears a log-in waiting for its passkey or the usage terms
    Friend Sub ResetLoginProcess()
        Dim C As HttpContext = HttpContext.Current
        If C Is Nothing OrElse C.Session Is Nothing Then Exit Sub
        ' Removes the passkey and all eight LP_ keys; the user's signed-in keys are untouched.
        For Each K As String In _LoginProcessKeys
            C.Session.Remove(K)
        Next
    End Sub

    'The login's row (in DT) and whether the password matches it
    Private Function _ReadLogin(ByVal UserName As String, ByVal Password As String, ByRef DT As DataTable) As Boolean
        DT = New DataTable
        ' The first query fills DT. With no row it returns False at once, and DT stays empty.
        If _ExecP("SELECT LoginID, UserName, DispName, Status, EnhSecMobile FROM tblSecLogins WHERE UserName=@u", DT, SPI("@u", UserName)) <= 0 Then Return False
        ' The password is checked in SQL: the stored Pwd must equal dbo.fnSec_GetUserPwd for this
        ' user name and password. A new DataTable is used, so the row in DT is kept.
        Return _ExecP("SELECT LoginID FROM tblSecLogins WHERE UserName=@u AND Pwd = dbo.fnSec_GetUserPwd(@u, NULL, @p, 1)", New DataTable, SPI("@u", UserName), SPI("@p", Password)) > 0
    End Function

    'The LoginID when the user name and password are right for an active or directory account, else 0
    '(a wrong password counts as a failed log-in)
    Friend Function VerifyLogin(ByVal UserName As String, ByVal Password As String) As Integer
        Dim DT As DataTable = Nothing
        UserName = Trim(NZStr(UserName, ""))
        Dim PwdOK As Boolean = _ReadLogin(UserName, NZStr(Password, ""), DT)
        ' An unknown user name is recorded as a failed log-in by name only.
        If DT.Rows.Count = 0 Then
            UpdateLoginFailure(UserName)
            Return 0
        End If
        Dim Status As String = UCase(NZStr(DT.Rows(0)("Status"), ""))
        ' Only the local password is tested here. A directory account ("E") passes only when its
        ' tblSecLogins password matches, because no directory call is made.
        If PwdOK AndAlso (Status = "A" OrElse Status = "E") Then Return NZInt(DT.Rows(0)("LoginID"), 0)
        UpdateLoginFailure(UserName, IIf(Status = "A", NZInt(DT.Rows(0)("LoginID"), -1), -1))
        Return 0
    End Function

    'Signs the session out and makes it a guest again; returns the page to go to next
    Friend Function LogoutUser(Optional ByVal Redirect As Boolean = True, Optional ByVal ClearSessionData As Boolean = True) As String
        ' Computed before the session is touched; it does not depend on session data.
        Dim URL As String = GetReqAppPath() & LogoutRedirectToPage
        Dim C As HttpContext = HttpContext.Current
        If C.Session IsNot Nothing Then
            ' True wipes the whole session and its tblSecSessions row before GuestLogin. False
            ' keeps other session data and removes only the user and pending log-in keys through
            ' _EndLogin.
            If ClearSessionData Then
                _ExecP("DELETE FROM tblSecSessions WHERE SessionID=@s", Nothing, SPI("@s", C.Session.SessionID))
                C.Session.Clear()
                GuestLogin()
            Else
                _EndLogin(True)
            End If
        End If
        If Redirect Then RedirectToURL(URL, False)
        Return URL
    End Function

    'Removes the signed-in user from the session (and tblSecSessions) and makes it a guest session
    Private Sub _EndLogin(ByVal ClearProcess As Boolean)
        Dim S As SessionState.HttpSessionState = HttpContext.Current.Session
        ' Needs session state: S is used without a Nothing check.
        _ExecP("DELETE FROM tblSecSessions WHERE SessionID=@s", Nothing, SPI("@s", S.SessionID))
        For Each K As String In _LoginKeys
            S.Remove(K)
        Next
        ' False is used by CheckValidLoggedInSession and keeps a log-in that is waiting for its
        ' passkey or terms.
        If ClearProcess Then ResetLoginProcess()
        GuestLogin()
    End Sub

    'An empty URL goes to the frame page
    Friend Sub RedirectToURL(ByVal URL As String, Optional ByVal EndResponse As Boolean = True)
        ' The frame page is prefixed with the application path; any other URL is passed to
        ' Response.Redirect as given.
        If Len(URL) = 0 Then URL = GetReqAppPath() & FramePage
        HttpContext.Current.Response.Redirect(URL, EndResponse)
    End Sub

    'Help-desk impersonation. The key is SimpleEncrypt_URLSafe("<LoginID>|<app-relative URL or empty>",
    'passphrase, expiry) with the passphrase kept in tblSecLookup (LookupCat BELNEVAN, LookupKey ImpKey).
    'A signed-in user becomes the key's (active or directory) user; his own session is kept by
    'ImpSaveOriginalSessionData. RedirectTo gets the key's URL.
    Friend Function ImpersonateUser(ByVal ImpKey As String, ByRef RedirectTo As String) As Boolean
        On Error GoTo L_ERR
        RedirectTo = ""
        ' Only a signed-in session can impersonate.
        If Not CheckValidLoggedInSession() Then Return False
        Dim Phrase As String = GetLookupValue("BELNEVAN", "ImpKey")
        ' With no passphrase stored, impersonation is refused before the key is decrypted.
        If Len(Phrase) = 0 Then Return False
        Dim Data As String = SimpleDecrypt_URLSafe(ImpKey, Phrase)
        Dim P As Integer = InStr(Data, "|")
        ' P <= 1 means there is no bar, or the LoginID before it is empty. For example,
        ' "42|/Home/a.aspx" gives LoginID 42 and Target "/Home/a.aspx".
        If P <= 1 Then Return False
        Dim LoginID As Integer = NZInt(Left(Data, P - 1), 0)
        Dim Target As String = Mid(Data, P + 1)
        Dim DT As New DataTable
        If LoginID <= 0 OrElse _ExecP("SELECT UserName, DispName, Status FROM tblSecLogins WHERE LoginID=@l", DT, SPI("@l", LoginID)) <= 0 Then Return False
        Dim Status As String = UCase(NZStr(DT.Rows(0)("Status"), ""))
        If Status <> "A" AndAlso Status <> "E" Then Return False

        LogChanges("tblSecLogins", CStr(LoginID), "Impersonate", "By LoginID " & GetCurrentLoginID())
        ' When the session is already impersonating, the first user's session is restored before
        ' saving. The saved copy is then always the real user's, not the previous impersonated
        ' one.
        If HttpContext.Current.Session("Imp:=LoginID") IsNot Nothing Then ImpRestoreOriginalSessionData()
        ImpSaveOriginalSessionData()
        _ExecP("DELETE FROM tblSecSessions WHERE SessionID=@s", Nothing, SPI("@s", HttpContext.Current.Session.SessionID))
        Dim UserName As String = NZStr(DT.Rows(0)("UserName"), ""), StartURL As String = ""
        ' Directory accounts get "<ExtAuthDomain>\<name>" as their directory user name. The start
        ' page _UpdateLoginSuccess sets in StartURL is not used; only the key's target is
        ' returned.
        If _UpdateLoginSuccess(LoginID, NZStr(DT.Rows(0)("DispName"), ""), UserName, IIf(Status = "E", ExtAuthDomain & "\" & UserName, ""), False, StartURL) = 0 Then Return False
        ' Only a single leading "/" is accepted. "//" and "/\" are refused, so RedirectTo never
        ' points to another host. Any other target leaves RedirectTo empty.
        If Left(Target, 1) = "/" AndAlso Left(Target, 2) <> "//" AndAlso Left(Target, 2) <> "/\" Then RedirectTo = GetReqAppPath() & Target
        Return True
L_ERR:
        ' Any runtime error gives False. Steps already done by then, such as saving the original
        ' session, are not undone.
        Return False
    End Function

#End Region

#Region " Users "

    Friend Function AddNewUser(ByVal UserName As String, ByVal DispName As String, ByVal Status As String, ByVal Password As String, ByVal EnhSecMobile As String, Optional ByRef ErrMsg As String = "") As Integer
        ' This overload always applies the password policy.
        Return AddNewUser(UserName, DispName, Status, Password, True, EnhSecMobile, ErrMsg)
    End Function

    'Adds a login (in the Everyone group); CheckPassword applies the password policy. Returns the new LoginID, or -1.
    Friend Function AddNewUser(ByVal UserName As String, ByVal DispName As String, ByVal Status As String, ByVal Password As String, ByVal CheckPassword As Boolean, ByVal EnhSecMobile As String, ByRef ErrMsg As String) As Integer
        UserName = Trim(NZStr(UserName, ""))
        ' LoginID 0 means any existing login with this name makes it taken.
        If Not IsValidUsername(UserName, 0) Then
            ErrMsg = "The user name is empty, holds characters that are not allowed or is already used."
            Return -1
        End If
        If CheckPassword AndAlso Not _PasswordOK(Password, ErrMsg) Then Return -1
        ' An empty Status becomes "A" (active). The value is upper-cased when stored.
        If Len(Status) = 0 Then Status = "A"
        Dim DT As New DataTable
        ' One batch inserts the row and reads its LoginID back by user name. The result is the
        ' SELECT's row count, so 0 or -1 means nothing was added or it failed.
        If _ExecP("INSERT INTO tblSecLogins (UserName, DispName, Status, Pwd, EnhSecMobile, FailedLogins) VALUES (@u, @d, @s, dbo.fnSec_GetUserPwd(@u, NULL, @p, 1), @m, 0); " &
                  "SELECT LoginID FROM tblSecLogins WHERE UserName=@u", DT, SPI("@u", UserName), SPI("@d", NZStr(DispName, "")), SPI("@s", UCase(Status)), SPI("@p", NZStr(Password, "")), SPI("@m", StrNZ(EnhSecMobile))) <= 0 Then
            ErrMsg = "The user could not be added."
            Return -1
        End If
        Dim LoginID As Integer = NZInt(DT.Rows(0)("LoginID"), -1)
        ' Every new login joins the Everyone group, whose grants apply to all signed-in users.
        AddUserToGroup(LoginID, EveryoneGroupID)
        LogChanges("tblSecLogins", CStr(LoginID), "Add", "UserName=" & UserName & "; Status=" & Status)
        Return LoginID
    End Function

    'Re-enabling a disabled account also clears its failed log-in count
    Friend Function UpdateUser(ByVal LoginID As Integer, ByVal DispName As String, ByVal Status As String, ByVal EnhSecMobile As String) As Boolean
        ' In the CASE, Status is the value before this update. Going from "D" to any other status
        ' sets FailedLogins to 0; all other changes keep the count. A Nothing Status becomes "A".
        Dim OK As Boolean = _ExecP("UPDATE tblSecLogins SET FailedLogins = CASE WHEN Status='D' AND @s<>'D' THEN 0 ELSE FailedLogins END, DispName=@d, Status=@s, EnhSecMobile=@m WHERE LoginID=@l", Nothing,
                                   SPI("@d", NZStr(DispName, "")), SPI("@s", UCase(NZStr(Status, "A"))), SPI("@m", StrNZ(EnhSecMobile)), SPI("@l", LoginID)) > 0
        If OK Then LogChanges("tblSecLogins", CStr(LoginID), "Update", "DispName=" & DispName & "; Status=" & Status & "; EnhSecMobile=" & EnhSecMobile)
        Return OK
    End Function

    'A negative value clears the limit (the default of 50 applies)
    Friend Function UpdateUserMaxFailedLogins(ByVal LoginID As Integer, ByVal MaxFailedLogins As Integer) As Boolean
        ' A negative value is stored as NULL.
        Return _ExecP("UPDATE tblSecLogins SET MaxFailedLogins=@m WHERE LoginID=@l", Nothing, SPI("@m", IIf(MaxFailedLogins < 0, DBNull.Value, MaxFailedLogins)), SPI("@l", LoginID)) > 0
    End Function

    'Sets the password (and the user name when one is given) after checking both
    Friend Function ChangeUsernamePassword(ByVal LoginID As Integer, ByVal Password As String, Optional ByVal UserName As String = "", Optional ByRef ErrMsg As String = "") As Boolean
        ' An empty UserName keeps the current name; only the password changes.
        UserName = Trim(NZStr(UserName, ""))
        ' Passing LoginID leaves this login's own row out of the uniqueness check, so keeping the
        ' same name passes.
        If Len(UserName) > 0 AndAlso Not IsValidUsername(UserName, LoginID) Then
            ErrMsg = "The user name holds characters that are not allowed or is already used."
            Return False
        End If
        If Not _PasswordOK(Password, ErrMsg) Then Return False
        Return ChangeUsernamePasswordNoCheck(LoginID, Password, UserName, ErrMsg)
    End Function

    'The password hash includes the user name, so both are written together
    Friend Function ChangeUsernamePasswordNoCheck(ByVal LoginID As Integer, ByVal Password As String, Optional ByVal UserName As String = "", Optional ByRef ErrMsg As String = "") As Boolean
        ' With no name given, the current one is read, because the hash needs it.
        If Len(UserName) = 0 Then UserName = NZStr(_ScalarP("SELECT UserName FROM tblSecLogins WHERE LoginID=@l", SPI("@l", LoginID)), "")
        ' A LoginID with no row gives an empty name or 0 rows updated, and both report failure.
        If Len(UserName) = 0 OrElse _ExecP("UPDATE tblSecLogins SET UserName=@u, Pwd = dbo.fnSec_GetUserPwd(@u, NULL, @p, 1) WHERE LoginID=@l", Nothing, SPI("@u", UserName), SPI("@p", NZStr(Password, "")), SPI("@l", LoginID)) <= 0 Then
            ErrMsg = "The password could not be changed."
            Return False
        End If
        LogChanges("tblSecLogins", CStr(LoginID), "Password", "UserName=" & UserName)
        Return True
    End Function

    'Password policy: not empty, and matching the regular expression in tblSecLookup (BELNEVAN, PwdPolicy) when set
    Private Function _PasswordOK(ByVal Password As String, ByRef ErrMsg As String) As Boolean
        Dim Policy As String = GetLookupValue("BELNEVAN", "PwdPolicy")
        ' Regex.IsMatch succeeds on a match anywhere in the password. A policy must be anchored
        ' (^…$) to test the whole password.
        If Len(Password) > 0 AndAlso (Len(Policy) = 0 OrElse Regex.IsMatch(Password, Policy)) Then Return True
        ErrMsg = "The password does not meet the password policy."
        Return False
    End Function

    'Not empty, only allowed characters, and not used by another login
    Friend Function IsValidUsername(ByVal UserName As String, ByVal LoginID As Integer) As Boolean
        UserName = Trim(NZStr(UserName, ""))
        ' A name that OnlyValidUserName would change is refused.
        If Len(UserName) = 0 OrElse UserName <> OnlyValidUserName(UserName) Then Return False
        ' The NZInt fallback of 1 makes a failed query count as taken.
        Return NZInt(_ScalarP("SELECT COUNT(*) FROM tblSecLogins WHERE UserName=@u AND LoginID<>@l", SPI("@u", UserName), SPI("@l", LoginID)), 1) = 0
    End Function

    'Removes the login from every group but Everyone
    Friend Function RemoveUserGroups(ByVal LoginID As Integer) As Boolean
        ' The result is True even when nothing was deleted; False only when the statement failed
        ' (-1).
        Return _ExecP("DELETE FROM tblSecGroupPersons WHERE LoginID=@l AND SecGroupID<>@e", Nothing, SPI("@l", LoginID), SPI("@e", EveryoneGroupID)) >= 0
    End Function

    Friend Function AddUserToGroup(ByVal LoginID As Integer, ByVal SecGroupID As Integer) As Boolean
        If LoginID <= 0 Then Return False
        ' Inserts only when the pair is missing, so adding the same membership twice is a no-op
        ' that still returns True.
        Return _ExecP("INSERT INTO tblSecGroupPersons (SecGroupID, LoginID) SELECT @g, @l WHERE NOT EXISTS (SELECT 1 FROM tblSecGroupPersons WHERE SecGroupID=@g AND LoginID=@l)", Nothing, SPI("@g", SecGroupID), SPI("@l", LoginID)) >= 0
    End Function

    Friend Function RemoveUserFrGroup(ByVal LoginID As Integer, ByVal SecGroupID As Integer) As Boolean
        ' False when the membership did not exist, as well as on error.
        Return _ExecP("DELETE FROM tblSecGroupPersons WHERE SecGroupID=@g AND LoginID=@l", Nothing, SPI("@g", SecGroupID), SPI("@l", LoginID)) > 0
    End Function

#End Region

#Region " Groups and resources "

    Friend Function GetSecGroupName(ByVal SecGroupID As Integer) As String
        Return NZStr(_ScalarP("SELECT SecGroupName FROM tblSecGroups WHERE SecGroupID=@g", SPI("@g", SecGroupID)), "")
    End Function

    'Returns the new SecGroupID, or -1
    Friend Function AddNewGroup(ByVal GroupName As String, ByVal DefaultStartPage As String, ByVal DefaultStartPagePriority As Integer) As Integer
        GroupName = Trim(NZStr(GroupName, ""))
        If Not IsValidGroupName(GroupName, -1) Then Return -1
        ' The insert and a lookup by the new name run in one batch. Because IsValidGroupName has
        ' just checked the name is unique, the SELECT finds exactly the new group.
        Dim ID As Integer = NZInt(_ScalarP("INSERT INTO tblSecGroups (SecGroupName, DefaultStartPage, DefaultStartPagePriority) VALUES (@n, @p, @i); SELECT SecGroupID FROM tblSecGroups WHERE SecGroupName=@n",
                                           SPI("@n", GroupName), SPI("@p", NZStr(DefaultStartPage, "")), SPI("@i", DefaultStartPagePriority)), -1)
        If ID > 0 Then LogChanges("tblSecGroups", CStr(ID), "Add", "SecGroupName=" & GroupName)
        Return ID
    End Function

    Friend Function UpdateGroup(ByVal SecGroupID As Integer, ByVal GroupName As String, ByVal DefaultStartPage As String, ByVal DefaultStartPagePriority As Integer) As Boolean
        GroupName = Trim(NZStr(GroupName, ""))
        If Not IsValidGroupName(GroupName, SecGroupID) Then Return False
        Dim OK As Boolean = _ExecP("UPDATE tblSecGroups SET SecGroupName=@n, DefaultStartPage=@p, DefaultStartPagePriority=@i WHERE SecGroupID=@g", Nothing,
                                   SPI("@n", GroupName), SPI("@p", NZStr(DefaultStartPage, "")), SPI("@i", DefaultStartPagePriority), SPI("@g", SecGroupID)) > 0
        If OK Then LogChanges("tblSecGroups", CStr(SecGroupID), "Update", "SecGroupName=" & GroupName & "; DefaultStartPage=" & DefaultStartPage)
        Return OK
    End Function

    Friend Function IsValidGroupName(ByVal GroupName As String, ByVal SecGroupID As Integer) As Boolean
        GroupName = Trim(NZStr(GroupName, ""))
        ' SecGroupID -1, as AddNewGroup passes, compares against every existing group.
        If Len(GroupName) = 0 OrElse GroupName <> OnlyValidGroupName(GroupName) Then Return False
        Return NZInt(_ScalarP("SELECT COUNT(*) FROM tblSecGroups WHERE SecGroupName=@n AND SecGroupID<>@g", SPI("@n", GroupName), SPI("@g", SecGroupID)), 1) = 0
    End Function

    Friend Function AddResourceToGroup(ByVal SecGroupID As Integer, ByVal RelativeURL As String, ByVal MenuName As String, ByVal MenuType As String, ByVal TargetFrame As String, ByVal DefaultCss As String, ByVal MouseOverCss As String, ByVal Context As String) As Boolean
        RelativeURL = Trim(NZStr(RelativeURL, ""))
        If Len(RelativeURL) = 0 Then Return False
        ' New grants are stored with DeadLink 'F'.
        Dim OK As Boolean = _ExecP("INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL, MenuName, MenuType, TargetFrame, DefaultCss, MouseOverCss, Context, DeadLink) VALUES (@g, @u, @mn, @mt, @tf, @dc, @mo, @cx, 'F')", Nothing,
                                   SPI("@g", SecGroupID), SPI("@u", RelativeURL), SPI("@mn", StrNZ(MenuName)), SPI("@mt", StrNZ(MenuType)), SPI("@tf", StrNZ(TargetFrame)),
                                   SPI("@dc", StrNZ(DefaultCss)), SPI("@mo", StrNZ(MouseOverCss)), SPI("@cx", StrNZ(Context))) > 0
        If OK Then LogChanges("tblSecGroupPermissions", SecGroupID & "|" & RelativeURL, "Add", "MenuName=" & MenuName & "; Context=" & Context)
        Return OK
    End Function

    Friend Function RemoveResourceFrGroup(ByVal SecGroupID As Integer, ByVal RelativeURL As String) As Boolean
        ' Removes grants whose RelativeURL equals the one given; no trimming is done here, unlike
        ' AddResourceToGroup.
        Dim OK As Boolean = _ExecP("DELETE FROM tblSecGroupPermissions WHERE SecGroupID=@g AND RelativeURL=@u", Nothing, SPI("@g", SecGroupID), SPI("@u", NZStr(RelativeURL, ""))) > 0
        If OK Then LogChanges("tblSecGroupPermissions", SecGroupID & "|" & RelativeURL, "Remove")
        Return OK
    End Function

#End Region

#Region " Page helpers "

    'Keeps the referring page of this site in the page's ViewState ("Referrer"); False when there is none
    Friend Function SaveReferrer(ByVal VS As StateBag) As Boolean
        Dim Req As HttpRequest = HttpContext.Current.Request
        Dim R As Uri = Req.UrlReferrer
        ' Referrers from another host are ignored, and only the path and query are kept, so the
        ' saved value is always relative to this site.
        If R Is Nothing OrElse Not String.Equals(R.Host, Req.Url.Host, StringComparison.OrdinalIgnoreCase) Then Return False
        VS("Referrer") = R.PathAndQuery
        Return True
    End Function

    'Goes back to the saved referrer (the frame page if none), by redirect or by script
    Friend Sub BackToReferrer(ByVal VS As StateBag, Optional ByVal EndResponse As Boolean = True, Optional ByVal ViaScript As Boolean = False)
        Dim URL As String = NZStr(VS("Referrer"), "")
        If Len(URL) = 0 Then URL = GetReqAppPath() & FramePage
        If ViaScript Then
            ' Each apostrophe becomes %27 before the URL is handed to RedirectCurPageToURL.
            RedirectCurPageToURL(Replace(URL, "'", "%27"), EndResponse)
        Else
            HttpContext.Current.Response.Redirect(URL, EndResponse)
        End If
    End Sub

    'Normalises a target list to "{A}; {B}": every entry in braces, trimmed, once (case-insensitive), in order;
    'entries may be given with or without braces, separated by ";" or back to back ("{A}{B}")
    Friend Function CleanTarget(ByVal Target As String) As String
        Dim Seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim Result As New List(Of String)
        ' Each "}" is followed by ";" so entries written back to back split apart. Example:
        ' "{A}{b}; a ;C" splits into "{A}", "{b}", "", " a " and "C". The result is "{A}; {b};
        ' {C}": the empty entry is skipped, and "a" repeats "A" when case is ignored.
        For Each T As String In Split(Replace(NZStr(Target, ""), "}", "};"), ";")
            T = Trim(Replace(Replace(T, "{", ""), "}", ""))
            If Len(T) > 0 AndAlso Seen.Add(T) Then Result.Add("{" & T & "}")
        Next
        Return String.Join("; ", Result)
    End Function

#End Region

#Region " Parameterised SQL "

    'Runs SQL with parameters: fills DT and returns its row count when DT is given, else returns the
    'rows affected; -1 on error
    Private Function _ExecP(ByVal strSQL As String, ByRef DT As DataTable, ByVal ParamArray Params() As SqlParameter) As Integer
        Try
            Using Cnn As New SqlConnection(ConnStr), Cmd As New SqlCommand(strSQL, Cnn)
                Cmd.CommandTimeout = 240
                For Each P As SqlParameter In Params
                    ' A parameter whose value is Nothing is sent as NULL.
                    If P.Value Is Nothing Then P.Value = DBNull.Value
                    Cmd.Parameters.Add(P)
                Next
                Cnn.Open()
                ' Without DT, the result is ExecuteNonQuery's count of rows affected. With DT, the
                ' adapter's Fill returns the rows added to DT from the batch's result set.
                If DT Is Nothing Then Return Cmd.ExecuteNonQuery()
                Using Adp As New SqlDataAdapter(Cmd)
                    Return Adp.Fill(DT)
                End Using
            End Using
        Catch ex As Exception
            ' The SQL text is logged without parameter values. Callers see only -1, which every
            ' one of them treats as failure.
            ModuleLog("Main._ExecP Err: " & ex.Message & vbCrLf & "   SQL: " & strSQL, SeverityLvl.ErrorNotify)
            Return -1
        End Try
    End Function

    'The first column of the first row, or Nothing
    Private Function _ScalarP(ByVal strSQL As String, ByVal ParamArray Params() As SqlParameter) As Object
        Dim DT As New DataTable
        ' Zero rows and errors both give Nothing. A row whose first cell is NULL gives
        ' DBNull.Value, not Nothing.
        If _ExecP(strSQL, DT, Params) > 0 Then Return DT.Rows(0)(0)
        Return Nothing
    End Function

#End Region

End Module
