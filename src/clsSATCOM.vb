Option Compare Text

Imports SKYPE4COMLib
Imports System.Web
Imports Newtonsoft

Public Class clsSATCOM
    ''' <summary>
    ''' Log source tag for every entry this class writes, including entries written from the nested
    ''' _INFO structure.
    ''' </summary>
    Private Shared _module As String = "SATCOM"
    ''' <summary>
    ''' Keyed by alias; loadDirectory clears it first and then fills it.
    ''' </summary>
    Private dictDirectory As Dictionary(Of String, DirectoryEntry) ' directory containing all contacts
    ''' <summary>
    ''' WithEvents connects skypeClient_CallStatus to this object's CallStatus event.
    ''' </summary>
    Private WithEvents skypeClient As Skype
    ''' <summary>
    ''' status and message change on load and call errors; callStatus follows the Skype call events.
    ''' </summary>
    Public Info As _INFO

    Public Sub New()
        Try
            ' The setting is converted with CBool; a value that cannot convert throws and ends in
            ' the Catch as SYSTEM ERROR.
            If CBool(mySYS.config.getConfig("ACARS.SATCOMEnabled")) Then
                mySYS.log.addlog("Loading SATCOM module...", clsLog2.Level.INFO, _module)
                Me.dictDirectory = New Dictionary(Of String, DirectoryEntry)
                Dim directoryLoaded As Boolean = Me.loadDirectory()
                Me.skypeClient = New SkypeClass
                ' Starts the desktop client only when it is not already running, then minimizes it
                ' in either case.
                If Not Me.skypeClient.Client.IsRunning Then
                    mySYS.log.addlog("Skype not running... starting skype client", clsLog2.Level.DEBUG, _module)
                    Me.skypeClient.Client.Start(False, False)
                End If
                Me.skypeClient.Client.Minimize()

                mySYS.log.addlog(String.Format("SKYPE API Version: {0}", Me.skypeClient.ApiWrapperVersion), clsLog2.Level.DEBUG, _module)

                ' When the directory failed, status keeps the FAIL that loadDirectory set, and
                ' Skype start-up still goes ahead.
                If directoryLoaded Then Me.Info.status = mdlUtils.STATUS.OK
                Me.Info.callStatus = "IDLE"
            Else
                Me.Finalize()
            End If
        Catch ex As Exception
            ' Any exception here, including a Skype automation failure, sets FAIL with SYSTEM
            ' ERROR and replaces a directory error message.
            Me.Info.status = mdlUtils.STATUS.FAIL
            Me.Info.message = "SYSTEM ERROR"
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, _module)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True after parsing and also after creating a missing file. It returns False only
    ''' when reading, parsing or writing throws.
    ''' </summary>
    Private Function loadDirectory() As Boolean
        Try
            mySYS.log.addlog("Loading SATCOM directory...", clsLog2.Level.DEBUG, _module)
            Dim directoryFile As String = Application.StartupPath & "/config/satcomDirectory.xml"
            Me.dictDirectory.Clear()
            If fileExists(directoryFile) Then
                Dim tmpString As String = IO.File.ReadAllText(directoryFile)
                ' Expects a root element named "directory"; each child element is one entry,
                ' whatever its element name.
                Dim liCalls As List(Of System.Xml.Linq.XElement) = Xml.Linq.XDocument.Parse(tmpString).Element("directory").Elements.ToList
                For Each Element In liCalls
                    ' Option Compare Text lets "skype" or "Skype" match too. Other services are
                    ' skipped without logging. An element with no service attribute throws here
                    ' and fails the whole load, leaving any entries read so far in the dictionary.
                    Select Case Element.Attribute("service").Value
                        Case "SKYPE"
                            ' Indexer assignment, so a repeated alias replaces the earlier entry
                            ' instead of throwing; the dictionary keys themselves are
                            ' case-sensitive.
                            Me.dictDirectory(CStr(Element.Attribute("alias"))) = New DirectoryEntry(CStr(Element.Attribute("alias")), ServiceKind.SkypeContact, CStr(Element.Attribute("skype")))
                        Case "TEAMSPEAK"
                            Me.dictDirectory(CStr(Element.Attribute("alias"))) = New DirectoryEntry(CStr(Element.Attribute("alias")), ServiceKind.TeamSpeakChannel, channelName:=CStr(Element.Attribute("channel")))
                    End Select
                Next
                mySYS.log.addlog(String.Format("SATCOM entries: {0}", Me.dictDirectory.Count), clsLog2.Level.DEBUG, _module)
                Return True
            Else 'Directory file does not exist
                mySYS.log.addlog("SATCOM directory not found. Creating empty file.", clsLog2.Level.ERROR, _module)
                ' Writes the embedded default directory text, but the dictionary stays empty for
                ' this run even if that text holds entries.
                IO.File.WriteAllText(directoryFile, My.Resources.satcomDirectory)
                Return True
            End If
        Catch ex As Exception
            mySYS.log.addlog("Unable to load SATCOM Directory!" & vbNewLine & ex.ToString, clsLog2.Level.FATAL, _module)
            Me.Info.status = mdlUtils.STATUS.FAIL
            Me.Info.message = "DIRECTORY ERROR"
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Re-reads the file on each request, so edits show up without a restart. Each entry becomes 40
    ''' characters, with alias and target each right-aligned in 20. For example, alias "OPS" with
    ''' user "ops.desk" gives 17 spaces, "OPS", 12 spaces and "ops.desk". Entries are joined without
    ''' a separator, and PadLeft does not cut values over 20 characters.
    ''' </summary>
    Private Function getDirectory() As String
        Try
            loadDirectory()
            Dim tmpString As String = ""
            For Each tmpCall As KeyValuePair(Of String, DirectoryEntry) In Me.dictDirectory
                Select Case tmpCall.Value.kind
                    Case ServiceKind.SkypeContact
                        tmpString &= tmpCall.Key.PadLeft(20, " ")
                        tmpString &= tmpCall.Value.skypeUser.PadLeft(20, " ")
                    Case ServiceKind.TeamSpeakChannel
                        tmpString &= tmpCall.Key.PadLeft(20, " ")
                        tmpString &= tmpCall.Value.channel.PadLeft(20, " ")
                End Select
            Next
            Return tmpString
        Catch ex As Exception
            mySYS.log.addlog("Unable to get SATCOM Directory!" & vbNewLine & ex.ToString, clsLog2.Level.FATAL, _module)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' str is an alias, and an unknown alias throws KeyNotFoundException, reported as WARN with
    ''' CALL ERROR. Only Skype entries place a call; a TeamSpeak alias goes straight to Attach and
    ''' ends with status OK.
    ''' </summary>
    Private Sub makeCall(ByVal str As String)
        Try
            mySYS.log.addlog(String.Format("Making skype call to {0}", str), clsLog2.Level.DEBUG, _module)
            Dim skypeCall As [Call]
            Select Case Me.dictDirectory(str).kind
                Case ServiceKind.SkypeContact
                    skypeCall = Me.skypeClient.PlaceCall(Me.dictDirectory(str).skypeUser)
                    mySYS.log.addlog(String.Format("Skype call ID: {0}", skypeCall.Id), clsLog2.Level.DEBUG, _module)
            End Select
            Me.skypeClient.Attach(Me.skypeClient.Protocol, True)

            Me.Info.status = mdlUtils.STATUS.OK
            Me.Info.message = ""
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, _module)
            Me.Info.status = mdlUtils.STATUS.WARN
            Me.Info.message = "CALL ERROR"
        End Try
    End Sub

    ''' <summary>
    ''' Sends a state digit followed by the call Id. The digits are 0 for ended, 1 for outbound
    ''' routing or ringing, 2 for in progress and 3 for inbound ringing. For example, inbound call
    ''' 512 ringing sends "3512" under satcom.call.incoming.
    ''' </summary>
    Private Sub skypeClient_CallStatus(ByVal pCall As [Call], ByVal status As TCallStatus) Handles skypeClient.CallStatus
        Dim add2queue As Boolean = False
        Dim mypacket As clsMessages.dataPacket = Nothing
        Select Case pCall.Type
            Case TCallType.cltOutgoingP2P
                Select Case status
                    Case TCallStatus.clsFailed, TCallStatus.clsFinished, TCallStatus.clsRefused, TCallStatus.clsCancelled
                        With pCall
                            mypacket.data = "0" & pCall.Id
                            mypacket.ProSimMessageID = "satcom.call.status"
                            add2queue = True
                            ' callStatus holds a single value, so with several calls it shows
                            ' whichever call event came last.
                            Me.Info.callStatus = "IDLE"
                            mySYS.log.addlog(String.Format("Closing Skype call {0}({1})", .Id, .Status), clsLog2.Level.DEBUG, _module)
                        End With
                    Case TCallStatus.clsRouting, TCallStatus.clsRinging
                        With pCall
                            mypacket.data = "1" & pCall.Id
                            mypacket.ProSimMessageID = "satcom.call.status"
                            Me.Info.callStatus = "DIALING"
                            add2queue = True
                        End With
                    Case TCallStatus.clsInProgress
                        With pCall
                            mypacket.data = "2" & pCall.Id
                            mypacket.ProSimMessageID = "satcom.call.status"
                            Me.Info.callStatus = "IN PROGRESS"
                            add2queue = True
                        End With
                    Case TCallStatus.clsEarlyMedia, TCallStatus.clsOnHold, TCallStatus.clsMissed, TCallStatus.clsBusy
                        'do nothing
                End Select
            ' Inbound ringing uses its own message ID; the ended and in-progress states use the
            ' same codes 0 and 2 as outbound calls.
            Case TCallType.cltIncomingP2P
                Select Case status
                    Case TCallStatus.clsRinging 'incoming call
                        With pCall
                            mypacket.data = "3" & pCall.Id
                            mypacket.ProSimMessageID = "satcom.call.incoming"
                            add2queue = True
                            Me.Info.callStatus = "RINGING"
                            mySYS.log.addlog(String.Format("Inbound Skype call {0}: {1}({2})", .Id, .PartnerDisplayName, .PartnerHandle), clsLog2.Level.DEBUG, _module)
                        End With
                    Case TCallStatus.clsFailed, TCallStatus.clsFinished, TCallStatus.clsRefused, TCallStatus.clsCancelled
                        With pCall
                            mypacket.data = "0" & pCall.Id
                            mypacket.ProSimMessageID = "satcom.call.status"
                            add2queue = True
                            Me.Info.callStatus = "IDLE"
                            mySYS.log.addlog(String.Format("Cancelling Skype call {0}", .Id), clsLog2.Level.DEBUG, _module)
                        End With
                    Case TCallStatus.clsInProgress
                        With pCall
                            mypacket.data = "2" & pCall.Id
                            mypacket.ProSimMessageID = "satcom.call.status"
                            Me.Info.callStatus = "IN PROGRESS"
                            add2queue = True
                        End With
                    Case TCallStatus.clsOnHold, TCallStatus.clsMissed, TCallStatus.clsBusy
                        'do nothing
                End Select
        End Select
        ' Statuses with no branch leave data unset, and VB string comparison treats Nothing as
        ' equal to "", so those events send nothing.
        If mypacket.data <> "" Then mySYS.messages.send2DataBuffer(mypacket)
    End Sub

    ''' <summary>
    ''' The command comes from the query string: directory returns the listing, call takes alias,
    ''' and end, reject and answer take callid. A missing or unknown command returns "COMMAND
    ''' INVALID". Any exception is logged and returns "", the same result as a successful call, end,
    ''' reject or answer.
    ''' </summary>
    Public Function ProcessHTTPRequest(ByVal request As Uri) As String
        Try
            Dim command As String = HttpUtility.ParseQueryString(request.Query).Get("command")

            ' With LCase and Option Compare Text, matching ignores case.
            Select Case LCase(command)
                Case "directory"
                    Return Me.getDirectory()
                Case "call"
                    Dim skypeuser As String = HttpUtility.ParseQueryString(request.Query).Get("alias")
                    Me.makeCall(skypeuser)
                    Return ""
                Case "end"
                    Dim callid As String = HttpUtility.ParseQueryString(request.Query).Get("callid")
                    Me.skypeClient.Call(callid).Finish()
                    Return ""
                Case "reject"
                    ' reject finishes the call exactly like end.
                    Dim callid As String = HttpUtility.ParseQueryString(request.Query).Get("callid")
                    Me.skypeClient.Call(callid).Finish()
                    Return ""

                Case "answer"
                    Dim callid As String = HttpUtility.ParseQueryString(request.Query).Get("callid")
                    Me.skypeClient.Call(callid).Answer()
                    Return ""
                Case Else
                    Return "COMMAND INVALID"
            End Select

        Catch ex As Exception
            mySYS.log.addlog("ProcessHTTPRequest: cannot process request (" & request.ToString & "): " & ex.ToString, clsLog2.Level.FATAL, _module)
            Return ""
        End Try
    End Function

#Region "Structures"
    ''' <summary>
    ''' lblStatus builds two lines: "CALL: " with callStatus, then message. For example, "IDLE" with
    ''' an empty message gives "CALL: IDLE" followed by a newline.
    ''' </summary>
    Public Structure _INFO
        Dim status As mdlUtils.STATUS
        Dim message As String
        ''' <summary>
        ''' Holds "IDLE", "DIALING", "IN PROGRESS" or "RINGING"; it stays Nothing when the module is
        ''' disabled, and concatenation turns that into empty text.
        ''' </summary>
        Dim callStatus As Object
        Public Function lblStatus() As String
            Try
                Dim tmpString As String = ""
                tmpString &= "CALL: " & Me.callStatus & vbNewLine
                tmpString &= Me.message
                Return tmpString
            Catch ex As Exception
                mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, _module)
                Return "ERROR"
            End Try
        End Function
    End Structure

    Private Structure DirectoryEntry
        Dim aliasName As String
        Dim kind As ServiceKind
        Dim skypeUser As String
        Dim notes As String
        Dim frequency As String
        Dim extra As String
        Dim userId As String
        Dim channel As String
        ''' <summary>
        ''' Sets alias, kind and one target; the other target defaults to an empty string, and
        ''' notes, frequency, extra and userId stay Nothing.
        ''' </summary>
        Public Sub New(ByVal als As String, ByVal _type As ServiceKind, Optional ByVal skypeName As String = "", Optional ByVal channelName As String = "")
            Me.aliasName = als
            Me.kind = _type
            Me.skypeUser = skypeName
            Me.channel = channelName
        End Sub
    End Structure

    Private Enum ServiceKind
        SkypeContact
        TeamSpeakChannel
    End Enum
#End Region

End Class
