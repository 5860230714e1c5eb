Option Compare Text

Imports ProSimUtils.ProSimUtilsCore

Imports System.Text.RegularExpressions
Imports System.Web

Partial Public Class clsACARS
    Private _Position_Updater As clsPositionUpdaterService   'ACARS POSITION UPDATER SERVICE THREAD
    Private _HTTP_Message_Transmitter As clsHTTP_Message_TransmitterService
    Private Shared _module As String = "ACARS"                          'MODULE NAME FOR LOGGING PORPOUSES
    Public WithEvents currentFlight As clsACARSFlight
    Private _WB As clsWeightAndBalance
    Public VARS As _VARS
    Public Info As _INFO
    Public printer As clsPrinter
    Public sensors As clsSensors
    Public OOOI As clsOOOI
    ''' <summary>
    ''' An exception at any step is logged as FATAL and stops construction there. Members after that
    ''' step stay Nothing, and the object is still returned.
    ''' </summary>
    Public Sub New()
        Try
            log.addlog("Loading ACARS module...", clsLog2.Level.INFO, _module)
            'INITIALIZE SENSORS STUFF
            sensors = New clsSensors

            OOOI = New clsOOOI

            'INITIALIZE PRINTER STUFF
            printer = New clsPrinter

            'INIT FLIGHT (ACARS) DATA
            currentFlight = New clsACARSFlight

            'INITIALIZE VARS AND INFO
            VARS.reset()
            'HTTP MESSAGING
            _Position_Updater = New clsPositionUpdaterService
            _HTTP_Message_Transmitter = New clsHTTP_Message_TransmitterService

            'INIT DEFAULT MESSAGES THAT AUTOMATIC REPORTS WILL USE
            config.ACARS.ACARSMessages.setDefault()

            'CUSTOM MESSAGES
            If config.getConfig("ACARS.SendToCustomServer") Then
                ' Custom messages are applied after the defaults, and only when SendToCustomServer
                ' is on.
                config.ACARS.customACARSMessages.setCustom()
            End If
        Catch ex As Exception
            log.addlog(ex.ToString, clsLog2.Level.FATAL, _module)
        End Try
    End Sub

    ''' <summary>
    ''' Asks ProSim to downlink the ETA message. The HTTP reply is discarded.
    ''' </summary>
    Public Sub updateETA()
        Try
            Dim request As String = "http://" & config.getConfig("ProSim737.IPAddress") & ":" & config.getConfig("ProSim737.Port") & "/xml?query=acars&type=downlink&message=aoc.send.eta"
            log.addlog("Asking ProSim for ETA...", clsLog2.Level.DEBUG, _module)
            getHTML(request, True)

        Catch ex As Exception
            handleException(ex, _module, "updateETA")
        End Try

    End Sub

    ''' <summary>
    ''' Sends an INIT, DELAY or POST advisory uplink to ProSim, in any case. Any other type sends
    ''' nothing but is still logged as set.
    ''' </summary>
    Private Sub setAdvisory(ByVal type As String)
        type = type.ToUpper

        Try

            Select Case type
                Case "INIT"
                    'INVOKE OCA FORWARD
                    getHTML("http://" & config.getConfig("ProSim737.IPAddress") & ":" & config.getConfig("ProSim737.Port") & "/xml?query=acars&type=uplink&message=aoc.advisory.initialize&content=", True)
                    'BUILD AS A UPLINK MESSAGE AND SEND TOT HE OCA
                Case "DELAY"
                    getHTML("http://" & config.getConfig("ProSim737.IPAddress") & ":" & config.getConfig("ProSim737.Port") & "/xml?query=acars&type=uplink&message=aoc.advisory.delay&content=", True)
                Case "POST"
                    getHTML("http://" & config.getConfig("ProSim737.IPAddress") & ":" & config.getConfig("ProSim737.Port") & "/xml?query=acars&type=uplink&message=aoc.advisory.post&content=", True)
            End Select
            log.addlog(type & " ADVISORY SET", clsLog2.Level.INFO, _module)
        Catch ex As Exception
            handleException(ex, _module, "setAdvisory")
        End Try


    End Sub
    ''' <summary>
    ''' Handles one cockpit request, either a "command" or a "message" query but not both. Returns
    ''' the reply body. Any exception gives "ERROR".
    ''' </summary>
    Public Function ProcessHTTPRequest(ByVal request As Uri) As String

        Dim commandRequest As Boolean = False
        Dim messageRequest As Boolean = False

        Try
            'DETERMINE QUERY TYPE
            Dim command As String = HttpUtility.ParseQueryString(request.Query).Get("command")
            Dim message As String = HttpUtility.ParseQueryString(request.Query).Get("message")

            'INCOMING COMMAND QUERY
            If command <> "" Then
                ' Get returns Nothing for a missing key, and "<>" treats Nothing as "", so a
                ' missing parameter and an empty one are both ignored.
                commandRequest = True
            End If

            'INCOMING MESSAGE QUERY
            If message <> "" Then
                messageRequest = True
            End If

            If messageRequest And commandRequest Then
                Return "COMMAND AND MESSAGE CANNOT BE USED TOGETHER"
            End If

            'COMMANDS --------------------------------------------->>>
            If commandRequest Then

                ' Option Compare Text makes Select Case and "=" on strings case-insensitive in
                ' this file. ToLower and ToUpper on a selector do not change which case matches.
                Select Case command.ToLower
                    Case "fmsreset"
                        FMS.resetFMS()

                        Return ""
                    Case "initialize"
                        Dim myInit As New clsACARS.clsINIT
                        myInit.UpdateInit()
                        If myInit.Result Then
                            Return myInit.getInitString
                        Else
                            Return "E"
                        End If
                    Case "sensors"
                        sensors.updateSensors()
                        Return sensors.getSensors
                    Case "oooi"
                        ' The times come from convertTimes, so this shows the values from the
                        ' latest getOOOI call.
                        Dim data As String = "<pre>"
                        data &= "OUT: " & If(ACARS.VARS._OUT = Nothing, "--:--", ACARS.VARS._OUT) & vbCrLf
                        data &= "OFF: " & If(ACARS.VARS._OFF = Nothing, "--:--", ACARS.VARS._OFF) & vbCrLf
                        data &= "ON: " & If(ACARS.VARS._ON = Nothing, "--:--", ACARS.VARS._ON) & vbCrLf
                        data &= "IN: " & If(ACARS.VARS._IN = Nothing, "--:--", ACARS.VARS._IN) & vbCrLf
                        data &= "FLIGHT TIME: " & ACARS.VARS._FLIGHTTIME & vbCrLf
                        data &= "BLOCK TIME: " & ACARS.VARS._BLOCKTIME & vbCrLf
                        data &= "</pre>"

                        Return data
                    ' The reply stays empty unless the configured source fills the flight and
                    ' currentFlight is loaded. An unknown source leaves it empty.
                    Case "aoc.preflight.init.auto"
                        'HTTP://127.0.0.1/acars/?command=aoc.preflight.init.auto&ref=123456789AB
                        Dim _ref As String = HttpUtility.ParseQueryString(request.Query).Get("ref")
                        Dim _outgoingMessage As String = ""


                        'VALIDATE REF
                        uplinkMessage(_outgoingMessage)

                        'IF FLIGHT INFORMATION IS OK PRINT IT IN TO ACARS PRINTER 
                        Select Case config.getConfig("ACARS.SourceAOCINIT").ToLower
                            Case "pfpx"

                                If mySYS.PFPX.getService(currentFlight, _ref, Nothing) Then
                                    _outgoingMessage = currentFlight.output
                                End If

                            Case "va"

                                If mySYS.VA.getService(currentFlight) Then
                                    _outgoingMessage = currentFlight.output
                                End If

                            Case "ivao"

                                If mySYS.IVAO.getService(currentFlight) Then
                                    _outgoingMessage = currentFlight.output
                                End If

                            Case "vatsim"

                                If mySYS.VATSIM.getService(currentFlight) Then
                                    _outgoingMessage = currentFlight.output
                                End If

                        End Select


                        If currentFlight.isLoaded Then
                            Return _outgoingMessage
                        Else
                            Return ""
                        End If

                    Case "aoc.request.fpl.load"
                        'VALIDATE INPUT AND LOAD FLIGHT

                        'QUICK LOAD FLIGHT IF ALREADY IN CACHE
                        Dim quickRoute As String = ""
                        Dim sameFlight As Boolean

                        'VALIDATION
                        Dim resultList As Dictionary(Of String, String)

                        resultList = validateHTTPRequest(request, New String() {"flightno", "dep", "arr", "day"}, False, True)

                        If CBool(resultList("result")) Then

                            'CHECK IF THERE IS A FLIGHT IN CACHE
                            Dim dep As String = resultList("dep").ToUpper
                            Dim arr As String = resultList("arr").ToUpper
                            Dim flightNo As String = resultList("flightno").ToUpper
                            Dim day As String = resultList("day").ToUpper

                            'CHECK IF FLIGHT IN ACARS MATCHES PARAMETERS
                            sameFlight = (dep = currentFlight.Origin) And (arr = currentFlight.Destination) And (day = currentFlight.DAY) And currentFlight.FlightNumber.Contains(flightNo)

                            ' A cache hit needs origin, destination and day equal, ignoring case,
                            ' and the loaded flight number to contain the requested one: "123"
                            ' matches "XYZ123". Contains is case-sensitive, which is why flightNo
                            ' is uppercased.
                            If sameFlight Then
                                log.addlog("Flight already in cache. Using it.", clsLog2.Level.DEBUG, _module)
                            Else
                                ' Only a cache miss requires dep, arr and flightno; day is not
                                ' checked here.
                                log.addlog("Flight not in cache, loading it first", clsLog2.Level.DEBUG, _module)
                                'CHECK REQUIRED PARAMETERS
                                If dep = "" Or arr = "" Or flightNo = "" Then
                                    log.addlog("REQUIRED DATA NOT AVAILABLE", clsLog2.Level.DEBUG, _module)
                                    Return ""
                                End If
                            End If


                            'GET ROUTE FROM SOURCE
                            Select Case config.getConfig("ACARS.SourceAOCINIT").ToUpper
                                Case "PFPX"
                                    If Not sameFlight Then
                                        mySYS.PFPX.getService(currentFlight, "", New ArrayList From {flightNo, dep, arr})
                                    End If

                                    quickRoute = mySYS.PFPX.getRoute(flightNo, True)
                                Case "VA"
                                    Dim result_var As Boolean = sameFlight
                                    If Not sameFlight Then
                                        result_var = mySYS.VA.getFlight(currentFlight, New ArrayList From {flightNo, dep, arr})
                                    End If

                                    If result_var Then
                                        quickRoute = mySYS.VA.getRoute(flightNo, False)
                                    Else
                                        Return ""
                                    End If

                                ' IVAO and VATSIM only look up a route. Only PFPX and VA load
                                ' currentFlight on a cache miss.
                                Case "IVAO"
                                    quickRoute = mySYS.IVAO.getRoute(flightNo, False)
                                Case "VATSIM"
                                    quickRoute = mySYS.VATSIM.getRoute(flightNo, False)
                                Case Else
                                    Return ""
                            End Select

                            Return uplinkMessage(quickRoute)
                        Else
                            Return resultList("errorMessage")
                        End If
                    Case "aoc.request.fpl.accept"
                        'FROM THE FMS PAGE 1
                        'SAVE THE ROUTE SO ITS NOT LOST
                        prosim.acceptRoute()
                        Return ""

                    ' Always replies "". The loadsheet reaches the cockpit through
                    ' uplinkLoadSheet, not through this reply. Without a loaded flight, nothing is
                    ' requested.
                    Case "aoc.preflight.loadsheet.request"
                        Dim _outgoingMessage As String = ""
                        'CHECK IF A FLIGHT IS LOADED
                        If currentFlight.isLoaded Then
                            'REQUEST LOADSHEET FROM SOURCE

                            Select Case config.getConfig("ACARS.SourceLOADSHEET").ToLower
                                Case "pfpx"
                                    _outgoingMessage = mySYS.PFPX.getTemplate(currentFlight.FlightNumber, "pfpx.loadsheet.txt")
                                    mySYS.PFPX.uplinkLoadSheet(_outgoingMessage)
                                Case "hoppie"
                                    _outgoingMessage = getHTML(String.Format("http://127.0.0.1:{0}/hoppie?type=datareq&packet=IDENT.lsh", mySYS.config.getConfig("General.WWWPort")), True)
                                    mySYS.hoppie.uplinkLoadSheet(_outgoingMessage)
                            End Select


                        Else
                            log.addlog("No flight loaded", clsLog2.Level.WARN, _module)
                        End If

                        'REQUEST REPLY DIRECTLY
                        Return ""

                    ' Ten fields, kg then lbs, each in the order EW, FUEL, PAYLOAD, ZFW, GW,
                    ' left-padded to 5: 50 characters when every value fits. PadLeft never
                    ' truncates, so a six-character value shifts every later field.
                    Case "weights"

                        Dim weightsReply As String = ""

                        weightsReply &= wholeNumber(mySYS.fs.aircraft.weights.EW.toKg).PadLeft(5, " ")
                        weightsReply &= wholeNumber(mySYS.fs.aircraft.weights.FUEL.toKg).PadLeft(5, " ")
                        weightsReply &= wholeNumber(mySYS.fs.aircraft.weights.PAYLOAD.toKg).PadLeft(5, " ")
                        weightsReply &= wholeNumber(mySYS.fs.aircraft.weights.ZFW.toKg).PadLeft(5, " ")
                        weightsReply &= wholeNumber(mySYS.fs.aircraft.weights.GW.toKg).PadLeft(5, " ")


                        weightsReply &= wholeNumber(mySYS.fs.aircraft.weights.EW.toLbs).PadLeft(5, " ")
                        weightsReply &= wholeNumber(mySYS.fs.aircraft.weights.FUEL.toLbs).PadLeft(5, " ")
                        weightsReply &= wholeNumber(mySYS.fs.aircraft.weights.PAYLOAD.toLbs).PadLeft(5, " ")
                        weightsReply &= wholeNumber(mySYS.fs.aircraft.weights.ZFW.toLbs).PadLeft(5, " ")
                        weightsReply &= wholeNumber(mySYS.fs.aircraft.weights.GW.toLbs).PadLeft(5, " ")

                        Return weightsReply

                    Case "wb" 'R7A&fuel=100000&ypax=244&fpax=12&bpax=16
                        Dim resultList As Dictionary(Of String, String)
                        Dim _CG As Double
                        Dim _TRIM As Double

                        resultList = validateHTTPRequest(request, New String() {"fuel", "ypax", "fpax", "bpax"}, True, True)

                        If CBool(resultList("result")) Then

                            Dim wing As New clsAircraft.clsWing(58.71, 672, 21, 27.2, 7.01)
                            Dim wb As New clsWeightAndBalance(85560, -9, wing)

                            ' Passengers at 168 lb: first class, business (rows 5-11), economy halved over the rear zones.
                            Dim f As Double = Val(resultList("fpax")), b As Double = Val(resultList("bpax")), y As Double = Val(resultList("ypax")), fuel As Double = Val(resultList("fuel"))
                            wb.addStation("FIRST", 33.4, 168 * f)
                            wb.addStation("5-11", 16.1, 168 * b)
                            wb.addStation("12-21", -9.7, 84 * y)
                            wb.addStation("22-30", -28, 84 * y)
                            wb.addStation("FWD CARGO", 24.7, 6414)
                            wb.addStation("AFT CARGO", -34.4, 8743)
                            wb.addStation("FUEL", -9.7, fuel)

                            _CG = wb.calculateCG
                            ' "##.##" drops leading zeros: 0.5 formats as ".5" and 0 as "". The CG
                            ' string handed to macToTrim and the reply can be shorter than
                            ' expected.
                            _TRIM = wb.macToTrim(10, _CG.ToString("##.##"), New mdlUtils.Weight With {.lbs = 85560 + 6414 + 8743 + fuel + 168 * (f + b + y)})

                        Else
                            Return resultList("errorMessage")
                        End If

                        Return String.Format("CG {0} - TRIM {1}", _CG.ToString("##.##"), _TRIM.ToString("##.##"))
                    Case "loadsheet"

                        log.addlog("Sending request to HOPPIE...", clsLog2.Level.VERB, _module)

                        Dim query, output As String

                        query = "http://" & config.getConfig("General.IP") & ":" & config.getConfig("General.WWWPort") & "/hoppie?type=datareq&packet=IDENT.lsh"
                        output = getHTML(query, True)

                        Return output

                    Case "eta"
                        'https://127.0.0.1/acars/?command=eta&value=0023
                        Dim time As String = HttpUtility.ParseQueryString(request.Query).Get("value")
                        ' "0023.5" keeps the part before the first dot, "0023". A value with no
                        ' dot passes through whole, because Split returns it as the only element.
                        If InStr(".", time) > -1 Then
                            time = Split(time, ".")(0)
                        End If
                        log.addlog("ETA: " & time, clsLog2.Level.DEBUG, _module)

                        ' updateOOOI reads _ETA to choose QE or QF over QA or QB.
                        VARS._ETA = time

                        Return ""

                    Case "dispatch.insertflight"
                        Dim origin As String = HttpUtility.ParseQueryString(request.Query).Get("origin")
                        Dim destination As String = HttpUtility.ParseQueryString(request.Query).Get("destination")
                        Dim flightNumber As String = HttpUtility.ParseQueryString(request.Query).Get("flightno")
                        Dim route As String = HttpUtility.ParseQueryString(request.Query).Get("route")


                        ' Each setter raises FlightUpdated only when its value changes. load then
                        ' tries the full route and falls back to a direct one.
                        currentFlight.Origin = origin
                        currentFlight.Destination = destination
                        currentFlight.FlightNumber = flightNumber
                        currentFlight.Route = route

                        currentFlight.load()

                        ' isLoaded is also True after the direct fallback, so "FLIGHT LOADED" can
                        ' mean only the direct route was accepted.
                        If currentFlight.isLoaded Then
                            Return "<PRE/>FLIGHT LOADED"
                        Else
                            Return "<PRE/>FLIGHT NOT LOADED"
                        End If

                    Case Else
                        Return "COMMAND INVALID"
                End Select
            End If

            'COMMANDS <<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<<

            If messageRequest Then

                Select Case message.ToUpper
                    Case "5D"                   'ATIS POST TO VHF

                        log.addlog("Processing ATIS request", clsLog2.Level.INFO, _module)
                        Dim resultList As Dictionary(Of String, String)

                        resultList = validateHTTPRequest(request, New String() {"airport", "type", "mode"}, False, True)

                        If CBool(resultList("result")) Then

                            Dim _airport As String = resultList("airport").ToUpper
                            ' Decoded, lowercased and stripped of every non-word character, so
                            ' "Single Report" and "single-report" both become "singlereport".
                            Dim _atisType As String = Regex.Replace(HttpUtility.UrlDecode(resultList("type").ToLower), "[^\w]", "")
                            Dim _mode As String = Regex.Replace(HttpUtility.UrlDecode(resultList("mode").ToLower), "[^\w]", "")

                            Select Case _mode
                                Case "autoupdatestart"
                                    ATIS.startMonitor(_airport)
                                Case "autoupdatestop"
                                    ATIS.stopMonitor()
                                Case "singlereport"
                                    ATIS.singleATIS(_airport)
                            End Select
                            ' An unrecognised mode does nothing but still replies "".
                            Return ""
                        Else
                            Return resultList("errorMessage")
                        End If
                        'https://127.0.0.1/acars/?message=5d&v=1&mode=singlereport&airport=%3c^&type=departing

                    Case "2S"

                        log.addlog("Processing WEATHER request", clsLog2.Level.INFO, _module)
                        Dim station1 As String = HttpUtility.ParseQueryString(request.Query).Get("station1")
                        Dim station2 As String = HttpUtility.ParseQueryString(request.Query).Get("station2")
                        Dim station3 As String = HttpUtility.ParseQueryString(request.Query).Get("station3")
                        Dim metar As String = HttpUtility.ParseQueryString(request.Query).Get("metar")
                        Dim taf As String = HttpUtility.ParseQueryString(request.Query).Get("taf")
                        Dim arWeatherInput As New ArrayList

                        Dim retVal As String = ""

                        arWeatherInput.Add(station1)
                        arWeatherInput.Add(station2)
                        arWeatherInput.Add(station3)

                        ' Only "SEL", in any case, selects METAR or TAF. Absent stations are added
                        ' as Nothing. With neither selected, an empty string is uplinked.
                        If metar = "SEL" Then
                            retVal &= WeatherService.getMETAR(arWeatherInput) & vbCrLf
                        End If

                        If taf = "SEL" Then
                            retVal &= WeatherService.getTAF(arWeatherInput) & vbCrLf
                        End If

                        WeatherService.uplinkWeather(retVal)

                        Return ""

                    Case "B1" 'http://localhost/ACARS/?message=B1&id=ABC123&entry=ORRSA&time=1030&mach=825&fl=350&facility=CZQX

                        log.addlog("Processing OCEANIC CLEARANCE request", clsLog2.Level.INFO, _module)

                        'VALIDATION STEPS
                        Dim resultDict As Dictionary(Of String, String)
                        ' "ACK" is returned whatever the validation result. CLX checks "result"
                        ' itself and queues nothing when validation failed.
                        resultDict = validateHTTPRequest(request, New String() {"id", "entry", "time", "mach", "fl", "facility", "rem1", "rem2"}, False, True)

                        'IF VALIDATION IS SUCCESSFULL
                        clsClearances.CLX(resultDict)
                        Return "ACK"

                    Case "B3" 'http://localhost/ACARS/?message=B1&id=ABC123&ac=A320&ori=LSGG&dest=LPFR&gate=G29&facility=REYKJAVIK&atis=F&rem1=NO_RESTRICTIONS

                        log.addlog("Processing DEPARTURE CLEARANCE request", clsLog2.Level.INFO, _module)

                        'VALIDATION STEPS
                        Dim resultDict As Dictionary(Of String, String)
                        resultDict = validateHTTPRequest(request, New String() {"id", "ac", "ori", "dest", "gate", "facility", "atis", "rem1", "rem2"}, False, True)

                        'IF VALIDATION IS SUCCESSFULL
                        clsClearances.CLD(resultDict)
                        Return "ACK"

                    ' Acknowledged with no further action.
                    Case "B4"

                        Return "ACK"
                    Case Else
                        Return "INVALID MESSAGE ID"

                End Select
            End If

            ' Reached only when neither parameter is present, because every command and message
            ' branch returns.
            log.addlog("Invalid query: " & request.ToString, clsLog2.Level.ERROR, _module)
            Return "INVALID QUERY"
        Catch ex As Exception
            log.addlog("ProcessHTTPRequest: cannot process request (" & request.ToString & "): " & ex.ToString, clsLog2.Level.FATAL, _module)
            Return "ERROR"
        End Try

    End Function

    'FLIGHT HELD BY ACARS
    Public Class clsACARSFlight
        ''' <summary>
        ''' FlightUpdated comes from the FlightNumber, TailNumber, Origin, Destination and Route
        ''' setters; STD and DAY change silently. FMSLoaded fires after every load, successful or
        ''' not.
        ''' </summary>
        Public Event FlightUpdated()
        Public Event FMSLoaded()

        Private _isLoaded As Boolean = False
        Private _FlightNumber As String = ""
        Private _TailNumber As String
        Private _Origin As String = ""
        Private _Destination As String = ""
        Private _STD As String
        Private _DAY As String = ""
        Private _Route As String

        Public Property isLoaded As Boolean
            Get
                Return _isLoaded
            End Get
            Set(value As Boolean)
                _isLoaded = value
            End Set
        End Property

        Public Property FlightNumber As String
            Get
                Return _FlightNumber
            End Get
            Set(value As String)
                ' Compared before trimming and, under Option Compare Text, without regard to case.
                ' Changing "abc" to "ABC" raises nothing and keeps "abc". " ABC" against a stored
                ' "ABC" raises FlightUpdated although the stored value stays the same.
                If value <> _FlightNumber Then
                    _FlightNumber = Trim(value)
                    RaiseEvent FlightUpdated()
                End If
            End Set
        End Property

        Public Property TailNumber As String
            Get
                Return _TailNumber
            End Get
            Set(value As String)
                If value <> _TailNumber Then
                    _TailNumber = Trim(value)
                    RaiseEvent FlightUpdated()
                End If
            End Set
        End Property

        Public Property Origin As String
            Get
                Return _Origin
            End Get
            Set(value As String)
                If value <> _Origin Then
                    _Origin = Trim(value)
                    RaiseEvent FlightUpdated()
                End If
            End Set
        End Property

        Public Property Destination As String
            Get
                Return _Destination
            End Get
            Set(value As String)
                If value <> _Destination Then
                    _Destination = Trim(value)
                    RaiseEvent FlightUpdated()
                End If
            End Set
        End Property

        Public Property STD As String
            Get
                Return _STD
            End Get
            Set(value As String)
                _STD = value
            End Set
        End Property

        Public Property DAY As String
            Get
                Return _DAY
            End Get
            Set(value As String)
                _DAY = value
            End Set
        End Property

        Public Property Route As String
            Get
                Return _Route
            End Get
            Set(value As String)
                If value <> _Route Then
                    _Route = Trim(value)
                    RaiseEvent FlightUpdated()
                End If
            End Set
        End Property

        Public Function isComplete() As Boolean
            ' TailNumber and Route start as Nothing, which equals "" in this comparison, so a
            ' flight counts as complete only once both are set. STD and DAY are not required.
            If Not _FlightNumber = "" And Not _TailNumber = "" And Not _Origin = "" And Not _Destination = "" And Not _Route = "" Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Plain concatenation with no separators. DAY "15", STD "1030", LSGG, LPFR and ABC123 give
        ''' "151030LSGGLPFRABC123". An unset STD adds nothing.
        ''' </summary>
        Public Function output() As String
            Dim retVal As String = ""
            retVal &= _DAY
            retVal &= _STD
            retVal &= _Origin
            retVal &= _Destination
            retVal &= _FlightNumber
            Return retVal
        End Function

        Public Overrides Function ToString() As String
            Dim retVal As String = ""
            retVal = String.Format("Flight Number: {0} Tail Number: {1} Origin: {2} Destination: {3} {4}Route: {5}", _FlightNumber, _TailNumber, _Origin, _Destination, vbCrLf, _Route)
            Return retVal
        End Function

        Public Sub load()
            Dim fmsRoute As String = ""
            resetRoute()
            fmsRoute = String.Format("{0} {1} {2}", Origin, Route, Destination)
            ' First attempt: "ORIGIN ROUTE DESTINATION", which must also pass validateRoute.
            If loadRoute(fmsRoute, True) Then
                _isLoaded = True
                RaiseEvent FMSLoaded()
            Else
                'FALL BACK TO A DIRECT ROUTE
                fmsRoute = String.Format("{0} {1}", Origin, Destination)
                ' The direct fallback skips validation. FMSLoaded is raised even when this also
                ' fails, so handlers must read isLoaded.
                _isLoaded = loadRoute(fmsRoute, False)
                RaiseEvent FMSLoaded()
            End If
        End Sub

        ''' <summary>
        ''' The route is saved to company routes first. With validate, validateRoute must return 0
        ''' before acceptRoute. acceptRoute's result becomes the load result.
        ''' </summary>
        Private Function loadRoute(ByVal fmsRoute As String, Optional ByVal validate As Boolean = True) As Boolean
            If mySYS.prosim.saveRouteToCompanyRoutes(fmsRoute) Then
                If validate Then
                    If mySYS.prosim.validateRoute() = 0 Then
                        Return mySYS.prosim.acceptRoute()
                    End If
                Else
                    Return mySYS.prosim.acceptRoute()
                End If
            End If
            Return False
        End Function

        Private Sub resetRoute()
        End Sub
    End Class

    'STRUCTURE FOR HOLDING ACARS VARIABLES SUCH AS OUT, OFF, ON, IN, FOB ETC..
    Public Structure _VARS
        ''' <summary>
        ''' _VARS is a value type, so writes must go through the field itself (ACARS.VARS._ETA =
        ''' ...). Changes to a copy in a local variable are not shared.
        ''' </summary>
        Dim _OUT, _OFF, _ON, _IN As String
        Dim _FOB As String
        Dim _ETA As String
        Dim _BLOCKTIME As String
        Dim _FLIGHTTIME As String

        Public Sub reset()
            _OUT = ""
            _OFF = ""
            _ON = ""
            _IN = ""
            _FOB = ""
            _ETA = ""
            _BLOCKTIME = ""
            _FLIGHTTIME = ""
        End Sub
    End Structure
    'INFO OF FLIGHT
    Public Structure _INFO
        Dim status As Integer
        Dim message As String
        ''' <summary>
        ''' Returns only message; status is not included. A Nothing message gives "".
        ''' </summary>
        Public Function lblStatus() As String
            Dim retVal As String = ""
            retVal &= message

            Return retVal
        End Function
    End Structure

    ''' <summary>
    ''' Builds the fixed-width configuration string for the "initialize" command. Callers read
    ''' Result after UpdateInit.
    ''' </summary>
    Public Class clsINIT
        Dim moduleName As String = "ACARS.INIT"
        Public Identification As String
        Public ICAO As String
        Public IATA As String
        Public progID As String

        Public appVersion As String
        Public appDate As String

        Public CPDLCHMI, TODCLDCSource As String
        Public ServerAddress, ServerPort As String
        Public COMAdvisory As String
        Public TOPCATWU As String

        Public CPDLCSource As Char

        Public Result As Boolean

        Public CPDLC, Hoppie, IVAO, VATSIM, TOPCAT As Boolean
        Public onlineNetwork As Boolean 'JUST IVAO AND VATSIM
        Public SATCOM As Boolean

        Public Function UpdateInit() As Boolean
            Try
                'INITIALIZE CONFIGURATION OPCIONS'

                'COMMS FLOW CONTROL + CPDLC

                CPDLC = config.getConfig("General.CPDLCEnabled")
                Hoppie = config.getConfig("General.HOPPIEEnabled")
                IVAO = config.getConfig("General.IVAOEnabled")
                VATSIM = config.getConfig("General.VATSIMEnabled")
                ' Set when either IVAO or VATSIM is enabled.
                onlineNetwork = (IVAO Or VATSIM)
                TOPCAT = config.getConfig("General.TOPCATEnabled")
                SATCOM = config.getConfig("ACARS.SATCOMEnabled")

                Identification = config.getConfig("HOPPIE.Identification")

                appVersion = config.version.smallVersion
                appDate = config.version.smallDate
                progID = appVersion & " " & appDate
                ' Padded to 17 characters. Longer text is not cut and shifts every later field.
                progID = progID.PadRight(17, " ")

                TOPCATWU = config.getConfig("TOPCAT.WeightUnits").ToUpper

                ServerAddress = CStr(config.getConfig("General.IP")).PadRight(15, " ")
                ServerPort = CStr(config.getConfig("General.WWWPort")).PadRight(5, " ")

                ' Left then PadRight yields exactly 3 characters for ICAO and 2 for IATA, whatever
                ' the config holds.
                ICAO = Left(config.getConfig("ACARS.CompanyICAO"), 3).PadRight(3, " ")
                IATA = Left(config.getConfig("ACARS.CompanyIATA"), 2).PadRight(2, " ")

                Dim ComAdvisory_txt As String = ""
                'DATALINK SELECTION
                Select Case config.getConfig("ACARS.DATACom")
                    Case "VHF"
                        ComAdvisory_txt = config.ACARS.inactiveAdvisory.VHF
                    Case "HF"
                        ComAdvisory_txt = config.ACARS.inactiveAdvisory.HF
                    Case "SAT"
                        ComAdvisory_txt = config.ACARS.inactiveAdvisory.SAT '"SATCOM INACTIVE"
                    Case Else
                        ComAdvisory_txt = ""
                End Select

                ' With no arguments, String.Format still parses braces as format items, so the
                ' advisory text must not contain them. The result is padded to 24, never cut.
                COMAdvisory = String.Format(ComAdvisory_txt).PadRight(24, " ")
                ''SOURCE OF TOD AND CLD
                Select Case config.getConfig("ACARS.SourceTODCLDC")
                    Case "HOPPIE"
                        TODCLDCSource = "1"
                    Case "TOPCAT"
                        TODCLDCSource = "2"
                    Case Else '"SELF"
                        TODCLDCSource = "0"

                End Select

                '' CPDLC INFO STUFF
                Select Case config.getConfig("CPDLC.HMI")
                    Case "ROCKWELL/COLLINS"
                        CPDLCHMI = "RC"
                    Case "HONEYWELL"
                        CPDLCHMI = "HW"
                End Select


                'NETWORK DESTINATION

                Select Case config.getConfig("CPDLC.Source")
                    Case "HOPPIE"
                        CPDLCSource = "H"
                    Case "IVAO"
                        CPDLCSource = "I"
                    Case "VATSIM"
                        CPDLCSource = "V"
                End Select


                ' Result mirrors the return value; the "initialize" command reads Result.
                Result = True

                Return True

            Catch ex As Exception
                mdlUtils.handleException(ex, moduleName, "")
                Result = False
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Layout: "1", progID (17), printer flag, IP (15), port (5), DLNK or ACARS (6), eight
        ''' flags, advisory (24), ID mode, ICAO (3), IATA (2), four source names (10 each), then
        ''' weight units, TOD/CLD source, HMI and CPDLC source. When nothing overflows, 123
        ''' characters precede the weight units.
        ''' </summary>
        Public Function getInitString() As String

            Dim INIT As String = ""
            ' Identificanting number of enabled SATCOM data link systems before actual systems'
            INIT &= "1"
            INIT &= progID

            'ADD PRINTER INFO
            INIT &= If(CBool(config.getConfig("ACARS.PrinterEnabled")), "1", "0")

            INIT &= ServerAddress
            INIT &= ServerPort

            INIT &= If(CBool(config.getConfig("General.CPDLCEnabled")), "DLNK", "ACARS").PadRight(6, " ")
            INIT &= If(Hoppie, "1", "0")

            INIT &= If(CBool(config.getConfig("HOPPIE.MCDUApplication")), "1", "0")

            INIT &= If(CPDLC, "1", "0")
            INIT &= If(SATCOM, "1", "0")
            INIT &= If(onlineNetwork, "1", "0")
            INIT &= If(IVAO, "1", "0")
            INIT &= If(VATSIM, "1", "0")
            INIT &= If(TOPCAT, "1", "0")

            INIT &= COMAdvisory

            ' "FLIGHTID", in any case, gives 1; any other identification gives 2.
            INIT &= If(Identification = "FLIGHTID", "1", "2")

            INIT &= ICAO
            INIT &= IATA

            INIT &= WeatherService.weatherSource.ToUpper.PadRight(10, " ")

            'MESSAGES SOURCE
            INIT &= config.getConfig("ACARS.SourceLOADSHEET").ToUpper.PadRight(10, " ")
            INIT &= config.getConfig("ACARS.SourceAOCINIT").ToUpper.PadRight(10, " ")
            INIT &= config.getConfig("ACARS.SourceATIS").ToUpper.PadRight(10, " ")

            'TOPCAT
            INIT &= TOPCATWU
            INIT &= TODCLDCSource
            ' An HMI other than the two listed leaves CPDLCHMI Nothing, which adds nothing and
            ' shortens the string by two. An unmatched CPDLC source leaves CPDLCSource as the Char
            ' default, NUL.
            INIT &= CPDLCHMI
            INIT &= CPDLCSource

            Return INIT

        End Function
    End Class
    Public Class clsSensors
        Dim moduleName As String = "ACARS.SENSORS"

        Public engines As Boolean = False
        Public parkingBrake As Boolean = False
        Public landingGear As Boolean = False
        Public airborne As Boolean = False
        Public serviceDoors As Boolean = False
        Public entryDoors As Boolean = False
        Public gear As Boolean = False
        Public apu As Boolean = False

        Dim validData As Boolean

        Public Sub New()
            log.addlog("Initializing SENSORS...", clsLog2.Level.INFO, moduleName)
        End Sub
        Public Sub updateSensors()
            Try

                Dim query As String = "http://" & config.getConfig("ProSim737.IPAddress") & ":" & config.getConfig("ProSim737.Port") & "/xml?query=aircraft"
                'SEND REQUEST

                Dim xmlDoc As New Xml.XmlDocument

                'LOAD XML ANSWER
                Dim xmlSettings As New Xml.XmlReaderSettings With {.DtdProcessing = Xml.DtdProcessing.Ignore}
                Using xmlReader As Xml.XmlReader = Xml.XmlReader.Create(query, xmlSettings)
                    xmlDoc.Load(xmlReader)
                End Using
                'GET FIRST NODE
                Dim rootNode As Xml.XmlNode = xmlDoc.DocumentElement()
                'CHECK STATUS
                If rootNode.SelectSingleNode("/root/success").InnerText = "true" Then
                    ' The XPath paths are absolute, so the reply root must be <root>. Under Option
                    ' Compare Text, "true" here and in the checks below matches in any case.
                    Dim aircraftDoorNode As Xml.XmlNodeList = rootNode.SelectNodes("/root/answer/aircraft/door")
                    Dim _Fwd_entry, _Aft_Entry, _Fwd_Service, _Aft_Service, _Fwd_Cargo, _Aft_Cargo, _Equip As Boolean


                    ' Door flags are locals that start False on every call, so a door missing from
                    ' the reply counts as closed. Overwing doors match a case but change nothing.
                    For Each _pNode As Xml.XmlNode In aircraftDoorNode

                        Select Case _pNode.Attributes("name").InnerText
                            Case "Equip"
                                ' The Integer 1 or 0 converts to True or False on assignment to
                                ' the Boolean.
                                _Equip = If(_pNode.Attributes("open").InnerText = "true", 1, 0)
                            Case "Fwd entry"
                                _Fwd_entry = If(_pNode.Attributes("open").InnerText = "true", 1, 0)
                            Case "Left Fwd Overwing"

                            Case "Left Aft Overwing"
                            Case "Aft Entry"
                                _Aft_Entry = If(_pNode.Attributes("open").InnerText = "true", 1, 0)
                            Case "Fwd Service"
                                _Fwd_Service = If(_pNode.Attributes("open").InnerText = "true", 1, 0)
                            Case "Right Fwd Overwing"

                            Case "Right Aft Overwing"

                            Case "Aft Service"
                                _Aft_Service = If(_pNode.Attributes("open").InnerText = "true", 1, 0)
                            Case "Fwd Cargo"
                                _Fwd_Cargo = If(_pNode.Attributes("open").InnerText = "true", 1, 0)
                            Case "Aft Cargo"
                                _Aft_Cargo = If(_pNode.Attributes("open").InnerText = "true", 1, 0)
                        End Select
                    Next

                    Dim oldValue As Boolean
                    oldValue = serviceDoors
                    ' serviceDoors covers the cargo doors and the Equip door. The Fwd and Aft
                    ' Service doors count toward entryDoors below.
                    serviceDoors = _Aft_Cargo Or _Fwd_Cargo Or _Equip
                    If oldValue <> serviceDoors Then
                        log.addlog("SERVICE DOORS SENSOR STATE CHANGE: " & CStr(serviceDoors), clsLog2.Level.DEBUG, moduleName)
                    End If

                    oldValue = entryDoors
                    entryDoors = _Aft_Entry Or _Fwd_entry Or _Aft_Service Or _Fwd_Service

                    If oldValue <> entryDoors Then
                        log.addlog("ENTRY DOORS SENSOR STATE CHANGE: " & CStr(entryDoors), clsLog2.Level.DEBUG, moduleName)
                    End If


                    'SENSOR APU
                    Dim aircraftAPUNode As Xml.XmlNode = rootNode.SelectSingleNode("/root/answer/aircraft/APU")
                    oldValue = apu
                    apu = If(aircraftAPUNode.InnerText = "on", 1, 0)
                    If oldValue <> apu Then
                        log.addlog("APU STATE CHANGE: " & CStr(apu), clsLog2.Level.DEBUG, moduleName)
                    End If

                    'SENSOR Parking Brake
                    Dim aircraftBrakeNode As Xml.XmlNode = rootNode.SelectSingleNode("/root/answer/aircraft/parkingBrake")
                    oldValue = parkingBrake
                    parkingBrake = If(aircraftBrakeNode.InnerText = "true", 1, 0)
                    If oldValue <> parkingBrake Then
                        log.addlog("PARKING BRAKE STATE CHANGE: " & CStr(parkingBrake), clsLog2.Level.DEBUG, moduleName)
                    End If

                    'SENSOR AIRBORNE
                    Dim aircraftAirborneNode As Xml.XmlNode = rootNode.SelectSingleNode("/root/answer/aircraft/groundState")
                    ' groundState "true" means on the ground, so airborne is its inverse.
                    oldValue = airborne
                    'CONTRARY THEN IF GROUND STATE TRUE = AIRCRAFT GROUNDED'
                    airborne = If(aircraftAirborneNode.InnerText = "true", 0, 1)
                    If oldValue <> airborne Then
                        log.addlog("AIRBORNE STATE CHANGE: " & CStr(airborne), clsLog2.Level.DEBUG, moduleName)
                    End If

                    'SENSOR ENGINES
                    Dim aircraftEnginesNode As Xml.XmlNode = rootNode.SelectSingleNode("/root/answer/aircraft/engineState")
                    oldValue = engines
                    ' Either engine reported "On" sets the flag.
                    engines = If(aircraftEnginesNode.Attributes("engine1").InnerText = "On" Or aircraftEnginesNode.Attributes("engine2").InnerText = "On", 1, 0)
                    If oldValue <> engines Then
                        log.addlog("ENGINES STATE CHANGE: " & CStr(engines), clsLog2.Level.DEBUG, moduleName)
                    End If

                    'SENSOR LANDING GEAR
                    Dim aircraftGearNode As Xml.XmlNode = rootNode.SelectSingleNode("/root/answer/aircraft/gear")
                    oldValue = landingGear
                    landingGear = If(aircraftGearNode.InnerText = "down", 1, 0)
                    If oldValue <> landingGear Then
                        log.addlog("LANDING GEAR STATE CHANGE: " & CStr(landingGear), clsLog2.Level.DEBUG, moduleName)
                    End If

                    validData = True
                Else
                    validData = False
                End If
                'END UPDATE SENSORS'
            Catch ex As Exception
                handleException(ex, moduleName, "updateSensors")
                ' A missing node throws into here. Flags already updated earlier in the same pass
                ' keep their new values, and validData turns getSensors into "E".
                validData = False
            End Try
        End Sub

        Public Sub sendSensors()
            'SENDS SENSOR DATA TO THE ACARS SYSTEM
            Try
                ' Skipped while ProSim is CRITICAL.
                If mySYS.prosim.Info.status <> mdlUtils.STATUS.CRITICAL Then
                    Dim sensorString As String = getSensors() 'GET SENSOR STRING
                    log.addlog("Sending SENSORS: " & sensorString, clsLog2.Level.INFO, moduleName)
                    getHTML("http://" & config.getConfig("ProSim737.IPAddress") & ":" & config.getConfig("ProSim737.Port") & "/xml?query=acars&type=downlink&message=aoc.send.sensors", True)
                End If
            Catch ex As Exception
                handleException(ex, moduleName, "sendSensors")
            End Try
        End Sub
        Public Function getSensors() As String
            'RETURNS STRING WITH SENSOR INFO
            Try
                ' validData starts False, so "E" is returned until the first successful
                ' updateSensors.
                If validData Then
                    Dim arg As String = ""

                    ' Seven characters in this order: engines, parking brake, airborne, service
                    ' doors, entry doors, gear down, APU. Engines running, brake released, on
                    ' ground, doors closed, gear down and APU on give "1000011".
                    arg &= If(engines, "1", "0")
                    arg &= If(parkingBrake, "1", "0")
                    arg &= If(airborne, "1", "0")
                    arg &= If(serviceDoors, "1", "0")
                    arg &= If(entryDoors, "1", "0")
                    arg &= If(landingGear, "1", "0")
                    arg &= If(apu, "1", "0")

                    Return arg
                Else
                    Return "E"
                End If


            Catch ex As Exception
                handleException(ex, moduleName, "getSensors")
                Return "E"
            End Try
        End Function

        Public Sub dispose()
            Finalize()
        End Sub
    End Class
    Public Class clsOOOI
        ''' <summary>
        ''' Values 0 to 5 index array_evt in getOOOI, so order and numbering must stay in step with
        ''' that array. updateOOOI sets only OUT, OFF, ON and IN; RTG and TNG fall to its Case Else.
        ''' </summary>
        Enum OOOI
            _OUT = 0
            _OFF
            _ON
            _IN
            _RTG
            _TNG
        End Enum

        Dim moduleName As String = "ACARS.OOOI"
        Public result As Boolean
        Dim _OUT As Date
        Dim _OFF As DateTime
        Dim _ON As DateTime
        Dim _IN As DateTime
        Dim _BLOCKTIME, _FLIGHTTIME As DateTime
        Dim _BlockTimeStr, _FlightTimeStr As String
        ''' <summary>
        ''' A new instance starts in IN and waits for an OUT. previous stays -1 until the first
        ''' transition.
        ''' </summary>
        Public current As Integer = OOOI._IN      'DENOTES THE CURRENT EVENT WHEN TAKING THE OOOI REPORTS
        Public previous As Integer = -1
        Public delayAdvisory As Boolean = False

        Public Sub New()
            log.addlog("Initializing OOOI events...", clsLog2.Level.INFO, moduleName)
        End Sub


        'UPDATES CURRENT FLIGHT STATUS AND OOOI INFO
        'THIS EVENT IS RAISED EVERY X SECONDS
        Public Sub updateOOOI()
            Try

                ' One step per call at most: IN to OUT, OUT to OFF, OFF to ON, ON to IN, then
                ' round again. previous records the state just left.
                Select Case current 'CURRENT EVENT
                    ' A fresh instance starts in IN, so the first OUT fires once both door groups
                    ' read closed and the parking brake is released.
                    Case OOOI._IN 'IN
                        'NOW OUT
                        If Not mySYS.ACARS.sensors.serviceDoors And Not mySYS.ACARS.sensors.entryDoors And Not mySYS.ACARS.sensors.parkingBrake Then
                            previous = current
                            current = OOOI._OUT
                            _OUT = Now 'AVOID SCHD/NW/STD OPTIONS AND ONLY UPDATE STD
                            ' Re-arms the one-shot delay advisory for this departure.
                            delayAdvisory = False
                            ' OFF, ON and IN go back to Nothing (Date.MinValue), which
                            ' convertTimes turns into blanks, so the OUT report carries only the
                            ' new OUT time.
                            _OFF = Nothing
                            _ON = Nothing
                            _IN = Nothing
                            ' getOOOI calls PadLeft on both time strings, so they must hold ""
                            ' rather than Nothing before sendOOOI runs. This also clears the
                            ' previous leg's block and flight times from the report.
                            _BlockTimeStr = ""
                            _FlightTimeStr = ""
                            sendOOOI()
                            log.addlog("ACARS OUT EVENT", clsLog2.Level.INFO, moduleName)

                            Dim rte As String = mySYS.FMS.leg.Route
                            log.addlog("ROUTE: " & rte, clsLog2.Level.INFO, moduleName)
                            Dim uplinkAutoRTE As clsACARSMSG

                            ' Fuel and ETA reporting with a known ETA gives QE. Fuel without a
                            ' usable ETA gives QA. No fuel reporting gives QH, and ETA settings
                            ' are then ignored.
                            If config.getConfig("ACARS.SendFuel") Then
                                If config.getConfig("ACARS.SendETA") And (mySYS.ACARS.VARS._ETA <> "") Then
                                    uplinkAutoRTE = New clsACARSMSG("QE")
                                Else
                                    uplinkAutoRTE = New clsACARSMSG("QA")
                                End If
                            Else
                                uplinkAutoRTE = New clsACARSMSG("QH")
                            End If

                            uplinkAutoRTE.dispose()


                            ' The INIT advisory is requested only while the FMS status is not OK.
                            If FMS.Info.status <> mdlUtils.STATUS.OK Then 'CONDITION ADDED TO PREVENT MULTIPLE MESSAGES
                                mySYS.ACARS.setAdvisory("init")
                            End If

                            'GATE MONITOR STUFF
                            clsGateMonitor.clsStatus.Instance.fromEvent(clsGateMonitor.gateEvents.OUT)

                        End If

                    Case OOOI._OUT 'OUT
                        'NOW OFF

                        If mySYS.ACARS.sensors.airborne Then

                            previous = current
                            current = OOOI._OFF
                            _OFF = Now 'AVOID SCHD/NW/STD OPTIONS AND ONLY UPDATE STD
                            sendOOOI()
                            log.addlog("ACARS OFF EVENT", clsLog2.Level.INFO, moduleName)

                            Dim uplinkAutoOFF As clsACARSMSG

                            ' _ETA is set by the "eta" HTTP command; while it is empty, QB is
                            ' chosen instead of QF.
                            If config.getConfig("ACARS.SendETA") And (mySYS.ACARS.VARS._ETA <> "") Then
                                uplinkAutoOFF = New clsACARSMSG("QF")
                            Else
                                uplinkAutoOFF = New clsACARSMSG("QB")
                            End If

                            uplinkAutoOFF.dispose()
                            'GATE MONITOR STUFF
                            clsGateMonitor.clsStatus.Instance.fromEvent(clsGateMonitor.gateEvents.OFF)
                        End If

                        If (mySYS.ACARS.sensors.serviceDoors Or mySYS.ACARS.sensors.entryDoors) And mySYS.ACARS.sensors.parkingBrake Then
                        End If

                        'CHECK DELAY
                        If DateDiff(DateInterval.Minute, _OUT, Now) >= 20 And Not delayAdvisory Then
                            ' The delay check runs on every tick spent in OUT, including the tick
                            ' that has just moved to OFF. A takeoff detected 20 or more minutes
                            ' after OUT still raises the advisory on that tick. delayAdvisory
                            ' limits it to one per departure.
                            mySYS.ACARS.setAdvisory("delay")
                            delayAdvisory = True
                        End If

                    Case OOOI._OFF
                        If Not mySYS.ACARS.sensors.airborne Then 'NOW ON
                            previous = current
                            current = OOOI._ON
                            _ON = Now 'AVOID SCHD/NW/STD AND ONLY UPDATE STD
                            ' Later time first, the same order as the block time at IN. The flight
                            ' time is also copied into VARS for the "oooi" command.
                            _FlightTimeStr = ElapsedTime(_ON, _OFF)
                            mySYS.ACARS.VARS._FLIGHTTIME = _FlightTimeStr
                            sendOOOI()
                            log.addlog("ACARS ON EVENT", clsLog2.Level.INFO, moduleName)

                            'SEND AUTO MESSAGE
                            Dim uplinkAutoON As New clsACARSMSG("QC")
                            uplinkAutoON.dispose()

                            log.addlog("ACARS FLIGHT TIME: " & _FlightTimeStr, clsLog2.Level.INFO, moduleName)
                        End If

                    Case OOOI._ON 'ON
                        'NOW IN

                        If mySYS.ACARS.sensors.airborne Then

                        End If
                        ' IN needs the parking brake set and at least one door group open. The
                        ' airborne sensor plays no part here.
                        If (mySYS.ACARS.sensors.serviceDoors Or mySYS.ACARS.sensors.entryDoors) And mySYS.ACARS.sensors.parkingBrake Then
                            previous = current
                            current = OOOI._IN
                            _IN = Now
                            _BlockTimeStr = ElapsedTime(_IN, _OUT)
                            mySYS.ACARS.VARS._BLOCKTIME = _BlockTimeStr
                            sendOOOI()
                            log.addlog("ACARS IN EVENT", clsLog2.Level.INFO, moduleName)
                            Dim uplinkAutoIN As clsACARSMSG = New clsACARSMSG("QD")
                            uplinkAutoIN.dispose()
                            log.addlog("ACARS BLOCK TIME: " & _BlockTimeStr, clsLog2.Level.INFO, moduleName)
                            ' setAdvisory uppercases its argument, so "POST" and "post" are the
                            ' same.
                            mySYS.ACARS.setAdvisory("POST")
                        End If

                    Case Else
                        'TAXI, APPROACH/HOLDING
                End Select
                'END UPDATE OOOI'

            Catch ex As Exception
                handleException(ex, moduleName, "updateOOOI")
            End Try
        End Sub

        ''' <summary>
        ''' An unset Date equals Nothing (Date.MinValue) and maps to a Nothing string, which getOOOI
        ''' and the "oooi" command show as blank.
        ''' </summary>
        Public Sub convertTimes()
            Try
                'CONVERTS THE DATEANDTIME TYPE REPRESENTING EVENT TIMES TO STRING DISPLAYING HHMM GMT
                mySYS.ACARS.VARS._OUT = If(_OUT = Nothing, Nothing, formatTimestamp(_OUT, True))
                mySYS.ACARS.VARS._OFF = If(_OFF = Nothing, Nothing, formatTimestamp(_OFF, True))
                mySYS.ACARS.VARS._ON = If(_ON = Nothing, Nothing, formatTimestamp(_ON, True))
                mySYS.ACARS.VARS._IN = If(_IN = Nothing, Nothing, formatTimestamp(_IN, True))
            Catch ex As Exception
                handleException(ex, moduleName, "convertTimes: ")
            End Try

        End Sub
        Public Function getOOOI() As String
            'RETURNS STRING WITH ACARS INFO + OOOI EVENTS
            Dim array_evt As String() = New String() {"OUT", "OFF", "ON", "IN", "RTG", "TNG"}
            Try

                ' Refreshes VARS._OUT to VARS._IN, which the "oooi" command and replaceContent
                ' also read.
                convertTimes()

                Dim retVal As String = ""
                formatTimestamp(Now, True)

                ' Fixed-width reply: the 3-character event name, four time fields, then block and
                ' flight time padded to 4. A missing time becomes four spaces so later fields keep
                ' their columns. PadLeft never truncates, so a longer value shifts everything
                ' after it.
                retVal &= array_evt(current).PadRight(3, " ")
                ' For strings, "= Nothing" is also True for "", so values left as "" by VARS.reset
                ' are blanked just like Nothing.
                retVal &= If(mySYS.ACARS.VARS._OUT = Nothing, "    ", mySYS.ACARS.VARS._OUT)
                retVal &= If(mySYS.ACARS.VARS._OFF = Nothing, "    ", mySYS.ACARS.VARS._OFF)
                retVal &= If(mySYS.ACARS.VARS._ON = Nothing, "    ", mySYS.ACARS.VARS._ON)
                retVal &= If(mySYS.ACARS.VARS._IN = Nothing, "    ", mySYS.ACARS.VARS._IN)
                retVal &= _BlockTimeStr.PadLeft(4, " ")
                retVal &= _FlightTimeStr.PadLeft(4, " ")

                result = True
                Return retVal
            Catch ex As Exception
                handleException(ex, moduleName, "getOOOI")
                result = False
                Return ""
            End Try
        End Function

        Public Sub sendOOOI()
            'SENDS OOOI DATA TO ACARS SYSTEM
            Try
                ' Skipped while ProSim is CRITICAL. The OOOI state has already advanced, and this
                ' step is not sent again.
                If mySYS.prosim.Info.status <> mdlUtils.STATUS.CRITICAL Then
                    Dim oooiString As String = getOOOI()
                    log.addlog("Sending OOOI events: " & oooiString, clsLog2.Level.INFO, moduleName)
                    Dim oooiMessage As String = "http://" & config.getConfig("ProSim737.IPAddress") & ":" & config.getConfig("ProSim737.Port") & "/xml?query=acars&type=uplink&message=aoc.send.oooi&content=" & oooiString
                    getHTML(oooiMessage, True)
                End If
            Catch ex As Exception
                handleException(ex, moduleName, "sendOOOI")
            End Try
        End Sub
    End Class
    Public Class clsPrinter
        Dim _lineSize As Integer
        Dim _module As String = "ACARS.PRINTER"
        Friend printMessageContent As String
        Dim printPageHeading As String
        Dim printPageFooting As String
        Public virtualPrinter As _virtualPrinter
        Public Sub New()
            ' The virtual printer works without the device: ACARS.PrinterEnabled gates only the device print.
            log.addlog("Initializing printer " & mySYS.config.getConfig("ACARS.PrinterName"), clsLog2.Level.INFO, _module)
            printPageHeading = "ACARS BEGIN  " & vbLf
            printPageFooting = vbLf & "ACARS END" & vbLf
            ' virtualPrinter is created only if this setting is on at construction.
            ' printMessage re-reads the setting on every call, so the two must agree.
            If CBool(mySYS.config.getConfig("Advanced.EnableVirtualPrinter")) Then
                virtualPrinter = New _virtualPrinter
            End If
            _lineSize = CInt(mySYS.config.getConfig("ACARS.PrinterColumns"))
        End Sub

        Public Function ProcessHTTPRequest(ByVal request As System.Uri) As String

            'this function handles printer related commands from httpService
            Dim command As String = HttpUtility.ParseQueryString(request.Query).Get("command")

            Try
                ' command is Nothing when the parameter is missing. ToLower then throws, and the
                ' catch returns the error text.
                Select Case command.ToLower
                    Case "testpage"
                        Me.printTestPage()
                        Return ""
                    Case Else
                        Dim errMsg As String = "Invalid printer commmand: " & command
                        log.addlog(errMsg, clsLog2.Level.WARN, _module)
                        Return errMsg
                End Select
            Catch ex As Exception
                log.addlog("Error processing request: " & ex.ToString, clsLog2.Level.FATAL, _module)
                Return "Error processing request: " & ex.ToString
            End Try
        End Function

        ''' <summary>
        ''' Wraps LF-separated paragraphs to at most lineSize characters and cuts words longer than
        ''' a line. lineSize must be at least 1, since with 0 a word never gets shorter. With
        ''' lineSize 5, "ABCDEFGHIJK XY" gives "ABCDE", "FGHIJ", "K XY". Empty paragraphs produce no
        ''' line. The result ends with a "-----END" line and a single space.
        ''' </summary>
        Public Function wordWrap(input As String, lineSize As Int32) As String
            If input Is Nothing Then
                Return ""
            End If

            Dim lines As New List(Of String)()

            ' Iterate through the lines:
            Dim elements As String()

            ' Only LF splits here. A CR from CRLF input stays on the last word of its paragraph
            ' and counts toward that word's length.
            Dim paragraphs As String() = input.Split(ControlChars.Lf)
            Dim currentLine As String
            Dim spaceAvailable As Integer

            For i As Integer = 0 To paragraphs.Length - 1
                ' Split the line into elements (words).
                elements = paragraphs(i).Split(" "c)
                currentLine = ""

                ' Iterate through the words, adding them to the output:
                For j As Integer = 0 To elements.Length - 1
                    ' Is there enough room in the output line for this word?
                    spaceAvailable = If(currentLine.Length > 0, 1, 0)
                    ' Loops because a long word may need several full-width chunks before the rest
                    ' fits.
                    While currentLine.Length + spaceAvailable + elements(j).Length > lineSize
                        ' A word that fits on an empty line only flushes the current line; only
                        ' longer words are cut.
                        If elements(j).Length <= lineSize Then
                            If currentLine <> "" Then
                                lines.Add(currentLine)
                            End If

                            currentLine = ""
                            spaceAvailable = 0
                        Else
                            If currentLine <> "" Then
                                lines.Add(currentLine)
                            End If
                            lines.Add(elements(j).Substring(0, lineSize))
                            elements(j) = elements(j).Substring(lineSize)
                            currentLine = ""
                        End If
                    End While

                    ' Consecutive spaces produce empty words, which still add a separating space.
                    If currentLine.Length > 0 Then
                        currentLine &= " "
                    End If

                    currentLine &= elements(j)
                Next
                If currentLine.Length > 0 Then
                    lines.Add(currentLine)
                End If
            Next

            Return String.Join(vbLf, lines) & "" & vbLf & "-----" & "END" & vbLf & " "
        End Function
        ''' <summary>
        ''' This is the wrapper printMessage uses. It splits on CRLF only and keeps lines within
        ''' _lineSize as they are. Longer lines are filled greedily, counting each word plus one
        ''' space, and words are never split. With _lineSize 10, "ABC DEFG HIJKL" gives "ABC DEFG "
        ''' and "HIJKL ", each followed by CRLF. Heading and footing are added around the result.
        ''' </summary>
        Private Function wrap2(content As String) As String
            Dim retVal, wrapped As String
            Dim lineLength As Long = Nothing

            Dim j, i As Integer

            Dim rows() As String

            Dim words As String()

            Try
                wrapped = ""
                rows = Split(content, vbCrLf)

                For i = 0 To UBound(rows)

                    If Len(rows(i)) <= _lineSize Then
                        wrapped &= rows(i) & vbCrLf
                    Else
                        lineLength = 0
                        words = Split(rows(i), " ")
                        For j = 0 To UBound(words)
                            lineLength = lineLength + Len(words(j)) + 1
                            If lineLength <= _lineSize Then
                                wrapped &= words(j) & " "
                            Else
                                ' When a line's first word already exceeds the limit, the break is
                                ' still written, which leaves an empty line before that word.
                                lineLength = 0
                                wrapped &= vbCrLf & words(j) & " "
                                lineLength = Len(words(j)) + 1
                            End If
                        Next
                        ' Each wrapped line keeps the space after its last word.
                        wrapped &= vbCrLf
                    End If
                Next

                retVal = printPageHeading & wrapped & printPageFooting

                Return retVal
            Catch ex As Exception
                handleException(ex, _module, "wrap: Unable to wrap message")
                Return "ERROR"
            End Try

        End Function

        Public Sub printMessage(ByVal message As String, wrapMessage As Boolean)
            Try
                'print message
                log.addlog("Printing message...", clsLog2.Level.DEBUG, _module)

                'WORD WRAP MESSAGE
                If wrapMessage Then
                    ' printPageHandler draws printMessageContent, so it must be set before Print
                    ' runs.
                    Me.printMessageContent = Me.wrap2(message)
                Else
                    Me.printMessageContent = message
                End If


                If CBool(mySYS.config.getConfig("Advanced.EnableVirtualPrinter")) Then
                    virtualPrinter.print(printMessageContent)
                End If

                'RAW PRINT THE PAGE
                If Not CBool(mySYS.config.getConfig("ACARS.PrinterEnabled")) Then Exit Sub
                Dim printerName As String = CStr(mySYS.config.getConfig("ACARS.PrinterName"))
                Dim printDoc As New Drawing.Printing.PrintDocument
                Dim printController As New Drawing.Printing.StandardPrintController
                Using printDoc
                    printDoc.PrinterSettings.PrinterName = printerName
                    printDoc.PrintController = printController
                    AddHandler printDoc.PrintPage, AddressOf Me.printPageHandler
                    printDoc.Print()
                    log.addlog("Message sent to printer.", clsLog2.Level.VERB, _module)
                    RemoveHandler printDoc.PrintPage, AddressOf Me.printPageHandler
                End Using

            Catch ex As Exception
                log.addlog("printMessage: " & ex.ToString, clsLog2.Level.FATAL, _module)
            End Try
        End Sub
        'FUNCION THAT HANDLES PRINTDOC CONSTRUCTOR
        Private Sub printPageHandler(sender As Object, e As Drawing.Printing.PrintPageEventArgs)
            ' Everything is drawn on one page. HasMorePages stays False, so text past the bottom
            ' of the page is not printed.
            Try


                ' ACARS.FontStyle is a System.Drawing.FontStyle flag value: 0 regular, 1 bold, 2
                ' italic, 3 bold italic, 4 underline, 8 strikeout.
                Using _printFont As New Drawing.Font(mySYS.config.getConfig("ACARS.FontName").ToString(), CSng(mySYS.config.getConfig("ACARS.FontSize"))),
                      _styledFont As New Drawing.Font(_printFont, CInt(mySYS.config.getConfig("ACARS.FontStyle")))

                    'MARGINS ARE RELATIVE
                    e.PageSettings.Margins.Left = CInt(mySYS.config.getConfig("ACARS.printerMarginLeft"))
                    'MUST SET THE WIDTH TO CONTINUOUS
                    e.PageSettings.Margins.Right = e.PageBounds.Width
                    e.PageSettings.Margins.Top = CInt(mySYS.config.getConfig("ACARS.printerMarginTop"))
                    log.addlog(String.Format("MARGINS INFO L: {0} | R: {1} | T: {2} | B: {3} | W: {4}", e.PageSettings.Margins.Left, e.PageSettings.Margins.Right, e.PageSettings.Margins.Top, e.PageSettings.Margins.Bottom, e.PageBounds.Width), clsLog2.Level.DEBUG, _module)
                    'DRAW STRING
                    e.Graphics.DrawString(Me.printMessageContent, _styledFont,
                                          Drawing.Brushes.Black, e.PageSettings.Margins.Left, e.PageSettings.Margins.Top)
                End Using

            Catch ex As Exception
                log.addlog("printPageHandler: " & ex.ToString, clsLog2.Level.FATAL, _module)
            End Try
        End Sub

        Public Sub printTestPage()
            'print the testpage
            Try

                log.addlog("Printing test page...", clsLog2.Level.DEBUG, _module)
                Dim printerName As String = CStr(mySYS.config.getConfig("ACARS.PrinterName"))
                Dim printDoc As New Drawing.Printing.PrintDocument
                Dim printController As New Drawing.Printing.StandardPrintController
                Using printDoc
                    printDoc.PrinterSettings.PrinterName = printerName
                    printDoc.PrintController = printController
                    AddHandler printDoc.PrintPage, AddressOf printPageHandlerTest
                    printDoc.Print()
                    log.addlog("Test page sent to printer.", clsLog2.Level.VERB, _module)
                    RemoveHandler printDoc.PrintPage, AddressOf printPageHandlerTest
                End Using
            Catch ex As Exception
                log.addlog("Unable to print test page: " & ex.ToString, clsLog2.Level.FATAL, _module)
            End Try
        End Sub

        ''' <summary>
        ''' Test page: icon, rule, heading, margin readout, then the sample string in Courier New 8,
        ''' 9 and 10, regular and bold. Offsets are in the printer's default units, hundredths of an
        ''' inch.
        ''' </summary>
        Private Sub printPageHandlerTest(sender As Object, e As Drawing.Printing.PrintPageEventArgs)
            Try
                Dim _printMessage As String = "ProSimUtils" & vbCrLf & "Printer Test Page"
                Dim textTop As Integer = 0
                Dim sampleText As String = "ABCDEF0123456789"
                Dim txt As String

                'MARGINS ARE RELATIVE
                e.PageSettings.Margins.Left = CInt(mySYS.config.getConfig("ACARS.printerMarginLeft"))
                'MUST SET THE WIDTH TO CONTINUOUS
                e.PageSettings.Margins.Right = e.PageBounds.Width
                e.PageSettings.Margins.Top = CInt(mySYS.config.getConfig("ACARS.printerMarginTop"))

                ' {5} is CRLF and {6} a tab, so each margin value sits on its own line after a
                ' tab.
                txt = String.Format("L:{6}{0}{5}R:{6}{1}{5}T:{6}{2}{5}B:{6}{3}{6}{5}W:{6}{4}", e.PageSettings.Margins.Left, e.PageSettings.Margins.Right, e.PageSettings.Margins.Top, _
                                      e.PageSettings.Margins.Bottom, e.PageBounds.Width, vbCrLf, vbTab)

                ' The icon is drawn at the top of the page, ignoring the top margin.
                e.Graphics.DrawImage(appIcon.ToBitmap, e.PageSettings.Margins.Left, textTop, 100, 100)
                textTop += 110

                'ROW 1
                e.Graphics.DrawLine(Drawing.Pens.Black, New Drawing.Point(e.PageSettings.Margins.Left, textTop), New Drawing.Point(e.PageBounds.Width, textTop))

                ' DRAW STRING HEADER
                textTop += 2
                e.Graphics.DrawString(_printMessage, New Drawing.Font("Arial", 10, Drawing.FontStyle.Bold), Drawing.Brushes.Black, e.PageSettings.Margins.Left, textTop)
                'DRAW STRING BODY
                textTop += 35
                e.Graphics.DrawString(txt, New Drawing.Font("Courier New", 8), Drawing.Brushes.Black, e.PageSettings.Margins.Left, textTop)


                'DRAW STRING FONTs
                textTop += 70
                e.Graphics.DrawString(sampleText, New Drawing.Font("Courier New", 8), Drawing.Brushes.Black, e.PageSettings.Margins.Left, textTop)
                textTop += 10
                e.Graphics.DrawString(sampleText, New Drawing.Font("Courier New", 8, Drawing.FontStyle.Bold), Drawing.Brushes.Black, e.PageSettings.Margins.Left, textTop)

                'fnts
                textTop += 11
                e.Graphics.DrawString(sampleText, New Drawing.Font("Courier New", 9), Drawing.Brushes.Black, e.PageSettings.Margins.Left, textTop)
                textTop += 11
                e.Graphics.DrawString(sampleText, New Drawing.Font("Courier New", 9, Drawing.FontStyle.Bold), Drawing.Brushes.Black, e.PageSettings.Margins.Left, textTop)

                textTop += 12
                e.Graphics.DrawString(sampleText, New Drawing.Font("Courier New", 10), Drawing.Brushes.Black, e.PageSettings.Margins.Left, textTop)
                textTop += 12
                e.Graphics.DrawString(sampleText, New Drawing.Font("Courier New", 10, Drawing.FontStyle.Bold), Drawing.Brushes.Black, e.PageSettings.Margins.Left, textTop)

            Catch ex As Exception
                log.addlog("printPageHandler: " & ex.ToString, clsLog2.Level.FATAL, _module)
            End Try
        End Sub

        ''' <summary>
        ''' Keeps printed rows in memory in the order they were printed.
        ''' </summary>
        Public Class _virtualPrinter
            Public Shared _module As String = "ACARS.VIRTUALPRINTER"
            Dim _content As Queue(Of String)

            Public Sub New()
                log.addlog("Initializing virtual printer ", clsLog2.Level.INFO, _module)

                _content = New Queue(Of String)

            End Sub

            Public Sub print(ByVal message As String)

                ' Environment.NewLine.ToCharArray makes CR and LF separate delimiters. "A" &
                ' vbCrLf & "B" yields "A", "", "B", so each CRLF leaves an empty row.
                Dim rows As String() = message.Split(Environment.NewLine.ToCharArray)
                SyncLock _content
                    For Each row As String In rows
                        _content.Enqueue(row)
                    Next
                End SyncLock

            End Sub

            ''' <summary>
            ''' Returns the live queue, not a copy. print locks this same object, so readers should
            ''' SyncLock it too.
            ''' </summary>
            Public Function paper() As Queue(Of String)
                Return _content
            End Function

        End Class
    End Class

#Region "MODULES"
    '       *CLXMSG
    Private Class clsClearances
        ''' <summary>
        ''' Builds a departure clearance request with ProSim ID A2 and queues it for downlink.
        ''' Nothing is queued when validation failed.
        ''' </summary>
        Friend Shared Sub CLD(rDict As Dictionary(Of String, String))
            Try
                'SENDS A CLD MESSAGE TO THE BUFFER
                'VALIDATE INPUT DICTIONARY
                If rDict("result") = "True" Then
                    ' Under Option Compare Text this comparison ignores case.
                    Dim dlkM As clsMessages.DataLinkMessage = New clsMessages.DataLinkMessage
                    'BUILD MESSAGE
                    dlkM.ProSimMessageID = "A2"
                    dlkM.source = clsMessages.DataLinkMessage.messageNetwork.DATALINK
                    dlkM.direction = clsMessages.DataLinkMessage.messageDirection.DOWNLINK
                    dlkM.status = clsMessages.DataLinkMessage.MessageStatus.NEW
                    dlkM.type = clsMessages.DataLinkMessage.messageType.CLD

                    dlkM.address = rDict("facility")
                    dlkM.rawContent = dlkM.toCLDmessage


                    'SET DESTINATION AND ADD A CARRIAGE RETURN
                    'IF THE DESTINATION IS HOPPIE AND NO CARRIAGE RETURN IS GIVEN THE HTTP SERVICE WILL CRASH
                    ' BECAUSE THE REQUEST FROM HOPPIE's SERVER REQUIRES A CARRIAGE RETURN (& chr(13))
                    'AND THE CONNECTION WILL NOT BE CLOSED OR FINISH AND WILL KEEP WAITING FOR DATA
                    Dim ending As String = ", "
                    Select Case config.getConfig("ACARS.SourceCLX").ToUpper
                        Case "SELF"
                            dlkM.destination = clsMessages.DataLinkMessage.messageNetwork.DATALINK
                            dlkM.queue = clsMessages.DataLinkQueues.ATS
                            ending = vbCrLf
                        Case "HOPPIE"
                            dlkM.destination = clsMessages.DataLinkMessage.messageNetwork.HOPPIE
                            dlkM.queue = clsMessages.DataLinkQueues.HOPPIE
                            ending = vbCrLf
                        Case "VATSIM"
                            dlkM.destination = clsMessages.DataLinkMessage.messageNetwork.VATSIM
                            dlkM.queue = clsMessages.DataLinkQueues.VATSIM
                        Case "IVAO"
                            dlkM.destination = clsMessages.DataLinkMessage.messageNetwork.IVAO
                            dlkM.queue = clsMessages.DataLinkQueues.IVAO
                    End Select

                    Dim messageContent As String = ""

                    ' Example with ", ": "REQUEST DEPARTURE CLEARANCE, ABC123 A320 TO LPFR, AT
                    ' LSGG STAND G29, ATIS F, NO_RESTRICTIONS, ". rem2 gets no separator after it,
                    ' so the text ends with the separator whenever rem2 is empty.
                    messageContent = "REQUEST DEPARTURE CLEARANCE" & ending
                    messageContent &= String.Format("{0} {1} TO {2}", rDict("id"), rDict("ac"), rDict("dest")) & ending
                    messageContent &= String.Format("AT {0} STAND {1}", rDict("ori"), rDict("gate")) & ending
                    messageContent &= String.Format("ATIS {0}", rDict("atis")) & ending

                    If rDict("rem1") <> "" Then
                        messageContent &= rDict("rem1") & ending
                    End If

                    If rDict("rem2") <> "" Then
                        messageContent &= rDict("rem2")
                    End If

                    dlkM.textContent = messageContent
                    messages.send2Buffer(clsMessages.bufferQueues.DOWNLINK, dlkM)

                End If

            Catch ex As Exception
                log.addlog("Unable to send CLD to buffer: " & ex.ToString, clsLog2.Level.FATAL, _module)
            End Try
        End Sub
        ''' <summary>
        ''' Builds an oceanic clearance request with ProSim ID A1 and queues it for downlink.
        ''' Nothing is queued when validation failed.
        ''' </summary>
        Friend Shared Sub CLX(rDict As Dictionary(Of String, String))
            Try
                'SENDS A CLX MESSAGE TO THE BUFFER
                'VALIDATE INPUT DICTIONARY
                If rDict("result") = "True" Then
                    Dim dlkM As clsMessages.DataLinkMessage = New clsMessages.DataLinkMessage
                    'BUILD MESSAGE
                    dlkM.ProSimMessageID = "A1"
                    dlkM.source = clsMessages.DataLinkMessage.messageNetwork.DATALINK
                    dlkM.direction = clsMessages.DataLinkMessage.messageDirection.DOWNLINK
                    dlkM.status = clsMessages.DataLinkMessage.MessageStatus.NEW
                    dlkM.type = clsMessages.DataLinkMessage.messageType.CLX
                    ' Facility names map to ICAO addresses, ignoring case. Any other value leaves
                    ' the address empty.
                    Select Case rDict("facility")
                        Case "SANTA MARIA"
                            dlkM.address = "LPPO"
                        Case "GANDER"
                            dlkM.address = "CZQX"
                        Case "SHANWICK"
                            dlkM.address = "EGGX"
                        Case "REYKJAVIK"
                            dlkM.address = "BIRD"
                        Case "NEW YORK"
                            dlkM.address = "KZWY"
                        Case "BODO"
                            dlkM.address = "ENOB"
                        Case Else
                            dlkM.address = ""
                    End Select

                    dlkM.rawContent = dlkM.toCLDmessage

                    'SET DESTINATION AND ADD A CARRIAGE RETURN
                    'IF THE DESTINATION IS HOPPIE AND NO CARRIAGE RETURN IS GIVEN THE HTTP SERVICE WILL CRASH
                    ' BECAUSE THE REQUEST FROM HOPPIE's SERVER REQUIRES A CARRIAGE RETURN (& chr(13))
                    'AND THE CONNECTION WILL NOT BE CLOSED OR FINISH AND WILL KEEP WAITING FOR DATA
                    Dim ending As String = ", "
                    Select Case config.getConfig("ACARS.SourceCLX").ToUpper
                        Case "SELF"
                            dlkM.destination = clsMessages.DataLinkMessage.messageNetwork.DATALINK
                            dlkM.queue = clsMessages.DataLinkQueues.ATS
                            ending = vbCrLf
                        Case "HOPPIE"
                            dlkM.destination = clsMessages.DataLinkMessage.messageNetwork.HOPPIE
                            dlkM.queue = clsMessages.DataLinkQueues.HOPPIE
                            ending = vbCrLf
                        Case "VATSIM"
                            dlkM.destination = clsMessages.DataLinkMessage.messageNetwork.VATSIM
                            dlkM.queue = clsMessages.DataLinkQueues.VATSIM
                        Case "IVAO"
                            dlkM.destination = clsMessages.DataLinkMessage.messageNetwork.IVAO
                            dlkM.queue = clsMessages.DataLinkQueues.IVAO
                    End Select

                    Dim messageContent As String = ""


                    messageContent = "REQUEST OCEANIC CLEARANCE" & ending
                    ' id ABC123, entry ORRSA, time 1030, mach 825 and fl 350 give "ABC123 ENTRY
                    ' POINT ORRSA AT 1030Z M825F350". Remarks are prefixed with "/RMK ".
                    messageContent &= String.Format("{0} ENTRY POINT {1} AT {2}Z M{3}F{4}", rDict("id"), rDict("entry"), rDict("time"), rDict("mach"), rDict("fl")) & ending
                    If rDict("rem1") <> "" Then
                        messageContent &= "/RMK " & rDict("rem1") & ending
                    End If

                    If rDict("rem2") <> "" Then
                        messageContent &= "/RMK " & rDict("rem2")
                    End If

                    dlkM.textContent = messageContent
                    messages.send2Buffer(clsMessages.bufferQueues.DOWNLINK, dlkM)

                End If

            Catch ex As Exception
                log.addlog("Unable to send CLX to buffer: " & ex.ToString, clsLog2.Level.FATAL, _module)
            End Try
        End Sub

    End Class

    '       *ACARSMSG
    Partial Public Class clsACARSMSG
        Public address As String
        Public customAddress As String
        Public msg As _ACARSMSG

        Public customMsg As _ACARSMSG

        Public label As String
        Public content As String
        Public customContent As String
        Public Shared _module = "ACARS.ACARSMSG"

        ''' <summary>
        ''' Matches label, ignoring case, against the first element of each default message. The
        ''' Boolean result is returned boxed as Object.
        ''' </summary>
        Private Function validLabel(ByVal label As String) As Object
            Try

                For Each defMsg As String() In config.ACARS.ACARSMessages.defaultMessages
                    If defMsg(0) = label Then
                        Return True
                    End If
                Next

                Return False
            Catch ex As Exception
                handleException(ex, _module, "validLabel")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Queues the given address URL, not msg; msg.full is only logged. The transmitter sends it
        ''' later from its ServiceTask.
        ''' </summary>
        Public Sub sendMsg(ByVal address As String)
            Dim result As String = ""
            'SENDS MESSAGE TO ACARS DATA PROCESSOR
            Try
                mySYS.ACARS._HTTP_Message_Transmitter.queueMessage(address)
                log.addlog("ACARS MESSAGE SENT TO QUEUE: " & msg.full, clsLog2.Level.INFO, _module)

            Catch ex As Exception
                handleException(ex, _module, "ACARSMSG:send (" & result & ") ->")
            End Try
        End Sub

        Private Function replaceAddress(ByVal address As String, msg As _ACARSMSG) As String
            Try

                ' String.Replace is case-sensitive regardless of Option Compare, so placeholders
                ' must be upper case. {CONTENT} is replaced last, so placeholder text inside the
                ' content is not expanded.
                address = address.Replace("{LABEL}", msg.label)
                address = address.Replace("{TAILNUMBER}", msg.tailnumber)
                address = address.Replace("{FLIGHTID}", msg.flightid)
                address = address.Replace("{BLOCK}", msg.block)
                address = address.Replace("{MODE}", msg.mode)
                address = address.Replace("{CONTENT}", msg.content)

                Return address
            Catch ex As Exception
                handleException(ex, _module, "ACARSMSG:replaceAddress")
                Return "ERROR"
            End Try
        End Function

        Private Function replaceContent(ByVal content As String) As String
            Try

                ' A Nothing value removes the placeholder. FOB is in kilograms.
                content = content.Replace("{OUT}", ACARS.VARS._OUT)
                content = content.Replace("{OFF}", ACARS.VARS._OFF)
                content = content.Replace("{ON}", ACARS.VARS._ON)
                content = content.Replace("{IN}", ACARS.VARS._IN)
                content = content.Replace("{DEP}", FMS.leg.origin)
                content = content.Replace("{ARR}", FMS.leg.Destination)
                content = content.Replace("{TAILNUMBER}", FMS.TailNumber)
                content = content.Replace("{FLIGHTID}", FMS.leg.FlightNumber)
                content = content.Replace("{RTE}", FMS.leg.Route)
                content = content.Replace("{FOB}", mySYS.fs.aircraft.weights.FUEL.toKg)
                content = content.Replace("{ETA}", ACARS.VARS._ETA)

                Return content
            Catch ex As Exception
                handleException(ex, _module, "replaceContent")
                Return ""
            End Try
        End Function
        Public Structure _ACARSMSG
            Dim label As String                 'HEADING MESSAGE TYPE
            Dim block As String                 'QX BLOCK
            Dim content As String               'MESSAGE CONTENT - TO BE DEFINED LATER DEPENDING ON MESSAGE TYPE/LABEL
            Dim tailnumber As String            'AIRCRAFT TAILNUMBER
            Dim flightid As String              'FLIGHTNUMBER
            Dim mode As String                  'ACARSMODE - 2 FOR NORMAL OCCASIONS

            Public Sub New(ByVal lbl As String)
                'INIT ACARSMSG
                label = Left(lbl, 2)
                ' label holds at most the first two characters of lbl.
                block = ""
                content = ""

                tailnumber = FMS.TailNumber
                flightid = FMS.leg.FlightNumber
                ' Tail number and flight ID are taken from FMS at construction, not when the
                ' message is sent.
                mode = "2"

            End Sub
            Public Function full() As String
                'RETURNS STRING REPRESENTING FULL MESSAGE'

                Try
                    Dim args As String = ""
                    ' The tail number is left-padded with dots to 7, so "ABC12" becomes "..ABC12".
                    ' PadLeft(0) leaves flightid unchanged. A Nothing tail number or flight ID
                    ' throws, and "ERROR" is returned.
                    args &= tailnumber.PadLeft(7, ".") & " "
                    args &= label & "-"

                    args &= flightid.PadLeft(0, "0")
                    args &= content

                    Return args
                Catch ex As Exception
                    log.addlog(ex.ToString, clsLog2.Level.FATAL, _module)
                    Return "ERROR"
                End Try


            End Function
        End Structure 'MESSAGE CONTENT STRUCTURE'

        Public Sub dispose()
            Me.Finalize()
        End Sub

    End Class

    'POSITION UPDATER SERVICE THREAD
    Private Class clsPositionUpdaterService
        Inherits ProSimUtilsService

        ''' <summary>
        ''' Starts at construction; 60 is the interval handed to the service base.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            MyBase.load("ACARS.POSITION", 60)
            MyBase.start()
        End Sub

        Public Overrides Sub ServiceTask()
            ' Positions are sent only while both the simulator and ProSim report OK.
            If mySYS.fs.Info.status = mdlUtils.STATUS.OK And mySYS.prosim.Info.status = mdlUtils.STATUS.OK Then
                sendOPSPosition()
            End If
        End Sub

        Private Sub sendOPSPosition()
            Try
                Dim _ServerResponse As String = ""
                _ServerResponse = getHTML(String.Format("http://www.acars.example/acars/save_pos.php?fltnr={0}&reg={1}&lat={2}&lon={3}&alt={4}&hdg={5}&gs={6}&ori={7}&dest={8}",
                                                         mySYS.FMS.leg.FlightNumber,
                                                         mySYS.FMS.TailNumber,
                                                         mySYS.fs.Airdata.lat,
                                                         mySYS.fs.Airdata.lon,
                                                         mySYS.fs.Airdata.altitude,
                                                         mySYS.fs.Airdata.tHdg,
                                                         mySYS.fs.Airdata.gs,
                                                         mySYS.FMS.leg.origin,
                                                         mySYS.FMS.leg.Destination
                                                         ), True)

                ' Any reply not starting with "OK" is logged and not retried.
                If Not _ServerResponse.StartsWith("OK") Then
                    log.addlog("Error saving position: " & _ServerResponse, clsLog2.Level.ERROR, _module)
                End If

            Catch ex As Exception
                log.addlog("Unable to save position: " & ex.ToString, clsLog2.Level.FATAL, _module)
            End Try
        End Sub

    End Class
    '===



    'HTTP MESSAGING SERVICE
    Private Class clsHTTP_Message_TransmitterService
        Inherits ProSimUtilsService

        'MESSAGE QUEUE'
        Dim messageQueue As New Queue
        Public Sub New()
            MyBase.New()
            load("ACARS.HTTP_MESSAGE_PROCESSOR", 5)
            start()
        End Sub

        ''' <summary>
        ''' Sends one message per tick. A message whose send throws goes back to the tail of the
        ''' queue and is retried after anything queued since. A reply other than OK counts as sent
        ''' and is dropped after a warning.
        ''' </summary>
        Public Overrides Sub ServiceTask()
            Try
                Dim _Count As Integer = Me.messageQueue.Count
                If _Count > 0 Then
                    'PROCESS FIRST ITEM ON MESSAGEQUEUE AND DEQUEUE IT
                    'ONCE DEQUEUED, IF PROCESSING FAILS 
                    'DEFINE IF WE KEEP TRYING'
                    log.addlog(String.Format("There are {0} messages pending to send.", _Count), clsLog2.Level.DEBUG, _module)
                    ' Count is read outside the lock, so the logged number can be stale. The lock
                    ' covers the dequeue and the re-queue.
                    SyncLock Me.messageQueue
                        Dim _message As String = Me.messageQueue.Dequeue

                        If Not Me.sendHTTPMessage(_message) Then
                            Me.messageQueue.Enqueue(_message)
                        End If
                    End SyncLock

                End If

            Catch ex As Exception
                log.addlog("Unable to do service task: " & ex.ToString, clsLog2.Level.FATAL, _module)
            End Try
        End Sub

        Private Function sendHTTPMessage(message As String) As Boolean
            Try
                log.addlog(String.Format("Sending: {0}", message), clsLog2.Level.DEBUG, _module)
                Dim _Response As String = ""
                Dim _Request As System.Net.WebRequest = System.Net.WebRequest.Create(message)
                Using _Responder As System.Net.WebResponse = _Request.GetResponse(), _ResponderStreamReader As IO.StreamReader = New IO.StreamReader(_Responder.GetResponseStream())
                    _Response = _ResponderStreamReader.ReadToEnd()
                End Using
                If _Response.StartsWith("OK") Then
                    log.addlog("Sent: " & _Response, clsLog2.Level.DEBUG, _module)
                    ' On an OK reply, the message's "content" query value becomes an OOOI downlink in
                    ' the AOC queue, addressed to OPS.
                    Dim _uri As Uri = New Uri(message)
                    Dim _msg As String = HttpUtility.ParseQueryString(_uri.Query).Get("content")
                    'ADD TO ACARS QUEUE
                    mySYS.messages.send2Buffer(clsMessages.bufferQueues.DOWNLINK, New clsMessages.DataLinkMessage With {
                                               .queue = clsMessages.DataLinkQueues.AOC,
                               .direction = clsMessages.DataLinkMessage.messageDirection.DOWNLINK,
                               .source = clsMessages.DataLinkMessage.messageNetwork.DATALINK,
                               .address = "OPS",
                               .type = clsMessages.DataLinkMessage.messageType.OOOI,
                               .textContent = _msg
                               })
                    Return True
                Else
                    log.addlog("Warning: " & _Response, clsLog2.Level.WARN, _module)
                    Return True
                End If

            Catch ex As Exception
                log.addlog("Unable to send message: " & ex.ToString, clsLog2.Level.FATAL, _module)
                Return False
            End Try
        End Function

        Public Sub queueMessage(ByVal message As String)
            Try
                'ADD THE MESSAGE TO THE QUEUE'
                SyncLock Me.messageQueue
                    Me.messageQueue.Enqueue(message)
                End SyncLock
                log.addlog(String.Format("Message <{0}> added to queue.", message), clsLog2.Level.DEBUG, _module)
            Catch ex As Exception
                log.addlog("Unable to add message ( " & message & " ) to queue: " & ex.ToString, clsLog2.Level.FATAL, _module)
            End Try
        End Sub
    End Class
#End Region
End Class
