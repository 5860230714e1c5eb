Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' The web server's display pages (gate monitor and its control, IFE console, seat map) and tool pages (message
''' sender, dispatch, ATC station), each driven by the request its page sends.
''' </summary>
<Collection("program")>
Public Class PageTests

    ''' <summary>
    ''' The request a tool page's form sends: its action and command, then the page's fields (checked to be the
    ''' given names, in order) with the given values, spaces as %20 like the page's script.
    ''' </summary>
    Private Shared Function submit(page As String, ParamArray fields() As String) As String
        Dim html = ProgramFixture.get(page), kv = fields.Select(Function(f) f.Split({"="c}, 2))
        Assert.Equal(kv.Select(Function(f) f(0)), Regex.Matches(html, "name=""(\w+)""").Cast(Of Match).Skip(1).Select(Function(x) x.Groups(1).Value))
        Return ProgramFixture.get(Regex.Match(html, "action=""([^""]+)""").Groups(1).Value & "?command=" & Regex.Match(html, "name=""command"" value=""([^""]+)""").Groups(1).Value &
                                  String.Concat(kv.Select(Function(f) "&" & f(0) & "=" & Uri.EscapeDataString(f(1)))))
    End Function

    <Fact>
    Public Sub GateMonitorIsSetFromItsControlPageAndIfeConsoleShowsSignsAndSeats()
        Dim kept = clsGateMonitor.clsStatus.Instance.text
        Try
            Assert.Contains("fetch('/gatemonitor?status=' + encodeURIComponent(", ProgramFixture.get("/gatemonitor/control.html"))
            Assert.Equal("STATUS BOARDING &lt;B12&gt;", ProgramFixture.get("/gatemonitor?status=" & Uri.EscapeDataString("Boarding <b12>")))
            Assert.Contains("<h2>BOARDING &lt;B12&gt;</h2>", ProgramFixture.get("/gatemonitor?profile=default"))
            Dim ife = ProgramFixture.get("/ife/console.html")
            Assert.True(ife.Contains("src=""/ife?profile=default""") And ife.Contains("src=""/seatmap"""))
            ' The default cabin: 2 first class seats in row 1, then 22 economy seats from row 2, the last row short.
            Assert.Contains("FIRST" & vbCrLf & "  1  A C    " & vbCrLf & "ECONOMY" & vbCrLf & "  2  ABC DEF" & vbCrLf & "  3  ABC DEF" & vbCrLf & "  4  ABC DEF" & vbCrLf & "  5  ABC D  </pre>", ProgramFixture.get("/seatmap"))
        Finally
            clsGateMonitor.clsStatus.Instance.text = kept
        End Try
    End Sub

    <Fact>
    Public Sub GateMonitorTakesNoManualStatusInAutoMode()
        Dim kept = clsGateMonitor.clsStatus.Instance.text
        config.setConfig("GateMonitor.Mode", "AUTO")
        Try
            Assert.Equal("GATE MONITOR NOT IN MANUAL MODE", ProgramFixture.get("/gatemonitor?status=DELAYED"))
            Assert.Equal(kept, clsGateMonitor.clsStatus.Instance.text)
        Finally
            config.setConfig("GateMonitor.Mode", "MANUAL")
        End Try
    End Sub

    <Fact>
    Public Sub ToolPagesSendMessagesToTheCdu()
        Dim m = mark()
        Assert.Equal("<pre>Message added to queue" & vbCrLf, submit("/sendmessage", "text=Gate B12 & stand 4", "cdu=on", "printer="))
        waitFor(Function() printed(m, "CDU aoc.uplink.message ", "DISPATCHGATE B12 & STAND 4"))
        Assert.Equal("", submit("/ATCStation", "originator=LECM", "response=R", "content=CLIMB FL350 & REPORT +1"))
        waitFor(Function() printed(m, "CDU cpdlc.uplink.message ", "LECM RCLIMB FL350 & REPORT +1"))
    End Sub

    <Fact>
    Public Sub MessageSenderWithNeitherCduNorPrinterHasNothingToDo()
        Assert.Equal("nothing to do", submit("/sendmessage", "text=HELLO", "cdu=", "printer="))
    End Sub

    <Fact>
    Public Sub DispatchedFlightToAnAirportProSimDoesNotKnowIsNotLoaded()
        Dim routes As String = Path.Combine(config.getConfig("ProSim737.Folder"), "companyroutes.xml"), routesKept As String = File.ReadAllText(routes)
        Try
            ' Neither the full route nor the direct fallback passes: LEBL is not in ProSim's navigation data.
            Assert.Equal("<PRE/>FLIGHT NOT LOADED", submit("/dispatch", "flightno=PSU789", "origin=EGLL", "destination=LEBL", "route=DVR"))
        Finally
            File.WriteAllText(routes, routesKept)
        End Try
    End Sub

End Class
