' The data layer and the helpers built on it, against the SQL Server stand-in that the site uses.
<Collection("Site")>
Public Class DataLayerTests

    ''' <summary>
    ''' The name prefix is unique to this run, so the LIKE filter below matches exactly the five
    ''' rows inserted here and no rows left by other tests or earlier runs.
    ''' </summary>
    <Fact>
    Public Sub PagingReturnsTheRightPageAndCount()
        Dim Prefix As String = SiteClient.UniqueName("pg")
        For i As Integer = 1 To 5
            ExecSQLNonQuery("INSERT INTO tblSecGroups (SecGroupName, DefaultStartPage) VALUES (" & SQLQuotes(Prefix & i) & ", N'')")
        Next
        ' The paging object is given fields, table, key, filter and order; the count and page
        ' calls below each build their SQL from these settings.
        Dim P As New DGPaging2()
        P.strFields = "SecGroupID, SecGroupName"
        P.strFrom = "tblSecGroups"
        P.strKeyField = "SecGroupID"
        P.strWhere = "SecGroupName LIKE " & SQLQuotes(Prefix & "%")
        P.strOrderBy = "SecGroupName DESC"
        Assert.Equal(5, P.GetPagingTotalRecordsCount())
        ' The DESC order gives Prefix5, Prefix4, Prefix3, Prefix2, Prefix1, and page 2 of size 2
        ' covers rows 3 and 4, so Prefix3 then Prefix2.
        Dim Page As DataTable = P.GetPagingDT(2, 2)
        Assert.Equal({Prefix & "3", Prefix & "2"}, Page.Rows.Cast(Of DataRow).Select(Function(R) CStr(R("SecGroupName"))).ToArray())
        ' Page 3 of size 2 covers rows 5 and 6, and only row 5 exists, so the last page may come
        ' back short.
        Assert.Equal(1, P.GetPagingDT(3, 2).Rows.Count)
    End Sub

    <Fact>
    Public Sub LookupValuesAreInsertedThenUpdated()
        Dim Key As String = SiteClient.UniqueName("key")
        ' Reading a key that is not there yet answers the default that was passed in, "first".
        Assert.Equal("first", GetLookupValue("Tests", Key, "first", True))
        Assert.True(SetLookupValue("Tests", Key, "second"))
        Assert.Equal("second", GetLookupValue("Tests", Key))
        ' Exactly one row after a get and then a set shows that SetLookupValue changed the
        ' existing row rather than adding a second one.
        Assert.Equal(1, CInt(ExecSQLScalar("SELECT COUNT(*) FROM tblSecLookup WHERE LookupCat=N'Tests' AND LookupKey=" & SQLQuotes(Key))))
    End Sub

    <Fact>
    Public Sub ChangesAreLoggedWithTheirNewID()
        ' LogChanges answers the LogID of the row it wrote, so two calls in a row differ by one
        ' and the later ID finds the later text.
        Dim First As Integer = LogChanges("tblSecGroups", "7", "Test", "one")
        Dim Second As Integer = LogChanges("tblSecGroups", "7", "Test", "two")
        Assert.Equal(First + 1, Second)
        Assert.Equal("two", ExecSQLScalar("SELECT Modifications FROM tblSecChangeLog WHERE LogID=" & Second))
    End Sub

    <Fact>
    Public Sub ABadStatementAnswersMinusOneAndIsLogged()
        ' The log count is taken first so that the last check can compare against it.
        Dim Before As Integer = ExecSQLScalar("SELECT COUNT(*) FROM tblMainLogs")
        Dim ErrMsg As String = ""
        ' A failing statement answers -1 instead of throwing, and the ByRef ErrMsg receives the
        ' server message, which names the missing table.
        Assert.Equal(-1, ExecSQLNonQuery("UPDATE tblNoSuchTable SET x=1", 240, False, ErrMsg))
        Assert.Contains("tblNoSuchTable", ErrMsg)
        Assert.True(CInt(ExecSQLScalar("SELECT COUNT(*) FROM tblMainLogs WHERE Details LIKE N'%tblNoSuchTable%'")) > 0)
        Assert.True(ExecSQLScalar("SELECT COUNT(*) FROM tblMainLogs") > Before)
    End Sub
End Class
