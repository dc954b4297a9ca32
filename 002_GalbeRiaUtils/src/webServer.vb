''' <summary>
''' The answer to an HTTP request. The web server that sends it is not part of this library.
''' </summary>
Public Class webServer

    Public Class httpResponse
        Public ResponseString As String
        Public ContentType As String
    End Class

End Class
