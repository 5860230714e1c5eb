Option Compare Text

Imports System.Web

Public Class clsHoppie
    Inherits ProSimUtils.ProSimUtilsCore.ProSimUtilsService

    Private Shared logName As String = "HOPPIE"

    Private _enabled As String
    Private _logon As String
    Private _companycode As String
    Private _address As String
    Private _from As String
    Private _poller As clsPollService

    Private _hoppieQueue As Queue(Of hoppieMessage)

    ''' <summary>
    ''' Fields are set only by the constructor, so a queued message cannot change after it is
    ''' enqueued.
    ''' </summary>
    Public Structure hoppieMessage
        ''' <summary>
        ''' Message direction
        ''' </summary>
        Private _direction As String
        Private _address As String
        ''' <summary>
        ''' Radio Telex: "service.telex", "initial0.atis" ..., poll, ads-c, cpdlc, progress, ping, type...
        ''' </summary>
        Private _type As String
        ''' <summary>
        ''' Payload
        ''' </summary>
        Private _payload As String

        Sub New(ByVal direction As clsMessages.DataLinkMessage.messageDirection, ByVal address As String, ByVal type As String, ByVal payload As String)

            ' The direction enum is stored as its numeric text. It converts back when assigned to
            ' a DataLinkMessage in convert2TelexMessage.
            Me._direction = direction
            Me._address = address
            Me._type = type
            Me._payload = payload
        End Sub

        ''' <summary>
        ''' Message direction:
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property direction() As String
            Get
                Return _direction
            End Get
        End Property

        Public ReadOnly Property address() As String
            Get
                Return _address
            End Get
        End Property

        ''' <summary>
        ''' Radio identification. "service.telex", "initial0.atis", "poll", "ads-c", "cpdlc", "progress", "ping", "type"...
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property type() As String
            Get
                Return _type
            End Get
        End Property

        ''' <summary>
        ''' Message payload
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property payload() As String
            Get
                Return _payload
            End Get
        End Property

        Enum messageType
            PROGRESS
            CPDLC
            TELEX
            PING
            POSREQ
            POSITION
            DATAREQ
            POLL
        End Enum

        Public Overrides Function ToString() As String
            Return "{" & address & " " & type & " {" & payload & "}"
        End Function

    End Structure

    Public Structure _INFO
        ''' <summary>
        ''' 0=ok,1=warning,2=error
        ''' </summary>
        ''' <remarks></remarks>
        Public status As Integer
        Public identification As String
        Public message As String

        Public Function lblStatus() As String
            Dim sReturn As String = ""

            sReturn &= "Identification: " & identification & vbNewLine

            sReturn &= message

            Return sReturn
        End Function

    End Structure

    Public Info As _INFO

#Region "HOPPIE INIT"
    Public Sub New()

        Me._enabled = mySYS.config.getConfig("General.HOPPIEEnabled")
        Me._logon = mySYS.config.getConfig("HOPPIE.Logon")
        Me._companycode = mySYS.config.getConfig("HOPPIE.CompanyCode")
        Me._address = mySYS.config.getConfig("HOPPIE.Address")
        Me._from = ""

        ' Option Compare Text makes this, and every Select Case on strings in this file,
        ' case-insensitive, so "True" also enables the module.
        If _enabled = "true" Then
            mySYS.log.addlog("Loading Hoppie network module", clsLog2.Level.INFO, logName)
            load("HOPPIE.PROCESSOR", 1)
            _hoppieQueue = New Queue(Of hoppieMessage)
            ' The status stays at error until a poll or ping succeeds.
            Info.status = mdlUtils.STATUS.FAIL
            start()
            ' Start HOPPIE comms
            _poller = New clsPollService()
        Else
            Finalize()
        End If

    End Sub

    Public Function setFrom(ByVal value As String) As Boolean
        _from = value
        Return True
    End Function

    Public Function getFrom() As String
        Return _from
    End Function

    ''' <summary>
    ''' Ping Hoppie's server
    ''' </summary>
    ''' <param name="_packet">ALL-CALLSIGNS to get a list of all logged-on stations</param>
    ''' <param name="silent">if FALSE displays alert if failed</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ping(ByVal _packet As String, Optional ByVal silent As Boolean = True)

        ' This returns Object. A silent call returns True whether or not the server answered ok,
        ' and the outcome is left in Info. A non-silent call returns text, and an exception
        ' returns False.
        Dim _response As String = ""

        Try
            If Not _from = Info.identification Then
                Info.identification = _from
            End If

            ' The ping is addressed to the station itself.
            Dim _request As String = _address & "?from=" & _from & "&to=" & _from & "&type=ping&logon=" & _logon

            Dim _stations As Boolean = False

            If _packet.Contains("ALL-CALLSIGNS") Then
                _stations = True
                _request &= "&packet=ALL-CALLSIGNS"
            End If

            ' This is checked before the request is sent, so a missing company code never reaches
            ' the server.
            If mySYS.config.getConfig("HOPPIE.CompanyCode") = "" Then
                Info.status = mdlUtils.STATUS.WARN
                Info.message = "Company Code not set"
                Return "ERROR: Company Code not set"
            End If

            _response = mdlUtils.getHTML(_request, True)

            ' StartsWith is not affected by Option Compare Text, so only a lower-case "ok" counts
            ' as success.
            If _response.StartsWith("ok") Then
                Info.status = mdlUtils.STATUS.OK
                Info.message = ""
                If silent Then
                    Return True
                Else
                    If _stations Then
                        Return hGetStationList(_response)
                    Else
                        Return "OK"
                    End If
                End If
            Else
                mySYS.log.addlog("Ping response: " & _response, clsLog2.Level.WARN, logName)
                ' A server refusal is a warning (1), while an exception below is an error (2).
                Info.status = mdlUtils.STATUS.WARN
                Info.message = _response
                If Not silent Then
                    Return "ERROR: " & _response
                Else
                    Return True
                End If
            End If

        Catch ex As Exception

            mdlUtils.handleException(ex, logName, "Ping")

            Info.status = mdlUtils.STATUS.FAIL
            Info.message = "HOPPIE SERVER" & vbNewLine & "UNAVAILABLE"

            Return False
        End Try

    End Function

#End Region

#Region "WEB SERVER"
    ''' <summary>
    ''' Process the incoming HTTPListener request. This method is called by the Web server
    ''' </summary>
    ''' <param name="qryParameters"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ProcessHTTPRequest(ByVal qryParameters As String) As String

        ' Parameters split on "&" and then on "=". A later duplicate overrides an earlier one, and
        ' a value is cut at its second "=". A type, packet or to parameter with no "=" throws.
        Dim parameters() As String = qryParameters.Split("&")
        Dim type As String = ""
        Dim messageContent As String = ""
        ' The company code is used when the query has no "to".
        Dim toAddress As String = mySYS.config.getConfig("HOPPIE.CompanyCode")
        Dim logon As String = mySYS.config.getConfig("HOPPIE.Logon")
        For i As Integer = 0 To parameters.Length - 1
            Select Case parameters(i).Split("=")(0)
                Case "type"
                    type = parameters(i).Split("=")(1)
                Case "packet"
                    messageContent = parameters(i).Split("=")(1)
                Case "to"
                    toAddress = parameters(i).Split("=")(1)
            End Select
        Next

        ' Create the url request
        Dim req As String = toRequest(logon, _from, toAddress, type, messageContent)
        Dim DownPacket As String = ""
        Dim response As String = ""

        ' Determine message type
        Select Case type
            'TELEX MESSAGES
            Case "telex"
                response = toRequest(req)
                mySYS.log.addlog("Response: " & response, clsLog2.Level.INFO, logName)

                If response = "ok" Then
                    DownPacket = _from & " telex {" & messageContent & "}"
                    DownPacket = ParseMessage(DownPacket)
                    Return ""
                Else
                    Return response
                End If

            Case "ping"

                Return ping(messageContent, False)

            Case "position"

                response = toRequest(req)
                mySYS.log.addlog("Response: " & response, clsLog2.Level.INFO, logName)
                Select Case True
                    Case response.StartsWith("ok")
                        Return ""
                    Case response.StartsWith("erro")
                        ' response = {ERROR LOGON}
                        ' any other error...
                        response = response.Split("{")(1).Substring(0, response.Split(New Char() {"{"})(1).Length - 1)
                        DownPacket = "system error {" & response & "}"
                        DownPacket = ParseMessage(DownPacket)
                End Select
                Return response

            Case "datareq"

                ' Every "IDENT" in the whole request string is replaced, not only the one in the
                ' packet.
                req = req.Replace("IDENT", _from)

                response = toRequest(req)
                mySYS.log.addlog("Response: " & response, clsLog2.Level.VERB, logName)
                Select Case True
                    'datareq messages received
                    Case response.StartsWith("ok")
                        ' Get the weather performance
                        response = response.Split(" ")(3)
                        ' The fourth space-separated token, minus its last character, is
                        ' hex-decoded. The payload therefore must contain no spaces before that
                        ' point.
                        response = response.Remove(Len(response) - 1, 1)
                        response = mdlUtils.HexToString(response)
                        ' The match is case-insensitive, and performance wins if a packet matches
                        ' both. Other datareq packets are decoded, then dropped, and "" is still
                        ' returned.
                        If messageContent.ToLower.Contains(".top") Or messageContent.ToLower.Contains(".ldg") Then
                            uplinkPerformance(response)
                            Return "" ' Return empty response to hoppie polling service
                        End If
                        If messageContent.ToLower.Contains(".lsh") Then
                            uplinkLoadSheet(response)
                            Return "" ' Return empty response to hoppie polling service
                        End If
                        Return "" ' Return empty response to hoppie polling service
                    Case response.StartsWith("erro")
                        ' response = {ERROR LOGON}
                        ' any other error...
                        response = response.Split("{")(1).Substring(0, response.Split(New Char() {"{"})(1).Length - 1)
                        DownPacket = "system error {" & response & "}"
                        DownPacket = ParseMessage(DownPacket)
                End Select

                Return response ' ProSimHTTPServer will take care of this response.

            Case "inforeq"

                response = toRequest(req)
                mySYS.log.addlog("Response: " & response, clsLog2.Level.VERB, logName)
                Dim relayed As String = response
                Select Case True

                    Case response.StartsWith("ok")

                        ' "ok {SRV info {TEXT}}" splits on "{" into "ok ", "SRV info " and
                        ' "TEXT}}", so dropping two characters leaves "TEXT". On an error, relayed
                        ' stays the raw server text.
                        relayed = relayed.Split("{")(2).Substring(0, relayed.Split(New Char() {"{"})(2).Length - 2)

                        ' This is given the full response, not the extracted text.
                        If ParseRelayedMessages(response) Then
                            mySYS.log.addlog("Message relayed: " & response, clsLog2.Level.VERB, logName)
                        Else
                            mySYS.log.addlog("Message NOT relayed: " & response, clsLog2.Level.WARN, logName)
                        End If

                    Case response.StartsWith("erro")

                        ' response = {ERROR LOGON}
                        ' any other error...
                        DownPacket = "system " & response
                        DownPacket = ParseMessage(DownPacket)

                End Select

                Return Web.HttpUtility.UrlEncode(relayed)
            Case "poll"
                response = ""
                Try

                Catch ex As Exception
                    mdlUtils.handleException(ex, logName, "ProcessHTTPRequest")
                End Try
                Return response
            Case Else
                Return "INVALID TYPE"
        End Select

    End Function

    ''' <summary>
    ''' Uplink weather performance information
    ''' </summary>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Public Sub uplinkPerformance(ByVal message As String)
        Try
            Dim telexMSG As New clsMessages.DataLinkMessage
            ' An empty message sends nothing to the buffer.
            If Not message = "" Then
                With telexMSG
                    .ProSimMessageID = "message.uplink.performance"
                    .source = clsMessages.DataLinkMessage.messageNetwork.DATALINK
                    .direction = clsMessages.DataLinkMessage.messageDirection.UPLINK
                    .status = clsMessages.DataLinkMessage.MessageStatus.NEW
                    .type = clsMessages.DataLinkMessage.messageType.PERFORMANCE
                    .queue = clsMessages.DataLinkQueues.HOPPIE
                    .textContent = message
                    ' rawContent is derived last, once the other fields are set.
                    .rawContent = .toPERFORMANCEmessage()
                    .wrap = False
                End With
                mySYS.messages.send2Buffer(clsMessages.bufferQueues.UPLINK, telexMSG)

            End If

        Catch ex As Exception
            mySYS.log.addlog("Unable to send loadsheet to buffer: " & ex.ToString, clsLog2.Level.FATAL, logName)
        End Try

    End Sub

    ''' <summary>
    ''' Uplink performance/load sheet information
    ''' </summary>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Public Sub uplinkLoadSheet(ByVal message As String)
        Try
            Dim telexMSG As New clsMessages.DataLinkMessage
            If Not message = "" Then
                With telexMSG
                    .ProSimMessageID = "message.uplink.loadsheet"
                    .source = clsMessages.DataLinkMessage.messageNetwork.DATALINK
                    .direction = clsMessages.DataLinkMessage.messageDirection.UPLINK
                    .status = clsMessages.DataLinkMessage.MessageStatus.NEW
                    .type = clsMessages.DataLinkMessage.messageType.PERFORMANCE
                    .queue = clsMessages.DataLinkQueues.HOPPIE
                    .textContent = message
                    .rawContent = .toLOADSHEETmessage()
                    .wrap = False
                End With
                mySYS.messages.send2Buffer(clsMessages.bufferQueues.UPLINK, telexMSG)

            End If
        Catch ex As Exception
            mySYS.log.addlog("Unable to send loadsheet to buffer: " & ex.ToString, clsLog2.Level.FATAL, logName)
        End Try
    End Sub

    ''' <summary>
    ''' Create a valid request
    ''' </summary>
    ''' <param name="logon">LOGON</param>
    ''' <param name="from">FROM</param>
    ''' <param name="toAddress">TO</param>
    ''' <param name="type">TYPE</param>
    ''' <param name="packet">PACKET or Message</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function toRequest(ByVal logon As String, ByVal from As String, ByVal toAddress As String, ByVal type As String, ByVal packet As String) As String
        Dim requestString As String = ""
        requestString = "logon=" & logon & "&from=" & from & "&to=" & toAddress & "&type=" & type & "&packet=" & packet
        Return requestString
    End Function

    ''' <summary>
    ''' Get a Hoppie request and get the response. (For commands such as INFOREQ, POLL, etc..)
    ''' </summary>
    ''' <param name="request"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function toRequest(ByVal request As String) As String
        Try
            request = mySYS.config.getConfig("HOPPIE.Address") & "?" & request
            Return mdlUtils.getHTML(request, True)
        Catch ex As Exception
            ' The logon is masked before logging.
            mySYS.log.addlog("Could not get data from hoppie: " & hideLogon(request), clsLog2.Level.ERROR, logName)
            ' In this String function, False comes back as the text "False". That matches neither
            ' the "ok" nor the "erro" branches in ProcessHTTPRequest, so it is returned to the
            ' caller as is.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hides the logon code of a request before it is written to the log
    ''' </summary>
    ''' <param name="request"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function hideLogon(ByVal request As String) As String
        If String.IsNullOrEmpty(request) Then
            Return request
        End If
        ' "logon=ABC&from=X" becomes "logon=****&from=X". Every occurrence is masked, up to the
        ' next "&".
        Return System.Text.RegularExpressions.Regex.Replace(request, "logon=[^&]*", "logon=****")
    End Function

    ''' <summary>
    ''' Removes {} from string
    ''' </summary>
    ''' <param name="message"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getOnlyMessage(ByVal message As String) As String
        Dim str As String = message
        ' "{HI}" becomes "HI". Text after the first "}" is cut off, and a message with no "{"
        ' throws.
        message = str.Split("{")(1)
        str = message
        message = str.Split("}")(0)
        Return message
    End Function

    ''' <summary>
    ''' Remove {ok or error, and processing types
    ''' </summary>
    ''' <param name="Messages"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ParseNewMessages(ByVal Messages As String) As Boolean
        Try
            Dim str As String = Messages
            ' For "ok {A telex {HI}} {B posreq {}}", the two trims leave "A telex {HI}} {B posreq
            ' {". The split then gives "A telex {HI}" and "B posreq {".
            str = str.Substring(4) ' Remove the ok {
            str = str.Substring(0, str.Length - 2) ' Remove the }}
            Dim m As String() = System.Text.RegularExpressions.Regex.Split(str, "} {")

            For Each message As String In m
                ' The second space-separated field is the type. A message with no space throws,
                ' and the catch below fails the whole batch.
                Select Case message.Split(New Char() {" "})(1)
                    Case "telex"
                        mySYS.log.addlog("TELEX message received: " & message, clsLog2.Level.INFO, logName)
                        ' The uplink method is compared as text: the ProSim uplink below is the one made.
                        Select Case CStr(True)
                            Case "PULL"
                            Case True
                                Dim toPacket As String = "http://" & mySYS.config.getConfig("ProSim737.IPAddress") & ":" & mySYS.config.getConfig("ProSim737.Port") _
                                    & "/xml?query=acars&type=uplink&message=HOPPIE MSG" _
                                    & "&content=" & System.Web.HttpUtility.UrlEncode(getOnlyMessage(message))
                                mdlUtils.getHTML(toPacket, True)
                            Case "PUSH ACARS"
                            Case Else
                                mySYS.log.addlog("Uplink method unknown!", clsLog2.Level.ERROR, logName)
                        End Select
                    Case "ads-c"
                        mySYS.log.addlog("ADS-C message received: " & message, clsLog2.Level.INFO, logName)
                        If mySYS.config.getConfig("HOPPIE.ADSCenabled") Then
                            hProcessADSCMessage(message)
                        Else
                            mySYS.log.addlog("ADS-C disabled. Skiping...", clsLog2.Level.WARN, logName)
                        End If
                    Case "cpdlc"
                        mySYS.log.addlog("CPDLC message received: " & message, clsLog2.Level.INFO, logName)
                        mySYS.log.addlog("CPDLC messages are not suported yet", clsLog2.Level.WARN, logName)
                    Case "posreq"
                        mySYS.log.addlog("POSREQ received", clsLog2.Level.INFO, logName)
                        If mySYS.config.getConfig("HOPPIE.PosReqEnabled") Then
                            If mySYS.config.getConfig("HOPPIE.PosReqAutoResponder") Then
                                ' The reply goes to the sender, which is the first space-separated
                                ' field of the message.
                                hSendPositionReport(message.Split(New Char() {" "})(0))
                            End If
                        Else
                            mySYS.log.addlog("Ignoring POSREQ", clsLog2.Level.VERB, logName)
                        End If

                    Case Else
                        mySYS.log.addlog("Invalid message:" & message, clsLog2.Level.WARN, logName)
                End Select
            Next

            Return True

        Catch ex As Exception
            mySYS.log.addlog("Could not process messages: " & Messages & "(" & ex.Message & ")", clsLog2.Level.ERROR, logName)
            Return False
        End Try
    End Function


    Private Function ParseRelayedMessages(ByVal Messages As String) As Boolean

        Dim str As String = Messages
        ' {telex MR1234AAA}
        Dim strarray() As String

        Try
            str = str.Substring(4) ' Remove the ok {
            str = str.Substring(0, str.Length - 1) ' Remove the }
            strarray = System.Text.RegularExpressions.Regex.Split(str, "} {")

            For Each message As String In strarray

            Next
            Return True
        Catch ex As Exception
            mySYS.log.addlog("Could not parse relayed messages: " & Messages & "(" & ex.Message & ")", clsLog2.Level.ERROR, logName)
        End Try
        Return False

    End Function


    ''' <summary>
    ''' Send a REQUEST to Hoppie's server.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function hPoll()

        Dim response As String = ""

        Dim _request As String = mySYS.config.getConfig("HOPPIE.Address") & "?logon=" & mySYS.config.getConfig("HOPPIE.Logon") & "&from=" & _from & "&to=" & mySYS.FMS.leg.FlightNumber & "&type=poll&packet="

        Try
            response = mdlUtils.getHTML(_request, True)
            mySYS.log.addlog("Hoppie Poll: " & hideLogon(_request), clsLog2.Level.VERB, logName)
            If response.StartsWith("ok") Then
                ' Hoppie returns at least 'ok {}'
                If response.Length > 5 Then
                    mySYS.log.addlog("New messages Found!" & vbNewLine & "Messages: " & response & vbNewLine & "Processing messages...", clsLog2.Level.VERB, logName)

                    If ParseNewMessages(response) Then

                        Return True

                    Else

                        Return False

                    End If

                Else
                    mySYS.log.addlog("No new messages found!", clsLog2.Level.VERB, logName)
                    Return False
                End If
            Else
                ' IS AN ERROR MESSAGE
                mySYS.log.addlog("Error Polling: " & hideLogon(_request), clsLog2.Level.ERROR, logName)
                Return False
            End If
        Catch ex As Exception
            mySYS.log.addlog("Error Polling: " & hideLogon(_request) & "(" & ex.Message & ")", clsLog2.Level.ERROR, logName)
            Return False
        End Try
    End Function


#End Region

    ''' <summary>
    ''' Send a position report to the ATC
    ''' </summary>
    ''' <param name="hTo"></param>
    ''' <remarks></remarks>
    Public Sub hSendPositionReport(ByVal hTo As String)
        ' Nothing is sent while the simulator status is 2.
        If Not mySYS.fs.Info.status = FSUIPC.simStatusType.NOT_RUNNING Then
            ' Altitude is divided by 100 and truncated, so 35,240 gives 352.
            Dim AWD_alt As String = Int(mySYS.fs.Airdata.altitude / 100).ToString
            ' Decimal commas become dots, so the packet reads the same under cultures that use a
            ' comma separator.
            Dim AWD_glat As String = mySYS.fs.Airdata.lat.ToString.Replace(",", ".")
            Dim AWD_glon As String = mySYS.fs.Airdata.lon.ToString.Replace(",", ".")
            Dim AWD_ias As String = mySYS.fs.Airdata.ias.ToString
            Dim AWD_thdg As String = mySYS.fs.Airdata.tHdg.ToString
            Try
                Dim hMessage As String = ""
                Dim req As String = mySYS.config.getConfig("HOPPIE.Address")
                Dim logon As String = mySYS.config.getConfig("HOPPIE.Logon")

                Dim origin As String = mySYS.FMS.leg.origin
                Dim destination As String = mySYS.FMS.leg.Destination

                ' With origin EGLL and destination LFPG this gives, for example,
                ' "/data1/EGLL/LFPG/51.47/-0.45/352/270/280/".
                hMessage = "/data1/" & origin & "/" & destination & "/" & AWD_glat & "/" & AWD_glon & "/" & AWD_alt & "/" & AWD_thdg & "/" & AWD_ias & "/"

                req = req & "?logon=" & logon & "&from=" & _from & "&to=" & hTo & "&type=position&packet=" & hMessage
                Dim hResp As String = ""
                hResp = mdlUtils.getHTML(req, True)
                If hResp.StartsWith("ok") Then
                    mySYS.log.addlog("Position report sent: " & hMessage, clsLog2.Level.INFO, logName)

                Else
                    mySYS.log.addlog("Could not send position report: " & hideLogon(req), clsLog2.Level.ERROR, logName)
                End If

            Catch ex As Exception
                mySYS.log.addlog("Could not send position report: " & ex.Message, clsLog2.Level.ERROR, logName)
                mySYS.debug.WriteToErrorLog(ex.Message, ex.ToString, logName)
            End Try
        Else
            mySYS.log.addlog("FS not running...impossible to send position report", clsLog2.Level.ERROR, logName)
        End If
    End Sub

    ''' <summary>
    ''' Send a message to hoppie's server
    ''' </summary>
    ''' <param name="type">Message type: "status", "telex"</param>
    ''' <param name="message">Telex message</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function hSendMessage(ByVal type As String, ByVal message As String, Optional ByVal address As String = Nothing) As Boolean
        Dim req As String = mySYS.config.getConfig("HOPPIE.Address")
        Dim logon As String = mySYS.config.getConfig("HOPPIE.Logon")
        ' Only Nothing falls back to the company code. An empty address is used as given.
        Dim toAddress As String = If(IsNothing(address), mySYS.config.getConfig("HOPPIE.CompanyCode"), address)
        Dim strResponse As String = ""

        hCheckIdentification() ' Set the right identification to be used
        Dim resolved As String = ""
        ' This is built only for the log lines below.
        resolved &= mySYS.config.getConfig("HOPPIE.CompanyCode") & " " & type & " {" & message & "}"

        req = mySYS.config.getConfig("HOPPIE.Address") & "?logon=" & logon & "&from=" & _from & "&to=" & toAddress & "&type=" & type & "&packet=" & message

        mySYS.log.addlog("HTTP request: " & hideLogon(req), clsLog2.Level.DEBUG, logName)
        strResponse = mdlUtils.getHTML(req, True)
        If strResponse.StartsWith("ok") Then
            mySYS.log.addlog("Message of type[" & type & "] sent: " & resolved, clsLog2.Level.VERB, logName)
            Return True
        Else
            mySYS.log.addlog("Could not send message: " & resolved & " Reason: " & strResponse, clsLog2.Level.ERROR, logName)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Process ADS-C messages
    ''' </summary>
    ''' <param name="message">ADS-C messege</param>
    ''' <remarks></remarks>
    Public Sub hProcessADSCMessage(ByVal message As String)

        ' Send message to ADSC service
        If mySYS.ADSC.processADSCMessage(message) Then
            mySYS.log.addlog("ADSC message processed: " & message, clsLog2.Level.VERB, logName)
        End If

    End Sub

    ''' <summary>
    ''' Return a string from the response of a PING to HOPPIE
    ''' </summary>
    ''' <param name="response"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function hGetStationList(ByVal response As String) As String
        ' ok {EGSS_CTR EGLC_APP}
        Dim sReturn As String = ""
        Dim stations() As String
        ' "ok {EGSS_CTR EGLC_APP} " gives EGSS_CTR and EGLC_APP, one per line.
        response = response.TrimEnd(" ").TrimEnd("}")
        stations = response.Split("{")(1).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)

        If stations.Count > 0 Then
            For Each callsign As String In stations
                sReturn &= callsign & vbNewLine
            Next
            Return sReturn
        Else
            Return "NO STATIONS CONNECTED"
        End If

    End Function

#Region "MESSAGE PROCESSOR"
    ''' <summary>
    ''' The first word is upper-cased, and the second is upper-cased and prefixed with "HOPPIE.".
    ''' Both are replaced everywhere and case-insensitively, so "ABC1 telex {SEND TELEX}" becomes
    ''' "ABC1 HOPPIE.TELEX {SEND HOPPIE.TELEX}". A one-word message throws.
    ''' </summary>
    Private Function ParseMessage(ByVal message) As String
        Dim aMessage() As String = message.split(" ")
        Dim sSender As String = aMessage(0)
        Dim sFixedSender As String = sSender.ToUpper
        Dim sType As String = aMessage(1)
        Dim sFixedType As String = "HOPPIE." & sType.ToUpper
        Dim sResult As String = ""

        sResult = Replace(message, sSender, sFixedSender, 1, -1, vbTextCompare)
        sResult = Replace(sResult, sType, sFixedType, 1, -1, vbTextCompare)

        Return sResult
    End Function
#End Region

    ''' <summary>
    ''' Check if the identification setting is correct. Update if necesary.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub hCheckIdentification()
        Dim old_from As String = mySYS.hoppie.getFrom
        Dim identification As String = ""
        ' Thanks to Option Compare Text, "flightid" also selects the flight number. Any other
        ' value uses the tail number.
        If mySYS.config.getConfig("HOPPIE.Identification") = "FLIGHTID" Then
            identification = mySYS.FMS.leg.FlightNumber
        Else
            identification = mySYS.FMS.TailNumber()
        End If

        ' The station identification is updated, logged and copied to Info only when it changes.
        ' Since ServiceTask runs this every cycle, a new flight or tail number takes effect on the
        ' next cycle.
        If Not old_from = identification Then
            mySYS.hoppie.setFrom(identification)
            mySYS.log.addlog("Using " & mySYS.hoppie.getFrom & " as station identification.", clsLog2.Level.VERB, logName)
            ' Update the info structure
            Info.identification = mySYS.hoppie.getFrom()
        End If

    End Sub

    ''' <summary>
    ''' The queued message is processed before the identification is refreshed, so it uses the
    ''' identification from the previous cycle.
    ''' </summary>
    Public Overrides Sub ServiceTask()
        ProcessHoppieMessages()
        hCheckIdentification()

    End Sub

    Private Sub PollMessages()

        Try

            mySYS.log.addlog("Polling HOPPIE for new messages...", clsLog2.Level.DEBUG, logName)

            Dim newMessages As String

            ' Capture all the messages surround by {} including its type

            Dim filterPattern = "{(\w+)\s+([\w-]+)\s+{([^\{\}]*)}}"

            Dim peek_url As String = "{0}?logon={1}&from={2}&to={3}&type=poll"

            Dim target_url As String = String.Format(peek_url, mySYS.config.getConfig("HOPPIE.Address"), mySYS.config.getConfig("HOPPIE.Logon"), _from, mySYS.config.getConfig("ACARS.CompanyICAO"))

            newMessages = getHTML(target_url, True)

            If newMessages.StartsWith("ok") Then
                ' A bare "ok {}" also passes this test. The regex then finds no matches, so
                ' nothing is queued.
                If newMessages.Length > 3 Then
                    ' Each match yields address, type and payload, for example "ok {EGLL telex
                    ' {HELLO}}" gives EGLL, telex and HELLO. The payload may not contain braces,
                    ' the address must be word characters and the type word characters or "-" (ads-c).
                    Dim hoppieMessages As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(newMessages, filterPattern)
                    mySYS.log.addlog(String.Format("{0} new message(s) found.", hoppieMessages.Count), clsLog2.Level.DEBUG, logName)
                    For Each message As System.Text.RegularExpressions.Match In hoppieMessages
                        mySYS.log.addlog(String.Format("Adding message {0} to queue.", message.Value), clsLog2.Level.DEBUG, logName)
                        ' This lock pairs with the one in ProcessHoppieMessages. The poll service
                        ' (clsPollService) fills the queue and the outer ServiceTask drains it.
                        SyncLock _hoppieQueue
                            _hoppieQueue.Enqueue(New hoppieMessage(clsMessages.DataLinkMessage.messageDirection.UPLINK, message.Groups(1).Value, message.Groups(2).Value, message.Groups(3).Value))
                        End SyncLock
                    Next
                Else
                    mySYS.log.addlog("No new messages found.", clsLog2.Level.DEBUG, logName)
                End If
                Info.status = mdlUtils.STATUS.OK
                Info.message = ""

            Else
                mySYS.log.addlog("Error polling HOPPIE: " & newMessages, clsLog2.Level.ERROR, logName)
                Info.status = mdlUtils.STATUS.FAIL
                Info.message = newMessages
            End If

        Catch ex As Exception
            mySYS.log.addlog("Error polling messages: " & ex.ToString, clsLog2.Level.FATAL, logName)
        End Try
    End Sub

    ''' <summary>
    ''' Process one message from the message queue
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ProcessHoppieMessages()
        Dim currentMSG As New hoppieMessage

        Try
            ' Only this method dequeues, so a non-zero count seen here still
            ' holds inside the lock.
            If _hoppieQueue.Count > 0 Then
                SyncLock _hoppieQueue
                    mySYS.log.addlog("Loading message from the queue: " & _hoppieQueue.Peek.ToString, clsLog2.Level.DEBUG, logName)
                    ' One message is taken per ServiceTask call. ads-c and posreq go through
                    ' ParseNewMessages as a one-message batch; other types are dequeued and dropped.
                    currentMSG = _hoppieQueue.Dequeue
                    ' Parse the message to the corresponding
                    Select Case currentMSG.type
                        Case "cpdlc"
                            ProcessCPDLCMessage(currentMSG)
                        Case "telex"
                            ProcessTelex(currentMSG)
                        Case "ads-c", "posreq"
                            ParseNewMessages("ok " & currentMSG.ToString & "}")
                    End Select
                    mySYS.log.addlog("Messages still in the queue: " & _hoppieQueue.Count, clsLog2.Level.DEBUG, logName)
                End SyncLock
            End If

        Catch ex As Exception
            mySYS.log.addlog("Unable to process messageQueue: " & ex.ToString, clsLog2.Level.FATAL, logName)
            If Not IsNothing(currentMSG) Then
                ' The message is requeued at the tail, so it is retried after any messages that
                ' arrived in the meantime.
                _hoppieQueue.Enqueue(currentMSG)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Process the CPDLC message
    ''' </summary>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Private Sub ProcessCPDLCMessage(ByVal message As hoppieMessage)
        mySYS.log.addlog("Processing CPDLC message: " & message.ToString, clsLog2.Level.DEBUG, logName)

        Try
            Dim newMessage As ProSimUtils.clsCPDLC.CPDLCMessage

            ' Divide message by fields
            Dim segments() As String = message.payload.Split("/")

            newMessage.Originator = message.address
            ' The payload is split on "/". "/data2/12/5/WU/CLIMB TO FL350" gives MIN 12, MRN 5,
            ' response WU and text "CLIMB TO FL350". An empty MIN or MRN becomes 0, and any text
            ' after a further "/" is not kept.
            newMessage.MIN = If(segments(2) = "", 0, segments(2))
            newMessage.MRN = If(segments(3) = "", 0, segments(3))
            Dim responseCode As String = segments(4)

            ' Packet: /cpdlc/3///ROGER/

            If segments(5).Contains("LOGON ACCEPTED") Then
                ' A logon acceptance takes the MRN and returns here. It is never passed to
                ' processUplink.
                mySYS.CPDLC.CPDLCLogon(message.address, newMessage.MRN)
                Exit Sub
            End If

            ' Translate response code
            Select Case responseCode
                Case "WU"
                    responseCode = clsCPDLC.CPDLCMessage.ResponseType.WU
                Case "AN"
                    responseCode = clsCPDLC.CPDLCMessage.ResponseType.AN
                Case "R"
                    responseCode = clsCPDLC.CPDLCMessage.ResponseType.R
                Case "NE"
                    responseCode = clsCPDLC.CPDLCMessage.ResponseType.NE
                ' Any code other than WU, AN or R is treated as NE.
                Case Else
                    responseCode = clsCPDLC.CPDLCMessage.ResponseType.NE

            End Select
            newMessage.Response = responseCode

            newMessage.Content = segments(5)

            ' Send message to CPDLC handler
            mySYS.CPDLC.processUplink(newMessage)

        Catch ex As Exception
            mySYS.log.addlog(String.Format("Unable to process message {0}: ", message.ToString) & ex.ToString, clsLog2.Level.FATAL, logName)
        End Try
    End Sub


    Private Sub ProcessTelex(ByVal message As hoppieMessage)
        Try
            mySYS.log.addlog("Processing Telex message: " & message.ToString, clsLog2.Level.DEBUG, logName)
            mySYS.messages.send2Buffer(clsMessages.bufferQueues.UPLINK, convert2TelexMessage(message))

        Catch ex As Exception
            mySYS.log.addlog(String.Format("Unable to process message {0}: ", message.ToString) & ex.ToString, clsLog2.Level.FATAL, logName)
        End Try

    End Sub

    Private Function convert2TelexMessage(ByVal message As hoppieMessage) As clsMessages.DataLinkMessage
        Try
            Dim newMessage As New clsMessages.DataLinkMessage
            With newMessage
                .address = message.address
                .direction = message.direction
                .textContent = message.payload
                .source = clsMessages.DataLinkMessage.messageNetwork.HOPPIE
                .type = clsMessages.DataLinkMessage.messageType.TELEX
                .queue = clsMessages.DataLinkQueues.HOPPIE
                .ProSimMessageID = "aoc.uplink.message"
                .rawContent = .toTELEXMessage
            End With
            Return newMessage
        Catch ex As Exception
            mySYS.log.addlog("Unable to convert message", clsLog2.Level.FATAL, logName)
            Return Nothing
        End Try
    End Function

    Public Sub processDownlink(ByRef msg As clsCPDLC.CPDLCMessage)
        ' Send it to the server

        Dim hContent As String = "/data2/{0}/{1}/{2}/{3}"
        ' MIN 4, MRN 0, expected response Y and content "REQUEST CLIMB" give "/data2/4//Y/REQUEST
        ' CLIMB". A zero MRN is written as an empty field, matching how uplinks read an empty
        ' field as 0. A non-response with no content sends msg.ToString instead.
        Dim hMessage As String = String.Format(hContent, msg.MIN, If(msg.MRN = 0, "", msg.MRN), msg.expectedResponse, If(msg.isResponse, msg.Content, If(msg.Content = "", msg.ToString, msg.Content)))
        Dim _url As String = "{0}?logon={1}&from={2}&to={3}&type={4}&packet={5}"
        ' Only the packet is URL-encoded, because it carries slashes and spaces. The message is
        ' sent from the station callsign, which the poll collects replies for, back to its Originator.
        Dim _request As String = String.Format(_url, mySYS.config.getConfig("HOPPIE.Address"),
                                               mySYS.config.getConfig("HOPPIE.Logon"), _from,
                                               msg.Originator, "cpdlc", System.Web.HttpUtility.UrlEncode(
                                               hMessage))
        getHTML(_request, True)

    End Sub

    ''' <summary>
    ''' This nested service polls the server and fills the queue that the outer ServiceTask drains.
    ''' </summary>
    Private Class clsPollService
        Inherits ProSimUtilsCore.ProSimUtilsService

        Public Sub New()
            Try
                load("HOPPIE.POLL", mySYS.config.getConfig("HOPPIE.Poll"))
                start()
            Catch ex As Exception
                ' The failure is only logged, so the outer module still finishes construction
                ' without polling.
                mySYS.log.addlog("Unable to start polling service", clsLog2.Level.FATAL, logName)
            End Try

        End Sub

        Public Overrides Sub ServiceTask()

            ' Polling runs when at least one of the two statuses is not 2.
            If Not mySYS.prosim.Info.status = 2 Or Not mySYS.fs.Info.status = FSUIPC.simStatusType.NOT_RUNNING Then
                ' With no logon configured, polling is skipped.
                If mySYS.config.getConfig("HOPPIE.Logon") <> "" Then
                    mySYS.hoppie.PollMessages()
                End If
            End If

        End Sub

    End Class

End Class
