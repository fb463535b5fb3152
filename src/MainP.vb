Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI.WebControls

''' <summary>
''' Shared security helpers for a web application: module-level fields hold settings and caches, and
''' the routines read and write the current HTTP session, cookies and security tables.
''' LoginUserViaRememberMe ends in _UpdateLoginSuccess, which records the session row, fills session
''' values, issues a new session secret and settles the redirect address, while UpdateLoginFailure
''' records rejected attempts. UpdateSecDB walks the site folders to keep a master permission list
''' under group -1, which ResetGroupUrl and UpdateGroupUrl copy into real groups. Other routines
''' cover settings, SMS, code generation, base-62 encoding and popup script. Fields such as RootIIS
''' and ExtAuthDomain need values before the routines that read them run.
''' </summary>
Module MainP

#Region " Web.Config Entries "
#Region " AppPath, WebPage Definitions "
    Friend MyAppPath As String
    Friend InitMyAppPath As Boolean = False
    Friend LoginPage As String, LogoutPage As String, LogoutRedirectToPage As String, NoAccessPage As String, FramePage As String, PollScriptPath As String, PollInterval As String, SaveRefScriptPath As String, FramesMode As Boolean
    Friend Const MobileContext As String = "Mobile"
    Friend Enum HttpsRedirect
        None = 0
        AllPages = 1
        LoginPageOnly = 2
    End Enum
    Friend BypassPagesH As New Concurrent.ConcurrentDictionary(Of String, Boolean) 'hashtable that caches info on whether or not a file is covered by Session Checking
    Friend ForceHTTPS As Integer
    Friend HasMobileAccess As Boolean
    Friend SessionRequireIPAddrMatch As Boolean
    Friend SMSHostIP As String
    Friend SMSHostPort As Integer
    ''' <summary>
    ''' Regular expression tested against the client address by IsTrusted; while it is empty, every
    ''' client counts as trusted.
    ''' </summary>
    Friend IPTrustFilter As String
    ''' <summary>
    ''' Regular expressions whose matches OnlyValidUserName and OnlyValidGroupName strip out of
    ''' names.
    ''' </summary>
    Friend InValidUserNamePattern As String
    Friend InValidGroupNamePattern As String
    ''' <summary>
    ''' The name of this group is always added to the target condition built by
    ''' GenerateRecipientQueryString, so guest-tagged items match for every caller, signed in or
    ''' not.
    ''' </summary>
    Friend GuestGroupID As Integer
    Friend EveryoneGroupID As Integer
    Friend _WebParts As New Concurrent.ConcurrentDictionary(Of String, WebPartInfo) 'stores info on WebParts- contains all details about WebParts 
    Structure WebPartInfo 'structure stores info on WebParts
        Dim HandlerURL As String
        Dim CacheDurationS As Integer
        Dim CacheOnParams As String
        Dim LogType As Integer
        Dim SecretKey As String
        Dim AllowedDomains As String
    End Structure
    Friend _NotWebPart As New Concurrent.ConcurrentDictionary(Of String, Boolean) 'hashtable stores URLs fur files that are NOT Web Parts
    ''' <summary>
    ''' Service identifier passed with every message that SendSMS hands to the SMS client.
    ''' </summary>
    Friend SMSSvcID As Integer = 0
    Friend NotifyMsg As String = "Hello {{DispName}}," & vbCrLf & "Login Sucessful!" & vbCrLf & "Time: {{DateTime}}"
    Friend PasskeyMsg As String = "Hello {{DispName}}," & vbCrLf & "Passkey: {{Passkey}}" & vbCrLf & "Time: {{DateTime}}"
#End Region
    ''' <summary>
    ''' Seed of the pipe-separated group list that _LDAPLogin hands to each group-sync stored
    ''' procedure; the directory groups are appended after it.
    ''' </summary>
    Friend ExtAuthAutoGroupStr As String = ""
    Friend ExtAuthAutoGroup As New Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Directory group names, as keys, that _LDAPLogin leaves out of that list; lookups use the
    ''' dictionary's default comparer, which is case-sensitive.
    ''' </summary>
    Friend ExtAuthAutoGroupExcl As New Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Only the keys are used: each one names a stored procedure that _LDAPLogin runs with the
    ''' login ID, the domain and the group list whenever group sync is requested.
    ''' </summary>
    Friend ExtAuthUserGroupSyncSP As New Dictionary(Of String, Boolean)
    ''' <summary>
    ''' Only the keys are used: each one names a stored procedure that _LDAPLogin runs once with the
    ''' new login ID and the domain, right after an account is created.
    ''' </summary>
    Friend ExtAuthNewUserPostCreateSP As New Dictionary(Of String, Boolean)
    Friend LoginSuccMsg As String, LoginFailMsg As String, LoginDisabledMsg As String, LoginEnhMsg As String
    Friend AcceptUsageTerms_URL As String = ""
    ''' <summary>
    ''' Gates every remember-me routine; while it is False, LoginUserViaRememberMe returns 0 and
    ''' _SaveRememberMeDetails only blanks the cookie values.
    ''' </summary>
    Friend AllowRememberMe As Boolean = False
    ''' <summary>
    ''' DebugLvl above zero turns on extra logging in _LDAPLogin. RootIIS is the physical path
    ''' prefix that the sync code strips from disk paths to get site-relative URLs, and adds back
    ''' when it checks those URLs.
    ''' </summary>
    Friend DebugLvl As Integer, RootIIS As String
    ''' <summary>
    ''' Comma-separated lists: the file patterns that UpdateSecDB registers (blank means *.aspx),
    ''' and the folders it skips, written relative to the application path.
    ''' </summary>
    Friend ManagedEXT As String, SynchExclDir As String
    Friend Enum GroupSynchTypes
        None = 0
        SynchFromExtToBC = 1
        SynchFromBCToExt = 2
    End Enum
    ''' <summary>
    ''' LDAP path given to the directory check; _LDAPLogin returns False at once while this or
    ''' ExtAuthDomain is empty.
    ''' </summary>
    Friend ExtAuthPath As String
    ''' <summary>
    ''' Domain used for directory sign-in. It is passed to the stored procedures and prefixed to the
    ''' user name of status-E logins. _LDAPLogin strips line breaks from it in place, so the shared
    ''' value changes on the first group sync.
    ''' </summary>
    Friend ExtAuthDomain As String
    Friend ExtAuthSyncSecGroups As Boolean
    ''' <summary>
    ''' Read once from appSettings when the module initialises; it stays Nothing when the key is
    ''' absent.
    ''' </summary>
    Friend BELNEVAN_Context As String = System.Configuration.ConfigurationManager.AppSettings("BELNEVAN_Context")
    Friend bIsClosing As Boolean = False
#End Region

#Region " Track whether all initializeration is done or not, others"
    Friend AllInitted As Boolean = False
    Friend Initting As Boolean = False
#End Region

#Region " Remember Me"

    'Return values: -1: >0: Logged in successfully; 0: need to know
    ' LoginID, DispName, UserName needs to be processed as is
    Friend Function LoginUserViaRememberMe(Optional Redirect As Boolean = False, Optional ByRef RedirectURL As String = "") As Integer
        ' Restores a login from the remember-me cookie. It reads the stored user name and hash,
        ' looks the user up, and logs in only when the hash recomputed from the database matches
        ' the cookie exactly. Returns the result of _UpdateLoginSuccess, which is 1 on success. It
        ' returns 0 when the feature is off, the cookie is empty, the user is unknown, the hash
        ' differs, the status is neither E nor A, or any error occurs.
        On Error GoTo L1
        Dim Username As String, LoginID As Integer, DispName As String, strCookieLoginHash As String, CurUserStatus As String = ""
        LoginUserViaRememberMe = 0

        Dim thisUserAuthenticated As Boolean
        ' Exits with the 0 set above, so callers see the same result as for a failed lookup.
        If Not AllowRememberMe Then Exit Function

        LoginID = -1
        DispName = ""
        strCookieLoginHash = ""
        Username = ""
        CurUserStatus = ""


        'Get details from Remember Me cookie
        _GetRememberMeDetails(Username, strCookieLoginHash)

        'Since we have the username, lookup db to get loginid and dispname
        If Len(Username) > 0 Then
            Dim iDT As DataTable = Nothing
            ' The hash column comes from the same database function that _SaveRememberMeDetails
            ' uses, so a change to the stored password changes the value and no saved cookie for
            ' that user matches any more.
            Dim strSQL = "SELECT UserName, DispName, LoginID, Status, dbo.fnSec_GetUserPwd(Username,Pwd,'',-1) AS PwdHash FROM tblSecLogins WHERE UserName=" & SQLQuotes(Username, DBType.DBStringN)

            ' Only the first returned row is used, and the user name is replaced by the stored
            ' spelling before it goes into the session.
            If ExecSQLDR(strSQL, iDT, 240, False, "") > 0 Then
                LoginID = iDT.Rows(0)("LoginID")
                DispName = iDT.Rows(0)("DispName")
                Username = iDT.Rows(0)("UserName")
                CurUserStatus = UCase(NZStr(iDT.Rows(0)("Status"), ""))

                'Compare Login Hash in cookies to check
                If StrComp(ConvToAN(CType(iDT.Rows(0)("PwdHash"), Byte())), strCookieLoginHash, CompareMethod.Binary) = 0 Then
                    ' Only statuses E and A are accepted. Any other status, such as the D that
                    ' UpdateLoginFailure sets after too many failures, leaves
                    ' thisUserAuthenticated False and the function returns 0.
                    If CurUserStatus = "E" Then
                        thisUserAuthenticated = True
                    ElseIf CurUserStatus = "A" Then
                        thisUserAuthenticated = True
                    End If
                Else
                    Exit Function
                End If
            Else
                Exit Function
            End If
            'user has been authenticated for Remember Me
            'we can log the user in now
            If thisUserAuthenticated Then
                ' Status-E logins get an LDAP name built as domain, backslash and user name, for
                ' example CORP\jsmith; local logins get an empty LDAP name.
                LoginUserViaRememberMe = _UpdateLoginSuccess(LoginID, DispName, Username, If(CurUserStatus = "E", ExtAuthDomain & "\" & Username, ""), Redirect, RedirectURL)
            End If
        End If
        Exit Function
' Runtime errors land here and the function returns 0, because the result is only assigned from
' _UpdateLoginSuccess.
L1:
    End Function

    ''' <summary>
    ''' Stores or clears the remember-me cookie pair. When the feature is on and the user asked for
    ''' it, the user name and the base-62 text of the database password hash go into the BELNEVAN
    ''' cookie. Otherwise both values are blanked, so turning the option off on a later login
    ''' removes the saved state.
    ''' </summary>
    Friend Sub _SaveRememberMeDetails(ByVal RememberMeOnThisPC As Boolean, ByVal Username As String)
        If AllowRememberMe And RememberMeOnThisPC = True Then
            Dim strLoginHashAN As String

            Dim strSQL = "SELECT dbo.fnSec_GetUserPwd(Username,Pwd,'',-1) AS PwdHash FROM tblSecLogins WHERE Username=" & SQLQuotes(Username, DBType.DBStringN)
            ' ConvToAN turns each hash byte into two base-62 characters, which is the form that
            ' LoginUserViaRememberMe compares against.
            strLoginHashAN = ConvToAN(CType(ExecSQLScalar(strSQL, 240, False, ""), Byte()))

            SaveCookieSetting("BELNEVAN", "UserName", Username, 100)
            SaveCookieSetting("BELNEVAN", "LoginHash", strLoginHashAN, 100)
        Else
            SaveCookieSetting("BELNEVAN", "UserName", "", 100)
            SaveCookieSetting("BELNEVAN", "LoginHash", "", 100)
        End If
    End Sub

    ''' <summary>
    ''' Leaves both ByRef arguments untouched while the feature is off, so callers keep their own
    ''' starting values (LoginUserViaRememberMe passes empty strings).
    ''' </summary>
    Friend Sub _GetRememberMeDetails(ByRef Username As String, ByRef LoginHashAN As String)
        If AllowRememberMe Then
            Username = GetCookieSetting("BELNEVAN", "UserName", "")
            LoginHashAN = GetCookieSetting("BELNEVAN", "LoginHash", "")
        End If
    End Sub

#End Region

#Region " LDAP Functions"
    ''' <summary>
    ''' Checks a user name and password against the directory, then brings the local account in
    ''' line. With a positive LoginID the stored password is overwritten with the one just verified.
    ''' Otherwise a new status-E account is created, LoginID is set to its ID, and the post-create
    ''' procedures run. Returns True once the account step succeeds. DisplayName comes back from the
    ''' directory, and ErrMsg collects error text.
    ''' </summary>
    Friend Function _LDAPLogin(ByVal Username As String, ByVal Password As String, ByRef LoginID As Integer, ByRef DisplayName As String, ByVal UpdTblSecUserGroups As Boolean, Optional ByRef ErrMsg As String = "") As Boolean
        On Error GoTo L1

        ' A missing path or domain returns False without contacting the directory.
        If Len(ExtAuthPath) <= 0 Then Exit Function
        If Len(ExtAuthDomain) <= 0 Then Exit Function

        Dim LDAP As New clsLDAP, LDAPData As DataTable
        ' If authentication fails, everything below is skipped: the function returns False and no
        ' account or group is touched.
        If LDAP.Authenticate(ExtAuthPath, ExtAuthDomain, Username, Password, DirectoryServices.AuthenticationTypes.Secure, DisplayName) Then
            'user auth'd against AD successfully If it' a valid user
            'IF LDAPUsername already in BELNEVAN, simply update the password in tblSecLogins
            If LoginID > 0 Then
                ' Keeps the local password equal to the directory password, so local checks and
                ' the remember-me hash follow directory changes.
                ChangeUsernamePasswordNoCheck(LoginID, Password, "", "")
                _LDAPLogin = True
            Else
                'check if username/pwd satisfies policies etc
                'Create the account if so using tblSecLogins
                'If LDAPUsername doesn't exist
                LoginID = AddNewUser(Username,
                                     If(Len(DisplayName) > 0, DisplayName, Username),
                                     "E",
                                     Password,
                                     False,
                                     "",
                                     ErrMsg)
                ' A result above zero is taken as the new login ID; anything else counts as
                ' failure.
                If LoginID > 0 Then
                    'run the User Post Creation Stored Procedures
                    'execute stored proc to auto-update db if need be
                    'only for new users!
                    'If new user then run the SP
                    For Each ExtAuthNewUserPostCreateSP_SP In ExtAuthNewUserPostCreateSP
                        ' Procedure names come from the dictionary keys and pass through
                        ' CheckSanitizeField before they are joined into the EXEC text. The
                        ' arguments are the new login ID and the quoted domain.
                        ExecSQLNonQuery("EXEC [dbo]." & CheckSanitizeField(ExtAuthNewUserPostCreateSP_SP.Key, False) & " " & LoginID & "," & SQLQuotes(ExtAuthDomain, DBType.DBStringN), 240, False, "")
                    Next
                    _LDAPLogin = True

                Else
                    If DebugLvl > 0 Then
                        ModuleLog("_LDAPLogin: " & ErrMsg, SeverityLvl.ErrorLogOnly)
                    End If
                    ' Jumps to the cleanup at L0 with the return value still False.
                    GoTo L0
                End If
            End If
            'If user not yet added, stop processing this user
            'else, Add to Everyone Group
            '      Add to Windows Authentication Group

            'Get list of security groups user is a member of
            'for all groups in the above list
            '       Add to group if doesn't exist
            If UpdTblSecUserGroups Then
                If DebugLvl > 0 Then ModuleLog("LDAP UpdTblSecUserGroups for LoginID " & LoginID, SeverityLvl.DebugInfo)
                ' Example: with an empty seed and domain corp.local, directory groups Staff and
                ' Sales become |CORP\Staff|CORP\Sales; a non-empty seed stays in front.
                Dim LDAPAutoGrpAll As String = ExtAuthAutoGroupStr
                LDAPData = LDAP.GetGroups()
                Dim strExtAuthBareDomain As String = String.Empty
                Dim i As Integer = 0
                ' The bare domain is everything before the first dot, upper-cased when it is
                ' appended. A domain with no dot, or one that starts with a dot, is used whole.
                i = ExtAuthDomain.IndexOf(".")
                If i > 0 Then
                    strExtAuthBareDomain = Left(ExtAuthDomain, i)
                Else
                    strExtAuthBareDomain = ExtAuthDomain
                End If
                For Each LDAPDataRow As System.Data.DataRow In LDAPData.Rows
                    Dim strGroupName = NZStr(LDAPDataRow.Item(0), "")
                    ' The exclusion test uses the group name as returned, before the domain prefix
                    ' is added, so exclusion keys are plain group names.
                    If Not ExtAuthAutoGroupExcl.ContainsKey(strGroupName) Then LDAPAutoGrpAll &= "|" & strExtAuthBareDomain.ToUpper & "\" & NZStr(LDAPDataRow.Item(0), "")
                Next

                ' Line breaks are removed from both values before they are quoted into the EXEC
                ' text. ExtAuthDomain is the module field, so the cleaned value persists.
                ExtAuthDomain = Replace(Replace(Replace(ExtAuthDomain, vbCrLf, ""), vbCr, ""), vbLf, "")
                LDAPAutoGrpAll = Replace(Replace(Replace(LDAPAutoGrpAll, vbCrLf, ""), vbCr, ""), vbLf, "")
                For Each ExtAuthUserGroupSyncSP_SP In ExtAuthUserGroupSyncSP
                    ' Each sync procedure gets the login ID, the domain and the full pipe list;
                    ' the same statement is then written to the log at debug level.
                    ExecSQLNonQuery("EXEC [dbo]." & CheckSanitizeField(ExtAuthUserGroupSyncSP_SP.Key, False) & " " & LoginID & "," & SQLQuotes(ExtAuthDomain, DBType.DBStringN) & "," & SQLQuotes(LDAPAutoGrpAll, DBType.DBStringN), 240, False, "")
                    ModuleLog("EXEC [dbo]." & CheckSanitizeField(ExtAuthUserGroupSyncSP_SP.Key, False) & " " & LoginID & "," & SQLQuotes(ExtAuthDomain, DBType.DBStringN) & "," & SQLQuotes(LDAPAutoGrpAll, DBType.DBStringN), SeverityLvl.DebugInfo)
                Next
            End If
        End If
L0:
        LDAP = Nothing : LDAPData = Nothing
        Exit Function
L1:
        ' Errors append their number and description to ErrMsg, log it, and continue to the
        ' cleanup. The return value is whatever was set before the error, so a failure during
        ' group sync still returns True.
        ErrMsg &= "_LDAPLogin Err " & Err.Number & " " & Err.Description : ModuleLog(ErrMsg, SeverityLvl.ErrorLogOnly)
        GoTo L0
    End Function
#End Region

#Region " Enh Key Functions "

    ''' <summary>
    ''' True only when the session holds an EnhKeyChk entry; when there is no session the error is
    ''' swallowed and the function returns False.
    ''' </summary>
    Friend Function HasSessionEnhKey() As Boolean
        On Error Resume Next
        'If Session is not null then return whatever the state is else return false
        Return Not System.Web.HttpContext.Current.Session("EnhKeyChk") Is Nothing
    End Function

#End Region

#Region " Login/Logout Functions "
    ''' <summary>
    ''' Completes a sign-in for a user who is already verified. It records the session row, clears
    ''' the failure counter, fills the session values, issues a new session secret and decides where
    ''' to go next. RedirectURL is ByRef and may be overwritten three times, in this order: by a
    ''' group start page, by the pre-login page, then by the address that
    ''' fnSec_ChkUserPwdNeedsToChange_ChangeURL returns. Returns 1, or 0 if any step raises an
    ''' error.
    ''' </summary>
    Friend Function _UpdateLoginSuccess(ByVal LoginID As Integer, ByVal DispName As String, ByVal UserName As String, ByVal LDAPUsername As String, ByVal Redirect As Boolean, ByRef RedirectURL As String) As Integer
        On Error GoTo L0
        With System.Web.HttpContext.Current.Session
            Dim iDT As DataTable, strSQLUpd As String

            ' The INSERT is wrapped in TRY/CATCH so that a repeat sign-in on the same session ID,
            ' or any other insert error, does not stop the FailedLogins reset that follows in the
            ' same batch.
            Dim strSQL As String = "BEGIN TRY INSERT INTO tblSecSessions (SessionID, LoginID, IPAddr) VALUES (" &
                                   SQLQuotes(.SessionID, DBType.DBStringN) & ", " &
                                   LoginID & ", " &
                                   SQLQuotes(System.Web.HttpContext.Current.Request.UserHostAddress, DBType.DBStringN) & "); " &
                                   "END TRY BEGIN CATCH END CATCH; " &
                                   "UPDATE tblSecLogins SET FailedLogins=0 WHERE LoginID=" & LoginID & ";"
            ExecSQLNonQuery(strSQL, 240, False, "")
            'Assign the session Variables
            .Item("LoginID") = LoginID
            ' These are the values kept for the signed-in user. SecTimeout, set below, lies the
            ' session timeout in seconds plus 10 from now; for a 20-minute timeout that is 1210
            ' seconds ahead.
            .Item("DispName") = DispName
            .Item("UserName") = UserName
            .Item("LDAPUsername") = LDAPUsername
            'key session remove parameters now
            .Item("SecTimeout") = DateAdd(DateInterval.Second, (.Timeout * 60 + 10), Now())
            iDT = Nothing
            strSQL = "SELECT TOP 1 PersonID, DefaultRoleID FROM tblCtcPersons WHERE LoginID=" & LoginID
            ' Uses the first person row linked to the login; when there is none, EntityID and
            ' DefaultRoleID are set to -1.
            If ExecSQLDR(strSQL, iDT, 240, False, "") > 0 Then
                .Item("EntityID") = NZInt(iDT.Rows(0)("PersonID"), 0)
                .Item("DefaultRoleID") = NZInt(iDT.Rows(0)("DefaultRoleID"), 0)
            Else
                .Item("EntityID") = -1
                .Item("DefaultRoleID") = -1
            End If

            ' Replaces the SKey session value and the WebPartKey cookie, so any value issued
            ' before sign-in stops matching.
            IssueNewSessionSecret()
            ' GenerateRecipientQueryString clears RedirectURL when the user belongs to any group,
            ' and then may set it to the start page of the highest-priority group.
            .Item("RecipientString") = GenerateRecipientQueryString(LoginID, UserName, RedirectURL)
            UpdateCurrentUserSkinPath()

            If Len(.Item("prelogin")) > 0 Then
                ' A stored pre-login page wins over the group start page unless it is just the
                ' application root, with or without a trailing slash, compared without regard to
                ' case. In that case it stays in the session and the earlier RedirectURL stands.
                If StrComp(CType(.Item("prelogin"), String), GetReqAppPath(), CompareMethod.Text) <> 0 AndAlso StrComp(CType(.Item("prelogin"), String), GetReqAppPath() & "/", CompareMethod.Text) <> 0 Then
                    RedirectURL = CType(.Item("prelogin"), String)
                    'clear out prelogin since it is already processed
                    .Remove("prelogin")
                End If
            End If

            ResetLoginProcess()

            ' The database function gets the final candidate URL and may return a replacement
            ' address; an empty or null result keeps RedirectURL.
            strSQLUpd = "SELECT dbo.fnSec_ChkUserPwdNeedsToChange_ChangeURL(" & LoginID & ", " & SQLQuotes(GetReqAppPath, DBType.DBStringN) & ", " & SQLQuotes(RedirectURL, DBType.DBStringN) & ");"
            strSQLUpd = NZStr(ExecSQLScalar(strSQLUpd, 240, False, ""), "")
            If Len(strSQLUpd) > 0 Then RedirectURL = strSQLUpd

            ' With Redirect False, the caller gets the final address in RedirectURL and has to
            ' redirect itself.
            If Redirect Then RedirectToURL(RedirectURL, False)
        End With
        Return 1
L0:
        ' Any runtime error above jumps here. Work already done, such as the session row and the
        ' session values, is not undone.
        Return 0
    End Function

    ''' <summary>
    ''' This function Updates UpdateLoginFailedAttempts
    ''' </summary>
    ''' <param name="Username">Username for whom failed attempts are to be updated</param>
    Friend Sub UpdateLoginFailure(ByVal Username As String, Optional ByVal LoginID As Integer = -1)
        ' Records a rejected sign-in by client address and user name; the password column is
        ' always written empty. When the login ID is known, it also counts the failure and may
        ' disable the account. ResetLoginProcess then runs, as it does on success. Errors end the
        ' routine silently.
        On Error GoTo L0
        With System.Web.HttpContext.Current.Session
            Dim strSQL As String = "INSERT INTO tblSecFailedLogins (IPAddr, UserName, Password) VALUES (" &
                                   SQLQuotes(System.Web.HttpContext.Current.Request.UserHostAddress, DBType.DBStringN) & ", " &
                                   SQLQuotes(Username, DBType.DBStringN) & ",'')"
            ExecSQLNonQuery(strSQL, 240, False, "")
            If LoginID > 0 Then
                ' In a SQL Server UPDATE, both SET expressions read the row's old values, so the
                ' CASE compares the count from before this failure. With MaxFailedLogins 5, the
                ' failure that finds 5 already recorded raises the count to 6 and sets status D. A
                ' null limit means 50.
                strSQL = "UPDATE tblSecLogins SET FailedLogins=ISNULL(FailedLogins,0)+1, Status=CASE WHEN FailedLogins>=ISNULL(MaxFailedLogins,50) THEN 'D' ELSE Status END WHERE LoginID=" & LoginID
                ExecSQLNonQuery(strSQL, 240, False, "")
            End If

            ResetLoginProcess()

        End With
L0:
    End Sub

    ''' <summary>
    ''' Builds a parenthesised SQL condition on a Target column. It matches items tagged {GroupName}
    ''' for any of the user's groups or for the guest group, or tagged {UserName}. Example: groups
    ''' Admins and Staff, guest group Guest and user jsmith give (Target LIKE '%{Admins}%' OR Target
    ''' LIKE '%{Staff}%' OR Target LIKE '%{Guest}%' OR Target LIKE '%{jsmith}%'). It also sets
    ''' DefaultPageUrl as a side effect.
    ''' </summary>
    Friend Function GenerateRecipientQueryString(ByVal LoginID As Integer, ByVal Username As String, ByRef DefaultPageUrl As String) As String
        Dim ReturnVal As String
        ' Ordering by DefaultStartPagePriority and then SecGroupID, both descending, decides which
        ' group's start page wins below.
        Dim SecGroupSQL As String = "SELECT tblSecGroups.SecGroupName, tblSecGroups.DefaultStartPage FROM tblSecGroupPersons INNER JOIN tblSecGroups ON tblSecGroups.SecGroupID = tblSecGroupPersons.SecGroupID WHERE (tblSecGroupPersons.LoginID=" & LoginID & ") ORDER BY tblSecGroups.DefaultStartPagePriority DESC, tblSecGroups.SecGroupID DESC"
        Dim GroupData As DataTable = Nothing

        ReturnVal = ""
        If ExecSQLDR(SecGroupSQL, GroupData, 240, False, "") > 0 Then
            ' DefaultPageUrl is reset only when the user has at least one group; with none, the
            ' caller's value comes back unchanged.
            DefaultPageUrl = ""
            For Each DRow As DataRow In GroupData.Rows
                ReturnVal &= "Target LIKE '%{" & Replace(DRow("SecGroupName"), "'", "''") & "}%' OR "
                ' The first group in sort order that has a non-empty DefaultStartPage supplies the
                ' address, prefixed with the application path.
                If Len(DefaultPageUrl) = 0 And Len(NZStr(DRow("DefaultStartPage"), "")) > 0 Then
                    DefaultPageUrl = GetReqAppPath() & DRow("DefaultStartPage")
                End If
            Next DRow
        End If
        ' The guest clause is always present, so the condition is never empty. The user-name
        ' clause is added only for a non-empty name, and single quotes are doubled in every name.
        ReturnVal = "(" & ReturnVal &
                            "Target LIKE '%{" & Replace(GetSecGroupName(GuestGroupID), "'", "''") & "}%'" &
                            IIf(Len(Username) > 0, " OR Target LIKE '%{" & Replace(Username, "'", "''") & "}%'", "") & ")"
        Return ReturnVal
    End Function

#End Region

#Region " Function to make security on field name safe "
    ''' <summary>
    ''' Strips the characters ' ; / \ | ] [ and the pair -- from a field name, but keeps one
    ''' bracketed section intact, including any escaped ]] inside it. Example: a;b[x;y]c-- becomes
    ''' ab[x;y]c. A name that does not fit the one-bracket shape, such as [a][b], loses every listed
    ''' character and becomes ab. Empty input is returned as it is.
    ''' </summary>
    Friend Function MakeFieldNameSafe(ByVal FieldName As String) As String
        Dim strBracketSafeFieldName As String
        If Len(FieldName) = 0 Then Return FieldName

        Dim matches As Match = Regex.Match(FieldName, "^(?<LeftSide>[^[]*)?(?<CenterPiece>\[(\]\]|[^\]])*\])(?<RightSide>[^\]]*)?$")
        If matches.Success Then
            strBracketSafeFieldName = matches.Groups("Safe").ToString() +
                    Regex.Replace(matches.Groups("LeftSide").ToString(), "'|;|\/|\\|\||--|\]|\[", "") +
                    matches.Groups("CenterPiece").ToString() +
                    Regex.Replace(matches.Groups("RightSide").ToString(), "'|;|\/|\\|\||--|\]|\[", "")
        Else
            strBracketSafeFieldName = Regex.Replace(FieldName, "'|;|\/|\\|\||--|\]|\[", "")
        End If

        Return strBracketSafeFieldName
    End Function

#End Region

#Region " SynchADToBC "

#Region " Guest Login "

    ''' <summary>
    ''' Prepares a session for an anonymous visitor. It builds the guest target condition and the
    ''' skin path once per session, using login ID -1 and no user name so that no user-name clause
    ''' is added. It issues a new session secret on every call. Without a session it does nothing.
    ''' </summary>
    Friend Sub GuestLogin()
        Dim Context As HttpContext = HttpContext.Current
        If Not Context.Session Is Nothing Then   'If there is a session available
            If Len(Context.Session("RecipientString")) < 1 Then
                Context.Session("RecipientString") = GenerateRecipientQueryString(-1, Nothing, Nothing)
                UpdateCurrentUserSkinPath()
            End If
            ' Runs on every call, so each guest request replaces SKey and the WebPartKey cookie.
            IssueNewSessionSecret()
        End If
        Context = Nothing
    End Sub

    ''' <summary>
    ''' Makes a random 32-character hex secret from a new GUID with its hyphens removed, and stores
    ''' the same value in the session as SKey and in the WebPartKey cookie. Both copies agree until
    ''' the next call replaces them.
    ''' </summary>
    Friend Sub IssueNewSessionSecret()
        'update the session with a message to be signed on requests, to verify identity on webparts
        Dim sKey As String = Replace(Guid.NewGuid.ToString, "-", "")
        System.Web.HttpContext.Current.Session.Item("SKey") = sKey
        'issue a cookie securely, to use the DB becomes too slow
        SaveCookieSetting("BELNEVAN", "WebPartKey", sKey, 100)
    End Sub

#End Region

#Region " HelpDeskEms Impersonation "

    ''' <summary>
    ''' Takes a snapshot of the current session. Any earlier Imp:= copies are removed first, then
    ''' each ordinary key X is copied to Imp:=X, so only the latest snapshot is kept.
    ''' ImpRestoreOriginalSessionData reverses it.
    ''' </summary>
    Friend Sub ImpSaveOriginalSessionData()
        On Error GoTo L0
        'add to the session collection
        Dim i As Integer
        ' Keys are copied into arrays before anything changes, because removing and adding entries
        ' shifts the session's key positions.
        If System.Web.HttpContext.Current.Session.Count > 0 Then
            Dim KeyArr(System.Web.HttpContext.Current.Session.Count) As String
            Dim bImp(System.Web.HttpContext.Current.Session.Count) As Boolean
            For i = 0 To System.Web.HttpContext.Current.Session.Count - 1
                KeyArr(i) = System.Web.HttpContext.Current.Session.Keys(i)
                ' A key counts as a snapshot copy when its first five characters are Imp:=.
                If InStr(Left(KeyArr(i), 5), "Imp:=") = 1 Then bImp(i) = True Else bImp(i) = False
            Next

            'first remove all keyname="Imp:=" + KeyArr(i)
            For i = 0 To UBound(KeyArr)
                'if it has "Imp:='" + KeyArr(i)
                If bImp(i) Then System.Web.HttpContext.Current.Session.Remove(KeyArr(i))
            Next
            'add back imp data
            For i = 0 To UBound(KeyArr)
                'if it has "Imp:='" + KeyArr(i)
                If Not bImp(i) Then System.Web.HttpContext.Current.Session("Imp:=" & KeyArr(i)) = System.Web.HttpContext.Current.Session(KeyArr(i))
            Next
        End If
        Exit Sub
L0:
        ModuleLog("ImpSaveOriginalSessionData Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorLogOnly)
        ' Errors are logged and execution resumes at the next statement, so one failing key does
        ' not stop the rest.
        Resume Next
    End Sub

    ''' <summary>
    ''' Undoes ImpSaveOriginalSessionData. When any Imp:= entries exist, every ordinary key is
    ''' removed, each Imp:=X value is put back under X, and the prefixed copy is deleted. With no
    ''' snapshot the session is left as it is, so a second call changes nothing.
    ''' </summary>
    Friend Sub ImpRestoreOriginalSessionData()
        On Error GoTo L0
        'add to the session collection
        Dim i As Integer
        If System.Web.HttpContext.Current.Session.Count > 0 Then
            Dim KeyArr(System.Web.HttpContext.Current.Session.Count) As String
            Dim bImp(System.Web.HttpContext.Current.Session.Count) As Boolean
            Dim ImpDataFound As Boolean = False
            For i = 0 To System.Web.HttpContext.Current.Session.Count - 1
                KeyArr(i) = System.Web.HttpContext.Current.Session.Keys(i)
                ' The length test ignores a bare Imp:= key, which would otherwise be restored
                ' under an empty name.
                If InStr(Left(KeyArr(i), 5), "Imp:=") = 1 And Len(KeyArr(i)) > 5 Then
                    bImp(i) = True
                    ImpDataFound = True
                Else
                    bImp(i) = False
                End If
            Next

            ' Ordinary keys are removed before restoring, so any value set during impersonation
            ' that has no snapshot copy disappears.
            If ImpDataFound Then
                'first remove all keyname="Imp:=" + KeyArr(i)
                For i = 0 To UBound(KeyArr)
                    'if it has "Imp:='" + KeyArr(i)
                    If Not bImp(i) Then System.Web.HttpContext.Current.Session.Remove(KeyArr(i))
                Next
                'add back imp data
                For i = 0 To UBound(KeyArr)
                    'if it has "Imp:='" + KeyArr(i)
                    If bImp(i) Then
                        ' Mid from position 6 drops the five-character prefix, so Imp:=LoginID is
                        ' restored as LoginID.
                        System.Web.HttpContext.Current.Session(Mid(KeyArr(i), 6)) = System.Web.HttpContext.Current.Session(KeyArr(i))
                        System.Web.HttpContext.Current.Session.Remove(KeyArr(i))
                    End If
                Next
            End If
        End If
        Exit Sub
L0:
        ModuleLog("ImpRestoreOriginalSessionData Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorLogOnly)
        Resume Next
    End Sub

#End Region

#Region " Synch Functions"

#Region " Update Session Regarding Login Success/Failure "

    ''' <summary>
    ''' Sets the session's SkinPath to the application path plus /styles/ plus the current user's
    ''' skin name, for example /app/styles/default.
    ''' </summary>
    Friend Sub UpdateCurrentUserSkinPath()
        Dim strSkinName As String = GetUserSkin(GetCurrentLoginID)
        If Len(Trim(strSkinName)) = 0 Then strSkinName = "default"
        System.Web.HttpContext.Current.Session("SkinPath") = GetReqAppPath() & "/styles/" & strSkinName
    End Sub

    ''' <summary>
    ''' For a positive login ID, reads the skin name and filters it through OnlyAlphaNum, so only
    ''' letters, digits, underscores and hyphens reach the path. Zero, a negative ID, or a name that
    ''' is empty after filtering gives default. A LoginID that is not numeric makes CDbl raise an
    ''' error.
    ''' </summary>
    Friend Function GetUserSkin(ByVal LoginID As String) As String
        If CDbl(LoginID) > 0 Then
            Dim strSQL As String = "SELECT SkinName FROM tblSecLogins WHERE LoginID=" & LoginID
            GetUserSkin = OnlyAlphaNum(NZStr(ExecSQLScalar(strSQL, 240, False, ""), ""))
            If Len(GetUserSkin) = 0 Then GetUserSkin = "default"
        Else
            GetUserSkin = "default"
        End If
    End Function

#End Region

#Region " Synch Code "
    Friend Sub UpdateSecDB(Optional ByVal Path As String = "", Optional ByVal MainCall As Boolean = True)
        Dim subFolder As DirectoryInfo
        Dim dirInFolder As DirectoryInfo
        Dim dirsInFolder() As DirectoryInfo
        Dim filesInFolder() As FileInfo
        Dim fleInFolder As FileInfo
        Dim strSQL As String
        Dim fileTypes() As String
        Dim i As Integer

        ' With no path given, the walk starts at the application's physical folder without its
        ' trailing backslash.
        If Len(Path) = 0 Then
            Path = System.Web.HttpContext.Current.Request.PhysicalApplicationPath
            If InStrRev(Path, "\") = Len(Path) Then Path = Left(Path, Len(Path) - 1)
        End If

        dirInFolder = New DirectoryInfo(Path)

        fileTypes = GetFileTypes()

        If MainCall Then
            ' Marks rows of every group, not only group -1, so any row whose URL is not found on
            ' disk stays dead until CheckDeadLinks decides.
            strSQL = "UPDATE tblSecGroupPermissions SET DeadLink='T'"
            ExecSQLNonQuery(strSQL, 240, False, "")
        End If

        Dim strPath As String = Replace(Path, RootIIS, "", , 1, CompareMethod.Text)
        strPath = Replace(strPath, "\", "/")
        strPath = Replace(strPath, GetReqAppPath(), "", , 1, CompareMethod.Text) & "/*.*"
        ' The IF NOT EXISTS guard keeps reruns from adding duplicate group -1 rows.
        strSQL = "IF NOT EXISTS (SELECT SecGroupID FROM tblSecGroupPermissions WHERE SecGroupID=-1 And RelativeURL=" & SQLQuotes(strPath, DBType.DBStringN) &
                    ") INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL) VALUES (-1, " & SQLQuotes(strPath, DBType.DBStringN) & ")"
        ExecSQLNonQuery(strSQL, 240, False, "")

        'set all those confirmed as 'alive', by setting the deadlink to false
        strSQL = "UPDATE tblSecGroupPermissions SET Deadlink='F' WHERE RelativeURL=" & SQLQuotes(strPath, DBType.DBStringN)
        ' Marks alive every row with this exact URL, whatever its group.
        ExecSQLNonQuery(strSQL, 240, False, "")

        ''''''''''For each directory/subdirectories then execute UpdateSecDB with path=kKey
        'BE CAREFUL WITH RECURSION

        dirsInFolder = dirInFolder.GetDirectories()

        For Each subFolder In dirsInFolder
            ' Any folder with the System or Hidden attribute is skipped, together with everything
            ' beneath it.
            If subFolder.Attributes And (FileAttributes.System Or FileAttributes.Hidden) Then

            Else
                ' Excluded folders are not entered, so their subfolders are skipped as well.
                If IsExcluded(subFolder.FullName) Then
                Else
                    UpdateSecDB(subFolder.FullName, False)
                End If

            End If
        Next subFolder

        subFolder = Nothing : dirsInFolder = Nothing

        '''''''''''Else for each file named by amFileTypes() are added to the security database
        For i = LBound(fileTypes) To UBound(fileTypes)
            ' GetFiles applies each pattern to this folder only; each subfolder is handled by its
            ' own call.
            filesInFolder = dirInFolder.GetFiles(fileTypes(i))

            For Each fleInFolder In filesInFolder
                strPath = Replace(fleInFolder.FullName, RootIIS, "", , 1, CompareMethod.Text)
                strPath = Replace(strPath, "\", "/")
                strPath = Replace(strPath, GetReqAppPath(), "", , 1, CompareMethod.Text)
                strSQL = "IF NOT EXISTS (SELECT SecGroupID FROM tblSecGroupPermissions WHERE SecGroupID=-1 And RelativeURL=" & SQLQuotes(strPath, DBType.DBStringN) &
                            ") INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL) VALUES (-1, " & SQLQuotes(strPath, DBType.DBStringN) & ")"
                ExecSQLNonQuery(strSQL, 240, False, "")

                'set all those confirmed as 'alive', by setting the deadlink to false
                strSQL = "UPDATE tblSecGroupPermissions SET Deadlink='F' WHERE RelativeURL=" & SQLQuotes(strPath, DBType.DBStringN)
                ExecSQLNonQuery(strSQL, 240, False, "")
            Next
        Next i

        ' Runs only after the whole tree has been walked, so rows marked alive anywhere are not
        ' rechecked.
        If MainCall Then CheckDeadLinks()
        fleInFolder = Nothing : filesInFolder = Nothing
    End Sub

    ''' <summary>
    ''' Rechecks every row still marked dead against the disk, then deletes those that remain dead,
    ''' across all groups.
    ''' </summary>
    Friend Sub RemoveDeadLinks()
        CheckDeadLinks()
        Dim strSQL As String = "DELETE FROM tblSecGroupPermissions WHERE Deadlink='T';"
        ExecSQLNonQuery(strSQL, 240, False, "")
    End Sub

    ''' <summary>
    ''' Returns the parent of the application's physical folder: C:\inetpub\wwwroot\app\ gives
    ''' C:\inetpub\wwwroot. On any error, such as a path with no backslash left, it returns an empty
    ''' string.
    ''' </summary>
    Friend Function GetRootDir() As String
        On Error GoTo L0
        Dim strRootDir As String = System.Web.HttpContext.Current.Request.PhysicalApplicationPath
        If InStrRev(strRootDir, "\") = Len(strRootDir) Then strRootDir = Left(strRootDir, Len(strRootDir) - 1)
        Return Left(strRootDir, InStrRev(strRootDir, "\") - 1)
L0:
        Return ""
    End Function

    ''' <summary>
    ''' Loads every permission row whose DeadLink is not F and has CheckDeadLink test its URL on
    ''' disk. Rows whose DeadLink is null are not selected, since &lt;&gt; does not match null in
    ''' SQL. Errors stop the loop silently.
    ''' </summary>
    Private Sub CheckDeadLinks()
        On Error GoTo L0
        Dim strSQL As String = "SELECT SecGroupID, RelativeURL, DeadLink FROM tblSecGroupPermissions WHERE DeadLink<>'F'"
        Dim securityData As DataTable = Nothing
        If ExecSQLDR(strSQL, securityData, 240, False, "") > 0 Then
            For Each DRow As DataRow In securityData.Rows
                CheckDeadLink(NZStr(DRow("RelativeURL"), ""))
            Next
        End If
L0:
    End Sub

    ''' <summary>
    ''' Decides whether one relative URL still exists on disk, and writes T (missing) or F (present)
    ''' to the DeadLink of every row whose URL begins with it.
    ''' </summary>
    Friend Sub CheckDeadLink(ByVal RelativeURL As String)
        On Error GoTo L0
        Dim dirInFolder As DirectoryInfo
        Dim fleInFolder As FileInfo
        ' The query string is cut off first, so /admin/edit.aspx?id=3 is checked as
        ' /admin/edit.aspx. The LIKE below then also covers /admin/edit.aspx?id=3 and any other
        ' row sharing that prefix.
        Dim iPos As Integer = InStr(RelativeURL, "?")
        If iPos > 0 Then RelativeURL = Left(RelativeURL, iPos - 1)

        Dim strPath As String = GetReqAppPath()
        ' Example: RootIIS C:\inetpub\wwwroot, application path /app and URL /admin/edit.aspx give
        ' C:\inetpub\wwwroot\app\admin\edit.aspx. A URL without a leading slash gets a backslash
        ' inserted before it.
        strPath = RootIIS & strPath & IIf(InStr(RelativeURL, "/") = 1, "", "\") & RelativeURL
        strPath = Replace(strPath, "/", "\")

        If Right(strPath, 4) = "\*.*" Then
            strPath = Replace(strPath, "\*.*", "")
            dirInFolder = New DirectoryInfo(strPath)
            If dirInFolder.Exists Then
                strPath = "F"
            Else
                strPath = "T"
            End If
        Else
            fleInFolder = New FileInfo(strPath)


            If fleInFolder.Exists Then
                strPath = "F"
            Else
                strPath = "T"
            End If
        End If
        strPath = "UPDATE tblSecGroupPermissions SET Deadlink='" & strPath & "' WHERE RelativeURL LIKE " & SQLQuotes(RelativeURL & "%", DBType.DBStringN)
        ExecSQLNonQuery(strPath, 240, False, "")
L0:
        fleInFolder = Nothing : dirInFolder = Nothing
    End Sub

    ''' <summary>
    ''' Splits ManagedEXT on commas, trims each pattern and drops blanks: " *.aspx, ,*.asmx" gives
    ''' *.aspx and *.asmx. An empty setting gives just *.aspx, while a setting of only commas and
    ''' spaces gives an empty array, and then no files are registered.
    ''' </summary>
    Private Function GetFileTypes() As String()
        Dim FileTypes() As String
        ReDim FileTypes(-1)

        If Len(ManagedEXT) > 0 Then
            Dim ArrPages() As String = Split(ManagedEXT, ",")
            Dim i As Integer, FileTypes_Index As Integer = -1
            For i = LBound(ArrPages) To UBound(ArrPages)
                ArrPages(i) = Trim(ArrPages(i))
                If Len(ArrPages(i)) > 0 Then
                    FileTypes_Index += 1
                    ReDim Preserve FileTypes(FileTypes_Index)
                    FileTypes(FileTypes_Index) = ArrPages(i)
                End If
            Next
        Else
            'set filetype to * aspx
            ReDim FileTypes(0)
            FileTypes(0) = "*.aspx"
        End If

        Return FileTypes
    End Function

    ''' <summary>
    ''' True when the folder path equals, ignoring case, the application folder joined with an entry
    ''' from SynchExclDir. Entries are written from the application root, so /bin matches
    ''' C:\inetpub\wwwroot\app\bin. Only exact folders match; the function returns False when none
    ''' does, or on error.
    ''' </summary>
    Private Function IsExcluded(ByVal Path As String) As Boolean
        On Error GoTo L0
        Dim ExcludeDirs() As String = GetExcluded()
        Dim i As Integer
        Dim rtPath As String = RootIIS & GetReqAppPath()
        For i = LBound(ExcludeDirs) To UBound(ExcludeDirs)
            If Len(ExcludeDirs(i)) > 0 Then
                If StrComp(Replace(rtPath & ExcludeDirs(i), "/", "\"), Path, CompareMethod.Text) = 0 Then Return True
            End If
        Next
L0:
    End Function

    ''' <summary>
    ''' Same splitting as GetFileTypes, over SynchExclDir. An empty setting yields one empty entry,
    ''' which IsExcluded skips.
    ''' </summary>
    Private Function GetExcluded() As String()
        Dim ExcludeDirs() As String
        ReDim ExcludeDirs(-1)

        If Len(SynchExclDir) > 0 Then
            Dim ArrExcludes() As String = Split(SynchExclDir, ",")
            Dim i As Integer, ExcludeDirs_Index As Integer = -1
            For i = LBound(ArrExcludes) To UBound(ArrExcludes)
                ArrExcludes(i) = Trim(ArrExcludes(i))
                If Len(ArrExcludes(i)) > 0 Then
                    ExcludeDirs_Index += 1
                    ReDim Preserve ExcludeDirs(ExcludeDirs_Index)
                    ExcludeDirs(ExcludeDirs_Index) = ArrExcludes(i)
                End If
            Next
        Else
            ReDim ExcludeDirs(0)
            ExcludeDirs(0) = ""
        End If

        Return ExcludeDirs
    End Function

#End Region

#End Region

#End Region

#Region " Javascript Support "

    Friend Function EncodeJsString(s As String, Optional IncludeOuterQuotes As Boolean = True) As String
        Dim sb As New System.Text.StringBuilder
        If IncludeOuterQuotes Then sb.Append(Chr(34))
        Dim c As Char
        For Each c In s
            Select Case (c)
                Case Chr(34) : sb.Append("\" & Chr(34))
                Case "\" : sb.Append("\\")
                Case vbBack : sb.Append("\b")
                Case vbFormFeed : sb.Append("\f")
                Case vbLf : sb.Append("\n")
                Case vbCr : sb.Append("\r")
                Case vbTab : sb.Append("\t")
                Case Else
                    Select Case Convert.ToInt32(c)
                        Case 0 To 31, 128 To Integer.MaxValue
                            sb.AppendFormat("\u{0:X04}", Convert.ToInt32(c))
                        Case Else
                            sb.Append(c)
                    End Select
            End Select
        Next
        If IncludeOuterQuotes Then sb.Append(Chr(34))
        Return sb.ToString()
    End Function

#End Region

#Region " SettingsP: lookup value support "

    ''' <summary>
    ''' Reads a setting from tblSecLookup by category and key. A missing or empty stored value
    ''' returns DefaultValue. When SaveToDB is set and the default is non-empty, the default is also
    ''' written back so that later reads find it.
    ''' </summary>
    Friend Function GetLookupValue(ByVal Category As String, ByVal Key As String, ByVal DefaultValue As String, ByVal SaveToDB As Boolean) As String
        Dim strSQL As String = "SELECT LookupValue FROM tblSecLookup WHERE (LookupCat=" & SQLQuotes(Category, DBType.DBStringN) & ") AND (LookupKey=" & SQLQuotes(Key, DBType.DBStringN) & ")"
        Dim ReturnValue As String = NZStr(ExecSQLScalar(strSQL, 240, False, ""), "")

        If Len(ReturnValue) <= 0 Then
            If SaveToDB And Len(DefaultValue) > 0 Then
                SetLookupValue(Category, Key, DefaultValue)
            End If
            ReturnValue = DefaultValue
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Inserts the setting; when the insert fails, for example on an existing key in a table that
    ''' forbids duplicates, the CATCH branch updates the stored value instead. Returns True when the
    ''' helper reports a count above zero.
    ''' </summary>
    Friend Function SetLookupValue(ByVal Category As String, ByVal Key As String, ByVal ValueToSet As String) As Boolean
        Dim strSQL As String = "BEGIN TRY " &
                               "INSERT INTO tblSecLookup (LookupCat, LookupKey, LookupValue) VALUES (" & SQLQuotes(Category, DBType.DBStringN) & "," & SQLQuotes(Key, DBType.DBStringN) & "," & SQLQuotes(ValueToSet, DBType.DBStringN) & "); END TRY BEGIN CATCH " &
                               "IF @@ROWCOUNT=0 UPDATE tblSecLookup SET LookupValue=" & SQLQuotes(ValueToSet, DBType.DBStringN) & " WHERE LookupCat=" & SQLQuotes(Category, DBType.DBStringN) & " AND LookupKey=" & SQLQuotes(Key, DBType.DBStringN) & "; END CATCH;"
        Return ExecSQLNonQuery(strSQL, 240, False, "") > 0
    End Function
#End Region

#Region " HTTP GET request "

    ''' <summary>
    ''' Sends an HTTP request and returns the response body as text. Only an OK status yields the
    ''' body. Any other status that the framework returns without throwing yields an empty string.
    ''' Any exception, including error statuses the framework raises as WebException, yields text
    ''' starting "An error occurred: ", so callers tell failures apart by that prefix. Redirects are
    ''' followed, and TimeoutMS limits the wait.
    ''' </summary>
    Friend Function WRequest(ByVal URL As String, Optional ByVal TimeoutMS As Integer = 15000, Optional ByVal method As String = "GET", Optional ByVal POSTdata As String = "") As String
        Dim responseValue As String = String.Empty
        Try
            Dim request As System.Net.HttpWebRequest
            request = CType(System.Net.HttpWebRequest.Create(URL), System.Net.HttpWebRequest)
            request.Accept = "*/*"
            request.AllowAutoRedirect = True
            request.UserAgent = "http_requester/0.1"
            request.Timeout = TimeoutMS
            request.Method = method
            ' The body is written only for POST, as ASCII form data sent exactly as given, so any
            ' URL encoding of POSTdata is up to the caller.
            If request.Method = "POST" Then
                request.ContentType = "application/x-www-form-urlencoded"
                Dim encoding As New System.Text.ASCIIEncoding
                Dim postByteArray() As Byte = encoding.GetBytes(POSTdata)
                request.ContentLength = postByteArray.Length
                Dim postStream As IO.Stream = request.GetRequestStream()
                postStream.Write(postByteArray, 0, postByteArray.Length)
                postStream.Close()
            End If

            Dim response As Net.HttpWebResponse = CType(request.GetResponse, Net.HttpWebResponse)
            ' A response other than OK is closed without being read.
            If response.StatusCode = Net.HttpStatusCode.OK Then
                Dim responseStream As IO.StreamReader = New IO.StreamReader(response.GetResponseStream)
                responseValue = responseStream.ReadToEnd()
            End If
            response.Close()
        Catch e As Exception
            responseValue = "An error occurred: " & e.Message
        End Try

        Return responseValue
    End Function

#End Region

#Region " InitPDP "

    ''' <summary>
    ''' Sets the date package's global licensing string to a fixed value followed by | and this
    ''' server's machine name, so the value differs from host to host.
    ''' </summary>
    Friend Sub InitPDP()
        PeterBlum.PetersDatePackage.Globals.Licensing = "LICENSE-KEY-PLACEHOLDER|" & System.Environment.MachineName
    End Sub

#End Region

#Region " GetLookupValue "

    ''' <summary>
    ''' Two-argument form: returns the first matching value or an empty string, with no default and
    ''' no write-back.
    ''' </summary>
    Friend Function GetLookupValue(ByVal Category As String, ByVal Key As String) As String
        Dim strSQL As String = "SELECT TOP 1 LookupValue FROM tblSecLookup WHERE (LookupCat=" & SQLQuotes(Category, DBType.DBStringN) & ") AND (LookupKey=" & SQLQuotes(Key, DBType.DBStringN) & ")"
        Return NZStr(ExecSQLScalar(strSQL, 240, False, ""), "")
    End Function

#End Region

#Region " IsTrusted "

    ''' <summary>
    ''' True when no filter is set or the client address matches IPTrustFilter. Regex.Match searches
    ''' anywhere in the address unless the pattern anchors itself, so 10\.0\. also matches
    ''' 110.0.0.1. Any error, such as an invalid pattern or no current request, makes the function
    ''' return False.
    ''' </summary>
    Friend Function IsTrusted() As Boolean
        'Changed on 02 Jan 2011: Added On Error Resume Next becuase of bug in 1.1-SP1 which throws an error NullRef exception
        'after fix for ASPNETWP which made Server.GetLastError Null
        On Error Resume Next
        If Len(IPTrustFilter) = 0 Then Return True
        Return Regex.Match(System.Web.HttpContext.Current.Request.UserHostAddress, IPTrustFilter).Success
    End Function

#End Region

#Region " Redirect Parent Page code "


    ''' <summary>
    ''' Replaces the buffered output with a script that moves the browser to URL through
    ''' location.replace, so the current page is not kept in the browser history.
    ''' </summary>
    Friend Sub RedirectCurPageToURL(ByVal URL As String, Optional ByVal EndResponse As Boolean = False)
        System.Web.HttpContext.Current.Response.Clear()
        System.Web.HttpContext.Current.Response.Write("<script>window.location.replace('" & URL & "');</script>")
        ' CompleteRequest makes ASP.NET skip the remaining pipeline events for this request.
        If EndResponse Then
            System.Web.HttpContext.Current.ApplicationInstance.CompleteRequest()
        End If
    End Sub


#End Region

#Region " Send an SMS "
    ''' <summary>
    ''' Looks up the user's EnhSecMobile value and sends the message to it. The first character of
    ''' that value is dropped when the value is longer than one character, matching the
    ''' flag-then-number layout that GetEnhKeyConfig reads. A login ID of zero or less returns False
    ''' without sending.
    ''' </summary>
    Friend Function SendSMS(ByVal LoginID As Integer, ByVal Message As String) As Boolean
        If LoginID > 0 Then
            Dim strSQL As String = "SELECT EnhSecMobile FROM tblSecLogins WHERE LoginID=" & LoginID
            Dim SMSMobile As String = ExecSQLScalar(strSQL, 240, False, "")
            If Len(SMSMobile) > 1 Then SMSMobile = Mid(SMSMobile, 2)
            Return SendSMS(SMSMobile, Message)
        End If
    End Function

    ''' <summary>
    ''' Opens an SMS client for the configured host and port, sends with SMSSvcID, and shuts the
    ''' client down before returning the send result; each call gets its own client.
    ''' </summary>
    Friend Function SendSMS(ByVal Mobile As String, ByVal Message As String) As Boolean
        Dim smsClient As iCtcUDPSMS.clsUDPSMS = New iCtcUDPSMS.clsUDPSMS(SMSHostIP, SMSHostPort)
        Dim SendSMSResult As Boolean = smsClient.QuickSendSMS(Mobile, Message, SMSSvcID)
        smsClient.Terminate()
        smsClient = Nothing
        Return SendSMSResult
    End Function

#End Region

#Region " Poll SMSs "

    ''' <summary>
    ''' Same per-call client lifecycle as SendSMS, returning the result of PollSMSDB.
    ''' </summary>
    Friend Function PollSMS() As Boolean
        Dim smsClient As iCtcUDPSMS.clsUDPSMS = New iCtcUDPSMS.clsUDPSMS(SMSHostIP, SMSHostPort)
        PollSMS = smsClient.PollSMSDB()
        smsClient.Terminate()
        smsClient = Nothing
    End Function

#End Region

#Region " Compare Binary Data "

    ''' <summary>
    ''' True when both arrays have the same bounds and equal bytes. Different bounds return False
    ''' without comparing anything. Two empty arrays compare equal.
    ''' </summary>
    Friend Function BinCompare(ByVal BinData1() As Byte, ByVal BinData2() As Byte) As Boolean
        Dim i As Integer
        If LBound(BinData1) = LBound(BinData2) And UBound(BinData1) = UBound(BinData2) Then
            For i = LBound(BinData1) To UBound(BinData2)
                If BinData1(i) <> BinData2(i) Then Return False
            Next
            Return True
        End If
    End Function

#End Region

#Region " Enh Key Code generator "

    ''' <summary>
    ''' Builds an 8-character code from a cryptographic random source. It uses digits and letters
    ''' but never 0, 1, I, L, O, i, l or o, which leaves 54 symbols.
    ''' </summary>
    Friend Function GenEnhKey() As String
        Dim i As Integer, ReturnValue As String = ""
        Dim rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
        Dim rndByte(0) As Byte
        While Len(ReturnValue) < 8
            rng.GetBytes(rndByte)
            ' Bytes 248 to 255 are turned into 0, which is rejected, so only bytes 0 to 247 count.
            ' Since 248 is 4 times 62, each of the 62 indexes is equally likely. Example: byte 200
            ' gives 200 mod 62 = 14, which becomes E.
            i = If(rndByte(0) < 248, rndByte(0) Mod 62, 0)
            Select Case i
                Case 1, 0, 18, 21, 24, 44, 47, 50 : 'do not insert, these have similar signs (0 or O,  1 or I etc)
                Case Else
                    ' Index 0-9 is the digit itself, 10-35 maps to A-Z by adding 55, and 36-61
                    ' maps to a-z by adding 61. This is the same alphabet as ConvB10ToB62.
                    If i < 10 Then
                        ReturnValue &= i
                    ElseIf i < 36 Then
                        ReturnValue &= Chr(i + 55)
                    Else
                        ReturnValue &= Chr(i + 61)
                    End If
            End Select
        End While
        rng.Dispose()
        Return ReturnValue
    End Function
#End Region

#Region " Get Enh Symbol/Mobile "
    ''' <summary>
    ''' Splits a value into its first-character flag and the mobile number after it, then adjusts
    ''' the flag by client trust. X becomes N when the client is trusted and K otherwise. n and k
    ''' become empty when trusted, and N or K otherwise. Anything else becomes empty. A value of one
    ''' character or less leaves both outputs as the caller passed them.
    ''' </summary>
    Friend Sub GetEnhKeyConfig(ByVal Data As String, ByRef KeyType As String, ByRef KeyMobile As String)
        If Len(Data) > 1 Then
            KeyType = Left(Data, 1)
            KeyMobile = Mid(Data, 2)
            Select Case KeyType
                Case "X" : If IsTrusted() Then KeyType = "N" Else KeyType = "K"
                Case "n" : If IsTrusted() Then KeyType = "" Else KeyType = "N"
                Case "k" : If IsTrusted() Then KeyType = "" Else KeyType = "K"
                Case "-" : KeyType = ""
                Case Else : KeyType = ""
            End Select
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Keeps only ASCII letters and digits, so "a-b_1 2" gives ab12.
    ''' </summary>
    Friend Function OnlyAlphaNumeric(ByVal Data As String) As String
        ' trims the string data so that only characters A-Z, a-z or 0-9 are left in it
        Dim j As Integer, tempStr As String, ReturnValue As String
        ReturnValue = ""
        For j = 1 To Len(Data)
            tempStr = Mid(Data, j, 1)
            Select Case Asc(tempStr)
                Case 48 To 57, 65 To 90, 97 To 122 : ReturnValue &= tempStr
            End Select
        Next
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Same filter, but spaces are also kept and the ends are trimmed, so inner spaces stay: " a-b
    ''' c " gives "ab c".
    ''' </summary>
    Private Function OnlyAlphaNumericWithSpace(ByVal Data As String) As String
        ' trims the string data so that only characters A-Z, a-z or 0-9 are left in it
        Dim j As Integer, tempStr As String, ReturnValue As String
        ReturnValue = ""
        For j = 1 To Len(Data)
            tempStr = Mid(Data, j, 1)
            Select Case Asc(tempStr)
                Case 48 To 57, 65 To 90, 97 To 122, 32 : ReturnValue &= tempStr
            End Select
        Next
        Return Trim(ReturnValue)
    End Function

    ''' <summary>
    ''' Removes every match of InValidUserNamePattern; the result is empty if the whole name
    ''' matches.
    ''' </summary>
    Friend Function OnlyValidUserName(ByVal Data As String) As String
        ' trims the string data so that only characters which are NOT in the invalid charset are kept
        Dim ReturnValue As String = Regex.Replace(Data, InValidUserNamePattern, "")
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Same as OnlyValidUserName, using InValidGroupNamePattern.
    ''' </summary>
    Friend Function OnlyValidGroupName(ByVal Data As String) As String
        ' trims the string data so that only characters which are NOT in the invalid charset are kept
        Dim ReturnValue As String = Regex.Replace(Data, InValidGroupNamePattern, "")
        Return ReturnValue
    End Function

    Friend Sub AddColumn(ByVal ColName As String, ByVal ColCaption As String, ByRef tbl As DataTable)
        Dim dc As New DataColumn
        dc.ColumnName = ColName
        dc.Caption = ColCaption
        tbl.Columns.Add(dc)
    End Sub

#Region " Simple Encrypt Decrypt using a Salt "

    ''' <summary>
    ''' Encrypts the UTF-8 bytes of Data through cTripleDES and returns them as base-62 text, two
    ''' characters per byte. The key is a fixed string decoded by ConvFromAN and folded to 24 bytes.
    ''' The salt is folded to 8 bytes, so Decrypt needs the same salt. On any error the result is
    ''' Nothing.
    ''' </summary>
    Friend Function Encrypt(ByRef Data As String, ByVal Salt As String) As String
        On Error GoTo L0
        Dim tripleDES As cTripleDES
        Dim utf8 As New System.Text.UTF8Encoding()
        Dim btHashKey As Byte()
        Dim btSalt As Byte()

        btHashKey = ConvToBytLen(ConvFromAN("EncryptionKeyPlaceholder"), 24)

        ' A salt longer than 8 bytes has its extra bytes XORed into the start; for a 10-byte salt,
        ' bytes 9 and 10 are XORed into positions 1 and 2. A shorter salt is padded with zero
        ' bytes.
        btSalt = ConvToBytLen(utf8.GetBytes(Salt), 8)

        tripleDES = New cTripleDES(btHashKey, btSalt)

        Encrypt = ConvToAN(tripleDES.Encrypt(utf8.GetBytes(Data)))
L0:
        tripleDES = Nothing : utf8 = Nothing
    End Function

    ''' <summary>
    ''' Reverses Encrypt: the base-62 text is turned back into bytes, decrypted with the same key
    ''' and salt, and read as UTF-8. Any error returns Nothing through the handler.
    ''' </summary>
    Friend Function Decrypt(ByRef Data As String, ByVal Salt As String) As String
        On Error GoTo L0
        Dim tripleDES As cTripleDES
        Dim utf8 As New System.Text.UTF8Encoding()
        Dim btHashKey As Byte()
        Dim btSalt As Byte()

        btHashKey = ConvToBytLen(ConvFromAN("EncryptionKeyPlaceholder"), 24)
        btSalt = ConvToBytLen(utf8.GetBytes(Salt), 8)

        tripleDES = New cTripleDES(btHashKey, btSalt)

        Decrypt = utf8.GetString(tripleDES.Decrypt(ConvFromAN(Data)))
L0:
        tripleDES = Nothing : utf8 = Nothing
    End Function

#End Region

    ''' <summary>
    ''' Selects Value in the list. When the value is absent and AddIfNotPresent is set, it is
    ''' inserted as the first item and then selected. A missing value makes the SelectedValue setter
    ''' throw, which reaches the handler as error 5. Other errors are ignored.
    ''' </summary>
    Friend Sub AssignDDLValue(ByVal Value As Object, ByRef DDL As DropDownList, Optional ByVal AddIfNotPresent As Boolean = True)
        On Error GoTo L0
        DDL.SelectedValue = NZStr(Value, "")
        Exit Sub
L0:
        If AddIfNotPresent Then
            Select Case Err.Number
                Case 5 'Invalid Value
                    DDL.Items.Insert(0, NZStr(Value, ""))
                    DDL.SelectedValue = NZStr(Value, "")
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Adds hover highlighting to a DataGrid. Optionally, each item from StartFromRowIndex on gets
    ''' mouse-over and mouse-out handlers. The highlight script is registered once per page under
    ''' the key hiLiteDgRow, and it adds or removes the CSS class hgh.
    ''' </summary>
    Friend Sub HighlightRowOnHover(ByVal DG As DataGrid, Optional ByVal ApplyDGRowAttrib As Boolean = False, Optional ByVal StartFromRowIndex As Integer = 0)
        If ApplyDGRowAttrib Then
            Dim iRow As Integer
            For iRow = StartFromRowIndex To DG.Items.Count - 1
                DG.Items(iRow).Attributes.Add("onMouseOver", "highlight(this, 1)")
                DG.Items(iRow).Attributes.Add("onMouseOut", "highlight(this, 0)")
            Next
        End If
        If Not (DG.Page.ClientScript.IsClientScriptBlockRegistered("hiLiteDgRow")) Then
            DG.Page.ClientScript.RegisterClientScriptBlock(DG.GetType(), "hiLiteDgRow", "<script>function highlight(elrw, flag) { elrw.className = (flag == 1) ? elrw.className + ' hgh' : elrw.className.replace(' hgh','') } </script>")
        End If
    End Sub

    ''' <summary>
    ''' Keeps letters, digits, underscores and hyphens. GetUserSkin uses it, so a skin name can only
    ''' form a plain folder name.
    ''' </summary>
    Friend Function OnlyAlphaNum(ByVal InputStr As String) As String
        Dim ReturnValue As String = Regex.Replace(InputStr, "[^a-zA-Z0-9_\-]", "")
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Routes module messages to Log under the source name BELNEVAN; without a severity argument, a
    ''' message is logged as ErrorNotify.
    ''' </summary>
    Friend Sub ModuleLog(ByVal strData As String, Optional ByVal NotifySeverityLevel As SeverityLvl = modLogging.SeverityLvl.ErrorNotify, Optional ByVal ForceLogToTxtFile As Boolean = False, Optional ByVal ForceDoNotLogToDB As Boolean = False)
        Log("BELNEVAN", strData, NotifySeverityLevel, ForceLogToTxtFile, ForceDoNotLogToDB)
    End Sub

#Region " JSPopupWindow: JS Popup Windows Support "

    ''' <summary>
    ''' Returns an anchor whose click opens url in a popup at a fixed position and size. The window
    ''' ID is reduced to letters, digits and underscores, replaced by jpop when nothing is left, and
    ''' prefixed with _ when it starts with a digit, so it works both as a JavaScript variable and
    ''' as the window name; 9-rep becomes _9rep. With forcefocus, the window object is kept in that
    ''' variable and focused.
    ''' </summary>
    Friend Function JSPopupWindowHTML(ByVal url As String, ByVal windowID As String, ByVal caption As String, ByVal width As Integer, ByVal height As Integer, ByVal left As Integer, ByVal top As Integer, ByVal resizable As Boolean, ByVal scrollbars As Boolean, Optional ByVal statusbar As Boolean = False, Optional ByVal forcefocus As Boolean = True, Optional ByVal CssStyle As String = "") As String
        Dim iResizable As String = IIf(resizable, "yes", "no")
        Dim iScrollbars As String = IIf(scrollbars, "yes", "no")
        Dim iStatusBar As String = IIf(statusbar, "yes", "no")
        Dim iwindowID As String = Regex.Replace(windowID, "[^a-zA-Z0-9_]", "")
        Dim Esc As String = Chr(34)
        iwindowID = IIf(Len(iwindowID) = 0, "jpop", IIf(IsNumeric(Mid(iwindowID, 1, 1)), "_", "") & iwindowID)
        ' The onclick value is wrapped in double quotes, and the window.open arguments inside it
        ' in single quotes.
        JSPopupWindowHTML = "<a href=" & Esc & "javascript:;" & Esc & " onclick=" & Esc &
            IIf(forcefocus, "var " & iwindowID & "=", "") &
            "window.open('" & url & "','" & iwindowID & "','" &
            "width=" & width & ",height=" & height & ",left=" & left & ",top=" & top & ",resizable=" & iResizable &
            ",scrollbars=" & iScrollbars & ",status=" & iStatusBar & "');" &
            IIf(forcefocus, iwindowID & ".focus();", "") &
            Esc & IIf(Len(CssStyle) > 0, " class='" & CssStyle & "'", "") & ">" & caption & "</a>"
    End Function

    ''' <summary>
    ''' The same script as the onclick of JSPopupWindowHTML, with fixed left and top, returned
    ''' without the anchor.
    ''' </summary>
    Friend Function JSPopupWindowCall(ByVal url As String, ByVal windowID As String, ByVal width As Integer, ByVal height As Integer, ByVal left As Integer, ByVal top As Integer, ByVal resizable As Boolean, ByVal scrollbars As Boolean, Optional ByVal statusbar As Boolean = False, Optional ByVal forcefocus As Boolean = True) As String
        Dim iResizable As String = IIf(resizable, "yes", "no")
        Dim iScrollbars As String = IIf(scrollbars, "yes", "no")
        Dim iStatusBar As String = IIf(statusbar, "yes", "no")
        Dim iwindowID As String = Regex.Replace(windowID, "[^a-zA-Z0-9_]", "")
        Dim Esc As String = Chr(34)
        iwindowID = IIf(Len(iwindowID) = 0, "jpop", IIf(IsNumeric(Mid(iwindowID, 1, 1)), "_", "") & iwindowID)
        JSPopupWindowCall = IIf(forcefocus, "var " & iwindowID & "=", "") &
            "window.open(" &
            "'" & url & "','" & iwindowID & "','" &
            "width=" & width & ",height=" & height & ",left=" & left & ",top=" & top & ",resizable=" & iResizable &
            ",scrollbars=" & iScrollbars & ",status=" & iStatusBar & "');" &
            IIf(forcefocus, iwindowID & ".focus();", "")
    End Function

    ''' <summary>
    ''' Centres the popup on screen: left and top are computed from the screen size when the script
    ''' runs. The height is padded by 40, and by 40 more with a status bar, so height 400 with a
    ''' status bar gives top=(screen.height-480)/2.
    ''' </summary>
    Friend Function JSPopupWindowCall(ByVal url As String, ByVal windowID As String, ByVal width As Integer, ByVal height As Integer, ByVal resizable As Boolean, ByVal scrollbars As Boolean, Optional ByVal statusbar As Boolean = False, Optional ByVal forcefocus As Boolean = True) As String
        Dim iResizable As String = IIf(resizable, "yes", "no")
        Dim iScrollbars As String = IIf(scrollbars, "yes", "no")
        Dim iStatusBar As String = IIf(statusbar, "yes", "no")
        Dim iwindowID As String = Regex.Replace(windowID, "[^a-zA-Z0-9_]", "")
        Dim Esc As String = Chr(34)
        iwindowID = IIf(Len(iwindowID) = 0, "jpop", IIf(IsNumeric(Mid(iwindowID, 1, 1)), "_", "") & iwindowID)
        ' The + operators bind tighter than &, so the height, 40 and the status-bar extra are
        ' added as numbers before the text is joined.
        JSPopupWindowCall = IIf(forcefocus, "var " & iwindowID & "=", "") &
            "window.open(" &
            "'" & url & "','" & iwindowID & "','" &
            "width=" & width & ",height=" & height & ",left='+(screen.width-" & width & ")/2+',top='+(screen.height-" & height + 40 + IIf(statusbar, 40, 0) & ")/2+',resizable=" & iResizable &
            ",scrollbars=" & iScrollbars & ",status=" & iStatusBar & "');" &
            IIf(forcefocus, iwindowID & ".focus();", "")
    End Function

    ''' <summary>
    ''' Centred popup whose URL gets &amp;Tgt= plus the current value of the element
    ''' tgtTextClientID, read when the script runs. Because &amp; is appended, url needs a query
    ''' string of its own, such as pick.aspx?mode=1.
    ''' </summary>
    Friend Function JSPopupWindowCall(ByVal url As String, ByVal tgtTextClientID As String, ByVal windowID As String, ByVal width As Integer, ByVal height As Integer, ByVal resizable As Boolean, ByVal scrollbars As Boolean, Optional ByVal statusbar As Boolean = False, Optional ByVal forcefocus As Boolean = True) As String
        Dim iResizable As String = IIf(resizable, "yes", "no")
        Dim iScrollbars As String = IIf(scrollbars, "yes", "no")
        Dim iStatusBar As String = IIf(statusbar, "yes", "no")
        Dim iwindowID As String = Regex.Replace(windowID, "[^a-zA-Z0-9_]", "")
        Dim Esc As String = Chr(34)
        iwindowID = IIf(Len(iwindowID) = 0, "jpop", IIf(IsNumeric(Mid(iwindowID, 1, 1)), "_", "") & iwindowID)
        JSPopupWindowCall = IIf(forcefocus, "var " & iwindowID & "=", "") &
            "window.open(" &
            "'" & url & "&Tgt=' + document.getElementById('" & tgtTextClientID & "').value,'" & iwindowID & "','" &
            "width=" & width & ",height=" & height & ",left='+(screen.width-" & width & ")/2+',top='+(screen.height-" & height + 40 + IIf(statusbar, 40, 0) & ")/2+',resizable=" & iResizable &
            ",scrollbars=" & iScrollbars & ",status=" & iStatusBar & "');" &
            IIf(forcefocus, iwindowID & ".focus();", "")
    End Function

    ''' <summary>
    ''' Anchor form of the centred popup, with the same window-ID rules and height padding as the
    ''' script-only overloads.
    ''' </summary>
    Friend Function JSPopupWindowHTML(ByVal url As String, ByVal windowID As String, ByVal caption As String, ByVal width As Integer, ByVal height As Integer, ByVal resizable As Boolean, ByVal scrollbars As Boolean, Optional ByVal statusbar As Boolean = False, Optional ByVal forcefocus As Boolean = True, Optional ByVal CssStyle As String = "") As String
        Dim iResizable As String = IIf(resizable, "yes", "no")
        Dim iScrollbars As String = IIf(scrollbars, "yes", "no")
        Dim iStatusBar As String = IIf(statusbar, "yes", "no")
        Dim iwindowID As String = Regex.Replace(windowID, "[^a-zA-Z0-9_]", "")
        Dim Esc As String = Chr(34)
        iwindowID = IIf(Len(iwindowID) = 0, "jpop", IIf(IsNumeric(Mid(iwindowID, 1, 1)), "_", "") & iwindowID)
        JSPopupWindowHTML = "<a href=" & Esc & "javascript:;" & Esc & " onclick=" & Esc &
            IIf(forcefocus, "var " & iwindowID & "=", "") &
            "window.open('" & url & "','" & iwindowID & "','" &
            "width=" & width & ",height=" & height & ",left='+(screen.width-" & width & ")/2+',top='+(screen.height-" & height + 40 + IIf(statusbar, 40, 0) & ")/2+',resizable=" & iResizable &
            ",scrollbars=" & iScrollbars & ",status=" & iStatusBar & "');" &
            IIf(forcefocus, iwindowID & ".focus();", "") &
            Esc & IIf(Len(CssStyle) > 0, " class='" & CssStyle & "'", "") & ">" & caption & "</a>"
    End Function

    ''' <summary>
    ''' Registers a script that focuses the window when the page loads; because of the key focus, a
    ''' second registration on the same page is ignored.
    ''' </summary>
    Friend Sub PopUpWindowInit(ByRef CallingPage As System.Web.UI.Page)
        CallingPage.ClientScript.RegisterClientScriptBlock(CallingPage.GetType(), "focus", "<script>self.focus()</script>")
    End Sub

    ''' <summary>
    ''' Also resizes the window to the given outer size, with a separate branch chosen by
    ''' navigator.appName, and when centered is set moves it to the middle of the screen. Each block
    ''' has its own key, so each is emitted once per page.
    ''' </summary>
    Friend Sub PopUpWindowInit(ByRef CallingPage As System.Web.UI.Page, ByVal resizeWidth As Integer, ByVal resizeHeight As Integer, Optional ByVal centered As Boolean = True)
        CallingPage.ClientScript.RegisterClientScriptBlock(CallingPage.GetType(), "focus", "<script>self.focus()</script>")

        Dim resizePopup As String = "<script> if (parseInt(navigator.appVersion)>3) { if (navigator.appName=='Netscape') { top.outerWidth=" & resizeWidth & "; top.outerHeight=" & resizeHeight & ";   }   else top.resizeTo(" & resizeWidth & "," & resizeHeight & "); } </script>"
        CallingPage.ClientScript.RegisterClientScriptBlock(CallingPage.GetType(), "resizeWindow", resizePopup)
        If centered Then CallingPage.ClientScript.RegisterClientScriptBlock(CallingPage.GetType(), "centerWindow", "<script>window.moveTo((screen.width-" & resizeWidth & ")/2,(screen.height-" & resizeHeight & ")/2);</script>")

    End Sub

#End Region

    ''' <summary>
    ''' Writes a change-log row stamped with the current login ID, and returns the new row's
    ''' identity from SCOPE_IDENTITY.
    ''' </summary>
    Friend Function LogChanges(ByVal TableName As String, ByVal KeyData As String, ByVal ChangeType As String, Optional ByVal Modifications As String = "") As Integer
        Return ExecSQLScalar("INSERT INTO tblSecChangeLog (TableName, KeyData, ChangedBy, ChangeType, Modifications) VALUES (" & SQLQuotes(TableName, DBType.DBStringN) & ", " & SQLQuotes(KeyData, DBType.DBStringN) & ", " & GetCurrentLoginID() & ", " & SQLQuotes(ChangeType, DBType.DBStringN) & ", " & SQLQuotes(Modifications, DBType.DBStringN) & "); SELECT SCOPE_IDENTITY() AS LogID", 240, False, "")
    End Function

    ''' <summary>
    ''' Renames a module ability in both the ability-to-URL table and the group wizard table in one
    ''' batch, so group assignments follow the rename. Returns the helper's count.
    ''' </summary>
    Friend Function RenameModuleAbility(ByVal CurModule As String, ByVal CurAbility As String, ByVal NewModule As String, ByVal NewAbility As String) As Integer
        Dim strSql As String = "UPDATE tblSecModuleAbilities SET ModuleName = " & SQLQuotes(NewModule, DBType.DBStringN) & ", Ability = " & SQLQuotes(NewAbility, DBType.DBStringN) & _
            " WHERE ModuleName = " & SQLQuotes(CurModule, DBType.DBStringN) & " AND Ability = " & SQLQuotes(CurAbility, DBType.DBStringN) & _
            ";Update tblSecGroupAbilityWizard SET ModuleName = " & SQLQuotes(NewModule, DBType.DBStringN) & ", Ability = " & SQLQuotes(NewAbility, DBType.DBStringN) & _
            " WHERE ModuleName = " & SQLQuotes(CurModule, DBType.DBStringN) & " AND Ability = " & SQLQuotes(CurAbility, DBType.DBStringN)
        Return ExecSQLNonQuery(strSql, 240, False, "")
    End Function

    ''' <summary>
    ''' Maps one more URL to a module ability.
    ''' </summary>
    Friend Function AddModuleAbilityURL(ByVal CurModule As String, ByVal CurAbility As String, ByVal RelativeURL As String) As Integer
        Dim strSql As String = "INSERT INTO tblSecModuleAbilities (ModuleName, Ability, RelativeURL) VALUES(" & SQLQuotes(CurModule, DBType.DBStringN) & "," & SQLQuotes(CurAbility, DBType.DBStringN) & "," & SQLQuotes(RelativeURL, DBType.DBStringN) & ")"
        Return ExecSQLNonQuery(strSql, 240, False, "")
    End Function

    ''' <summary>
    ''' Removes one URL from a module ability. The second statement then drops the ability from
    ''' every group in the wizard table, but only when no URL is left for it; this relies on the
    ''' count running after the first DELETE.
    ''' </summary>
    Friend Function RemoveModuleAbilityURL(ByVal CurModule As String, ByVal CurAbility As String, ByVal RelativeURL As String) As Integer
        Dim strSql As String = "DELETE FROM tblSecModuleAbilities WHERE ModuleName = " & SQLQuotes(CurModule, DBType.DBStringN) & " AND Ability = " & SQLQuotes(CurAbility, DBType.DBStringN) & " AND RelativeURL = " & SQLQuotes(RelativeURL, DBType.DBStringN) & _
            ";DELETE FROM tblSecGroupAbilityWizard WHERE ModuleName = " & SQLQuotes(CurModule, DBType.DBStringN) & " AND Ability = " & SQLQuotes(CurAbility, DBType.DBStringN) & " AND (SELECT COUNT(RelativeURL) FROM tblSecModuleAbilities WHERE ModuleName = " & SQLQuotes(CurModule, DBType.DBStringN) & " AND Ability = " & SQLQuotes(CurAbility, DBType.DBStringN) & ") = 0"
        Return ExecSQLNonQuery(strSql, 240, False, "")
    End Function

    ''' <summary>
    ''' Assigns a module ability to a group; a group ID of zero or less does nothing and returns 0.
    ''' </summary>
    Friend Function AddGroupModuleAbility(ByVal CurModule As String, ByVal CurAbility As String, ByVal SecGroupID As Integer) As Integer
        If SecGroupID > 0 Then
            Dim strSql As String = "INSERT INTO tblSecGroupAbilityWizard (ModuleName, Ability, SecGroupID) VALUES(" & SQLQuotes(CurModule, DBType.DBStringN) & "," & SQLQuotes(CurAbility, DBType.DBStringN) & "," & SecGroupID & ")"
            Return ExecSQLNonQuery(strSql, 240, False, "")
        End If
    End Function

    ''' <summary>
    ''' Removes the assignment, with the same group-ID guard.
    ''' </summary>
    Friend Function RemoveGroupModuleAbility(ByVal CurModule As String, ByVal CurAbility As String, ByVal SecGroupID As Integer) As Integer
        If SecGroupID > 0 Then
            Dim strSql As String = "DELETE FROM tblSecGroupAbilityWizard WHERE ModuleName = " & SQLQuotes(CurModule, DBType.DBStringN) & " AND Ability = " & SQLQuotes(CurAbility, DBType.DBStringN) & " AND SecGroupID = " & SecGroupID
            Return ExecSQLNonQuery(strSql, 240, False, "")
        End If
    End Function

    ''' <summary>
    ''' Rebuilds one group's permissions from its wizard abilities. All its rows are deleted, then
    ''' one row is inserted per URL of each assigned ability, copying the menu and display columns
    ''' from the group -1 row that UpdateSecDB keeps. URLs with no group -1 row are not added, and
    ''' rows added by hand are gone. Returns True, or False for a group ID of zero or less.
    ''' </summary>
    Friend Function ResetGroupUrl(ByVal SecGroupID As Integer) As Boolean
        If SecGroupID > 0 Then
            Dim strSql As String = "DELETE FROM tblSecGroupPermissions WHERE SecGroupID = " & SecGroupID & _
                                   ";INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL, MenuName, Context, DeadLink, MenuType, TargetFrame, DefaultCss, MouseOverCss) SELECT DISTINCT tblSecGroupAbilityWizard.SecGroupID, tblSecModuleAbilities.RelativeURL, MenuName, Context, DeadLink, MenuType, TargetFrame, DefaultCss, MouseOverCss FROM tblSecGroupPermissions INNER JOIN tblSecModuleAbilities ON tblSecGroupPermissions.RelativeURL = tblSecModuleAbilities.RelativeURL AND tblSecGroupPermissions.SecGroupID = -1 INNER JOIN tblSecGroupAbilityWizard ON tblSecModuleAbilities.ModuleName = tblSecGroupAbilityWizard.ModuleName AND tblSecModuleAbilities.Ability = tblSecGroupAbilityWizard.Ability WHERE tblSecGroupAbilityWizard.SecGroupID = " & SecGroupID
            ExecSQLNonQuery(strSql, 240, False, "")
            Return True
        End If
    End Function

    ''' <summary>
    ''' Keeps existing rows, unlike ResetGroupUrl. It first copies the menu and display columns from
    ''' the group -1 rows onto the group's existing rows for its wizard URLs, then inserts rows for
    ''' any wizard URLs the group lacks. Rows not tied to the wizard stay as they are.
    ''' </summary>
    Friend Function UpdateGroupUrl(ByVal SecGroupID As Integer) As Boolean
        If SecGroupID > 0 Then
            Dim strSql As String = "UPDATE tblSecGroupPermissions SET MenuName = GP2.MenuName, Context = GP2.Context, DeadLink = GP2.DeadLink, MenuType = GP2.MenuType, TargetFrame = GP2.TargetFrame, DefaultCss = GP2.DefaultCss, MouseOverCss = GP2.MouseOverCss FROM tblSecGroupPermissions GP2 INNER JOIN tblSecModuleAbilities ON GP2.RelativeURL = tblSecModuleAbilities.RelativeURL INNER JOIN tblSecGroupAbilityWizard ON tblSecModuleAbilities.ModuleName = tblSecGroupAbilityWizard.ModuleName AND tblSecModuleAbilities.Ability = tblSecGroupAbilityWizard.Ability INNER JOIN tblSecGroupPermissions ON tblSecGroupPermissions.SecGroupID = tblSecGroupAbilityWizard.SecGroupID AND tblSecGroupPermissions.RelativeURL = tblSecModuleAbilities.RelativeURL WHERE tblSecGroupAbilityWizard.SecGroupID = " & SecGroupID & " AND GP2.SecGroupID = -1;" & _
            "INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL, MenuName, Context, DeadLink, MenuType, TargetFrame, DefaultCss, MouseOverCss) SELECT DISTINCT tblSecGroupAbilityWizard.SecGroupID, tblSecModuleAbilities.RelativeURL, MenuName, Context, DeadLink, MenuType, TargetFrame, DefaultCss, MouseOverCss FROM tblSecGroupPermissions INNER JOIN tblSecModuleAbilities ON tblSecGroupPermissions.RelativeURL = tblSecModuleAbilities.RelativeURL AND tblSecGroupPermissions.SecGroupID = -1 INNER JOIN tblSecGroupAbilityWizard ON tblSecModuleAbilities.ModuleName = tblSecGroupAbilityWizard.ModuleName AND tblSecModuleAbilities.Ability = tblSecGroupAbilityWizard.Ability WHERE tblSecGroupAbilityWizard.SecGroupID = " & SecGroupID & " AND tblSecModuleAbilities.RelativeURL NOT IN (SELECT RelativeURL FROM tblSecGroupPermissions WHERE SecGroupID = " & SecGroupID & ");"
            ExecSQLNonQuery(strSql, 240, False, "")
            Return True
        End If
    End Function

#Region " Convert Routines "

    ''' <summary>
    ''' Folds a byte array into exactly Len bytes. The first Len bytes are copied, and every later
    ''' byte is XORed into position i mod Len; shorter input leaves zero bytes at the end. Example:
    ''' with Len 8 and 10 input bytes, the bytes at index 8 and 9 are XORed into positions 0 and 1.
    ''' </summary>
    Friend Function ConvToBytLen(ByVal data() As Byte, ByVal Len As Integer) As Byte()
        Dim cBuff(Len - 1) As Byte
        Dim i As Integer

        For i = LBound(data) To UBound(data)
            If i < Len Then
                cBuff(i) = data(i)
            Else
                cBuff(i Mod Len) = cBuff(i Mod Len) Xor data(i)
            End If
        Next i

        ConvToBytLen = cBuff
    End Function

    ''' <summary>
    ''' Encodes each byte as two base-62 characters, padding a single digit with a leading 0, so the
    ''' output is twice as long as the input. 200 = 3×62+14 gives 3E, 5 gives 05, and 255 gives 47.
    ''' </summary>
    Friend Function ConvToAN(ByVal Data() As Byte) As String
        ConvToAN = ""

        Dim si As Integer = LBound(Data)
        Dim ei As Integer = UBound(Data)
        Dim OC As String
        Dim i As Integer

        For i = si To ei
            OC = ConvLongToB62(Data(i))
            ConvToAN = ConvToAN & IIf(Len(OC) Mod 2 > 0, "0", "") & OC
        Next
    End Function

    ''' <summary>
    ''' Reverses ConvToAN by reading two characters at a time, so 3E05 gives bytes 200 and 5. A
    ''' trailing odd character is read on its own, values over 255 wrap modulo 256 (zz = 3843 gives
    ''' 3), and an empty string gives an empty array.
    ''' </summary>
    Friend Function ConvFromAN(ByVal Data As String) As Byte()
        Dim ub As Integer
        Dim bfr() As Byte, bfrptr As Integer
        Dim i As Integer

        ub = Len(Data) \ 2 + Len(Data) Mod 2 - 1
        ReDim Preserve bfr(ub)
        For i = 1 To Len(Data) Step 2
            bfr(bfrptr) = (ConvB62ToLong(Mid(Data, i, 2)) Mod 256)
            bfrptr = bfrptr + 1
        Next

        Return bfr
    End Function

    ''' <summary>
    ''' Reads a base-62 string from left to right, multiplying the total by 62 before adding each
    ''' digit, so 3E is 3×62+14 = 200. An empty string returns -1.
    ''' </summary>
    Friend Function ConvB62ToLong(ByVal s As String) As Long
        ConvB62ToLong = 0
        If Len(s) > 0 Then
            While Len(s) > 0
                ConvB62ToLong = ConvB62ToB10(Mid(s, 1, 1)) + (ConvB62ToLong * 62)
                s = Mid(s, 2)
            End While
        Else
            ConvB62ToLong = -1
        End If
    End Function

    ''' <summary>
    ''' Writes a non-negative number in base 62, most significant digit first; 0 gives 0, and
    ''' negatives give the text -1.
    ''' </summary>
    Friend Function ConvLongToB62(ByVal lng As Long) As String
        ConvLongToB62 = ""
        If lng > 0 Then
            Do While lng > 0
                ConvLongToB62 = ConvB10ToB62((lng Mod 62)) & ConvLongToB62
                lng = lng \ 62
            Loop
        ElseIf lng = 0 Then
            ConvLongToB62 = "0"
        Else
            ConvLongToB62 = "-1"
        End If
    End Function

    ''' <summary>
    ''' Maps one value from 0 to 61 to its base-62 character: digits first, then A-Z, then a-z.
    ''' Anything outside that range gives an empty string.
    ''' </summary>
    Friend Function ConvB10ToB62(ByVal i As Integer) As String
        ConvB10ToB62 = ""
        If i < 0 Then
            'cannot convert -ve number
        Else
            If i < 10 Then
                ConvB10ToB62 = CStr(i)
            ElseIf i < 36 Then
                ConvB10ToB62 = Chr(i + 55)
            ElseIf i < 62 Then
                ConvB10ToB62 = Chr(i + 61)
            Else
                'val too large
            End If
        End If
    End Function

    ''' <summary>
    ''' Inverse of ConvB10ToB62 for the first character of s; characters outside 0-9, A-Z and a-z
    ''' return -1.
    ''' </summary>
    Friend Function ConvB62ToB10(ByVal s As String) As Integer
        ConvB62ToB10 = -1
        Select Case Asc(s)
            Case 48 To 57 : ConvB62ToB10 = Asc(s) - 48
            Case 65 To 90 : ConvB62ToB10 = Asc(s) - 55
            Case 97 To 122 : ConvB62ToB10 = Asc(s) - 61
            Case Else : 'new num>61, or 0<
        End Select
    End Function

#End Region

#Region " GetCurrentUserIdentityDetails: Debug Functions "
    ''' <summary>
    ''' Reports which Windows account the process runs as and which login SQL Server sees, using the
    ''' given connection string, or ConnStr when none is passed. If the connection or the query
    ''' fails, the error number and message are added in place of the SQL line.
    ''' </summary>
    Friend Function GetCurrentUserIdentityDetails(Optional ByVal _ConnStr As String = "") As String
        Dim iConn As SqlClient.SqlConnection = Nothing
        Dim iComm As SqlClient.SqlCommand = Nothing

        Dim UserNameIIS As String = "   (Windows) " & System.Environment.UserDomainName & "\" & System.Environment.UserName
        Dim UserNameSQL As String
        ' SYSTEM_USER, CURRENT_USER and ORIGINAL_LOGIN give the server login, the database user,
        ' and the login as it was before any impersonation.
        Dim strSQL As String = "SELECT 'SYSTEM_USER: ' + SYSTEM_USER + ', CURRENT_USER: ' + CURRENT_USER + ', ORIGINAL_LOGIN: ' + ORIGINAL_LOGIN()"
        Try
            If Len(_ConnStr) > 0 Then
                iConn = New SqlConnection(_ConnStr)
            Else
                iConn = New SqlConnection(ConnStr)
            End If
            iComm = New SqlClient.SqlCommand(strSQL, iConn)

            iConn.Open()
            UserNameSQL = NZStr(iComm.ExecuteScalar(), "")
            UserNameIIS &= vbCrLf & "   (SQL Server) " & UserNameSQL
        Catch ex As Exception
            ' A VB Catch block fills Err, so Number and Description here describe the caught
            ' exception.
            UserNameIIS &= vbCrLf & "   (SQL Server) ErNo/Msg: " & Err.Number & "/" & Err.Description
        Finally
            ' Close runs whether or not the query failed.
            If Not iConn Is Nothing Then
                iConn.Close()
            End If
            iComm = Nothing
            iConn = Nothing
        End Try
        GetCurrentUserIdentityDetails = UserNameIIS
    End Function
#End Region

End Module
