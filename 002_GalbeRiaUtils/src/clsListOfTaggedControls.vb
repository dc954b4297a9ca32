Option Compare Text

Public Class clsListOfTaggedControls
    Inherits List(Of Control)

    Private lr As String = "SYSTEM"
    Private ls As New List(Of Control)

    Public Sub New(parent As Control)
        MyBase.New()
        adddata(parent)
    End Sub

    Private Sub adddata(b As Control)
        Try

            For Each o As Control In b.Controls
                ' A Nothing tag equals "" here, so only controls with non-empty tags are kept.
                If o.Tag <> "" Then ls.Add(o)
                If o.HasChildren Then adddata(o)
            Next
        Catch ex As Exception
            ' Controls gathered before a failure stay in the list.
            mySYS.log.addlog(ex.ToString, clsLog.Level.FATAL, lr)
        End Try
    End Sub

    Public Function getList() As List(Of Control)
        Return ls
    End Function

End Class
