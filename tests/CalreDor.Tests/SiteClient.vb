Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

' A browser-like client for the running site (./site.sh start): keeps cookies, does not follow
' redirects by itself, posts web-part data and Web Forms postbacks.
Public Class SiteClient
    Public Const BaseURL As String = "http://127.0.0.1:8080"
    Public ReadOnly Cookies As New CookieContainer()
    Private ReadOnly Client As HttpClient
    Public LastBody As String = ""

    Public Sub New()
        Client = New HttpClient(New HttpClientHandler With {.CookieContainer = Cookies, .AllowAutoRedirect = False})
        Client.Timeout = TimeSpan.FromSeconds(100)
    End Sub

    Public Function Send(ByVal Method As String, ByVal Path As String, Optional ByVal Form As IEnumerable(Of KeyValuePair(Of String, String)) = Nothing, Optional ByVal Headers As Dictionary(Of String, String) = Nothing, Optional ByVal Body As HttpContent = Nothing) As HttpResponseMessage
        Dim Req As New HttpRequestMessage(New HttpMethod(Method), BaseURL & Path)
        If Form IsNot Nothing Then Req.Content = New FormUrlEncodedContent(Form)
        If Body IsNot Nothing Then Req.Content = Body
        If Headers IsNot Nothing Then
            For Each H In Headers
                Req.Headers.TryAddWithoutValidation(H.Key, H.Value)
            Next
        End If
        Dim Resp As HttpResponseMessage = Client.SendAsync(Req).Result
        LastBody = Resp.Content.ReadAsStringAsync().Result
        Return Resp
    End Function

    ' The path (and query) that a redirect answer sends the browser to.
    Public Shared Function RedirectedTo(ByVal Resp As HttpResponseMessage) As String
        Return New Uri(New Uri(BaseURL), Resp.Headers.Location).PathAndQuery
    End Function

    Public Function GetPage(ByVal Path As String) As HttpResponseMessage
        Return Send("GET", Path)
    End Function

    ' Posts Data as the web part's "data" field and returns the parsed {"d":{...}} envelope.
    Public Function Part(ByVal WebPartID As String, ByVal Data As Object, Optional ByRef Status As Integer = 0) As Newtonsoft.Json.Linq.JObject
        Dim Resp = Send("POST", "/" & WebPartID, {New KeyValuePair(Of String, String)("data", Newtonsoft.Json.JsonConvert.SerializeObject(Data))})
        Status = CInt(Resp.StatusCode)
        Return CType(Newtonsoft.Json.Linq.JObject.Parse(LastBody)("d"), Newtonsoft.Json.Linq.JObject)
    End Function

    ' Signs in through the Login web part and accepts the usage terms (Web.config sets them).
    Public Function Login(ByVal UserName As String, ByVal Password As String, Optional ByVal RememberMe As Boolean = False) As Newtonsoft.Json.Linq.JObject
        GetPage("/index.aspx")
        Dim Answer = Part("Login.json", New With {.Username = UserName, .Password = Password, .RememberMe = RememberMe})
        If CInt(Answer("RetVal")) = 10003 Then Answer = Part("LoginTnC.json", New With {.Accept = True})
        Return Answer
    End Function

    ' Adds an active login through the data layer; returns its LoginID.
    Public Shared Function NewUser(ByVal UserName As String, ByVal Password As String, Optional ByVal EnhSecMobile As String = Nothing, Optional ByVal MaxFailedLogins As Integer = 5) As Integer
        ExecSQLNonQuery("INSERT INTO tblSecLogins (UserName, DispName, Pwd, Status, EnhSecMobile, MaxFailedLogins) VALUES (" & SQLQuotes(UserName) & ", " & SQLQuotes("User " & UserName) & ", dbo.fnSec_GetUserPwd(" & SQLQuotes(UserName) & ", NULL, " & SQLQuotes(Password) & ", 1), 'A', " & If(EnhSecMobile Is Nothing, "NULL", SQLQuotes(EnhSecMobile)) & ", " & MaxFailedLogins & ")")
        Dim LoginID As Integer = ExecSQLScalar("SELECT LoginID FROM tblSecLogins WHERE UserName=" & SQLQuotes(UserName))
        ExecSQLNonQuery("INSERT INTO tblSecGroupPersons (SecGroupID, LoginID) VALUES (2, " & LoginID & ")")
        Return LoginID
    End Function

    Public Shared Function UniqueName(ByVal Prefix As String) As String
        Return Prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ' The next SMS datagram that the site sends to the gateway's port (Web.config SMSHostPort).
    Public Shared Function ReceiveSMS(ByVal Send As Action) As String
        Using Gateway As New Sockets.UdpClient(New IPEndPoint(IPAddress.Loopback, 25999))
            Gateway.Client.ReceiveTimeout = 15000
            Send()
            Dim From As New IPEndPoint(IPAddress.Any, 0)
            Return Text.Encoding.UTF8.GetString(Gateway.Receive(From))
        End Using
    End Function

    ' The page's form fields (hidden state included) as a browser would post them.
    Public Shared Function FormFields(ByVal Html As String) As Dictionary(Of String, String)
        Dim Fields As New Dictionary(Of String, String)
        For Each M As Match In Regex.Matches(Html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim Name = Attr(M.Value, "name"), Type = LCase(Attr(M.Value, "type"))
            If Name Is Nothing OrElse Type = "submit" OrElse Type = "image" OrElse Type = "button" Then Continue For
            If (Type = "checkbox" OrElse Type = "radio") AndAlso Not Regex.IsMatch(M.Value, "\bchecked\b", RegexOptions.IgnoreCase) Then Continue For
            Fields(Name) = If(Attr(M.Value, "value"), If(Type = "checkbox", "on", ""))
        Next
        For Each M As Match In Regex.Matches(Html, "<select\b[^>]*>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim Name = Attr(M.Value, "name")
            Dim Sel = Regex.Match(M.Groups(1).Value, "<option\b[^>]*selected[^>]*>", RegexOptions.IgnoreCase)
            ' A list box (size or multiple) with nothing selected posts nothing; a drop-down posts its first option.
            If Not Sel.Success AndAlso Not Regex.IsMatch(M.Value, "^<select\b[^>]*\b(size|multiple)\b", RegexOptions.IgnoreCase) Then Sel = Regex.Match(M.Groups(1).Value, "<option\b[^>]*>", RegexOptions.IgnoreCase)
            If Name IsNot Nothing AndAlso Sel.Success Then Fields(Name) = Attr(Sel.Value, "value")
        Next
        For Each M As Match In Regex.Matches(Html, "<textarea\b[^>]*>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim Name = Attr(M.Value, "name")
            ' A browser drops one line break that directly follows <textarea>.
            If Name IsNot Nothing Then Fields(Name) = Regex.Replace(WebUtility.HtmlDecode(M.Groups(1).Value), "^\r?\n", "")
        Next
        Return Fields
    End Function

    Private Shared Function Attr(ByVal Tag As String, ByVal Name As String) As String
        Dim M = Regex.Match(Tag, "\b" & Name & "\s*=\s*(""([^""]*)""|'([^']*)')", RegexOptions.IgnoreCase)
        If Not M.Success Then Return Nothing
        Return WebUtility.HtmlDecode(M.Groups(2).Value & M.Groups(3).Value)
    End Function

    ' Posts the last page back to Path: Changes set fields (Nothing removes one); EventTarget names a
    ' control whose __doPostBack is raised, or a button's name to "click" it (with ButtonValue).
    Public Function PostBack(ByVal Path As String, ByVal Changes As Dictionary(Of String, String), Optional ByVal EventTarget As String = "", Optional ByVal EventArgument As String = "", Optional ByVal Button As String = Nothing, Optional ByVal ButtonValue As String = "") As HttpResponseMessage
        Dim Fields = FormFields(LastBody)
        Fields("__EVENTTARGET") = EventTarget
        Fields("__EVENTARGUMENT") = EventArgument
        If Button IsNot Nothing Then Fields(Button) = ButtonValue
        If Changes IsNot Nothing Then
            For Each C In Changes
                If C.Value Is Nothing Then Fields.Remove(C.Key) Else Fields(C.Key) = C.Value
            Next
        End If
        Return Send("POST", Path, Fields)
    End Function
End Class
