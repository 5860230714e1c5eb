Imports System.IO
Imports System.Threading

''' <summary>
''' The flight simulator link (clsFS) against the simulator stand-in: each test starts the simulator and stops it
''' again, so the others find it off.
''' </summary>
<Collection("program")>
Public Class SimTests
    Implements IDisposable

    Private Shared Sub sim(ParamArray lines() As String)
        For Each l In lines
            ProgramFixture.host("sim " & l)
        Next
    End Sub

    Private Shared Sub startSim(ParamArray sets() As String)
        ' The values are set before the start. For example, startSim("ias 250") sends "sim set ias
        ' 250" and then "sim start".
        sim(sets.Select(Function(s) "set " & s).Concat({"start"}).ToArray)
        ' Status 0 is the running-and-ready state. The tests below show 1 while paused and 2 once
        ' stopped.
        waitFor(Function() fs.Info.status = 0)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Pause is cleared before stopping, so a pause set by one test does not carry into the
        ' next start.
        sim("set pause 0", "stop")
        waitFor(Function() fs.Info.status = 2)
    End Sub

    <Fact>
    Public Sub StatusFollowsTheSimulator()
        ' The previous test's Dispose left the simulator stopped.
        Assert.Contains("FS NOT RUNNING!", ProgramFixture.get("/debug"))
        startSim()
        Assert.Contains("FS FOUND: Flight simulator stand-in(FSUIPC: 1.0)", ProgramFixture.get("/debug"))
        ' The main window's first TextBox is read on the UI thread until the simulator line
        ' appears.
        waitFor(Function() ProgramFixture.onUI(Function() myFrmMain.Controls.OfType(Of Windows.Forms.TextBox).First.Text).Contains("FS: Flight simulator stand-in"))
        sim("set pause 1")
        waitFor(Function() fs.Info.status = 1)
        Assert.Contains("FS Running but not ready: PAUSED", ProgramFixture.get("/debug"))
    End Sub

    <Fact>
    Public Sub FsPageShowsTheSimulatorData()
        startSim("alt 35000", "ias 280", "gs 450", "hdg 90", "onground 0", "winddir 300", "windspeed 45", "oat -40")
        Dim page As String = ProgramFixture.get("/fs?command=status")
        Assert.Contains("STATUS: 0", page)
        ' The setting onground 0 is shown as False.
        Assert.Contains("ALT: 35000 HDG: 90 GS: 450 IAS: 280 ONGROUND: False", page)
        Assert.Contains("WIND: 300/45 OAT: -40", page)
    End Sub

    <Fact>
    Public Sub WeightsFollowTheSimulator()
        ' lb: payload 22046 + 0 and ZFW 110231 give EW 40000 kg; fuel 11023 and GW 121254 give 5000 and 55000 kg.
        startSim("station0 22046", "station1 0", "zfw 110231", "fuel 11023", "gw 121254")
        ' 110231 lb comes to 50000 kg once rounded. The wait makes sure the program has read the
        ' new values before the page is asked for.
        waitFor(Function() Math.Round(fs.aircraft.weights.ZFW.kg) = 50000)
        ' Compared by prefix, because the weights come back joined with no separators.
        Assert.StartsWith("40000 5000100005000055000" & "88184", ProgramFixture.get("/acars?command=weights"))
    End Sub

    <Fact>
    Public Sub RecorderAppendsAirDataWhileConnected()
        Dim file As String = Path.Combine(ProgramFixture.Folder, "fdr", "test.txt")
        startSim("ias 250", "alt 12000", "lat 40.5", "lon -3.25")
        ' The recorder's last line holds IAS, altitude, latitude and longitude, joined by "|",
        ' exactly as set.
        waitFor(Function() IO.File.Exists(file) AndAlso IO.File.ReadAllLines(file).Last = "250|12000|40.5|-3.25")
    End Sub

    <Fact>
    Public Sub CgAndTrimFromTheAircraftAndStations()
        ' Wing values rounded to two decimals.
        Assert.Equal({14.1, -3.88}, {Math.Round(CDbl(Aircraft.wing.mac), 2), Math.Round(CDbl(Aircraft.wing.lemac), 2)})
        ' Near the fixed load the wb command once used (46, 48, 48+47 passengers, 10000 lb fuel), then an empty cabin.
        Assert.Equal("CG 18.5 - TRIM 5.26", ProgramFixture.get("/acars?command=wb&fuel=10000&ypax=96&fpax=46&bpax=48"))
        Assert.Equal("CG 37.14 - TRIM .61", ProgramFixture.get("/acars?command=wb&fuel=10000&ypax=0&fpax=0&bpax=0"))
        ' PFPX: EW 40000 kg at -9 from the simulator, 10000 kg fuel (7800 wings at -9, 2200 centre at -5) give 35.06 %MAC.
        startSim("station0 22046", "station1 0", "zfw 110231")
        ' The calculation below needs the simulator's empty weight, so it waits until the program
        ' has read it.
        waitFor(Function() Math.Round(Aircraft.weights.EW.kg) = 40000)
        ' Cleared, so only the two values set below feed the calculation.
        PFPX.pfpxVars.Clear()
        PFPX.pfpxVars("PFPX.FLIGHT.TOW") = "60000"
        PFPX.pfpxVars("PFPX.FLIGHT.ZFW") = "50000"
        ' calculateCgTow is private, so it is called by reflection on the program's PFPX instance.
        GetType(clsPFPX).GetMethod("calculateCgTow", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(PFPX, Nothing)
        Assert.Equal({"35.06", "1.84", "1.34"}, {PFPX.pfpxVars("PFPX.FLIGHT.CG"), PFPX.pfpxVars("PFPX.FLIGHT.TRIM.1"), PFPX.pfpxVars("PFPX.FLIGHT.TRIM.2")})
        Assert.Contains("  5  ABC D  ", ProgramFixture.get("/seatmap"))
    End Sub

    <Fact>
    Public Sub IvapReloadFlagReachesTheSimulator()
        startSim()
        fs.writeOffset(fs.ivao.reloadFP, 1, "6640")
        waitFor(Function() ProgramFixture.hostOutput.ToString.Contains("SIM WRITE 6640 1"))
    End Sub
End Class
