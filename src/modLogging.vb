' Writes application log entries to dated text files under a configured folder and, for error
' severities, also inserts a row into tblMainLogs. Log and LogException share one routing rule:
' the three error levels are always written to text, while lower-priority levels are written only
' when forced or allowed by _DebugLvl. LogRequestParamAllKeys dumps the current HTTP request's
' parameters and body to its own file. Every file write goes through _LogToTxt or _LogToTxtRAW,
' which append and silently drop a write that fails.
Imports System.Configuration
Imports System.Web

Public Module modLogging
    ''' <summary>
    ''' Read once when the module is first used. Every path appends "\" to it, so it is expected
    ''' without a trailing backslash.
    ''' </summary>
    Friend LogDir As String = ConfigurationManager.AppSettings("LogPath")

    ''' <summary>
    ''' Lower numbers are more severe. Levels at or below ErrorLogOnly (100, 50, 0) are the ones
    ''' also stored in the database.
    ''' </summary>
    Friend Enum SeverityLvl
        InfoOnly = 200
        DebugInfo = 150
        ErrorLogOnly = 100
        ErrorNotify = 50
        ErrorNotifyUrgent = 0
    End Enum

    'set debug lvl to highest to log all level
    Friend _DebugLvl As Integer = 999

    Friend Sub LogToTxtRAW(LogModuleCategory As String, LogData As String, IsCSV As Boolean)
        Dim strFullPath As String

        ' Gives one file per category per day, e.g. category "Pay" writes to LogDir\_Pay_<d MMM
        ' yyyy>.csv when IsCSV is set.
        strFullPath = LogDir & "\" & "_" & LogModuleCategory & "_" & Format(Today(), "d MMM yyyy") & CStr(IIf(IsCSV, ".csv", ".txt"))
        _LogToTxtRAW(LogData, strFullPath)
    End Sub

    Friend Sub Log(LogModuleCategory As String, LogData As String, NotifySeverityLevel As SeverityLvl, ForceLogToTxtFile As Boolean, Optional ForceDoNotLogToDB As Boolean = False)
        Dim strFullPath As String

        strFullPath = LogDir & "\" & "_" & LogModuleCategory & "_" & Format(Today(), "d MMM yyyy") & ".txt"
        ' Suppressing the database copy forces a text copy, so the entry is not lost entirely.
        If ForceDoNotLogToDB Then ForceLogToTxtFile = True

        ' With the default _DebugLvl of 999, both DebugInfo (150) and InfoOnly (200) pass. With
        ' _DebugLvl set to 150, DebugInfo is written but InfoOnly is skipped unless forced.
        Select Case NotifySeverityLevel
            Case SeverityLvl.ErrorLogOnly
                _LogToTxt("ErrorLogOnly" & vbCrLf & LogData, strFullPath)
            Case SeverityLvl.ErrorNotify
                _LogToTxt("ErrorNotify" & vbCrLf & LogData, strFullPath)
            Case SeverityLvl.ErrorNotifyUrgent
                _LogToTxt("!!! ErrorNotifyUrgent" & vbCrLf & LogData, strFullPath)
            Case Else
                If ForceLogToTxtFile Or _DebugLvl >= NotifySeverityLevel Then _LogToTxt(LogData, strFullPath)
        End Select

        ' Covers ErrorLogOnly, ErrorNotify and ErrorNotifyUrgent. The string values go through
        ' SQLQuotes before being concatenated into the INSERT.
        If NotifySeverityLevel <= SeverityLvl.ErrorLogOnly AndAlso Not ForceDoNotLogToDB Then
            ExecSQLNonQuery("INSERT INTO tblMainLogs (LogBy,LogModuleCategory,Details,NotifySeverityLvl) VALUES (" & Main.GetCurrentLoginID() & "," & SQLQuotes(LogModuleCategory, DBType.DBStringN) & "," & SQLQuotes(LogData, DBType.DBStringN) & "," & CInt(NotifySeverityLevel) & ")", 240, False, "")
        End If
    End Sub

    Friend Sub LogException(LogModuleCategory As String, Ex As Exception, AdditionalRemarks As String, NotifySeverityLevel As SeverityLvl, ForceLogToTxtFile As Boolean, Optional ForceDoNotLogToDB As Boolean = False)
        Dim intLoopCount As Integer
        Dim strEXCPLogDir As String
        Dim strFullPath As String
        Dim strExceptionData As String

        ' Exception logs go in a separate per-day subfolder, which is created on first use.
        strEXCPLogDir = LogDir & "\EXCPLog_" & Format(Today(), "yyyyMMdd")
        If Not System.IO.Directory.Exists(strEXCPLogDir) Then System.IO.Directory.CreateDirectory(strEXCPLogDir)
        strFullPath = strEXCPLogDir & "\" & "_" & LogModuleCategory & "_" & Format(Today(), "d MMM yyyy") & ".txt"
        If ForceDoNotLogToDB Then ForceLogToTxtFile = True

        strExceptionData = "EXCEPTION " & AdditionalRemarks & vbCrLf
        ' Caps the walk down the InnerException chain at 10 levels, so a very deep chain is cut
        ' off.
        intLoopCount = 10
        Do While Not Ex Is Nothing And intLoopCount > 0
            strExceptionData &= "Source: " & Ex.Source & vbCrLf & "Message: " & Ex.Message
            Ex = Ex.InnerException
            intLoopCount -= 1
        Loop

        ' Uses the same severity routing as Log.
        Select Case NotifySeverityLevel
            Case SeverityLvl.ErrorLogOnly
                _LogToTxt("Exception ErrorLogOnly" & vbCrLf & strExceptionData, strFullPath)
            Case SeverityLvl.ErrorNotify
                _LogToTxt("Exception ErrorNotify" & vbCrLf & strExceptionData, strFullPath)
            Case SeverityLvl.ErrorNotifyUrgent
                _LogToTxt("!!! Exception ErrorNotifyUrgent" & vbCrLf & strExceptionData, strFullPath)
            Case Else
                If ForceLogToTxtFile Or _DebugLvl >= NotifySeverityLevel Then _LogToTxt(strExceptionData, strFullPath)
        End Select

        If NotifySeverityLevel <= SeverityLvl.ErrorLogOnly AndAlso Not ForceDoNotLogToDB Then
            ExecSQLNonQuery("INSERT INTO tblMainLogs (LogBy,LogModuleCategory,Details,NotifySeverityLvl) VALUES (" & Main.GetCurrentLoginID() & "," & SQLQuotes(LogModuleCategory, DBType.DBStringN) & "," & SQLQuotes(strExceptionData, DBType.DBStringN) & "," & CInt(NotifySeverityLevel) & ")", 240, False, "")
        End If
    End Sub

    Friend Sub LogRequestParamAllKeys(LogModuleCategory As String, Optional LogMsg As String = "", Optional LogContent As Boolean = True)
        ' Any failure skips that statement and carries on, so a missing request or an unreadable
        ' stream never raises to the caller.
        On Error Resume Next

        Dim strReqLogDir As String
        Dim strFullPath As String

        strReqLogDir = LogDir & "\ReqLog_" & Format(Today(), "yyyyMMdd")
        If Not System.IO.Directory.Exists(strReqLogDir) Then System.IO.Directory.CreateDirectory(strReqLogDir)
        ' Time to the millisecond plus the Stopwatch tick count gives each request its own file,
        ' even when requests arrive in the same millisecond.
        strFullPath = strReqLogDir & "\" & "_" & LogModuleCategory & "_" & Format(Now(), "HHmmss fff") & " " & Stopwatch.GetTimestamp & ".txt"

        Dim strParamKeyPair As String
        Dim strParamKey As String
        strParamKeyPair = String.Empty

        For Each strParamKey In HttpContext.Current.Request.Params.AllKeys
            strParamKeyPair = strParamKeyPair & vbCrLf & vbTab & strParamKey & "=" & HttpContext.Current.Request.Params(strParamKey)
        Next

        If Len(LogMsg) > 0 Then
            _LogToTxt("REQUEST LogMsg:" & LogMsg & vbCrLf & "====================" & vbCrLf & strParamKeyPair & vbCrLf & "====================", strFullPath)
        Else
            _LogToTxt("REQUEST" & vbCrLf & "====================" & vbCrLf & strParamKeyPair & vbCrLf & "====================", strFullPath)
        End If


        If LogContent Then
            Dim reader As New System.IO.StreamReader(HttpContext.Current.Request.InputStream)
            ' Rewinds before reading because earlier code may already have consumed the body. The
            ' second seek rewinds again so later readers still see the whole body.
            reader.BaseStream.Seek(0, System.IO.SeekOrigin.Begin)
            Dim rawRequestBody = reader.ReadToEnd()
            reader.BaseStream.Seek(0, System.IO.SeekOrigin.Begin)
            _LogToTxt("CONTENT" & vbCrLf & "====================" & vbCrLf & rawRequestBody & vbCrLf & "====================", strFullPath)
        End If
    End Sub

    Friend Function EscapeCSVField(Input As String) As String
        ' Wraps the field in quotes and doubles the inner quotes, e.g. ab"c becomes "ab""c".
        EscapeCSVField = """" & Replace(Input, """", """""") & """"
    End Function

    Private Sub _LogToTxt(strData As String, FullPath As String)
        ' On any error, such as a locked or missing folder, the entry is dropped without raising.
        ' Each entry is prefixed with the current time and " -> ".
        On Error GoTo L0
        Dim objWrite As IO.TextWriter = IO.File.AppendText(FullPath)
        objWrite.Write(Now & " -> " & strData & vbCrLf)
        objWrite.Close()
L0:
        objWrite = Nothing
    End Sub

    Private Sub _LogToTxtRAW(strData As String, FullPath As String)
        ' Writes the data exactly as given, with no timestamp or newline, so the caller must
        ' supply its own line endings, for example for CSV rows.
        On Error GoTo L0
        Dim objWrite As IO.TextWriter = IO.File.AppendText(FullPath)
        objWrite.Write(strData)
        objWrite.Close()
L0:
        objWrite = Nothing
    End Sub

End Module
