' Turns server results into JSON replies for AJAX requests and reads the JSON those requests post.
' SendJSON and SendJSON_Dynamic wrap a code, message and payload in a "d" envelope through the
' private GetJSONStr overloads, then set the status, log and write the reply. DataTables become
' lists of column-keyed dictionaries, optionally screening or cleaning cell values, so they can be
' sent as payloads. PreprocessWebPart parses the posted "data" field once per request and caches
' it in context.Items("WebPartData") for later callers. The property helpers read posted objects
' as string-keyed dictionaries.
Imports JsonFx.Json
Imports JsonFx.Serialization
Imports System.Dynamic

Module modJSON

    ''' <summary>
    ''' Only Success is treated as a good result; every other value, including Custom and any user
    ''' code above it, makes SendJSON reply with status 403.
    ''' </summary>
    Public Enum ResultCodes As Integer
        Success = -1
        NoAccess = 1
        NoAccess_NoLogin = 2
        ''' <summary>
        ''' NotLoggedIn shares the value 2 with NoAccess_NoLogin, so both names also skip the JSON
        ''' error log in SendJSON.
        ''' </summary>
        NotLoggedIn = NoAccess_NoLogin
        ExceptionThrown = 3
        'User Defined
        Custom = 10000
    End Enum

    ''' <summary>
    ''' RetData is sent as a plain string member; callers needing a structured payload use
    ''' SendJSON_Dynamic. Errors are logged and re-raised as error 1005, so callers still see the
    ''' failure.
    ''' </summary>
    Friend Sub SendJSON(RetVal As ResultCodes, RetMsg As String, RetData As String, Optional ByVal ClearContentAndEnd As Boolean = False, Optional LogJSONErr As Boolean = True)
        On Error GoTo ErrorHandlerModuleSub
        ' Clearing first drops anything already buffered, so the JSON written below is the whole
        ' body.
        If ClearContentAndEnd Then
            System.Web.HttpContext.Current.Response.ClearContent()
        End If
        Dim JSONStr As String = GetJSONStr(RetVal, RetMsg, RetData)
        ' A non-success code marks the reply as 403 while still sending the JSON body. The enum
        ' joins as its number, so ExceptionThrown gives the description "3:JSON AJAX Error".
        If RetVal <> ResultCodes.Success Then
            System.Web.HttpContext.Current.Response.StatusCode = 403
            System.Web.HttpContext.Current.Response.StatusDescription = RetVal & ":JSON AJAX Error"
            System.Web.HttpContext.Current.Response.TrySkipIisCustomErrors = True 'This is necessary, or the Status Description is lost...
            ' Login failures are expected often enough that they are not logged; every other error
            ' is logged with the full JSON text unless the caller passes LogJSONErr = False.
            If LogJSONErr AndAlso RetVal <> ResultCodes.NoAccess_NoLogin Then
                LogRequestParamAllKeys("JSONError", JSONStr, True)
            End If
        End If
        System.Web.HttpContext.Current.Response.ContentType = "application/json"
        System.Web.HttpContext.Current.Response.AppendHeader("charset", "UTF-8")
        System.Web.HttpContext.Current.Response.Write(JSONStr)
        If ClearContentAndEnd Then
            ' The thread abort that ends the response is no serialization error: it passes the handler.
            On Error GoTo 0
            System.Web.HttpContext.Current.Response.End()
        End If
        Exit Sub
ErrorHandlerModuleSub:
        ModuleLog("Error in modJSON.SendJSON() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString(), SeverityLvl.ErrorNotify, False, False)
        Err.Raise(1005)
    End Sub

    ''' <summary>
    ''' Builds the text {"d":{...}} with the JSONResult fields inside, so the caller always finds
    ''' its result under the d member. Serialization errors are logged and re-raised as error 1004.
    ''' </summary>
    Private Function GetJSONStr(RetVal As Integer, RetMsg As String, RetData As String) As String
        On Error GoTo ErrorHandlerModuleFunction
        Dim jsonWriter As JsonWriter = New JsonWriter()
        Dim JSONRetObj As New JSONResult
        With JSONRetObj
            .RetVal = RetVal
            .RetMsg = RetMsg
            .RetData = RetData
        End With
        ' Returning here leaves the function, so the handler below runs only when an error jumps
        ' to it.
        Return "{""d"":" & jsonWriter.Write(JSONRetObj) & "}"
ErrorHandlerModuleFunction:
        ModuleLog("Error in modJSON.GetJSONStr() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString(), SeverityLvl.ErrorNotify, False, False)
        Err.Raise(1004)
    End Function

    ''' <summary>
    ''' Same steps as SendJSON, except the payload travels as an object. Because RetData is typed
    ''' Object, the call below binds to the GetJSONStr overload that casts it to ExpandoObject.
    ''' Errors re-raise as 1003.
    ''' </summary>
    Friend Sub SendJSON_Dynamic(RetVal As ResultCodes, RetMsg As String, ByRef RetData As Object, Optional ByVal ClearContentAndEnd As Boolean = False, Optional LogJSONErr As Boolean = True)
        On Error GoTo ErrorHandlerModuleSub
        If ClearContentAndEnd Then
            System.Web.HttpContext.Current.Response.ClearContent()
        End If
        Dim JSONStr As String = GetJSONStr(RetVal, RetMsg, RetData)
        If RetVal <> ResultCodes.Success Then
            System.Web.HttpContext.Current.Response.StatusCode = 403
            System.Web.HttpContext.Current.Response.StatusDescription = RetVal & ":JSON AJAX Error"
            System.Web.HttpContext.Current.Response.TrySkipIisCustomErrors = True 'This is necessary, or the Status Description is lost...
            If LogJSONErr AndAlso RetVal <> ResultCodes.NoAccess_NoLogin Then
                LogRequestParamAllKeys("JSONError", JSONStr, True)
            End If
        End If
        System.Web.HttpContext.Current.Response.ContentType = "application/json"
        System.Web.HttpContext.Current.Response.AppendHeader("charset", "UTF-8")
        System.Web.HttpContext.Current.Response.Write(JSONStr)
        If ClearContentAndEnd Then
            ' The thread abort that ends the response is no serialization error: it passes the handler.
            On Error GoTo 0
            System.Web.HttpContext.Current.Response.End()
        End If
        Exit Sub
ErrorHandlerModuleSub:
        ModuleLog("Error in modJSON.SendJSON_Dynamic() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString(), SeverityLvl.ErrorNotify, False, False)
        Err.Raise(1003)
    End Sub

    ''' <summary>
    ''' RetData must be an ExpandoObject or Nothing; any other object makes the cast fail, which is
    ''' logged and raised as error 1002.
    ''' </summary>
    Private Function GetJSONStr(RetVal As Integer, RetMsg As String, ByRef RetData As Object) As String
        On Error GoTo ErrorHandlerModuleFunction
        Dim jsonWriter As JsonWriter = New JsonWriter()
        Dim JSONRetObj As New JSONResult2
        With JSONRetObj
            .RetVal = RetVal
            .RetMsg = RetMsg
            .RetData = CType(RetData, ExpandoObject)
        End With
        Return "{""d"":" & jsonWriter.Write(JSONRetObj) & "}"
ErrorHandlerModuleFunction:
        ModuleLog("Error in modJSON.GetJSONStr() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString(), SeverityLvl.ErrorNotify, False, False)
        Err.Raise(1002)
    End Function

    ''' <summary>
    ''' Its public fields set the member names the client reads inside d.
    ''' </summary>
    Private Class JSONResult
        Public RetVal As Integer
        Public RetMsg As String
        Public RetData As String
    End Class

    ''' <summary>
    ''' Same shape as JSONResult but with an expandable object payload, so the payload serializes as
    ''' a nested JSON object rather than a string.
    ''' </summary>
    Private Class JSONResult2
        Public RetVal As Integer
        Public RetMsg As String
        Public RetData As ExpandoObject
    End Class

    ''' <summary>
    ''' Serializes any object without the d envelope; failures are logged and raised as error 1001.
    ''' </summary>
    Friend Function GetJSONStr_Raw(Obj As Object) As String
        On Error GoTo ErrorHandlerModuleFunction
        Dim jsonWriter As JsonWriter = New JsonWriter()
        Return jsonWriter.Write(Obj)
ErrorHandlerModuleFunction:
        ModuleLog("Error in modJSON.GetJSONStr_Raw() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString(), SeverityLvl.ErrorNotify, False, False)
        Err.Raise(1001)
    End Function

    ''' <summary>
    ''' Tests a value by serializing it and discarding the text: True if JsonWriter accepts it,
    ''' False on any error, with nothing logged.
    ''' </summary>
    Friend Function IsValidJSONStr(Obj As Object) As Boolean
        On Error GoTo ErrorHandlerModuleFunction
        Dim jsonWriter As JsonWriter = New JsonWriter()
        Dim tSTR As String = jsonWriter.Write(Obj)
        Return True
ErrorHandlerModuleFunction:
        Return False
    End Function

    ''' <summary>
    ''' Picks one of four row builders from the two flags; with both set, values are first checked
    ''' for JSON and then strings are cleaned for XML.
    ''' </summary>
    Friend Class JSONRetTbl
        Public Rows As List(Of Dictionary(Of String, Object))
        Public Sub New(ByRef DT As DataTable, Optional StripInvalidJSONData As Boolean = False, Optional StripInvalidXMLData As Boolean = False)
            If StripInvalidJSONData Then
                If StripInvalidXMLData Then
                    Rows = GetDataRows_StripInvalidJSONXMLData(DT)
                Else
                    Rows = GetDataRows_StripInvalidJSONData(DT)
                End If
            ElseIf StripInvalidXMLData Then
                Rows = GetDataRows_StripInvalidXMLData(DT)
            Else
                Rows = GetDataRows(DT)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Carries one page of rows plus the page size, page number and total row count that the client
    ''' needs for paging.
    ''' </summary>
    Friend Class JSONRetTbl_Paging
        Public PgSize As Integer
        Public CurPage As Integer
        Public TotRows As Integer
        Public Rows As List(Of Dictionary(Of String, Object))
        Public Sub New(ByRef DT As DataTable, PageSize As Integer, CurrentPage As Integer, TotalRows As Integer, Optional StripInvalidJSONData As Boolean = False)
            If StripInvalidJSONData Then
                Me.Rows = GetDataRows_StripInvalidJSONData(DT)
            Else
                Me.Rows = GetDataRows(DT)
            End If
            Me.PgSize = PageSize
            Me.CurPage = CurrentPage
            Me.TotRows = TotalRows
        End Sub
        ''' <summary>
        ''' This overload leaves PgSize, CurPage and TotRows at 0.
        ''' </summary>
        Public Sub New(ByRef DT As DataTable, Optional StripInvalidJSONData As Boolean = False)
            If StripInvalidJSONData Then
                Me.Rows = GetDataRows_StripInvalidJSONData(DT)
            Else
                Me.Rows = GetDataRows(DT)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Each row becomes a dictionary keyed by column name, holding the raw cell value, so the
    ''' serializer emits one JSON object per row. A Nothing table gives an empty list rather than an
    ''' error.
    ''' </summary>
    Friend Function GetDataRows(ByRef DT As DataTable) As List(Of Dictionary(Of String, Object))
        Dim ResultList As New List(Of Dictionary(Of String, Object))
        Dim tDict As Dictionary(Of String, Object)
        Dim dr As DataRow
        Dim dc As DataColumn
        If DT IsNot Nothing Then
            For Each dr In DT.Rows
                tDict = New Dictionary(Of String, Object)
                For Each dc In DT.Columns
                    tDict.Add(dc.ColumnName, dr(dc))
                Next
                ResultList.Add(tDict)
            Next
        End If
        Return ResultList
    End Function

    ''' <summary>
    ''' Like GetDataRows, but each cell is test-serialized first; a cell that fails is replaced by a
    ''' message naming its column, so one bad value cannot stop the whole reply.
    ''' </summary>
    Friend Function GetDataRows_StripInvalidJSONData(ByRef DT As DataTable) As List(Of Dictionary(Of String, Object))
        Dim ResultList As New List(Of Dictionary(Of String, Object))
        Dim tDict As Dictionary(Of String, Object)
        Dim dr As DataRow
        Dim dc As DataColumn
        If DT IsNot Nothing Then
            For Each dr In DT.Rows
                tDict = New Dictionary(Of String, Object)
                For Each dc In DT.Columns
                    ' This serializes every cell a second time, once here and again when the reply
                    ' is written.
                    If IsValidJSONStr(dr(dc)) Then
                        tDict.Add(dc.ColumnName, dr(dc))
                    Else
                        tDict.Add(dc.ColumnName, "- Err. retrieving JSON data for field " & dc.ColumnName & ", please check with support -")
                    End If
                Next
                ResultList.Add(tDict)
            Next
        End If
        Return ResultList
    End Function

    ''' <summary>
    ''' Only String cells pass through RemoveTroublesomeXMLCharacters; numbers, dates and DBNull
    ''' values are copied unchanged.
    ''' </summary>
    Friend Function GetDataRows_StripInvalidXMLData(ByRef DT As DataTable) As List(Of Dictionary(Of String, Object))
        Dim ResultList As New List(Of Dictionary(Of String, Object))
        Dim tDict As Dictionary(Of String, Object)
        Dim dr As DataRow
        Dim dc As DataColumn
        If DT IsNot Nothing Then
            For Each dr In DT.Rows
                tDict = New Dictionary(Of String, Object)
                For Each dc In DT.Columns
                    If TypeOf dr(dc) Is String Then
                        tDict.Add(dc.ColumnName, RemoveTroublesomeXMLCharacters(dr(dc)))
                    Else
                        tDict.Add(dc.ColumnName, dr(dc))
                    End If
                Next
                ResultList.Add(tDict)
            Next
        End If
        Return ResultList
    End Function

    Friend Function GetDataRows_StripInvalidJSONXMLData(ByRef DT As DataTable) As List(Of Dictionary(Of String, Object))
        Dim ResultList As New List(Of Dictionary(Of String, Object))
        Dim tDict As Dictionary(Of String, Object)
        Dim dr As DataRow
        Dim dc As DataColumn
        If DT IsNot Nothing Then
            For Each dr In DT.Rows
                tDict = New Dictionary(Of String, Object)
                For Each dc In DT.Columns
                    ' The JSON check comes first, so a cell that fails it gets the placeholder
                    ' message and is never cleaned.
                    If IsValidJSONStr(dr(dc)) Then
                        If TypeOf dr(dc) Is String Then
                            tDict.Add(dc.ColumnName, RemoveTroublesomeXMLCharacters(dr(dc)))
                        Else
                            tDict.Add(dc.ColumnName, dr(dc))
                        End If
                    Else
                        tDict.Add(dc.ColumnName, "- Err. retrieving JSON data for field " & dc.ColumnName & ", please check with support -")
                    End If
                Next
                ResultList.Add(tDict)
            Next
        End If
        Return ResultList
    End Function

    ''' <summary>
    ''' XO must act as an IDictionary(Of String, Object), as an ExpandoObject does. Any failure,
    ''' such as a cast that fails, is ignored, and a missing key changes nothing.
    ''' </summary>
    Friend Sub RemoveProperty(ByRef XO As Object, RemovePropertyName As String)
        On Error Resume Next
        If CType(XO, IDictionary(Of String, Object)).ContainsKey(RemovePropertyName) Then
            CType(XO, IDictionary(Of String, Object)).Remove(RemovePropertyName)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the key exists; a missing key falls into the handler label, and a
    ''' failed cast jumps there, both giving False.
    ''' </summary>
    Friend Function HasProperty(ByRef XO As Object, PropertyName As String) As Boolean
        On Error GoTo ErrorHandler
        If CType(XO, IDictionary(Of String, Object)).ContainsKey(PropertyName) Then
            Return True
        End If
ErrorHandler:
        Return False
    End Function

    ''' <summary>
    ''' On a missing key or a failed cast it returns False without logging and leaves PropertyVal as
    ''' it was.
    ''' </summary>
    Friend Function GetPropertyAsObject(ByRef XO As Object, PropertyName As String, ByRef PropertyVal As Object) As Boolean
        On Error GoTo ErrorHandler
        PropertyVal = CType(XO, IDictionary(Of String, Object))(PropertyName)
        Return True
ErrorHandler:
        Return False
    End Function

    ''' <summary>
    ''' A DateTime becomes text of the form yyyy-MM-ddTHH:mm:ss.fff, with milliseconds; any other
    ''' value is converted to String on assignment. A missing key throws inside the indexer, so the
    ''' result is False and PropertyVal keeps its old value.
    ''' </summary>
    Friend Function GetProperty(ByRef XO As Object, PropertyName As String, ByRef PropertyVal As String, Optional LogErr As Boolean = True) As Boolean
        On Error GoTo ErrorHandler
        Dim A As Object = CType(XO, IDictionary(Of String, Object))(PropertyName)
        'Need to determine if a DateTime, and if so, treat differently from others.
        If TypeOf A Is DateTime Then
            PropertyVal = Format(A, "yyyy-MM-ddTHH:mm:ss.fff")
        Else
            PropertyVal = A
        End If
        Return True
ErrorHandler:
        If LogErr Then
            ModuleLog("GetProperty (1) Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify, True, False)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same conversion as the overload above, but returns the text directly and gives "" on any
    ''' failure, so a missing key and an empty value cannot be told apart.
    ''' </summary>
    Friend Function GetProperty(ByRef XO As Object, PropertyName As String, Optional LogErr As Boolean = True) As String
        On Error GoTo ErrorHandler
        Dim A As Object = CType(XO, IDictionary(Of String, Object))(PropertyName)
        'Need to determine if a DateTime, and if so, treat differently from others.
        If TypeOf A Is DateTime Then
            Return Format(A, "yyyy-MM-ddTHH:mm:ss.fff")
        Else
            Return A
        End If
ErrorHandler:
        If LogErr Then
            ModuleLog("GetProperty (2) Err " & Err.Number & ": " & Err.Description, SeverityLvl.ErrorNotify, True, False)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Reads the raw request body and parses it as a URL-encoded form, for posts where Request.Form
    ''' is not filled in. Any failure gives an empty collection, so looking up a missing key returns
    ''' Nothing rather than throwing.
    ''' </summary>
    Friend Function GetPOSTParams_IECrossDomain_BugFix(Req As System.Web.HttpRequest) As System.Collections.Specialized.NameValueCollection
        On Error GoTo ErrorHandler
        Dim DataLen As Integer = Req.InputStream.Length
        Dim arrByte(DataLen - 1) As Byte
        'Here we store the data in array
        Req.InputStream.Read(arrByte, 0, DataLen)
        ' The body is always decoded as UTF-8, whatever charset the request declares.
        Dim DataString As String = System.Text.Encoding.UTF8.GetString(arrByte)
        ' ParseQueryString decodes each value itself; decoding the body first would split values at an encoded & or =.
        Return System.Web.HttpUtility.ParseQueryString(DataString)
ErrorHandler:
        Return New System.Collections.Specialized.NameValueCollection
    End Function

    ''' <summary>
    ''' Returns True with Data holding the parsed posted object. The result is cached in
    ''' context.Items, so a second call in the same request skips parsing. Unless NoOUTPUT is set,
    ''' each failure path also writes a NoAccess JSON reply before returning False.
    ''' </summary>
    Friend Function PreprocessWebPart(ByRef context As System.Web.HttpContext, ByRef Data As Object, Optional WebPartOnly As Boolean = True, Optional NoOUTPUT As Boolean = False, Optional NoDataReturnFalse As Boolean = False) As Boolean
        Try
            Data = context.Items("WebPartData")
            ' A cached parse from an earlier call wins over the form, so a changed form is not
            ' read again in the same request.
            If Data IsNot Nothing Then Return True
            If WebPartOnly Then
                ' With WebPartOnly, a request with no WebPartID item is refused before any
                ' parsing.
                If (Len((NZStr(context.Items("WebPartID"), ""))) <= 0) Then
                    If Not NoOUTPUT Then
                        SendJSON(ResultCodes.NoAccess, "AJAX Error", "")
                    End If
                    Data = Nothing
                    Return False
                End If
            End If
            Dim reader As JsonReader = New JsonReader()
            If context.Request.Form("data") Is Nothing Then
                'NO postdata, null data field, OR crossdomain (IE-specific) post... 
                If NoDataReturnFalse Then
                    Data = Nothing
                    Return False
                End If
                'Then we must manually Parse the Params, then read the Values...
                Dim JSONStr As String = Nothing
                Try
                    JSONStr = GetPOSTParams_IECrossDomain_BugFix(context.Request)("data")
                Catch ex As Exception
                    'Nevermind
                End Try
                ' When the raw body has no data field, JSONStr stays Nothing, Len gives 0, and
                ' "{}" is parsed, so Data becomes an empty object and the call still succeeds.
                If Len(JSONStr) = 0 Then JSONStr = "{}"
                Try
                    Data = reader.Read(JSONStr)
                Catch ex2 As Exception
                    ModuleLog("modJSON.PreprocessWebPart GetPOSTParams_IECrossDomain_BugFix Err: " & ex2.Message, SeverityLvl.ErrorNotify, False, False)
                    If Not NoOUTPUT Then
                        SendJSON(ResultCodes.NoAccess, "AJAX Error (C)", "")
                    End If
                    Data = Nothing
                    Return False
                End Try
            Else
                'POST DATA present
                Try
                    Data = reader.Read(context.Request.Form("data"))
                Catch exB As Exception
                    ModuleLog("modJSON.PreprocessWebPart (B) Err: " & exB.Message, SeverityLvl.ErrorNotify, False, False)
                    If Not NoOUTPUT Then
                        SendJSON(ResultCodes.NoAccess, "AJAX Error (B)", "")
                    End If
                    Data = Nothing
                    Return False
                End Try
            End If
            ' Only successfully parsed data is cached; the failure paths above return before
            ' reaching this line.
            context.Items("WebPartData") = Data
            Return True
        Catch ex_A As Exception
            ModuleLog("modJSON.PreprocessWebPart (A) Err: " & ex_A.Message, SeverityLvl.ErrorNotify, False, False)
            If Not NoOUTPUT Then
                SendJSON(ResultCodes.NoAccess, "AJAX Error (A)", "")
            End If
            Data = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the posted data field as unparsed text, or "" when the request has no WebPartID.
    ''' When the form is empty and the raw body has no data field, the result is Nothing rather than
    ''' "".
    ''' </summary>
    Friend Function GetWebPartReqData(ByRef context As System.Web.HttpContext) As String
        Dim ResStr As String = ""
        If (Len((NZStr(context.Items("WebPartID"), ""))) <= 0) Then Return ""
        If context.Request.Form("data") Is Nothing Then
            Try
                ResStr = GetPOSTParams_IECrossDomain_BugFix(context.Request)("data")
            Catch ex As Exception
                ModuleLog("modJSON.GetWebPartReqData GetPOSTParams_IECrossDomain_BugFix Err: " & ex.Message, SeverityLvl.ErrorNotify, False, False)
                Return ""
            End Try
        Else
            Try
                ResStr = context.Request.Form("data")
            Catch ex2 As Exception
                ModuleLog("modJSON.GetWebPartReqData Err: " & ex2.Message, SeverityLvl.ErrorNotify, False, False)
                Return ""
            End Try
        End If
        Return ResStr
    End Function

End Module
