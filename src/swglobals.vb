Namespace Global.melralin.solutions.globals
    Public Module swglobals
        ''' <summary>
        ''' The folder of the running program, always ending with a directory separator, where
        ''' groupcodes.csv is read and the log file is written.
        ''' </summary>
        Public gApplicationExeDirectory As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
    End Module
End Namespace
