Imports CalreDor
Imports System.Dynamic

' Rules that need no server: paging SQL, quoting and sanitising, web-part token filling, the
' base-62 and encryption round trips.
Public Class RulesTests

    ''' <summary>
    ''' These shared settings set no strOrderBy, so the row numbers are ordered by the key field.
    ''' </summary>
    Private Shared Function NewPaging() As DGPaging2
        Dim P As New DGPaging2()
        P.strFields = "LoginID, UserName"
        P.strFrom = "tblSecLogins"
        P.strKeyField = "LoginID"
        P.strWhere = "Status='A'"
        Return P
    End Function

    <Fact>
    Public Sub PagingSqlTakesTheRightRowRange()
        Dim P As DGPaging2 = NewPaging()
        ' Page 1 is taken with __RowNo<=20 rather than a BETWEEN range.
        Assert.Equal("SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY LoginID) AS __RowNo, LoginID, UserName FROM tblSecLogins WHERE Status='A') Res WHERE __RowNo<=20 ORDER BY __RowNo", P.GetPagingSQL(1, 20))
        ' Page 3 of size 20 starts at (3-1)*20+1 = 41 and ends at 3*20 = 60.
        Assert.Contains("WHERE __RowNo BETWEEN 41 AND 60 ORDER BY __RowNo", P.GetPagingSQL(3, 20))
        Assert.Equal("SELECT Count(LoginID) FROM tblSecLogins WHERE Status='A'", P.GetPagingTotalRecordsCountSQL())
    End Sub

    <Fact>
    Public Sub PagingSqlWrapsTheExtendedJoin()
        Dim P As DGPaging2 = NewPaging()
        P.strOriAlias = "L"
        P.strExtJoin = "INNER JOIN tblSecGroupPersons GP ON GP.LoginID = L.LoginID"
        P.strExtFields = "GP.SecGroupID"
        ' With bDisinctResultCount set, the count uses COUNT(DISTINCT key).
        P.bDisinctResultCount = True
        ' The row range is cut in the inner query, aliased L, before the join, so the join cannot
        ' change which base rows land on a page.
        Assert.StartsWith("SELECT L.*, GP.SecGroupID FROM (SELECT * FROM (SELECT ROW_NUMBER()", P.GetPagingSQL(1, 10))
        Assert.EndsWith(") L INNER JOIN tblSecGroupPersons GP ON GP.LoginID = L.LoginID", P.GetPagingSQL(1, 10))
        Assert.Equal("SELECT Count(DISTINCT LoginID) FROM tblSecLogins WHERE Status='A'", P.GetPagingTotalRecordsCountSQL())
    End Sub

    <Fact>
    Public Sub SqlQuotesEscapesAndFormats()
        Assert.Equal("N'O''Brien'", SQLQuotes("O'Brien", DBType.DBStringN))
        ' Chr(146), the curly apostrophe, becomes a plain quote and is then doubled; DBString adds
        ' no N prefix.
        Assert.Equal("'it''s'", SQLQuotes("it" & Chr(146) & "s", DBType.DBString))
        ' The date text is read day-first and written with a month name; text that is not a date
        ' gives an unquoted NULL.
        Assert.Equal("'15 Jan 2026'", SQLQuotes("15/01/2026", DBType.DBDate))
        Assert.Equal("NULL", SQLQuotes("not a date", DBType.DBDate))
    End Sub

    <Fact>
    Public Sub SanitisersRejectOrStripInjection()
        Assert.Equal("[dbo].[tblSecLogins]", CheckSanitizeDBObj("dbo.tblSecLogins"))
        Assert.Equal("[UserName]", CheckSanitizeField("UserName"))
        ' CheckSanitizeField throws on unsafe text, while SanitizeField below strips ; and -- and
        ' brackets what is left.
        Assert.Throws(Of Exception)(Sub() CheckSanitizeField("x; DROP TABLE y"))
        Assert.Equal("[xDROP]", SanitizeField("x;DROP--"))
        ' A select that holds a comment answers "".
        Assert.Equal("", CheckSanitizeSelectSQL("SELECT 1 -- x"))
        Assert.Equal("abc_1-2", modData.OnlyAlphaNum("a b'c_1-2;"))
    End Sub

    <Fact>
    Public Sub TokensAreFilledAndMissingOptionalFieldsRemoved()
        Dim Data As Object = New ExpandoObject()
        Data.Name = "O'Neil"
        ' A missing opt_where token becomes 1=1, and a missing required one would empty the whole
        ' result (377).
        Dim SQL As String = ProcessStrTokens("SELECT * FROM tblSecLogins WHERE UserName={{Name|nvarchar}} AND ({{MaxFailed|int|opt_where}})", Data)
        Assert.Equal("SELECT * FROM tblSecLogins WHERE UserName=N'O''Neil' AND (1=1)", SQL)
        Data.MaxFailed = 3
        ' Max is missing, so the whole opt_set assignment, with its comma, is dropped; MaxFailed
        ' is 3, so the WHERE reads LoginID=3.
        SQL = ProcessStrTokens("UPDATE tblSecLogins SET DispName={{Name|nvarchar}}, MaxFailedLogins={{Max|int|opt_set}} WHERE LoginID={{MaxFailed|int}}", Data)
        Assert.Equal("UPDATE tblSecLogins SET DispName=N'O''Neil' WHERE LoginID=3", SQL)
        Assert.Equal("", ProcessStrTokens("SELECT {{Unknown|int}}", Data))
        ' An optional field outside parentheses ("WHERE {{Fld|int|opt_where}}") becomes 1=1.
        Dim PlainWhere = Threading.Tasks.Task.Run(Function() ProcessStrTokens("SELECT 1 WHERE {{Missing|int|opt_where}}", New ExpandoObject()))
        Assert.True(PlainWhere.Wait(10000))
        Assert.Equal("SELECT 1 WHERE 1=1", PlainWhere.Result)
        ' A slick-grid token read from the nested FNData object is quoted once.
        Dim Grid As Object = New ExpandoObject()
        Grid.FNData = Data
        ' The token is read from Grid.FNData, and the expected text has one N prefix and single
        ' doubled quotes.
        Assert.Equal("SELECT 1 WHERE Name=N'O''Neil'", ProcessStrTokensSlickGrid("SELECT 1 WHERE Name={{Name|nvarchar}}", Grid, "", ""))
    End Sub

    <Fact>
    Public Sub CleanTargetJoinsEntriesOnceEach()
        ' Entries are matched without regard to case, so {g:admins} is dropped, the bare B becomes
        ' {B}, empty parts vanish, and the rest are joined with "; ".
        Assert.Equal("{G:Admins}; {U:jdoe}; {B}", CleanTarget("{G:Admins}{U:jdoe}; ; {g:admins}; B; "))
        Assert.Equal("", CleanTarget(""))
    End Sub

    <Fact>
    Public Sub Base62AndAlphaNumRoundTrip()
        Assert.Equal(123456789L, ConvB62ToLong(ConvLongToB62(123456789L)))
        Assert.Equal(61, ConvB62ToB10(ConvB10ToB62(61)))
        ' The bytes include both ends of the range, 0 and 255, so the round trip must keep edge
        ' values.
        Dim Bytes() As Byte = {0, 1, 61, 62, 200, 255}
        Assert.Equal(Bytes, ConvFromAN(ConvToAN(Bytes)))
    End Sub

    <Fact>
    Public Sub TripleDesRoundTrips()
        Dim DES As New cTripleDES("passphrase")
        Assert.Equal("hello", DES.DecryptFrAlphaNum(DES.EncryptToAlphaNum("hello")))
        Assert.Equal("hello", SimpleDecrypt(SimpleEncrypt("hello", "help desk phrase"), "help desk phrase"))
        Assert.Equal("5|/x.aspx", SimpleDecrypt_URLSafe(SimpleEncrypt_URLSafe("5|/x.aspx", "help desk phrase", Now.AddMinutes(5)), "help desk phrase"))
        ' A key that expired five minutes ago does not decrypt; NZStr turns that result into "".
        Assert.Equal("", NZStr(SimpleDecrypt_URLSafe(SimpleEncrypt_URLSafe("5|/x.aspx", "help desk phrase", Now.AddMinutes(-5)), "help desk phrase")))
        ' A key without its "|" gives "" as the other helpers do; a wrong passphrase gives the cipher's own error.
        Assert.Equal("", SimpleDecrypt_URLSafe("no separator", "help desk phrase"))
        ' Decrypting with another passphrase throws CryptographicException.
        Assert.Throws(Of Security.Cryptography.CryptographicException)(Function() New cTripleDES("other phrase").DecryptFrAlphaNum(DES.EncryptToAlphaNum("hello")))
    End Sub

    <Fact>
    Public Sub RsaRoundTripsWithTheConfiguredKeys()
        Dim Cipher As String = RSA_EncryptToBase64("pass word")
        Assert.Equal("pass word", RSA_DecryptToUnicodeStr(Cipher))
        Assert.Equal("pass word", RSA_DecryptAlphaNumToUnicodeStr(RSA_EncryptToAlphaNum("pass word")))
    End Sub
End Class
