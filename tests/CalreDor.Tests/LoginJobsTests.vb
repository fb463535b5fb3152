Imports System.Net
Imports System.Text.RegularExpressions

' The JSON.ashx log-in actions through their web parts on the running site.
<Collection("Site")>
Public Class LoginJobsTests

    ''' <summary>
    ''' Answers "Status:FailedLogins" for one user, for example "D:3" for a disabled login with
    ''' three failures.
    ''' </summary>
    Private Shared Function LoginStatus(ByVal UserName As String) As String
        Return ExecSQLScalar("SELECT Status + N':' + CAST(FailedLogins AS NVARCHAR(10)) FROM tblSecLogins WHERE UserName=" & SQLQuotes(UserName))
    End Function

    <Fact>
    Public Sub WrongPasswordsLockTheAccountAtMaxFailedLogins()
        Dim Name As String = SiteClient.UniqueName("lock")
        ' With MaxFailedLogins at 2, the third wrong password pushes the counter to 3, past the
        ' limit, and the status becomes D.
        SiteClient.NewUser(Name, "right", MaxFailedLogins:=2)
        Dim Browser As New SiteClient()
        For i As Integer = 1 To 3
            Assert.Equal(10000, CInt(Browser.Login(Name, "wrong")("RetVal")))
        Next
        Assert.Equal("D:3", LoginStatus(Name))
        ' Once the login is disabled, even the right password answers 10000, and the message says
        ' so.
        Dim Answer = Browser.Login(Name, "right")
        Assert.Equal(10000, CInt(Answer("RetVal")))
        Assert.Contains("disabled", CStr(Answer("RetMsg")))
        ' Three wrong passwords plus the refused right one make at least four failed-login rows.
        Assert.True(ExecSQLScalar("SELECT COUNT(*) FROM tblSecFailedLogins WHERE UserName=" & SQLQuotes(Name)) >= 4)
    End Sub

    <Fact>
    Public Sub UsageTermsMustBeAcceptedAndDecliningEndsTheLogIn()
        Dim Browser As New SiteClient()
        Browser.GetPage("/index.aspx")
        ' Part is used rather than Login, because Login would accept the terms itself on 10003;
        ' here 10003 carries the terms page in RetData.
        Dim Answer = Browser.Part("Login.json", New With {.Username = "admin", .Password = "admin123", .RememberMe = False})
        Assert.Equal(10003, CInt(Answer("RetVal")))
        Assert.Equal("/Portal/UsageTerms.htm", CStr(Answer("RetData")))
        ' Declining answers 10000 and leaves nobody signed in, so the later LoginTnC has no
        ' pending log-in to accept and also answers 10000.
        Assert.Equal(10000, CInt(Browser.Part("LoginTnC_X.json", New With {.x = 1})("RetVal")))
        Assert.Equal("", CStr(Browser.Part("LoginInfo.json", New With {.x = 1})("RetData")("Username")))
        Assert.Equal(10000, CInt(Browser.Part("LoginTnC.json", New With {.x = 1})("RetVal")))
        Browser.Part("Login.json", New With {.Username = "admin", .Password = "admin123", .RememberMe = False})
        ' After a fresh Login.json, accepting the terms answers -1 and completes the sign-in.
        Assert.Equal(-1, CInt(Browser.Part("LoginTnC.json", New With {.x = 1})("RetVal")))
        Assert.Equal("admin", CStr(Browser.Part("LoginInfo.json", New With {.x = 1})("RetData")("Username")))
    End Sub

    <Fact>
    Public Sub RememberMeSignsInANewSessionUntilLogout()
        Dim Name As String = SiteClient.UniqueName("rem")
        SiteClient.NewUser(Name, "pw")
        Dim First As New SiteClient()
        Assert.Equal(-1, CInt(First.Login(Name, "pw", RememberMe:=True)("RetVal")))
        ' The BELNEVAN cookie is where the remembered login is kept, and its value carries the
        ' user name.
        Dim Remembered As String = First.Cookies.GetCookies(New Uri(SiteClient.BaseURL))("BELNEVAN").Value
        Assert.Contains("UserName=" & Name, Remembered)

        Dim Later As New SiteClient()
        ' A new client has no session, so only this copied cookie can sign it in; the domain
        ' matches BaseURL's host.
        Later.Cookies.Add(New Cookie("BELNEVAN", Remembered, "/", "127.0.0.1"))
        Later.GetPage("/index.aspx")
        Assert.Equal(-1, CInt(Later.Part("LoginViaRememberMe.json", New With {.x = 1})("RetVal")))
        Assert.Equal(Name, CStr(Later.Part("LoginInfo.json", New With {.x = 1})("RetData")("Username")))

        Assert.Equal(-1, CInt(Later.Part("Logout.json", New With {.x = 1})("RetVal")))
        Assert.Equal(-1, CInt(Later.Part("LoginInfo.json", New With {.x = 1})("RetData")("LoginID")))
        ' After Logout, remember-me answers 2, so logging out also cancelled the remembered login.
        Assert.Equal(2, CInt(Later.Part("LoginViaRememberMe.json", New With {.x = 1})("RetVal")))
    End Sub

    <Fact>
    Public Sub PassKeyGoesOutBySmsAndCompletesTheLogIn()
        Dim Name As String = SiteClient.UniqueName("otp")
        ' A mobile number on the login makes the password step answer 10002 and send a passkey
        ' instead of signing in.
        SiteClient.NewUser(Name, "pw", EnhSecMobile:="k5550100")
        Dim Browser As New SiteClient(), Answer As Newtonsoft.Json.Linq.JObject = Nothing
        Browser.GetPage("/index.aspx")
        ' ReceiveSMS binds the gateway port before running the post, so the datagram cannot arrive
        ' before anyone listens.
        Dim Sms As String = SiteClient.ReceiveSMS(Sub() Answer = Browser.Part("Login.json", New With {.Username = Name, .Password = "pw", .RememberMe = False}))
        Assert.Equal(10002, CInt(Answer("RetVal")))
        Assert.StartsWith("SMS|1|5550100|", Sms)
        Dim PassKey As String = Regex.Match(Sms, "Passkey: (\w+)").Groups(1).Value
        ' A wrong passkey answers 10000.
        Assert.Equal(10000, CInt(Browser.Part("Login2FA.json", New With {.OTP = "wrong"})("RetVal")))
        Browser.Part("Login.json", New With {.Username = Name, .Password = "pw", .RememberMe = False})
        ' Login.json ran again on 164, and the passkey from the first SMS is now refused; only the
        ' passkey from the latest log-in counts.
        Assert.Equal(10000, CInt(Browser.Part("Login2FA.json", New With {.OTP = PassKey})("RetVal")))
        Sms = SiteClient.ReceiveSMS(Sub() Browser.Part("Login.json", New With {.Username = Name, .Password = "pw", .RememberMe = False}))
        ' The right passkey answers 10003, because the usage terms are still to be accepted, and
        ' accepting them on the next line finishes the log-in.
        Assert.Equal(10003, CInt(Browser.Part("Login2FA.json", New With {.OTP = Regex.Match(Sms, "Passkey: (\w+)").Groups(1).Value})("RetVal")))
        Assert.Equal(-1, CInt(Browser.Part("LoginTnC.json", New With {.x = 1})("RetVal")))
        Assert.Equal(Name, CStr(Browser.Part("LoginInfo.json", New With {.x = 1})("RetData")("Username")))
    End Sub

    <Fact>
    Public Sub VerifyAndChangeMyPasswordCheckTheOldPassword()
        Dim Name As String = SiteClient.UniqueName("pwd")
        SiteClient.NewUser(Name, "old-pw")
        Dim Browser As New SiteClient()
        Browser.Login(Name, "old-pw")
        Assert.Equal(-1, CInt(Browser.Part("VerifyPassword.json", New With {.Username = Name, .Password = "old-pw"})("RetVal")))
        ' VerifyPassword answers 2 for a wrong password.
        Assert.Equal(2, CInt(Browser.Part("VerifyPassword.json", New With {.Username = Name, .Password = "nope"})("RetVal")))
        ' ChangeMyPassword refuses a wrong old password; the test only requires an answer other
        ' than -1.
        Assert.NotEqual(-1, CInt(Browser.Part("ChangeMyPassword.json", New With {.OldPassword = "nope", .Password = "new-pw"})("RetVal")))
        Assert.Equal(-1, CInt(Browser.Part("ChangeMyPassword.json", New With {.OldPassword = "old-pw", .Password = "new-pw"})("RetVal")))
        ' A fresh client signing in with the new password proves that the change was saved.
        Assert.Equal(-1, CInt(New SiteClient().Login(Name, "new-pw")("RetVal")))
    End Sub
End Class
