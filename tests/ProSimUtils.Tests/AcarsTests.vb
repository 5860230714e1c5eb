Imports System.IO
Imports System.Threading

''' <summary>
''' The ACARS hub (clsACARS) against the ProSim, simulator, Hoppie and company-server stand-ins. The OOOI cycle
''' follows ProSim's brake, doors and ground state (one step per 5 s tick); each test puts back what it changes
''' and stops the simulator again.
''' </summary>
<Collection("program")>
Public Class AcarsTests
    Implements IDisposable

    ''' <summary>
    ''' Sends each line to the fixture's host console in the given order, one call per line; nothing
    ''' is waited for, so callers follow it with waitFor when they need the effect.
    ''' </summary>
    Private Shared Sub host(ParamArray lines() As String)
        For Each l In lines
            ProgramFixture.host(l)
        Next
    End Sub

    ''' <summary>
    ''' Each setting's value from before the test, keyed by setting name; xUnit builds a new
    ''' instance for each test, so this starts empty every time and Dispose restores only what this
    ''' test changed.
    ''' </summary>
    Private ReadOnly kept As New Dictionary(Of String, String)

    ''' <summary>Changes a setting for this test; Dispose puts back the value it had.</summary>
    Private Sub setting(name As String, value As String)
        ' Only the first change of a name records the old value, so setting a name to A and then
        ' to B still restores the value from before the test.
        If Not kept.ContainsKey(name) Then kept(name) = CStr(config.getConfig(name))
        config.setConfig(name, value)
    End Sub

    ''' <summary>
    ''' The query goes out as given, so values must already be URL-encoded (for example %20); the
    ''' response body is returned as text.
    ''' </summary>
    Private Shared Function req(query As String) As String
        Return ProgramFixture.get("/acars?" & query)
    End Function

    ''' <summary>Starts the simulator; its tail number is the Hoppie station callsign once a poll has seen it.</summary>
    Private Shared Sub startSim(ParamArray sets() As String)
        ' Each value becomes a "sim set" line and "sim start" comes last, so the values apply
        ' before the start; for example startSim("fuel 12000") sends "sim set fuel 12000" and then
        ' "sim start".
        host(sets.Select(Function(v) "sim set " & v).Concat({"sim start"}).ToArray)
        ' Waiting for both the connected status and the callsign EC-PSU means later Hoppie calls
        ' already go out under the tail number.
        waitFor(Function() fs.Info.status = 0 AndAlso hoppie.getFrom = "EC-PSU")
    End Sub

    ''' <summary>Changes ProSim's datarefs and waits for the CDU's OOOI report of the event.</summary>
    Private Shared Sub oooiStep(evt As String, ParamArray sets() As String)
        ' The mark is taken before the datarefs change, so an OOOI report printed earlier for
        ' another event is not counted.
        Dim m = mark()
        host(sets.Select(Function(s) "prosim set " & s).ToArray)
        ' Steps must come in OUT, OFF, ON, IN order, since each call waits for the report of its
        ' own event before the next change is made.
        waitFor(Function() printed(m, "CDU aoc.send.oooi " & evt))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A cycle cut short by a failure ends here, so the next test starts at IN.
        ACARS.OOOI.current = clsACARS.clsOOOI.OOOI._IN
        ' Only settings recorded by setting are written back; anything else the test changed is
        ' left as it is.
        For Each k In kept
            config.setConfig(k.Key, k.Value)
        Next
        ' The four FMS fields are sent with no value so the next test's flight data starts empty,
        ' and only then is the simulator stopped.
        host("prosim set aircraft.fms.flightNumber", "prosim set aircraft.fms.origin", "prosim set aircraft.fms.destination", "prosim set aircraft.fms.route", "sim stop")
        ' Status 2 is the value awaited after every "sim stop" in these tests; waiting here keeps
        ' the next test's startSim from seeing this connection.
        waitFor(Function() fs.Info.status = 2)
    End Sub

    <Fact>
    Public Sub CommandsAnswerFromSettingsProSimAndHoppie()
        Assert.Equal("", req("command=fmsreset"))
        ' The initialize answer is read while SATCOM still has its default value, so it serves as
        ' the baseline.
        Dim init = req("command=initialize")
        setting("ACARS.SATCOMEnabled", "True")
        ' The expected string is the baseline with only character 48 replaced by "1", so a
        ' difference anywhere else fails the test.
        Assert.Equal(init.Remove(48, 1).Insert(48, "1"), req("command=initialize"))
        Assert.Equal("0", init.Substring(48, 1))
        ' The sensor string has seven characters; with the APU off it reads 0100010, and switching
        ' the APU on changes only the last character (0100011).
        Assert.Equal("0100010", req("command=sensors"))
        host("prosim set aircraft.apu True")
        ' The ProSim change reaches the program asynchronously, so the new sensor string is polled
        ' for rather than asserted at once.
        waitFor(Function() req("command=sensors") = "0100011")
        host("prosim set aircraft.apu False")
        ' The stored ETA is 0123, so the fractional part of 0123.5 is dropped.
        Assert.Equal("", req("command=eta&value=0123.5"))
        Assert.Equal("0123", ACARS.VARS._ETA)
        ' An empty value clears the ETA, so it does not carry over to later commands or tests.
        req("command=eta&value=")
        ' The simulator starts only here because the loadsheet goes to station EC-PSU, which is
        ' the simulator's tail number.
        startSim()
        Dim m = mark()
        host("hoppie data EC-PSU.lsh|LOADSHEET EDNO 1")
        ' The command answers at once with an empty body; the loadsheet shows on the CDU only
        ' after a later poll fetches it.
        Assert.Equal("", req("command=loadsheet"))
        waitFor(Function() printed(m, "CDU message.uplink.loadsheet", "LOADSHEET EDNO 1"))
    End Sub

    <Fact>
    Public Sub VirtualAirlineFlightIsFilledRoutedLoadedAndGetsItsLoadsheet()
        ' The company routes file is read before the test and written back in Finally, because
        ' loading a flight plan saves its route into it.
        Dim routes As String = Path.Combine(config.getConfig("ProSim737.Folder"), "companyroutes.xml"), routesKept As String = File.ReadAllText(routes)
        ' The virtual-airline stand-in gives pilot PSU001 the flight PSU456 EGLL-LFPG via DVR.
        setting("ACARS.SourceAOCINIT", "VA")
        setting("ACARS.SourceLOADSHEET", "HOPPIE")
        Try
            ' The fetched flight's output is six digits followed by origin, destination and flight
            ' number, for example ddddddEGLLLFPGPSU456.
            req("command=aoc.preflight.init.auto&ref=")
            Assert.Matches("^\d{6}EGLLLFPGPSU456$", ACARS.currentFlight.output)
            ' Tomorrow's flight is not the one held: it is fetched, and its route saved to ProSim's company routes and validated.
            Assert.Equal("0EGLL DVR LFPG", req("command=aoc.request.fpl.load&flightno=456&dep=EGLL&arr=LFPG&day=" & Now.AddDays(1).ToString("dd")))
            Assert.Equal("", req("command=aoc.request.fpl.accept"))
            ' The accepted route reaches the FMS asynchronously; dispatch is inserted only after
            ' leg.Route reads DVR.
            waitFor(Function() FMS.leg.Route = "DVR")
            Assert.Equal("<PRE/>FLIGHT LOADED", req("command=dispatch.insertflight&origin=EGLL&destination=LFPG&flightno=PSU456&route=DVR"))
            startSim()
            Dim m = mark()
            host("hoppie data EC-PSU.lsh|LOADSHEET PSU456 EDNO 2")
            ' With SourceLOADSHEET set to HOPPIE, the request answers empty, and the loadsheet for
            ' PSU456 reaches the CDU after a poll.
            Assert.Equal("", req("command=aoc.preflight.loadsheet.request"))
            waitFor(Function() printed(m, "CDU message.uplink.loadsheet", "LOADSHEET PSU456 EDNO 2"))
        Finally
            File.WriteAllText(routes, routesKept)
        End Try
    End Sub

    <Fact>
    Public Sub MessagesReachWeatherAtisAndTheBuffers()
        ' Both the weather request and the ATIS built from WEATHER read this LEBL report; the
        ' Finally sends the same command with no report.
        host("weather metar LEBL LEBL 151030Z 27008KT CAVOK 15/05 Q1020")
        setting("ACARS.SourceATIS", "WEATHER")
        setting("ACARS.SourceCLX", "SELF")
        Dim m = mark()
        Try
            ' The station is sent in lower case as lebl, and the uplink still holds the LEBL
            ' report.
            Assert.Equal("", req("message=2S&station1=lebl&metar=SEL"))
            waitFor(Function() printed(m, "CDU message.uplink.weather", "LEBL 151030Z 27008KT CAVOK"))
            Assert.Equal("", req("message=5D&airport=LEBL&type=departure&mode=single%20report"))
            ' With SourceATIS set to WEATHER, the ATIS takes its time from the METAR: the
            ' observation 151030Z gives "LEBL INFORMATION 1030Z".
            waitFor(Function() printed(m, "CDU A9", "LEBL INFORMATION 1030Z"))
            ' In the listed request, mach 825 and fl 350 are joined as M825F350 after the entry
            ' point and time (1030Z).
            Assert.Equal("ACK", req("message=B1&id=PSU123&entry=ORRSA&time=1030&mach=825&fl=350&facility=GANDER&rem1=&rem2="))
            Assert.Equal("ACK", req("message=B3&id=PSU123&ac=B738&ori=LEMD&dest=LEBL&gate=G29&facility=LEMD&atis=F&rem1=&rem2="))
            Assert.Equal("ACK", req("message=B4"))
            ' Both clearance requests must show in the message list; the departure one shows only
            ' the id, aircraft type and destination of the fields sent.
            waitFor(Function() ProgramFixture.get("/message?command=list").Contains("REQUEST OCEANIC CLEARANCE" & vbCrLf & "PSU123 ENTRY POINT ORRSA AT 1030Z M825F350") AndAlso
                        ProgramFixture.get("/message?command=list").Contains("REQUEST DEPARTURE CLEARANCE" & vbCrLf & "PSU123 B738 TO LEBL"))
        Finally
            host("weather metar LEBL")
        End Try
    End Sub

    <Fact>
    Public Sub OooiCycleStampsReportsAdvisesAndSendsCompanyMessages()
        ' The fuel is set before the start, and with SendFuel on the OUT report carries an FOB
        ' field taken from it.
        startSim("fuel 12000")
        setting("ACARS.SendFuel", "True")
        setting("ACARS.SendETA", "True")
        ' With SendETA on, this value appears as ETA/1130 in the OUT report.
        req("command=eta&value=1130")
        ' No destination yet: the FMS is not initialised, so OUT brings the INIT advisory.
        host("prosim set aircraft.fms.flightNumber PSU123", "prosim set aircraft.fms.origin LEMD", "prosim set aircraft.fms.destination")
        ' company is the prefix of every line sent to the company server, followed by the label:
        ' here QE for OUT, QF for OFF, QC for ON and QD for IN.
        Dim m = mark(), company = "COMPANY acars.example/acars/send_message.php label="
        Try
            ' The FMS must hold the origin and report status 1 before the brake is released, so
            ' that OUT sees a flight without a destination.
            waitFor(Function() FMS.leg.origin = "LEMD" AndAlso FMS.Info.status = 1)
            oooiStep("OUT", "aircraft.parkingBrake False")
            waitFor(Function() printed(m, "CDU aoc.advisory.initialize") AndAlso printed(m, company & "QE tail=EC-PSU flightid=PSU123 content=OUTRP LEMD/ EC-PSU OUT/", "FOB/5443.1", "ETA/1130 mode=2"))
            waitFor(Function() clsGateMonitor.clsStatus.Instance.text.StartsWith("DEPARTED"))
            ' Twenty minutes at the gate after OUT bring the DELAY advisory.
            GetType(clsACARS.clsOOOI).GetField("_OUT", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(ACARS.OOOI, Now.AddMinutes(-21))
            waitFor(Function() printed(m, "CDU aoc.advisory.delay"))
            ' The destination is set only after OUT, so OUT reads "LEMD/" while the OFF, ON and IN
            ' reports read LEMD/LEBL.
            host("prosim set aircraft.fms.destination LEBL")
            oooiStep("OFF", "aircraft.ground False")
            waitFor(Function() clsGateMonitor.clsStatus.Instance.text.StartsWith("AIRBORNE"))
            oooiStep("ON", "aircraft.ground True")
            ' IN comes with the parking brake set and a door open, here the forward entry door.
            oooiStep("IN", "aircraft.parkingBrake True", "doors.fwd_entry True")
            waitFor(Function() printed(m, "CDU aoc.advisory.post") AndAlso printed(m, company & "QF", "content=OFFRP LEMD/LEBL EC-PSU OFF/") AndAlso
                        printed(m, company & "QC", "content=ONRP LEMD/LEBL") AndAlso printed(m, company & "QD", "content=INRP LEMD/LEBL"))
            ' Each company message the server took is kept as a downlink to OPS in the AOC queue, and no empty uplink goes to the CDU.
            waitFor(Function() Text.RegularExpressions.Regex.IsMatch(ProgramFixture.get("/message?command=list").Split({" - ATS:"}, 2, 0)(0), "<td>OOOI</td><td>DOWNLINK</td><td>OPS</td><td>[^<]+</td><td>INRP LEMD/LEBL"))
            Assert.False(printed(m, "CDU  "))
            ' Each time has four digits; flight time is 0000 because OFF and ON came within the
            ' same minute, and block time is 002x because OUT was set 21 minutes back.
            Assert.Matches("OUT: \d{4}\r\nOFF: \d{4}\r\nON: \d{4}\r\nIN: \d{4}\r\nFLIGHT TIME: 0000\r\nBLOCK TIME: 002\d", req("command=oooi"))
        Finally
            ' Door, brake and ground are set back to the parked state, ready for the next cycle.
            host("prosim set doors.fwd_entry False", "prosim set aircraft.parkingBrake True", "prosim set aircraft.ground True")
            req("command=eta&value=")
        End Try
    End Sub

    <Fact>
    Public Sub PositionIsReportedEveryMinuteWhileConnected()
        ' The position is set before the start, and the save_pos line must repeat lat, lon, alt,
        ' hdg and gs exactly as given.
        startSim("lat 41.2971", "lon 2.0785", "alt 3000", "hdg 70", "gs 180")
        host("prosim set aircraft.fms.flightNumber PSU125", "prosim set aircraft.fms.origin LEMD", "prosim set aircraft.fms.destination LEBL")
        Dim m = mark()
        ' The longer wait covers a whole minute between position reports, since the first one may
        ' come almost a minute after the start.
        waitFor(Function() printed(m, "COMPANY www.acars.example/acars/save_pos.php fltnr=PSU125 reg=EC-PSU lat=41.2971 lon=2.0785 alt=3000 hdg=70 gs=180 ori=LEMD dest=LEBL"), 70)
    End Sub

    <Fact>
    Public Sub PrintsToTheNamedPrinterAndTheVirtualPaper()
        ' The PDF printer (.ci/run) writes each job to ~/PDF.
        Dim dir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF"), start As Date = Now.AddSeconds(-1)
        ' Only PDFs written after start are read; start is set a second early so a job written in
        ' the same second still counts, and a missing folder gives empty text.
        Dim pdfText = Function() String.Concat(If(Directory.Exists(dir), Directory.GetFiles(dir, "*.pdf"), {}).Where(Function(f) File.GetLastWriteTime(f) > start).Select(
            Function(f) Process.Start(New ProcessStartInfo("pdftotext", """" & f & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True}).StandardOutput.ReadToEnd))
        ' Default settings: the device is off, the virtual printer on.
        ProgramFixture.get("/message?command=send&text=gate%20b14&printer=on")
        ' The text was sent in lower case but shows upper case on the virtual paper.
        Assert.Contains("<line>GATE B14", ProgramFixture.get("/virtualpaper"))
        setting("ACARS.PrinterName", "PDF")
        setting("ACARS.PrinterEnabled", "True")
        ' The test page command answers empty at once; the job shows up in the PDF folder later.
        Assert.Equal("", ProgramFixture.get("/printer?command=testpage"))
        waitFor(Function() pdfText().Contains("Printer Test Page"), 30)
        ProgramFixture.get("/message?command=send&text=fuel%20ok&printer=on")
        waitFor(Function() pdfText().Contains("FUEL OK"), 30)
    End Sub

    <Fact>
    Public Sub FlightLogAndCustomServerFollowTheCycle()
        startSim()
        setting("ACARS.SendToCustomServer", "True")
        host("prosim set aircraft.fms.flightNumber PSU124", "prosim set aircraft.fms.origin LEBL", "prosim set aircraft.fms.destination LEMD", "prosim set aircraft.fms.route DCT")
        ' The log's name joins "PSU-", the flight number, origin and destination; the old file is
        ' deleted so only this run's cycle is checked.
        Dim log As String = Path.Combine(ProgramFixture.Folder, "flights", "PSU-PSU124LEBLLEMD.txt"), m = mark()
        File.Delete(log)
        Try
            waitFor(Function() FMS.leg.Route = "DCT")
            oooiStep("OUT", "aircraft.parkingBrake False")
            oooiStep("OFF", "aircraft.ground False")
            oooiStep("ON", "aircraft.ground True")
            ' Here IN comes with the aft cargo door open instead of the forward entry door.
            oooiStep("IN", "aircraft.parkingBrake True", "doors.aft_cargo True")
            waitFor(Function() File.Exists(log) AndAlso File.ReadAllText(log).Contains("END OF FLIGHT"))
            ' Each OOOI entry is a 24-character field of four-digit groups: OUT fills one group
            ' plus 20 spaces, OFF two plus 16, ON three plus 8 spaces and 0000, IN five plus 0000;
            ' a sensor line may or may not come before IN.
            Assert.Matches("^Flight ID: PSU124\r?\nOrigin: LEBL\r?\nDestination: LEMD\r?\nRegistration: EC-PSU\r?\n\r?\n.* -> SENSOR: 0000010\r?\n.* -> ROUTE: DCT\r?\n.* -> OOOI: OUT\d{4} {20}\r?\n" &
                           ".* -> SENSOR: 0010010\r?\n.* -> OOOI: OFF\d{8} {16}\r?\n.* -> SENSOR: 0000010\r?\n.* -> OOOI: ON \d{12} {8}0000\r?\n(.* -> SENSOR: \d{7}\r?\n)?.* -> OOOI: IN \d{20}0000\r?\n.* -> END OF FLIGHT", File.ReadAllText(log))
            ' Defaults SendFuel and SendETA off: QH and QB, to the custom server alone.
            waitFor(Function() printed(m, "COMPANY 127.0.0.1/custom/send_message.php label=QH", "content=OUTRP LEBL/LEMD EC-PSU OUT/") AndAlso printed(m, "COMPANY 127.0.0.1/custom/send_message.php label=QD"))
            ' QB is sent too, and only to the custom server, as the next check shows.
            Assert.True(printed(m, "COMPANY 127.0.0.1/custom/send_message.php label=QB"))
            ' No line may go to the default company server while SendToCustomServer is on.
            Assert.False(printed(m, "COMPANY acars.example"))
        Finally
            host("prosim set doors.aft_cargo False")
        End Try
    End Sub
End Class
