''' <summary>
''' The plug-in's link to the server: one text message a line (LF). The client's name is the
''' first line sent after each connect.
''' </summary>
Public Class clsPSUClient

    Public Enum ClientStatus
        notReady
        connected
        disconnected
    End Enum

    Public Event onMessageReceived(ByVal message As String)
    Public Event onConnect()
    ''' <summary>Raised when an open link is lost from the server's side.</summary>
    Public Event onDisconnect()

    Private clientName As String
    Private link As TcpClient
    Private writer As IO.StreamWriter
    Private linkLock As New Object

    Public Property status As ClientStatus = ClientStatus.notReady

    Public Sub New(ByVal name As String)
        clientName = name
    End Sub

    ''' <summary>
    ''' Does nothing while connected. A failed connect leaves status disconnected and raises nothing.
    ''' </summary>
    Public Sub connect(ByVal ip As String, ByVal port As Integer)
        Dim opened As TcpClient
        SyncLock linkLock
            If status = ClientStatus.connected Then Return
            Try
                opened = New TcpClient(ip, port)
                writer = New IO.StreamWriter(opened.GetStream()) With {.AutoFlush = True, .NewLine = vbLf}
                writer.WriteLine(clientName)
            Catch ex As Exception
                status = ClientStatus.disconnected
                Return
            End Try
            link = opened
            status = ClientStatus.connected
        End SyncLock
        Dim reader As New Threading.Thread(Sub() read(opened))
        reader.IsBackground = True
        reader.Start()
        RaiseEvent onConnect()
    End Sub

    Private Sub read(ByVal opened As TcpClient)
        Try
            Dim input As New IO.StreamReader(opened.GetStream())
            Dim line As String = input.ReadLine()
            While line IsNot Nothing
                RaiseEvent onMessageReceived(line)
                line = input.ReadLine()
            End While
        Catch ex As Exception
            ' a closed or broken link ends the reading
        End Try
        SyncLock linkLock
            ' disconnect() or a newer link has taken over: nothing was lost
            If opened IsNot link OrElse status <> ClientStatus.connected Then Return
            opened.Close()
            status = ClientStatus.disconnected
        End SyncLock
        RaiseEvent onDisconnect()
    End Sub

    ''' <summary>
    ''' Sends one message; dropped while not connected.
    ''' </summary>
    Public Sub sendMessage(ByVal text As String)
        SyncLock linkLock
            If status <> ClientStatus.connected Then Return
            Try
                writer.WriteLine(text)
            Catch ex As Exception
                ' the reader notices the lost link
            End Try
        End SyncLock
    End Sub

    Public Sub disconnect()
        SyncLock linkLock
            status = ClientStatus.disconnected
            If link IsNot Nothing Then link.Close()
        End SyncLock
    End Sub

End Class
