''' <summary>
''' PDFs are written to a folder of their own, and lpr is the stand-in from stubs/lpr, put first on
''' PATH, that records each job in that folder's jobs.txt.
''' </summary>
Public Class PdfAndPrintTests
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "galberia-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly path As String = Environment.GetEnvironmentVariable("PATH")

    Public Sub New()
        IO.Directory.CreateDirectory(folder)
        IO.File.Copy(AppDomain.CurrentDomain.BaseDirectory & "/../../../../example/template/logo.png", folder & "/logo.png")
        Environment.SetEnvironmentVariable("LPR_SPOOL", folder & "/spool")
        Environment.SetEnvironmentVariable("PATH", IO.Path.GetFullPath(AppDomain.CurrentDomain.BaseDirectory & "/../../../../../stubs/lpr") & ":" & path)
    End Sub

    Private Function page(ByVal file As String) As String
        Return Text.Encoding.ASCII.GetString(New PdfReader(folder & "/" & file).GetPageContent(1))
    End Function

    Private Function printed() As String
        For i = 1 To 50
            If IO.File.Exists(folder & "/spool/jobs.txt") Then Return IO.File.ReadAllText(folder & "/spool/jobs.txt")
            Threading.Thread.Sleep(100)
        Next
        Return ""
    End Function

    <Fact>
    Public Sub FromTemplateWritesTheFilledPageAndPrintsItThroughLpr()
        Dim template = <document path=<%= folder %>>
                           <file name="ticket-{flight}"/>
                           <template width="148" height="105">
                               <image src="logo.png" x="20" y="230"/>
                               <text font="Helvetica" size="18" color="blue" x="100" y="240">Flight {flight}</text>
                           </template>
                           <fonts><font name="Helvetica" location="/no/such/font.ttf"/></fonts>
                           <colors><color name="blue" rgb="30,90,200"/></colors>
                           <printer mode="lpr" ip="printhost" queue="tickets"/>
                       </document>
        Assert.True(New PdfGenerator().fromTemplate(New XDocument(template), New Dictionary(Of String, String) From {{"flight", "DLH123"}}))

        Dim reader As New PdfReader(folder & "/ticket-DLH123.pdf")
        Assert.Equal(420, reader.GetPageSize(1).Width)
        Assert.Equal(298, reader.GetPageSize(1).Height)
        Assert.Contains("(Flight DLH123)Tj", page("ticket-DLH123.pdf"))
        Assert.Contains(" Do", page("ticket-DLH123.pdf"))
        Assert.Equal("printhost tickets ticket-DLH123.pdf" & vbLf, printed())
    End Sub

    <Fact>
    Public Sub FromTemplateSkipsAnUndefinedFontAndKeepsThePdfWithoutAPrinter()
        Dim template = <document path=<%= folder %>>
                           <file name="notes"/>
                           <template width="100" height="100">
                               <text font="serif" size="12" x="10" y="50">lost</text>
                               <text font="Helvetica" size="12" color="red" x="10" y="20">kept</text>
                           </template>
                           <fonts><font name="Helvetica" location="/no/such/font.ttf"/></fonts>
                           <colors><color name="red" rgb="300,0,0"/></colors>
                       </document>
        Assert.False(New PdfGenerator().fromTemplate(New XDocument(template), New Dictionary(Of String, String)))

        Assert.Contains("(kept)Tj", page("notes.pdf"))
        Assert.DoesNotContain("lost", page("notes.pdf"))
    End Sub

    <Fact>
    Public Sub FromTemplateReleasesTheFileWhenAnElementIsBroken()
        Dim template = <document path=<%= folder %>>
                           <file name="draft"/>
                           <template width="100" height="100">
                               <text font="Helvetica" size="12" y="20">no x</text>
                           </template>
                           <fonts><font name="Helvetica" location="/no/such/font.ttf"/></fonts>
                           <colors/>
                       </document>
        Assert.False(New PdfGenerator().fromTemplate(New XDocument(template), New Dictionary(Of String, String)))

        template.<template>.<text>.@x = "10"
        template.Add(<printer mode="driver"/>)
        Assert.True(New PdfGenerator().fromTemplate(New XDocument(template), New Dictionary(Of String, String)))
    End Sub

    <Fact>
    Public Sub SendToPrinterStartsLprAndFailsWithoutIt()
        IO.File.WriteAllText(folder & "/letter.txt", "hello")
        Assert.True(printer.SendToPrinter(folder & "/letter.txt", "printhost", "letters"))
        Assert.Equal("printhost letters letter.txt" & vbLf, printed())
        Assert.Equal("hello", IO.File.ReadAllText(folder & "/spool/letter.txt"))

        Environment.SetEnvironmentVariable("PATH", "")
        Try
            Assert.False(printer.SendToPrinter(folder & "/letter.txt", "printhost", "letters"))
        Finally
            Environment.SetEnvironmentVariable("PATH", path)
        End Try
    End Sub
End Class
