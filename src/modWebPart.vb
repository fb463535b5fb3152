Imports System.Web


Module modWebPart

    ' ======================================================================================

    ' Experimental Web Part Defn approach -- not currently used. Using XML or Json instead as it is easier to unmarshal into VB

    '  Sample use: Input string contains a web part definition enclwith dosed by {{ and }}
    '     This sub gets passed the bit between the {{ }} tags. 
    '     It gets filed into a data table structure and then the calling module gets the Input Param Names 
    '       out of it and calls into the database like GetWPCreat_GetInputParamList & does whatever UI processing specified in the datatable output 
    '          eg maybe it has a param like ModuleID, a validation that ModuleID > 0, and says set browser focus on the ModuleID control if the validation failed.
    '       Finally it calls ProcessStrTokens with the data table and the module specific way of geting input params, e.g. a JSON input object. The output will be the query string.
    '
    Friend Function ProcessStrTokensGetDefinition(ByVal InputStr As String, ByRef TblParams As DataTable) As Boolean

        'EG 
        '        "SELECT [RoleName], [EntityName] " & _
        '    "FROM [" & SVR_DB & "].[dbo].[WebReq0]  " & _
        '   "/*--DELWHERE--*/LEFT OUTER JOIN [webuser].[dbo].[WebReqLookup] on [" & SVR_DB & "].[dbo].[WebReq0].ReqByEntityID = [webuser].[dbo].[WebReqLookup].EntityID  " & _
        '    "WHERE {{RequestID | nvarchar | opt_where}} " & _
        '     "/*--DELORDERBY--*/ " & "{{nvarchar | LOOKUP}} {{varchar | LOOKUP}}"

        Dim I As Integer
        Dim HofParams As New Hashtable
        TblParams = New DataTable
        TblParams.Columns.Add("ParamName")
        TblParams.Columns.Add("OutputType")
        TblParams.Columns.Add("Directive")
        TblParams.Columns.Add("OtherParam1")
        TblParams.Columns.Add("OtherParam2")
        TblParams.Columns.Add("OtherParam3")
        TblParams.Columns.Add("OtherParam4")
        TblParams.Columns.Add("OtherParam5")

        'UI Spec
        TblParams.Columns.Add("UIDirective")
        TblParams.Columns.Add("UIParam1")
        TblParams.Columns.Add("UIParam2")
        TblParams.Columns.Add("UIParam3")
        TblParams.Columns.Add("UIParam4")
        TblParams.Columns.Add("UIParam5")

        ' Set up a data table with parameters.
        Dim Arr As String() = InputStr.Split(New String() {"{{"}, StringSplitOptions.None)

        Dim St As String
        Dim SStr As String
        Dim ParamDefinitionStr As String
        For Each St In Arr
            I = InStr(St, "}}")
            If I > 0 Then
                ' we've found {{ }} token
                ParamDefinitionStr = Left(St, (I - 1))
                SStr = ""
                If Len(ParamDefinitionStr) > 0 Then
                    If StrComp(ParamDefinitionStr, "@@LoginID", vbTextCompare) = 0 Then
                        ' ok don't add as a parameter --- this is a constant passed with each module call 
                    ElseIf StrComp(ParamDefinitionStr, "@@Username", vbTextCompare) = 0 Then
                        ' ok don't add as a parameter --- this is a constant passed with each module call 
                    ElseIf StrComp(ParamDefinitionStr, "@@AsyncKey", vbTextCompare) = 0 Then
                        ' ok don't add as a parameter --- this is a constant passed with each module call 
                    ElseIf StrComp(ParamDefinitionStr, "@@RequestID", vbTextCompare) = 0 Then
                        ' ok don't add as a parameter --- this is a constant passed with each module call 
                    ElseIf StrComp(ParamDefinitionStr, "@@DbColNames", vbTextCompare) = 0 Then
                        ' ok don't add as a parameter --- this is a constant passed with each module call 
                    ElseIf StrComp(ParamDefinitionStr, "@@DbColNamesUI", vbTextCompare) = 0 Then
                        ' ok don't add as a parameter --- this is a constant passed with each module call
                    ElseIf StrComp(ParamDefinitionStr, "@@DeviceID", vbTextCompare) = 0 Then
                        ' ok don't add as a parameter --- this is a constant passed with each module call
                    Else
                        __AddParamDefnItem(ParamDefinitionStr, TblParams, HofParams)
                    End If


                Else
                    MainP.ModuleLog("Error in modWebPart.vb ProcessStrTokensGetDefinition() Invalid query format mismatched brackets in Token: {{}}" & vbCrLf & "Input:" & vbCrLf & InputStr, SeverityLvl.ErrorNotify, False, False)
                    Return False
                End If
            End If

        Next St

        Return True

    End Function

    Private Sub __AddParamDefnItem(ByVal ParamFull As String, ByRef TP As DataTable, ByRef P As Hashtable)
        Dim Arr As String() = Split(ParamFull, "|")
        Dim Rw As DataRow
        Dim ParamName As String = ""
        Dim Typ As String = ""
        Dim Drc As String = ""
        ParamName = Trim(Arr(0))

        ' Add ParamName to hashtable if it is not already present. If it is already present, do nothing
        If Len(ParamName) = 0 Then Exit Sub
        If P.ContainsKey(LCase(ParamName)) Then
            Exit Sub
        End If

        P.Add(LCase(ParamName), True) ' just storer as key the first param defined
        Rw = TP.NewRow
        Rw("ParamName") = ParamName
        If UBound(Arr) >= 1 Then Rw("OutputType") = Trim(Arr(1)) Else Rw("OutputType") = "" ' nvarchar, .LOOKUP
        If UBound(Arr) >= 2 Then Rw("Directive") = Trim(Arr(2)) Else Rw("Directive") = "" ' opt_where opt_set ... 
        If UBound(Arr) >= 3 Then Rw("OtherParam1") = Trim(Arr(3)) Else Rw("OtherParam1") = ""
        If UBound(Arr) >= 4 Then Rw("OtherParam2") = Trim(Arr(4)) Else Rw("OtherParam2") = ""
        If UBound(Arr) >= 5 Then Rw("OtherParam3") = Trim(Arr(5)) Else Rw("OtherParam3") = ""
        If UBound(Arr) >= 6 Then Rw("OtherParam4") = Trim(Arr(6)) Else Rw("OtherParam4") = ""
        If UBound(Arr) >= 7 Then Rw("OtherParam5") = Trim(Arr(7)) Else Rw("OtherParam5") = ""

        'UI Spec
        If UBound(Arr) >= 8 Then Rw("UIDirective") = Trim(Arr(8)) Else Rw("UIDirective") = ""
        Dim UIDownloadSQL As String = Nothing, UIDownloadKey As String = Nothing ' download X for this.Y.... Download X to Y. SQL is a direct command. KEY is the source table and key field name eg WebAppID. Segments delimted by |. These are passed in ParamVal after the UIDirective is _DOWNLOAD_C
        If UBound(Arr) >= 9 Then Rw("UIParam1") = __AddParamDefn_ProcUIParam(Trim(Arr(9))) Else Rw("UIParam1") = ""
        If UBound(Arr) >= 10 Then Rw("UIParam2") = __AddParamDefn_ProcUIParam(Trim(Arr(10))) Else Rw("UIParam2") = ""
        If UBound(Arr) >= 11 Then Rw("UIParam3") = __AddParamDefn_ProcUIParam(Trim(Arr(11))) Else Rw("UIParam3") = ""
        If UBound(Arr) >= 12 Then Rw("UIParam4") = __AddParamDefn_ProcUIParam(Trim(Arr(12))) Else Rw("UIParam4") = ""
        If UBound(Arr) >= 13 Then Rw("UIParam5") = __AddParamDefn_ProcUIParam(Trim(Arr(13))) Else Rw("UIParam5") = ""

        TP.Rows.Add(Rw)

    End Sub

    Private Function __AddParamDefn_ProcUIParam(ByVal ParamVal As String) As String
        If ParamVal.StartsWith("SQL:") Then

            Dim SQL As String = Trim(Mid(ParamVal, 5))
            If CheckNaughtySQL(SQL, True) Then
                Return "*DenySQL*"
            End If

            Return NZStr(ExecSQLScalar(SQL, 240, False, ""), "")
        Else
            Return ParamVal
        End If
    End Function


    ' Format: {{ fieldname | php type | directive | other params }}
    Friend Function ProcessStrTokens(ByVal InputStr As String, ByRef Data As Object, Optional ByVal AsyncKey As String = Nothing, Optional ByVal RequestID As Guid = Nothing) As String
        '   Data might be JSON or XML Input object passed in by the process that is currently running (Async or iWP )
        '
        ' InputStr in format "some text more text  additional text 
        '    {{fieldname|nvarchar|opt_set}}  lots of other text and then end with {{MaxBackups|int|opt_where}}"
        Dim Arr As String() = InputStr.Split(New String() {"{{"}, StringSplitOptions.None)

        Dim I As Integer
        Dim St As String
        Dim SStr As String
        Dim Str As String = ""
        Dim TokenStr As String
        For Each SStr In Arr
            I = InStr(SStr, "}}")
            If I > 0 Then
                ' we've found {{ }} token
                TokenStr = Left(SStr, (I - 1))
                St = ""
                If Len(TokenStr) > 0 Then
                    If StrComp(TokenStr, "@@LoginID", vbTextCompare) = 0 Then
                        Str = Str & CStr(Main.GetCurrentLoginID()) & Mid(SStr, I + 2)
                    ElseIf StrComp(TokenStr, "@@Username", vbTextCompare) = 0 Then
                        Str = Str & SQLQuotes(Main.GetCurrentUserName(), DBType.DBStringN) & Mid(SStr, I + 2)
                    ElseIf StrComp(TokenStr, "@@EntityID", vbTextCompare) = 0 Then
                        Str = Str & SQLQuotes(Main.GetCurrentEntityID(), DBType.DBStringN) & Mid(SStr, I + 2)
                    ElseIf StrComp(TokenStr, "@@DefaultRoleID", vbTextCompare) = 0 Then
                        Str = Str & SQLQuotes(Main.GetCurrentDefaultRoleID(), DBType.DBStringN) & Mid(SStr, I + 2)
                    ElseIf StrComp(TokenStr, "@@AsyncKey", vbTextCompare) = 0 Then
                        Str = Str & SQLQuotes(AsyncKey, DBType.DBStringN) & Mid(SStr, I + 2)

                    ElseIf StrComp(TokenStr, "@@RequestID", vbTextCompare) = 0 Then
                        Str = Str & SQLQuotes(RequestID.ToString(), DBType.DBStringN) & Mid(SStr, I + 2)
                    ElseIf StrComp(TokenStr, "@@DeviceID", vbTextCompare) = 0 Then
                        Str = Str & SQLQuotes(Main.GetCurrentDeviceID(), DBType.DBStringN) & Mid(SStr, I + 2)

                    ElseIf StrComp(TokenStr, "@@ReqIPAddr", vbTextCompare) = 0 Then
                        Dim ReqIPAddr As String = Left(NZStr(System.Web.HttpContext.Current.Request.UserHostAddress, ""), 50)
                        Str = Str & SQLQuotes(ReqIPAddr, DBType.DBStringN) & Mid(SStr, I + 2)

                    ElseIf _ParseProperty(Data, TokenStr, St) Then
                        Str = Str & St & Mid(SStr, I + 2) ' add the variable in and continue with rest of string

                    Else
                        MainP.ModuleLog("Error in modWebPart.vb ProcessStrTokens() Invalid query format Token: {{" & TokenStr & "}}" & vbCrLf & "Input:" & vbCrLf & InputStr & vbCrLf & "Partial string:" & vbCrLf & Str, SeverityLvl.ErrorNotify, False, False)
                        Return ""
                    End If
                Else
                    MainP.ModuleLog("Error in modWebPart.vb ProcessStrTokens() Invalid query format mismatched brackets in Token: {{}}" & vbCrLf & "Input:" & vbCrLf & InputStr & vbCrLf & "Partial string:" & vbCrLf & Str, SeverityLvl.ErrorNotify, False, False)
                    Return ""
                End If
            Else
                ' There are no {{ }} tokens in the remaining part of this chunk, just add the whole string
                Str = Str & SStr
            End If
        Next SStr

        If InStr(Str, "/*--DEL") > 0 Then
            _RemoveOptionalFields(Str)

        End If

        Return Str

    End Function

    ' This is a specialized module for Slick Grid 

    Friend Function ProcessStrTokensSlickGrid(ByVal InputStr As String, ByRef Data As Object, ByRef ModKey As String, ByRef DbColNames As String) As String

        ' Format similar to ProcessStrTokens. Differences:
        '  * @@LoginID Hardcoded in, not passed in
        '  * Allows @@DbColNames and @@DbColNamesUI hardcoded, so could appear multiple times in a command to give correct column lists, Return everything in __DbColNamesUI when this is passed in as the AsyncKey (control).
        '  * Allows @@FldName to parse a property from fnData.FldName
        '       & if FldName is specified it's also allowed to access stuff in fnData.JFN. Whereas in the original version you need to specify fnData.JFN.FLDNAME to access this. SCREWS
        Dim I As Integer
        Dim St As String
        Dim Str As String = ""
        Dim TokenStr As String
        Dim LoginID As Integer
        LoginID = Main.GetCurrentLoginID
        Dim Arr As String() = InputStr.Split(New String() {"{{"}, StringSplitOptions.None)
        Dim SStr As String
        For Each SStr In Arr
            I = InStr(SStr, "}}")
            If I > 0 Then
                ' we've found {{ }} token
                TokenStr = Left(SStr, (I - 1))
                St = ""
                If Len(TokenStr) > 0 Then
                    If StrComp(TokenStr, "@@LoginID", vbTextCompare) = 0 Then
                        Str = Str & CStr(LoginID) & Mid(SStr, I + 2)
                    ElseIf StrComp(TokenStr, "@@Username", vbTextCompare) = 0 Then
                        Str = Str & SQLQuotes(Main.GetCurrentUserName(), DBType.DBStringN) & Mid(SStr, I + 2)
                    ElseIf StrComp(TokenStr, "@@DbColNames", vbTextCompare) = 0 Then ' a long string eg StaffNo, FullName... -- replaces {{@@DbColNamesUI}}. This version is joined to SGStandardColumnOptions on ColContents = TableName
                        Str = Str & DbColNames & Mid(SStr, I + 2)
                    ElseIf StrComp(TokenStr, "@@DbColNamesUI", vbTextCompare) = 0 Then ' Eg __StaffNo, __DiscontinueYN,... -- replaces {{@@DbColNames}}
                        Str = Str & NZStr(ExecSQLScalar("SELECT [dbo].[fnMain_GetModuleSlickGridDBColNames](" & SQLQuotes(ModKey, DBType.DBStringN) & ", " & LoginID & ", 0, 1)", 240, False, ""), "") & Mid(SStr, I + 2)
                    ElseIf StrComp(TokenStr, "@@FldName", vbTextCompare) = 0 Then
                        GetProperty(Data, "FldName", St, True)
                        Str = Str & SanitizeField(St, 50, True) & Mid(SStr, I + 2)
                        ' now special case to allow FldName to specify JFN in order to get extra context that is used sometimes. This removes the need referred to above and makes this a bit more flexible (but still not very)
                    ElseIf StrComp(TokenStr, "@@DeviceID", vbTextCompare) = 0 Then
                        Str = Str & SQLQuotes(Main.GetCurrentDeviceID(), DBType.DBStringN) & Mid(SStr, I + 2)
                    ElseIf _ParseProperty(Data, TokenStr, St) Then
                        Str = Str & St & Mid(SStr, I + 2) ' add the variable in and continue with rest of string
                    ElseIf HasProperty(Data, "FNData") AndAlso _ParseProperty(Data.FNData, TokenStr, St) = True Then
                        Str = Str & St & Mid(SStr, I + 2) ' add the variable (already an SQL literal) in and continue with rest of string
                    Else
                        MainP.ModuleLog("Error in modWebPart.vb ProcessStrTokensSlickGrid() Invalid query format Token: {{" & TokenStr & "}}" & vbCrLf & "Input:" & vbCrLf & InputStr & vbCrLf & "Partial string:" & vbCrLf & Str, SeverityLvl.ErrorNotify, False, False)
                        Return ""
                    End If
                Else
                    MainP.ModuleLog("Error in modWebPart.vb ProcessStrTokensSlickGrid() Invalid query format mismatched brackets in Token: {{}}" & vbCrLf & "Input:" & vbCrLf & InputStr & vbCrLf & "Partial string:" & vbCrLf & Str, SeverityLvl.ErrorNotify, False, False)
                    Return ""
                End If
            Else
                ' There are no {{ }} tokens in the remaining part of this chunk, just add the whole string
                Str = Str & SStr
            End If
        Next SStr

        If InStr(Str, "/*--DEL") > 0 Then
            _RemoveOptionalFields(Str)

        End If

        Return Str

    End Function

    ' ***********************************************************************
    ' Removal of optional fields
    ' ***********************************************************************

    Private Sub _RemoveOptionalFields(ByRef SQL As String)

        ' Remove all the _DELWHERE fields and sort it out according to the syntax                                                       '
        Dim I As Integer
        I = InStr(SQL, "/*--DELWHERE--*/", vbTextCompare)
        While (I > 0)

            Dim Start_I As Integer
            Start_I = InStrRev(SQL, "(", I, vbBinaryCompare)
            Dim End_I As Integer
            End_I = InStr(I, SQL, ")", vbBinaryCompare)

            If (Start_I) > 0 And (End_I > 0) And (Start_I < End_I) Then

                SQL = Left(SQL, Start_I) + "1=1" + Mid(SQL, End_I)

            Else
                ' Not in parentheses (e.g. "WHERE {{Fld|int|opt_where}}"): the marker itself becomes 1=1
                SQL = Left(SQL, I - 1) + "1=1" + Mid(SQL, I + Len("/*--DELWHERE--*/"))
            End If

            I = InStr(SQL, "/*--DELWHERE--*/", vbTextCompare)
        End While

        I = InStr(SQL, "/*--DELSET--*/", vbTextCompare)
        While (I > 0)

            Dim End_I As Integer
            Dim Start_I As Integer
            Dim CommaOK As Boolean = False
            Start_I = InStrRev(SQL, "=", I, vbBinaryCompare)
            If Start_I <= 0 Then
                ' Bad query syntax
                Exit While
            End If

            Dim Part1 As String
            Part1 = RTrim(Left(SQL, Start_I - 1))

            If Right(Part1, 1) = "]" Then
                '  This is to get around left straight bracket in column names
                Start_I = InStrRev(Part1, "[", , vbBinaryCompare)
                Part1 = RTrim(Left(Part1, Start_I - 1))
            Else
                Start_I = InStrRev(Part1, " ", , vbBinaryCompare)
                Part1 = RTrim(Left(Part1, Start_I))
            End If
            If Right(Part1, 1) = "," Then
                CommaOK = True
                Part1 = RTrim(Left(Part1, Len(Part1) - 1))
            End If

            Dim Part2 As String = LTrim(Mid(SQL, I + 14))

            If Not CommaOK AndAlso Left(Part2, 1) = "," Then
                Part2 = Mid(Part2, 2)
            End If

            SQL = RTrim(Part1) & " " & LTrim(Part2)

            I = InStr(SQL, "/*--DELSET--*/", vbTextCompare)
        End While

    End Sub

    ''' <summary>
    ''' Parses a string PropertyName in format ColName | Type | Directive and returns the appropriate SQL formatted string representing 
    ''' the VB object XO passed in, according to a built in set of processing rules.
    ''' </summary>
    ''' <param name="XO">JSON or XML object being queried</param>
    ''' <param name="PropertyName">PropertyName string in appropriate format</param>
    ''' <param name="PropertyVal">String representation of property in XO appropriate for passing into the database via the specified/default protocol</param>
    ''' <returns>False on failure</returns>
    ''' <remarks>
    ''' Format: ProperyChain | DataType (optional) |  Directive (Optional)
    ''' DataType:
    '  DEFAULT (not specified) = string or datetime implied from json "10 Mar 2014 03:01:02.123Z"
    ''' </remarks>
    Private Function _ParseProperty(ByRef XO As Object, ByVal PropertyName As String, ByRef PropertyVal As String) As Boolean
        'Format: PropertyName | Type | Directive
        On Error GoTo ErrHandler
        Dim Arr As String() = Split(PropertyName, "|")

        Dim Fld As String = ""
        Dim Typ As String = ""
        Dim Drc As String = ""
        Fld = Trim(Arr(0))
        If Len(Fld) = 0 Then Return False
        If UBound(Arr) >= 1 Then Typ = LCase(Trim(Arr(1)))
        If UBound(Arr) >= 2 Then Drc = LCase(Trim(Arr(2)))

        Dim FldVal As Object = Nothing
        Dim Found As Boolean = GetPropertyAsObject(XO, Fld, FldVal)
        If Len(Drc) > 0 Then
            If Drc = "opt_where" Then
                If FldVal Is Nothing Then
                    FldVal = "/*--DELWHERE--*/"
                    Typ = "custom"
                End If
            ElseIf Drc = "opt_set" Then
                If FldVal Is Nothing Then
                    FldVal = "/*--DELSET--*/"
                    Typ = "custom"
                End If
            ElseIf Drc = "opt_null" Then
                If FldVal Is Nothing Then
                    FldVal = "NULL"
                    Typ = "custom"
                End If
            ElseIf Drc = "encryptbase64" Then
                If Found = False Then Return False
                If Len(FldVal) > 0 Then
                    FldVal = SQLQuotes(RSA_EncryptToBase64(CStr(FldVal)), DBType.DBStringN)
                    Typ = "custom"
                Else
                    FldVal = "NULL"
                    Typ = "custom"
                End If
            ElseIf Drc = "encryptbase64segment" Then
                If Found = False Then Return False
                If Len(FldVal) > 0 Then
                    Dim Delim As String = "|"
                    Dim SegNo As Integer = 1
                    If UBound(Arr) >= 3 Then Delim = Trim(Arr(3))
                    If UBound(Arr) >= 4 Then SegNo = NZInt(Trim(Arr(4)), 0)
                    If Len(Delim) = 0 Then Delim = "|"
                    If SegNo <= 0 Then SegNo = 1
                    FldVal = SQLQuotes(RSA_EncryptToBase64(fnMain_GetStrSegment(CStr(FldVal), Delim, SegNo)), DBType.DBStringN)
                    Typ = "custom"
                Else
                    FldVal = "NULL"
                    Typ = "custom"
                End If
            Else
                Return False 'bad Directive
            End If
        Else

            If Found = False Then Return False
        End If

        Select Case Typ
            Case "custom"
                PropertyVal = CStr(FldVal)
            Case "nvarchar"
                PropertyVal = SQLQuotes(FldVal, DBType.DBStringN)
            Case "varchar"
                PropertyVal = SQLQuotes(FldVal, DBType.DBString)
            Case "date"
                PropertyVal = SQLQuotes(FldVal, DBType.DBDate)
            Case "datetime"
                PropertyVal = SQLQuotes(FldVal, DBType.DBDateTime)
            Case "smalldatetime"
                PropertyVal = SQLQuotes(FldVal, DBType.DBShortDateTime)
            Case "int", "money", "tinyint", "smallint", "decimal", "float"
                PropertyVal = SQLQuotes(FldVal, DBType.DBNumeric)
            Case "bit"
                PropertyVal = SQLQuotes(FldVal, DBType.DBBit)
            Case "guid", "uniqueidentifier"
                PropertyVal = SQLQuotes(FldVal, DBType.DBGuid)
            Case Else
                If TypeOf FldVal Is Date Then
                    PropertyVal = SQLQuotes(Format(FldVal, "yyyy-MM-ddTHH:mm:ss.fff"), DBType.DBStringN)
                Else
                    PropertyVal = SQLQuotes(CStr(FldVal), DBType.DBStringN)
                End If
        End Select
        Return True
ErrHandler:
        MainP.ModuleLog("modWebPart._ParseProperty Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify, True, False)
        Return False
    End Function


    Friend Function fnMain_GetStrSegment(ByVal InputStr As String, ByVal Delimiter As String, ByVal SegmentNo As Integer) As String
        Dim i As Integer, Start_i As Integer, End_i As Integer
        Dim RetStr As String = ""

        For i = 1 To SegmentNo
            If i = 1 Then
                Start_i = 1
            Else
                Start_i = InStr(Start_i, InputStr, Delimiter, CompareMethod.Binary)
                If Start_i <= 0 Then Return ""
                Start_i = Start_i + Len(Delimiter)
            End If
            End_i = InStr(Start_i, InputStr, Delimiter, CompareMethod.Binary)
            If End_i < Start_i Then
                End_i = Len(InputStr) + Len(Delimiter)
            End If
        Next
        If Start_i > 0 And End_i > Start_i Then RetStr = Mid(InputStr, Start_i, End_i - Start_i)

        Return RetStr

    End Function
End Module
