Imports System.IO
Imports System.Threading
Imports Microsoft.Win32

''' <summary>
''' TOPCAT (stubs/TOPCAT, registered and enabled by stubs/Hosts with aircraft 1, D-ATUA): start-up, runways, take-off
''' and landing reports uplinked to the CDU, the weather string and TOPCAT as a source. Each test puts back what it changes.
''' </summary>
<Collection("program")>
Public Class TopcatTests
    ' Named as clsTOPCAT names it: Mono keeps a key's values once per name.
    Private Const AppPath As String = "Software\\Microsoft\\Windows\\CurrentVersion\\App Paths\\TOPCAT.exe"

    Private Shared Function tc(query As String) As String
        Return ProgramFixture.get("/topcat?COMMAND=" & query)
    End Function

    ''' <summary>The performance message the CDU gets for the request.</summary>
    Private Shared Function uplinked(query As String) As String
        ' The output length is taken before the request, so only output caused by this request is
        ' searched.
        Dim m As Integer = ProgramFixture.hostOutput.Length
        ' The web answer is empty; the report reaches the CDU only as a message.
        Assert.Equal("", tc(query))
        Dim until As Date = Now.AddSeconds(20), text As String = ""
        While Not text.Contains("CDU message.uplink.performance") AndAlso Now < until
            Thread.Sleep(200)
            SyncLock ProgramFixture.hostOutput
                text = ProgramFixture.hostOutput.ToString.Substring(m)
            End SyncLock
        End While
        ' Cuts from the performance message up to the next line that starts with "CDU ". This
        ' keeps a multi-line message whole and drops any later CDU lines.
        Return text.Substring(text.IndexOf("CDU message.uplink.performance")).Split({vbLf & "CDU "}, 0)(0)
    End Function

    Private Const Weather As String = "&WINDDIR=330&WINDSPEED=8&TEMPERATURE=15&PRESSURE=1013&ANTIICE=OFF&AIRCOND=ON&RUNWAYCOND=DRY"

    <Fact>
    Public Sub StartFindsTopcatAndLoadsTheAircraft()
        ' Status 0, with the version and registration, shows TOPCAT was found and the aircraft
        ' loaded at start.
        Assert.Equal({"0", "2.7.3", "D-ATUA"}, {CStr(TOPCAT.Info.status), TOPCAT.Info.curVersion, TOPCAT.Info.aircraft})
        With TOPCAT.myAircraft
            Assert.Equal({79015, 66360, 20820}, {CInt(.weights.MTOW.kg), CInt(.weights.MLW.kg), CInt(.fuelCapacity.kg)})
            Assert.Equal({"1", "5", "10", "15", "25"}, .TakeOffData.Flaps.Take(5))
            Assert.Equal("AB1", .LandingData.BrakingMode(3))
            Assert.Equal(58.71, .wingParams(0))
            Assert.Equal(-5.0, .fuelStations("Centre Tank").ARM)
            Assert.Equal({"zone a", "zone b", "zone c"}, .paxStations.Keys)
        End With
        ' The server page is read after its first four characters.
        Assert.Equal("0", ProgramFixture.get("/server").Substring(4))
        Thread.Sleep(1500)
        Assert.Contains("Version: 2.7.3" & vbCrLf & "Aircraft: D-ATUA", ProgramFixture.onUI(Function() myFrmMain.Controls.OfType(Of Windows.Forms.TextBox).First.Text))
    End Sub

    <Fact>
    Public Sub RunwaysAndIntersectionsAreListed()
        Assert.Equal("ERR", tc("RUNWAYLIST&AIRPORT=XXXX"))
        Assert.Equal("14L32R   ", tc("RUNWAYLIST&AIRPORT=le-md"))
        Assert.Equal("14L   14L/J1      ", tc("INTERSECTIONLIST&RUNWAY=14L"))
        ' A list longer than the output pipe holds (64 KB here, 4 KB on Windows): 3000 intersections of runway 09.
        Dim data As String = Path.Combine(Path.GetDirectoryName(Registry.LocalMachine.OpenSubKey(AppPath).GetValue("")), "topcat.txt"), kept As String = File.ReadAllText(data)
        Try
            ' Adds 3000 tab-separated lines for airport ZZZZ, all on runway 09 with intersections
            ' A1 to A3000. The list therefore comes back as that single runway.
            File.AppendAllLines(data, Enumerable.Range(1, 3000).Select(Function(i) "RWY" & vbTab & "ZZZZ" & vbTab & "09" & vbTab & "A" & i & vbTab & "9000" & vbTab & "9000" & vbTab & "9000" & vbTab & "9000" & vbTab & "90"))
            Assert.Equal("09    ", tc("RUNWAYLIST&AIRPORT=ZZZZ"))
        Finally
            ' The data file is put back even if the assertion fails.
            File.WriteAllText(data, kept)
        End Try
    End Sub

    <Fact>
    Public Sub TakeOffAndLandingReportsReachTheCdu()
        Dim t = uplinked("TAKEOFF&AIRPORT=LEMD&RUNWAY=14L/J1&FLAPS=5&TOW=70000&THRUST=TO&SHORTBEGIN=0&SHORTEND=0" & Weather)
        For Each s In {"LEMD RWY 14L/J1 DRY", "WIND 330/8 8KT TW", "LIMIT 79015 KG STRUCT", "V1 142-148 VR 150 V2 155", "MARGIN 985 M", "ENG OUT: RWY HDG 142"}
            Assert.Contains(s, t)
        Next
        ' SHORTBEGIN and SHORTEND of 0 give no shortening line.
        Assert.DoesNotContain("SHORTENING", t)
        Dim l = uplinked("LANDING&AIRPORT=LEMD&RUNWAY=32R&FLAPS=30&LW=60000&LANDINGMODE=MANUAL&BRAKINGMODE=AB2&SHORTBEGIN=1000" & Weather)
        ' SHORTBEGIN 1000 appears as 305 M (1000 ft × 0.3048 = 304.8). The wind from 330 on runway
        ' 32R is the 8 kt head wind.
        For Each s In {"8KT HW", "TEMPO RWY SHORTENING", "305 M", "LIMIT 66360 KG", "VREF 135 VAPP 140", "AB2 RWY 3795 M", "REQ 1706 ACT 1484", "MARGIN 2089 M"}
            Assert.Contains(s, l)
        Next
        ' A report read more than once (shown, then printed) reads the same after its time line: a left cross wind, a tail
        ' wind and the shortening as first shown.
        Dim t2 As New clsTakeOffPerformance(New clsTOPCAT.TOInfo With {.airport = "LEMD", .runway = "14L/J1", .flaps = "5", .TOW = "70000", .thrust = "TO", .shortbegin = "1000", .shortend = "500", .winddir = "200", .windspeed = "8", .temperature = "15", .pressure = "1013", .antiice = "OFF", .aircond = "ON", .runwaycond = "DRY"})
        t2.calculate()
        t2.process()
        Dim l2 As New clsLandPerformance(New clsTOPCAT.LInfo With {.airport = "LEMD", .runway = "32R", .flaps = "30", .LW = "60000", .landingmode = "MANUAL", .brakingmode = "AB2", .shortbegin = "1000", .winddir = "200", .windspeed = "8", .temperature = "15", .pressure = "1013", .antiice = "OFF", .aircond = "ON", .runwaycond = "DRY"})
        l2.calculate()
        l2.process()
        Dim fromRunway = Function(r As String) r.Substring(r.IndexOf("LEMD RWY"))
        Dim shown = {t2.TplResult, l2.TplResult}.Select(fromRunway).ToArray
        ' The take-off report carries SHORTBEGIN 1000 as 305 M and SHORTEND 500 as 152 M (500 ×
        ' 0.3048 = 152.4).
        For Each s In {"305 M FROM RWY HEAD", "152 M FROM RWY END"}
            Assert.Contains(s, shown(0))
        Next
        ' On 32R (about 320°), a wind from 200 is 120° off the nose on the left. That gives 8 ×
        ' cos 120° = −4, a 4 kt tail wind, and 8 × sin 120° ≈ 6.9, so 7 kt across from the left.
        For Each s In {"4KT TW", "7KT XW(L)", "305 M", "AB2 RWY 3795 M"}
            Assert.Contains(s, shown(1))
        Next
        ' A second read, from the runway line on, must match the first.
        Assert.Equal(shown, {t2.TplResult, l2.TplResult}.Select(fromRunway))
    End Sub

    <Fact>
    Public Sub ErrorsReachTheCrewAsTheirOwnText()
        ' Input errors reach the CDU with TOPCAT's own wording at the end of the message.
        Assert.EndsWith("NEWERROR: INVALID AIRPORT (XXXX)", uplinked("TAKEOFF&AIRPORT=XXXX&RUNWAY=14L&FLAPS=5&TOW=70000").Trim)
        Assert.EndsWith("NEWERROR: INVALID INTERSECTION (09X)", uplinked("LANDING&AIRPORT=LEMD&RUNWAY=09X&LW=60000").Trim)
        ' Flaps 7 is not in the aircraft's list: TOPCAT's own error line.
        Assert.EndsWith("NEWINVALID FLAPS -1", uplinked("TAKEOFF&AIRPORT=LEMD&RUNWAY=14L&FLAPS=7&TOW=70000&THRUST=TO" & Weather).Trim)
    End Sub

    <Fact>
    Public Sub WeatherGivesWindTemperatureAndPressure()
        Assert.Equal("24012 140998", tc("WEATHER&station1=EGLL"))
        ' Not hPa: as a whole number.
        Assert.Equal("18005 092992", tc("WEATHER&station1=KJFK"))
    End Sub

    <Fact>
    Public Sub TopcatIsOfferedAsTodCldAndCgSource()
        ' The current sources are kept, so Finally can put them back.
        Dim kept = {CStr(config.getConfig("ACARS.SourceTODCLDC")), CStr(config.getConfig("WB.CGSource"))}
        Try
            ' setConfig's answer starts with "Config element" when the value is taken.
            Assert.StartsWith("Config element", config.setConfig("ACARS.SourceTODCLDC", "TOPCAT"))
            Assert.Contains("KG2", ProgramFixture.get("/acars?command=initialize"))
            Assert.StartsWith("Config element", config.setConfig("WB.CGSource", "TOPCAT"))
            ' A new clsAircraft is built after CGSource is set, so it takes its weights and
            ' stations from TOPCAT.
            Dim a As New clsAircraft
            Assert.Equal({79015, 41413}, {CInt(a.weights.MTOW.kg), CInt(a.weights.EW.kg)})
            Assert.Equal(-9.0, a.ewArm)
            Assert.Equal(2, a.cargoStations.Count)
        Finally
            ' Restored through the elements directly, without checking setConfig's answer.
            config.configurationElements("ACARS.SourceTODCLDC").set(kept(0))
            config.configurationElements("WB.CGSource").set(kept(1))
        End Try
    End Sub

    ''' <summary>A TOPCAT built as the program builds it at start, with the settings (name, value, ...) and TOPCAT.exe path.</summary>
    Private Shared Function started(exe As String, ParamArray nv() As String) As clsTOPCAT
        ' kept holds each setting's current value at the name's index; values at odd indexes are
        ' copied as they stand and unused. For example, {"TOPCAT.AircraftID", "9"} gives {current
        ' id, "9"}.
        Dim k = Registry.LocalMachine.OpenSubKey(AppPath, True), keptExe = k.GetValue(""), kept = nv.Select(Function(v, i) If(i Mod 2 = 0, CStr(config.getConfig(v)), v)).ToArray
        k.SetValue("", exe)
        For i = 0 To nv.Length - 1 Step 2
            config.configurationElements(nv(i)).set(nv(i + 1))
        Next
        Try
            ' Finally restores the registry and the settings once the constructor returns, so only
            ' the construction sees the changed values.
            Return New clsTOPCAT
        Finally
            k.SetValue("", keptExe)
            For i = 0 To nv.Length - 1 Step 2
                config.configurationElements(nv(i)).set(kept(i))
            Next
        End Try
    End Function

    <Fact>
    Public Sub OldVersionUnknownAircraftAndDisabledAreRefused()
        Dim exe As String = Registry.LocalMachine.OpenSubKey(AppPath).GetValue("")
        Dim old = started(GetType(clsTOPCAT).Assembly.Location)
        Assert.Equal({"1", "INCORRECT VERSION" & vbCrLf & "Detected: 1.0.0.0" & vbCrLf & "Correct: 2.7.3.0"}, {CStr(old.Info.status), old.Info.message})
        ' Each case reads "id|status|message". Aircraft id 9 gives status 2 and "CANNOT LOAD
        ' AIRCRAFT"; id -1 gives status 1 and "INCORRECT AIRCRAFT".
        For Each c In {"9|2|CANNOT LOAD AIRCRAFT", "-1|1|INCORRECT AIRCRAFT"}
            Dim t = started(exe, "TOPCAT.AircraftID", c.Split("|"c)(0)).Info
            Assert.Equal(c, c.Split("|"c)(0) & "|" & t.status & "|" & t.message)
        Next
        ' The program's instance is kept and put back in Finally, so later tests keep the working
        ' TOPCAT.
        Dim running = TOPCAT
        Try
            TOPCAT = old
            Assert.Equal("TOPCAT VERSION ERROR", tc("RUNWAYLIST&AIRPORT=LEMD"))
            ' A disabled TOPCAT ends in status 2, and the route refuses it with the same answer as
            ' a wrong version.
            TOPCAT = started(exe, "General.TOPCATEnabled", "False")
            Assert.Equal("TOPCAT VERSION ERROR", tc("RUNWAYLIST&AIRPORT=LEMD"))
            Assert.Equal(2, TOPCAT.Info.status)
        Finally
            TOPCAT = running
        End Try
    End Sub
End Class
