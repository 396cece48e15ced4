''' <summary>
''' Appends each critical error, timestamped, to an init log named after the assembly containing
''' CScriptEngine, inside an XPLM folder reached from the appdata path.
''' </summary>
Module MErrorHandler
    Public Sub HandleCritical(ex As Exception)
        ' ToString includes the exception type, message and stack trace.
        HandleCritical(ex.ToString)
    End Sub
    Public Sub HandleCritical(message As String)
        ' Any failure while logging is swallowed, so reporting an error never throws to the
        ' caller.
        Try
            Dim logPath As String = $"{Environment.GetEnvironmentVariable("appdata")}\\..\\XPLM"
            Dim logFile As String = System.IO.Path.Combine(logPath, $"xplm_{Reflection.Assembly.GetAssembly(GetType(CScriptEngine)).GetName.Name}.init.log")
            IO.Directory.CreateDirectory(logPath)
            System.IO.File.AppendAllText(logFile, $"{DateTime.Now} - {message}" & Environment.NewLine)
        Catch ex As Exception

        End Try
    End Sub
End Module
