' Stand-in (replacement) for the maker's base library: error display (a message box) and an optional log
' file in the temp folder.

Public Class clsErrHandler

    ''' <summary>ErrBoxDisplay: box with exception type and message; DisplayMsg: box with the message only;
    ''' DisplayAndLog: like ErrBoxDisplay, and the text with the stack trace is appended to the log file.</summary>
    Public Enum ExHandlingModeEnum
        ErrBoxDisplay = 0
        DisplayMsg = 1
        DisplayAndLog = 2
    End Enum

    ''' <summary>Shows ex in a message box. strAddInfo goes first; blnInclInnerEx adds the inner exceptions'
    ''' messages; strLogFile ("" = IXLAROBaseLib-Errors.log in the temp folder) is written in DisplayAndLog mode.</summary>
    Public Shared Sub DisplayError(ex As Exception, Optional strAddInfo As String = "", Optional eMode As ExHandlingModeEnum = ExHandlingModeEnum.ErrBoxDisplay,
                                   Optional eOkProtection As clsEnums.OkProtectionLevelEnum = clsEnums.OkProtectionLevelEnum.Standard,
                                   Optional strLogFile As String = "", Optional strTitle As String = "Fehler", Optional blnInclInnerEx As Boolean = True)
        Dim strMsg = If(eMode = ExHandlingModeEnum.DisplayMsg, "", ex.GetType().FullName & ": ") & ex.Message
        Dim exInner = ex.InnerException
        While blnInclInnerEx AndAlso exInner IsNot Nothing
            strMsg &= vbCrLf & exInner.Message
            exInner = exInner.InnerException
        End While
        Display(If(String.IsNullOrEmpty(strAddInfo), "", strAddInfo & vbCrLf & vbCrLf) & strMsg, eMode, eOkProtection, strLogFile, strTitle, ex.StackTrace)
    End Sub

    ''' <summary>For COM callers, without an exception object: error number (0 = none, then the text is a
    ''' notice) and description.</summary>
    Public Sub DisplayErrorCOM(lngErrNo As Long, strErrDescription As String, Optional eMode As ExHandlingModeEnum = ExHandlingModeEnum.ErrBoxDisplay,
                               Optional eOkProtection As clsEnums.OkProtectionLevelEnum = clsEnums.OkProtectionLevelEnum.Standard,
                               Optional strLogFile As String = "", Optional strTitle As String = "Fehler")
        Display(If(lngErrNo <> 0, "Fehler " & lngErrNo & ": ", "") & strErrDescription, eMode, eOkProtection, strLogFile, strTitle, "")
    End Sub

    Private Shared Sub Display(strMsg As String, eMode As ExHandlingModeEnum, eOkProtection As clsEnums.OkProtectionLevelEnum, strLogFile As String, strTitle As String, strStack As String)
        If eMode = ExHandlingModeEnum.DisplayAndLog Then
            If String.IsNullOrEmpty(strLogFile) Then strLogFile = IO.Path.Combine(IO.Path.GetTempPath(), "IXLAROBaseLib-Errors.log")
            Try
                IO.File.AppendAllText(strLogFile, Now.ToString("s") & " " & strMsg & vbCrLf & strStack & vbCrLf & vbCrLf)
            Catch exLog As Exception
                strMsg &= vbCrLf & vbCrLf & "(Log: " & exLog.Message & ")"
            End Try
        End If
        Dim eIcon = If(eOkProtection = clsEnums.OkProtectionLevelEnum.OkProtection, MsgBoxStyle.Exclamation,
                       If(eOkProtection = clsEnums.OkProtectionLevelEnum.Standard, MsgBoxStyle.Critical, MsgBoxStyle.OkOnly))
        MsgBox(strMsg, MsgBoxStyle.OkOnly Or eIcon, strTitle)
    End Sub
End Class
