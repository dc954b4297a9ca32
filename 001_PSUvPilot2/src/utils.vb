Imports System.Text.RegularExpressions

Module utils

    ''' <summary>
    ''' Resolves to the application base directory plus "Plugins/GalbeRiaUtils/". loadConfig creates
    ''' this folder before the first save.
    ''' </summary>
    Private pluginFolder As String = currentDir() & "GalbeRiaUtils/"
    Private cfgFile As String = pluginFolder + "config.xml"

    ''' <summary>
    ''' Because config is a structure set to Nothing, it starts with IP as Nothing and port as 0
    ''' until loadConfig or validIP fills it.
    ''' </summary>
    Public config As _config = Nothing


    Public Function currentDir() As String
        Return AppDomain.CurrentDomain.BaseDirectory & "Plugins/"
    End Function

    ''' <summary>
    ''' If the file exists, this reads the saved server settings. Otherwise it prompts until an
    ''' address is accepted, and relies on validIP having already stored the values in config before
    ''' saveConfig writes them.
    ''' </summary>
    Public Sub loadConfig()
        If System.IO.File.Exists(cfgFile) Then
            Dim xmlDoc As XDocument = XDocument.Load(cfgFile)
            ' The file must contain config/server/IP and config/server/port. If an element is
            ' missing, the chained Element calls throw.
            config.IP = xmlDoc.Element("config").Element("server").Element("IP")
            config.port = xmlDoc.Element("config").Element("server").Element("port")
        Else
            If System.IO.Directory.Exists(pluginFolder) = False Then
                System.IO.Directory.CreateDirectory(pluginFolder)
            End If

            DoIt:

            If validIP(InputBox("Enter GalbeRiaUtils Server IP address and port (XXX.XXX.XXX.XXX:YYYY) :")) = False Then
                MsgBox("Enter a valid IP address and port in format XXX.XXX.XXX.XXX:YYYY " & vbCrLf & "(i.e. 127.0.0.1:9393)", vbExclamation, "Invalid IP:port combination")
                GoTo DoIt
            Else
                saveConfig(config)
            End If

        End If

    End Sub

    Public Function validIP(ByVal address As String) As Boolean
        Dim pattern As String = "^(([0-9]|[1-9][0-9]|1[0-9]{2}|2[0-4][0-9]|25[0-4])\.){3}([0-9]|[1-9][0-9]|1[0-9]{2}|2[0-4][0-9]|25[0-4]):[0-9]{4}$"
        Try


            If IsNothing(address) = True Or address = "" Then
                config.IP = "127.0.0.1"
                config.port = "9393"
                Return True
            ElseIf Regex.IsMatch(address, pattern) Then
                ' After a match the text has exactly one colon, so index 0 is the address and
                ' index 1 is the port text, which is converted to Integer on assignment.
                config.IP = address.Split(":")(0)
                config.port = address.Split(":")(1)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Any exception is reported as False, so loadConfig prompts again.
            Return False
        End Try


    End Function

    ''' <summary>
    ''' The parameter shadows the module-level config. The file is replaced whole, and its folder
    ''' must already exist.
    ''' </summary>
    Public Sub saveConfig(ByVal config As _config)
        Dim xmlDoc As XElement
        'new Config file
        xmlDoc = <config>
                     <server>
                         <IP><%= config.IP %></IP>
                         <port><%= config.port %></port>
                     </server>
                 </config>
        System.IO.File.WriteAllText(cfgFile, xmlDoc.ToString)
    End Sub

    ''' <summary>
    ''' port is an Integer, so text such as "9393" is converted when assigned.
    ''' </summary>
    Public Structure _config
        Dim IP As String
        Dim port As Integer
    End Structure

    ''' <summary>
    ''' Holds one connection's details. Listeners to statusChanged are notified by both setConnected
    ''' and setDisconnected.
    ''' </summary>
    Public Class _connection
        Public Event statusChanged()
        Public Property isOnline As Boolean
        Public Property callsign As String
        Public Property selCalCode As String
        Public Property isObserver As Boolean
        Public Property typeCode As String

        ''' <summary>
        ''' isOnline stays False until setConnected is called.
        ''' </summary>
        Public Sub New(ByVal c As String, ByVal s As String, ByVal t As String, ByVal o As Boolean)
            callsign = c
            selCalCode = s
            typeCode = t
            isObserver = o

        End Sub

        ''' <summary>
        ''' Only isOnline changes here, and the constructor's details are kept.
        ''' </summary>
        Public Sub setConnected()
            isOnline = True
            RaiseEvent statusChanged()
        End Sub

        ''' <summary>
        ''' The fields are cleared before the event fires, so the handler reads the offline state.
        ''' </summary>
        Public Sub setDisconnected()
            callsign = Nothing
            selCalCode = Nothing
            typeCode = Nothing
            isObserver = False
            isOnline = False
            RaiseEvent statusChanged()
        End Sub

    End Class
End Module
