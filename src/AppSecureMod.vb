Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Web
Imports System.Web.Configuration
Imports System.Web.SessionState
Imports System.Configuration

Imports System.IO

Public Class AppSecureMod
    Implements IHttpModule, IRequiresSessionState

    Public Sub Init(context As HttpApplication) Implements IHttpModule.Init
        'The Init method should wire up your desired event handlers

        AddHandler context.BeginRequest, AddressOf MyBeginRequest
        AddHandler context.PostMapRequestHandler, AddressOf MyPostMapRequestHandler
        AddHandler context.PostAcquireRequestState, AddressOf MyPostAcquireRequestState
        AddHandler context.PostRequestHandlerExecute, AddressOf MyPostRequestHandlerExecute

        'Wire up the Session_Start 
        Dim SessionMod As SessionStateModule = CType(context.Modules("Session"), SessionStateModule)
        If SessionMod IsNot Nothing Then
            AddHandler SessionMod.Start, AddressOf Me.Session_Start
        Else
            'Under Mono the modules are not reachable while they are initialised: a new session is met once its state is acquired
            AddHandler context.PostAcquireRequestState, Sub(s, e) If HttpContext.Current.Session IsNot Nothing AndAlso HttpContext.Current.Session.IsNewSession Then Me.Session_Start(s, e)
        End If

        InitApp(False, True, "")

    End Sub

    Public Sub Session_Start(ByVal s As Object, ByVal e As EventArgs)

        On Error GoTo L_ERR

        GuestLogin()

        Exit Sub
L_ERR:
        Dim MsgString As String = "Error in CalreDor.AppSecureMod.Session_Start() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString
        LogRequestParamAllKeys("IGWAS_ERR_AppSecureMod_Session_Start", MsgString, True)
        ModuleLog(MsgString, SeverityLvl.ErrorLogOnly, False, False)
    End Sub

    Public Sub Dispose() Implements IHttpModule.Dispose
        'If you need to, you can clean things up here, otherwise leave it empty
    End Sub

    Private Sub _EnsureInit()

        On Error GoTo L_ERR

        Dim Timeout As Integer = 120
        While Not AllInitted
            Timeout -= 1
            Threading.Thread.Sleep(500)     'Delay a bit while other threads initialize the needed resources, once the resources are initialized this should be passed through on all subsequent requests
            If Timeout <= 0 Then
                HttpContext.Current.Response.End()
            End If
        End While

        If HttpContext.Current.Cache.Item("WP") Is Nothing Then
            'Timing and race conditions may result in a NULL Cache(WP) item, apparently getting past the while statement above before the cache is setup after re-init - so this prevents runtime errors for now
            RefreshWebPartLoookup()
        End If

        Exit Sub
L_ERR:
        Dim MsgString As String = "Error in CalreDor.AppSecureMod._EnsureInit() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString
        LogRequestParamAllKeys("IGWAS_ERR_AppSecureMod_EnsureInit", MsgString, True)
        ModuleLog(MsgString, SeverityLvl.ErrorLogOnly, False, False)

    End Sub

    Private Sub MyBeginRequest(source As Object, e As EventArgs)

        Dim Context As HttpContext
        Dim MsgStr As String                'Error handling and performance timmer

        On Error GoTo L_ERR

        _EnsureInit()

        Context = HttpContext.Current

        If ForceHTTPS <> HttpsRedirect.None Then
            If Context.Request.IsSecureConnection Then
                'Use ForceHTTPS to allow multiple URLs to work within an applications without redirecting the URL in the address bar (when would they ever want something like that?) 
                'http://strictforwebsecurity.com/how-to-enable-transport-security-in-your-application/
                'http://forums.asp.net/t/1771960.aspx 
                Context.Response.AddHeader("Strict-Transport-Security", "max-age=778000")
            Else
                Context.Response.Redirect(Replace(Context.Request.Url.AbsoluteUri, "http://", "https://", 1, 1), True)
                Context.Response.End()
            End If
        End If

        Dim ReqRelPath As String, WebPartID As String
        ReqRelPath = GetReqRelPath()

        If NZInt(ConfigurationManager.AppSettings("BypassIGWAS"), 0) <> 0 Then
            Context.Items("BypassIGWAS") = True
            Exit Sub
        Else
            Select Case LCase(Path.GetExtension(ReqRelPath))
                Case ".css", ".js", ".htm", ".html", ".woff", ".txt", ".jpg", ".jpeg", ".gif", ".png"
                    Context.Items("BypassIGWAS") = True
                    Exit Sub
            End Select
            Context.Items("BypassIGWAS") = False
        End If

        Dim PerfTimer As Stopwatch = New Stopwatch()
        Context.Items("PTmr") = PerfTimer

        PerfTimer.Start()

        Context.Items("WebPartID") = ""
        WebPartID = Mid(Context.Request.Path, InStrRev(Context.Request.Path, "/") + 1)
        Dim WPI As WebPartInfo
        WPI = Nothing
        If _IsWebPart(Context, WebPartID, WPI) Then
            Context.RewritePath(GetReqAppPath() & WPI.HandlerURL, False)
        End If

        Exit Sub
L_ERR:
        MsgStr = "Error in CalreDor.AppSecureMod.MyBeginRequest() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString
        LogRequestParamAllKeys("IGWAS_ERR_AppSecureMod_MyBeginRequest", MsgStr, True)
        ModuleLog(MsgStr, SeverityLvl.ErrorLogOnly, False, False)
        EndPerformanceTimer(Context, MsgStr)
    End Sub

    Private Function _IsWebPart(ByRef C As HttpContext, ByRef ChkWebPartID As String, ByRef WPI As WebPartInfo) As Boolean

        Dim MsgStr As String
        Dim DT As DataTable, DR As DataRow

        On Error GoTo L_ERR

        'Quick WebPart lookup
        Dim CachingWebPartID As String = LCase(ChkWebPartID)
        Dim Ext As String = Mid(CachingWebPartID, InStrRev(CachingWebPartID, ".") + 1)  'Eliminate nonsensical requests for fast (previously undocumented) handlers for PhotoGallery.ashx.old , etc...

        Select Case Ext
            Case "json", "part", "appcache"
            Case Else
                Return False
        End Select

        If _WebParts.TryGetValue(CachingWebPartID, WPI) Then
            'already in cache, skip ahead
            GoTo SkipSearch
        End If

        If _NotWebPart.ContainsKey(CachingWebPartID) Then
            Return False
            'Not a WebPart
        End If

        DT = Nothing
        If ExecSQLDR("SELECT WebPartID,HandlerURL,AllowedExternalDomains,ReqSecretKey,CacheDurationS,CacheOnParams,LogType FROM tblSecWebParts WHERE WebPartID=" & SQLQuotes(ChkWebPartID, DBType.DBStringN), DT, 240, False, "") <= 0 Then
            _NotWebPart.TryAdd(CachingWebPartID, True)    'Might be a problem later during long outages - but should be fine if the server is restarted (either manually or automatic app recycling)
            Return False
            'Not a WebPart
        End If

        DR = DT.Rows(0)
        WPI = New WebPartInfo
        WPI.HandlerURL = NZStr(DR.Item("HandlerURL"), "")
        WPI.CacheDurationS = DR.Item("CacheDurationS")
        WPI.CacheOnParams = DR.Item("CacheOnParams")
        WPI.LogType = DR.Item("LogType")
        WPI.SecretKey = DR.Item("ReqSecretKey")
        WPI.AllowedDomains = "|" & LCase(Trim(DR.Item("AllowedExternalDomains"))) & "|"

        If _WebParts.TryAdd(CachingWebPartID, WPI) Then
            ModuleLog("Caching " & ChkWebPartID, SeverityLvl.DebugInfo, True, True)
        Else
            ModuleLog("Caching " & ChkWebPartID & " _WebParts.TryAdd FAILED", SeverityLvl.DebugInfo, True, True)
        End If

SkipSearch:
        C.Items("WebPartID") = CachingWebPartID
        C.Items("WebPartSK") = WPI.SecretKey
        C.Items("WebPartXD") = WPI.AllowedDomains
        C.Items("CacheDurationS") = WPI.CacheDurationS
        C.Items("CacheOnParams") = WPI.CacheOnParams
        C.Items("WebPartQS") = GetWebPartQS(C)

        'Some clients (angular http service) puts the secret key in a header (but they can't for JSONP using ng-src)
        'ReqSecretKey column NULL means auth token not required in request

        'Passing auth key in cookie header may avoid issues with server limits for URL lengths (and not displaying sensitive auth key data in the URL)
        C.Items("SecretKey") = GetKeyVal(C, "SecretKey")

        C.Items("ReqGUID") = GetKeyVal(C, "ReqGUID")

        If WPI.LogType <> 0 Then
            LogRequestParamAllKeys("IGWAS " & NZStr(C.Items("ReqGUID"), "") & " ", "", True)
        End If

        Return True

L_ERR:
        MsgStr = "Error in CalreDor.AppSecureMod._IsWebPart() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString
        LogRequestParamAllKeys("IGWAS_ERR_AppSecureMod_IsWebPart", MsgStr, True)
        ModuleLog(MsgStr, SeverityLvl.ErrorLogOnly, False, False)
        Return False

    End Function


    Private Function GetKeyVal(ByRef C As HttpContext, Key As String) As String
        On Error GoTo L_ERR


        GetKeyVal = C.Request.Form.Get(Key)
        If GetKeyVal IsNot Nothing Then Exit Function


        GetKeyVal = C.Request.QueryString.Get(Key)
        If GetKeyVal IsNot Nothing Then Exit Function


        GetKeyVal = C.Request.Cookies.Get(Key).Value
        If GetKeyVal IsNot Nothing Then Exit Function

NoneFound:
        Return ""

L_ERR:
        GoTo NoneFound

    End Function

    Private Function GetWebPartQS(ByRef C As HttpContext) As String
        On Error GoTo L_ERR
        Return C.Request.Url.Query
L_ERR:
        Return ""
    End Function

    Private Sub MyPostMapRequestHandler(ByVal s As Object, e As EventArgs)

        Dim C As HttpContext
        Dim MsgStr As String

        On Error GoTo L_ERR

        C = HttpContext.Current

        If NZBool(C.Items("BypassIGWAS"), False) Then
            Exit Sub
        End If

        If TypeOf C.Handler Is System.Web.SessionState.IReadOnlySessionState OrElse TypeOf C.Handler Is System.Web.SessionState.IRequiresSessionState Then
            'If the handler implements a session state interface we keep its mode
        Else
            'Otherwise we use the ReadOnly mode
            C.SetSessionStateBehavior(System.Web.SessionState.SessionStateBehavior.ReadOnly)
        End If

        Exit Sub
L_ERR:
        MsgStr = "Error in CalreDor.AppSecureMod.MyPostMapRequestHandler() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString
        LogRequestParamAllKeys("IGWAS_ERR_AppSecureMod_MyPostMapRequestHandler", MsgStr, True)
        ModuleLog(MsgStr, SeverityLvl.ErrorLogOnly, False, False)

        EndPerformanceTimer(C, MsgStr)
    End Sub

    Private Sub MyPostAcquireRequestState(ByVal s As Object, e As EventArgs)

        Dim C As HttpContext
        Dim ReqRelURL As String, zzErr As String

        C = HttpContext.Current

        zzErr = "1"

        If NZBool(C.Items("BypassIGWAS"), False) Then
            Exit Sub                'Skip pre-processing on stile, script, css, and other "static" requests to simplify code (adding here avoids any processing on CSS & related static files in the processing below
        End If

        zzErr &= " 2"

        ReqRelURL = GetReqRelPath()

        C.Items("CanAccess") = 0

        Try
            zzErr &= " 3"
            If BypassPagesH.ContainsKey(LCase(ReqRelURL)) Then
                C.Items("CanAccess") = 1
            Else
                zzErr &= " 4"
                Dim WebPartID As String = C.Items("WebPartID")

                If Len(WebPartID) > 0 Then
                    zzErr &= " 5"
                    zzErr &= " 6"
                    If ProcessWebPartCORS_IsOPTIONSReq(C, WebPartID) Then
                        zzErr &= " 28"
                        'Response to options request, skip to post map request handler (where static will be sent)
                        C.Handler = New Empty_HttpHandler
                        Exit Sub
                    End If
                    zzErr &= " 7"
                    'Dont need to pass WPI in (just pass in a valid structure) unless SkipInsert = True (and even then it is better to pull the SK from the options request
                    Dim WPI As Object
                    WPI = Nothing
                    zzErr &= " 8"
                    If Not PreprocessWebPart(C, WPI, True, False, False) Then
                        zzErr &= " 9"
                        ModuleLog("Invalid WebPart " & WebPartID & " Request Denied", SeverityLvl.ErrorLogOnly, False, False)

                        If InStr(Right(WebPartID, 5), ".json", CompareMethod.Text) Then
                            'Note: This throws off processing time, but due to it's nature as input validation for an error scenario, this should be OK
                            GoTo JSONErrNoAccess
                        Else
                            GoTo ErrNoAccess
                        End If
                    End If

                    zzErr &= " 10"
                    If CheckGuestAccessWebPart(WebPartID) Then
                        'Safe to serve to a guest user
                        zzErr &= " 11"
                        C.Items("CanAccess") = 1
                        If InStr(Right(WebPartID, 5), ".json", CompareMethod.Text) Then
                            GoTo JSONCacheOK
                        Else
                            GoTo CacheNoCache
                        End If
                    End If

                    zzErr &= " 12"
                    If CheckValidLoggedInSession() Then
                        zzErr &= " 13"
                        If CheckUserAccessWebPart(GetCurrentLoginID(), WebPartID) Then
                            zzErr &= " 14"
                            'Valid logged on user
                            C.Items("CanAccess") = 1
                            If InStr(Right(WebPartID, 5), ".json", CompareMethod.Text) Then
                                GoTo JSONCacheOK
                            Else
                                GoTo CacheNoCache
                            End If
                        Else
                            zzErr &= " 15"
                            ModuleLog("No Access to WebPart " & WebPartID & " (LoginID:" & GetCurrentLoginID() & ")", SeverityLvl.ErrorLogOnly, False, False)
                            If InStr(Right(WebPartID, 5), ".json", CompareMethod.Text) Then
                                'Note: This throws off processing time, but due to it's nature as input validation for an error scenario, this should be OK
                                GoTo JSONErrNoAccess
                            Else
                                GoTo ErrNoAccess
                            End If
                        End If
                    End If
                    zzErr &= " 17"
                    ModuleLog("No Access to WebPart " & WebPartID & " (Not logged in)", SeverityLvl.ErrorLogOnly, False, False)
                    'No session information, not logged in

                    If InStr(Right(WebPartID, 5), ".json", CompareMethod.Text) Then
                        'Note: This throws off processing time, but due to it's nature as input validation for an error scenario, this should be OK
                        GoTo JSONErrNoLogin
                    Else
                        GoTo ErrNoLogin
                    End If

                Else                'Not a WebPartID Request
                    zzErr &= " 18"
                    '               aspx and ashx files In \Reports need to be cleared, subdir Is for File Explorer web files
                    Select Case LCase(Path.GetExtension(ReqRelURL))
                        Case ".aspx", ".ashx", ".asmx"
                            zzErr &= " 19"
                            If CheckGuestAccess(ReqRelURL) Then
                                'Safe to serve to a guest user
                                zzErr &= " 20"
                                C.Items("CanAccess") = 1
                            Else
                                zzErr &= " 21"
                                If CheckValidLoggedInSession() Then
                                    zzErr &= " 22"
                                    If CheckUserAccess(GetCurrentLoginID(), ReqRelURL) Then
                                        zzErr &= " 23"
                                        C.Items("CanAccess") = 1
                                    Else
                                        zzErr &= " 24"
                                        GoTo ErrNoAccess    'Do WhatEverNecessary
                                    End If
                                Else
                                    zzErr &= " 26"
                                    GoTo ErrNoLogin
                                End If
                            End If
                        Case Else
                            zzErr &= " 27"
                            C.Items("CanAccess") = 1
                    End Select
                End If
            End If
CacheNoCache:
            zzErr &= " 29"
            Select Case LCase(Path.GetExtension(ReqRelURL))
                Case ".aspx", ".ashx"
                    C.Response.AppendHeader("Cache-Control", "no-cache,private,must-revalidate,max-stale=0,post-check=0,pre-check=0")
                    C.Response.AppendHeader("Pragma", "no-cache")
                    C.Response.AppendHeader("Expires", "Mon, 26 Jul 1997 05:00:00 GMT")
                Case Else
            End Select

            Exit Sub
ErrNoAccess:
            zzErr &= " 30"
            C.Response.Redirect(GetReqAppPath() & NoAccessPage & "?" & ReqRelURL, False)
            LogRequestParamAllKeys("IGWAS_Err_NoAccess", "No access to " & ReqRelURL, True)
            C.Handler = New ErrNoAccess_HttpHandler
            Exit Sub
ErrNoLogin:
            zzErr &= " 31"
            If Not C.Session Is Nothing Then
                zzErr &= " 32"
                'WebService clients do not have an ASP.Net session instantiated and don't use redirects

                If Len(ReqRelURL) = 0 OrElse ReqRelURL = "/" Then
                    zzErr &= " 33"
                    C.Session("prelogin") = ""
                Else
                    zzErr &= " 34"
                    Dim Qs As String = C.Request.ServerVariables("QUERY_STRING")
                    C.Session("prelogin") = GetReqAppPath() & ReqRelURL & IIf(Len(Qs) > 0, "?" & Qs, "")
                End If
                zzErr &= " 35"
                C.Items("ReqLoginAuth") = GetReqAppPath() & LoginPage
                zzErr &= " 36"
                LogRequestParamAllKeys("IGWAS_Err_NoLogin", "No access to " & ReqRelURL & " (not logged in)", True)
                C.Handler = New ErrNoLogin_HttpHandler
                zzErr &= " 37"
            End If

            zzErr &= " 38"
            Exit Sub
JSONCacheOK:
            zzErr &= " 39"
            C.Response.AppendHeader("Cache-Control", "no-cache,private,must-revalidate,max-stale=0,post-check=0,pre-check=0")
            C.Response.AppendHeader("Pragma", "no-cache")
            C.Response.AppendHeader("Expires", "Mon, 26 Jul 1997 05:00:00 GMT")
            Exit Sub

JSONErrNoAccess:
            zzErr &= " 40"
            LogRequestParamAllKeys("IGWAS_JSONErr_NoAccess", "No access to " & ReqRelURL, True)
            C.Handler = New JSONErrNoAccess_HttpHandler
            Exit Sub

JSONErrNoLogin:
            zzErr &= " 41"
            LogRequestParamAllKeys("IGWAS_JSONErr_NoLogin", "No access to " & ReqRelURL & " (not logged in)", True)
            C.Handler = New JSONErrNoLogin_HttpHandler

        Catch ex As Exception
            Dim MsgString As String = "Error in CalreDor.AppSecureMod.MyPostAcquireRequestState() : " & "ReqRelURL: " & ReqRelURL & vbCrLf & "PageRequest: " & C.Request.UserHostAddress & " from page (RawURL)1: " & C.Request.RawUrl & vbCrLf & "zzzErr: " & zzErr & vbCrLf & "ex.Message (1): " & ex.Message
            Dim ExNum As Integer = 2
            Dim ExTemp As Exception = ex.InnerException
            While ExTemp IsNot Nothing
                MsgString &= vbCrLf & "ex.Message (" & ExNum & "): " & ExTemp.Message
                ExTemp = ExTemp.InnerException
                ExNum += 1
            End While
            LogRequestParamAllKeys("IGWAS_ERR_AppSecureMod_MyPostAcquireRequestState", MsgString, True)
            ModuleLog(MsgString, SeverityLvl.ErrorLogOnly, False, False)
            EndPerformanceTimer(C, MsgString)
        End Try

        zzErr &= " 42"

    End Sub

    Private Function ProcessWebPartCORS_IsOPTIONSReq(ByRef C As HttpContext, WebPartID As String) As Boolean
        'return true if this is an options request
        On Error GoTo L_ERR
        WebPartID = LCase(WebPartID)

        'Check if this is a valid CORS request and process as such (add CORS response headers)
        Dim ReqOrigin As String
        ReqOrigin = C.Request.Headers("Origin")
        Dim ReqCORS As String
        ReqCORS = "|" & Trim(Replace(Replace(LCase(ReqOrigin), "http://", "", 1, 1), "https://", "", 1, 1)) & "|"
        Dim AllowedDomainsC As String

        AllowedDomainsC = C.Items("WebPartXD")

        Dim MethodU As String

        If Len(ReqOrigin) > 0 Then
            'Lookup is case insensative
            Dim ListedOrigin As Boolean = InStr(AllowedDomainsC, ReqCORS, CompareMethod.Binary) > 0
            If ListedOrigin OrElse InStr(AllowedDomainsC, "|*|", CompareMethod.Binary) > 0 Then
                If ListedOrigin Then
                    'Credentials are only shared with explicitly listed domains
                    C.Response.AppendHeader("Access-Control-Allow-Origin", ReqOrigin)
                    C.Response.AppendHeader("Access-Control-Allow-Credentials", "true")
                Else
                    'Wildcard entry: any origin may read, without credentials
                    C.Response.AppendHeader("Access-Control-Allow-Origin", "*")
                End If

                'For OPTIONS 
                MethodU = C.Request.HttpMethod.ToUpper
                If MethodU = "OPTIONS" Then
                    'Something a bit special happens here - CORS handling need to be processed in the Module while serving the webpart starts in the Handler (and this piece of code doesn't actually work in the handler (the header is never sent) while it works awesome in the module....

                    ' http://www.codeproject.com/Articles/224750/CORS-JQUERY  'Though we automatically return client-requested headers, so should be good 
                    C.Response.AppendHeader("Access-Control-Max-Age", "86400") 'one day in seconds
                    C.Response.AppendHeader("Access-Control-Allow-Methods", "POST,GET,PUT,DELETE,OPTIONS")

                    'Dynamic handling of client provided "*" versions of headers
                    Dim ReqHeaders As String = String.Join(",", C.Request.Headers("Access-Control-Request-Headers"))
                    If Not String.IsNullOrEmpty(ReqHeaders) Then
                        C.Response.AppendHeader("Access-Control-Allow-Headers", ReqHeaders)
                    End If

                    ' This is called to check the header exposed, etc before the request for the actual query is made, "The Allow-Origin and Allow-Credentials headers need to be the same in both the request for credentials and the actual information request."
                    C.Items("CanAccess") = 1
                    Return True
                End If
            End If
        End If

        Return False

L_ERR:
        Dim MsgStr As String = "Error in CalreDor.AppSecureMod.ProcessWebPartCORS_IsOPTIONSReq() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString & vbCrLf & "WebPartID: " & WebPartID & vbCrLf & "PageRequest: " & C.Request.UserHostAddress & " from page (RawURL)1: " & C.Request.RawUrl
        LogRequestParamAllKeys("IGWAS_ERR_AppSecureMod_ProcessWebPartCORS_IsOPTIONSReq", MsgStr, True)
        ModuleLog(MsgStr, SeverityLvl.ErrorLogOnly, False, False)

        Return False

    End Function


    Private Sub MyPostRequestHandlerExecute(source As Object, e As EventArgs)
        Dim C As HttpContext

        On Error GoTo L_ERR

        C = HttpContext.Current

        If NZBool(C.Items("BypassIGWAS"), False) Then
            Exit Sub
        End If

        EndPerformanceTimer(C, "")
        Exit Sub

L_ERR:
        Dim MsgStr As String = "Error in CalreDor.AppSecureMod.MyPostRequestHandlerExecute() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString
        LogRequestParamAllKeys("IGWAS_ERR_AppSecureMod_MyPostRequestHandlerExecute", MsgStr, True)
        ModuleLog(MsgStr, SeverityLvl.ErrorLogOnly, False, False)
        EndPerformanceTimer(C, MsgStr)
    End Sub
    Private Sub EndPerformanceTimer(ByRef C As HttpContext, ByRef Details As String)
        Dim CurContext As String, ReqGUID As String, ElapsedMS As Double, PerfTimer As Stopwatch

        'We're interjecting the app secure beginning handler before pretty much everything and ending after pretty much everything - so we'll capture the spectrum of overhead. 

        PerfTimer = TryCast(C.Items.Item("PTmr"), Stopwatch)
        ElapsedMS = -1
        If Not PerfTimer Is Nothing Then
            PerfTimer.Stop()
            ElapsedMS = PerfTimer.ElapsedTicks / Stopwatch.Frequency * 1000
        End If
        CurContext = GetCurContext()
        If Len(CurContext) > 0 Then
            If Len(Details) > 0 Then
                Details = CurContext & ":" & Details
            Else
                Details = CurContext
            End If
        End If

        ReqGUID = NZStr(C.Items.Item("ReqGUID"), "")
        If Len(ReqGUID) > 0 Then
            If Len(Details) > 0 Then
                Details = ReqGUID & ":" & Details
            Else
                Details = ReqGUID
            End If
        End If


        Dim SQL As String, ErrStr As String = ""
        If C.Session Is Nothing Then
            SQL = "INSERT INTO tblSecAccessLog (ReqDate,SessionID,LoginID,RequestedURL,WebPartID,CanAccess,Details,ProcTimeMS,RequestorIP,UserAgent,ReferrerURL) VALUES (GETDATE(),''," & GetCurrentLoginID() & "," & SQLQuotes(C.Items("ReqRelURL"), DBType.DBStringN) & "," & SQLQuotes(C.Items("WebPartID"), DBType.DBStringN) & "," & SQLQuotes(NZInt(C.Items("CanAccess"), 0), DBType.DBNumeric) & "," & SQLQuotes(Details, DBType.DBStringN) & "," & ElapsedMS & "," & SQLQuotes(Left(NZStr(C.Request.UserHostAddress, ""), 50), DBType.DBString) & "," & SQLQuotes(Left(NZStr(C.Request.UserAgent, ""), 300), DBType.DBStringN) & "," & SQLQuotes(Left(NZStr(C.Request.ServerVariables("HTTP_REFERER"), ""), 300), DBType.DBStringN) & ");"
            ErrStr = ""
            Call ExecSQLNonQuery(SQL, 240, False, ErrStr)
        Else
            SQL = "INSERT INTO tblSecAccessLog (ReqDate,SessionID,LoginID,RequestedURL,WebPartID,CanAccess,Details,ProcTimeMS,RequestorIP,UserAgent,ReferrerURL) VALUES (GETDATE()," & SQLQuotes(C.Session.SessionID, DBType.DBStringN) & "," & GetCurrentLoginID() & "," & SQLQuotes(C.Items("ReqRelURL"), DBType.DBStringN) & "," & SQLQuotes(C.Items("WebPartID"), DBType.DBStringN) & "," & SQLQuotes(NZInt(C.Items("CanAccess"), 0), DBType.DBNumeric) & "," & SQLQuotes(Details, DBType.DBStringN) & "," & ElapsedMS & "," & SQLQuotes(Left(NZStr(C.Request.UserHostAddress, ""), 50), DBType.DBString) & "," & SQLQuotes(Left(NZStr(C.Request.UserAgent, ""), 300), DBType.DBStringN) & "," & SQLQuotes(Left(NZStr(C.Request.ServerVariables("HTTP_REFERER"), ""), 300), DBType.DBStringN) & ");"
            ErrStr = ""
            Call ExecSQLNonQuery(SQL, 240, False, ErrStr)
        End If

    End Sub

End Class

''' <summary>
''' Handlers that AppSecureMod hands a request to when it answers the request itself; they keep the
''' session state so that what the module wrote to it (such as "prelogin") is saved.
''' </summary>
Public MustInherit Class AppSecureMod_HttpHandler
    Implements IHttpHandler, IRequiresSessionState
    Public MustOverride Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property
End Class

''' <summary>OPTIONS pre-flight: the CORS headers are already set, so the answer is headers only.</summary>
Public Class Empty_HttpHandler
    Inherits AppSecureMod_HttpHandler
    Public Overrides Sub ProcessRequest(context As HttpContext)
        context.Response.SuppressContent = True
    End Sub
End Class

''' <summary>The redirect to the no-access page is already queued; nothing else is served.</summary>
Public Class ErrNoAccess_HttpHandler
    Inherits AppSecureMod_HttpHandler
    Public Overrides Sub ProcessRequest(context As HttpContext)
        context.ApplicationInstance.CompleteRequest()
    End Sub
End Class

''' <summary>Sends the browser to the log-in page that AppSecureMod put in Items("ReqLoginAuth").</summary>
Public Class ErrNoLogin_HttpHandler
    Inherits AppSecureMod_HttpHandler
    Public Overrides Sub ProcessRequest(context As HttpContext)
        context.Response.Redirect(context.Items("ReqLoginAuth"), False)
    End Sub
End Class

Public Class JSONErrNoAccess_HttpHandler
    Inherits AppSecureMod_HttpHandler
    Public Overrides Sub ProcessRequest(context As HttpContext)
        SendJSON(ResultCodes.NoAccess, "No access", "")
    End Sub
End Class

Public Class JSONErrNoLogin_HttpHandler
    Inherits AppSecureMod_HttpHandler
    Public Overrides Sub ProcessRequest(context As HttpContext)
        SendJSON(ResultCodes.NoAccess_NoLogin, "Not logged in", "")
    End Sub
End Class
