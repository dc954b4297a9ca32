Public Module documents

    ''' <summary>
    ''' Replaces each {key} of data in text with its value.
    ''' </summary>
    Public Sub parseVars(ByVal data As Dictionary(Of String, String), ByRef text As String)
        For Each item In data
            text = text.Replace("{" & item.Key & "}", item.Value)
        Next
    End Sub

End Module
