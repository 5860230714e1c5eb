Option Compare Text
Imports System.Text.RegularExpressions

''' <summary>
''' Bridges the cockpit datalink display and the configured network source. It keeps the logon
''' state, builds pilot requests from templates and passes controller uplinks to the display.
''' </summary>
Public Class clsCPDLC
    Private Shared _classname As String = "CPDLC"
    Private _message As String = ""
    Private _validElements As String() = {"DM0", "DM1", "DM2", "DM3", "DM4", "DM5"}
    ''' <summary>
    ''' Shared template table keyed by element id and filled from the XML file. Templates may hold
    ''' {NAME} placeholders.
    ''' </summary>
    Private Shared _elements As Dictionary(Of String, String)
    Private _MINcounter As ProSimUtilsCore.counter = New ProSimUtilsCore.counter(63)
    Private _currentMessage As CPDLCMessage
    Public Info As _INFO
    Public Structure _INFO
        Public status As mdlUtils.STATUS
        Public message As String
        ''' <summary>
        ''' FAIL shows as NOT RUNNING only while not logged on; a logged-on station always takes
        ''' precedence.
        ''' </summary>
        Public Function lblStatus() As String
            Dim ret As String = ""
            ret &= "SOURCE: " & mySYS.config.getConfig("CPDLC.Source") & vbCrLf
            If mySYS.CPDLC._atc.isLogged Then
                ret &= "LOGGED" & vbCrLf
                ret &= "ATC: " & mySYS.CPDLC._atc.Station & vbCrLf
                ret &= "CALLSIGN: " & mySYS.CPDLC._atc.Callsign & vbCrLf
            ElseIf status = mdlUtils.STATUS.FAIL Then
                ret &= "NOT RUNNING" & vbCrLf
            Else
                ret &= "NOT LOGGED" & vbCrLf
            End If
            ret &= message
            Return ret
        End Function
    End Structure
    ''' <summary>
    ''' atcStruct is a value type held in a field. Calling add or remove on the field updates it in
    ''' place, but calling them on a copy in a local variable would leave the logon state unchanged.
    ''' </summary>
    Private _atc As atcStruct = New atcStruct
    Private Structure atcStruct
        Private _station As String
        Private _logged As Boolean
        Private _callsign As String
        Private _expectedResponse As String
        Public ReadOnly Property Station
            Get
                Return _station
            End Get
        End Property
        Public ReadOnly Property isLogged As Boolean
            Get
                Return _logged
            End Get
        End Property
        Public ReadOnly Property Callsign
            Get
                Return _callsign
            End Get
        End Property
        Public Sub add(atcstation As String, messageID As Integer, Optional request As Boolean = False)
            Select Case mySYS.config.getConfig("CPDLC.Source")
                Case "VATSIM"
                    mySYS.log.addlog("Initializing logon process", clsLog2.Level.DEBUG, "CPDLC.ATC")
                    If mySYS.VATSIM.ClosestStations.ContainsKey(atcstation) Then
                        _station = atcstation
                        mySYS.log.addlog("Validated. LOGGED", clsLog2.Level.DEBUG, "CPDLC.ATC")
                        _logged = True
                        _callsign = mySYS.FMS.leg.FlightNumber
                        mySYS.CPDLC.Info.status = mdlUtils.STATUS.OK
                    Else
                        mySYS.log.addlog("Invalid! NOT LOGGED", clsLog2.Level.DEBUG, "CPDLC.ATC")
                        mySYS.CPDLC.Info.status = mdlUtils.STATUS.WARN
                    End If
                Case "IVAO"
                    mySYS.log.addlog("Initializing logon process", clsLog2.Level.DEBUG, "CPDLC.ATC")
                    If mySYS.IVAO.ClosestStations.ContainsKey(atcstation) Then
                        _station = atcstation
                        mySYS.log.addlog("Validated. LOGGED", clsLog2.Level.DEBUG, "CPDLC.ATC")
                        _logged = True
                        _callsign = mySYS.FMS.leg.FlightNumber
                        mySYS.CPDLC.Info.status = mdlUtils.STATUS.OK
                    Else
                        mySYS.log.addlog("Invalid! NOT LOGGED", clsLog2.Level.DEBUG, "CPDLC.ATC")
                        mySYS.CPDLC.Info.status = mdlUtils.STATUS.WARN
                    End If
                ' Sources other than VATSIM and IVAO log on in two calls. The first call, or the
                ' pilot's request while not logged on, stores the station and message number
                ' (replacing a pending one), and only a later call with the same station and
                ' number sets logged. VATSIM and IVAO log on in one call, but only for a station
                ' present in the closest-stations list.
                Case Else
                    If _expectedResponse = "" Or (request And Not _logged) Then
                        mySYS.log.addlog("Initializing logon process", clsLog2.Level.DEBUG, "CPDLC.ATC")
                        _station = atcstation
                        _expectedResponse = messageID
                    Else
                        mySYS.log.addlog("Verifying Logon answer...", clsLog2.Level.DEBUG, "CPDLC.ATC")
                        If messageID = _expectedResponse And atcstation = _station Then
                            mySYS.log.addlog("Validated. LOGGED", clsLog2.Level.DEBUG, "CPDLC.ATC")
                            _logged = True
                            _callsign = mySYS.FMS.leg.FlightNumber
                            mySYS.CPDLC.Info.status = mdlUtils.STATUS.OK
                        Else
                            mySYS.log.addlog("Invalid! NOT LOGGED", clsLog2.Level.DEBUG, "CPDLC.ATC")
                            mySYS.CPDLC.Info.status = mdlUtils.STATUS.WARN
                        End If
                    End If
            End Select
        End Sub
        Public Sub remove()
            _station = ""
            _logged = False
            _expectedResponse = ""
            _callsign = ""
            mySYS.CPDLC.Info.status = mdlUtils.STATUS.WARN
        End Sub
    End Structure
    Private WithEvents serviceTimer As System.Timers.Timer
    Public Sub New()
        Try
            If CBool(mySYS.config.getConfig("General.CPDLCEnabled")) Then
                mySYS.log.addlog("Starting CPDLC service...", clsLog2.Level.VERB, _classname)
                Dim started As Boolean = startService()
                ' The timer runs only when the message elements loaded, because every rendered
                ' message depends on them.
                If started Then
                    serviceTimer = New System.Timers.Timer()
                    serviceTimer.Interval = 1000
                    serviceTimer.Start()
                    Info.status = mdlUtils.STATUS.OK
                Else
                    mySYS.log.addlog("Unable to start CPDLC service", clsLog2.Level.FATAL, _classname)
                    Info.message = "UNABLE TO START"
                    Info.status = mdlUtils.STATUS.FAIL
                End If
            Else
                MyBase.Finalize()
            End If
        Catch ex As Exception
            mySYS.log.addlog("Unable to start CPDLC service: " & ex.ToString, clsLog2.Level.FATAL, _classname)
            If serviceTimer IsNot Nothing Then serviceTimer.Dispose()
            Info.status = mdlUtils.STATUS.FAIL
            Info.message = "UNABLE TO START"
        End Try
    End Sub
    Public Function ProcessHTTPRequest(request As Uri) As String
        Try
            If Not mySYS.config.getConfig("General.CPDLCEnabled") = True Then
                Return "CPDLC NOT ENABLED"
            End If
            If mySYS.CPDLC.Info.status = mdlUtils.STATUS.FAIL Then
                Return "CPDLC SERVICE NOT RUNNING"
            End If
            Dim cmd = System.Web.HttpUtility.ParseQueryString(request.Query).[Get]("command")
            Dim Result As String = ""

            If IsNothing(_currentMessage) Then
                _currentMessage = New CPDLCMessage
            End If
            ' Option Compare Text makes Select Case string matching case-insensitive, so the
            ' mixed-case "ATCStation.sendMessage" label still matches the lowered command. It also
            ' makes "true" and "True" compare equal further down.
            Select Case cmd.ToLower
                Case "ATCStation.sendMessage"
                    Dim values As Dictionary(Of String, String) = mdlUtils.validateHTTPRequest(request, {"originator", "response", "content"}, False, True)
                    ' Fixed-width record for the display: sequence "  1" in 3 columns and "
                    ' NEW" in 10, then timestamp, originator, the response code right-aligned in
                    ' 2, and the text.
                    Result &= "1".PadLeft(3)
                    Result &= "NEW".PadLeft(10)
                    Result &= mdlDateUtils.formatTimestamp(Now, False)
                    Result &= values("originator")
                    Result &= values("response").PadLeft(2)
                    Result &= values("content")
                    Dim strURL As String = String.Format("http://{0}:{1}/xml?query=acars&type=uplink&message=cpdlc.uplink.message&content={2}",
                                                         mySYS.config.getConfig("ProSim737.IPAddress"), mySYS.config.getConfig("ProSim737.Port"), System.Web.HttpUtility.UrlEncode(Result))
                    mdlUtils.getHTML(strURL, True)
                    Return ""
                Case "logoff"
                    Dim msg As New CPDLCMessage
                    With msg
                        .CALLSIGN = mySYS.FMS.leg.FlightNumber
                        ' A message number is taken from the counter even when the source sends
                        ' nothing, as with IVAO or VATSIM.
                        .MIN = _MINcounter.count()
                        .MRN = Nothing
                        .Originator = _atc.Station
                        .expectedResponse = "N"
                        .Content = "LOGOFF"
                    End With
                    Select Case mySYS.config.getConfig("CPDLC.Source")
                        Case "HOPPIE"
                            mySYS.hoppie.processDownlink(msg)
                        Case "IVAO"
                        Case "VATSIM"
                    End Select
                    ' The local logoff happens for every source, whether or not a downlink was
                    ' sent.
                    CPDLCLogoff()
                    Return ""
                Case "logon"
                    Dim values As Dictionary(Of String, String) = mdlUtils.validateHTTPRequest(request, {"callsign", "atcunit"}, False, True)
                    If values("result") = "True" Then
                        Dim msg As New CPDLCMessage
                        With msg
                            .CALLSIGN = mySYS.FMS.leg.FlightNumber
                            .MIN = _MINcounter.count()
                            .MRN = Nothing
                            .Originator = values("atcunit")
                            .expectedResponse = "Y"
                            .Content = "REQUEST LOGON"
                        End With
                        Select Case mySYS.config.getConfig("CPDLC.Source")
                            Case "HOPPIE"
                                mySYS.hoppie.processDownlink(msg)
                            Case "IVAO"
                            Case "VATSIM"
                        End Select
                        ' The logon result is checked, and the display told, only inside
                        ' CPDLCLogon; the reply here is "0" whatever the outcome.
                        CPDLCLogon(msg.Originator, msg.MIN, True)
                    End If
                    Return "0"
                Case "logonresponse"
                    If _atc.isLogged Then
                        ' A logged-on reply is "1" followed by the station name; an empty reply
                        ' means not logged on.
                        Return "1" & _atc.Station
                    Else
                        Return ""
                    End If
                Case "verify"
                    Dim valuesDump As String = ""
                    Dim values As Dictionary(Of String, String) = mdlUtils.validateHTTPRequest(request, Nothing, True, True)
                    If values("result") = "True" Then
                        For Each v As KeyValuePair(Of String, String) In values
                            valuesDump &= String.Format("{0} => {1}", v.Key, v.Value) & vbCrLf
                        Next
                    End If
                    ' Each verify starts a fresh message and discards the elements of any earlier
                    ' verify.
                    _currentMessage = New CPDLCMessage
                    mySYS.log.addlog(valuesDump, clsLog2.Level.DEBUG, _classname)
                    '===== DM6 (LEVEL)
                    If ((values("ALTFT") <> "") Or (values("ALTFL") <> "")) And ((values("OPTION") = "NONE" Or values("OPTION") = "")) Then
                        Dim vars As New Dictionary(Of String, String)
                        vars.Add("LEVEL", If(values("ALTFT") <> "", values("ALTFT") & "FT", "FL" & values("ALTFL")))
                        _currentMessage.addElement("DM6", vars)
                    End If
                    ' An OPTION of "NONE" passes this test but matches neither case, so nothing is
                    ' added. Climb and descend always take the ALTFL value.
                    If values("OPTION") <> "" Then
                        Dim vars As New Dictionary(Of String, String)
                        vars.Add("LEVEL", "FL" & values("ALTFL"))
                        Select Case values("OPTION")
                            Case "CLIMB TO"
                                _currentMessage.addElement("DM9", vars)
                            Case "DESCEND TO"
                                _currentMessage.addElement("DM10", vars)
                        End Select
                    End If
                    '===== DM18 (SPEED)  
                    If (values("IAS") <> "") Or (values("MACH") <> "") Then
                        Dim vars As New Dictionary(Of String, String)
                        ' IAS "250" gives "250KTS"; otherwise the MACH value is prefixed with "M".
                        vars.Add("SPEED", If(values("IAS") <> "", values("IAS") & "KTS", "M" & values("MACH")))
                        _currentMessage.addElement("DM18", vars)
                    End If
                    '===== DM22 (POSITION)  
                    If (values("FIX") <> "") Or (values("AIRPORT") <> "") Or (values("NAVAID") <> "") Or (values("LATLON") <> "") Then
                        Dim vars As New Dictionary(Of String, String)
                        ' Only the first non-empty position is used, in the order FIX, AIRPORT,
                        ' NAVAID, LATLON.
                        vars.Add("POSITION", If(values("FIX") <> "", values("FIX"), If(values("AIRPORT") <> "", values("AIRPORT"), If(values("NAVAID") <> "", values("NAVAID"), values("LATLON")))))
                        _currentMessage.addElement("DM22", vars)
                    End If
                    '===== DM27 (WHEN CAN YOU ACCEPT ... DISTANCE FROM POSITION ...)           
                    If (values("DISTANCE") <> "") And (values("DIRECTION") <> "") Then
                        Dim vars As New Dictionary(Of String, String)
                        ' The distance is zero-padded to three digits, so "5" becomes "005 NM".
                        vars.Add("SPECIFIEDDISTANCE", values("DISTANCE").PadLeft(3, "0"c) & " NM")
                        vars.Add("DIRECTION", values("DIRECTION"))
                        _currentMessage.addElement("DM27", vars)
                    End If
                    '===== DM65/DM66 (REQUEST IS DUE TO)
                    If (values("DUETO") <> "NONE") And values("DUETO") <> "" Then
                        ' WEATHER or WX selects DM65 and any other reason selects DM66; neither
                        ' takes variables.
                        _currentMessage.addElement(If(values("DUETO") = "WEATHER" Or values("DUETO") = "WX", "DM65", "DM66"), Nothing)
                    End If
                    ' Returns the rendered preview. The message stays in _currentMessage until a
                    ' downlink sends it.
                    Return _currentMessage.ToString
                Case "downlink"
                    Dim values As Dictionary(Of String, String) = mdlUtils.validateHTTPRequest(request, {"mrn", "element"}, True, True)
                    If values("result") = "True" Then
                        ' DM0 to DM5 are sent at once as a reply carrying that element's template
                        ' text. Any other element sends the message built by the last verify. A
                        ' listed element that is missing from the loaded file falls through and
                        ' returns an empty string.
                        Dim elem As String = values("element")
                        ' Array Contains and Dictionary ContainsKey compare ordinally and ignore
                        ' Option Compare Text, so element ids must match the case used in
                        ' _validElements and in the XML file exactly.
                        If _validElements.Contains(elem) Then
                            If _elements.ContainsKey(elem) Then
                                _currentMessage = New CPDLCMessage
                                With _currentMessage
                                    .isResponse = True
                                    .CALLSIGN = mySYS.FMS.leg.FlightNumber
                                    .MIN = _MINcounter.count()
                                    ' An empty mrn becomes 0; otherwise the string is converted
                                    ' implicitly to Integer.
                                    .MRN = If(values("mrn") = "", 0, values("mrn"))
                                    .Originator = _atc.Station
                                    .expectedResponse = "N"
                                    .Content = _elements(elem)
                                End With
                                Select Case mySYS.config.getConfig("CPDLC.Source")
                                    Case "HOPPIE"
                                        mySYS.hoppie.processDownlink(_currentMessage)
                                    Case "IVAO"
                                        mySYS.IVAO.IVAP.SendMessage2IVAP(_currentMessage.ToString)
                                    Case "VATSIM"
                                        mySYS.VATSIM.VATClient.SendMessage2VATClient(_currentMessage.ToString)
                                End Select
                                _currentMessage = Nothing
                                Return _elements(elem)
                            End If
                        Else
                            ' Once _currentMessage has been reset, its elements list is Nothing
                            ' and ToString swallows the resulting exception and returns an empty
                            ' string. A repeated downlink therefore sends nothing but still
                            ' answers ACK.
                            If _currentMessage.ToString <> "" Then
                                Select Case mySYS.config.getConfig("CPDLC.Source")
                                    Case "HOPPIE"
                                        ' Only HOPPIE fills the header fields here; IVAO and
                                        ' VATSIM receive just the rendered element text.
                                        With _currentMessage
                                            .isResponse = False
                                            .CALLSIGN = mySYS.FMS.leg.FlightNumber
                                            .MIN = _MINcounter.count()
                                            .MRN = If(values("mrn") = "", 0, values("mrn"))
                                            .Originator = _atc.Station
                                            .expectedResponse = "N"
                                        End With
                                        mySYS.hoppie.processDownlink(_currentMessage)
                                    Case "IVAO"
                                        mySYS.IVAO.IVAP.SendMessage2IVAP(_currentMessage.ToString)
                                    Case "VATSIM"
                                        mySYS.VATSIM.VATClient.SendMessage2VATClient(_currentMessage.ToString)
                                End Select
                            End If
                            _currentMessage = Nothing
                            Return "ACK"
                        End If
                    End If
                    Return ""
                Case "stations"
                    Dim values As Dictionary(Of String, String) = mdlUtils.validateHTTPRequest(request, Nothing, True, True)
                    If values("result") = "true" Then
                        Dim debugList As String = ""
                        Dim stationList As String = ""
                        Dim source As Dictionary(Of String, String())
                        Select Case mySYS.config.getConfig("CPDLC.Source")
                            Case "IVAO"
                                source = mySYS.IVAO.ClosestStations
                            Case "VATSIM"
                                source = mySYS.VATSIM.ClosestStations
                            Case Else
                                Return ""
                        End Select
                        For Each station As KeyValuePair(Of String, String()) In source
                            debugList &= station.Key & " => " & station.Value(0) & vbCrLf
                            ' Each station takes 19 columns: its name padded to 12 and its first
                            ' value padded to 7. Longer values are not cut, and every entry must
                            ' carry at least one value.
                            stationList &= station.Key.PadRight(12, " "c) & station.Value(0).PadRight(7, " "c)
                        Next
                        ' A DEBUG parameter returns one readable "name => value" line per station
                        ' instead.
                        If values.ContainsKey("DEBUG") Then
                            Return debugList
                        Else
                            Return stationList
                        End If
                    End If
                    ' Reached when request validation did not succeed.
                    Return "ERROR"
            End Select
            Return "INVALID COMMAND"
        Catch ex As Exception
            mySYS.log.addlog("Error processing CPDLC request: " & ex.ToString, clsLog2.Level.FATAL, _classname)
            ' Any exception, including a query value missing from the dictionary, is logged and
            ' answered with an empty string.
            Return ""
        End Try
    End Function


    Private Shared Function replaceVars(ByVal key As String, ByVal vars As Dictionary(Of String, String)) As String
        Try
            ' Without variables the template is returned unchanged, placeholders included.
            If vars Is Nothing OrElse vars.Count = 0 Then Return _elements(key)
            Dim _str As String = _elements(key).ToUpper
            Dim placeholderPattern = "{(\w*)}"
            ' Matches placeholders such as "{LEVEL}"; group 1 holds the bare name, which is looked
            ' up upper-cased in vars.
            Dim matches As MatchCollection = Regex.Matches(_str, placeholderPattern, RegexOptions.Singleline)

            For Each matched As Match In matches
                Dim tag As String = matched.Groups(0).Value   '{TAG}
                Dim value As String
                If vars.ContainsKey(matched.Groups(1).Value.ToUpper) Then
                    value = vars(matched.Groups(1).Value.ToUpper)
                Else
                    ' One unfilled placeholder blanks the whole element, which then shows as empty
                    ' in the joined message.
                    Return ""
                End If
                Select Case mySYS.config.getConfig("CPDLC.Source")
                    Case "HOPPIE"
                        ' HOPPIE wraps each value in @ signs, so {LEVEL} with "FL350" becomes
                        ' "@FL350@". Every occurrence of the same tag is replaced in one pass.
                        _str = Regex.Replace(_str, tag, "@" & value & "@")
                    Case Else
                        _str = Regex.Replace(_str, tag, value)
                End Select
            Next
            Return _str
        Catch ex As Exception
            mySYS.log.addlog("replaceVars: " & ex.ToString, clsLog2.Level.FATAL, _classname)
            Return ""
        End Try
    End Function
    Public Sub CPDLCLogoff()
        Try
            _atc.remove()
        Catch ex As Exception
            mySYS.log.addlog("Error processing CPDLC logoff. " & ex.ToString, clsLog2.Level.FATAL, _classname)
        End Try
    End Sub
    Public Sub CPDLCLogon(ByVal station As String, ByVal messageID As Integer, Optional ByVal request As Boolean = False)
        Try
            _atc.add(station, messageID, request)
            If _atc.isLogged Then
                mdlUtils.getHTML(String.Format("http://{0}:{1}/xml?query=acars&type=downlink&message=cpdlc.logon.response",
                                                          mySYS.config.getConfig("ProSim737.IPAddress"), mySYS.config.getConfig("ProSim737.Port")), True)

            End If
        Catch ex As Exception
            mySYS.log.addlog("Error processing CPDLC logon. " & ex.ToString, clsLog2.Level.FATAL, _classname)
        End Try

    End Sub
    Public Sub AddBlock(ByVal ref As String, ByVal value As String)

    End Sub
    Public Function Create()
        ' Drops the last two characters. _message must hold at least two, or Substring throws with
        ' no handler here.
        _message = _message.Substring(0, _message.Length - 2)
        mySYS.log.addlog("CPDLC message created: " & _message, clsLog2.Level.INFO, _classname)
        Return _message
    End Function

    Private Function loadElements() As Boolean
        Try
            mySYS.log.addlog("Loading message elements...", clsLog2.Level.DEBUG, _classname)
            Dim CPDLCmessagesFile As String = Application.StartupPath & "/config/CPDLCMessages.xml"
            ' A missing file leaves the element table as it was and stops the service from
            ' starting.
            If mdlUtils.fileExists(CPDLCmessagesFile) Then
                Dim contents As String = System.IO.File.ReadAllText(CPDLCmessagesFile)
                _elements = New Dictionary(Of String, String)
                _elements.Clear()
                Dim xDoc As Xml.Linq.XDocument = Xml.Linq.XDocument.Parse(contents)
                ' The root element must be <CPDLC>, and each child needs id and content
                ' attributes.
                Dim xElements As List(Of Xml.Linq.XElement) = xDoc.Element("CPDLC").Elements.ToList
                For Each element As Xml.Linq.XElement In xElements
                    mySYS.log.addlog(String.Format("Loading CPDLC element: {0}", element.ToString), clsLog2.Level.DEBUG, _classname)

                    ' A repeated id overwrites the earlier entry, so the last one in the file
                    ' wins.
                    _elements(CStr(element.Attribute("id"))) = CStr(element.Attribute("content"))
                Next
                mySYS.log.addlog("Elements loaded!", clsLog2.Level.DEBUG, _classname)
                Return True
            Else
                mySYS.log.addlog("Elements File not found!", clsLog2.Level.DEBUG, _classname)
                Return False
            End If
        Catch ex As Exception
            mySYS.log.addlog("Unable to load CPDLC message file: " & ex.ToString, clsLog2.Level.FATAL, _classname)
            Return False
        End Try
    End Function
    Private Function startService() As Boolean
        Return loadElements()
    End Function
    ''' <summary>
    ''' Each tick, every 1000 ms, starts a new thread. It is marked background so it does not keep
    ''' the process alive at exit.
    ''' </summary>
    Private Sub service() Handles serviceTimer.Elapsed
        Dim thread As New System.Threading.Thread(AddressOf serviceThread)
        thread.IsBackground = True
        thread.Start()
    End Sub

    Private Sub serviceThread()

    End Sub
    Public Sub processUplink(ByVal msg As CPDLCMessage)
        Try
            Dim uplink As String = ""
            ' Fixed-width uplink record: MIN right-aligned in 4 columns (7 becomes "   7"), status
            ' in 10, then timestamp, originator, response and text.
            uplink &= msg.MIN.ToString.PadLeft(4)
            uplink &= "OPEN".PadLeft(10)
            uplink &= mdlDateUtils.formatTimestamp(Now, False)
            uplink &= msg.Originator
            ' Enum ToString gives the member name, not its number, so this field reads "WU", "AN",
            ' " R", "NE", " Y" or " N".
            uplink &= msg.Response.ToString.PadLeft(2)
            uplink &= msg.Content
            Dim acars As New clsMessages.DataLinkMessage
            With acars
                .direction = clsMessages.DataLinkMessage.messageDirection.UPLINK
                .ProSimMessageID = "cpdlc.uplink.message"
                .type = clsMessages.DataLinkMessage.messageType.CPDLC
                .rawContent = uplink
                .textContent = msg.Content
            End With
            mySYS.prosim.send2CDU(acars)
        Catch ex As Exception
            mySYS.log.addlog(String.Format("Unable to process CPDLC uplink message: ") & ex.ToString, clsLog2.Level.FATAL, _classname)
        End Try

    End Sub
    Public Sub processDownlink()
        Try

        Catch ex As Exception
            mySYS.log.addlog(String.Format("Unable to process CPDLC downlink message: ") & ex.ToString, clsLog2.Level.FATAL, _classname)
        End Try
    End Sub

    ''' <summary>
    ''' One CPDLC message: header fields plus up to five elements rendered from templates.
    ''' </summary>
    Public Structure CPDLCMessage
        Structure Element
            Public id As String
            Public content As Dictionary(Of String, String)
        End Structure
        Public Originator As String
        Public CALLSIGN As String
        Public MRN As Integer
        Public MIN As Integer
        Public Content As String
        Public isResponse As Boolean
        Public Response As ResponseType
        Public expectedResponse As String
        Public elements As ArrayList
        Public Sub addElement(element As String, vars As Dictionary(Of String, String))
            Try
                If IsNothing(elements) Then
                    elements = New ArrayList()
                End If
                ' A message holds at most five elements; further ones are dropped without notice.
                If elements.Count < 5 Then
                    elements.Add(New CPDLCMessage.Element With {.id = element, .content = vars})
                End If
            Catch ex As Exception

            End Try
        End Sub
        Enum ResponseType
            WU = 0
            AN = 1
            R = 2
            NE = 3
            Y = 4
            N = 5
        End Enum
        Public Overrides Function ToString() As String
            Try
                Dim rendered As ArrayList = New ArrayList
                For Each e As CPDLCMessage.Element In elements
                    rendered.Add(clsCPDLC.replaceVars(e.id, e.content))
                Next
                ' Elements render in the order added and are joined with ", "; any failure yields
                ' an empty string.
                Return String.Join(", ", rendered.ToArray)
            Catch ex As Exception
                Return ""
            End Try
        End Function
    End Structure

End Class
