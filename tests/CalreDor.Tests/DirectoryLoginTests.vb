' Directory log-in through the Login web part, against the directory stand-in (stubs/LdapServer:
' jdoe in Portal Users and Staff) with group sync on (Web.config: spSec_ExtAuthGroupSync).
<Collection("Site")>
Public Class DirectoryLoginTests

    <Fact>
    Public Sub DirectoryUserSignsInAsStatusELoginAndIsSyncedIntoItsGroup()
        ExecSQLNonQuery("DELETE FROM tblSecGroupPersons WHERE LoginID IN (SELECT LoginID FROM tblSecLogins WHERE UserName=N'jdoe') AND SecGroupID IN (SELECT SecGroupID FROM tblSecGroups WHERE SecGroupName=N'CORP\Portal Users')")
        Dim Browser As New SiteClient()
        Assert.Equal(-1, CInt(Browser.Login("jdoe", "Winter#2024")("RetVal")))
        Dim Info = Browser.Part("LoginInfo.json", New With {.x = 1})("RetData")
        Assert.Equal("jdoe|Jane Doe", CStr(Info("Username")) & "|" & CStr(Info("DispName")))
        Assert.Equal("E|Jane Doe", ExecSQLScalar("SELECT Status + N'|' + DispName FROM tblSecLogins WHERE UserName=N'jdoe'"))
        Assert.Equal(1, CInt(ExecSQLScalar("SELECT COUNT(*) FROM tblSecGroupPersons P INNER JOIN tblSecGroups G ON G.SecGroupID=P.SecGroupID INNER JOIN tblSecLogins L ON L.LoginID=P.LoginID WHERE L.UserName=N'jdoe' AND G.SecGroupName=N'CORP\Portal Users'")))
    End Sub

    <Fact>
    Public Sub WrongDirectoryPasswordIsRefusedAndCounted()
        Dim Failed As String = "SELECT COUNT(*) FROM tblSecFailedLogins WHERE UserName=N'bsmith'"
        Dim Before As Integer = ExecSQLScalar(Failed)
        Dim Browser As New SiteClient()
        Assert.Equal(10000, CInt(Browser.Login("bsmith", "Winter#2024")("RetVal")))
        Assert.Equal(-1, CInt(Browser.Part("LoginInfo.json", New With {.x = 1})("RetData")("LoginID")))
        Assert.Equal(Before + 1, CInt(ExecSQLScalar(Failed)))
    End Sub

    ' Mono's LDAP client throws on its reader thread when a connection closes, then aborts it; the host
    ' runs with the legacy unhandled-exception policy, a handler for such exceptions and preemptive
    ' suspension (site.sh, host/HostLauncher) to stay up.
    <Fact>
    Public Sub SiteKeepsAnsweringAfterManyDirectoryLogins()
        For i As Integer = 1 To 25
            Dim Browser As New SiteClient()
            Assert.Equal(10000, CInt(Browser.Login("jdoe", "wrong")("RetVal")))
            Assert.Equal(-1, CInt(Browser.Login("jdoe", "Winter#2024")("RetVal")))
        Next
        Assert.Equal(Net.HttpStatusCode.OK, New SiteClient().GetPage("/Portal/UsageTerms.htm").StatusCode)
    End Sub
End Class
