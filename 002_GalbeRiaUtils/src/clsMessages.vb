Public Class clsMessages

    Public Structure dataPacket
        Public data As String
        Public GalbeRiaMessageID As String
    End Structure

    ''' <summary>
    ''' Packets wait here, oldest first, until a reader takes them.
    ''' </summary>
    Public ReadOnly dataBuffer As New Concurrent.ConcurrentQueue(Of dataPacket)

    Public Sub send2DataBuffer(ByVal packet As dataPacket)
        dataBuffer.Enqueue(packet)
    End Sub

End Class
