Imports System.IO
Imports System.Threading

''' <summary>
''' PFPX flight plans (stubs/Hosts' sample PFPX.DataFolder: PSU123 EGLL-LEMD released, PSU125 LEMD-LEBL not), the
''' templates, and the virtual airline (the VA stand-in). Each test puts back the files, settings and simulator it changes.
''' </summary>
<Collection("program")>
Public Class PfpxTests

    Private Shared Function px(query As String) As String
        Return ProgramFixture.get("/pfpx?" & query)
    End Function

    Private Shared Function ac(query As String) As String
        Return ProgramFixture.get("/acars?" & query)
    End Function

    ''' <summary>What the stand-ins printed after mark m.</summary>
    Private Shared Function printed(Optional m As Integer = 0) As String
        SyncLock ProgramFixture.hostOutput
            Return ProgramFixture.hostOutput.ToString.Substring(m)
        End SyncLock
    End Function

    ''' <summary>
    ''' Runs act with the settings (name, value, ...) set as config.xml sets them (PFPX is listed as a source only with
    ''' TOPCAT on), then puts back the settings, the company routes and ProSim's FMS.
    ''' </summary>
    Private Shared Sub withSettings(act As Action, ParamArray nv() As String)
        Dim routes As String = Path.Combine(config.getConfig("ProSim737.Folder"), "companyroutes.xml"), keptRoutes As String = File.ReadAllText(routes)
        Dim kept = nv.Select(Function(v, i) If(i Mod 2 = 0, CStr(config.getConfig(v)), v)).ToArray
        For i = 0 To nv.Length - 1 Step 2
            config.configurationElements(nv(i)).set(nv(i + 1))
        Next
        Try
            act()
        Finally
            For i = 0 To nv.Length - 1 Step 2
                config.configurationElements(nv(i)).set(kept(i))
            Next
            File.WriteAllText(routes, keptRoutes)
            For Each d In {"flightNumber", "origin", "destination", "route"}
                ProgramFixture.host("prosim set aircraft.fms." & d)
            Next
        End Try
    End Sub

    ''' <summary>Runs act with schedules.txt rewritten (as PFPX writes it) by change once the program has read it again.</summary>
    Private Shared Sub rewritten(change As Func(Of String, String), isRead As Func(Of Boolean), act As Action)
        Dim file As String = Path.Combine(config.getConfig("PFPX.DataFolder"), "schedules.txt"), kept As String = IO.File.ReadAllText(file)
        IO.File.WriteAllText(file, change(kept))
        Try
            waitFor(isRead)
            act()
        Finally
            IO.File.WriteAllText(file, kept)
            waitFor(Function() Not isRead())
        End Try
    End Sub

    <Fact>
    Public Sub SchedulesAreListedAndReadAgainWhenTheFileChanges()
        Assert.Contains("<td>PSU123</td><td>PS123</td><td>EGLL</td><td>LEMD</td>", px("command=schedules"))
        Assert.DoesNotContain("PSU125", px("command=schedules"))
        Dim x As String = px("command=schedules&format=xml&airport=LEBL")
        Assert.Contains("<FlightNumber>125</FlightNumber>", x)
        Assert.DoesNotContain("<FlightNumber>123</FlightNumber>", x)
        rewritten(Function(s) "<PFPX_FLIGHT_LIST><FLIGHT>", Function() mySYS.status.messages.items.Contains(782),
                  Sub() Assert.Equal("SCHED FILE ERR", PFPX.Info.message))
        Assert.Equal(0, PFPX.Info.status)
    End Sub

    <Fact>
    Public Sub FlightVariablesRouteAndTemplatesReachProSimAndTheCdu()
        withSettings(Sub()
                         ' The id as the schedule table shows it.
                         Assert.Equal("True", px("command=loadflight&flightid=PSU123"))
                         Assert.Contains("PFPX.FLIGHT.RELEASE.FUELPLAN.TRIP.FUEL => 5200", px("command=listvars"))
                         Assert.Equal("370", px("command=getvar&flightid=PSU123&var=PFPX.FLIGHT.ROUTE.INITFL"))
                         ' Without SID and STAR, saved as ProSim's company route and validated.
                         Assert.Equal("0EGLL MID UL612 LATEK UN10 NASOS LEMD", px("command=getroute&flightid=PSU123"))
                         Dim m As Integer = printed.Length
                         px("command=acceptroute")
                         px("command=template&flightid=PSU123&template=pfpx.loadsheet.txt&name=ls")
                         px("command=template&flightid=PSU123&template=pfpx.ofp.txt&name=ofp")
                         waitFor(Function() printed(m).Contains("CDU message.uplink.ofp"))
                         For Each l In {"FMS LOADED PROSIMUTILS: EGLL MID UL612 LATEK UN10 NASOS LEMD", "-------LOADSHEET-------", "PSU123  EGLL-LEMD",
                                        "FUEL   8460 KG", "TOW  150927 LB", "TOW      68 T", "FUEL POLICY STD", "FL370 N450", "ALTN   1900 LEBL"}
                             Assert.Contains(l, printed(m))
                         Next
                         ' A template saved with LF line ends, dividing by a number written in it.
                         Dim lf As String = Path.Combine(ProgramFixture.Folder, "templates", "test.lf.txt")
                         File.WriteAllText(lf, "<template format=""txt"" width=""24""/>" & vbLf & "TOW IN T <output value=""round(PFPX.FLIGHT.TOW/1000)""/>" & vbLf)
                         Try
                             m = printed.Length
                             px("command=template&flightid=PSU123&template=test.lf.txt&name=ls")
                             waitFor(Function() printed(m).Contains("CDU message.uplink.loadsheet"))
                             Assert.Contains("TOW IN T 68", printed(m))
                         Finally
                             File.Delete(lf)
                         End Try
                     End Sub)
        ' A group of several fields given twice: each field's repeat keeps that field's name.
        rewritten(Function(s) s.Replace("<STA>2026-12-15 17:10</STA>", "<STA>2026-12-15 17:10</STA><Release>PSU125</Release><WAYPOINTS><W><ID>MID</ID><FL>100</FL></W><W><ID>LATEK</ID><FL>370</FL></W></WAYPOINTS>"),
                  Function() px("command=schedules").Contains("PSU125"),
                  Sub() Assert.Equal("370", px("command=getvar&flightid=PSU125&var=PFPX.FLIGHT.WAYPOINTS.W.FL.1")))
    End Sub

    <Fact>
    Public Sub MissingWrongAndDisabledGetTheirOwnAnswers()
        Assert.Equal("Missing command", px(""))
        Assert.Equal("COMMAND INVALID", px("command=nope"))
        Assert.Equal("True", px("command=loadflight&flightid=123"))
        ' Not the loaded flight's route.
        Assert.Equal("Route for Flight 999 not found", px("command=getroute&flightid=999"))
        withSettings(Sub() Assert.Equal("PFPX MODULE DISABLED", px("command=acceptroute")), "General.PFPXEnabled", "False")
    End Sub

    <Fact>
    Public Sub AocInitTakesTheFlightDueAndItsLoadsheetHasTheAircraftsCgAndTrim()
        ' The simulator's weights give an empty weight of 40000 kg at the aircraft's arm (-9); the flight's 8460 kg of fuel
        ' go 7800 to the wings (-9) and 660 to the centre tank (-5).
        For Each s In {"set station0 22046", "set station1 0", "set zfw 110231", "start"}
            ProgramFixture.host("sim " & s)
        Next
        Dim n = Date.UtcNow.AddHours(1), std As New Date(n.Year, n.Month, n.Day, n.Hour, n.Minute, 0)
        Try
            waitFor(Function() Math.Round(mySYS.Aircraft.weights.EW.kg) = 40000)
            rewritten(Function(s) New Text.RegularExpressions.Regex("<STD>[^<]*").Replace(s, "<STD>" & std.ToString("yyyy-MM-dd HH:mm"), 1),
                      Function() px("command=schedules").Contains("<td>" & std.ToString & "</td>"),
                      Sub() withSettings(Sub()
                                             ac("command=aoc.preflight.init.auto&ref=EGLL")
                                             Assert.Matches("^\d{6}EGLLLEMDPSU123$", ACARS.currentFlight.output)
                                             Assert.Equal("0EGLL MID UL612 LATEK UN10 NASOS LEMD", ac("command=aoc.request.fpl.load&flightno=PSU123&dep=EGLL&arr=LEMD&day=" & ACARS.currentFlight.DAY))
                                             Assert.Equal("<PRE/>FLIGHT LOADED", ac("command=dispatch.insertflight&origin=EGLL&destination=LEMD&flightno=PSU123&route=MID%20UL612%20LATEK%20UN10%20NASOS"))
                                             Dim m As Integer = printed.Length
                                             ac("command=aoc.preflight.loadsheet.request")
                                             waitFor(Function() printed(m).Contains("TRIM   1.35 F10"))
                                             Assert.Contains("CG     35.9 MAC", printed(m))
                                             Assert.Contains("TRIM   1.85 F5", printed(m))
                                         End Sub, "ACARS.SourceAOCINIT", "PFPX", "ACARS.SourceLOADSHEET", "PFPX"))
        Finally
            ProgramFixture.host("sim stop")
            waitFor(Function() fs.Info.status = 2)
        End Try
    End Sub

    <Fact>
    Public Sub VirtualAirlineFlightHeldGivesItsRouteAndABadRouteEnds()
        withSettings(Sub()
                         ' The VA stand-in's pilot PSU001 flies PSU456 EGLL-LFPG via DVR; asked again for the flight held.
                         ac("command=aoc.preflight.init.auto&ref=")
                         Assert.Equal("0EGLL DVR LFPG", ac("command=aoc.request.fpl.load&flightno=PSU456&dep=EGLL&arr=LFPG&day=" & ACARS.currentFlight.DAY))
                         ' ProSim knows neither airport, so the origin-destination retry fails too.
                         ProgramFixture.host("va add PSU001 PSU 789 LEBL LEPA LOTOS")
                         Assert.Equal("1INVALID WAYPOINTS FOUND. ROUTE NOT LOADED.", ac("command=aoc.request.fpl.load&flightno=PSU789&dep=LEBL&arr=LEPA&day=01"))
                     End Sub, "ACARS.SourceAOCINIT", "VA")
    End Sub
End Class
