''' <summary>
''' One plug-in, started as the host starts it, linked to one TcpListener as the server: the tests
''' of this class run one after another on that link.
''' </summary>
Public Class PluginFixture
    Public ReadOnly server As New TcpListener(Net.IPAddress.Loopback, 0)
    Public ReadOnly received As New List(Of String)
    Public ReadOnly broker As New vPilotHost.Broker
    Public accepted As Integer
    Private link As TcpClient

    Public Sub New()
        server.Start()
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory & "Plugins/GalbeRiaUtils/"
        IO.Directory.CreateDirectory(folder)
        IO.File.WriteAllText(folder & "config.xml", String.Format("<config><server><IP>127.0.0.1</IP><port>{0}</port></server></config>", CType(server.LocalEndpoint, Net.IPEndPoint).Port))
        Dim accepting As New Threading.Thread(AddressOf accept) With {.IsBackground = True}
        accepting.Start()
        plugin.isClosing = False
        Call New plugin().Initialize(broker)
        arrives(received, "VPILOT")
    End Sub

    Private Sub accept()
        While True
            Dim opened As TcpClient = server.AcceptTcpClient()
            link = opened
            accepted += 1
            Dim reading As New Threading.Thread(Sub() read(opened)) With {.IsBackground = True}
            reading.Start()
        End While
    End Sub

    Private Sub read(ByVal opened As TcpClient)
        Try
            Dim input As New IO.StreamReader(opened.GetStream())
            Dim line As String = input.ReadLine()
            While line IsNot Nothing
                SyncLock received
                    received.Add(line)
                End SyncLock
                line = input.ReadLine()
            End While
        Catch ex As Exception
        End Try
    End Sub

    Public Sub send(ByVal text As String)
        Dim bytes = System.Text.Encoding.UTF8.GetBytes(text & vbLf)
        link.GetStream().Write(bytes, 0, bytes.Length)
    End Sub

    Public Sub clear()
        SyncLock received
            received.Clear()
        End SyncLock
    End Sub

    Public Sub drop()
        link.Close()
    End Sub

    ''' <summary>Waits up to five seconds for a line of list that starts with text.</summary>
    Public Shared Function arrives(ByVal list As List(Of String), ByVal text As String) As Boolean
        For i = 1 To 50
            SyncLock list
                If list.Any(Function(l) l.StartsWith(text)) Then Return True
            End SyncLock
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function
End Class

Public Class PluginTests
    Implements IClassFixture(Of PluginFixture)

    Private f As PluginFixture

    Public Sub New(ByVal fixture As PluginFixture)
        f = fixture
        f.clear()
    End Sub

    <Fact>
    Public Sub StartReadsConfigConnectsAndPulses()
        Assert.True(PluginFixture.arrives(f.broker.Calls, "debug: Initializing plugin..."))
        Assert.True(PluginFixture.arrives(f.received, "PULSE"))
    End Sub

    <Fact>
    Public Sub ServerCommandsReachTheHost()
        f.send("metar|EDDF")
        Assert.True(PluginFixture.arrives(f.broker.Calls, "RequestMetar EDDF"))
        f.send("connect|DLH123|ABCD")
        Assert.True(PluginFixture.arrives(f.broker.Calls, "RequestConnect DLH123 B738 ABCD"))
        Assert.True(PluginFixture.arrives(f.received, "DATA|CONNECTIONSTATUS|"))
        f.send("setc|0")
        Assert.True(PluginFixture.arrives(f.broker.Calls, "SetModeC False"))
        f.send("filefpl|DLH123|EDDF")
        Assert.True(PluginFixture.arrives(f.received, "LOG|Error: "))
    End Sub

    <Fact>
    Public Sub HostEventsReachTheServer()
        f.broker.Raise("metar|EDDF 161820Z 05/01")
        Assert.True(PluginFixture.arrives(f.received, "DATA|METAR|EDDF+161820Z+05%2f01"))
        f.broker.Raise("radiomsg|12250,12800|DLH123|hello")
        Assert.True(PluginFixture.arrives(f.received, "DATA|RADIOMSG|12250,12800|DLH123|hello"))
        f.broker.Raise("connected|DLH123|B738|ABCD|0")
        Assert.True(PluginFixture.arrives(f.received, "DATA|CONNECTIONSTATUS|1|DLH123|ABCD|B738|0"))
        Assert.True(PluginFixture.arrives(f.received, "DATA|NETWORKCONNECTED"))
    End Sub

    <Fact>
    Public Sub LinkComesBackAfterADropAndStaysClosedAfterSessionEnd()
        Dim before As Integer = f.accepted
        f.drop()
        Assert.True(PluginFixture.arrives(f.received, "VPILOT"))
        Assert.Equal(before + 1, f.accepted)

        f.broker.Raise("sessionend")
        Assert.True(PluginFixture.arrives(f.received, "DATA|SESSIONEND"))
        Threading.Thread.Sleep(2500)
        Assert.Equal(before + 1, f.accepted)
        Assert.Equal("DATA|SESSIONEND", f.received.Last())

        ' the other tests go on with a new link
        f.clear()
        plugin.isClosing = False
        Assert.True(PluginFixture.arrives(f.received, "VPILOT"))
    End Sub

    <Fact>
    Public Sub ValidIPTakesEmptyGoodAndRefusesBad()
        Dim saved = config
        Try
            Assert.True(validIP(""))
            Assert.Equal("127.0.0.1:9393", config.IP & ":" & config.port)
            Assert.True(validIP("10.1.2.3:8080"))
            Assert.Equal("10.1.2.3:8080", config.IP & ":" & config.port)
            Assert.False(validIP("10.1.2.3"))
        Finally
            config = saved
        End Try
    End Sub
End Class
