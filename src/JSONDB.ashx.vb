Option Explicit On

Imports System.Dynamic
Imports System.Web
Imports System.Web.SessionState
''' <summary>
''' Runs the SQL configured for the calling web part and returns the result as JSON, shaping the
''' reply by how many tables and rows came back and which columns they hold. After PreprocessWebPart
''' parses the request into dyData, the WebPartID in context.Items selects a WebPartInfo from
''' _WebParts. The PartSQL or Action value in its HandlerURL becomes the statement, and
''' ProcessStrTokens fills its tokens from dyData. Session state is read-only. Errors are logged by
''' ErrHandler, which sends a generic Custom reply.
''' </summary>
Public Class JSONDB
    Implements System.Web.IHttpHandler, IReadOnlySessionState

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        On Error GoTo ErrHandler

        Dim dyData As Object = Nothing

        If PreprocessWebPart(context, dyData, True, False, False) = False Then Exit Sub
        Dim PartSQL As String
        Dim Result As Integer
        Dim Tbl As DataTable

        'The SQL comes from the web part's HandlerURL (tblSecWebParts), never from the request's own query string
        Dim WPI As WebPartInfo = Nothing
        ' If the ID is not in _WebParts, WPI stays Nothing; the next line then raises an error
        ' that ErrHandler handles.
        _WebParts.TryGetValue(NZStr(context.Items("WebPartID"), ""), WPI)
        ' Everything after the first "?" is parsed, so "x.ashx?PartSQL=EXEC sp" yields
        ' "PartSQL=EXEC sp". With no "?", InStr gives 0, Mid starts at 1, and the whole URL is
        ' parsed.
        Dim PartQS As NameValueCollection = HttpUtility.ParseQueryString(Mid(WPI.HandlerURL, InStr(WPI.HandlerURL, "?") + 1))
        PartSQL = NZStr(PartQS("PartSQL"), "")
        ' Action is used only when PartSQL is missing or empty.
        If Len(PartSQL) = 0 Then PartSQL = NZStr(PartQS("Action"), "")
        PartSQL = ProcessStrTokens(PartSQL, dyData, Nothing, Nothing)
        If Len(PartSQL) > 0 Then
            Dim Ds As DataSet

            Ds = Nothing
            ' A negative result means the query failed and is answered with 10003. An empty
            ' statement skips execution and gets 10004, so the two cases stay distinguishable.
            Result = ExecSQLDR(PartSQL, Ds, 240, False, "")

            If Result >= 0 Then

                ' With no result tables, the ExecSQLDR return value itself is sent as the data.
                Select Case Ds.Tables.Count
                    Case 0
                        SendJSON(ResultCodes.Success, "", Result, False, True)
                    Case 1
                        Tbl = Ds.Tables(0)

                        If Tbl.Rows.Count = 1 Then
                            ' A single row of exactly two columns including RetMsg is treated as a
                            ' status reply. A nonzero Success value maps to Success, and zero or
                            ' NULL maps to Custom.
                            If Tbl.Columns.Count = 2 AndAlso Tbl.Columns.Contains("RetMsg") = True Then
                                If Tbl.Columns.Contains("Success") = True Then
                                    If NZInt(Tbl.Rows(0)("Success"), 0) <> 0 Then
                                        SendJSON(ResultCodes.Success, NZStr(Tbl.Rows(0)("RetMsg"), ""), "", False, True)
                                    Else
                                        SendJSON(ResultCodes.Custom, NZStr(Tbl.Rows(0)("RetMsg"), ""), "", False, True)
                                    End If

                                ElseIf Tbl.Columns.Contains("RetVal") Then
                                    'RetVal, RetMsg returned (e.g. spPortfolio_Approved, spPortfolio_RemaningRetApprovalCount)
                                    SendJSON(NZInt(Tbl.Rows(0)("RetVal"), 0), NZStr(Tbl.Rows(0)("RetMsg"), ""), "", False, True)
                                Else
                                    'RetMsg returned only
                                    Dim dyData1 As Object

                                    dyData1 = New ExpandoObject()

                                    ' A two-column row holding RetMsg without Success or RetVal is
                                    ' sent as an ordinary table.
                                    dyData1.Tbl = New JSONRetTbl(Tbl, False, False)
                                    SendJSON_Dynamic(ResultCodes.Success, "", dyData1, False, True)
                                End If
                            ElseIf Tbl.Columns.Count = 3 AndAlso Tbl.Columns.Contains("RetVal") AndAlso Tbl.Columns.Contains("RetMsg") AndAlso Tbl.Columns.Contains("RetData") Then
                                'RetVal, RetMsg, RetData returned (e.g. spTemplate_PortalWidget_Add_Webpart)
                                SendJSON(NZInt(Tbl.Rows(0)("RetVal"), 0), NZStr(Tbl.Rows(0)("RetMsg"), ""), NZStr(Tbl.Rows(0)("RetData"), ""), False, True)
                            Else
                                Dim dyData1 As Object

                                dyData1 = New ExpandoObject()

                                dyData1.Tbl = New JSONRetTbl(Tbl, False, False)
                                SendJSON_Dynamic(ResultCodes.Success, "", dyData1, False, True)
                            End If
                        Else
                            Dim dyData1 As Object
                            'Multiple rows returned
                            dyData1 = New ExpandoObject()

                            dyData1.Tbl = New JSONRetTbl(Tbl, False, False)
                            SendJSON_Dynamic(ResultCodes.Success, "", dyData1, False, True)
                        End If
                    Case Else
                        'Multiple Tables returned
                        Dim JSONTbls() As JSONRetTbl
                        Dim dyData1 As Object


                        dyData1 = New ExpandoObject()

                        ' ReDim to -1 makes an empty array, which each table then grows by one
                        ' slot.
                        ReDim JSONTbls(-1)

                        For Each Tbl In Ds.Tables
                            ReDim Preserve JSONTbls(UBound(JSONTbls) + 1)
                            JSONTbls(UBound(JSONTbls)) = New JSONRetTbl(Tbl, False, False)
                        Next

                        ' Multiple tables go out under Tbls, while a single table goes out under
                        ' Tbl.
                        dyData1.Tbls = JSONTbls
                        SendJSON_Dynamic(ResultCodes.Success, "", dyData1, False, True)
                End Select
            Else
                ' The logged statement is the one after token substitution.
                ModuleLog("Error in CalreDor.JSONDB.ashx.ProcessRequest() Invalid query format: " & PartSQL, SeverityLvl.ErrorNotify, False, False)
                SendJSON(10003, "Invalid query format.", "", False, True)
            End If
        Else
            ModuleLog("Error in CalreDor.JSONDB.ashx.ProcessRequest() Invalid query format: " & PartSQL, SeverityLvl.ErrorNotify, False, False)
            SendJSON(10004, "Invalid query format.", "", False, True)
        End If
        Exit Sub
ErrHandler:
        ModuleLog("Error in CalreDor.JSONDB.ashx.ProcessRequest() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString, SeverityLvl.ErrorNotify, False, False)
        SendJSON(ResultCodes.Custom, "AJAX Error-Please retry. If this happens again, please inform support.", "", False, True)
    End Sub
    ''' <summary>
    ''' Returning False makes ASP.NET create a new handler instance for each request.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class
