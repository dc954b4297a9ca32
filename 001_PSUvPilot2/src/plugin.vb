' The plugin connects vPilot to a server reached through clsPSUClient, carrying traffic both ways
' as pipe-separated text lines. Incoming commands are dispatched to the vPilot broker, and broker
' events are formatted into "DATA|..." lines sent back over the same client. Initialize stores the
' broker, loads the config, starts a background heartbeat and opens the client connection. The
' heartbeat sends PULSE every second while connected and reconnects otherwise. A _connection
' object holds the network session details so status can be reported on request or on change, and
' the shared isClosing flag, set when the session ends, stops the heartbeat.
Imports System.Threading
Imports Metacraft.Vatsim.Vpilot.Plugins
Imports Metacraft.Vatsim.Vpilot.Plugins.Events
Imports System.Web

Public Class plugin
    Implements IPlugin

    ''' <summary>
    ''' WithEvents lets the Handles clauses below subscribe to broker events; nothing is received
    ''' until Initialize assigns the broker.
    ''' </summary>
    Private WithEvents instance As IBroker

    Private WithEvents client As New clsPSUClient("VPILOT")

    ' network status (galberia utils)
    Private WithEvents connection As _connection = New _connection(Nothing, Nothing, Nothing, False)

    ' heartbeat thread to keep PSU.Server running
    Private heartBeat As Thread

    ''' <summary>
    ''' Shared, so every instance of the class sees the same flag; nothing here ever resets it to
    ''' False.
    ''' </summary>
    Public Shared isClosing As Boolean = False

    Public ReadOnly Property Name As String Implements Metacraft.Vatsim.Vpilot.Plugins.IPlugin.Name
        Get
            ' Displayed name in vPilot
            Return "GalbeRiaUtils"
        End Get
    End Property


    ' Initializes the plugin. Fired once automatically by vPilot
    ' after loading all plugins in the 'Plugins' folder.
    Public Sub Initialize(broker As IBroker) Implements Metacraft.Vatsim.Vpilot.Plugins.IPlugin.Initialize
        ' Must be assigned first, because debug and every broker call go through instance.
        instance = broker

        instance.PostDebugMessage("Initializing plugin...")

        'user configs
        Call loadConfig()

        ' Start heartbeat thread
        heartBeat = New Thread(New ThreadStart(AddressOf Me.beat))
        ' A background thread does not keep the process alive, which matters because its loop
        ' never ends on its own.
        heartBeat.IsBackground = True
        heartBeat.Start()

        ' Conect client
        client.connect(config.IP, config.port)

    End Sub

    ' Heartbeat
    Private Sub beat()
        ' Never exits; once isClosing is True it keeps sleeping without sending or reconnecting.
        While True
            If isClosing = False Then
                Select Case client.status
                    Case clsPSUClient.ClientStatus.connected
                        client.sendMessage("PULSE")
                    Case clsPSUClient.ClientStatus.notReady, clsPSUClient.ClientStatus.disconnected
                        ' The client_onDisconnect handler also reconnects, so a drop can trigger
                        ' attempts from both places.
                        client.connect(config.IP, config.port)
                End Select
            End If
            ' Sets the one-second interval for both pulses and reconnect attempts.
            Thread.Sleep(1000)
        End While

    End Sub

    ' Client did receive a message -> deal with incoming commands
    Private Sub client_onMessageReceived(ByVal message As String) Handles client.onMessageReceived
        Try
            debug(">raw: " & message)
            ' For example "metar|EGLL" gives args(0) "metar" and args(1) "EGLL"; the command word
            ' is matched in any case because of ToLower.
            Dim args As String() = message.Split("|")
            ' Commands without a separator are dropped, even those that use no argument, so a
            ' sender must write "disconnect|" rather than "disconnect".
            If args.Count < 2 Then Return
            Select Case args(0).ToLower
                Case "metar"
                    instance.RequestMetar(args(1))
                Case "atis"
                    instance.RequestAtis(args(1))
                Case "filefpl"
                    ' Needs 16 fields, indices 0 to 15; fields 8 and 15 become 1 only for "true"
                    ' in any case, otherwise 0. Fewer fields throw, and the Catch below reports
                    ' the error.
                    instance.FileFlightPlan(args(1), args(2), args(3), args(4), args(5), args(6), args(7), If(args(8).ToLower = "true", 1, 0), args(9), args(10), args(11), args(12), args(13), args(14), If(args(15).ToLower = "true", 1, 0))
                Case "requestfpl"
                    instance.RequestFlightPlan()
                Case "radiomsg"
                    instance.SendRadioMessage(args(1))
                Case "privatemsg"
                    instance.SendPrivateMessage(args(1), args(2))
                Case "connect"
                    ' The aircraft type is fixed to B738; args(2) fills the third parameter.
                    instance.RequestConnect(args(1), "B738", args(2))
                    ' Reports the state _connection holds at this moment; the later
                    ' NetworkConnected or NetworkDisconnected event updates that state.
                    sendConnectionStatus()
                Case "disconnect"
                    instance.RequestDisconnect()
                    sendConnectionStatus()
                Case "queryconnection"
                    sendConnectionStatus()
                Case "setc"
                    ' Only "0" turns mode C off; any other value turns it on.
                    instance.SetModeC(If(args(1) = "0", 0, 1))
                Case "ident"
                    instance.SquawkIdent()
            End Select
        Catch ex As Exception
            ' Errors go back to the server as a LOG line instead of escaping the event handler.
            sendLog("Error: " & ex.ToString)
        End Try
    End Sub

#Region "triggerd Events"

    ''' <summary>
    ''' Also runs on connection.statusChanged, so the server hears about changes without asking.
    ''' </summary>
    Private Sub sendConnectionStatus() Handles connection.statusChanged
        Dim msg As String = ""
        With connection
            If .isOnline Then
                msg = String.Format("DATA|CONNECTIONSTATUS|{0}|{1}|{2}|{3}|{4}", "1", .callsign, .selCalCode, .typeCode, If(.isObserver = True, "1", "0"))
            Else
                ' The offline line keeps the same field count with empty fields:
                ' "DATA|CONNECTIONSTATUS|0||||".
                msg = String.Format("DATA|CONNECTIONSTATUS|{0}||||", "0")
            End If
        End With
        client.sendMessage(msg)
        debug("<sendConnectionStatus: " & msg)
    End Sub

    Private Sub client_onDisconnect() Handles client.onDisconnect
        client.connect(config.IP, config.port)
    End Sub

    ''' <summary>
    ''' A single handler serves both onConnect and onDisconnect, logging the client's status after
    ''' either.
    ''' </summary>
    Private Sub client_statusChange() Handles client.onConnect, client.onDisconnect
        debug("PSU.Client status: " & client.status.ToString)
    End Sub

    ' Fired by the client after a successful ATIS request
    Private Sub HandleAtis(sender As Object, args As AtisReceivedEventArgs) Handles instance.AtisReceived
        ' ATIS lines are joined with line feeds into one field, without the URL-encoding used for
        ' message text.
        Dim msg As String = String.Format("DATA|ATIS|{0}|{1}", args.From, String.Join(vbLf, args.Lines.ToArray()))
        client.sendMessage(msg)
        debug("<HandleAtis: " & msg)
    End Sub

    ' Fired when a random broadcast message is received
    Public Sub HandleBroadcastMessage(sender As Object, args As BroadcastMessageReceivedEventArgs) Handles instance.BroadcastMessageReceived
        ' URL-encoding keeps any "|" or line break in the message text from splitting the packet
        ' into extra fields.
        Dim msg As String = String.Format("DATA|BROADCASTMSG|{0}|{1}", args.From, HttpUtility.UrlEncode(args.Message))
        client.sendMessage(msg)
        debug("<HandleBroadcastMessage: " & msg)
    End Sub

    ' Fired by the client after a successful METAR request
    Public Sub HandleMetar(sender As Object, args As MetarReceivedEventArgs) Handles instance.MetarReceived
        Dim msg As String = String.Format("DATA|METAR|{0}", HttpUtility.UrlEncode(args.Metar))
        client.sendMessage(msg)
        debug("<HandleMetar: " & msg)
    End Sub

    ' Fired when the the client successfully connects
    Public Sub HandleNetworkConnected(sender As Object, args As NetworkConnectedEventArgs) Handles instance.NetworkConnected
        ' A fresh _connection is created for each connect, so the previous object's events no
        ' longer reach this class.
        connection = New _connection(args.Callsign, args.SelcalCode, args.TypeCode, args.ObserverMode)
        connection.setConnected()

        Dim msg As String = "DATA|NETWORKCONNECTED"
        client.sendMessage(msg)
        debug("<HandleNetworkConnected: " & msg)
        'the PSU.Connection object handles the msg '

    End Sub

    ' Fired when the client disconnects for any reaso (manually disconnecting, connection lost...)
    Public Sub HandleNetworkDisconnected() Handles instance.NetworkDisconnected
        ' Only the online state changes here; the stored callsign and other details remain.
        connection.setDisconnected()

        Dim msg As String = "DATA|NETWORKDISCONNECTED"
        client.sendMessage(msg)
        debug("<HandleNetworkDisconnected: " & msg)
        'the PSU.Connection object handles the msg '


    End Sub

    ' Fired when a private message is received
    Public Sub HandlePrivateMessage(sender As Object, args As PrivateMessageReceivedEventArgs) Handles instance.PrivateMessageReceived
        Dim msg As String = String.Format("DATA|PRIVATEMSG|{0}|{1}", args.From, HttpUtility.UrlEncode(args.Message))
        client.sendMessage(msg)
        debug("<HandlePrivateMessage: " & msg)
        debug("datapacket sent to PSU.Server: " + msg)
    End Sub

    ' Fired when a radio message is received by a subscribed frequency
    Public Sub HandleRadioMessage(sender As Object, args As RadioMessageReceivedEventArgs) Handles instance.RadioMessageReceived
        Dim fqList As New List(Of String)

        ' Each frequency is converted to text and joined with commas, so 122800 and 121500 become
        ' "122800,121500".
        For Each fq As Integer In args.Frequencies
            fqList.Add(fq)
        Next
        Dim msg As String = String.Format("DATA|RADIOMSG|{0}|{1}|{2}", String.Join(",", fqList.ToArray), args.From, HttpUtility.UrlEncode(args.Message))
        client.sendMessage(msg)
        debug("<HandleRadioMessage: " & msg)
        debug("datapacket sent to PSU.Server: " + msg)
    End Sub

    Public Sub HandleFlightPlan(sender As Object, args As FlightPlanReceivedEventArgs) Handles instance.FlightPlanReceived
        ' Only Remarks has "|" replaced by "-" to keep it one field; the other thirteen values are
        ' inserted as they come.
        Dim msg As String = String.Format("DATA|FPL|{0}|{1}|{2}|{3}|{4}|{5}|{6}|{7}|{8}|{9}|{10}|{11}|{12}|{13}", args.Callsign, args.DepartureAirport, args.DestinationAirport,
                                          args.CruiseAltitude, args.CruiseSpeed, args.Route, args.Remarks.Replace("|", "-"), args.Equipment, args.DepartureTime,
                                          args.EnrouteHours, args.EnrouteMinutes, args.FuelHours, args.FuelMinutes, args.IsVfr)
        client.sendMessage(msg)
        debug("datapacket sent to PSU.Server: " + msg)
    End Sub

    Public Sub HandleNoFlightPlanError() Handles instance.NoFlightPlanError
        sendLog("No Flight Found")
    End Sub

    ' Fired when a controller is added to the CTR subscription list
    Public Sub HandleControllerAdded(sender As Object, args As ControllerAddedEventArgs) Handles instance.ControllerAdded
        Dim msg As String = String.Format("DATA|ADDCTRL|{0}|{1}|{2}|{3}", args.Callsign, args.Frequency, args.Latitude, args.Longitude)
        client.sendMessage(msg)
        debug("datapacket sent to PSU.Server: " + msg)
    End Sub

    ' Fired when a controller is deleted from the CTR subscription list
    Public Sub HandleControllerDeleted(sender As Object, args As ControllerDeletedEventArgs) Handles instance.ControllerDeleted
        Dim msg As String = String.Format("DATA|DELCTRL|{0}", args.Callsign)
        client.sendMessage(msg)
        debug("datapacket sent to PSU.Server: " + msg)

    End Sub

    ' Fired each time a controller changes frequecy without logging off first
    Public Sub HandleControllerFrequencyChanged(sender As Object, args As ControllerFrequencyChangedEventArgs) Handles instance.ControllerFrequencyChanged
        Dim msg As String = String.Format("DATA|UPDCTRLFRQ|{0}|{1}", args.Callsign, args.NewFrequency)
        client.sendMessage(msg)
        debug("datapacket sent to PSU.Server: " + msg)

    End Sub

    ' Fired each time a controller changes location without logging off first
    Public Sub HandleControllerLocationChanged(sender As Object, args As ControllerLocationChangedEventArgs) Handles instance.ControllerLocationChanged
        Dim msg As String = String.Format("DATA|UPDCTRLPOS|{0}|{1}|{2}", args.Callsign, args.NewLatitude, args.NewLongitude)
        client.sendMessage(msg)
        debug("datapacket sent to PSU.Server: " + msg)

    End Sub

    Private Sub IPlugin_HandleSelcalAlert(sender As Object, args As Events.SelcalAlertReceivedEventArgs) Handles instance.SelcalAlertReceived
        ' Only the first frequency in the alert is forwarded.
        Dim msg As String = String.Format("DATA|SELCAL|{0}|{1}", args.From, args.Frequencies(0))
        client.sendMessage(msg)
        debug("datapacket sent to PSU.Server: " + msg)
    End Sub


    ' Plugin receives this once before being disposed
    Public Sub HandleSessionEnded() Handles instance.SessionEnded
        Try
            ' Set first so the heartbeat stops pulsing and reconnecting before the client is
            ' disconnected.
            isClosing = True
            Dim message As String = ""
            message = "DATA|SESSIONEND"

            client.sendMessage(message)
            ' The half-second pause gives the SESSIONEND line time to be sent before the
            ' connection closes.
            Thread.Sleep(500)
            client.disconnect()
        Catch ex As Exception

        End Try
    End Sub
#End Region

    Sub sendLog(ByVal logMsg As String)
        ' The LOG prefix marks these lines apart from DATA packets on the same connection.
        Dim msg As String = String.Format("LOG|{0}", logMsg)
        client.sendMessage(msg)

    End Sub

    Private Sub debug(msg)
        ' Relies on instance having been assigned in Initialize.
        instance.PostDebugMessage(msg)
    End Sub

End Class
