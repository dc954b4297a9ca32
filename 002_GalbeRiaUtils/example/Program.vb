''' <summary>
''' Runs the library's parts from a shell:
'''   satcom STEP...            SATCOM requests on one clsSATCOM; a STEP is a request URL, or
'''                             ring:ID:PARTNER to ring a call in through the Skype stand-in
'''   pdf TEMPLATE key=value... a PDF from an XML template
'''   print FILE SERVER QUEUE   a file sent through lpr
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        Select Case args(0)
            Case "satcom"
                Dim satcom As New clsSATCOM
                Console.WriteLine(satcom.Info.lblStatus())
                For Each stepText As String In args.Skip(1)
                    If stepText.StartsWith("ring:") Then
                        Dim parts() As String = stepText.Split(":"c)
                        SKYPE4COMLib.Skype.Simulate(parts(1), SKYPE4COMLib.TCallType.cltIncomingP2P, SKYPE4COMLib.TCallStatus.clsRinging, parts(2))
                    Else
                        Console.WriteLine(satcom.ProcessHTTPRequest(New Uri(stepText)).ResponseString)
                    End If
                    Dim packet As New clsMessages.dataPacket
                    While messages.dataBuffer.TryDequeue(packet)
                        Console.WriteLine("packet {0} {1}", packet.GalbeRiaMessageID, packet.data)
                    End While
                    Console.WriteLine(satcom.Info.lblStatus())
                Next
            Case "pdf"
                Dim data = args.Skip(2).ToDictionary(Function(a) a.Split("="c)(0), Function(a) a.Split("="c)(1))
                Dim template As XDocument = XDocument.Load(args(1))
                ' the template's path, where its images are and the PDF goes, is taken from the template's folder
                template.Root.@path = IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(args(1))), template.Root.@path)
                Return If(New PdfGenerator().fromTemplate(template, data), 0, 1)
            Case "print"
                Return If(printer.SendToPrinter(args(1), args(2), args(3)), 0, 1)
        End Select
        Return 0
    End Function

End Module
