' Authenticates a user against a directory server, then reads that user's attributes and group
' names; separate shared helpers obtain or duplicate a Windows logon token. Authenticate binds a
' DirectoryEntry with the supplied credentials and, on success, keeps that entry and the username
' in instance fields. GetAllUserData and GetGroups depend on that state and throw until an
' Authenticate call has succeeded. GetGroups adds the primary group resolved by
' GetUserPrimaryGroup, then the names parsed from memberOf. The token helpers use no instance
' state and close their native handles through SafeTokenHandle in Finally blocks.
Imports System.Collections.Generic
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Runtime.ConstrainedExecution
Imports System.DirectoryServices
Imports System.Security.Principal
Imports Microsoft.Win32.SafeHandles
Imports System.ComponentModel

Friend Class clsLDAP
    ''' <summary>
    ''' Bound entry from the last successful Authenticate; it is reset to Nothing when Authenticate
    ''' fails, so the query methods then throw "login first".
    ''' </summary>
    Private Entry As DirectoryEntry
    Private _Path As String
    Private _Domain As String
    ''' <summary>
    ''' Login name saved by Authenticate and used, filter-escaped, in the SAMAccountName searches of
    ''' GetAllUserData and GetGroups.
    ''' </summary>
    Private _Username As String

    ''' <summary>
    ''' Closes a Windows token handle through CloseHandle when released; the base class treats both
    ''' 0 and -1 as invalid, so a handle still at zero is never closed.
    ''' </summary>
    Private NotInheritable Class SafeTokenHandle
        Inherits SafeHandleZeroOrMinusOneIsInvalid

        ''' <summary>
        ''' The interop marshaler uses this parameterless constructor to create the instance handed
        ''' back through the ByRef token arguments of LogonUser and DuplicateToken.
        ''' </summary>
        Private Sub New()
            MyBase.New(True)
        End Sub

        <DllImport("kernel32.dll", SetLastError:=True)>
        <ReliabilityContract(Consistency.WillNotCorruptState, Cer.Success)>
        Friend Shared Function CloseHandle(handle As IntPtr) As Boolean
        End Function

        Friend Sub New(handle As IntPtr)
            MyBase.New(True)
            MyBase.SetHandle(handle)
        End Sub

        ''' <summary>
        ''' Wraps zero, which IsInvalid reports as true, so the Finally blocks skip Close when the
        ''' native call never produced a token.
        ''' </summary>
        Friend Shared ReadOnly Property InvalidHandle As SafeTokenHandle
            Get
                Return New SafeTokenHandle(IntPtr.Zero)
            End Get
        End Property

        Protected Overrides Function ReleaseHandle() As Boolean
            Return CloseHandle(handle)
        End Function
    End Class

    ''' <summary>
    ''' Logs the account on interactively and builds a WindowsIdentity from the resulting token. An
    ''' empty or null domain falls back to the machine name, so the logon targets a local account. A
    ''' failed LogonUser raises a plain Exception with the Win32 error code, which is readable
    ''' because the import sets SetLastError.
    ''' </summary>
    Public Shared Function GetWindowsIdentity_LogonUser(ByVal username As String, ByVal domain As String, ByVal password As String) As WindowsIdentity
        Dim tokenHandle As SafeTokenHandle = SafeTokenHandle.InvalidHandle
        Const LOGON32_PROVIDER_DEFAULT As Integer = 0
        Const LOGON32_LOGON_INTERACTIVE As Integer = 2

        If String.IsNullOrEmpty(domain) Then
            domain = Environment.MachineName
        End If
        Dim impersonatedWindowsIdentity As WindowsIdentity
        Try
            Dim returnValue As Boolean = LogonUser(username, domain, password, LOGON32_LOGON_INTERACTIVE, LOGON32_PROVIDER_DEFAULT, tokenHandle)
            If False = returnValue Then
                Dim ret As Integer = Marshal.GetLastWin32Error
                Dim errMsg As String = "LogonUser() failed with error code: " & ret & vbNewLine
                Throw New Exception(errMsg)
            End If
            impersonatedWindowsIdentity = New WindowsIdentity(tokenHandle.DangerousGetHandle())
        Finally
            If (Not tokenHandle.IsInvalid) Then
                tokenHandle.Close()
            End If
        End Try
        Return impersonatedWindowsIdentity
    End Function

    ''' <summary>
    ''' Duplicates the identity's token at impersonation level 2 (SecurityImpersonation) and wraps
    ''' the copy in a new WindowsIdentity; failure raises an Exception with the Win32 error code,
    ''' and the duplicate handle is closed in Finally.
    ''' </summary>
    Public Shared Function DuplicateWindowsIdentityToken(ByVal WID As WindowsIdentity) As WindowsIdentity
        Dim dupWID As WindowsIdentity
        Dim tokenHandle As SafeTokenHandle = SafeTokenHandle.InvalidHandle
        Const SecurityImpersonation As Integer = 2
        Try
            Dim returnValue As Boolean = DuplicateToken(WID.Token, SecurityImpersonation, tokenHandle)
            If False = returnValue Then
                Dim ret As Integer = Marshal.GetLastWin32Error
                Dim errMsg As String = "DuplicateToken() failed with error code: " & ret & vbNewLine
                Throw New Exception(errMsg)
            End If
            dupWID = New WindowsIdentity(tokenHandle.DangerousGetHandle())
        Finally
            If (Not tokenHandle.IsInvalid) Then
                tokenHandle.Close()
            End If
        End Try
        Return dupWID
    End Function

    <DllImport("ADVAPI32.DLL", SetLastError:=True)>
    Private Shared Function LogonUser(ByVal lpszUsername As String, ByVal lpszDomain As String,
                                      ByVal lpszPassword As String, ByVal dwLogonType As Integer,
                                      ByVal dwLogonProvider As Integer, ByRef phToken As SafeTokenHandle) As Boolean
    End Function

    <DllImport("advapi32.dll", SetLastError:=True)>
    Private Shared Function DuplicateToken(ByVal existingTokenHandle As IntPtr,
                                           ByVal securityImpersonationLevel As Integer,
                                           ByRef duplicateTokenHandle As SafeTokenHandle) As Boolean
    End Function

    ''' <summary>
    ''' Backslash is replaced first so the backslashes added by the later escapes are not escaped
    ''' again; for example "a*(b)" becomes "a\2a\28b\29". Null input yields an empty string.
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal Value As String) As String
        'ESCAPE THE CHARACTERS THAT HAVE A MEANING IN AN LDAP SEARCH FILTER
        If Value Is Nothing Then Return ""
        Return Value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
    End Function

    ''' <summary>
    ''' Returns True when the bind succeeds and a SAMAccountName search for Username finds an entry,
    ''' filling DisplayName from displayName when that attribute is present. Any failure, including
    ''' an empty search result, is rethrown as a plain Exception whose message carries the original
    ''' and inner messages.
    ''' </summary>
    Public Function Authenticate(ByVal Path As String, ByVal Domain As String, ByVal Username As String, ByVal Pwd As String, ByVal AuthenticationType As AuthenticationTypes, ByRef DisplayName As String) As Boolean
        '***************************************************************************************************
        'PURPOSE    : Authenticates a user using Active Directory
        'ARG        : Path - The LDAP string specifying a particular server and domain
        '           : Domain - The NT domain  to authenticate against
        '           : Username - The user's username
        '           : Pwd - The user's password
        'RETURNS    : True or false
        '***************************************************************************************************
        Dim Screenname As String
        Dim Success As Boolean = False
        Dim searcher As DirectorySearcher = Nothing
        Dim Results As SearchResultCollection = Nothing
        Screenname = CStr(IIf(Len(Domain) > 0, Domain & "\", "") & Username)
        If (InStr(Username, "\") > 0) OrElse (InStr(Username, "@") > 0) Then
            Screenname = Username
        Else
            If Len(Domain) > 0 Then
                If InStr(Domain, ".") > 0 Then
                    'FULL DOMAIN NAME
                    Screenname = Username & "@" & Domain
                Else
                    'Short Domain name
                    Screenname = Replace(Domain, "\", "") & "\" & Username
                End If
            Else
                Screenname = Username
            End If
        End If

        Try
            ' Cleared before anything can fail, so the ByRef argument never keeps the caller's
            ' earlier value.
            DisplayName = ""
            entry = New DirectoryEntry(Path, Screenname, Pwd, AuthenticationType)

            If entry IsNot Nothing Then

                ' DirectoryEntry connects lazily, so this call is what performs the bind with the
                ' given credentials and makes a wrong password fail here.
                entry.RefreshCache()
                searcher = New DirectorySearcher(entry)
                searcher.CacheResults = False
                ' The filter uses the plain Username, not the bind name, escaped so that
                ' characters like * or ( cannot change the filter.
                searcher.Filter = "(SAMAccountName=" & EscapeLdapFilterValue(Username) & ")"
                searcher.PropertiesToLoad.Add("cn")
                searcher.PropertiesToLoad.Add("displayName")

                Results = searcher.FindAll()
                ' Only the first match is used; if nothing matches, indexing the empty collection
                ' throws and the Catch reports it as an authentication error.
                Dim Result As SearchResult = Results(0)
                If Result IsNot Nothing Then
                    Success = True
                    _Path = Path 'SAVE FOR LATER
                    _Domain = Domain
                    _Username = Username
                    If Result.Properties.Contains("displayName") Then
                        DisplayName = CStr(Result.Properties("displayName")(0))
                    End If
                End If
            Else
                Throw New Exception("Error authenticating user: " & Screenname)
            End If
        Catch ex As Exception
            ' With the entry cleared, later GetAllUserData or GetGroups calls throw instead of
            ' querying through a failed binding.
            entry = Nothing
            Dim ErrMsg As String = ex.Message & vbNewLine
            If ex.InnerException IsNot Nothing Then ErrMsg = ErrMsg & "InnerException ErrMsg:" & ex.InnerException.Message & vbNewLine
            Throw New Exception("Error authenticating user: " & ErrMsg)
        Finally
            If Results IsNot Nothing Then Results.Dispose()
            If searcher IsNot Nothing Then
                searcher.Dispose()
                searcher = Nothing
            End If
        End Try

        Return Success
    End Function

    ''' <summary>
    ''' Returns one Fieldname/Fieldvalue row for each attribute value of the authenticated user. No
    ''' PropertiesToLoad is set, so the default attribute set comes back; a multi-valued attribute
    ''' such as objectClass gives one row per value, and byte-array values show as their type name
    ''' through ToString. If the search finds nothing, the table has its two columns and no rows.
    ''' </summary>
    Public Function GetAllUserData() As DataTable
        ''************************************************************************************************************
        ''PURPOSE    : Returns user info in datatable
        ''************************************************************************************************************
        If entry Is Nothing Then
            Throw New Exception("No authenticated user - login first")
        End If
        Dim searcher As New DirectorySearcher
        Dim dt As New DataTable
        Try
            searcher = New DirectorySearcher(entry)
            searcher.CacheResults = False
            ' Matches on the login name (SAMAccountName), as Authenticate and GetGroups do.
            searcher.Filter = "(SAMAccountName=" & EscapeLdapFilterValue(_Username) & ")"
            Dim Result As SearchResult = searcher.FindOne
            dt.Columns.Add("Fieldname")
            dt.Columns.Add("Fieldvalue")
            If Result IsNot Nothing Then
                With Result.Properties
                    For Each propName As String In .PropertyNames
                        For Each it As Object In .Item(propName)
                            Dim newrow As DataRow
                            newrow = dt.NewRow
                            newrow.Item("Fieldname") = propName
                            newrow.Item("Fieldvalue") = it.ToString
                            dt.Rows.Add(newrow)
                        Next
                    Next
                End With
            End If
        Catch ex As Exception
            Dim ErrMsg As String = ex.Message & vbNewLine
            If ex.InnerException IsNot Nothing Then ErrMsg = ErrMsg & "InnerException ErrMsg:" & ex.InnerException.Message & vbNewLine
            Throw New Exception("Error getting all user details: " & ErrMsg)
        Finally
            searcher.Dispose()
            searcher = Nothing
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns a one-column table of group names for the authenticated user. The primary group,
    ''' resolved separately from primaryGroupID, goes first as a full distinguished name; any
    ''' failure in that lookup is swallowed and just omits the row. Each memberOf value is then
    ''' parsed twice, so one DN can add zero, one or two rows, and duplicates are not removed.
    ''' </summary>
    Public Function GetGroups() As DataTable
        '************************************************************************************************************
        'PURPOSE    : Gets a list of the group that a user belongs to.
        '             Somewhat slow if user belong to a ton of groups, since were going A retrievea manual lookup of 
        '             all the groups that a user belongs to then, then for each group, 
        '             GET THE LOOKUP NAMES
        'REFERENCE  : Question: How do I enumerate the group membership for an Active Directory user?
        'RETURNS    : <ReturnDT> 
        '************************************************************************************************************
        Dim DN As String
        If entry Is Nothing Then
            Throw New Exception("No authenticated user - login first")
        End If
        Dim searcher As New DirectorySearcher
        Dim dt As New DataTable
        Dim Results As SearchResultCollection = Nothing
        Try
            searcher = New DirectorySearcher(entry)
            searcher.CacheResults = False
            searcher.Filter = "(SAMAccountName=" & EscapeLdapFilterValue(_Username) & ")"
            searcher.PropertiesToLoad.Clear()
            searcher.PropertiesToLoad.Add("memberOf")

            Results = searcher.FindAll()
            Dim result As SearchResult = Results(0)
            Dim x As Integer = result.Properties("memberOf").Count() 'Count how many groups
            Dim groupName As String = String.Empty
            dt.Columns.Add("GroupName")

            'GET PRIMARY GROUP USER WAS IN
            Dim PrimaryGroupName As String = ""
            Try
                Using UserEntry As DirectoryEntry = result.GetDirectoryEntry()
                    PrimaryGroupName = GetUserPrimaryGroup(UserEntry)
                End Using
            Catch ex As Exception
                PrimaryGroupName = ""
            End Try
            If Len(PrimaryGroupName) > 0 Then
                Dim newrow As DataRow
                newrow = dt.NewRow
                newrow.Item("GroupName") = PrimaryGroupName
                dt.Rows.Add(newrow)
            End If

            If MainP.DebugLvl > 0 Then MainP.ModuleLog("clsLDAP.GetGroups()", modLogging.SeverityLvl.DebugInfo, False, False)
            For i As Integer = 0 To x - 1
                DN = CStr(result.Properties("memberOf")(i))
                If MainP.DebugLvl > 0 Then MainP.ModuleLog("clsLDAP.GetGroups() RAW dn: " & DN, modLogging.SeverityLvl.DebugInfo, False, False)
                ' Takes the text between the first "=" and the next ",CN":
                ' "CN=Admins,CN=Builtin,DC=corp" gives "Admins", while
                ' "CN=Sales,OU=Groups,DC=corp" gives "" here because no ",CN" follows.
                groupName = ExtractStringVal(DN, "=", ",CN")  'Format as the byte cstring. 
                If Len(groupName) > 0 Then
                    Dim newrow As DataRow
                    newrow = dt.NewRow
                    newrow.Item("GroupName") = groupName
                    dt.Rows.Add(newrow)
                End If

                ' Takes the text between "CN=" and the next ",OU", so the second example above
                ' gives "Sales".
                groupName = ExtractStringVal(DN, "CN=", ",OU")  'Format as the byte cstring. 
                If Len(groupName) > 0 Then
                    Dim newrow As DataRow
                    newrow = dt.NewRow
                    newrow.Item("GroupName") = groupName
                    dt.Rows.Add(newrow)
                End If

            Next
        Catch ex As Exception
            Dim ErrMsg As String = ex.Message & vbNewLine
            If ex.InnerException IsNot Nothing Then ErrMsg = ErrMsg & "InnerException ErrMsg:" & ex.InnerException.Message & vbNewLine
            Throw New Exception("Error getting user groups: " & ErrMsg)
        Finally
            If Results IsNot Nothing Then Results.Dispose()
            searcher.Dispose()
            searcher = Nothing
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns the text strictly between the first FrontDelimiter and the first BackDelimiter found
    ''' at or after it, using 1-based InStr positions. For "CN=Admins,CN=Builtin" with "=" and
    ''' ",CN", StartDelim 3 and EndDelim 10 give Mid(s, 4, 6) = "Admins". A missing delimiter, or
    ''' any runtime error caught by On Error, returns an empty string.
    ''' </summary>
    Private Function ExtractStringVal(ByVal InputStr As String, ByVal FrontDelimiter As String, ByVal BackDelimiter As String) As String
        On Error GoTo L0
        Dim StartDelim As Integer
        Dim EndDelim As Integer
        StartDelim = InStr(InputStr, FrontDelimiter)
        If StartDelim > 0 Then
            EndDelim = InStr(StartDelim, InputStr, BackDelimiter)
            If ((EndDelim > 0) And (EndDelim > StartDelim)) Then
                Return Mid(InputStr, StartDelim + Len(FrontDelimiter), EndDelim - StartDelim - Len(FrontDelimiter))
            End If
        End If
L0:
        Return ""
    End Function

    ''' <summary>
    ''' Finds the primary group's distinguished name through a binary objectSID filter: the user's
    ''' SID with its last four bytes replaced by primaryGroupID in little-endian order, each byte
    ''' written as a \xx escape. For primaryGroupID 258 the tail is \02\01\00\00. If no group
    ''' matches, FindOne returns Nothing and the member access throws, which GetGroups turns into an
    ''' empty name.
    ''' </summary>
    Private Function GetUserPrimaryGroup(ByVal user As DirectoryEntry) As String
        Dim primaryGroupID As Integer = CInt(user.Properties("primaryGroupID").Value)

        Dim sid As Byte() = DirectCast(user.Properties("objectSid").Value, Byte())
        Dim groupSID As StringBuilder = New StringBuilder()
        For x As Integer = 0 To sid.Length - 4 - 1
            groupSID.AppendFormat("\{0:x2}", sid(x))
        Next
        ' Low byte first: each pass emits the lowest 8 bits and then shifts right by dividing by
        ' 256.
        For x As Integer = 0 To 3
            groupSID.AppendFormat("\{0:x2}", (primaryGroupID And 255))
            primaryGroupID = primaryGroupID \ 256
        Next

        ' Searched through the authenticated binding, as the other searches are.
        Using searcher As New DirectorySearcher(entry)
            searcher.Filter = "(&(objectCategory=Group)(objectSID=" & groupSID.ToString() & "))"
            searcher.PropertiesToLoad.Add("distinguishedName")

            Return CStr(searcher.FindOne().Properties("distinguishedName")(0))
        End Using

    End Function
End Class
