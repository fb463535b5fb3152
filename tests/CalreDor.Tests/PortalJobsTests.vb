Imports System.Net

' CanAccess and GetMenu, JSONDB web parts, impersonation, log-out and the menu frame.
<Collection("Site")>
Public Class PortalJobsTests

    ' A user in a new group whose menu rows are: Top (no context), Top\Plain (no context),
    ' Top\Mobile ({Mobile}) and Top\All ({All}); plus a guest-group menu row.
    Private Shared Function UserWithMenu(ByRef Top As String, ByRef Name As String) As SiteClient
        ' Top is the group name, the prefix of each menu name and the URL folder, so menu rows can
        ' be told apart from those of other tests.
        Top = SiteClient.UniqueName("Menu")
        Name = SiteClient.UniqueName("menu")
        Dim LoginID As Integer = SiteClient.NewUser(Name, "pw")
        ExecSQLNonQuery("INSERT INTO tblSecGroups (SecGroupName, DefaultStartPage) VALUES (" & SQLQuotes(Top) & ", N'')")
        Dim GroupID As Integer = ExecSQLScalar("SELECT SecGroupID FROM tblSecGroups WHERE SecGroupName=" & SQLQuotes(Top))
        ExecSQLNonQuery("INSERT INTO tblSecGroupPersons (SecGroupID, LoginID) VALUES (" & GroupID & ", " & LoginID & ")")
        ' Each entry is "URL|MenuName|DefaultCss|Context"; for example,
        ' "/t/mobile.aspx|Top\Mobile||{Mobile}" splits into an empty DefaultCss and the context
        ' {Mobile}.
        For Each Row In {"/Portal/NoAccess.aspx|" & Top & "|X|", "/t/plain.aspx|" & Top & "\Plain||", "/t/mobile.aspx|" & Top & "\Mobile||{Mobile}", "/t/all.aspx|" & Top & "\All||{All}", "/t/guest.aspx|" & Top & "Guest||"}
            Dim F() As String = Row.Split("|"c)
            ' The guest row goes to group 1 and every other row to the new group; "/t/" becomes
            ' "/Top/", so "/t/all.aspx" is stored as "/" & Top & "/all.aspx".
            ExecSQLNonQuery("INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL, MenuName, MenuType, DefaultCss, Context) VALUES (" & If(F(0) = "/t/guest.aspx", "1", CStr(GroupID)) & ", " & SQLQuotes(Replace(F(0), "/t/", "/" & Top & "/")) & ", " & SQLQuotes(F(1)) & ", N'Text', " & SQLQuotes(F(2)) & ", " & SQLQuotes(F(3)) & ")")
        Next
        Dim Browser As New SiteClient()
        Browser.Login(Name, "pw")
        Return Browser
    End Function

    <Fact>
    Public Sub CanAccessAndGetMenuFollowTheGroups()
        Dim Guest As New SiteClient(), Status As Integer
        Guest.GetPage("/index.aspx")
        Assert.Equal(-1, CInt(Guest.Part("CanAccess.json", New With {.URL = "/index.aspx"})("RetVal")))
        ' The ByRef Status receives the HTTP code, so a refused URL gives RetVal 2 together with a
        ' 403.
        Assert.Equal(2, CInt(Guest.Part("CanAccess.json", New With {.URL = "/Security/SecEditUser.aspx"}, Status)("RetVal")))
        Assert.Equal(403, Status)

        Dim Top As String = Nothing, Name As String = Nothing
        Dim User = UserWithMenu(Top, Name)
        Assert.Equal("Can access webpart", CStr(User.Part("CanAccess.json", New With {.URL = "/Portal/MyGroups.json"})("RetMsg")))
        ' Only this test's rows are kept: Top\Mobile, whose context is {Mobile}, is left out,
        ' while {All}, rows with no context and the group-1 row all appear, in the order asserted.
        Dim Menus = User.Part("GetMenu.json", New With {.x = 1})("RetData")("Tbl")("Rows").Select(Function(R) CStr(R("MenuName"))).Where(Function(M) M.StartsWith(Top)).ToArray()
        Assert.Equal({Top, Top & "\All", Top & "\Plain", Top & "Guest"}, Menus)
    End Sub

    <Fact>
    Public Sub JsonDbFillsTokensAndAnswersEachForm()
        Dim Name As String = SiteClient.UniqueName("db")
        Dim LoginID As Integer = SiteClient.NewUser(Name, "pw")
        Dim User As New SiteClient(), Status As Integer
        User.Login(Name, "pw")
        ' MyInfo answers two tables; the Greeting token, apostrophe included, comes back unchanged
        ' in the first one.
        Dim Info = User.Part("MyInfo.json", New With {.Greeting = "it's me"})("RetData")("Tbls")
        Assert.Equal(LoginID, CInt(Info(0)("Rows")(0)("LoginID")))
        Assert.Equal("it's me", CStr(Info(0)("Rows")(0)("Greeting")))
        ' Group 2, which NewUser adds, is the one the second table lists as Everyone.
        Assert.Equal("Everyone", CStr(Info(1)("Rows")(0)("SecGroupName")))
        ' With GroupID 3 the second table is empty, because the user belongs only to group 2.
        Assert.Empty(User.Part("MyInfo.json", New With {.Greeting = "x", .GroupID = 3})("RetData")("Tbls")(1)("Rows"))
        Assert.Single(User.Part("MyGroups.json", New With {.x = 1})("RetData")("Tbl")("Rows"))

        Assert.Equal("Saved", CStr(User.Part("SetMyName.json", New With {.DispName = "New Name"})("RetMsg")))
        Assert.Equal("New Name", ExecSQLScalar("SELECT DispName FROM tblSecLogins WHERE LoginID=" & LoginID))
        ' A raw body (text/plain, as a cross-domain post sends it): an encoded & stays inside its value.
        User.Send("POST", "/SetMyName.json", Body:=New Http.StringContent("data=" & Uri.EscapeDataString("{""DispName"":""Tom & Jerry""}"), Text.Encoding.UTF8, "text/plain"))
        Assert.Equal("Tom & Jerry", ExecSQLScalar("SELECT DispName FROM tblSecLogins WHERE LoginID=" & LoginID))
        Assert.Equal(-1, CInt(User.Part("UserNameFree.json", New With {.UserName = SiteClient.UniqueName("free")})("RetVal")))
        ' A name that is already taken answers 10010 together with HTTP 403.
        Assert.Equal(10010, CInt(User.Part("UserNameFree.json", New With {.UserName = Name}, Status)("RetVal")))
        Assert.Equal(403, Status)

        Assert.Equal(-1, CInt(User.Part("SaveNote.json", New With {.Note = "secret note"})("RetVal")))
        ' The note is stored under category Note, keyed by user name, and is RSA-encrypted, so the
        ' stored text differs from the note and decrypts back to it.
        Dim Stored As String = ExecSQLScalar("SELECT LookupValue FROM tblSecLookup WHERE LookupCat=N'Note' AND LookupKey=" & SQLQuotes(Name))
        Assert.NotEqual("secret note", Stored)
        Assert.Equal("secret note", RSA_DecryptToUnicodeStr(Stored))
    End Sub

    <Fact>
    Public Sub HelpDeskKeyImpersonatesTheTargetUser()
        Dim Phrase As String = SiteClient.UniqueName("phrase-")
        ' The impersonation key must be encrypted with this phrase; the lookup value under
        ' BELNEVAN/ImpKey is set to it here.
        SetLookupValue("BELNEVAN", "ImpKey", Phrase)
        Dim Name As String = SiteClient.UniqueName("imp")
        Dim LoginID As Integer = SiteClient.NewUser(Name, "pw")
        Dim Admin As New SiteClient()
        Admin.Login("admin", "admin123")
        ' A key made with the wrong phrase still answers 200, but with an empty body, and it does
        ' not switch the user.
        Assert.Equal(HttpStatusCode.OK, Admin.GetPage("/MySession.aspx?ImpKey=" & SimpleEncrypt_URLSafe(LoginID & "|", "wrong phrase", Now.AddMinutes(5))).StatusCode)
        Assert.Equal("", Admin.LastBody)
        ' The right phrase answers "1", and the admin session now belongs to the target user.
        Admin.GetPage("/MySession.aspx?ImpKey=" & SimpleEncrypt_URLSafe(LoginID & "|", Phrase, Now.AddMinutes(5)))
        Assert.Equal("1", Admin.LastBody)
        Assert.Equal(Name, CStr(Admin.Part("LoginInfo.json", New With {.x = 1})("RetData")("Username")))

        Dim Other As New SiteClient()
        Other.Login("admin", "admin123")
        ' Text after the "|" in the key is a path, and the page redirects there after
        ' impersonating.
        Dim Resp = Other.GetPage("/MySession.aspx?ImpKey=" & SimpleEncrypt_URLSafe(LoginID & "|/index.aspx", Phrase, Now.AddMinutes(5)))
        Assert.Equal("/index.aspx", SiteClient.RedirectedTo(Resp))
        ' Each of the two successful impersonations logs an Impersonate change keyed by the
        ' target's LoginID, so there are at least two rows.
        Assert.True(ExecSQLScalar("SELECT COUNT(*) FROM tblSecChangeLog WHERE ChangeType=N'Impersonate' AND KeyData=" & SQLQuotes(CStr(LoginID))) >= 2)
    End Sub

    <Fact>
    Public Sub PortalLogoutSignsOutAndForgetsTheUser()
        Dim Name As String = SiteClient.UniqueName("out")
        SiteClient.NewUser(Name, "pw")
        Dim User As New SiteClient()
        ' Remember-me is on, so the BELNEVAN cookie names the user and the later check can see it
        ' cleared.
        User.Login(Name, "pw", RememberMe:=True)
        Dim LoginID As Integer = User.Part("LoginInfo.json", New With {.x = 1})("RetData")("LoginID")
        Assert.Equal(1, CInt(ExecSQLScalar("SELECT COUNT(*) FROM tblSecSessions WHERE LoginID=" & LoginID)))
        Dim Resp = User.GetPage("/Portal/PortalLogout.aspx")
        ' The logout page answers with a Refresh header that sends the browser to the login page
        ' after two seconds.
        Assert.Equal("2; URL=/Portal/PortalLogin.aspx", Resp.Headers.GetValues("Refresh").Single())
        ' The cookie itself remains, but its value no longer carries the user name.
        Assert.DoesNotContain("UserName=" & Name, User.Cookies.GetCookies(New Uri(SiteClient.BaseURL))("BELNEVAN").Value)
        Assert.Equal(-1, CInt(User.Part("LoginInfo.json", New With {.x = 1})("RetData")("LoginID")))
        Assert.Equal(0, CInt(ExecSQLScalar("SELECT COUNT(*) FROM tblSecSessions WHERE LoginID=" & LoginID)))
    End Sub

    <Fact>
    Public Sub MenuFrameShowsTheUsersMenusAndKeepsARedirect()
        Dim Guest As New SiteClient()
        Guest.GetPage("/index.aspx")
        Assert.Contains(">Guest</span>", Guest.LastBody)
        Assert.DoesNotContain("id=""lnkSecurity""", Guest.LastBody)

        Dim Top As String = Nothing, Name As String = Nothing
        Dim User = UserWithMenu(Top, Name)
        ExecSQLNonQuery("INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL, MenuName, MenuType) SELECT SecGroupID, N'/t/lab.aspx', " & SQLQuotes(Top & "\R&D <Lab>") & ", N'Text' FROM tblSecGroups WHERE SecGroupName=" & SQLQuotes(Top))
        ' A Redirect query is remembered and answered with a redirect to /index.aspx, and the next
        ' frame loads the remembered page (308).
        Dim Resp = User.GetPage("/index.aspx?Redirect=/" & Top & "/plain.aspx")
        Assert.Equal("/index.aspx", SiteClient.RedirectedTo(Resp))
        User.GetPage("/index.aspx")
        Assert.Contains(">User " & Name & "</span>", User.LastBody)
        Assert.Contains("id=""lnk" & Top & """", User.LastBody)
        Assert.Contains("<div class='submenu' id='lnk" & Top & "s'", User.LastBody)
        Assert.Contains("LinkTo('/" & Top & "/all.aspx'", User.LastBody)
        Assert.Contains("R&amp;D &lt;Lab&gt;</a>", User.LastBody)
        ' The {Mobile} row is left out of the frame, as it is in GetMenu.
        Assert.DoesNotContain("/" & Top & "/mobile.aspx", User.LastBody)
        Assert.Contains("src=""/" & Top & "/plain.aspx""", User.LastBody)
        User.GetPage("/index.aspx")
        ' The kept redirect is used once; the next load shows the login page in the frame instead.
        Assert.Contains("src=""/Portal/PortalLogin.aspx""", User.LastBody)
    End Sub
End Class
