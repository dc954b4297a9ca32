Public Class clsLog

    Public Enum Level
        FATAL
        [ERROR]
        INFO
        DEBUG
    End Enum

    ''' <summary>
    ''' Writes one line to the error output: time, level, source and message.
    ''' </summary>
    Public Sub addlog(ByVal message As String, ByVal level As Level, ByVal source As String)
        Console.Error.WriteLine("{0:yyyy-MM-dd HH:mm:ss} {1} [{2}] {3}", Now, level, source, message)
    End Sub

End Class
