Imports System.IO
Imports System.Threading

''' <summary>
''' The Hoppie network (clsHoppie), CPDLC and ADS-C over it, against the Hoppie server stand-in; the tester is ATC
''' (LECM_CTR) and the company (PSU). The station callsign is the simulator's tail number, so each test starts the
''' simulator and stops it again. Uplinks wait for the next poll (every 15 s).
''' </summary>
<Collection("program")>
Public Class HoppieTests
    Implements IDisposable
    ''' <summary>
    ''' Read after the simulator starts; every expected HOPPIE line and every "hoppie send" target
    ''' is built from it.
    ''' </summary>
    Private ReadOnly station As String

    ''' <summary>How many lines the stand-ins printed that start with start and hold part.</summary>
    Private Shared Function printed(start As String, Optional part As String = "") As Integer
        SyncLock ProgramFixture.hostOutput
            ' Splitting on both CRLF and LF counts lines whatever ending was printed, and the
            ' default empty part matches every line with the prefix.
            Return ProgramFixture.hostOutput.ToString.Split({vbCrLf, vbLf}, 0).Count(Function(l) l.StartsWith(start) AndAlso l.Contains(part))
        End SyncLock
    End Function

    Private Shared Sub host(ParamArray lines() As String)
        For Each l In lines
            ProgramFixture.host(l)
        Next
    End Sub

    ''' <summary>
    ''' Runs before each test; it waits for any non-empty callsign instead of a fixed one and keeps
    ''' it for building the expected lines.
    ''' </summary>
    Public Sub New()
        host("sim start")
        waitFor(Function() fs.Info.status = 0 AndAlso hoppie.getFrom <> "")
        station = hoppie.getFrom
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        host("sim stop")
        waitFor(Function() fs.Info.status = 2)
    End Sub

    <Fact>
    Public Sub RelaysRequestsWithTheirReplies()
        ' The loadsheet for this station and the METAR for LEMD are queued before the requests
        ' that read them.
        host("hoppie data " & station & ".lsh|LOADSHEET FINAL 0830", "hoppie data metar LEMD|LEMD 141030Z CAVOK 20/05 Q1015")
        ' Telex and position requests answer empty at once; the send itself shows later as a
        ' HOPPIE line.
        Assert.Equal("", ProgramFixture.get("/hoppie?type=telex&to=LECM_CTR&packet=REQUEST%20STAND"))
        Assert.Equal("", ProgramFixture.get("/hoppie?type=position&to=LECB_CTR&packet=/data1/LEMD/EGLL/"))
        waitFor(Function() printed("HOPPIE " & station & " LECM_CTR telex REQUEST STAND") > 0 AndAlso printed("HOPPIE " & station & " LECB_CTR position /data1/LEMD/EGLL/") > 0)
        Assert.Equal("OK", ProgramFixture.get("/hoppie?type=ping"))
        Assert.Contains(station & vbCrLf, ProgramFixture.get("/hoppie?type=ping&packet=ALL-CALLSIGNS"))
        ' IDENT stands for the own callsign: the loadsheet queued under station.lsh is fetched and
        ' printed on the CDU, while IDENT.top answers "no data for" the station's .top.
        Assert.Equal("", ProgramFixture.get("/hoppie?type=datareq&packet=IDENT.lsh"))
        waitFor(Function() printed("CDU message.uplink.loadsheet", "LOADSHEET FINAL 0830") > 0)
        Assert.Equal("no data for " & station & ".top", ProgramFixture.get("/hoppie?type=datareq&packet=IDENT.top"))
        ' An info request to SERVER answers with the METAR URL-encoded.
        Assert.Equal(Web.HttpUtility.UrlEncode("LEMD 141030Z CAVOK 20/05 Q1015"), ProgramFixture.get("/hoppie?type=inforeq&to=SERVER&packet=metar%20LEMD"))
    End Sub

    <Fact>
    Public Sub PollHandsUplinksToTheCdu()
        host("hoppie send PSU " & station & " telex GATE B12 STAND 4", "hoppie send LECM_CTR " & station & " cpdlc /data2/41//WU/CLIMB TO @FL350@")
        ' The CPDLC uplink shows originator and response type joined to the text with no
        ' separator: LECM_CTR, WU and "CLIMB TO @FL350@".
        waitFor(Function() printed("CDU aoc.uplink.message", "GATE B12 STAND 4") > 0 AndAlso printed("CDU cpdlc.uplink.message", "LECM_CTRWUCLIMB TO @FL350@") > 0)
    End Sub

    <Fact>
    Public Sub CpdlcLogonRequestsAndLogoff()
        ' The element texts ship in config\; the module loads them when it starts.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config", "CPDLCMessages.xml"), Path.Combine(ProgramFixture.Folder, "config", "CPDLCMessages.xml"), True)
        CPDLC = New clsCPDLC
        ' True once a CPDLC line from this station to LECM_CTR with the given packet has been
        ' printed.
        Dim sent As Func(Of String, Boolean) = Function(p) printed("HOPPIE " & station & " LECM_CTR cpdlc " & p) > 0
        ' Logon answers 0 at once; the request goes out as message 1 with response type Y and no
        ' reference.
        Assert.Equal("0", ProgramFixture.get("/cpdlc?command=logon&callsign=IBE123&atcunit=LECM_CTR"))
        waitFor(Function() sent("/data2/1//Y/REQUEST LOGON"))
        ' Message 7, referring to 1, accepts the logon; after a poll logonresponse reads 1
        ' followed by the station.
        host("hoppie send LECM_CTR " & station & " cpdlc /data2/7/1/NE/LOGON ACCEPTED")
        waitFor(Function() ProgramFixture.get("/cpdlc?command=logonresponse") = "1LECM_CTR")
        Assert.Equal("REQUEST CLIMB TO @FL350@, DUE TO WEATHER", ProgramFixture.get("/cpdlc?command=verify&ALTFT=&ALTFL=350&OPTION=CLIMB%20TO&IAS=&MACH=&FIX=&AIRPORT=&NAVAID=&LATLON=&DISTANCE=&DIRECTION=&DUETO=WEATHER"))
        Assert.Equal("ACK", ProgramFixture.get("/cpdlc?command=downlink&mrn=&element=REQ"))
        ' Message numbers rise by one for each downlink: 1 logon, 2 request, 3 WILCO referring to
        ' mrn 7, and 4 logoff.
        Assert.Equal("WILCO", ProgramFixture.get("/cpdlc?command=downlink&mrn=7&element=DM0"))
        ' An uplink is injected as if LECM_CTR sent it; it reaches the CDU as LECM_CTRWUDESCEND.
        ProgramFixture.get("/cpdlc?command=ATCStation.sendMessage&originator=LECM_CTR&response=WU&content=DESCEND")
        Assert.Equal("", ProgramFixture.get("/cpdlc?command=logoff"))
        Assert.Equal("", ProgramFixture.get("/cpdlc?command=logonresponse"))
        waitFor(Function() sent("/data2/2//N/REQUEST CLIMB TO @FL350@, DUE TO WEATHER") AndAlso sent("/data2/3/7/N/WILCO") AndAlso sent("/data2/4//N/LOGOFF") AndAlso
                    printed("CDU DOWNLINK cpdlc.logon.response") > 0 AndAlso printed("CDU cpdlc.uplink.message", "LECM_CTRWUDESCEND") > 0)
        ' A logon request repeated to another station before the first answered: the station answering the last one logs on.
        ProgramFixture.get("/cpdlc?command=logon&callsign=IBE123&atcunit=LECB_CTR")
        ProgramFixture.get("/cpdlc?command=logon&callsign=IBE123&atcunit=LECM_CTR")
        ' Message 6 is awaited because the LECB_CTR request took 5, so the acceptance must refer
        ' to 6 for LECM_CTR to log on.
        waitFor(Function() sent("/data2/6//Y/REQUEST LOGON"))
        host("hoppie send LECM_CTR " & station & " cpdlc /data2/8/6/NE/LOGON ACCEPTED")
        waitFor(Function() ProgramFixture.get("/cpdlc?command=logonresponse") = "1LECM_CTR")
        ProgramFixture.get("/cpdlc?command=logoff")
    End Sub

    <Fact>
    Public Sub AdscReportsEveryPeriodUntilCancelled()
        Dim report As String = "HOPPIE " & station & " LECM_CTR ads-c REPORT " & station & " "
        ' ADS-C is switched on here and off again in Finally.
        config.setConfig("HOPPIE.ADSCenabled", "True")
        host("sim set onground 0")
        Try
            ' Reports go out only when airborne, so the ground flag must read false before the
            ' request comes in.
            waitFor(Function() Not fs.Airdata.onGround)
            host("hoppie send LECM_CTR " & station & " ads-c REQUEST PERIODIC 2")
            ' At least three reports at the 2-second period show the timer repeats, not a single
            ' reply.
            waitFor(Function() printed(report) >= 3)
            Assert.Equal("ENABLED 2 SEC", ProgramFixture.get("/adsc?command=status"))
            Assert.True(ADSC.Info.enabled)
            ' A report is skipped while the simulator is not ready, and on the ground.
            host("sim set pause 1")
            ' A pause makes the next report be skipped with the message FS NOT READY.
            waitFor(Function() ADSC.Info.message = "FS NOT READY")
            host("sim set pause 0", "hoppie send LECM_CTR " & station & " ads-c REQUEST CANCEL")
            waitFor(Function() ProgramFixture.get("/adsc?command=status") = "DISABLED")
            host("sim set onground 1")
            waitFor(Function() fs.Airdata.onGround)
            ' The count is taken after the cancel and on the ground, so no report should add to
            ' it.
            Dim count As Integer = printed(report)
            ' Enabling by command uses a 600-second period, and on the ground the message reads
            ' AIRCRAFT ON GROUND.
            Assert.Equal("ENABLED 600 SEC", ProgramFixture.get("/adsc?command=enable"))
            Assert.Equal("AIRCRAFT ON GROUND", ADSC.Info.message)
            Assert.Equal("DISABLED", ProgramFixture.get("/adsc?command=disable"))
            ' Three seconds is longer than the earlier 2-second period, so a report still being
            ' sent would change the count.
            Thread.Sleep(3000)
            Assert.Equal(count, printed(report))
        Finally
            config.setConfig("HOPPIE.ADSCenabled", "False")
            host("sim set pause 0", "sim set onground 1")
        End Try
    End Sub

    <Fact>
    Public Sub AnswersPositionRequestsAndShowsItsStatus()
        config.setConfig("HOPPIE.PosReqEnabled", "True")
        config.setConfig("HOPPIE.PosReqAutoResponder", "True")
        ' The logon code is kept so the Finally can put it back after it is set to WRONG.
        Dim logon As String = config.getConfig("HOPPIE.Logon")
        Try
            ' With both settings on, the position request is answered without the tester, by a
            ' /data1/ position to LECM_CTR.
            host("hoppie send LECM_CTR " & station & " posreq")
            waitFor(Function() printed("HOPPIE " & station & " LECM_CTR position /data1/") > 0)
            Assert.StartsWith("0", ProgramFixture.get("/server"))
            config.setConfig("HOPPIE.Logon", "WRONG")
            ' A wrong logon code returns the server's error text unchanged, and the server status
            ' then changes from 0 to 2.
            Assert.Equal("error {illegal logon code}", ProgramFixture.get("/hoppie?type=telex&to=PSU&packet=X"))
            waitFor(Function() ProgramFixture.get("/server").StartsWith("2"))
        Finally
            config.setConfig("HOPPIE.Logon", logon)
            config.setConfig("HOPPIE.PosReqEnabled", "False")
            config.setConfig("HOPPIE.PosReqAutoResponder", "False")
        End Try
    End Sub
End Class
