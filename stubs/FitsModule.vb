' Stand-in for the Fits library's common functions, which the program calls and does not hold.
' The settings file and the log file are named after the running program and sit beside it.
Public Module FitsModule

    Public Function getIni(ByVal psKey As String) As String
        For Each sLine As String In File.ReadAllLines(Path.ChangeExtension(Application.ExecutablePath, ".ini"))
            If sLine.StartsWith(psKey & "=", StringComparison.OrdinalIgnoreCase) Then Return sLine.Substring(psKey.Length + 1).Trim()
        Next
        Return ""
    End Function

    Public Sub WriteLog(ByVal psText As String)
        WriteText(Format(Now, "yyyy/MM/dd HH:mm:ss ") & psText, Path.ChangeExtension(Application.ExecutablePath, ".log"), Nothing)
    End Sub

    Public Sub ErrorSave(ByVal psProcedure As String, ByVal psExtra As String)
        WriteLog(psProcedure & " Error " & Err.Number & ": " & Err.Description & " " & psExtra)
    End Sub

    Public Function FormatFS(ByVal poValue As Object, ByVal psStyle As String) As String
        Return Format(poValue, psStyle)
    End Function

    Public Function ValFS(ByVal psText As String) As Double
        Return Val(psText)
    End Function

    Public Function QuotStr(ByVal psText As String, ByVal pbUnicode As Boolean) As String
        Return "'" & psText.Replace("'", "''") & "'"
    End Function

    Public Function FixLenLeft(ByVal psText As String, ByVal piLen As Integer) As String
        Return Left(psText, piLen).PadRight(piLen)
    End Function

    Public Function FixLenRightWith0(ByVal plNumber As Long, ByVal piLen As Integer) As String
        Return Right(New String("0"c, piLen) & plNumber, piLen)
    End Function

    Public Function AddBackslash(ByVal psPath As String, ByVal psSep As String) As String
        Return If(psPath.EndsWith(psSep), psPath, psPath & psSep)
    End Function

    Public Sub WriteText(ByVal psText As String, ByVal psFile As String, ByVal poEncoding As Text.Encoding)
        File.AppendAllText(psFile, psText & vbCrLf)
    End Sub

    Public Function GetFileName(ByVal psPath As String) As String
        Return psPath.Substring(psPath.LastIndexOfAny({"\"c, "/"c}) + 1)
    End Function

    Public Function FileExists(ByVal psFile As String) As Boolean
        Return File.Exists(psFile)
    End Function

    ' Waits while the window stays responsive.
    Public Sub Pause(ByVal piSeconds As Double)
        Dim dEnd As Date = Now.AddSeconds(piSeconds)
        While Now < dEnd
            DoEvents()
            Threading.Thread.Sleep(50)
        End While
    End Sub

    Public Sub DoEvents()
        Application.DoEvents()
    End Sub

    Public Function CVDate(ByVal poValue As Object) As Date
        Return CDate(poValue)
    End Function

End Module
