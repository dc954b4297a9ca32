''' <summary>
''' System-wide pieces that the library's classes reach by name: the logger, the message data
''' buffer, the status values and the checks on files and HTTP requests.
''' </summary>
Public Module mySYS

    Public log As New clsLog
    Public messages As New clsMessages

    Public Enum STATUS
        OK
        WARN
        FAIL
    End Enum

    Public Function fileExists(ByVal path As String) As Boolean
        Return IO.File.Exists(path)
    End Function

    ''' <summary>
    ''' Reads the named query values of a request. "result" is "false" and "errorMessage" names the
    ''' first value that is missing (when required) or empty (unless allowEmpty).
    ''' </summary>
    Public Function validateHTTPRequest(ByVal request As Uri, ByVal names() As String, ByVal allowEmpty As Boolean, ByVal required As Boolean) As Dictionary(Of String, String)
        Dim query = System.Web.HttpUtility.ParseQueryString(request.Query)
        Dim reply As New Dictionary(Of String, String) From {{"result", "true"}, {"errorMessage", ""}}
        For Each name As String In names
            Dim value As String = query.Get(name)
            reply(name) = value
            If If(value Is Nothing, required, value = "" AndAlso Not allowEmpty) Then
                reply("result") = "false"
                reply("errorMessage") = "MISSING " & name.ToUpper
                Exit For
            End If
        Next
        Return reply
    End Function

End Module
