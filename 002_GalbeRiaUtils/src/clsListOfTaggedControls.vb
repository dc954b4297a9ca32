' Gathers, when constructed, each descendant of a parent control that has a non-empty Tag,
' searching depth-first, for retrieval through getList.
Option Compare Text

Public Class clsListOfTaggedControls
    Inherits List(Of Control)

    Private m_strclassname As String = "SYSTEM"
    Private taggedControls As New List(Of Control)

    Public Sub New(parent As Control)
        MyBase.New()
        adddata(parent)
    End Sub

    Private Sub adddata(parent As Control)
        Try

            For Each o As Control In parent.Controls
                ' A match is added before its children are searched, so parents come before their
                ' descendants in the list.
                If o.Tag <> "" Then taggedControls.Add(o)
                If o.HasChildren Then adddata(o)
            Next
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog.Level.FATAL, m_strclassname)
        End Try
    End Sub

    Public Function getList() As List(Of Control)
        Return taggedControls
    End Function

End Class
