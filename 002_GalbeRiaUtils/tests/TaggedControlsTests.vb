Public Class TaggedControlsTests
    <Fact>
    Public Sub GetListFindsEveryNestedControlWithATag()
        Using form As New Form
            Dim panel As New Panel With {.Tag = "panel"}
            Dim callsign As New TextBox With {.Tag = "callsign"}
            panel.Controls.Add(callsign)
            panel.Controls.Add(New Label)
            form.Controls.Add(panel)
            form.Controls.Add(New Button With {.Tag = ""})
            Assert.Equal(New Control() {panel, callsign}, New clsListOfTaggedControls(form).getList())
        End Using
    End Sub
End Class
