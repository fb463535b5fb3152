Imports System.Net
Imports System.Text.RegularExpressions

' Start, page guard and web parts through the running site (./site.sh start), as a browser or an AJAX client uses them.
<Collection("Site")>
Public Class SiteJobsTests

    <Fact>
    Public Sub StartMakesAGuestSessionWithAWebPartKey()
        Dim Browser As New SiteClient()
        Dim Resp = Browser.GetPage("/index.aspx")
        Assert.Equal(HttpStatusCode.OK, Resp.StatusCode)
        Assert.Contains("<span id=""lblUsername"">Guest</span>", Browser.LastBody)
        Assert.Contains(Resp.Headers.GetValues("Set-Cookie"), Function(C) C.StartsWith("BELNEVAN=WebPartKey="))
        ' The start page labels a guest "Guest", but LoginInfo.json reports an empty Username for
        ' the same session.
        Assert.Equal("", CStr(Browser.Part("LoginInfo.json", New With {.x = 1})("RetData")("Username")))
    End Sub

    <Fact>
    Public Sub GuardSendsToLogInKeepsPreloginAndDeniesOtherPages()
        Dim Admin As New SiteClient()
        ' The access log is counted before the requests so that rows left by earlier tests don't
        ' break the later check.
        Dim Before As Integer = ExecSQLScalar("SELECT COUNT(*) FROM tblSecAccessLog WHERE RequestedURL=N'/Security/SecEditGroup.aspx'")
        Dim Resp = Admin.GetPage("/Security/SecEditGroup.aspx")
        ' An anonymous request to a guarded page gets a 302 to the login page instead of the page
        ' itself.
        Assert.Equal(HttpStatusCode.Found, Resp.StatusCode)
        Assert.Equal("/Portal/PortalLogin.aspx", SiteClient.RedirectedTo(Resp))
        ' Login answers with the page that was asked for before the redirect, so the client can
        ' return there after signing in.
        Assert.Equal("/Security/SecEditGroup.aspx", CStr(Admin.Login("admin", "admin123")("RetData")))
        Assert.Equal(HttpStatusCode.OK, Admin.GetPage("/Security/SecEditGroup.aspx").StatusCode)
        ' At least two new log rows are expected, one for the redirected request and one for the
        ' served request; ">=" tolerates rows written by other tests meanwhile.
        Assert.True(ExecSQLScalar("SELECT COUNT(*) FROM tblSecAccessLog WHERE RequestedURL=N'/Security/SecEditGroup.aspx'") >= Before + 2)

        ' A unique name lets reruns create a fresh user without colliding with users left in the
        ' database.
        Dim User As New SiteClient(), Name As String = SiteClient.UniqueName("guard")
        SiteClient.NewUser(Name, "pw-" & Name)
        User.Login(Name, "pw-" & Name)
        Resp = User.GetPage("/Security/SecEditGroup.aspx")
        Assert.Equal(HttpStatusCode.Found, Resp.StatusCode)
        ' A signed-in user without rights is sent to NoAccess with the denied path as the query
        ' string.
        Assert.Equal("/Portal/NoAccess.aspx?/Security/SecEditGroup.aspx", SiteClient.RedirectedTo(Resp))
        Assert.Equal(HttpStatusCode.OK, User.GetPage("/Portal/NoAccess.aspx?/Security/SecEditGroup.aspx").StatusCode)
        ' An unknown path answers 404 rather than a redirect.
        Assert.Equal(HttpStatusCode.NotFound, User.GetPage("/no-such-style.css").StatusCode)
    End Sub

    <Fact>
    Public Sub WebPartsAreRewrittenGuardedAndAnswerCors()
        Dim Guest As New SiteClient(), Status As Integer
        ' An unregistered part name gives 404, while a registered but forbidden part gives 403.
        Assert.Equal(HttpStatusCode.NotFound, Guest.GetPage("/NoSuchPart.json").StatusCode)
        Dim Answer = Guest.Part("MyGroups.json", New With {.x = 1}, Status)
        Assert.Equal(403, Status)
        ' A guest is refused with NoAccess_NoLogin, while the signed-in user at 64 gets NoAccess.
        Assert.Equal(CInt(ResultCodes.NoAccess_NoLogin), CInt(Answer("RetVal")))

        ' For an allowed origin, the preflight echoes that origin and the requested headers and
        ' returns an empty body.
        Dim Headers As New Dictionary(Of String, String) From {{"Origin", "http://app.example.test"}, {"Access-Control-Request-Headers", "X-Req"}}
        Dim Resp = Guest.Send("OPTIONS", "/LoginInfo.json", Nothing, Headers)
        Assert.Equal("http://app.example.test", Resp.Headers.GetValues("Access-Control-Allow-Origin").Single())
        Assert.Equal("X-Req", Resp.Headers.GetValues("Access-Control-Allow-Headers").Single())
        Assert.Equal("", Guest.LastBody)
        Resp = Guest.Send("OPTIONS", "/LoginInfo.json", Nothing, New Dictionary(Of String, String) From {{"Origin", "http://other.example.test"}})
        ' An origin that isn't allowed gets no Access-Control-Allow-Origin header.
        Assert.False(Resp.Headers.Contains("Access-Control-Allow-Origin"))

        Dim PartID As String = SiteClient.UniqueName("admins") & ".json"
        ' Registers a fresh part that is granted only to group ID 3.
        ExecSQLNonQuery("INSERT INTO tblSecWebParts (WebPartID, HandlerURL) VALUES (" & SQLQuotes(PartID) & ", N'/JSONDB.ashx?PartSQL=SELECT COUNT(*) AS Groups FROM tblSecGroups'); INSERT INTO tblSecWebPartPermissions (SecGroupID, WebPartID) VALUES (3, " & SQLQuotes(PartID) & ")")
        Dim User As New SiteClient(), Name As String = SiteClient.UniqueName("wp")
        SiteClient.NewUser(Name, "pw-" & Name)
        User.Login(Name, "pw-" & Name)
        ' A new user's first group row is Everyone.
        Assert.Equal("Everyone", CStr(User.Part("MyGroups.json", New With {.x = 1})("RetData")("Tbl")("Rows")(0)("SecGroupName")))
        Answer = User.Part(PartID, New With {.x = 1}, Status)
        Assert.Equal(403, Status)
        Assert.Equal(CInt(ResultCodes.NoAccess), CInt(Answer("RetVal")))
        Dim Admin As New SiteClient()
        Admin.Login("admin", "admin123")
        ' Only a lower bound on the count is checked, so groups added by other tests don't matter.
        Assert.True(CInt(Admin.Part(PartID, New With {.x = 1})("RetData")("Tbl")("Rows")(0)("Groups")) >= 3)
    End Sub
End Class
