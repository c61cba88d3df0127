' Stand-in for the maker's core library UTS_Core: the application log, one file a day.
Namespace DebugLog
    Public Class ApplicationLog
        Public Enum LogTypes
            [Error]
            Warning
        End Enum

        ''' <summary>
        ''' Appends a dated line to Log\yyyyMMdd.log beside the program.
        ''' </summary>
        Public Shared Sub WriteLog(logType As LogTypes, text As String)
            Dim logDir = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Log")
            IO.Directory.CreateDirectory(logDir)
            IO.File.AppendAllText(IO.Path.Combine(logDir, $"{Now:yyyyMMdd}.log"), $"{Now:yyyy-MM-dd HH:mm:ss} [{logType}] {text}{vbCrLf}")
        End Sub
    End Class
End Namespace
