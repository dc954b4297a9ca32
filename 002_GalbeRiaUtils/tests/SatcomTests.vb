''' <summary>
''' clsSATCOM keeps its directory in Application.StartupPath/config, and under dotnet test that is the
''' test host's folder inside the SDK: this fixture makes that config folder, and removes the
''' directory file, and the folder when it made it, once the tests are done.
''' </summary>
Public Class SatcomFolder
    Implements IDisposable

    Public ReadOnly directoryFile As String = Application.StartupPath & "/config/satcomDirectory.xml"
    Private ReadOnly made As Boolean = Not IO.Directory.Exists(Application.StartupPath & "/config")

    Public Sub New()
        IO.Directory.CreateDirectory(Application.StartupPath & "/config")
    End Sub

    ''' <summary>A clsSATCOM started without a directory file.</summary>
    Public Function fresh() As clsSATCOM
        IO.File.Delete(directoryFile)
        Return New clsSATCOM
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(directoryFile)
        If made Then IO.Directory.Delete(Application.StartupPath & "/config")
    End Sub
End Class

Public Class SatcomTests
    Implements IClassFixture(Of SatcomFolder)

    Private f As SatcomFolder

    Public Sub New(ByVal fixture As SatcomFolder)
        f = fixture
    End Sub

    Private Function ask(ByVal satcom As clsSATCOM, ByVal query As String) As String
        Return satcom.ProcessHTTPRequest(New Uri("http://localhost/satcom?" & query)).ResponseString
    End Function

    Private Function nextPacket() As String
        Dim packet As New clsMessages.dataPacket
        Assert.True(messages.dataBuffer.TryDequeue(packet))
        Return packet.GalbeRiaMessageID & " " & packet.data
    End Function

    <Fact>
    Public Sub StartWritesTheDirectoryFromTheResourceAndIsIdle()
        Dim satcom = f.fresh()
        Assert.Equal(STATUS.OK, satcom.Info.status)
        Assert.Equal("CALL: IDLE" & vbCrLf, satcom.Info.lblStatus())
        Assert.Empty(XDocument.Load(f.directoryFile).Element("directory").Elements())
    End Sub

    <Fact>
    Public Sub OffDoesNothing()
        Dim settings As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config/config.xml")
        Dim saved As String = IO.File.ReadAllText(settings)
        IO.File.WriteAllText(settings, saved.Replace("true", "false"))
        Try
            Assert.Null(f.fresh().Info.callStatus)
            Assert.False(IO.File.Exists(f.directoryFile))
        Finally
            IO.File.WriteAllText(settings, saved)
        End Try
    End Sub

    <Fact>
    Public Sub DirectoryRequestsAddRefuseListAndRemove()
        Dim satcom = f.fresh()
        Assert.Equal("OK", ask(satcom, "command=addentry&service=skype&alias=ops&skypeName=ops.desk"))
        Assert.Equal("ALIAS ALREADY EXISTS", ask(satcom, "command=addentry&service=skype&alias=ops&skypeName=other"))
        Assert.Equal("INVALID SERVICE", ask(satcom, "command=addentry&service=teamspeak&alias=crew&skypeName=crew"))
        Assert.Equal("MISSING ALIAS", ask(satcom, "command=addentry&service=skype&skypeName=crew"))
        Assert.Equal("OPS".PadLeft(20) & "ops.desk".PadLeft(20), ask(satcom, "command=directory"))
        Dim file = satcom.ProcessHTTPRequest(New Uri("http://localhost/satcom?command=directoryfile"))
        Assert.Equal("text/xml", file.ContentType)
        Assert.Contains("alias=""OPS"" skype=""ops.desk""", file.ResponseString)
        Assert.Equal("OK", ask(satcom, "command=removeentry&alias=ops"))
        Assert.Equal("", ask(satcom, "command=directory"))
        Assert.Equal("COMMAND INVALID", ask(satcom, "command=fly"))
    End Sub

    <Fact>
    Public Sub CallStatusEventsBecomePackets()
        Dim satcom = f.fresh()
        Skype.Simulate(7, TCallType.cltIncomingP2P, TCallStatus.clsRinging, "ops.desk")
        Assert.Equal("satcom.call.incoming 37", nextPacket())
        Assert.Equal("RINGING", satcom.Info.callStatus)
        ask(satcom, "command=answer&callid=7")
        Assert.Equal("satcom.call.status 27", nextPacket())
        Assert.Equal("IN PROGRESS", satcom.Info.callStatus)
        ask(satcom, "command=end&callid=7")
        Assert.Equal("satcom.call.status 07", nextPacket())
        Skype.Simulate(8, TCallType.cltIncomingP2P, TCallStatus.clsRinging, "ops.desk")
        ask(satcom, "command=reject&callid=8")
        Assert.Equal("satcom.call.incoming 38", nextPacket())
        Assert.Equal("satcom.call.status 08", nextPacket())
        Assert.Equal("IDLE", satcom.Info.callStatus)
        Skype.Simulate(9, TCallType.cltOutgoingP2P, TCallStatus.clsRouting, "ops.desk")
        Assert.Equal("satcom.call.status 19", nextPacket())
        Assert.Equal("DIALING", satcom.Info.callStatus)

        ' Mono cannot start a "skype:" URI, so a call by alias ends in CALL ERROR here
        ask(satcom, "command=addentry&service=skype&alias=ops&skypeName=ops.desk")
        Assert.Equal("", ask(satcom, "command=call&alias=OPS"))
        Assert.Equal("CALL ERROR", satcom.Info.message)
    End Sub

    <Fact>
    Public Sub ValidateHTTPRequestNamesTheFirstMissingOrEmptyValue()
        Dim request As New Uri("http://localhost/satcom?alias=ops&service=")
        Dim reply = validateHTTPRequest(request, {"alias", "service", "skypeName"}, False, True)
        Assert.Equal("false", reply("result"))
        Assert.Equal("MISSING SERVICE", reply("errorMessage"))
        Assert.Equal("ops", reply("alias"))
        Assert.Equal("MISSING SKYPENAME", validateHTTPRequest(request, {"service", "skypeName"}, True, True)("errorMessage"))
        Assert.Equal("true", validateHTTPRequest(request, {"alias", "skypeName"}, False, False)("result"))
    End Sub
End Class
