''' <summary>
''' Settings from config/config.xml beside the program; a dotted key is the element path below the
''' root, e.g. ACARS.SATCOMEnabled is config/ACARS/SATCOMEnabled.
''' </summary>
Public Module config

    Public Function getValue(ByVal key As String) As String
        Dim node As XElement = XDocument.Load(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config/config.xml")).Root
        For Each name As String In key.Split("."c)
            node = node.Element(name)
        Next
        Return node.Value
    End Function

End Module
