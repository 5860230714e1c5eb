Imports System.IO
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' The ProSim737 link (clsProsim, clsFMS, clsMessages, the ACARS installer) against the ProSim stand-in. Each
''' test puts back what it changes (connection, datarefs, settings).
''' </summary>
<Collection("program")>
Public Class ProSimTests

    ''' <summary>True once the stand-ins printed a line starting with start and holding part.</summary>
    Private Shared Function printed(start As String, Optional part As String = "") As Boolean
        SyncLock ProgramFixture.hostOutput
            ' Every line ever printed is searched, not only lines since a mark. A call with only
            ' start tests the prefix alone, since part defaults to "" and Contains("") is true.
            ' Each line is tested on its own, so printed("CDU aoc.uplink.message", "GATE B12")
            ' does not match "CDU REFUSED aoc.uplink.message ... GATE B12", because that line's
            ' prefix differs.
            Return ProgramFixture.hostOutput.ToString.Split({vbCrLf, vbLf}, 0).Any(Function(l) l.StartsWith(start) AndAlso l.Contains(part))
        End SyncLock
    End Function

    ''' <summary>
    ''' Each "dataref value" pair goes out as its own host command, in the given order. Order
    ''' matters where one dataref is set twice, as with doors.aft_entry True then False.
    ''' </summary>
    Private Shared Sub prosimSet(ParamArray lines() As String)
        For Each l In lines
            ProgramFixture.host("prosim set " & l)
        Next
    End Sub

    ''' <summary>Stops the stand-in's SDK side, then starts it and connects again.</summary>
    Private Shared Sub reconnect()
        ProgramFixture.host("prosim stop")
        waitFor(Function() prosim.Info.status = 2)
        ProgramFixture.host("prosim start")
        Dim until As Date = Now.AddSeconds(10)
        While Not prosim.isRunning AndAlso Now < until
            Thread.Sleep(200)
            prosim.connect()
        End While
        Assert.True(prosim.isRunning)
    End Sub

    ''' <summary>Clicks a button with one of the labels on the last message box shown (any thread); returns its title.</summary>
    Private Shared Function answerBox(ParamArray labels() As String) As String
        ' OpenForms is reversed so the newest form is tried first. It is copied to an array
        ' because clicking closes the form, which would change the collection while it is being
        ' walked.
        For Each f As Form In Application.OpenForms.Cast(Of Form).Reverse.ToArray
            ' The "&" is stripped because button captions carry a mnemonic marker, so "&Yes"
            ' matches "Yes".
            Dim b = f.Controls.OfType(Of Button).FirstOrDefault(Function(c) labels.Contains(c.Text.Replace("&", "")))
            ' The main window is skipped so its own buttons, such as Install ACARS, are never
            ' clicked here.
            If f IsNot myFrmMain AndAlso b IsNot Nothing Then
                ' The title is read before the click, because the click closes the box.
                Dim title As String = f.Text
                ' Invoke runs the click on the form's own thread, since the box may have been
                ' shown from a worker thread (see WrongFolderShowsBothMessagesAndStartGoesOn).
                f.Invoke(Sub() b.PerformClick())
                Return title
            End If
        Next
        ' Nothing means no box is showing yet, so callers keep polling.
        Return Nothing
    End Function

    <Fact>
    Public Sub ConnectsInitialisesTheCduAndStopGivesStatus2()
        waitFor(Function() printed("CDU technical.response.initialize "))
        ' Status 0 with the expected version means connected. Comparing both values as one array
        ' reports them together when the check fails.
        Assert.Equal({"0", "1.46b16"}, {CStr(prosim.Info.status), prosim.Info.version})
        Assert.NotEqual(2, FMS.Info.status)
        ProgramFixture.host("prosim stop")
        waitFor(Function() prosim.Info.status = 2)
        Assert.Equal(2, FMS.Info.status)
        Assert.Contains("<id>150</id>", ProgramFixture.get("/prosim?command=listdatarefs"))
        ' Reconnecting leaves the link up for the other tests that share the program collection.
        reconnect()
        Assert.Equal(0, prosim.Info.status)
    End Sub

    <Fact>
    Public Sub OlderBuildOfTheSameVersionIsIncorrect()
        ' Same version, older build (b9 against b16), so the check gives status 1. The Finally
        ' puts back b16 and reconnects.
        prosimSet("system.version 1.46b9")
        Try
            reconnect()
            Assert.Equal({"1", "INCORRECT VERSION"}, {CStr(prosim.Info.status), prosim.Info.message})
        Finally
            prosimSet("system.version 1.46b16")
            reconnect()
        End Try
    End Sub

    <Fact>
    Public Sub DatarefChangesReachSignsGateCduAndStatus()
        ' The gate text is cleared so the GATE CLOSED check can pass only because of this test's
        ' dataref changes.
        clsGateMonitor.clsStatus.Instance.text = ""
        prosimSet("system.gates.B_SEATBELT_SIGN True", "doors.aft_entry True", "doors.aft_entry False", "groundservice.groundpower True",
                  "aircraft.fms.origin LSGG", "aircraft.fms.destination LPFR")
        Try
            ' The FMS data line joins origin and destination with no separator: LSGG + LPFR.
            waitFor(Function() printed("CDU aoc.data.fms LSGGLPFR"), 20)
            Assert.True(printed("CDU service.data.groundservice 10"))
            Assert.Contains("FASTEN SEAT BELT: ON", ProgramFixture.get("/ife"))
            Assert.StartsWith("GATE CLOSED", clsGateMonitor.clsStatus.Instance.text)
            ' With the simulator reported as disconnected while the SDK link stays up, status
            ' becomes 1 with its own message.
            prosimSet("simulator.connected False")
            waitFor(Function() prosim.Info.status = 1 AndAlso prosim.Info.message = "SIM NOT RUNNING")
        Finally
            prosimSet("simulator.connected True", "system.gates.B_SEATBELT_SIGN False", "groundservice.groundpower False")
        End Try
        ' This wait sits after the Finally so the test only ends once the restored datarefs bring
        ' status back to 0.
        waitFor(Function() prosim.Info.status = 0)
    End Sub

    <Fact>
    Public Sub ProsimRouteReadsWritesListsAndGivesErrorCodes()
        ' Returns the first <id> number in the answer, or "" when the answer has none.
        Dim code = Function(q As String) Text.RegularExpressions.Regex.Match(ProgramFixture.get("/prosim" & q), "<id>(\d+)</id>").Groups(1).Value
        ' Three datarefs are read in one request and the answers come back comma-joined in the
        ' same order. The unknown name none gives "-".
        Assert.Contains("<answer>362,-,25.5</answer>", ProgramFixture.get("/prosim?command=readdataref&dataref=aircraft.altitude,none,aircraft.balance.MAC"))
        Assert.Contains("<answer>true</answer>", ProgramFixture.get("/prosim?command=writedataref&dataref=doors.fwd_cargo&value=true"))
        waitFor(Function() printed("SDK SET doors.fwd_cargo True"))
        ProgramFixture.get("/prosim?command=writedataref&dataref=doors.fwd_cargo&value=false")
        ' Codes in request order: writing system.version gives 191, an unknown dataref gives 192
        ' for both write and read, a read without a dataref gives 199, no command gives 9001, and
        ' an unknown command gives 9002.
        Assert.Equal({"191", "192", "192", "199", "9001", "9002"}, {code("?command=writedataref&dataref=system.version&value=true"),
                     code("?command=writedataref&dataref=none&value=true"), code("?command=readdataref&dataref=none"),
                     code("?command=readdataref"), code(""), code("?command=none")})
        Assert.Contains("doors.fwd_entry | Forward entry door | Boolean", ProgramFixture.get("/prosim?command=listdatarefs"))
        ProgramFixture.host("prosim arm 2")
        Try
            waitFor(Function() ProgramFixture.get("/prosim?command=activefailures").Contains("Hydraulic"))
            ' One line per armed failure, though clsFMS's SDK connection is open beside clsProsim's.
            Assert.Equal("<pre>Hydraulic system A pressure loss", ProgramFixture.get("/prosim?command=activefailures").Trim)
        Finally
            ProgramFixture.host("prosim disarm 2")
        End Try
        ' Waits until the disarmed failure is gone and the list is back to a bare <pre>.
        waitFor(Function() ProgramFixture.get("/prosim?command=activefailures").Trim = "<pre>")
    End Sub

    <Fact>
    Public Sub MessagesReachTheCduRefusedOnesAgainAndThePrinter()
        ' The old printer is kept for the Finally. A new printer replaces it, so its paper holds
        ' only this test's output.
        Dim printer = mySYS.ACARS.printer
        config.setConfig("ACARS.PrinterEnabled", "True")
        mySYS.ACARS.printer = New clsACARS.clsPrinter
        ' While refusing, the first send shows as REFUSED. After refusal is switched off, the same
        ' queued message is delivered again.
        ProgramFixture.host("prosim refuse on")
        Try
            Assert.Contains("Message added to queue", ProgramFixture.get("/message?command=send&text=gate%20b12&cdu=on"))
            waitFor(Function() printed("CDU REFUSED aoc.uplink.message", "GATE B12"))
            ProgramFixture.host("prosim refuse off")
            waitFor(Function() printed("CDU aoc.uplink.message", "GATE B12"))
            Assert.Contains("GATE B12", ProgramFixture.get("/message?command=list"))
            ProgramFixture.get("/message?command=send&text=fuel%20ok&printer=on")
            ' Column 0 of the newest AOC queue row, the FUEL OK message just sent, is used as its
            ' message id.
            Dim id = messages.PSUqueue(clsMessages.DataLinkQueues.AOC).queue.Rows.Cast(Of DataRow).Last()(0)
            ProgramFixture.get("/message?command=print&queue=0&message=" & id)
            ' Blank lines and ACARS header lines are dropped. FUEL OK printed first through
            ' printer=on, then GATE B12 through the print command, both upper-cased.
            Assert.Equal({"FUEL OK", "GATE B12"}, mySYS.ACARS.printer.virtualPrinter.paper.ToArray.Where(Function(l) l.Trim.Length > 0 AndAlso Not l.StartsWith("ACARS")).Select(Function(l) l.Trim))
        Finally
            ProgramFixture.host("prosim refuse off")
            config.setConfig("ACARS.PrinterEnabled", "False")
            mySYS.ACARS.printer = printer
        End Try
    End Sub

    <Fact>
    Public Sub CompanyRouteIsSavedValidatedAndLoaded()
        Dim file As String = Path.Combine(config.getConfig("ProSim737.Folder"), "companyroutes.xml"), kept As XDocument = XDocument.Load(file)
        ' The kept copy has no PROSIMUTILS route, so after the file is restored validateRoute
        ' gives 2.
        kept.Root.Elements("route").Where(Function(r) r.@name = "PROSIMUTILS").Remove()
        Try
            Assert.True(prosim.saveRouteToCompanyRoutes("EGLL XAMPL LEMD"))
            ' XAMPL is not a known waypoint, so validation gives 1. The known-waypoint route saved
            ' next gives 0.
            Assert.Equal(1, prosim.validateRoute())
            Assert.True(prosim.saveRouteToCompanyRoutes("EGLL MID UL612 LATEK LEMD"))
            ' Single proves that saving again replaces the PROSIMUTILS entry rather than adding a
            ' second one.
            Assert.Single(XDocument.Load(file).Root.Elements("route"), Function(r) r.@name = "PROSIMUTILS" AndAlso r.Value = "EGLL MID UL612 LATEK LEMD")
            Assert.Equal(0, prosim.validateRoute())
            Assert.True(prosim.acceptRoute())
            ' The leg's route holds only the part between origin and destination.
            waitFor(Function() FMS.leg.Route = "MID UL612 LATEK" AndAlso FMS.leg.origin = "EGLL")
        Finally
            kept.Save(file)
        End Try
        Assert.Equal(2, prosim.validateRoute())
    End Sub

    <Fact>
    Public Sub SimulatorDoorsOpenTheMappedProSimDoors()
        config.setConfig("ProSim737.SyncDoors", "True")
        ' Doors start at 0 so the change to 4 is a real transition. Value 4 maps to fwd_service.
        ProgramFixture.host("sim set doors 0")
        ProgramFixture.host("sim start")
        Try
            waitFor(Function() fs.Info.status = 0)
            ProgramFixture.host("sim set doors 4")
            waitFor(Function() printed("SDK SET doors.fwd_service True"))
            ProgramFixture.host("sim set doors 0")
            waitFor(Function() printed("SDK SET doors.fwd_service False"))
        Finally
            ProgramFixture.host("sim stop")
            config.setConfig("ProSim737.SyncDoors", "False")
        End Try
    End Sub

    <Fact>
    Public Sub InstallAcarsFromTheMainWindowSatisfiesTheProfileCheck()
        Dim folder As String = config.getConfig("ProSim737.Folder"), copy As String = Path.Combine(Path.GetTempPath, "prosimcopy" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(copy, "ACARS"))
        IO.File.Copy(Path.Combine(folder, "config.xml"), Path.Combine(copy, "config.xml"))
        ' The pre-existing profile file is expected to be backed up into a zip and then removed.
        IO.File.WriteAllText(Path.Combine(copy, "ACARS", "ivap.xml"), "<ivap />")
        config.setConfig("ProSim737.Folder", copy)
        Try
            ProgramFixture.onUI(Function()
                                    ' The click runs on the UI thread and its message boxes block
                                    ' it. A Forms timer still ticks inside the boxes' modal loop,
                                    ' answering Yes or OK every 300 ms until the click returns.
                                    Dim answer As New Windows.Forms.Timer With {.Interval = 300}
                                    AddHandler answer.Tick, Sub() answerBox("Yes", "OK")
                                    answer.Start()
                                    myFrmMain.Controls.OfType(Of FlowLayoutPanel).First.Controls.OfType(Of Button).First(Function(b) b.Text = "Install ACARS").PerformClick()
                                    answer.Stop()
                                    Return True
                                End Function)
            Assert.Single(Directory.GetFiles(Path.Combine(copy, "ACARS", "backup"), "*.zip"))
            Assert.False(IO.File.Exists(Path.Combine(copy, "ACARS", "ivap.xml")))
            Assert.Contains("<include id=""technical"" />", IO.File.ReadAllText(Path.Combine(copy, "ACARS", "ProSimUtils.xml")))
            Assert.True(IO.File.Exists(Path.Combine(copy, "ACARS", "menu.xml")))
            Assert.True(prosim.CheckACARSProfile())
        Finally
            config.setConfig("ProSim737.Folder", folder)
            Directory.Delete(copy, True)
        End Try
    End Sub

    <Fact>
    Public Sub WrongFolderShowsBothMessagesAndStartGoesOn()
        Dim folder As String = config.getConfig("ProSim737.Folder"), made As clsProsim = Nothing, titles As New List(Of String)
        config.setConfig("ProSim737.Folder", Path.Combine(Path.GetTempPath, "prosimnowhere"))
        Try
            ' The constructor shows modal boxes, so it runs on its own thread while this thread
            ' answers them.
            Dim start As New Thread(Sub() made = New clsProsim)
            start.Start()
            Dim until As Date = Now.AddSeconds(20)
            ' Polling goes on until the thread has ended and two boxes are answered, or until 20
            ' seconds pass.
            While (start.IsAlive OrElse titles.Count < 2) AndAlso Now < until
                Dim t As String = answerBox("OK")
                If t IsNot Nothing Then titles.Add(t)
                Thread.Sleep(300)
            End While
            Assert.False(start.IsAlive)
        Finally
            config.setConfig("ProSim737.Folder", folder)
        End Try
        ' The titles are sorted so the order in which the boxes appeared does not matter.
        Assert.Equal({"ProSimUtils", "WARNING"}, titles.OrderBy(Function(t) t))
        ' made is read only after the thread has ended.
        Assert.False(made.Info.correctFolder Or made.Info.correctACARSProfile)
        Assert.Contains("PROSIM.EXE not found!", made.Info.message)
    End Sub
End Class
