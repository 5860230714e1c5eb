Option Compare Text

Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web

Public Class clsPFPX
    Inherits ProSimUtilsCore.ProSimUtilsService
    Private serviceName As String = "PFPX"
    Public Info As _INFO
    ''' <summary>
    ''' Built from config when the field is initialised. The watcher filter below must name the same
    ''' file.
    ''' </summary>
    Private SCHEDULES_FILE As String = mySYS.config.getConfig("PFPX.DataFolder") & "\schedules.txt"
    ''' <summary>
    ''' Holds only flights that have a Release and AircraftType B738, keyed 1..n in file order. Key
    ''' 0 never occurs, so callers use 0 for "no service".
    ''' </summary>
    Private _schedules As New Dictionary(Of Integer, _scheduledFlight)
    ''' <summary>
    ''' Holds every FLIGHT in the file with its own 1..n keys, so its keys do not line up with
    ''' _schedules.
    ''' </summary>
    Private _allSchedules As New Dictionary(Of Integer, _scheduledFlight)
    ''' <summary>
    ''' Maps a candidate's 1-based position to its _schedules key. It is rebuilt on every hasService
    ''' call.
    ''' </summary>
    Private _IDXs As New Dictionary(Of Integer, Integer)
    Private _IDXsCounter As Integer = 0
    Public pfpxVars As New Dictionary(Of String, String)
    Private WithEvents fsw As New FileSystemWatcher

#Region "Constructors and Processors"
    Public Sub New()
        Try
            ' Status stays 2 until ReadSchedules succeeds and sets it to 0.
            Info.status = mdlUtils.STATUS.FAIL
            If mySYS.config.getConfig("General.PFPXEnabled") Then
                mySYS.log.addlog("Loading PFPX module...", clsLog2.Level.INFO, serviceName)
                If File.Exists(SCHEDULES_FILE) Then
                    mySYS.log.addlog("PFPX Data Folder found! Starting PFPX Service...", clsLog2.Level.INFO, serviceName)
                    ' Schedules are read before the watcher is enabled, so the first load never
                    ' races a reload.
                    ReadSchedules()
                    fsw.Path = mySYS.config.getConfig("PFPX.DataFolder")
                    fsw.Filter = "schedules.txt"
                    ' Only writes trigger a reload; renames and creations of schedules.txt do not.
                    fsw.NotifyFilter = System.IO.NotifyFilters.LastWrite
                    fsw.EnableRaisingEvents = True
                    mySYS.status.messages.unset(781)
                Else
                    mySYS.log.addlog("Schedules.txt file NOT FOUND on (" & mySYS.config.getConfig("PFPX.DataFolder") & ")! Disabling module...", clsLog2.Level.ERROR, serviceName)
                    Info.message = "PFPX FOLDER ERR"
                    Info.status = mdlUtils.STATUS.FAIL
                    ' Message 781 flags a missing schedules file; ReadSchedules uses 782 for a
                    ' failed parse.
                    mySYS.status.messages.set(781)
                End If
            Else
                Finalize()
            End If
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, serviceName)
        End Try
    End Sub

    Public Function ProcessHTTPRequest(ByVal request As Uri) As clsWebServer.httpResponse
        Dim response As New clsWebServer.httpResponse
        response.ContentType = ""

        Try

            If (Not mySYS.config.getConfig("General.PFPXEnabled") = True) Then
                response.ResponseString = "PFPX MODULE DISABLED"
                Return response
            End If

            Dim command As String = ""
            If validKey("command", request) Then
                command = HttpUtility.ParseQueryString(request.Query).Get("command")
                ' Keeps only letters, digits and underscore, so "load-flight" becomes
                ' "loadflight".
                command = Regex.Replace(command, "[\W\s]", "")
            Else
                response.ResponseString = "Missing command"
                Return response
            End If
            Dim FlightID = ""
            Dim var = ""
            Dim template As String = ""
            Dim name As String = ""
            Dim rvals As Dictionary(Of String, String)
            ' Option Compare Text already makes Select Case on strings case-insensitive.
            Select Case command.ToLower
                Case "ack"
                    ' Blocks this request for 3 s before answering.
                    System.Threading.Thread.Sleep(3000)
                    response.ResponseString = "OK"
                Case "loadflight" 'requires FLIGHTID
                    rvals = validateHTTPRequest(request, New String() {"flightid"}, False, True)
                    If rvals("result") Then
                        FlightID = rvals("flightid").ToUpper
                        ' FindFlight returns a Boolean, so the response body is "True" or "False".
                        response.ResponseString = FindFlight(FlightID)
                    Else
                        response.ResponseString = rvals("errorMessage")
                    End If
                Case "listvars"
                    response.ResponseString = ListVars()
                Case "getroute" 'requires FLIGHTID
                    rvals = validateHTTPRequest(request, New String() {"flightid"}, False, True)
                    If rvals("result") Then
                        FlightID = rvals("flightid").ToUpper
                        response.ResponseString = getRoute(FlightID, True)
                    Else
                        response.ResponseString = rvals("errorMessage")
                    End If
                Case "acceptroute"
                    mySYS.prosim.acceptRoute()
                    response.ResponseString = ""
                Case "getvar" 'Requires FLIGHTID and VAR
                    rvals = validateHTTPRequest(request, New String() {"flightid", "var"}, False, True)
                    If rvals("result") Then
                        FlightID = rvals("flightid").ToUpper
                        var = rvals("var")
                        response.ResponseString = getVar(FlightID, var)
                    Else
                        response.ResponseString = rvals("errorMessage")
                    End If
                Case "template"
                    rvals = validateHTTPRequest(request, New String() {"flightid", "template", "name"}, False, True)
                    If rvals("result") Then
                        FlightID = rvals("flightid").ToUpper
                        template = rvals("template")
                        name = rvals("name")
                        Select Case name.ToLower
                            Case "ls"
                                ' An empty template result is not sent, and any other name sends
                                ' nothing. Both cases still answer "".
                                uplinkLoadSheet(getTemplate(FlightID, template))
                            Case "ofp"
                                uplinkOFP(getTemplate(FlightID, template))
                        End Select
                        response.ResponseString = ""
                    Else
                        response.ResponseString = rvals("errorMessage")
                    End If
                Case "schedules"
                    rvals = validateHTTPRequest(request, Nothing, True, True)
                    Dim format As String
                    If rvals("result") Then
                        'Check for default format
                        If Not rvals.ContainsKey("FORMAT") Then rvals("FORMAT") = "TABLE"
                        format = rvals("FORMAT").ToLower
                        Select Case format
                            Case "xml"
                                'Check for default Airport filter
                                If Not rvals.ContainsKey("AIRPORT") Then rvals("AIRPORT") = "ZZZZ"
                                ' XML lists every flight from _allSchedules, while the table lists
                                ' only the loadable flights from _schedules.
                                response.ResponseString = getSchedules(_allSchedules.Values, rvals("AIRPORT"))
                                response.ContentType = "text/xml"
                            Case Else 'Table is the default, also for an invalid format
                                Dim DT As New DataTable
                                DT.Columns.Add("FlightNr")
                                DT.Columns.Add("Commercial Flt Nr")
                                DT.Columns.Add("Origin")
                                DT.Columns.Add("Destination")
                                DT.Columns.Add("STD")
                                DT.Columns.Add("Aircraft")
                                For Each service In _schedules.Values
                                    DT.Rows.Add(New Object() {service.airline & service.flightNumber, service.flightNumberIATA, service.origin,
                                                service.destination, service.STD, service.aircraft})
                                Next
                                response.ResponseString = clsHTMLHelper.hTable(DT)
                        End Select
                    Else
                        response.ResponseString = "ERROR RETRIEVING SCHEDULES"
                    End If
                Case Else
                    response.ResponseString = "COMMAND INVALID"
            End Select
        Catch ex As Exception
            mySYS.log.addlog("Error processing HTTP request: " & vbNewLine & ex.ToString(), clsLog2.Level.FATAL, serviceName)
            response.ResponseString = ""
        End Try
        Return response
    End Function

    Private Function getSchedules(services As Dictionary(Of Integer, _scheduledFlight).ValueCollection, airport As String) As String
        Try
            Dim flightRoot = New XElement("Flights")
            Dim Origin As XElement
            Dim Destination As XElement
            For Each schedule As _scheduledFlight In services
                Origin = New XElement("Origin")
                Destination = New XElement("Destination")

                ' Under Option Compare Text, the ICAO match is case-insensitive.
                If airport = "ZZZZ" Or airport = schedule.fromEX.ICAO Or airport = schedule.toEX.ICAO Then
                    Dim flightNode() = {
                        New XElement("Airline", schedule.airline),
                        New XElement("FlightNumber", schedule.flightNumber),
                        New XElement("FlightNumberIATA", schedule.flightNumberIATA),
                        New XElement("STD", formatTimestamp(schedule.STD, False)),
                        New XElement("STA", formatTimestamp(schedule.STA, False))
                        }

                    Origin.Add(New XElement("ICAO", schedule.fromEX.ICAO))
                    Origin.Add(New XElement("IATA", schedule.fromEX.IATA))
                    Origin.Add(New XElement("NAME", schedule.fromEX.NAME))

                    Destination.Add(New XElement("ICAO", schedule.toEX.ICAO))
                    Destination.Add(New XElement("IATA", schedule.toEX.IATA))
                    Destination.Add(New XElement("NAME", schedule.toEX.NAME))

                    flightRoot.Add(New XElement("Flight", flightNode, Origin, Destination))
                End If
            Next
            Return New XDocument(flightRoot).ToString
        Catch ex As Exception
            mySYS.log.addlog("Error creating XML: " & ex.ToString, clsLog2.Level.FATAL, serviceName)
            Return "ERROR"
        End Try
    End Function

    Public Sub uplinkLoadSheet(ByVal message As String)
        Try
            Dim dlmsg As New clsMessages.DataLinkMessage
            ' An empty message sends nothing and raises no error.
            If Not message = "" Then
                dlmsg.ProSimMessageID = "message.uplink.loadsheet"
                dlmsg.source = clsMessages.DataLinkMessage.messageNetwork.DATALINK
                dlmsg.direction = clsMessages.DataLinkMessage.messageDirection.UPLINK
                dlmsg.status = clsMessages.DataLinkMessage.MessageStatus.NEW
                dlmsg.type = clsMessages.DataLinkMessage.messageType.PERFORMANCE
                dlmsg.queue = clsMessages.DataLinkQueues.AOC
                dlmsg.textContent = message
                dlmsg.rawContent = dlmsg.toLOADSHEETmessage
                mySYS.messages.send2Buffer(clsMessages.bufferQueues.UPLINK, dlmsg)
            End If
        Catch ex As Exception
            mySYS.log.addlog("Unable to send loadsheet to buffer: " & ex.ToString, clsLog2.Level.FATAL, serviceName)
        End Try
    End Sub

    Public Sub uplinkOFP(ByVal message As String)
        Try
            Dim dlmsg As New clsMessages.DataLinkMessage
            If Not message = "" Then
                dlmsg.ProSimMessageID = "message.uplink.ofp"
                dlmsg.source = clsMessages.DataLinkMessage.messageNetwork.DATALINK
                dlmsg.direction = clsMessages.DataLinkMessage.messageDirection.UPLINK
                dlmsg.status = clsMessages.DataLinkMessage.MessageStatus.NEW
                dlmsg.type = clsMessages.DataLinkMessage.messageType.PERFORMANCE
                dlmsg.queue = clsMessages.DataLinkQueues.AOC
                dlmsg.textContent = message
                dlmsg.rawContent = dlmsg.toOFPmessage
                mySYS.messages.send2Buffer(clsMessages.bufferQueues.UPLINK, dlmsg)
            End If
        Catch ex As Exception
            mySYS.log.addlog("Unable to send OFP to buffer: " & ex.ToString, clsLog2.Level.FATAL, serviceName)
        End Try
    End Sub

    Private Function ListVars() As String
        Try
            Dim vars = ""
            If Not pfpxVars.Count = 0 Then
                For Each var As KeyValuePair(Of String, String) In pfpxVars
                    vars &= String.Format("{0} => {1}", var.Key, var.Value) & vbNewLine
                Next
            Else
                vars &= "No flight loaded. Load a flight first!"
            End If
            ' The output is prefixed with "<pre>" so the line breaks show in a browser.
            Return "<pre>" & vars
        Catch ex As Exception
            handleException(ex, serviceName, "Error listing vars")
            Return ex.ToString
        End Try
    End Function

    Private Function FindFlight(ByVal flightNumber As String) As Boolean
        Try
            'Reviso si ya hay un vuelo cargado
            'Revisar si la variable de numero de vuelo ya esta cargada
            If pfpxVars.Count() > 10 Then
                mySYS.log.addlog("There is one flight already loaded.", clsLog2.Level.DEBUG, serviceName)
                Dim fltNums As New ArrayList
                Dim Prefix As String = If(pfpxVars.ContainsKey("PFPX.FLIGHT.AIRLINE"), pfpxVars("PFPX.FLIGHT.AIRLINE"), "")
                Dim fltFormatted = Prefix & If(pfpxVars.ContainsKey("PFPX.FLIGHT.FLIGHTNUMBER"), pfpxVars("PFPX.FLIGHT.FLIGHTNUMBER"), "")
                ' If neither FLIGHTNUMBER nor AIRCRAFT exists, this throws and FindFlight returns
                ' False.
                Dim fltNumber = If(Not pfpxVars.ContainsKey("PFPX.FLIGHT.FLIGHTNUMBER"), pfpxVars("PFPX.FLIGHT.AIRCRAFT"), pfpxVars("PFPX.FLIGHT.FLIGHTNUMBER"))
                Dim commFltNumber As String = If(pfpxVars.ContainsKey("PFPX.FLIGHT.COMMERCIALFLIGHTNUMBER"), pfpxVars("PFPX.FLIGHT.COMMERCIALFLIGHTNUMBER"), "")
                fltNums.Add(fltFormatted)
                fltNums.Add(fltNumber)
                fltNums.Add(commFltNumber)
                mySYS.log.addlog("Possible flight numbers: " & String.Join(" - ", fltNums.ToArray), clsLog2.Level.DEBUG, serviceName)
                If fltNums.Contains(flightNumber) Then
                    Return True
                Else
                    mySYS.log.addlog("Loaded flight invalid. Looking for flight in the schedule...", clsLog2.Level.WARN, serviceName)
                End If
            End If

            'Si no hay vuelo cargado entonces busco el vuelo dentro de los schedules
            If _schedules.Count = 0 Then
                mySYS.log.addlog("SCHEDULE IS EMPTY", clsLog2.Level.WARN, serviceName)
                Return False
            End If
            For Each service As KeyValuePair(Of Integer, _scheduledFlight) In _schedules
                'revisamos si el vuelo existe
                If flightNumber.Contains(service.Value.flightNumber) Then
                    mySYS.log.addlog(String.Format("Flight {0} found!", flightNumber), clsLog2.Level.VERB, serviceName)
                    Return loadFlightByIDX(service.Key) 'como existe el vuelo lo cargo
                End If
            Next
            mySYS.log.addlog(String.Format("Flight {0} NOT found!", flightNumber), clsLog2.Level.WARN, serviceName)
            Return False
        Catch ex As Exception
            mySYS.log.addlog("FindFlight: " & ex.ToString, clsLog2.Level.FATAL, serviceName)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' idx is a String but is compared with Integer keys through implicit conversion. A non-numeric
    ''' idx throws, and the catch returns False.
    ''' </summary>
    Private Function loadFlightByIDX(ByVal idx As String) As Boolean
        mySYS.log.addlog(String.Format("Loading flight IDX: {0}", idx), clsLog2.Level.VERB, serviceName)
        Try
            'Revisar si el schedule esta vacio
            If _schedules.Count = 0 Then
                mySYS.log.addlog("SCHEDULE IS EMPTY", clsLog2.Level.WARN, serviceName)
                Return False
            End If
            'revisamos si el vuelo existe
            If Not _schedules.ContainsKey(idx) Then
                mySYS.log.addlog(String.Format("Flight IDX ({0}) not found in the schedule!", idx), clsLog2.Level.ERROR, serviceName)
                Return False
            End If

            Dim flightNumber As String = _schedules(idx).flightNumber
            mySYS.log.addlog(String.Format("Flight {0} => {1}", idx, flightNumber), clsLog2.Level.VERB, serviceName)

            'Reviso cuales son las variables para el vuelo 
            Dim doc As New Xml.XmlDocument()
            ' With no resolver, DTDs or external entities in the OFP are not fetched.
            doc.XmlResolver = Nothing
            doc.LoadXml(_schedules(idx).OFP)
            Dim root As Xml.XmlNode = doc.DocumentElement.SelectSingleNode("/FLIGHT")

            mySYS.log.addlog(String.Format("Loading variables from flight {0}", flightNumber), clsLog2.Level.DEBUG, serviceName)
            ' The previous flight's vars are dropped before loading, so pfpxVars only ever
            ' describes one flight.
            pfpxVars.Clear()
            ' Each step after loadVar catches its own errors and its result is ignored, so a
            ' failing step never stops the later ones. The order matters: the release and
            ' fuel-policy steps read vars loadVar created, calculateCgTow reads TOW and ZFW, and
            ' because addVar keeps the first value stored under a name, earlier steps win any name
            ' clash.
            If loadVar(root, "PFPX") Then
                getReleaseVars(flightNumber)
                processReleaseInfo()
                loadFuelPolicy()
                processOFPVars()
                calculateCgTow()
                mySYS.log.addlog("Variables loaded.", clsLog2.Level.DEBUG, serviceName)
                Return True
            Else
                mySYS.log.addlog(String.Format("Error loading flight {0} variables.", flightNumber), clsLog2.Level.ERROR, serviceName)
                Return False
            End If
        Catch ex As Exception
            mySYS.log.addlog("loadFlightByIDX: " & ex.ToString, clsLog2.Level.FATAL, serviceName)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fuel on board is TOW minus ZFW. Up to 7800 kg goes to the wing station and the rest to the
    ''' centre station. For example, TOW 70000 and ZFW 60000 give 10000 kg: 7800 to the wings and
    ''' 2200 to the centre. The vars are strings here and are converted implicitly, so a missing or
    ''' non-numeric TOW or ZFW ends up in the catch and no CG or trim vars are added.
    ''' </summary>
    Private Sub calculateCgTow()
        Try
            mySYS.log.addlog("Calculating CG & Trim...", clsLog2.Level.DEBUG, serviceName)
            Dim WnB As New clsWeightAndBalance(mySYS.Aircraft.weights.EW.kg, mySYS.Aircraft.ewArm, mySYS.Aircraft.wing)
            Dim TOW As New Weight
            TOW.kg = pfpxVars("PFPX.FLIGHT.TOW")
            Dim tof As New Weight

            tof.kg = pfpxVars("PFPX.FLIGHT.TOW") - pfpxVars("PFPX.FLIGHT.ZFW")
            If tof.kg <= 7800 Then
                WnB.addStation("Fuel Wing", -9, tof.kg)
            Else
                WnB.addStation("Fuel Wings", -9, 7800)
                WnB.addStation("Fuel Center", -5, tof.kg - 7800)
            End If

            Dim CG = WnB.calculateCG()
            ' With "##.##", 25.456 gives "25.46", 0.5 gives ".5" and 0 gives an empty string. If
            ' the OFP already supplied PFPX.FLIGHT.CG, addVar keeps that value and drops the
            ' computed one.
            addVar("PFPX.FLIGHT.CG", CG.ToString("##.##"))
            addVar("PFPX.FLIGHT.TRIM.1", WnB.macToTrim(5, CG, TOW).ToString("##.##"))
            addVar("PFPX.FLIGHT.TRIM.2", WnB.macToTrim(10, CG, TOW).ToString("##.##"))
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, serviceName)
        End Try
    End Sub

    Private Sub processOFPVars()
        Try
            'Proceso lineas OFP-FROM y OFP-TO
            Dim varValue = ""
            'ORIGEN
            If pfpxVars.ContainsKey("PFPX.FLIGHT.ROUTE.PFPXROUTE.ORIGIN.FROM") Then
                varValue = pfpxVars("PFPX.FLIGHT.ROUTE.PFPXROUTE.ORIGIN.FROM")
                ' These are fixed columns: ICAO in chars 4-7, IATA in 9-11, and NAME in 25-39. A
                ' line shorter than 40 chars throws, and the catch then skips every later step of
                ' this Sub, including the INITFL/INITSPEED parse and the FLIGHTNUMBER patch.
                addVar("PFPX.FLIGHT.ROUTE.PFPXROUTE.ORIGIN.ICAO", varValue.Substring(4, 4))
                addVar("PFPX.FLIGHT.ROUTE.PFPXROUTE.ORIGIN.IATA", varValue.Substring(9, 3))
                addVar("PFPX.FLIGHT.ROUTE.PFPXROUTE.ORIGIN.NAME", varValue.Substring(25, 15))
            End If
            'DESTINO
            If pfpxVars.ContainsKey("PFPX.FLIGHT.ROUTE.PFPXROUTE.DESTINATION.TO") Then
                varValue = pfpxVars("PFPX.FLIGHT.ROUTE.PFPXROUTE.DESTINATION.TO")
                addVar("PFPX.FLIGHT.ROUTE.PFPXROUTE.DESTINATION.ICAO", varValue.Substring(4, 4))
                addVar("PFPX.FLIGHT.ROUTE.PFPXROUTE.DESTINATION.IATA", varValue.Substring(9, 3))
                addVar("PFPX.FLIGHT.ROUTE.PFPXROUTE.DESTINATION.NAME", varValue.Substring(25, 15))
            End If
            'Proceso var ATC para determinar INITSPEED y INITFL
            'PFPXSERVERSUB2: ATC-LOAD;-N0350F380 2409N02351W 23S052E/SEL22X 22W030R/BOMOX 27A414R/ASOKO 250/UMPAD 250/BLN 250/OBNIR 250/DADIG
            'PFPXSERVERSUB2: 250/ROSES 250/APLEC 250/ALTIR 300/RL511 300/EPINA 320/TLS 320/BUPAP 320/LMG 320/MAA320/AMS 320/VANER 320/SPI 
            'PFPXSERVERSUB2: 320/OPATA 320/MONCO 350/TILIS 350//NP/V25/NIN/M63 350/AMBIT UUDD
            'Speed = N0350 = INITSPEED
            ' F380
            If pfpxVars.ContainsKey("PFPX.FLIGHT.ATC") Then
                varValue = pfpxVars("PFPX.FLIGHT.ATC")
                ' "-N0350F380" gives INITSPEED 350 and INITFL 380, because CInt drops the leading
                ' zero. If nothing matches, the groups are empty, CInt("") throws, and the
                ' FLIGHTNUMBER patch below is skipped.
                Dim m1 = Regex.Match(varValue, "-N(\d{4})F(\d{3})")
                addVar("PFPX.FLIGHT.ROUTE.INITFL", CInt(m1.Groups(2).Value))
                addVar("PFPX.FLIGHT.ROUTE.INITSPEED", CInt(m1.Groups(1).Value))
            End If
            'PATCH NUM. VUELO
            If pfpxVars.ContainsKey("PFPX.FLIGHT.FLIGHTNUMBER") = False And pfpxVars.ContainsKey("PFPX.FLIGHT.AIRCRAFT") = True Then
                pfpxVars("PFPX.FLIGHT.FLIGHTNUMBER") = pfpxVars("PFPX.FLIGHT.AIRCRAFT")
            End If
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, serviceName)
        End Try
    End Sub

    ''' <summary>
    ''' Builds names by walking the OFP tree: "PFPX" plus "." plus each element name in upper case,
    ''' so &lt;FLIGHT&gt;&lt;TOW&gt;70000&lt;/TOW&gt; gives PFPX.FLIGHT.TOW = 70000. A text node is
    ''' a childless child, so the value is stored under its element's path. An empty element such as
    ''' &lt;X/&gt; is also childless, so its empty InnerText is stored under the parent's name, not
    ''' its own. Attributes are never read.
    ''' </summary>
    Private Function loadVar(ByVal root As Xml.XmlNode, ByVal parentName As String) As Boolean
        Try
            Dim resultVar = parentName
            resultVar &= "." & root.LocalName.ToUpper
            For Each node As Xml.XmlNode In root
                If node.HasChildNodes Then
                    loadVar(node, resultVar)
                Else
                    mySYS.log.addlog(String.Format("Loading variable: {0} => {1}", resultVar, node.InnerText), clsLog2.Level.DEBUG, serviceName)
                    If pfpxVars.ContainsKey(resultVar) Then
                        mySYS.log.addlog(String.Format("Variable: {0} already exists", resultVar), clsLog2.Level.DEBUG, serviceName)
                        addRepeatedVar(resultVar, node.InnerText)
                    Else
                        pfpxVars.Add(resultVar, node.InnerText)
                    End If
                End If
            Next    'node
            Return True
        Catch ex As Exception
            mySYS.log.addlog("Error loading flight vars:" & vbNewLine & ex.ToString, clsLog2.Level.FATAL, serviceName)
            Return False
        End Try
    End Function

    Private Sub addRepeatedVar(ByVal basename As String, ByVal value As String)
        Try
            Dim varName = ""
            ' The new name comes from the last key stored for basename (basename or basename.n).
            ' When that key ends in ".n" the result is basename with n+1, for example A, then A.1,
            ' then A.2. Otherwise it is basename & ".1". The first occurrence always keeps the bare
            ' name.
            Dim lastVar As String = pfpxVars.Keys.Last(Function(k) Regex.IsMatch(k, "^" & Regex.Escape(basename) & "(\.\d+)?$"))
            Dim pattern = "(\.\d+)$"
            Dim lastNum = Regex.Match(lastVar, pattern).ToString
            lastNum = Regex.Replace(lastNum, "[\D]+", "")
            Dim num As Integer
            'Cargar con el ultimo
            If Integer.TryParse(lastNum, num) Then
                varName = Regex.Replace(lastVar, pattern, "." & CStr(num + 1))
            Else
                varName = basename & ".1"
            End If
            mySYS.log.addlog(String.Format("Loading repeated variable: {0} => {1}", varName, value), clsLog2.Level.DEBUG, serviceName)
            pfpxVars.Add(varName, value)
        Catch ex As Exception
            mySYS.log.addlog("addSerializedVar:" & ex.ToString, clsLog2.Level.FATAL, serviceName)
        End Try
    End Sub

    Private Function getReleaseVars(ByVal FlightNumber As String) As Boolean
        Try
            mySYS.log.addlog("Loading additional Release Vars for flight " & FlightNumber, clsLog2.Level.VERB, serviceName)
            Dim release = ""
            ' The release text is the value stored under PFPX.FLIGHT.RELEASE by loadVar.
            Dim RELEASE_VAR = "PFPX.FLIGHT.RELEASE"
            If pfpxVars.ContainsKey(RELEASE_VAR) Then
                release = pfpxVars(RELEASE_VAR)
            Else
                mySYS.log.addlog(String.Format("Realease information for Flight {0} not found", FlightNumber), clsLog2.Level.WARN, serviceName)
                Return False
            End If
            'Primer vamos a eliminar las lineas en blanco.
            Dim GROUP_SEPARATOR As String = Chr(7)
            ' A blank line, or several in a row, becomes one Chr(7) separator, so each block of
            ' text between blank lines becomes GROUPn, counted from 1. For example, "a\n\n\nb"
            ' becomes "a" & Chr(7) & "b".
            release = Regex.Replace(release, "\n\s*\n", GROUP_SEPARATOR)
            'Declarar variables a usar
            Dim varName = ""
            Dim GroupName = ""
            Dim LineName = ""
            Dim ItemName = ""
            Dim g = 0
            Dim i = 0
            Dim l = 0

            For Each grp In release.Split(GROUP_SEPARATOR)
                g += 1
                l = 1
                GroupName = ".GROUP" & g
                For Each line In grp.Split(vbLf)
                    i = 0
                    ' Removes \r so CRLF and LF files give the same items.
                    line = Regex.Replace(line, "[\r\n]", "")
                    mySYS.log.addlog(String.Format("LINE {0} : {1}", l, line), clsLog2.Level.DEBUG, serviceName)
                    LineName = ".LINE" & l
                    ' Only rows with at least 3 tabs (4 or more columns) are stored. Skipped rows
                    ' do not advance l, so LINEn counts only tabular rows in the group. A stored
                    ' name looks like PFPX.FLIGHT.RELEASE.GROUP2.LINE1.ITEM3.
                    Dim tabs = Regex.Matches(line, "\t").Count
                    If tabs < 3 Then
                        mySYS.log.addlog(String.Format("Skipping line {0}", l), clsLog2.Level.DEBUG, serviceName)
                        Continue For
                    End If

                    mySYS.log.addlog("TABS: " & tabs, clsLog2.Level.DEBUG, serviceName)
                    For Each item In line.Split(vbTab)
                        i += 1
                        ItemName = ".ITEM" & i
                        varName = RELEASE_VAR & GroupName & LineName & ItemName
                        mySYS.log.addlog(String.Format("Loading variable: {0} => {1}", varName, item), clsLog2.Level.DEBUG, serviceName)
                        pfpxVars.Add(varName.ToUpper, item)
                    Next
                    l += 1
                Next
            Next

            Return True
        Catch ex As Exception
            handleException(ex, serviceName, "Unable to get RELEASE Vars: " & vbNewLine & ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Scans the raw release text line by line, not group by group. A "FUEL PLAN" or "LOAD PLAN"
    ''' header row switches the mode and stores UNITS, the first KG or LB in the header, or "" if
    ''' neither is found. Later rows with 4+ columns are stored under that plan until the next
    ''' header. Rows before any header are ignored.
    ''' </summary>
    Private Function processReleaseInfo() As Boolean
        mySYS.log.addlog("Processing Release Information ", clsLog2.Level.VERB, serviceName)
        Try
            Dim groupName = ""
            Dim release = pfpxVars("PFPX.FLIGHT.RELEASE")
            Dim RELEASE_VAR = "PFPX.FLIGHT.RELEASE"
            Dim subVar = ""
            Dim valueType = ""
            Dim lineVar As String()
            Dim value As String
            For Each line In release.Split(vbLf)
                mySYS.log.addlog("Line: " & line, clsLog2.Level.DEBUG, serviceName)
                line = Regex.Replace(line, "[\n\r]", "")
                If Regex.Matches(line, "\t").Count > 2 Then
                    lineVar = line.Split(vbTab)
                    'Identificar si se procesa la linea de FUEL o de LOAD
                    If lineVar(0).ToUpper.StartsWith("FUEL PLAN") Then
                        valueType = "FUEL"
                    ElseIf lineVar(0).ToUpper.StartsWith("LOAD PLAN") Then
                        valueType = "LOAD"
                    End If
                    Select Case valueType
                        Case "FUEL"
                            If lineVar(0).ToUpper.StartsWith("FUEL PLAN") Then
                                valueType = "FUEL"
                                groupName = RELEASE_VAR & ".FUELPLAN."
                                value = Regex.Match(lineVar(0).ToUpper, "(KG)|(LB)").ToString.ToUpper
                                'Procesar UNITS 
                                addVar(groupName & "UNITS", value)
                                addVar(groupName & "POLICY", lineVar(1))
                            Else
                                ' Non-word characters are removed from column 0, so "Trip Fuel"
                                ' becomes "TripFuel". Fuel row names keep their source case while
                                ' load row names are upper-cased, and pfpxVars lookups are
                                ' case-sensitive.
                                subVar = groupName & Regex.Replace(lineVar(0), "\W", "").Trim & "."
                                ' APT is stored only when its column is not empty.
                                If lineVar(1).Length > 0 Then addVar(subVar & "APT", lineVar(1).Trim)
                                addVar(subVar & "FUEL", lineVar(2))
                                addVar(subVar & "TIME", lineVar(3))
                            End If
                        Case "LOAD"
                            If lineVar(0).ToUpper.StartsWith("LOAD PLAN") Then
                                valueType = "LOAD"
                                groupName = RELEASE_VAR & ".LOADPLAN."
                                'Procesar UNITS 
                                Dim LoadUnits = Regex.Match(lineVar(0).ToUpper, "(KG)|(LB)").ToString.ToUpper
                                addVar(groupName & "UNITS", LoadUnits)
                            Else
                                subVar = groupName & Regex.Replace(lineVar(0), "\W", "").Trim.ToUpper & "."
                                If lineVar(1).Length > 0 Then addVar(subVar & "OBS", lineVar(1).Trim)
                                addVar(subVar & "PLAN", lineVar(2))
                                addVar(subVar & "LIMIT", lineVar(3))
                            End If
                    End Select
                End If
            Next
            Return True
        Catch ex As Exception
            mySYS.log.addlog("Unable to process release-> " & ex.ToString, clsLog2.Level.FATAL, serviceName)
            Return False
        End Try
    End Function

    Private Function loadFuelPolicy() As Boolean
        Try
            mySYS.log.addlog("Loading Fuel Policy variables...", clsLog2.Level.INFO, serviceName)
            Dim policyFile As String = mySYS.config.getConfig("PFPX.DataFolder") & "\FuelPolicy\"

            ' The policy file is DataFolder\FuelPolicy\<FUELPOLICY>.policy, with the name taken
            ' from the flight vars.
            If pfpxVars.ContainsKey("PFPX.FLIGHT.FUELPOLICY") Then
                mySYS.log.addlog("Fuel policy available: " & pfpxVars("PFPX.FLIGHT.FUELPOLICY"), clsLog2.Level.INFO, serviceName)
                policyFile &= pfpxVars("PFPX.FLIGHT.FUELPOLICY") & ".policy"
            Else
                mySYS.log.addlog("Fuel policy not available", clsLog2.Level.ERROR, serviceName)
                Return False
            End If

            Dim doc As New Xml.XmlDocument()
            doc.XmlResolver = Nothing
            Dim VAR_BASE As String = "PFPX.FLIGHT.FUEL_POLICY."


            'Leer el contenido del archivo
            If File.Exists(policyFile) Then
                doc.Load(policyFile)
            Else
                mySYS.log.addlog("Fuel Policy file not found: " & policyFile, clsLog2.Level.ERROR, serviceName)
                Return False
            End If

            'Aqui se lee cual es la raiz del archivo XML 
            Dim policyData As Xml.XmlNode = doc.DocumentElement.SelectSingleNode("/PFPX_FUEL_POLICY")
            'Ubicar todos los nodos
            For Each node As Xml.XmlNode In policyData
                mySYS.log.addlog(String.Format("Loading variable: {0} => {1}", VAR_BASE & node.LocalName, node.InnerText), clsLog2.Level.DEBUG, serviceName)
                If pfpxVars.ContainsKey(VAR_BASE & node.LocalName) Then
                    mySYS.log.addlog(String.Format("Variable: {0} already exists", VAR_BASE & node.LocalName), clsLog2.Level.DEBUG, serviceName)
                    addRepeatedVar(VAR_BASE & node.LocalName, node.InnerText)
                Else
                    pfpxVars.Add(VAR_BASE & node.LocalName, node.InnerText)
                End If
            Next

            Return True
        Catch ex As Exception
            mySYS.log.addlog("Unable to read fuel policy-> " & ex.ToString, clsLog2.Level.FATAL, serviceName)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The first value stored under a name wins. Later values are only logged, and the function
    ''' still returns True.
    ''' </summary>
    Private Function addVar(ByVal name As String, ByVal value As String) As Boolean
        Try
            If pfpxVars.ContainsKey(name) Then
                mySYS.log.addlog(String.Format("Variable: {0} already exists", name), clsLog2.Level.WARN, serviceName)
            Else
                mySYS.log.addlog(String.Format("Loading variable: {0} => {1}", name, value), clsLog2.Level.DEBUG, serviceName)
                pfpxVars.Add(name, value)
            End If
            Return True
        Catch ex As System.Exception
            mySYS.log.addlog(String.Format("Unable to add variable: {0} => {1}", name, value), clsLog2.Level.FATAL, serviceName)
            Return False
        End Try
    End Function

    Private Function getVar(ByVal FlightID As String, ByVal varName As String) As String
        Try
            mySYS.log.addlog(String.Format("Getting variable {0} for flight {1}", varName, FlightID), clsLog2.Level.VERB, serviceName)
            Dim varValue = ""
            ' If the flight cannot be loaded, this returns "" rather than a not-found message.
            If flightLoaded(FlightID) Then
                If pfpxVars.ContainsKey(varName) Then
                    varValue = pfpxVars(varName)
                Else
                    Return String.Format("Variable {0} for Flight {1} not found", varName, FlightID)
                End If
            End If
            Return varValue
        Catch ex As System.Exception
            handleException(ex, serviceName, String.Format("Unable to get varibale {0}", varName) & vbNewLine & ex.ToString)
            Return "ERROR"
        End Try
    End Function

    Private Function flightLoaded(ByVal FlightNumber As String) As Boolean
        mySYS.log.addlog(String.Format("Checking if is any flight loaded.", FlightNumber), clsLog2.Level.DEBUG, serviceName)
        If pfpxVars.Count = 0 Then
            mySYS.log.addlog(String.Format("No flight loaded. Loading flight {0}", FlightNumber), clsLog2.Level.DEBUG, serviceName)
            If FindFlight(FlightNumber) Then
                mySYS.log.addlog(String.Format("Flight {0} Loaded.", FlightNumber), clsLog2.Level.DEBUG, serviceName)
                Return True
            Else
                mySYS.log.addlog(String.Format("Error loading Flight {0}.", FlightNumber), clsLog2.Level.ERROR, serviceName)
                Return False
            End If
        ElseIf pfpxVars.ContainsKey("PFPX.FLIGHT.FLIGHTNUMBER") Then
            ' This passes when the requested id contains the loaded number, so "ABC123" and "1234"
            ' both pass for a loaded "123". If vars exist but there is no FLIGHTNUMBER, it returns
            ' False without trying to load.
            If FlightNumber.Contains(pfpxVars("PFPX.FLIGHT.FLIGHTNUMBER")) Then
                mySYS.log.addlog(String.Format("Flight {0} is already Loaded.", FlightNumber), clsLog2.Level.DEBUG, serviceName)
                Return True
            Else
                mySYS.log.addlog(String.Format("Flight {0} is not loaded.", FlightNumber), clsLog2.Level.DEBUG, serviceName)
                If FindFlight(FlightNumber) Then
                    mySYS.log.addlog(String.Format("Flight {0} loaded.", FlightNumber), clsLog2.Level.DEBUG, serviceName)
                    Return True
                Else
                    mySYS.log.addlog(String.Format("Error loading Flight {0}.", FlightNumber), clsLog2.Level.ERROR, serviceName)
                    Return False
                End If
            End If
        End If
        Return False
    End Function

    Public Function getTemplate(ByVal flightID As String, ByVal templateName As String) As String
        Try
            mySYS.log.addlog("Getting template for flight " & flightID, clsLog2.Level.VERB, serviceName)
            Dim result = ""
            ' FindFlight may load a different flight and replace pfpxVars. The template reads the
            ' vars of the mySYS.PFPX instance.
            If FindFlight(flightID) Then
                mySYS.log.addlog("Applying template", clsLog2.Level.VERB, serviceName)
                Dim Template As New clsTemplate(templateName, mySYS.PFPX.pfpxVars)
                result = Template.output
            Else
                mySYS.log.addlog("Nothing to do...", clsLog2.Level.VERB, serviceName)
                result = ""
            End If
            Return result
        Catch ex As System.Exception
            handleException(ex, serviceName, "Unable to create from template: " & vbNewLine & ex.ToString)
            Return ""
        End Try
    End Function

    Public Function getRoute(ByVal FlightID As String, Optional ByVal extendedResult As Boolean = False) As String
        Try
            mySYS.log.addlog(String.Format("Getting route for flight {0}", FlightID), clsLog2.Level.VERB, serviceName)
            Dim varValue = ""
            If flightLoaded(FlightID) AndAlso pfpxVars.ContainsKey("PFPX.FLIGHT.ROUTE.PFPXROUTE.GENERAL.ATC") Then
                varValue = pfpxVars("PFPX.FLIGHT.ROUTE.PFPXROUTE.GENERAL.ATC")
            Else
                Return String.Format("Route for Flight {0} not found", FlightID)
            End If
            'Eliminar SID y STAR
            ' partiendo del origen hasta llegar a un punto con coordenadas
            'Eliminamos los puntos que hay entre el origen hasta el punto donde empiezan las coordenadas
            If pfpxVars.ContainsKey("PFPX.FLIGHT.ROUTE.PFPXROUTE.ORIGIN.SID") Then
                ' The SID and STAR texts are used as regex patterns, so a "." in them matches any
                ' character. Every occurrence in the route is removed.
                varValue = Regex.Replace(varValue, pfpxVars("PFPX.FLIGHT.ROUTE.PFPXROUTE.ORIGIN.SID"), "")
            End If
            'Eliminamos el STAR desde el mas proximo antes del destino
            If pfpxVars.ContainsKey("PFPX.FLIGHT.ROUTE.PFPXROUTE.DESTINATION.STAR") Then
                varValue = Regex.Replace(varValue, pfpxVars("PFPX.FLIGHT.ROUTE.PFPXROUTE.DESTINATION.STAR"), "")
            End If
            'POR ULTIMO HAY QUE LIMPIAR EL STRING DE FORMA QUE SOLO QUEDE UN ESPACIO ENTRE CADA PUNTO
            varValue = Regex.Replace(varValue, "\s+", " ").Trim
            If extendedResult Then
                ' If PFPX.FLIGHT.FROM or PFPX.FLIGHT.TO is missing, this throws and getRoute
                ' returns "".
                varValue = String.Format("{0} {1} {2}", pfpxVars("PFPX.FLIGHT.FROM"), varValue, pfpxVars("PFPX.FLIGHT.TO"))
                If mySYS.prosim.saveRouteToCompanyRoutes(varValue) Then
                    ' The route is validated 5 s after it is saved, and the request waits for
                    ' that.
                    System.Threading.Thread.Sleep(5000)
                    Select Case mySYS.prosim.validateRoute()
                        ' The first character is a status: 0 means the route follows, 1 means
                        ' invalid waypoints, 2 means not found and 9 means another result. A
                        ' failed save returns text with no status digit.
                        Case clsProsim.prosimFlightPlanError.ALL_OK
                            Return "0" & varValue
                        Case clsProsim.prosimFlightPlanError.VALIDATION_ERROR
                            Return "1INVALID WAYPOINTS FOUND. ROUTE NOT LOADED."
                        Case clsProsim.prosimFlightPlanError.PATH_NOT_FOUND
                            Return "2ROUTE NOT FOUND"
                        Case Else
                            Return "9OPERATIONS SERVER ERROR"
                    End Select
                Else
                    Return "OPERATIONS SERVER ERROR"
                End If
            Else
                Return varValue
            End If
        Catch ex As Exception
            handleException(ex, serviceName, String.Format("Unable to get route for flight {0}", FlightID) & vbNewLine & ex.ToString)
            Return ""
        End Try
    End Function

#End Region

#Region "Schedules"
    Private Function ReadSchedules() As Boolean
        Try
            _schedules.Clear()
            _allSchedules.Clear()
            Dim doc As New Xml.XmlDocument()
            doc.XmlResolver = Nothing
            Dim Is_OFP = False
            Dim DataLines = ""
            For Each line As String In File.ReadAllLines(SCHEDULES_FILE)
                ' Lines from an <ofp> line through its </ofp> line are dropped, including the
                ' closing line. A one-line <ofp>...</ofp> is dropped as well.
                If line.Trim.ToLower.StartsWith("<ofp>") Then Is_OFP = True
                If line.Trim.ToLower.EndsWith("</ofp>") Or line.Trim.ToLower.StartsWith("</ofp>") Then
                    Is_OFP = False
                Else
                    ' Escaped angle brackets are decoded before LoadXml, so escaped markup in the
                    ' kept lines is parsed as elements.
                    line = line.Replace("&lt;", "<").Replace("&gt;", ">")
                    If Is_OFP = False Then
                        DataLines &= vbLf & line
                    End If
                End If
            Next
            doc.LoadXml(DataLines)
            Dim root = doc.DocumentElement.SelectSingleNode("/PFPX_FLIGHT_LIST")
            Dim NumFlights = 1
            Dim NumAllFlights = 1
            Dim airportRow As DataRow = Nothing
            Dim whereClause = "AirportICAO='{0}'"
            For Each flightNode As Xml.XmlNode In root.SelectNodes("FLIGHT")

                Dim Service = New _scheduledFlight
                Service.airline = If(IsNothing(flightNode.SelectSingleNode("Airline")),
                    "",
                    flightNode.SelectSingleNode("Airline").InnerText)
                ' When there is no FlightNumber, the Aircraft text with dashes removed is used
                ' instead, so "EC-ABC" becomes "ECABC".
                Service.flightNumber = If(IsNothing(flightNode.SelectSingleNode("FlightNumber")),
                    flightNode.SelectSingleNode("Aircraft").InnerText.Replace("-", ""),
                    flightNode.SelectSingleNode("FlightNumber").InnerText)
                Service.origin = flightNode.SelectSingleNode("From").InnerText
                Service.destination = flightNode.SelectSingleNode("To").InnerText
                Service.aircraft = If(IsNothing(flightNode.SelectSingleNode("Aircraft")),
                    "",
                    flightNode.SelectSingleNode("Aircraft").InnerText)
                ' The fallback reads Airline and FlightNumber, so missing either one throws. Any
                ' exception in this loop ends the load with the flights read so far kept and
                ' status 2.
                Service.flightNumberIATA = If(IsNothing(flightNode.SelectSingleNode("CommercialFlightNumber")),
                    flightNode.SelectSingleNode("Airline").InnerText & flightNode.SelectSingleNode("FlightNumber").InnerText,
                    flightNode.SelectSingleNode("CommercialFlightNumber").InnerText)

                'Add Airport Data
                airportRow = mySYS.DATABASE.tables("airports").table.Select(String.Format(whereClause, Service.origin.Replace("'", "''")))(0)
                Service.fromEX.ICAO = airportRow(5)
                Service.fromEX.IATA = airportRow(4)
                Service.fromEX.NAME = airportRow(1).ToString.ToUpper

                airportRow = mySYS.DATABASE.tables("airports").table.Select(String.Format(whereClause, Service.destination.Replace("'", "''")))(0)
                Service.toEX.ICAO = airportRow(5)
                Service.toEX.IATA = airportRow(4)
                Service.toEX.NAME = airportRow(1).ToString.ToUpper

                'Cargo las horas
                Service.STD = CDate(flightNode.SelectSingleNode("STD").InnerXml)
                Service.STA = CDate(flightNode.SelectSingleNode("STA").InnerXml)

                If Not (IsNothing(flightNode.SelectSingleNode("Release"))) Then
                    ' Only these flights get an OFP, which loadFlightByIDX needs. Every flight
                    ' still reaches _allSchedules.
                    If flightNode.SelectSingleNode("AircraftType").InnerText = "B738" Then
                        Service.OFP = flightNode.OuterXml
                        _schedules.Add(NumFlights, Service)
                        NumFlights += 1
                    End If
                End If
                ' _scheduledFlight is a Structure, so each dictionary holds its own copy of Service.
                _allSchedules.Add(NumAllFlights, Service)
                NumAllFlights += 1
            Next

            For Each service As KeyValuePair(Of Integer, _scheduledFlight) In _schedules
                Dim Day As String = service.Value.STD.ToString("dd")
                Dim Time As String = service.Value.STD.ToString("HHmm")
                mySYS.log.addlog(String.Format("IDX: {0} DAY: {1} TIME: {2} FLTNO: {3}{4} AIRCRAFT: {5} ORIGIN: {6} DESTINATION: {7}",
                    service.Key, Day, Time,
                    service.Value.airline, service.Value.flightNumber,
                    service.Value.aircraft,
                    service.Value.origin, service.Value.destination),
                    clsLog2.Level.DEBUG, serviceName)
            Next
            Info.status = mdlUtils.STATUS.OK
            mySYS.status.messages.unset(782)
            Info.message = "SCHEDULES.TXT OK"
            Info.message &= vbNewLine & _schedules.Count & " FLIGHT(S)"
            Return True
        Catch ex As System.Exception
            mySYS.log.addlog("UNABLE TO LOAD SCHEDULES: " & ex.ToString, clsLog2.Level.FATAL, serviceName)
            Info.status = mdlUtils.STATUS.FAIL
            mySYS.status.messages.set(782)
            Info.message = "SCHED FILE ERR"
            Return False
        End Try
    End Function

    ''' <summary>
    ''' params holds the flight number text, origin and destination in that order. Without params,
    ''' the next candidate in the time window at refAirport is used. A result of 0 means no service.
    ''' </summary>
    Public Function getService(ByRef currentFlight As clsACARS.clsACARSFlight, Optional ByVal refAirport As String = "",
                               Optional params As ArrayList = Nothing) As Boolean
        Try
            Dim srv As Integer = 0
            If IsNothing(params) Then
                srv = hasService("", refAirport)
            Else
                srv = searchService(params)
            End If

            If Not srv = 0 Then
                mySYS.log.addlog("Service found in PFPX: " & _schedules(srv).flightNumber, clsLog2.Level.DEBUG, serviceName)
                loadFlightByIDX(srv)
                currentFlight.STD = _schedules(srv).STD.ToString("HHmm")
                currentFlight.DAY = _schedules(srv).STD.ToString("dd")
                currentFlight.Origin = _schedules(srv).origin
                currentFlight.Destination = _schedules(srv).destination
                currentFlight.FlightNumber = _schedules(srv).airline + _schedules(srv).flightNumber
                ' getRoute is given the bare schedule number, without the airline prefix.
                currentFlight.Route = getRoute(_schedules(srv).flightNumber)
                Return True
            Else
                mySYS.log.addlog("No suitable service found in PFPX", clsLog2.Level.WARN, serviceName)
                Return False
            End If
        Catch ex As System.Exception
            mySYS.log.addlog("getService: " & ex.ToString(), clsLog2.Level.FATAL, serviceName)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The window is measured in hours from now (UTC) to STD, so STD is treated as UTC. A flight is
    ''' a candidate only when TimeFrameBefore &lt; diff &lt; TimeFrameAfter, both strict. For
    ''' example, with -2 and 6, an STD 3 h ahead qualifies but one 6 h ahead does not. An empty
    ''' origin matches every origin.
    ''' </summary>
    Private Function hasService(ByVal aircraft As String, ByVal origin As String) As Integer
        Try
            mySYS.log.addlog("Looking for suitable services...", clsLog2.Level.DEBUG, serviceName)
            mySYS.log.addlog(String.Format("Current UTC time: {0} | Current Local Time: {1}",
                                           formatTimestamp(Now, True), Now.ToString("HH:mm")),
                                           clsLog2.Level.DEBUG, serviceName)
            _IDXs.Clear()
            Dim timeFrameBefore As Integer = CInt(mySYS.config.getConfig("PFPX.TimeFrameBefore"))
            Dim timeFrameAfter As Integer = CInt(mySYS.config.getConfig("PFPX.TimeFrameAfter"))
            Dim srv As Integer = 1
            Dim hoursToSTD As Integer
            If _schedules.Count > 0 Then
                For Each service As KeyValuePair(Of Integer, _scheduledFlight) In _schedules
                    hoursToSTD = DateDiff(DateInterval.Hour, Now.ToUniversalTime, service.Value.STD)
                    If (service.Value.origin = origin Or origin = "") And (hoursToSTD < timeFrameAfter And hoursToSTD > timeFrameBefore) Then
                        _IDXs.Add(srv, service.Key)
                        mySYS.log.addlog(String.Format("TIME: {0} FLTNO: {1}{2} AIRCRAFT: {3} ORIGIN: {4} DESTINATION: {5}",
                            _schedules(service.Key).STD.ToString("HHmm"),
                            _schedules(service.Key).airline,
                            _schedules(service.Key).flightNumber,
                            _schedules(service.Key).aircraft,
                            _schedules(service.Key).origin,
                            _schedules(service.Key).destination),
                            clsLog2.Level.DEBUG, serviceName)
                        srv += 1
                    End If
                Next
                ' Each call rebuilds the candidate list and moves _IDXsCounter to the next entry,
                ' wrapping to 1. With 3 candidates, successive calls return candidates 1, 2, 3, 1.
                ' When there are no candidates, the counter resets to 0.
                If _IDXs.Count > 0 Then
                    If _IDXs.ContainsKey(_IDXsCounter + 1) Then
                        _IDXsCounter += 1
                    Else
                        _IDXsCounter = 1
                    End If
                    Return _IDXs(_IDXsCounter)
                End If
            End If
            _IDXsCounter = 0
            Return 0
        Catch ex As System.Exception
            mySYS.log.addlog("hasService: " & vbNewLine & ex.ToString, clsLog2.Level.FATAL, serviceName)
            Return 0
        End Try
    End Function

    Private Function searchService(ByVal params As Object) As Integer
        Try
            mySYS.log.addlog(String.Format("Looking for service: {0} {1}/{2}", params(0), params(1), params(2)), clsLog2.Level.DEBUG, serviceName)
            If _schedules.Count > 0 Then
                For Each service As KeyValuePair(Of Integer, _scheduledFlight) In _schedules
                    ' Matches when the given text contains the schedule number, so "ABC123"
                    ' matches 123. The first match in key order wins.
                    If params(0).ToString.Contains(service.Value.flightNumber) And
                    service.Value.origin = params(1) And
                    service.Value.destination = params(2) Then
                        mySYS.log.addlog(String.Format("TIME: {0} FLTNO: {1}{2} AIRCRAFT: {3} ORIGIN: {4} DESTINATION: {5}",
                            _schedules(service.Key).STD.ToString("HHmm"),
                            _schedules(service.Key).airline,
                            _schedules(service.Key).flightNumber,
                            _schedules(service.Key).aircraft,
                            _schedules(service.Key).origin,
                            _schedules(service.Key).destination),
                            clsLog2.Level.DEBUG, serviceName)
                        Return service.Key
                    End If
                Next
                mySYS.log.addlog("SERVICE NOT FOUND", clsLog2.Level.WARN, serviceName)
            Else
                mySYS.log.addlog("EMPTY SCHEDULE", clsLog2.Level.WARN, serviceName)
            End If
            Return 0
        Catch ex As System.Exception
            mySYS.log.addlog("searchService: " & ex.ToString, clsLog2.Level.FATAL, serviceName)
            Return 0
        End Try
    End Function

    'Handle the schedule file change
    Private Sub watcherChangeHandler(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles fsw.Changed
        ' Events stay off during the reload so that the repeated Changed events one save can raise
        ' do not start overlapping reloads. The pause gives the writer time to finish.
        fsw.EnableRaisingEvents = False
        mySYS.log.addlog("Schedules.txt file change detected. Reloading schedules...", clsLog2.Level.DEBUG, serviceName)
        System.Threading.Thread.Sleep(1000)
        ReadSchedules()
        fsw.EnableRaisingEvents = True
    End Sub
#End Region

    ''' <summary>
    ''' Nothing runs here; reloads are driven by the watcher.
    ''' </summary>
    Public Overrides Sub ServiceTask()
    End Sub

    ''' <summary>
    ''' status is 0 after a successful schedule load and 2 otherwise. lblStatus returns only
    ''' message.
    ''' </summary>
    Structure _INFO
        Dim status As Integer
        Dim version As Long
        Dim message As String
        Public Function lblStatus() As String
            Try
                Dim result = ""
                result &= Me.message
                Return result
            Catch ex As System.Exception
                mySYS.log.addlog(ex.ToString(), clsLog2.Level.FATAL, "PFPX")
                Return ""
            End Try
        End Function
    End Structure

    ''' <summary>
    ''' One scheduled flight. OFP is the FLIGHT element's OuterXml, and fromEX and toEX come from
    ''' the airports table.
    ''' </summary>
    Private Structure _scheduledFlight
        Dim airline As String
        Dim flightNumber As String
        Dim flightNumberIATA As String
        Dim origin As String
        Dim destination As String
        Dim aircraft As String
        Dim aircraftType As String
        Dim STD As Date
        Dim STA As Date
        Dim OFP As String
        Dim fromEX As _airportEX
        Dim toEX As _airportEX
        Public Structure _airportEX
            Dim ICAO As String
            Dim IATA As String
            Dim NAME As String
        End Structure
    End Structure

End Class
