Option Explicit On

Imports System.Dynamic
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.Security
Imports Telerik
''' <summary>
''' Handles requests for login, logout, session info, access checks, password checks and changes,
''' and the user's menu, picking the operation from the Action query-string value and answering each
''' with SendJSON or SendJSON_Dynamic. PreprocessWebPart first parses the request into the
''' late-bound dyData object, whose properties each action reads. The handler stops early if
''' PreprocessWebPart returns False. Read-write session state is requested through
''' IRequiresSessionState. Any runtime error jumps to ErrHandler, which logs it and sends one
''' generic Custom response. An Action value that no Case matches writes no response from this
''' handler.
''' </summary>
Public Class JSON
    Implements System.Web.IHttpHandler, IRequiresSessionState

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' Every error in the dispatch jumps to ErrHandler, including reading a property that the
        ' parsed request never supplied, such as dyData.Password.
        On Error GoTo ErrHandler

        Dim dyData As Object = Nothing

        ' dyData is passed in empty and filled by PreprocessWebPart; when it returns False this
        ' handler writes nothing more.
        If PreprocessWebPart(context, dyData, True, False, False) = False Then Exit Sub
        Dim Action As String
        Dim ErrMsg As String
        Dim NewFlowID As String
        Dim ResultCode As Integer
        Dim Result As String
        Dim SQL As String
        Dim Tbl As DataTable
        Dim dyResp As Object

        ' ErrMsg and NewFlowID start empty, so actions that never change them send empty strings
        ' in the response.
        ErrMsg = String.Empty
        NewFlowID = String.Empty
        ResultCode = 0

        Action = context.Request.QueryString("Action")

        Select Case Action
            Case Is = "Login"
                ' Only a return of 1 counts as success. Any other value is offset onto
                ' ResultCodes.Custom, so a return of 3 is sent as Custom + 3 and the client can
                ' tell failure kinds apart.
                ResultCode = LoginUser(dyData.Username, dyData.Password, ErrMsg, False, NewFlowID, dyData.RememberMe)
                If ResultCode = 1 Then
                    SendJSON(ResultCodes.Success, ErrMsg, NewFlowID, False, True)
                Else
                    SendJSON(ResultCodes.Custom + ResultCode, ErrMsg, NewFlowID, False, True)
                End If

            Case Is = "Login2FA"
                ' Uses the same 1-is-success mapping as Login, with the one-time password taken
                ' from dyData.OTP.
                ResultCode = LoginUser2FA(dyData.OTP, ErrMsg, False, NewFlowID)
                If ResultCode = 1 Then
                    SendJSON(ResultCodes.Success, ErrMsg, NewFlowID, False, True)
                Else
                    SendJSON(ResultCodes.Custom + ResultCode, ErrMsg, NewFlowID, False, True)
                End If
            Case Is = "LoginTnC"
                ' Records that the terms were approved; the result uses the same mapping onto
                ' Custom as Login.
                ResultCode = LoginUserTnCApproval(False, NewFlowID)
                If ResultCode = 1 Then
                    SendJSON(ResultCodes.Success, ErrMsg, NewFlowID, False, True)
                Else
                    SendJSON(ResultCodes.Custom + ResultCode, ErrMsg, NewFlowID, False, True)
                End If
            Case Is = "LoginTnC_X"
                ' Records that the terms were not approved; the result uses the same mapping onto
                ' Custom as Login.
                ResultCode = LoginUserTnCNoApproval(False, NewFlowID)
                If ResultCode = 1 Then
                    SendJSON(ResultCodes.Success, ErrMsg, NewFlowID, False, True)
                Else
                    SendJSON(ResultCodes.Custom + ResultCode, ErrMsg, NewFlowID, False, True)
                End If
            Case Is = "Logout"
                Result = String.Empty

                ' LogoutUser's returned string is sent back as the response data.
                Result = LogoutUser(False, True)
                ' Runs after logout, so the stored remember-me details are replaced with False and
                ' an empty value.
                MainP._SaveRememberMeDetails(False, "")

                SendJSON(ResultCodes.Success, ErrMsg, Result, False, True)
            Case Is = "LoginViaRememberMe"

                'Check to see if already logged in 
                If GetCurrentLoginID() > 0 Then
                    SendJSON(ResultCodes.Success, "", "", False, True)
                Else
                    ' This is reached only when GetCurrentLoginID is 0 or less. If the remember-me
                    ' login fails, the client gets NotLoggedIn.
                    If MainP.LoginUserViaRememberMe(False, NewFlowID) = 1 Then
                        SendJSON(ResultCodes.Success, "", NewFlowID, False, True)
                    Else
                        SendJSON(ResultCodes.NotLoggedIn, "", "", False, False)
                    End If
                End If

            Case Is = "LoginInfo"
                ' dyData is replaced, because this action needs none of the parsed request and
                ' only returns the current session's identity fields.
                dyData = New ExpandoObject()
                dyData.LoginID = GetCurrentLoginID()
                dyData.DispName = GetCurrentDispName()
                dyData.Username = GetCurrentUserName()
                SendJSON_Dynamic(ResultCodes.Success, "", dyData, False, True)
            Case Is = "CanAccess"
                ' Page access is checked first and web-part access second, and the message says
                ' which one matched. If both fail, the reply is NotLoggedIn.
                If CheckMyAccess(dyData.URL, True) Then
                    SendJSON(ResultCodes.Success, "Can access", "", False, True)
                Else
                    If CheckMyAccessWebPart(dyData.URL, True) Then
                        SendJSON(ResultCodes.Success, "Can access webpart", "", False, True)
                    Else
                        SendJSON(ResultCodes.NotLoggedIn, "No access", "", False, True)
                    End If
                End If
            Case Is = "VerifyPassword"
                If VerifyLogin(dyData.Username, dyData.Password) > 0 Then
                    SendJSON(ResultCodes.Success, "OK", "", False, True)
                Else
                    SendJSON(ResultCodes.NotLoggedIn, "Invalid username or password combination", "", False, True)
                End If

            Case Is = "GetMenu"
                Tbl = Nothing
                ' The stored procedure is tried first. A negative return from ExecSQLDR discards
                ' Tbl and builds an inline query instead.
                If ExecSQLDR("EXEC [dbo].[spSec_SecMenu_Get] " & GetCurrentLoginID & ", " & GuestGroupID & ", " & SQLQuotes(GetCurContext, DBType.DBStringN) & ";", Tbl, 240, False, "") < 0 Then
                    Tbl = Nothing
                    SQL = String.Empty
                    ' The two fallback queries differ only in how they filter Context. With a
                    ' current context of Sales, rows whose Context contains {Sales} or {All}
                    ' match. With no context, rows with an empty or NULL Context, or one
                    ' containing {All}, match.
                    If Len(GetCurContext) > 0 Then
                        SQL = "SELECT DISTINCT tblSecGroupPermissions.MenuName, tblSecGroupPermissions.RelativeURL, " & _
                              "tblSecGroupPermissions.MenuType, tblSecGroupPermissions.TargetFrame, " & _
                              "ISNULL(tblSecGroupPermissions.DefaultCss,'') AS DefaultCSS, ISNULL(tblSecGroupPermissions.MouseOverCss,'') AS MouseOverCSS " & _
                              "FROM tblSecGroupPermissions INNER JOIN tblSecGroups ON tblSecGroupPermissions.SecGroupID = tblSecGroups.SecGroupID " & _
                              "LEFT OUTER JOIN tblSecGroupPersons ON tblSecGroups.SecGroupID = tblSecGroupPersons.SecGroupID " & _
                              "WHERE (LEN(tblSecGroupPermissions.MenuName)>0) AND ((tblSecGroupPersons.LoginID=" & NZInt(GetCurrentLoginID, 0) & ") OR (tblSecGroupPermissions.SecGroupID=" & GuestGroupID & ")) AND (tblSecGroupPermissions.Context LIKE " & SQLQuotes("%{" & GetCurContext() & "}%", DBType.DBStringN) & " OR tblSecGroupPermissions.Context LIKE N'%{All}%') " & _
                              "ORDER BY tblSecGroupPermissions.MenuName"
                    Else
                        SQL = "SELECT DISTINCT tblSecGroupPermissions.MenuName, tblSecGroupPermissions.RelativeURL, " & _
                              "tblSecGroupPermissions.MenuType, tblSecGroupPermissions.TargetFrame, " & _
                              "ISNULL(tblSecGroupPermissions.DefaultCss,'') AS DefaultCSS, ISNULL(tblSecGroupPermissions.MouseOverCss,'') AS MouseOverCSS " & _
                              "FROM tblSecGroupPermissions INNER JOIN tblSecGroups ON tblSecGroupPermissions.SecGroupID = tblSecGroups.SecGroupID " & _
                              "LEFT OUTER JOIN tblSecGroupPersons ON tblSecGroups.SecGroupID = tblSecGroupPersons.SecGroupID " & _
                              "WHERE (LEN(tblSecGroupPermissions.MenuName)>0) AND ((tblSecGroupPersons.LoginID=" & NZInt(GetCurrentLoginID, 0) & ") OR (tblSecGroupPermissions.SecGroupID=" & GuestGroupID & ")) AND (LEN(ISNULL(tblSecGroupPermissions.Context, ''))=0 OR tblSecGroupPermissions.Context LIKE N'%{All}%') " & _
                              "ORDER BY tblSecGroupPermissions.MenuName"
                    End If
                    ExecSQLDR(SQL, Tbl, 240, False, "")
                End If

                dyResp = New ExpandoObject()

                ' An empty menu is reported as ExceptionThrown with an empty dyResp. BaseURL is
                ' set only when rows exist.
                If Tbl.Rows.Count > 0 Then
                    dyResp.BaseURL = GetReqAppPath()
                    dyResp.Tbl = New JSONRetTbl(Tbl, False, False)
                    SendJSON_Dynamic(ResultCodes.Success, ErrMsg, dyResp, False, True)
                Else
                    SendJSON_Dynamic(ResultCodes.ExceptionThrown, ErrMsg, dyResp, False, True)
                End If

            Case Is = "ChangeMyPassword"
                ' ChangeMyPassword writes its own response, so nothing is sent here.
                ChangeMyPassword(dyData.OldPassword, dyData.Password)
        End Select

        Exit Sub
ErrHandler:
        ' Only the log receives the error details; the client gets a fixed message.
        ModuleLog("Error in CalreDor.JSON.ashx.ProcessRequest() : " & Err.Number & ", Description: " & Err.Description & ", Error: " & Err.ToString, SeverityLvl.ErrorNotify, False, False)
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

    ''' <summary>
    ''' Checks the old password against the current session's username, then sets the new one for
    ''' the current login ID. The reply is 10002 if the old password does not match and 10003 if the
    ''' update fails.
    ''' </summary>
    Private Sub ChangeMyPassword(ByVal OldPassword As String, ByVal Password As String)


        If VerifyLogin(GetCurrentUserName(), OldPassword) > 0 Then
            If ChangeUsernamePassword(GetCurrentLoginID(), Password, "", "") = True Then
                SendJSON(ResultCodes.Success, "Password updated", "", False, True)
            Else
                SendJSON(10003, "Unable to update password please try again", "", False, True)
            End If

        Else
            SendJSON(10002, "Unable to update password as old password is incorrect - please try again", "", False, True)
        End If

    End Sub
End Class
