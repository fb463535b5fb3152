Imports System.Data
Imports System.Text.RegularExpressions

' Through the running site (./site.sh start): the admin pages, the pickers and the
' access-aware controls, signed in as the seeded administrator and posted back as a browser does.
<Collection("Site")>
Public Class AdminPagesTests

    ''' <summary>
    ''' Each call makes a new SiteClient signed in with the seeded administrator's name and
    ''' password, so no two tests drive the same browser object.
    ''' </summary>
    Private Shared Function Admin() As SiteClient
        Dim Browser As New SiteClient()
        Browser.Login("admin", "admin123")
        Return Browser
    End Function

    ''' <summary>
    ''' Inserts the group and reads its ID back by name. Callers pass names from
    ''' SiteClient.UniqueName, because with a name shared by several groups the SELECT could match
    ''' more than one row.
    ''' </summary>
    Private Shared Function NewGroup(ByVal Name As String) As Integer
        ExecSQLNonQuery("INSERT INTO tblSecGroups (SecGroupName) VALUES (" & SQLQuotes(Name) & ")")
        Return ExecSQLScalar("SELECT SecGroupID FROM tblSecGroups WHERE SecGroupName=" & SQLQuotes(Name))
    End Function

    ''' <summary>
    ''' Arguments alternate name and value. The loop steps by two and stops at Length - 2, so a
    ''' trailing name without a value is dropped: Fields("a", "1", "b") gives only a = 1. A repeated
    ''' name keeps its last value. Tests pass Nothing as a value where a check box is to be posted
    ''' unchecked.
    ''' </summary>
    Private Shared Function Fields(ByVal ParamArray NamesAndValues() As String) As Dictionary(Of String, String)
        Dim Form As New Dictionary(Of String, String)
        For i = 0 To NamesAndValues.Length - 2 Step 2
            Form(NamesAndValues(i)) = NamesAndValues(i + 1)
        Next
        Return Form
    End Function

    ''' <summary>
    ''' FromWhere is a table name, optionally followed by a WHERE clause, and is spliced into the
    ''' SQL text as it stands.
    ''' </summary>
    Private Shared Function Count(ByVal FromWhere As String) As Integer
        Return ExecSQLScalar("SELECT COUNT(*) FROM " & FromWhere)
    End Function

    ' The labels of the checked boxes on the last page.
    Private Shared Function Checked(ByVal Html As String) As String()
        ' Matches only when checked comes after type="checkbox" inside the same input tag and the
        ' label follows the self-closing input directly. The label text is captured up to the
        ' first "<", and results keep page order.
        Return Regex.Matches(Html, "<input [^>]*type=""checkbox""[^>]*checked=""checked""[^>]*/><label[^>]*>([^<]*)<").Cast(Of Match)().Select(Function(M) M.Groups(1).Value).ToArray()
    End Function

    ''' <summary>
    ''' Walks the group permissions page through its user, page and ability views: adding and
    ''' removing by token-carrying links, paging the member list, encoding names, copying ability
    ''' URLs, resyncing and removing dead links.
    ''' </summary>
    <Fact>
    Public Sub GroupPermissionsShowsViewsPagesAndRunsEveryActionLink()
        Dim Browser = Admin(), Name As String = SiteClient.UniqueName("grp")
        Dim GID As Integer = NewGroup(Name), Users As New List(Of Integer)
        ' Eleven members make the member view span two pages, while ten fit on one (see the
        ' lblTotalPages checks). The "00" format keeps the names' text order equal to their number
        ' order, so u11 sorts last.
        For i = 1 To 11
            Users.Add(SiteClient.NewUser(Name & "u" & i.ToString("00"), "pw"))
        Next
        Dim Page As String = "/Security/SecGrpPermissions.aspx?GID=" & GID & "&VIEW="
        ' An action link of the last page: the page's links carry the session's action token (TK).
        Dim Act = Function(Query As String) Browser.GetPage(Page & Query & "&TK=" & Regex.Match(Browser.LastBody, "TK=(\w+)'").Groups(1).Value)
        ' The page is loaded first so that Act has a token to read from LastBody; Act takes the
        ' first "TK=...'" it finds there.
        Browser.GetPage(Page & "AU")
        Act("AU&A_LID=" & Users(0))
        Assert.Equal(1, Count("tblSecGroupPersons WHERE SecGroupID=" & GID))
        Assert.Contains("Group: <span id=""lblGroup"">" & Name & "</span>", Browser.LastBody)
        ' Only the first member goes through the page's add link; the other ten are written
        ' straight to the table.
        For Each LoginID In Users.Skip(1)
            ExecSQLNonQuery("INSERT INTO tblSecGroupPersons (SecGroupID, LoginID) VALUES (" & GID & ", " & LoginID & ")")
        Next
        Browser.GetPage(Page & "GU")
        Assert.Contains(Name & " (11)</A>", Browser.LastBody)
        Assert.Contains("<span id=""lblTotalPages"">2</span>", Browser.LastBody)
        ' Posts back with the given event target and returns the digit selected in the pager's
        ' list, followed by "+" when the 11th user is on the page. For example, page 2 gives "2+"
        ' and page 1 gives "1". The pattern captures a single digit.
        Dim OnPage = Function(Target As String, Changes As Dictionary(Of String, String)) As String
                         Browser.PostBack(Page & "GU", Changes, Target)
                         Return Regex.Match(Browser.LastBody, "<option selected=""selected"" value=""(\d)""").Groups(1).Value & If(Browser.LastBody.Contains(Name & "u11"), "+", "")
                     End Function
        ' Each postback starts from the page the previous one left, so Next, Prev, Last and First
        ' alternate between pages 2 and 1, and posting cmbPage = 2 jumps straight to page 2.
        Assert.Equal("2+", OnPage("NextPage", Nothing))
        Assert.Equal("1", OnPage("PrevPage", Nothing))
        Assert.Equal("2+", OnPage("LastPage", Nothing))
        Assert.Equal("1", OnPage("FirstPage", Nothing))
        Assert.Equal("2+", OnPage("cmbPage", Fields("cmbPage", "2")))
        ' Keeps the exact path and query that were requested, token included, so that the same
        ' removal can be replayed below.
        Dim Removal = Act("GU&R_LID=" & Users(10)).RequestMessage.RequestUri.PathAndQuery
        Assert.Equal(10, Count("tblSecGroupPersons WHERE SecGroupID=" & GID))
        ' With ten members left, the list fits on one page.
        Assert.Contains("<span id=""lblTotalPages"">1</span>", Browser.LastBody)
        ' Reloading the action's page, or a link without the current token, changes nothing.
        ExecSQLNonQuery("INSERT INTO tblSecGroupPersons (SecGroupID, LoginID) VALUES (" & GID & ", " & Users(10) & ")")
        ' The row was put back first, so a removal by either request would show up as a count of
        ' 10 instead of 11.
        Browser.GetPage(Removal)
        Browser.GetPage(Page & "GU&R_LID=" & Users(10))
        Assert.Equal(11, Count("tblSecGroupPersons WHERE SecGroupID=" & GID))
        ' Names are shown as text.
        ExecSQLNonQuery("UPDATE tblSecLogins SET DispName=N'Ann <Help Desk>' WHERE LoginID=" & Users(0))
        Browser.GetPage(Page & "GU")
        Assert.Contains("<td>Ann &lt;Help Desk&gt;</td>", Browser.LastBody)

        ' Pages: a grant shown in GP and AP, then removed by its link.
        ExecSQLNonQuery("INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL, MenuName) VALUES (" & GID & ", N'/index.aspx', " & SQLQuotes(Name & "Menu") & ")")
        ' Switches view through the rbView radio list; the event target is its fourth item and the
        ' posted value is GP.
        Browser.PostBack(Page & "GU", Fields("rbView", "GP"), "rbView_3")
        ' The removal link for a page grant carries both R_URL and GID.
        Assert.Contains("R_URL=/index.aspx&GID=" & GID, Browser.LastBody)
        Assert.Contains(Name & "Menu", Browser.LastBody)
        Browser.GetPage(Page & "AP")
        Assert.Contains("Resync Application Files", Browser.LastBody)
        ' The token is read from the AP page just loaded, and the link targets the GP view.
        Act("GP&R_URL=/index.aspx")
        Assert.Equal(0, Count("tblSecGroupPermissions WHERE SecGroupID=" & GID))

        ' Module abilities: add to the group, Update and Reset Group URL copy its URLs, remove.
        Dim Ability As String = Name & "Abl"
        ' The ability maps to an existing file, SecEditUser.aspx, so copying its URL produces a
        ' real grant that the resync below marks alive.
        ExecSQLNonQuery("INSERT INTO tblSecModuleAbilities (ModuleName, Ability, RelativeURL) VALUES (" & SQLQuotes(Name) & ", " & SQLQuotes(Ability) & ", N'/Security/SecEditUser.aspx')")
        Act("AA&A_M=" & Name & "&A_A=" & Ability)
        Assert.Equal(1, Count("tblSecGroupAbilityWizard WHERE SecGroupID=" & GID))
        ' MAUPDATE copies the URLs of the group's abilities into its permissions, giving one grant
        ' for SecEditUser.aspx.
        Act("GA&MAUPDATE=Y")
        Assert.Contains("R_M=" & Name & "&R_A=" & Ability, Browser.LastBody)
        Assert.Equal(1, Count("tblSecGroupPermissions WHERE SecGroupID=" & GID & " AND RelativeURL=N'/Security/SecEditUser.aspx'"))
        ExecSQLNonQuery("INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL) VALUES (" & GID & ", N'/MySession.aspx')")
        ' After MARESET the unrelated /MySession.aspx grant is gone and only the ability's URL
        ' remains, so the reset replaces the group's URLs with those of its abilities.
        Act("GA&MARESET=Y")
        Assert.Equal(0, Count("tblSecGroupPermissions WHERE SecGroupID=" & GID & " AND RelativeURL=N'/MySession.aspx'"))
        Assert.Equal(1, Count("tblSecGroupPermissions WHERE SecGroupID=" & GID))
        ' Removing the ability deletes its wizard row; the SecEditUser.aspx grant stays, as the
        ' checks after the resync rely on.
        Act("GA&R_M=" & Name & "&R_A=" & Ability)
        Assert.Equal(0, Count("tblSecGroupAbilityWizard WHERE SecGroupID=" & GID))

        ' Resync marks what is on disk alive and the rest dead; Remove Dead Links deletes the dead.
        Dim Dead As String = "/" & Name & ".aspx"
        ' The real file is marked dead beforehand, so the resync has to turn it back to F; the
        ' made-up URL names no file on disk.
        ExecSQLNonQuery("INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL) VALUES (" & GID & ", " & SQLQuotes(Dead) & "); UPDATE tblSecGroupPermissions SET DeadLink='T' WHERE RelativeURL=N'/Security/SecEditUser.aspx'")
        Act("GP&SYNCH=Y")
        Assert.Equal("F", ExecSQLScalar("SELECT DeadLink FROM tblSecGroupPermissions WHERE SecGroupID=" & GID & " AND RelativeURL=N'/Security/SecEditUser.aspx'"))
        ' No group filter is needed, because the dead URL is built from the unique name.
        Assert.Equal("T", ExecSQLScalar("SELECT DeadLink FROM tblSecGroupPermissions WHERE RelativeURL=" & SQLQuotes(Dead)))
        ' The resync leaves exactly one catalogue row (group -1) for the pickers' wildcard path,
        ' even though it may already have run before.
        Assert.Equal(1, Count("tblSecGroupPermissions WHERE SecGroupID=-1 AND RelativeURL=N'/Security/Pickers/*.*'"))
        Assert.Contains(Dead & " <B>(dead)</B>", Browser.LastBody)
        Act("GP&REMOVE=Y")
        Assert.Equal(0, Count("tblSecGroupPermissions WHERE RelativeURL=" & SQLQuotes(Dead)))
        ' Only the dead row was deleted; the group's live SecEditUser.aspx grant is still there.
        Assert.Equal(1, Count("tblSecGroupPermissions WHERE SecGroupID=" & GID))
        ' Web-part grants are not files: a guest still signs in, a signed-in user still gets his parts.
        Dim Visitor As New SiteClient()
        ' After the resync and removal above, the administrator's sign-in must still return the
        ' same RetVal of -1.
        Assert.Equal(-1, CInt(Visitor.Login("admin", "admin123")("RetVal")))
        ' The argument object is only a placeholder payload; the call must still return rows for
        ' the signed-in user's groups.
        Assert.NotEmpty(Visitor.Part("MyGroups.json", New With {.x = 1})("RetData")("Tbl")("Rows"))
    End Sub

    ''' <summary>
    ''' Adds a user through the edit page, refusing an invalid and a taken name, then edits,
    ''' reverts, renames, drops a group and sends a test SMS.
    ''' </summary>
    <Fact>
    Public Sub EditUserAddsEditsRefusesBadNamesAndTestsTheMobile()
        Dim Browser = Admin(), Name As String = SiteClient.UniqueName("usr"), Page As String = "/Security/SecEditUser.aspx"
        Browser.GetPage(Page)
        ' Choosing group 3 in cmbAddGroup posts back at once; afterwards the page lists option 2,
        ' Everyone, directly followed by option 3, Administrators.
        Browser.PostBack(Page, Fields("cmbAddGroup", "3"), "cmbAddGroup")
        Assert.Matches("<option value=""2"">Everyone</option>\s*<option value=""3"">Administrators</option>", Browser.LastBody)
        ' "bad name!" holds a space and "!", which the page refuses. The security type X and the
        ' mobile 5550123 are saved as one value, X5550123 (see the check on EnhSecMobile).
        Dim Form = Fields("txtUserName", "bad name!", "txtDisplayName", "Disp " & Name, "cmbStatus", "D", "txtMaxFailedLogins", "7", "cmbSecType", "X", "txtMobile", "5550123", "txtPassword1", "Pw-" & Name, "txtPassword2", "Pw-" & Name)
        Browser.PostBack(Page, Form, Button:="btnUpdate", ButtonValue:="Save")
        Assert.Contains("The user name is invalid or already taken.", Browser.LastBody)
        Form("txtUserName") = "admin"
        Browser.PostBack(Page, Form, Button:="btnUpdate", ButtonValue:="Save")
        Assert.Contains("The user name is invalid or already taken.", Browser.LastBody)
        Form("txtUserName") = Name
        Browser.PostBack(Page, Form, Button:="btnUpdate", ButtonValue:="Save")
        ' On success the page answers with a script that closes its own window, and that script is
        ' the sign of a save.
        Assert.Contains("self.close();", Browser.LastBody)
        Dim Row As DataTable = Nothing
        ' ExecSQLDR returns the row count and fills Row through its ByRef argument; exactly one
        ' user carries the new name.
        Assert.Equal(1, ExecSQLDR("SELECT LoginID, DispName, Status, MaxFailedLogins, EnhSecMobile FROM tblSecLogins WHERE UserName=" & SQLQuotes(Name), Row))
        Dim LoginID As Integer = Row.Rows(0)("LoginID")
        Assert.Equal({"Disp " & Name, "D", "7", "X5550123"}, {CStr(Row.Rows(0)("DispName")), CStr(Row.Rows(0)("Status")), CStr(Row.Rows(0)("MaxFailedLogins")), CStr(Row.Rows(0)("EnhSecMobile"))})
        ' The new user belongs to both group 2 and group 3.
        Assert.Equal(2, Count("tblSecGroupPersons WHERE SecGroupID IN (2, 3) AND LoginID=" & LoginID))

        ' Edit: Revert undoes an unsaved change; rename with a new password; drop Administrators.
        Page = "/Security/SecEditUser.aspx?LID=" & LoginID
        Browser.GetPage(Page)
        ' Revert discards the posted display name and shows the saved one again.
        Browser.PostBack(Page, Fields("txtDisplayName", "Changed"), Button:="btnRevert", ButtonValue:="Revert")
        Assert.Contains("value=""Disp " & Name & """", Browser.LastBody)
        ' Change is pressed before any field is posted for saving; the group page below follows
        ' the same order.
        Browser.PostBack(Page, Nothing, Button:="btnChange", ButtonValue:="Change")
        ' Posting value 3 from lstSecGroups takes Administrators out of the user's list before the
        ' save.
        Browser.PostBack(Page, Fields("lstSecGroups", "3"), "lstSecGroups")
        Assert.DoesNotContain("Administrators", Regex.Match(Browser.LastBody, "<select name=""lstSecGroups"".*?</select>", RegexOptions.Singleline).Value)
        Browser.PostBack(Page, Fields("txtUserName", Name & "b", "cmbStatus", "A", "txtPassword1", "New-" & Name, "txtPassword2", "New-" & Name), Button:="btnUpdate", ButtonValue:="Save")
        Assert.Equal(Name & "b", ExecSQLScalar("SELECT UserName FROM tblSecLogins WHERE LoginID=" & LoginID))
        ' The saved user has no Administrators membership any more.
        Assert.Equal(0, Count("tblSecGroupPersons WHERE SecGroupID=3 AND LoginID=" & LoginID))
        ' The new name and password are right, so the pass-key step of security type X follows.
        Assert.Equal(10002, CInt(New SiteClient().Login(Name & "b", "New-" & Name)("RetVal")))

        ' Test Mobile sends a message through the SMS gateway.
        Browser.GetPage(Page)
        ' ReceiveSMS runs the postback and returns the datagram the gateway client sent, in the
        ' form SMS|service id|mobile|message. The posted mobile is used for the test even though
        ' it was never saved.
        Dim Sms As String = SiteClient.ReceiveSMS(Sub() Browser.PostBack(Page, Fields("txtMobile", "5550777"), Button:="btnTestMobile", ButtonValue:="Test Mobile"))
        Assert.StartsWith("SMS|", Sms)
        Assert.Contains("5550777", Sms)
        Assert.Contains("iSecure Test Message", Sms)
    End Sub

    ''' <summary>
    ''' Adds a group, refusing a taken and an invalid name, then renames it and changes its start
    ''' page and priority.
    ''' </summary>
    <Fact>
    Public Sub EditGroupAddsAndEditsAndRefusesTakenOrInvalidNames()
        Dim Browser = Admin(), Name As String = SiteClient.UniqueName("eg"), Page As String = "/Security/SecEditGroup.aspx"
        Browser.GetPage(Page)
        Assert.Contains("Add New Group", Browser.LastBody)
        Dim Form = Fields("txtGroupName", "Administrators", "txtStartURL", "/index.aspx", "txtStartURLPriority", "5")
        Browser.PostBack(Page, Form, Button:="btnUpdate", ButtonValue:="Save")
        Assert.Contains("The group name is invalid or already taken.", Browser.LastBody)
        ' The ";" makes the name invalid; this case is checked by the absence of a row, not by the
        ' message.
        Form("txtGroupName") = "bad;name"
        Browser.PostBack(Page, Form, Button:="btnUpdate", ButtonValue:="Save")
        Assert.Equal(0, Count("tblSecGroups WHERE SecGroupName=N'bad;name'"))
        Form("txtGroupName") = Name
        Browser.PostBack(Page, Form, Button:="btnUpdate", ButtonValue:="Save")
        Assert.Contains("self.close();", Browser.LastBody)
        ' Filtering on start page and priority as well means the lookup finds the group only when
        ' all three fields were saved.
        Dim GID As Integer = ExecSQLScalar("SELECT SecGroupID FROM tblSecGroups WHERE SecGroupName=" & SQLQuotes(Name) & " AND DefaultStartPage=N'/index.aspx' AND DefaultStartPagePriority=5")

        Page = "/Security/SecEditGroup.aspx?GID=" & GID
        Browser.GetPage(Page)
        Assert.Contains("<span id=""lblSecGroupID"">" & GID & "</span>", Browser.LastBody)
        ' As on the user page, Change comes before the fields posted for saving.
        Browser.PostBack(Page, Nothing, Button:="btnChange", ButtonValue:="Change")
        ' Renaming to an existing group's name is refused the same way as adding one.
        Browser.PostBack(Page, Fields("txtGroupName", "Everyone"), Button:="btnUpdate", ButtonValue:="Save")
        Assert.Contains("The group name is invalid or already taken.", Browser.LastBody)
        Browser.PostBack(Page, Fields("txtGroupName", Name & "x", "txtStartURL", "/MySession.aspx", "txtStartURLPriority", "9"), Button:="btnUpdate", ButtonValue:="Save")
        ' The three columns are joined with "|" into one string, and the priority is cast to text
        ' first, so a single comparison checks all of them.
        Assert.Equal(Name & "x|/MySession.aspx|9", ExecSQLScalar("SELECT SecGroupName + N'|' + DefaultStartPage + N'|' + CAST(DefaultStartPagePriority AS NVARCHAR(10)) FROM tblSecGroups WHERE SecGroupID=" & GID))
    End Sub

    ''' <summary>
    ''' Grants a URL to a group with a menu entry and popup settings, loads another group's settings
    ''' for the same URL into the form, and then revokes the grant.
    ''' </summary>
    <Fact>
    Public Sub EditResourceGrantsWithMenuAndPopupLoadsAnotherGroupAndRevokes()
        Dim Browser = Admin(), Name As String = SiteClient.UniqueName("rg")
        ' The other group holds its own grant for the same URL with different menu values, which
        ' Load copies into the form later.
        Dim GID As Integer = NewGroup(Name), Other As Integer = NewGroup(Name & "o"), URL As String = "/" & Name & ".aspx"
        ExecSQLNonQuery("INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL, MenuName, MenuType, TargetFrame, Context) VALUES (" & Other & ", " & SQLQuotes(URL) & ", N'Other\Item', N'Image', N'main', N'{Mobile}')")
        Dim Page As String = "/Security/SecEditResGroup.aspx?GID=" & GID & "&RES=" & URL
        Browser.GetPage(Page)
        Assert.Contains("value=""" & URL & """", Browser.LastBody)
        ' The popup fields are stored in TargetFrame. With height 300 and width 400, the top
        ' offset uses screen.height-340 (the height plus 40) and the left offset uses the width
        ' unchanged. The double "|" in the expected string shows that the stored TargetFrame
        ' starts with "|".
        Browser.PostBack(Page, Fields("Grant", "on", "txtMenuName", "Demo\Item", "txtContext", "{All}", "PopupSetting", "on", "StatusBar", Nothing, "Resizable", Nothing, "txtHeight", "300", "txtWidth", "400"), Button:="btnUpdate", ButtonValue:="Save")
        Assert.Equal("Demo\Item|{All}||status=no,scrollbars=yes,resizable=no,top='+(screen.height-340)/2+',left='+(screen.width-400)/2+',width=400,height=300",
                     ExecSQLScalar("SELECT MenuName + N'|' + Context + N'|' + TargetFrame FROM tblSecGroupPermissions WHERE SecGroupID=" & GID & " AND RelativeURL=" & SQLQuotes(URL)))

        Browser.GetPage(Page)
        ' Reopening the page turns the stored string back into boxes: Grant, PopupSetting and
        ' ScrollBars are checked, while StatusBar and Resizable stay clear.
        Assert.Equal({"Grant", "PopupSetting", "ScrollBars"}, Regex.Matches(Browser.LastBody, "<input id=""(\w+)"" type=""checkbox""[^>]*checked").Cast(Of Match)().Select(Function(M) M.Groups(1).Value).ToArray())
        Assert.Contains("value=""300"" name=""txtHeight""", Browser.LastBody)
        ' Load fills the form from the other group's grant: its menu name, frame target and the
        ' Image menu type.
        Browser.PostBack(Page, Fields("cmbSecGroup", CStr(Other)), Button:="btnLoad", ButtonValue:="Load")
        Assert.Contains("value=""Other\Item"" name=""txtMenuName""", Browser.LastBody)
        Assert.Contains("value=""main"" name=""txtFrameTarget""", Browser.LastBody)
        Assert.Contains("<option selected=""selected"" value=""Image"">", Browser.LastBody)
        ' Loads the group's own settings back before the save, so that the revoke applies to this
        ' group.
        Browser.PostBack(Page, Fields("cmbSecGroup", CStr(GID)), Button:="btnLoad", ButtonValue:="Load")
        ' Saving with Grant posted unchecked deletes this group's grant and leaves the other
        ' group's row alone.
        Browser.PostBack(Page, Fields("Grant", Nothing), Button:="btnUpdate", ButtonValue:="Save")
        Assert.Equal(0, Count("tblSecGroupPermissions WHERE SecGroupID=" & GID))
        Assert.Equal(1, Count("tblSecGroupPermissions WHERE SecGroupID=" & Other))
    End Sub

    ''' <summary>
    ''' Creates a module ability, links and unlinks a URL through a grid check box, renames it, and
    ''' pages the URL catalogue.
    ''' </summary>
    <Fact>
    Public Sub EditAbilityCreatesRenamesLinksUnlinksFiltersAndPages()
        Dim Browser = Admin(), Name As String = SiteClient.UniqueName("mod"), Page As String = "/Security/SecEditAbility.aspx"
        Browser.GetPage(Page)
        ' After the first save, the button's caption changes from Save to Edit.
        Browser.PostBack(Page, Fields("txtModule", Name, "txtAbility", "View"), Button:="btnSave", ButtonValue:="Save")
        Assert.Contains("name=""btnSave"" value=""Edit""", Browser.LastBody)
        Browser.PostBack(Page, Fields("txtFilter", "/Security/SecEdit", "cbxShowAll", "on"), Button:="btnReload", ButtonValue:="Filter")
        ' Finds the grid's check box on the row for SecEditUser.aspx; grid names follow the
        ' pattern dgURLs$ctlNN$cbxSelected.
        Dim Box As String = Regex.Match(Browser.LastBody, "name=""(dgURLs\$ctl\d+\$cbxSelected)""[^>]*/></td><td>/Security/SecEditUser.aspx<").Groups(1).Value
        ' Posting the box with its own name as the event target links the URL at once, without
        ' another save.
        Browser.PostBack(Page, Fields(Box, "on"), Box)
        Assert.Equal(1, Count("tblSecModuleAbilities WHERE ModuleName=" & SQLQuotes(Name) & " AND Ability=N'View' AND RelativeURL=N'/Security/SecEditUser.aspx'"))
        ' A linked row is drawn with the DGSpecialRow class and a checked box.
        Assert.Matches("class=""DGSpecialRow""[^>]*>\s*<td><input[^>]*checked[^>]*/></td><td>/Security/SecEditUser.aspx<", Browser.LastBody)

        Browser.PostBack(Page, Nothing, Button:="btnSave", ButtonValue:="Edit")
        ' Update renames the module and the ability on its existing rows, so none are left under
        ' the old module name.
        Browser.PostBack(Page, Fields("txtModule", Name & "x", "txtAbility", "Edit"), Button:="btnSave", ButtonValue:="Update")
        Assert.Equal(1, Count("tblSecModuleAbilities WHERE ModuleName=" & SQLQuotes(Name & "x") & " AND Ability=N'Edit'"))
        Assert.Equal(0, Count("tblSecModuleAbilities WHERE ModuleName=" & SQLQuotes(Name)))

        ' Show All over every catalogue URL pages ten at a time.
        Browser.PostBack(Page, Fields("txtFilter", ""), Button:="btnReload", ButtonValue:="Filter")
        Dim Total As Integer = Count("tblSecGroupPermissions WHERE SecGroupID=-1")
        Assert.Contains("<span id=""lblResultCount"">" & Total & "</span>", Browser.LastBody)
        Browser.PostBack(Page, Nothing, "NextPage")
        Assert.Contains("<option selected=""selected"" value=""2"">", Browser.LastBody)
        Browser.PostBack(Page, Nothing, "LastPage")
        ' The last page is (Total - 1) \ 10 + 1: 23 rows give 22 \ 10 + 1 = 3, and 20 rows give 2.
        ' The NextPage check above needs more than ten rows.
        Assert.Contains("<option selected=""selected"" value=""" & ((Total - 1) \ 10 + 1) & """>", Browser.LastBody)

        ' Without Show All only the linked URL is listed; unlinking it removes the row.
        Browser.PostBack(Page, Fields("txtFilter", "/Security/", "cbxShowAll", Nothing), Button:="btnReload", ButtonValue:="Filter")
        ' This time the pattern requires the box to be checked, and the next line requires it to
        ' be the only row listed.
        Box = Regex.Match(Browser.LastBody, "name=""(dgURLs\$ctl\d+\$cbxSelected)""[^>]*checked[^>]*/></td><td>/Security/SecEditUser.aspx<").Groups(1).Value
        Assert.Equal(1, Regex.Matches(Browser.LastBody, "cbxSelected""").Count)
        ' Posting the box unchecked deletes the link, and the row leaves the list.
        Browser.PostBack(Page, Fields(Box, Nothing), Box)
        Assert.Equal(0, Count("tblSecModuleAbilities WHERE ModuleName=" & SQLQuotes(Name & "x")))
        Assert.DoesNotContain("/Security/SecEditUser.aspx<", Browser.LastBody)
    End Sub

    ''' <summary>
    ''' Filters the person picker by status, initial letter and group, picks a person whose name
    ''' holds markup, and saves the filter as a default.
    ''' </summary>
    <Fact>
    Public Sub PersonPickerFiltersPicksAPersonAndSavesItsDefault()
        Dim Browser = Admin(), Name As String = SiteClient.UniqueName("pp")
        Dim GID As Integer = NewGroup(Name)
        For Each Person In {"Kim", "Lee", "Kay"}
            ExecSQLNonQuery("INSERT INTO tblSecGroupPersons (SecGroupID, LoginID) VALUES (" & GID & ", " & SiteClient.NewUser(Name & Person, "pw") & ")")
        Next
        ' Kay is set to status D, so the default filter, which lists only Kim and Lee, leaves her
        ' out.
        ExecSQLNonQuery("UPDATE tblSecLogins SET Status='D' WHERE UserName=" & SQLQuotes(Name & "Kay"))
        Dim Page As String = "/Security/Pickers/PersonPicker.aspx?tid=ppPerson_txtPerson&hid=ppPerson_hfld&Grp=" & GID
        ' Takes the user name from each link text of the form "User <name> (" and strips the
        ' unique prefix, so Kim, Lee and Kay remain. The \w+ match needs word characters in the
        ' name.
        Dim People = Function() Regex.Matches(Browser.LastBody, "lnkBtn&#39;,&#39;&#39;\)"">User (\w+) \(").Cast(Of Match)().Select(Function(M) M.Groups(1).Value.Substring(Name.Length)).ToArray()
        Browser.GetPage(Page)
        Assert.Equal({"Kim", "Lee"}, People())
        Browser.PostBack(Page, Fields("cmbAlpha", "U", "ddlAccStatus", "%"), "cmbAlpha")
        ' The display names begin with "User", so the letter U keeps all three, and "%" shows
        ' every status; the list comes back sorted.
        Assert.Equal({"Kay", "Kim", "Lee"}, People())
        Browser.PostBack(Page, Fields("ddlAccStatus", "D"), "ddlAccStatus")
        Assert.Equal({"Kay"}, People())
        ' None of these people belongs to group 3, so the picker reports that no people were
        ' found.
        Browser.PostBack(Page, Fields("cmbGroups", "3"), "cmbGroups")
        Assert.Contains("No people found.", Browser.LastBody)
        ' A display name with markup characters is shown as text and handed back as it is.
        ExecSQLNonQuery("UPDATE tblSecLogins SET DispName=N'Lee & Co <HR>' WHERE UserName=" & SQLQuotes(Name & "Lee"))
        ' Returns to the group, all letters and active users before picking Lee.
        Browser.PostBack(Page, Fields("cmbGroups", CStr(GID), "cmbAlpha", "", "ddlAccStatus", "A"), "cmbGroups")
        Dim LoginID As Integer = ExecSQLScalar("SELECT LoginID FROM tblSecLogins WHERE UserName=" & SQLQuotes(Name & "Lee"))
        ' The link text is HTML-encoded on the page, so the pattern matches the encoded form of
        ' the display name.
        Dim Link As String = Regex.Match(Browser.LastBody, "__doPostBack\(&#39;(DataGrid1\$ctl\d+\$lnkBtn)&#39;,&#39;&#39;\)"">Lee &amp; Co &lt;HR&gt; \(" & Name & "Lee\)<").Groups(1).Value
        Browser.PostBack(Page, Nothing, Link)
        ' The returned script writes the raw name, encoded as a JavaScript string, into the
        ' opener's text box, puts the LoginID into its hidden field, and then closes the picker.
        Assert.Contains("window.opener.document.forms[0][""ppPerson_txtPerson""].value = '" & Web.HttpUtility.JavaScriptStringEncode("Lee & Co <HR> (" & Name & "Lee)") & "';window.opener.document.forms[0][""ppPerson_hfld""].value = '" & LoginID & "'; self.close();", Browser.LastBody)

        ' Save as default: the cookie brings the filter back on the next opening.
        Browser.PostBack(Page, Fields("ddlAccStatus", "D"), "ddlAccStatus")
        ' The default is saved after status D was chosen, so the reopened picker comes back with
        ' that status and the group.
        Browser.PostBack(Page, Nothing, "lnkDefault")
        ' The picker is opened without Grp, so the group it shows can only come from the saved
        ' default.
        Browser.GetPage("/Security/Pickers/PersonPicker.aspx?tid=a&hid=b")
        Assert.Contains("<option selected=""selected"" value=""" & GID & """>" & Name & "</option>", Browser.LastBody)
        Assert.Equal({"Kay"}, People())
    End Sub

    ''' <summary>
    ''' Builds a target string of groups and users from check boxes, reverts it, and hands it back
    ''' to the opening window.
    ''' </summary>
    <Fact>
    Public Sub TargetPickerEditsTheTargetStringRevertsAndReturnsIt()
        Dim Browser = Admin(), Name As String = SiteClient.UniqueName("tp")
        Dim GID As Integer = NewGroup(Name)
        ExecSQLNonQuery("INSERT INTO tblSecGroupPersons (SecGroupID, LoginID) VALUES (" & GID & ", " & SiteClient.NewUser(Name & "u", "pw") & ")")
        Dim Page As String = "/Security/Pickers/TargetPicker.aspx?tid=tpTargets_txtTarget"
        Browser.GetPage(Page)
        ' On load the page posts back to itself with Refresh, and that postback carries the
        ' opener's current value.
        Assert.Contains("__doPostBack('__Page','Refresh')", Browser.LastBody)
        ' One check box per group, so the count must match the rows in tblSecGroups.
        Assert.Equal(Count("tblSecGroups"), Regex.Matches(Browser.LastBody, "type=""checkbox""").Count)
        ' The opener's value arrives with the Refresh postback and checks its boxes.
        Browser.PostBack(Page, Fields("txtTarget", "{Everyone}"), "__Page", "Refresh")
        Assert.Equal({"Everyone"}, Checked(Browser.LastBody))
        ' Returns the name of the grid check box whose label is exactly Label; Regex.Escape makes
        ' any special characters in the label match literally.
        Dim Box = Function(Label As String) Regex.Match(Browser.LastBody, "name=""(DataGrid1\$ctl\d+\$chk)""[^>]*/><label[^>]*>" & Regex.Escape(Label) & "<").Groups(1).Value
        Dim Mine As String = Box(Name)
        ' Checking a box appends its entry after "; ", in braces.
        Browser.PostBack(Page, Fields(Mine, "on"), Mine)
        Assert.Contains("{Everyone}; {" & Name & "}</textarea>", Browser.LastBody)
        Dim Everyone As String = Box("Everyone")
        Browser.PostBack(Page, Fields(Everyone, Nothing), Everyone)
        Assert.Equal({Name}, Checked(Browser.LastBody))
        ' Revert goes back to the value received with the Refresh postback, not to the last edited
        ' string.
        Browser.PostBack(Page, Nothing, Button:="btnRevert", ButtonValue:="Revert")
        Assert.Equal({"Everyone"}, Checked(Browser.LastBody))

        ' Users of a group, then Update hands the string back to the opener.
        Browser.PostBack(Page, Fields("rblType", "U"), "rblType_1")
        ' With type U and the new group selected, the grid lists only that group's single user.
        Browser.PostBack(Page, Fields("cmbGroups", CStr(GID)), "cmbGroups")
        Assert.Equal({"User " & Name & "u (" & Name & "u)"}, Regex.Matches(Browser.LastBody, "<label for=""DataGrid1[^>]*>([^<]*)<").Cast(Of Match)().Select(Function(M) M.Groups(1).Value).ToArray())
        Dim User As String = Box("User " & Name & "u (" & Name & "u)")
        Browser.PostBack(Page, Fields(User, "on"), User)
        Browser.PostBack(Page, Nothing, Button:="btnUpdate", ButtonValue:="Update")
        ' A user's entry is its user name in braces, and Update hands the whole string back to the
        ' opener in double quotes before closing.
        Assert.Contains("window.opener.document.forms[0][""tpTargets_txtTarget""].value = ""{Everyone}; {" & Name & "u}""; self.close();", Browser.LastBody)
    End Sub

    ''' <summary>
    ''' Renders the access-aware controls for the administrator, then for a user whose group is
    ''' granted only this page and the group editor.
    ''' </summary>
    <Fact>
    Public Sub ControlsExampleShowsOnlyControlsTheUserMayOpen()
        Dim Browser = Admin(), Page As String = "/Security/ControlsExample.aspx"
        Browser.GetPage(Page)
        ' Exactly one grant of this page to group 3 exists after the page is opened.
        Assert.Equal(1, Count("tblSecGroupPermissions WHERE SecGroupID=3 AND RelativeURL=N'/Security/ControlsExample.aspx'"))
        Assert.Contains("<link href=""/styles/default/site.css""", Browser.LastBody)
        ' The button opens SecEditUser.aspx in a popup named after the button, 600 by 500.
        Assert.Contains("onclick=""var btnNewUser=window.open(&#39;/Security/SecEditUser.aspx&#39;,&#39;btnNewUser&#39;,&#39;width=600,height=500", Browser.LastBody)
        Assert.Contains("window.open(&#39;/Security/SecGrpPermissions.aspx&#39;,&#39;_self&#39;", Browser.LastBody)
        Assert.Contains(">New group</a>", Browser.LastBody)
        Assert.DoesNotContain("Restricted page", Browser.LastBody)
        ' Inside the attribute, the picker's query separator is encoded as &amp;.
        Assert.Contains("PersonPicker.aspx?tid=ppPerson_txtPerson&amp;hid=ppPerson_hfld", Browser.LastBody)
        Assert.Contains("TargetPicker.aspx?tid=tpTargets_txtTarget", Browser.LastBody)
        ' Full addresses are checked and linked by their path.
        Assert.Contains("onclick=""window.open(&#39;/Security/SecEditGroup.aspx&#39;,&#39;_self&#39;", Browser.LastBody)
        Assert.Contains("window.open(&#39;/Security/SecEditAbility.aspx&#39;,&#39;_self&#39;", Browser.LastBody)
        Assert.Contains("window.open(&#39;/Security/SecEditUser.aspx&#39;,&#39;_self&#39;", Browser.LastBody)
        ' The postback answers with a script that opens the group editor in a popup named
        ' lnkNewGroup, 500 by 300.
        Browser.PostBack(Page, Nothing, "lnkNewGroup")
        Assert.StartsWith("<script>var lnkNewGroup=window.open('/Security/SecEditGroup.aspx','lnkNewGroup','width=500,height=300", Browser.LastBody)

        ' A user outside Administrators may open the page once granted, but sees none of the admin controls.
        Dim Name As String = SiteClient.UniqueName("ce"), User As New SiteClient()
        Dim LoginID As Integer = SiteClient.NewUser(Name, "pw")
        Dim GID As Integer = NewGroup(Name)
        ' The new user's group is granted this page and SecEditGroup.aspx only, and not
        ' SecEditUser.aspx or SecGrpPermissions.aspx.
        ExecSQLNonQuery("INSERT INTO tblSecGroupPersons (SecGroupID, LoginID) VALUES (" & GID & ", " & LoginID & "); INSERT INTO tblSecGroupPermissions (SecGroupID, RelativeURL) VALUES (" & GID & ", N'/Security/ControlsExample.aspx'), (" & GID & ", N'/Security/SecEditGroup.aspx')")
        User.Login(Name, "pw")
        User.GetPage(Page)
        ' The New group link appears because SecEditGroup.aspx is granted; the New User button and
        ' the permissions image do not, because their pages are not granted to this user.
        Assert.Contains(">New group</a>", User.LastBody)
        Assert.DoesNotContain("btnNewUser", User.LastBody)
        Assert.DoesNotContain("imgPermissions", User.LastBody)
    End Sub
End Class
