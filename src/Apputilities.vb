Public Module Apputilities
    ''' <summary>
    ''' Appends one line (date and time, level, message, file name) to EDI835Parser.log in
    ''' gApplicationExeDirectory.
    ''' </summary>
    Public Sub WriteToLogFile(ByVal pintLevel As Integer, ByVal pstrMessage As String, ByVal pstrFileName As String)
        Dim strLogFile As String = melralin.solutions.globals.gApplicationExeDirectory + "EDI835Parser.log"
        IO.File.AppendAllText(strLogFile, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & pintLevel & " " & pstrMessage & " " & pstrFileName & Environment.NewLine)
    End Sub
End Module
