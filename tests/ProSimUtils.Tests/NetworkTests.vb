Imports System.IO
Imports System.Threading

''' <summary>
''' The IVAO and VATSIM modules against the network stand-in (stubs/Hosts/NetworkHost.vb), which the fixture's
''' hosts point them at, with own flight id 900001. Each test puts back the settings it changes and stops the
''' simulator it starts.
''' </summary>
<Collection("program")>
Public Class NetworkTests
    ''' <summary>
    ''' The program's temp folder, where the downloaded IVAO whazzup file is looked for.
    ''' </summary>
    Private Shared ReadOnly temp As String = Path.Combine(ProgramFixture.Folder, "temp")
    ''' <summary>
    ''' Shared by all tests in the class, so the clients are added to the network only once per run.
    ''' </summary>
    Private Shared added As Boolean

    ''' <summary>How many lines the stand-ins printed that are line.</summary>
    Private Shared Function printed(line As String) As Integer
        SyncLock ProgramFixture.hostOutput
            ' Only lines equal to the given text in full are counted, not lines that merely
            ' contain it.
            Return ProgramFixture.hostOutput.ToString.Split({vbCrLf, vbLf}, 0).Count(Function(l) l = line)
        End SyncLock
    End Function

    ''' <summary>A tester's command to the network stand-in, waited for until it is echoed.</summary>
    Private Shared Sub net(line As String)
        ' The count is taken before sending, so the wait also works when the same line was echoed
        ' earlier.
        Dim n As Integer = printed("NETWORK " & line)
        ProgramFixture.host("network " & line)
        waitFor(Function() printed("NETWORK " & line) > n)
    End Sub

    ''' <summary>Puts the clients online once and has both modules read them.</summary>
    Private Shared Sub online()
        If Not added Then
            For Each l In {"add ATC EGLL_TWR 100001 51.4775 -0.4614 118.500", "add ATC EGLL_DEP 100002 51.47 -0.45 120.400",
                           "add ATC EGTT_CTR 100003 51.5 -0.5 127.100", "add ATC LEMD_TWR 100004 40.47 -3.56 118.150",
                           "add ATC EGLL_ATIS 100005 51.47 -0.45 128.075", "add PILOT BAW456 900001 51.47 -0.46 EGLL LEMD MID UL612 LATEK",
                           "atis EGLL_DEP DEPARTURE INFO A|SQUAWK ASSIGNED", "atis EGLL_ATIS HEATHROW INFORMATION B|RWY 27R"}
                net(l)
            Next
            added = True
        End If
        ' The status file is read again only when the last status was not OK, since the whazzup
        ' load below depends on it.
        If IVAO.Info.status <> mdlUtils.STATUS.OK Then IVAO.getStatusFile()
        IVAO.loadWhazzupFile()
        ' The wait needs BAW456 in the saved file, so a file from before the clients were added
        ' does not count.
        waitFor(Function() File.Exists(Path.Combine(temp, "ivao.whazzup.txt")) AndAlso File.ReadAllText(Path.Combine(temp, "ivao.whazzup.txt")).Contains("BAW456"))
        VATSIM.ServiceTask()
    End Sub

    Private Shared Sub setting(name As String, value As String, body As Action)
        ' The old value is restored in Finally even if body fails; nested calls restore in reverse
        ' order.
        Dim kept As String = config.getConfig(name).ToString
        config.setConfig(name, value)
        Try
            body()
        Finally
            config.setConfig(name, kept)
        End Try
    End Sub

    Private Shared Sub withSim(body As Action)
        ' The position is set before the start near EGLL, so the closest stations found are the
        ' London ones and not LEMD_TWR.
        ProgramFixture.host("sim set lat 51.47")
        ProgramFixture.host("sim set lon -0.45")
        ProgramFixture.host("sim start")
        Try
            waitFor(Function() fs.Info.status = 0 AndAlso fs.Airdata.lat.StartsWith("51"))
            body()
        Finally
            ProgramFixture.host("sim stop")
            waitFor(Function() fs.Info.status = 2)
        End Try
    End Sub

    <Fact>
    Public Sub IvaoServiceDownloadsAndFlagsFailures()
        ' The service's timer run: IVAP (not here, nor user32) is looked for, status.txt and the whazzup are read.
        Assert.True(IVAO.isRunning)
        ' The first timer run may take a while, hence the 90-second wait for IVAP not found, an OK
        ' status and a saved whazzup.
        waitFor(Function() IVAO.IVAP.Info.message = "IVAP NOT FOUND" AndAlso IVAO.Info.status = mdlUtils.STATUS.OK AndAlso File.Exists(Path.Combine(temp, "ivao.whazzup.txt")), 90)
        Assert.DoesNotContain(351, mySYS.status.messages.items)
        net("down")
        Try
            IVAO.getStatusFile()
            Assert.Equal(mdlUtils.STATUS.FAIL, IVAO.Info.status)
            ' A failed status file adds message 351, and a failed whazzup load adds 352; both must
            ' go once the network is back up.
            Assert.Contains(351, mySYS.status.messages.items)
            IVAO.loadWhazzupFile()
            waitFor(Function() mySYS.status.messages.items.Contains(352))
        Finally
            ' The network is brought back up in Finally, so a failed assert does not leave it down
            ' for later tests.
            net("up")
        End Try
        IVAO.getStatusFile()
        Assert.DoesNotContain(351, mySYS.status.messages.items)
        IVAO.loadWhazzupFile()
        waitFor(Function() Not mySYS.status.messages.items.Contains(352) AndAlso IVAO.Info.status = mdlUtils.STATUS.OK)
    End Sub

    <Fact>
    Public Sub IvaoCommandsAnswerFromTheNetwork()
        online()
        Assert.Equal("EGLL 121150Z 24012KT 9999 FEW030 14/08 Q1018 NOSIG", ProgramFixture.get("/ivao?command=weather&type=metar&station=EGLL"))
        Assert.Equal("NO DATA AVAILABLE", ProgramFixture.get("/ivao?command=weather&type=taf&station=KJFK"))
        ' A station named with a dot (EGLL.DEP) finds EGLL_DEP, and the "|" in its ATIS becomes a
        ' CRLF between lines.
        Assert.Equal("DEPARTURE INFO A" & vbCrLf & "SQUAWK ASSIGNED", ProgramFixture.get("/ivao?command=atis&station=EGLL.DEP"))
        ' Each station name is padded to 16 characters; only TWR and DEP are listed, not the ATIS
        ' station.
        Assert.Equal("EGLL.TWR        EGLL.DEP        ", ProgramFixture.get("/ivao?command=atis2&airport=EGLL"))
        Assert.Equal("IVAP NOT RUNNING", ProgramFixture.get("/ivao?command=private&msg=HELLO&target=EGLL.TWR"))
        ' made is true only when the IVAO folder did not exist before, so the Finally deletes only
        ' a folder this test created.
        Dim root As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "IVAO"), made As Boolean = Not Directory.Exists(root)
        Directory.CreateDirectory(Path.Combine(root, "IvAp", "flights"))
        Try
            Assert.Equal("", ProgramFixture.get("/ivao?command=savefp"))
            Assert.Contains("ROUTE=" & FMS.leg.Route & Environment.NewLine & "DESTICAO = " & FMS.leg.Destination & Environment.NewLine, File.ReadAllText(Path.Combine(root, "IvAp", "flights", "default.fpl")))
        Finally
            If made Then Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub CpdlcLogsOnToAClosestIvaoStation()
        online()
        If CPDLC.Info.status = mdlUtils.STATUS.FAIL Then ' its element texts are not in the test host's folder
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config", "CPDLCMessages.xml"), Path.Combine(ProgramFixture.Folder, "config", "CPDLCMessages.xml"), True)
            CPDLC = New clsCPDLC
        End If
        setting("General.CPDLCEnabled", "True", Sub() setting("CPDLC.Source", "IVAO", Sub() withSim(
            Sub()
                IVAO.ServiceTask()
                ' Each name is padded to 12 characters and followed by its frequency, with UNICOM
                ' 122.8 first; LEMD_TWR is left out.
                Assert.Equal("UNICOM      122.8  EGLL.TWR    118.500EGLL.DEP    120.400EGTT.CTR    127.100", ProgramFixture.get("/cpdlc?command=stations"))
                ProgramFixture.get("/cpdlc?command=logoff")
                ProgramFixture.get("/cpdlc?command=logon&callsign=BAW456&atcunit=LEMD.TWR")
                ' LEMD.TWR is not among the closest stations, so the logon there gets no response,
                ' while EGLL.TWR answers 1EGLL.TWR at once.
                Assert.Equal("", ProgramFixture.get("/cpdlc?command=logonresponse"))
                ProgramFixture.get("/cpdlc?command=logon&callsign=BAW456&atcunit=EGLL.TWR")
                Assert.Equal("1EGLL.TWR", ProgramFixture.get("/cpdlc?command=logonresponse"))
                ProgramFixture.get("/cpdlc?command=logoff")
            End Sub)))
    End Sub

    <Fact>
    Public Sub AocInitFromTheOwnIvaoFlightLoadsItsRoute()
        online()
        ' companyroutes.xml is read before the route loads and written back in the Finally.
        Dim file As String = Path.Combine(config.getConfig("ProSim737.Folder"), "companyroutes.xml"), kept As String = IO.File.ReadAllText(file)
        setting("ACARS.SourceAOCINIT", "IVAO", Sub()
                                                   ProgramFixture.get("/acars?command=aoc.preflight.init.auto&ref=1")
                                                   With mySYS.ACARS.currentFlight
                                                       Assert.Equal("BAW456 EGLL LEMD MID UL612 LATEK", String.Join(" ", .FlightNumber, .Origin, .Destination, .Route))
                                                   End With
                                                   Try
                                                       ' The loaded route is origin, route and destination
                                                       ' joined, answered with 0 in front.
                                                       Assert.Equal("0EGLL MID UL612 LATEK LEMD", ProgramFixture.get("/acars?command=aoc.request.fpl.load&flightno=BAW456&dep=EGLL&arr=LEMD&day=" & mySYS.ACARS.currentFlight.DAY))
                                                       ' Another pilot's flight between airports ProSim does not know: the origin-destination retry fails too.
                                                       net("add PILOT IBE789 900002 41.29 2.07 LEBL LEPA LOTOS")
                                                       ' Changing the VID to 900002 makes IBE789 the own
                                                       ' flight; the whazzup is reloaded until it holds
                                                       ' that flight.
                                                       setting("IVAO.VID", "900002", Sub()
                                                                                         IVAO.loadWhazzupFile()
                                                                                         waitFor(Function() IO.File.ReadAllText(Path.Combine(temp, "ivao.whazzup.txt")).Contains("IBE789"))
                                                                                         ProgramFixture.get("/acars?command=aoc.preflight.init.auto&ref=1")
                                                                                         ' Neither the route nor the origin-destination retry
                                                                                         ' loads, so the answer is 1 followed by the error
                                                                                         ' text.
                                                                                         Assert.Equal("1INVALID WAYPOINTS FOUND. ROUTE NOT LOADED.", ProgramFixture.get("/acars?command=aoc.request.fpl.load&flightno=IBE789&dep=LEBL&arr=LEPA&day=" & mySYS.ACARS.currentFlight.DAY))
                                                                                     End Sub)
                                                   Finally
                                                       net("remove IBE789")
                                                       IO.File.WriteAllText(file, kept)
                                                   End Try
                                               End Sub)
    End Sub

    <Fact>
    Public Sub VatsimServesAtisWeatherStationsAndTheOwnFlight()
        online()
        Assert.Equal(mdlUtils.STATUS.OK, VATSIM.Info.status)
        ' The station name is followed by CRLF, the ATIS lines are joined with LF, and a final
        ' CRLF closes the text.
        Assert.Equal("EGLL.ATIS" & vbCrLf & "HEATHROW INFORMATION B" & vbLf & "RWY 27R" & vbCrLf, ProgramFixture.get("/vatsim?command=atis&station=EGLL"))
        Assert.Equal("LEMD 121200Z 33008KT CAVOK 22/05 Q1021 NOSIG", ProgramFixture.get("/vatsim?command=weather&station=LEMD"))
        setting("CPDLC.Source", "VATSIM", Sub() withSim(Sub()
                                                             VATSIM.ServiceTask()
                                                             ' The closest stations keep their order: UNICOM
                                                             ' first, then the EGLL and EGTT stations; LEMD_TWR
                                                             ' is not among them.
                                                             Assert.Equal({"UNICOM", "EGLL.TWR", "EGLL.DEP", "EGTT.CTR"}, VATSIM.ClosestStations.Keys.ToArray)
                                                         End Sub))
        Dim f As New clsACARS.clsACARSFlight
        Assert.True(VATSIM.getService(f))
        Assert.Equal("BAW456 EGLL LEMD MID UL612 LATEK", String.Join(" ", f.FlightNumber, f.Origin, f.Destination, f.Route))
    End Sub

    <Fact>
    Public Sub VatsimClientFoundButNotReachedIsNoSuccess()
        Dim exe As String = Path.Combine(temp, "vPilot")
        ' /bin/sleep is copied under the name vPilot, so a process with that name runs but never
        ' answers the client's messages.
        Diagnostics.Process.Start("cp", "/bin/sleep " & exe).WaitForExit()
        Using p = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo(exe, "30") With {.UseShellExecute = False})
            Try
                Assert.Equal("VATSIM CLIENT NOT RUNNING", ProgramFixture.get("/vatclient?command=message&msg=HELLO"))
            Finally
                ' The sleep would otherwise run its full 30 seconds after the test.
                p.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AtisOfBothNetworksReachesTheCdu()
        online()
        ' Each entry pairs an ATIS source with a text from that network's ATIS, checked by its
        ' line count growing after the request.
        For Each s In {"IVAO|DEPARTURE INFO A", "VATSIM|HEATHROW INFORMATION B"}
            Dim source = s.Split("|"c)
            setting("ACARS.SourceATIS", source(0), Sub()
                                                       Dim n As Integer = printed(source(1))
                                                       ProgramFixture.get("/acars?message=5d&mode=singlereport&airport=EGLL&type=departing")
                                                       waitFor(Function() printed(source(1)) > n)
                                                   End Sub)
        Next
    End Sub
End Class
