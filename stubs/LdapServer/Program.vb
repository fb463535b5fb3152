' Stand-in for the organisation's directory server (Active Directory), which clsLDAP signs
' status-E users in against and reads memberOf groups from. It answers LDAP v3 on 127.0.0.1 with
' the users and groups of directory.json (settings in ldapserver.json): simple binds, searches
' with and/or/not/equality/presence/substring filters, unbind; other operations are refused.
' Every request is logged to the console (never the password).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Json
Imports System.Threading

''' <summary>
''' Main reads the settings and directory once into the shared Entries list, then accepts each
''' connection on its own background thread. Serve reads one LDAPMessage at a time and passes its
''' operation to Handle. Serve then wraps every reply in a sequence carrying the request's message
''' ID. The per-connection Session holds the bound entry that Search checks. Threads only read
''' Entries after loading, so the list is filled before the first connection is accepted.
''' </summary>
Module Program
    Private Class Entry
        Public Dn As String
        Public Password As String
        Public ReadOnly Attrs As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        Public Sub Add(name As String, ParamArray values() As String)
            If Not Attrs.ContainsKey(name) Then Attrs(name) = New List(Of String)
            Attrs(name).AddRange(values.Where(Function(v) Not String.IsNullOrEmpty(v)))
        End Sub
    End Class

    Private ReadOnly Entries As New List(Of Entry)
    Private BaseDn, Domain, DnsDomain As String
    Private ConnCount As Integer

    Sub Main(args As String())
        Dim settingsPath = If(args.Length > 0, args(0), Path.Combine(AppContext.BaseDirectory, "ldapserver.json"))
        Dim settings = JsonDocument.Parse(File.ReadAllText(settingsPath)).RootElement
        BaseDn = settings.GetProperty("BaseDn").GetString()
        Domain = settings.GetProperty("Domain").GetString()
        DnsDomain = settings.GetProperty("DnsDomain").GetString()
        Dim dataPath = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(settingsPath)), settings.GetProperty("DataFile").GetString())
        LoadDirectory(JsonDocument.Parse(File.ReadAllText(dataPath)).RootElement)
        Dim port = settings.GetProperty("Port").GetInt32()
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine($"listening on 127.0.0.1:{port}")
        Do
            Dim client = listener.AcceptTcpClient()
            Dim id = Interlocked.Increment(ConnCount)
            Dim t As New Thread(Sub() Serve(client, id)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    ' Builds the base entry, the groups (with their member lists) and the users under CN=Users.
    Private Sub LoadDirectory(data As JsonElement)
        Dim root As New Entry With {.Dn = BaseDn}
        root.Add("objectClass", "top", "domain", "domainDNS")
        root.Add("dc", DnsDomain.Split("."c)(0))
        root.Add("name", DnsDomain.Split("."c)(0))
        root.Add("distinguishedName", BaseDn)
        Entries.Add(root)
        Dim groups As New Dictionary(Of String, Entry)(StringComparer.OrdinalIgnoreCase)
        For Each g In data.GetProperty("Groups").EnumerateArray()
            Dim e As New Entry With {.Dn = g.GetProperty("dn").GetString()}
            Dim cn = RdnValue(e.Dn)
            e.Add("objectClass", "top", "group")
            e.Add("objectCategory", "CN=Group,CN=Schema,CN=Configuration," & BaseDn)
            e.Add("cn", cn)
            e.Add("name", cn)
            e.Add("sAMAccountName", cn)
            e.Add("distinguishedName", e.Dn)
            e.Add("description", Text(g, "description"))
            groups(NormDn(e.Dn)) = e
            Entries.Add(e)
        Next
        For Each u In data.GetProperty("Users").EnumerateArray()
            Dim cn = Text(u, "cn")
            Dim e As New Entry With {.Dn = $"CN={cn},CN=Users,{BaseDn}", .Password = Text(u, "password")}
            e.Add("objectClass", "top", "person", "organizationalPerson", "user")
            e.Add("objectCategory", "CN=Person,CN=Schema,CN=Configuration," & BaseDn)
            e.Add("cn", cn)
            e.Add("name", cn)
            e.Add("sAMAccountName", Text(u, "sAMAccountName"))
            e.Add("userPrincipalName", Text(u, "sAMAccountName") & "@" & DnsDomain)
            e.Add("displayName", Text(u, "displayName"))
            e.Add("distinguishedName", e.Dn)
            Dim memberOf As JsonElement
            If u.TryGetProperty("memberOf", memberOf) Then
                For Each m In memberOf.EnumerateArray()
                    e.Add("memberOf", m.GetString())
                    Dim g As Entry = Nothing
                    If groups.TryGetValue(NormDn(m.GetString()), g) Then g.Add("member", e.Dn)
                Next
            End If
            Entries.Add(e)
        Next
    End Sub

    Private Function Text(o As JsonElement, name As String) As String
        Dim v As JsonElement
        Return If(o.TryGetProperty(name, v), v.GetString(), "")
    End Function

    ' "CN=Staff, OU=G ,DC=x" -> "cn=staff,ou=g,dc=x": the form DNs are compared in.
    Private Function NormDn(dn As String) As String
        Return String.Join(",", dn.Split(","c).Select(Function(p) p.Trim())).ToLowerInvariant()
    End Function

    Private Function RdnValue(dn As String) As String
        Dim first = dn.Split(","c)(0)
        Return first.Substring(first.IndexOf("="c) + 1).Trim()
    End Function

    ' ---------------------------------------------------------------- BER
    Private Class Ber
        Public Tag As Byte
        Public Data As Byte()
        Public Function Kids() As List(Of Ber)
            Dim list As New List(Of Ber), pos = 0
            While pos < Data.Length
                list.Add(ReadTlv(Data, pos))
            End While
            Return list
        End Function
        Public Function Int() As Long
            Dim v As Long = If(Data.Length > 0 AndAlso Data(0) >= &H80, -1, 0)
            For Each b In Data
                v = (v << 8) Or b
            Next
            Return v
        End Function
        Public Function Str() As String
            Return Encoding.UTF8.GetString(Data)
        End Function
    End Class

    Private Function ReadTlv(buf As Byte(), ByRef pos As Integer) As Ber
        Dim tag = buf(pos)
        Dim len As Integer = buf(pos + 1)
        pos += 2
        If len >= &H80 Then
            Dim n = len And &H7F
            len = 0
            For i = 1 To n
                len = (len << 8) Or buf(pos)
                pos += 1
            Next
        End If
        Dim r As New Ber With {.Tag = tag, .Data = buf.Skip(pos).Take(len).ToArray()}
        If r.Data.Length <> len Then Throw New InvalidDataException("truncated BER element")
        pos += len
        Return r
    End Function

    ' Reads one whole LDAPMessage off the stream; Nothing when the client has closed it.
    Private Function ReadMessage(s As Stream) As Ber
        Dim tag = s.ReadByte(), b = s.ReadByte()
        If tag < 0 OrElse b < 0 Then Return Nothing
        Dim len = b
        If b >= &H80 Then
            Dim lenBytes((b And &H7F) - 1) As Byte
            If Not ReadFull(s, lenBytes, lenBytes.Length) Then Return Nothing
            len = 0
            For Each x In lenBytes
                len = (len << 8) Or x
            Next
        End If
        If tag <> &H30 OrElse len > 1048576 Then Throw New InvalidDataException($"not an LDAPMessage (tag 0x{tag:X2}, length {len})")
        Dim body(len - 1) As Byte
        If Not ReadFull(s, body, len) Then Return Nothing
        Return New Ber With {.Tag = CByte(tag), .Data = body}
    End Function

    Private Function ReadFull(s As Stream, buf As Byte(), count As Integer) As Boolean
        Dim got = 0
        While got < count
            Dim n = s.Read(buf, got, count - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    Private Function Tlv(tag As Byte, ParamArray parts As Byte()()) As Byte()
        Dim body = parts.SelectMany(Function(p) p).ToArray()
        Dim len As New List(Of Byte)
        If body.Length < &H80 Then
            len.Add(CByte(body.Length))
        Else
            Dim n = body.Length
            While n > 0
                len.Insert(0, CByte(n And &HFF))
                n >>= 8
            End While
            len.Insert(0, CByte(&H80 Or len.Count))
        End If
        Return {tag}.Concat(len).Concat(body).ToArray()
    End Function

    Private Function OctetStr(s As String, Optional tag As Byte = &H4) As Byte()
        Return Tlv(tag, Encoding.UTF8.GetBytes(If(s, "")))
    End Function

    Private Function IntVal(v As Long, Optional tag As Byte = &H2) As Byte()
        Dim bytes As New List(Of Byte)
        Do
            bytes.Insert(0, CByte(v And &HFF))
            v >>= 8
        Loop While (v <> 0 AndAlso v <> -1) OrElse (v = 0 AndAlso bytes(0) >= &H80) OrElse (v = -1 AndAlso bytes(0) < &H80)
        Return Tlv(tag, bytes.ToArray())
    End Function

    ' LDAPResult body: resultCode, matchedDN, diagnosticMessage.
    Private Function Result(opTag As Byte, code As Integer, message As String) As Byte()
        Return Tlv(opTag, IntVal(code, &HA), OctetStr(""), OctetStr(message))
    End Function

    ' ---------------------------------------------------------------- protocol
    Private Class Session
        Public Id As Integer
        Public BoundAs As Entry
    End Class

    Private Sub Serve(client As TcpClient, id As Integer)
        Dim ses As New Session With {.Id = id}
        Console.WriteLine($"[{id}] connect from {client.Client.RemoteEndPoint}")
        Try
            Using client
                Dim s = client.GetStream()
                Do
                    Dim msg = ReadMessage(s)
                    If msg Is Nothing Then Exit Do
                    Dim parts = msg.Kids()
                    Dim msgId = parts(0).Int()
                    Dim op = parts(1)
                    ' Controls are only logged, never applied or refused, even when marked
                    ' critical. Active Directory acts on the controls it supports, such as paged
                    ' results, and answers an unsupported critical control with
                    ' unavailableCriticalExtension.
                    If parts.Count > 2 Then Console.WriteLine($"[{id}] #{msgId} controls: {String.Join(" ", parts(2).Kids().Select(Function(c) c.Kids()(0).Str()))}")
                    Dim replies = Handle(ses, msgId, op)
                    If replies Is Nothing Then Exit Do
                    For Each r In replies
                        Dim bytes = Tlv(&H30, IntVal(msgId), r)
                        s.Write(bytes, 0, bytes.Length)
                    Next
                Loop
            End Using
        Catch ex As Exception ' a broken or malformed connection is dropped; the server keeps running
            Console.WriteLine($"[{id}] dropped: {ex.GetType().Name}: {ex.Message}")
        End Try
        Console.WriteLine($"[{id}] closed")
    End Sub

    ' Returns the protocolOp replies for one request, or Nothing to close the connection.
    Private Function Handle(ses As Session, msgId As Long, op As Ber) As List(Of Byte())
        Dim p = $"[{ses.Id}] #{msgId}"
        Select Case op.Tag
            Case &H60 ' BindRequest
                Dim k = op.Kids()
                Dim name = k(1).Str()
                ' Every SASL bind is refused with authMethodNotSupported (7) here, whereas Active
                ' Directory accepts SASL mechanisms such as GSSAPI and GSS-SPNEGO.
                If k(2).Tag <> &H80 Then
                    Dim mech = k(2).Kids()(0).Str()
                    Console.WriteLine($"{p} BindRequest v{k(0).Int()} name='{name}' SASL {mech} -> authMethodNotSupported")
                    Return New List(Of Byte()) From {Result(&H61, 7, "SASL mechanism " & mech & " not supported")}
                End If
                Dim code = 0, msg = ""
                Dim pwd = k(2).Str()
                ' Only version 3 binds succeed in this stub; Active Directory also accepts LDAP
                ' version 2.
                If k(0).Int() <> 3 Then
                    code = 2 : msg = "only LDAP v3"
                ElseIf name = "" AndAlso pwd = "" Then
                    ses.BoundAs = Nothing
                ElseIf pwd = "" Then
                    code = 53 : msg = "unauthenticated bind (name without password) not allowed"
                Else
                    Dim user = FindBindUser(name)
                    If user Is Nothing OrElse user.Password <> pwd Then
                        code = 49 : msg = "80090308: LdapErr: DSID-0C09042A, comment: AcceptSecurityContext error, data 52e, v3839"
                        ses.BoundAs = Nothing
                    Else
                        ses.BoundAs = user
                    End If
                End If
                Console.WriteLine($"{p} BindRequest v{k(0).Int()} simple name='{name}' -> {code}")
                Return New List(Of Byte()) From {Result(&H61, code, msg)}
            Case &H63 ' SearchRequest
                Return Search(ses, p, op.Kids())
            Case &H42 ' UnbindRequest
                Console.WriteLine($"{p} UnbindRequest")
                Return Nothing
            Case &H50 ' AbandonRequest: no response
                Console.WriteLine($"{p} AbandonRequest")
                Return New List(Of Byte())
            ' Every extended operation is refused with unwillingToPerform (53). Active Directory
            ' carries out the ones it supports, such as StartTLS.
            Case &H77 ' ExtendedRequest
                Console.WriteLine($"{p} ExtendedRequest {op.Kids()(0).Str()} -> unwillingToPerform")
                Return New List(Of Byte()) From {Result(&H78, 53, "extended operation not supported")}
            ' Modify, add, delete, modify-DN and compare are all refused with unwillingToPerform
            ' (53). Active Directory performs them for a caller with the rights.
            Case &H66, &H68, &H4A, &H6C, &H6E ' Modify, Add, Del, ModDN, Compare: response tag is the next one
                Dim respTag = CByte(If(op.Tag = &H4A, &H6B, op.Tag + 1))
                Console.WriteLine($"{p} request 0x{op.Tag:X2} -> unwillingToPerform")
                Return New List(Of Byte()) From {Result(respTag, 53, "the directory stand-in is read-only")}
            Case Else
                Console.WriteLine($"{p} unknown request 0x{op.Tag:X2}: closing")
                Return Nothing
        End Select
    End Function

    ' "user@corp.local", "CORP\user", a DN, or a bare cn/sAMAccountName.
    Private Function FindBindUser(name As String) As Entry
        Dim users = Entries.Where(Function(e) e.Password IsNot Nothing)
        Dim at = name.LastIndexOf("@"c), slash = name.IndexOf("\"c)
        If at > 0 Then
            Return users.FirstOrDefault(Function(e) HasValue(e, "userPrincipalName", name))
        ElseIf slash > 0 Then
            Dim dom = name.Substring(0, slash)
            If Not dom.Equals(Domain, StringComparison.OrdinalIgnoreCase) AndAlso Not dom.Equals(DnsDomain, StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Return users.FirstOrDefault(Function(e) HasValue(e, "sAMAccountName", name.Substring(slash + 1)))
        ElseIf name.Contains("="c) Then
            Return users.FirstOrDefault(Function(e) NormDn(e.Dn) = NormDn(name))
        End If
        Return users.FirstOrDefault(Function(e) HasValue(e, "cn", name) OrElse HasValue(e, "sAMAccountName", name))
    End Function

    Private Function HasValue(e As Entry, attr As String, value As String) As Boolean
        Dim vals As List(Of String) = Nothing
        Return e.Attrs.TryGetValue(attr, vals) AndAlso vals.Any(Function(v) v.Equals(value, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function Search(ses As Session, p As String, k As List(Of Ber)) As List(Of Byte())
        ' The timeLimit (k(2)) and derefAliases (k(4)) fields are never read, so no time limit is
        ' applied, unlike Active Directory.
        Dim baseObj = k(0).Str(), scope = CInt(k(1).Int()), sizeLimit = CInt(k(3).Int()), typesOnly = k(5).Data.Any(Function(b) b <> 0)
        Dim filter = k(6)
        Dim wanted = k(7).Kids().Select(Function(a) a.Str()).ToList()
        Dim replies As New List(Of Byte())
        Dim desc = $"{p} SearchRequest base='{baseObj}' scope={scope} filter={FilterText(filter)} attrs=[{String.Join(",", wanted)}] size={sizeLimit}"
        Dim candidates As List(Of Entry)
        If baseObj = "" AndAlso scope = 0 Then
            candidates = New List(Of Entry) From {RootDse()}
        ElseIf ses.BoundAs Is Nothing Then
            Console.WriteLine(desc & " -> operationsError (not bound)")
            replies.Add(Result(&H65, 1, "000004DC: LdapErr: DSID-0C090A5C, comment: In order to perform this operation a successful bind must be completed on the connection., data 0, v3839"))
            Return replies
        ElseIf Not Entries.Any(Function(e) NormDn(e.Dn) = NormDn(baseObj)) Then
            Console.WriteLine(desc & " -> noSuchObject")
            replies.Add(Result(&H65, 32, "0000208D: NameErr: DSID-03100245, problem 2001 (NO_OBJECT)"))
            Return replies
        Else
            Dim b = NormDn(baseObj)
            candidates = Entries.Where(Function(e)
                                           Dim d = NormDn(e.Dn)
                                           Select Case scope
                                               Case 0 : Return d = b
                                               Case 1 : Return d.EndsWith("," & b) AndAlso Not d.Substring(0, d.Length - b.Length - 1).Contains(","c)
                                               Case Else : Return d = b OrElse d.EndsWith("," & b)
                                           End Select
                                       End Function).ToList()
        End If
        Dim found = 0, code = 0
        For Each e In candidates
            If Not Matches(e, filter) Then Continue For
            ' A sizeLimit of 0 returns every match here. Active Directory also caps a search at
            ' its own MaxPageSize (1000 by default) when no paging control is used.
            If sizeLimit > 0 AndAlso found >= sizeLimit Then code = 4 : Exit For
            found += 1
            replies.Add(EntryPdu(e, wanted, typesOnly))
        Next
        Console.WriteLine($"{desc} -> {found} entr{If(found = 1, "y", "ies")}, code {code}")
        replies.Add(Result(&H65, code, ""))
        Return replies
    End Function

    ''' <summary>
    ''' This root DSE holds only these fixed attributes, and dnsHostName is always "localhost".
    ''' Active Directory's root DSE reports the domain controller's host name, LDAP versions 2 and
    ''' 3, and its supported controls and SASL mechanisms.
    ''' </summary>
    Private Function RootDse() As Entry
        Dim e As New Entry With {.Dn = ""}
        e.Add("objectClass", "top")
        e.Add("namingContexts", BaseDn)
        e.Add("defaultNamingContext", BaseDn)
        e.Add("rootDomainNamingContext", BaseDn)
        e.Add("dnsHostName", "localhost")
        e.Add("supportedLDAPVersion", "3")
        Return e
    End Function

    ' SearchResultEntry with the requested attributes: all for none or "*", none for "1.1".
    Private Function EntryPdu(e As Entry, wanted As List(Of String), typesOnly As Boolean) As Byte()
        Dim all = wanted.Count = 0 OrElse wanted.Contains("*")
        Dim attrs As New List(Of Byte())
        For Each kv In e.Attrs
            If kv.Value.Count = 0 Then Continue For
            If Not all AndAlso Not wanted.Contains(kv.Key, StringComparer.OrdinalIgnoreCase) Then Continue For
            Dim vals = If(typesOnly, New Byte()() {}, kv.Value.Select(Function(v) OctetStr(v)).ToArray())
            attrs.Add(Tlv(&H30, OctetStr(kv.Key), Tlv(&H31, vals)))
        Next
        Return Tlv(&H64, OctetStr(e.Dn), Tlv(&H30, attrs.ToArray()))
    End Function

    ' ---------------------------------------------------------------- filters
    Private Function Matches(e As Entry, f As Ber) As Boolean
        Select Case f.Tag
            Case &HA0 : Return f.Kids().All(Function(x) Matches(e, x))
            Case &HA1 : Return f.Kids().Any(Function(x) Matches(e, x))
            Case &HA2 : Return Not Matches(e, f.Kids()(0))
            Case &H87 : Return e.Attrs.ContainsKey(f.Str()) AndAlso e.Attrs(f.Str()).Count > 0
            Case &HA3, &HA5, &HA6, &HA8
                Dim k = f.Kids()
                Dim vals As List(Of String) = Nothing
                If Not e.Attrs.TryGetValue(k(0).Str(), vals) Then Return False
                Dim want = k(1).Str()
                Return vals.Any(Function(v)
                                    Dim c = If(v.Contains("="c), String.Compare(NormDn(v), NormDn(want), StringComparison.Ordinal), String.Compare(v, want, StringComparison.OrdinalIgnoreCase))
                                    Return If(f.Tag = &HA5, c >= 0, If(f.Tag = &HA6, c <= 0, c = 0))
                                End Function)
            Case &HA4 ' substrings: initial [0], any [1], final [2]
                Dim k = f.Kids()
                Dim vals As List(Of String) = Nothing
                If Not e.Attrs.TryGetValue(k(0).Str(), vals) Then Return False
                Return vals.Any(Function(v) SubstringMatch(v.ToLowerInvariant(), k(1).Kids()))
            Case Else
                Return False
        End Select
    End Function

    Private Function SubstringMatch(v As String, pieces As List(Of Ber)) As Boolean
        Dim pos = 0
        For Each piece In pieces
            Dim s = piece.Str().ToLowerInvariant()
            Select Case piece.Tag
                Case &H80
                    If Not v.StartsWith(s) Then Return False
                    pos = s.Length
                Case &H81
                    Dim i = v.IndexOf(s, pos, StringComparison.Ordinal)
                    If i < 0 Then Return False
                    pos = i + s.Length
                Case &H82
                    If v.Length - s.Length < pos OrElse Not v.EndsWith(s) Then Return False
            End Select
        Next
        Return True
    End Function

    ' Filter back in RFC 4515 text, for the log.
    Private Function FilterText(f As Ber) As String
        Select Case f.Tag
            Case &HA0 : Return "(&" & String.Concat(f.Kids().Select(AddressOf FilterText)) & ")"
            Case &HA1 : Return "(|" & String.Concat(f.Kids().Select(AddressOf FilterText)) & ")"
            Case &HA2 : Return "(!" & FilterText(f.Kids()(0)) & ")"
            Case &H87 : Return "(" & f.Str() & "=*)"
            Case &HA3, &HA5, &HA6, &HA8
                Dim k = f.Kids()
                Dim op = If(f.Tag = &HA5, ">=", If(f.Tag = &HA6, "<=", If(f.Tag = &HA8, "~=", "=")))
                Return "(" & k(0).Str() & op & k(1).Str() & ")"
            Case &HA4
                Dim k = f.Kids()
                Dim s = String.Join("*", k(1).Kids().Select(Function(x) x.Str()))
                If k(1).Kids()(0).Tag <> &H80 Then s = "*" & s
                If k(1).Kids().Last().Tag <> &H82 Then s &= "*"
                Return "(" & k(0).Str() & "=" & s & ")"
            Case Else
                Return $"(?0x{f.Tag:X2})"
        End Select
    End Function
End Module
