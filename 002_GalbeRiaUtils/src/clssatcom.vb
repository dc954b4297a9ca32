Option Compare Text

Imports SKYPE4COMLib

Public Class clsSATCOM
    ''' <summary>
    ''' Tag passed to every log.addlog call in this class, including the one inside _INFO.lblStatus,
    ''' so all entries from this module share one source name.
    ''' </summary>
    Shared MODULE_NAME As String = "SATCOM"

    Private Enum SERVICE_TYPES
        TEAMSPEAK = 1
        SKYPE = 0
    End Enum

    Private Enum REGISTER_TYPE
        SKYPE = 0
        TEAMSPEAK = 1
    End Enum

    ''' <summary>
    ''' One directory record, keyed in satcomDirectory by its alias. The constructor fills only
    ''' alias, service, skypeName and channelName, so the four phone fields keep their default
    ''' Nothing. SKYPE records get channelName "" and TEAMSPEAK records get skypeName "".
    ''' </summary>
    Private Structure SATCOM_DIR_ENTRY
        Dim sAlias As String
        Dim eService As SERVICE_TYPES
        Dim skypeName As String
        Dim phone1Number As String
        Dim phone2Number As String
        Dim phone3Number As String
        Dim phone4Number As String
        Dim channelName As String

        Sub New(ByVal Name As String, ByVal eService As SERVICE_TYPES, Optional ByVal sSkypeName As String = "", Optional ByVal sChannelName As String = "")
            Me.sAlias = Name
            Me.eService = eService
            Me.skypeName = sSkypeName
            Me.channelName = sChannelName
        End Sub
    End Structure

    ''' <summary>
    ''' Status block read by other code through the public Info field. Status and message are set by
    ''' the constructor, readDirectoryFile and makeSkypeCall; callStatus is set to IDLE in New and
    ''' then only by processCallStatusEvent.
    ''' </summary>
    Structure _INFO
        Dim status As STATUS
        Dim message As String
        Dim callStatus As Object

        ''' <summary>
        ''' Builds a two-line label, for example callStatus "RINGING" and message "" give "CALL:
        ''' RINGING" followed by a CRLF and nothing else.
        ''' </summary>
        Public Function lblStatus() As String
            Dim sTmp As String
            Try

                sTmp = ""
                sTmp &= "CALL: " & callStatus & vbCrLf
                sTmp &= message
                Return sTmp
            Catch ex As Exception
                log.addlog(ex.ToString, clsLog.Level.FATAL, MODULE_NAME)
                Return "ERROR"
            End Try

        End Function
    End Structure
    ''' <summary>
    ''' Created only in the enabled branch of New, with a case-insensitive comparer, so "ops" and
    ''' "OPS" are the same key.
    ''' </summary>
    Dim satcomDirectory As Dictionary(Of String, SATCOM_DIR_ENTRY)
    ''' <summary>
    ''' WithEvents routes the client's CallStatus events to processCallStatusEvent.
    ''' </summary>
    Dim WithEvents skype As Skype
    Dim directoryFile As String = Application.StartupPath & "/config/satcomDirectory.xml"
    Public Info As _INFO
    ''' <summary>
    ''' Setup runs only when config key ACARS.SATCOMEnabled converts to True; any exception in the
    ''' enabled branch leaves Info at FAIL/"SYSTEM ERROR".
    ''' </summary>
    Sub New()
        Try
            If CBool(config.getValue("ACARS.SATCOMEnabled")) Then
                log.addlog("Loading SATCOM module...", clsLog.Level.INFO, MODULE_NAME)
                ' The dictionary must exist before readDirectoryFile, because that method calls
                ' Clear and fills it.
                satcomDirectory = New Dictionary(Of String, SATCOM_DIR_ENTRY)(StringComparer.OrdinalIgnoreCase)

                readDirectoryFile()
                skype = New Skype
                ' The client is started only when not already running, then minimized in both
                ' cases.
                If skype.Client.IsRunning = False Then
                    log.addlog("Skype not running... starting skype client", clsLog.Level.DEBUG, MODULE_NAME)
                    skype.Client.Start()
                End If
                skype.Client.Minimize()
                log.addlog(String.Format("SKYPE API Version: {0}", skype.ApiWrapperVersion), clsLog.Level.DEBUG, MODULE_NAME)
                Info.status = STATUS.OK
                Info.callStatus = "IDLE"
            Else
                Me.Finalize()
            End If
        Catch ex As Exception
            Info.status = STATUS.FAIL
            Info.message = "SYSTEM ERROR"
            log.addlog(ex.ToString, clsLog.Level.FATAL, MODULE_NAME)
        End Try

    End Sub

    Private Function readDirectoryFile() As Boolean
        Try

            log.addlog("Loading SATCOM directory...", clsLog.Level.DEBUG, MODULE_NAME)
            If fileExists(directoryFile) Then
                Dim xmlRaw = IO.File.ReadAllText(directoryFile)
                ' Clear runs before parsing, so malformed XML leaves the dictionary empty rather
                ' than holding the previous entries.
                satcomDirectory.Clear()
                Dim LSdirectory As List(Of XElement) = (XDocument.Parse(xmlRaw).Element("directory").Elements).ToList
                For Each entry In LSdirectory
                    ' A child with no service attribute makes .Value throw, which ends the whole
                    ' load in the Catch with DIRECTORY ERROR.
                    Dim sService As String = entry.Attribute("service").Value
                    ' Because of Option Compare Text, "skype" or "Skype" also match these cases;
                    ' any other service value is skipped without a record.
                    Select Case sService
                        Case "SKYPE"
                            ' Assignment through the indexer means a repeated alias, in any letter
                            ' case, replaces the earlier record instead of throwing.
                            satcomDirectory(entry.Attribute("alias")) = New SATCOM_DIR_ENTRY(entry.Attribute("alias"), SERVICE_TYPES.SKYPE, entry.Attribute("skype"))
                        Case "TEAMSPEAK"
                            satcomDirectory(entry.Attribute("alias")) = New SATCOM_DIR_ENTRY(entry.Attribute("alias"), SERVICE_TYPES.TEAMSPEAK, "", entry.Attribute("channel"))
                    End Select
                Next
                log.addlog(String.Format("SATCOM entries: {0}", satcomDirectory.Count), clsLog.Level.DEBUG, MODULE_NAME)

                Return True
            Else
                log.addlog("SATCOM directory not found. Creating empty file.", clsLog.Level.ERROR, MODULE_NAME)
                ' The default directory content is written but not parsed, so after a first run
                ' the in-memory directory stays empty until the next reload.
                IO.File.WriteAllText(directoryFile, My.Resources.satcomDirectory)

                Return True
            End If
        Catch ex As Exception
            log.addlog("Unable to load SATCOM Directory!" & vbCrLf & ex.ToString, clsLog.Level.FATAL, MODULE_NAME)
            Info.status = STATUS.FAIL
            Info.message = "DIRECTORY ERROR"
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reloads the file first so the listing matches what is on disk. Each record becomes two
    ''' right-aligned 20-character columns with no separator between records. For example, alias
    ''' "OPS" becomes 17 spaces plus "OPS". PadLeft never truncates, so longer values widen their
    ''' column.
    ''' </summary>
    Private Function getDirectoryLines() As String
        Try
            readDirectoryFile()
            Dim sReply As String = ""
            For Each row In satcomDirectory
                Select Case row.Value.eService
                    Case SERVICE_TYPES.SKYPE
                        sReply &= row.Key.PadLeft(20, " ")
                        sReply &= row.Value.skypeName.PadLeft(20, " ")
                    Case SERVICE_TYPES.TEAMSPEAK
                        sReply &= row.Key.PadLeft(20, " ")
                        sReply &= row.Value.channelName.PadLeft(20, " ")
                End Select

            Next
            Return sReply
        Catch ex As Exception
            log.addlog("Unable to get SATCOM Directory!" & vbCrLf & ex.ToString, clsLog.Level.FATAL, MODULE_NAME)
            Return ""
        End Try


    End Function

    ''' <summary>
    ''' An alias that is not in the directory makes the dictionary lookup throw, which sets
    ''' WARN/"CALL ERROR".
    ''' </summary>
    Private Sub makeSkypeCall(ByVal alias_name As String)
        Try
            log.addlog(String.Format("Making skype call to {0}", alias_name), clsLog.Level.DEBUG, MODULE_NAME)
            Select Case satcomDirectory(alias_name).eService
                Case SERVICE_TYPES.SKYPE
                    ' The call is placed by handing a skype: URI to the shell rather than through
                    ' the COM object. A TEAMSPEAK entry skips this line and still reaches the
                    ' attach and OK below.
                    System.Diagnostics.Process.Start("skype:" & satcomDirectory(alias_name).skypeName & "?call")
            End Select
            skype.Attach(skype.Protocol, True)
            Info.status = STATUS.OK
            Info.message = ""
        Catch ex As Exception
            log.addlog(ex.ToString, clsLog.Level.FATAL, MODULE_NAME)
            Info.status = STATUS.WARN
            Info.message = "CALL ERROR"
        End Try

    End Sub

    ''' <summary>
    ''' Turns each status change into a packet whose data is a one-digit state code followed by the
    ''' call Id: 0 ended, 1 dialing, 2 in progress, 3 incoming ringing. For example, incoming call
    ''' 1234 ringing gives data "31234" with ID satcom.call.incoming. Call types other than the two
    ''' P2P ones, and unlisted statuses, set nothing.
    ''' </summary>
    Private Sub processCallStatusEvent(pCall As [Call], Status As TCallStatus) Handles skype.CallStatus
        Dim msg As New clsMessages.dataPacket
        Select Case pCall.Type

            Case TCallType.cltIncomingP2P
                Select Case Status
                    Case TCallStatus.clsRinging
                        With pCall
                            msg.data = "3" & pCall.Id
                            msg.GalbeRiaMessageID = "satcom.call.incoming"
                            Info.callStatus = "RINGING"
                            log.addlog(String.Format("Inbound Skype call {0}: {1}({2})", .Id, .PartnerDisplayName, .PartnerHandle), clsLog.Level.DEBUG, MODULE_NAME)
                        End With
                    ' Failed, finished, refused and cancelled all collapse to code 0 and
                    ' callStatus IDLE.
                    Case TCallStatus.clsFailed, TCallStatus.clsFinished, TCallStatus.clsRefused, TCallStatus.clsCancelled
                        With pCall
                            msg.data = "0" & pCall.Id
                            msg.GalbeRiaMessageID = "satcom.call.status"
                            Info.callStatus = "IDLE"
                            log.addlog(String.Format("Cancelling Skype call {0}", .Id), clsLog.Level.DEBUG, MODULE_NAME)
                        End With
                    Case TCallStatus.clsInProgress
                        msg.data = "2" & pCall.Id
                        msg.GalbeRiaMessageID = "satcom.call.status"
                        Info.callStatus = "IN PROGRESS"
                End Select

            Case TCallType.cltOutgoingP2P
                Select Case Status
                    Case TCallStatus.clsFailed, TCallStatus.clsFinished, TCallStatus.clsRefused, TCallStatus.clsCancelled
                        With pCall
                            msg.data = "0" & pCall.Id
                            msg.GalbeRiaMessageID = "satcom.call.status"
                            Info.callStatus = "IDLE"
                            log.addlog(String.Format("Closing Skype call {0}({1})", .Id, .Status), clsLog.Level.DEBUG, MODULE_NAME)

                        End With
                    ' Routing and ringing are not told apart for outgoing calls; both report code
                    ' 1, DIALING.
                    Case TCallStatus.clsRinging, TCallStatus.clsRouting
                        msg.data = "1" & pCall.Id
                        msg.GalbeRiaMessageID = "satcom.call.status"
                        Info.callStatus = "DIALING"
                    Case TCallStatus.clsInProgress
                        msg.data = "2" & pCall.Id
                        msg.GalbeRiaMessageID = "satcom.call.status"
                        Info.callStatus = "IN PROGRESS"
                End Select
        End Select

        ' Only branches that assigned data produce a packet; every other event updates nothing and
        ' sends nothing.
        If msg.data <> "" Then messages.send2DataBuffer(msg)
    End Sub


    ''' <summary>
    ''' Returns the raw XML text, or "" when the read fails.
    ''' </summary>
    Private Function GetDirectoryFileContent() As String
        Try
            Return IO.File.ReadAllText(directoryFile)
        Catch ex As Exception
            log.addlog(ex.ToString, clsLog.Level.FATAL, MODULE_NAME)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Edits the file only. satcomDirectory is not touched, so the caller reloads afterwards.
    ''' Returns True even when no entry matched.
    ''' </summary>
    Private Function removeDirectoryEntry(ByVal alias_name As String) As Boolean
        Try
            Dim xmlDirectory As XDocument = XDocument.Load(directoryFile)
            ' ToList takes a snapshot, so calling Remove inside the loop does not disturb the
            ' sequence being enumerated.
            For Each entry In xmlDirectory.Element("directory").Elements.ToList
                ' Under Option Compare Text this match ignores case and removes every entry with
                ' that alias. A child without an alias attribute throws here and makes the method
                ' return False.
                If entry.Attribute("alias").Value = alias_name Then
                    entry.Remove()
                End If
            Next
            xmlDirectory.Save(directoryFile)
            xmlDirectory = Nothing
            Return True
        Catch ex As Exception
            log.addlog(ex.ToString, clsLog.Level.FATAL, MODULE_NAME)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends to the file without checking for duplicates; ProcessHTTPRequest does that against
    ''' the in-memory dictionary before calling.
    ''' </summary>
    Private Function addEntry(ByVal serviceType As REGISTER_TYPE, ByVal alias_code As String, ByVal sName As String) As Boolean
        Try
            Dim xmlDirectory As XDocument = XDocument.Load(directoryFile)
            Dim type_service As String = ""
            Select Case serviceType
                Case REGISTER_TYPE.SKYPE
                    type_service = "SKYPE"
                    log.addlog(String.Format("directory entry [service: {0} alias:{1} skypename:{2}]", type_service, alias_code, sName), clsLog.Level.DEBUG, MODULE_NAME)
                    xmlDirectory.Element("directory").Add(New XElement("entry", New XAttribute("service", type_service), New XAttribute("alias", alias_code), New XAttribute("skype", sName)))
                ' A TEAMSPEAK request adds nothing, yet the file is still saved and True is
                ' returned.
                Case REGISTER_TYPE.TEAMSPEAK

            End Select
            xmlDirectory.Save(directoryFile)
            xmlDirectory = Nothing
            Return True
        Catch ex As Exception
            log.addlog(ex.ToString, clsLog.Level.FATAL, MODULE_NAME)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Dispatches on the query parameter command and returns plain text, or XML for directoryfile.
    ''' </summary>
    Public Function ProcessHTTPRequest(request As Uri) As webServer.httpResponse
        Dim response As New webServer.httpResponse
        ' Nothing marks "no reply yet", so the check after the Select can catch a branch that
        ' produced no text.
        response.ResponseString = Nothing
        response.ContentType = "text/html"
        Try
            ' A request with no command parameter makes ToLower throw on Nothing, which ends in
            ' the Catch with an empty response.
            Select Case System.Web.HttpUtility.ParseQueryString(request.Query).Get("command").ToLower
                Case "removeentry"
                    Dim reply = validateHTTPRequest(request, {"alias"}, False, True)
                    If reply("result") = "true" Then
                        If removeDirectoryEntry(reply("alias")) Then
                            response.ResponseString = "OK"
                        Else
                            response.ResponseString = "UNABLE TO REMOVE ENTRY"
                        End If
                        ' Reloads whether or not the removal succeeded, so the dictionary mirrors
                        ' the file either way.
                        readDirectoryFile()
                    Else
                        response.ResponseString = reply("errorMessage")
                    End If
                Case "addentry"
                    Dim reply = validateHTTPRequest(request, {"service", "alias", "skypeName"}, False, True)
                    If reply("result") = "true" Then
                        ' Uses the in-memory dictionary, so the check is case-insensitive and
                        ' depends on the last reload being current.
                        If satcomDirectory.ContainsKey(reply("alias")) Then
                            response.ResponseString = "ALIAS ALREADY EXISTS"
                            Exit Select
                        End If
                        If reply("service").ToUpper = "SKYPE" Then
                            ' Aliases are stored uppercased, while the Skype name is stored as
                            ' given.
                            If addEntry(REGISTER_TYPE.SKYPE, reply("alias").ToUpper, reply("skypeName")) Then
                                response.ResponseString = "OK"
                            Else
                                response.ResponseString = "UNABLE TO SAVE ENTRY"
                            End If
                            readDirectoryFile()
                        Else
                            response.ResponseString = "INVALID SERVICE"
                            ' Exit Select leads to the Nothing check, which passes because a reply
                            ' was already set.
                            Exit Select
                        End If
                    Else
                        response.ResponseString = reply("errorMessage")
                    End If
                Case "directoryfile"
                    If fileExists(directoryFile) Then
                        response.ResponseString = GetDirectoryFileContent()
                        response.ContentType = "text/xml"
                    Else
                        response.ResponseString = ""
                    End If
                Case "directory"
                    response.ResponseString = getDirectoryLines()
                Case "call"
                    Dim alias_name As String = System.Web.HttpUtility.ParseQueryString(request.Query).Get("alias")
                    makeSkypeCall(alias_name)
                    response.ResponseString = ""
                Case "end"
                    Dim skypeCall As String = System.Web.HttpUtility.ParseQueryString(request.Query).Get("callid")
                    ' end and reject behave the same: both call Finish on the object that skype
                    ' returns for the callid value.
                    skype(skypeCall).Finish()
                    response.ResponseString = ""
                Case "reject"
                    Dim skypeCall As String = System.Web.HttpUtility.ParseQueryString(request.Query).Get("callid")
                    skype(skypeCall).Finish()
                    response.ResponseString = ""

                Case "answer"
                    Dim skypeCall As String = System.Web.HttpUtility.ParseQueryString(request.Query).Get("callid")
                    ' Answer takes the callid reported in the "3"-prefixed incoming packet.
                    skype(skypeCall).Answer()
                    response.ResponseString = ""

                Case Else
                    response.ResponseString = "COMMAND INVALID"
            End Select
            If IsNothing(response.ResponseString) Then
                log.addlog("Invalid query: " & request.ToString, clsLog.Level.ERROR, MODULE_NAME)
                response.ResponseString = "INVALID QUERY"
            End If
        Catch ex As Exception
            log.addlog("ProcessHTTPRequest: cannot process request (" & request.ToString & "): " & ex.ToString, clsLog.Level.FATAL, MODULE_NAME)
            ' Runs after the INVALID QUERY check has been skipped, so any exception yields an
            ' empty body, not INVALID QUERY.
            response.ResponseString = ""
        End Try
        Return response
    End Function


End Class
