Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading

<Collection("program")>
Public Class WebTests

    Private Shared Function [get](path As String) As String
        Return ProgramFixture.get(path)
    End Function

    Private Shared Function contentType(path As String) As String
        ' Uses a WebClient instead of the fixture's get so the response headers can be read. Port
        ' 8085 is the WWWPort the config test expects.
        Using web As New Net.WebClient
            web.DownloadData("http://127.0.0.1:8085" & path)
            Return web.ResponseHeaders("Content-Type")
        End Using
    End Function

    <Fact>
    Public Sub ServerPagesAndWwwFilesAnswer()
        Assert.Contains("<img src=""/images/ProSimUtils1.png""", [get]("/"))
        Assert.Equal([get]("/"), [get]("/index.html"))
        Assert.Equal({"TEST OK", "PONG", "<pre>SOON - PSU.EFB"}, {[get]("/test"), [get]("/ping"), [get]("/efb")})
        ' /server answers five characters, each 0, 1 or 2.
        Assert.Matches("^[0-2]{5}$", [get]("/server"))
        Assert.Matches("(?s)PROSIM .*Current OOOI: .*ETA: .*FOB: [0-9.]+Kg", [get]("/debug"))
        Assert.Contains("/js/instructor.js", [get]("/instructor"))
        ' Setting message 9199 makes /status show DATABASE ERROR. It is unset in Finally because
        ' status messages are shared by the whole program.
        mySYS.status.messages.set(9199)
        log.addlog("web error seen", clsLog2.Level.ERROR, "TEST")
        log.addlog("web info unseen", clsLog2.Level.INFO, "TEST")
        Try
            Assert.Contains("<td>DATABASE ERROR</td>", [get]("/status"))
        Finally
            mySYS.status.messages.unset(9199)
        End Try
        ' /errors shows the ERROR entry but not the INFO one.
        Assert.Contains("web error seen", [get]("/errors"))
        Assert.DoesNotContain("web info unseen", [get]("/errors"))
        Assert.Equal({"image/png", "text/css", "text/javascript"}, {contentType("/images/ProSimUtils1.png"), contentType("/css/instructor.css"), contentType("/js/instructor.js")})
    End Sub

    <Fact>
    Public Sub ContentTypeFileOverridesAndAddsTypes()
        Dim file As String = Path.Combine(ProgramFixture.Folder, "config", "contentType.xml")
        ' loadMimeTypes is non-public, so reflection calls it on the running web server to reload
        ' the mapping after the file changes.
        Dim reload As Action = Sub() GetType(clsWebServer).GetMethod("loadMimeTypes", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(myWebServer, Nothing)
        ' Overrides .png and adds .txt. Once the file is deleted and reloaded, .txt falls back to
        ' text/html, as the last check shows.
        IO.File.WriteAllText(file, "<types><type extension="".png"" type=""image/x-psu"" /><type extension="".txt"" type=""text/plain"" /></types>")
        IO.File.WriteAllText(Path.Combine(ProgramFixture.Folder, "www", "t.txt"), "x")
        Try
            reload()
            Assert.Equal({"image/x-psu", "text/plain"}, {contentType("/images/ProSimUtils1.png"), contentType("/t.txt")})
        Finally
            IO.File.Delete(file)
            reload()
        End Try
        Assert.Equal("text/html", contentType("/t.txt"))
    End Sub

    <Fact>
    Public Sub PathOutsideWwwIsNotServed()
        ' A raw socket sends the path exactly as written. A WebClient would collapse the /../
        ' before sending.
        Using c As New TcpClient("127.0.0.1", 8085) With {.ReceiveTimeout = 10000}, s = c.GetStream
            Dim request = Text.Encoding.ASCII.GetBytes("GET /../config/config.xml HTTP/1.1" & vbCrLf & "Host: 127.0.0.1" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            s.Write(request, 0, request.Length)
            Dim answer As String = New StreamReader(s).ReadToEnd
            ' The config file's content must not reach the client; the server answers "not
            ' implemented" instead.
            Assert.DoesNotContain("<WWWPort>", answer)
            Assert.Contains("not implemented", answer)
        End Using
    End Sub

    <Fact>
    Public Sub ClientDroppingItsConnectionLeavesNoDialog()
        ' Counts logged listener-callback errors and lists open forms other than the main window.
        ' Both are taken before and after, so only new failures and new dialogs are counted.
        Dim failures = Function() Text.RegularExpressions.Regex.Matches(CStr(log.getErrors()), "AsynchronousListenerCallback").Count
        Dim boxes = Function() Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).Where(Function(f) f IsNot myFrmMain).ToArray
        Dim before As Integer = failures(), shown = boxes()
        ' A linger time of zero makes disposing the client reset the connection instead of closing
        ' it gracefully.
        Using c As New TcpClient("127.0.0.1", 8085) With {.LingerState = New LingerOption(True, 0)}
            Dim request = Text.Encoding.ASCII.GetBytes("GET /ping HTTP/1.1" & vbCrLf & "Host: 127.0.0.1" & vbCrLf & vbCrLf)
            c.GetStream.Write(request, 0, request.Length)
            Thread.Sleep(300)
        End Using ' a reset while /ping still waits: its answer cannot be written
        ' Waits up to 10 for the listener to log the failed write.
        waitFor(Function() failures() > before, 10)
        ' Gives any dialog time to appear before the open forms are compared.
        Thread.Sleep(1000)
        shown = boxes().Except(shown).ToArray
        For Each f In shown
            ' Each new form is closed on its own thread before the assertion, so a failure here
            ' leaves no window open for later tests.
            f.Invoke(Sub() f.Close())
        Next
        Assert.Empty(shown)
        ' The server must still answer requests after the failed write.
        Assert.Equal("TEST OK", [get]("/test"))
    End Sub

    <Fact>
    Public Sub LogPlainFeedAndFilteredView()
        log.addlog("web first", clsLog2.Level.INFO, "WEBA")
        log.addlog("web second", clsLog2.Level.WARN, "WEBB")
        Assert.StartsWith("<pre>", [get]("/log"))
        Dim feed As String = [get]("/log?command=feed")
        ' The feed lists newer entries first.
        Assert.True(feed.IndexOf("web second") < feed.IndexOf("web first"))
        Assert.Equal("text/xml", contentType("/log?command=feed"))
        Dim view As String = [get]("/log?command=view&format=html&module=WEBA")
        Assert.Contains("/css/log.css", view)
        Assert.Contains("web first", view)
        Assert.DoesNotContain("web second", view)
        ' With level=WARN the INFO entry is left out. The level links in the page drop the module
        ' filter, as the FATAL link shows.
        view = [get]("/log?command=view&format=html&module=WEB&level=WARN")
        Assert.Contains("<a href=""log?command=view&format=html&level=FATAL"">FATAL</a></td>", view)
        Assert.Contains("<tr class=""warn"">", view)
        Assert.DoesNotContain("web first", view)
    End Sub

    <Fact>
    Public Sub ConfigEditorPageAndUpdateChangeTheProgram()
        Assert.Contains("General.WWWPort => 8085", [get]("/config"))
        Dim page As String = [get]("/config?command=edit")
        Assert.Contains("/js/config.js", page)
        ' jquery must be included before jquery-ui.
        Assert.True(page.IndexOf("/js/jquery-1.10.2.js") < page.IndexOf("/js/jquery-ui.js"))
        Dim kept As String = config.getConfig("ACARS.CompanyName")
        Try
            ' %20 is a space and %26 an ampersand; the value must be stored decoded.
            Assert.Contains("<success>true</success>", [get]("/config?command=update&element=ACARS.CompanyName&value=Web%20Air%20%26%20Co"))
            Assert.Equal("Web Air & Co", config.getConfig("ACARS.CompanyName"))
        Finally
            ' Restores the company name, since the configuration is shared with the other tests.
            config.setConfig("ACARS.CompanyName", kept)
        End Try
    End Sub

    <Fact>
    Public Sub ConfigAnswersMissingUnknownAndRefusedCommands()
        ' A request with no command gives 9001, an unknown command gives 9002, and an unknown
        ' element gives 10001.
        Assert.Contains("<id>9001</id>", [get]("/config?x=1"))
        Assert.Contains("<id>9002</id>", [get]("/config?command=nothing"))
        Assert.Contains("<id>10001</id>", [get]("/config?command=update&element=No.Such&value=1"))
        Assert.Contains("MISSING PARAMETER: VALUE", [get]("/config?command=update&element=ACARS.CompanyName"))
        Assert.Equal("MISSING PARAMETER: NEWSOURCE", [get]("/config?command=initfplsource"))
        Dim atis As String = CStr(config.getConfig("ACARS.SourceATIS")).ToUpper
        ' For the ATIS source, both a bogus name and the current name in lower case answer the
        ' stored source in upper case.
        Assert.Equal(atis, [get]("/config?command=atissource&newsource=bogus"))
        Assert.Equal(atis, [get]("/config?command=atissource&newsource=" & atis.ToLower))
    End Sub

    <Fact>
    Public Sub DatabaseQueryAnswersInEachFormat()
        Dim xml As String = [get]("/database?command=query&table=airlines&filter=&limit=1")
        Assert.Contains("<success>true</success>", xml)
        ' With limit=1 the answer holds exactly one row.
        Assert.Single(Text.RegularExpressions.Regex.Matches(xml, "<row>"))
        Assert.StartsWith("{", [get]("/database?command=query&table=airports&filter=AirportICAO%3D'LEMD'&format=JSON").Trim)
        Dim html As String = [get]("/database?command=query&table=airports&filter=AirportICAO%3D'LEMD'&format=HTML")
        Assert.Contains("<td>LEMD</td>", html)
        Assert.DoesNotContain("EGLL", html)
        ' The program's own statements: a where clause with a digit, and a row inserted as its example writes it.
        Assert.Equal("LEBL", mySYS.DATABASE.query("select * from airports where AirportID='2'").Single()("AirportICAO"))
        ' Keeps the DataTable so the inserted row can be deleted directly in Finally.
        Dim airlines = mySYS.DATABASE.tables("airlines").table
        Try
            ' The insert string mixes quoted and unquoted values, and it must still return OK.
            Assert.Equal(clsDatabase.clsTable.QUERYRESULT._RESULT.OK, mySYS.DATABASE.tables("airlines").insert("code=TST,name='Test Airline', icao=TST, iata=TT").RESULT)
            Assert.Equal("Test Airline", mySYS.DATABASE.query("select * from airlines where icao='TST'").Single()("name"))
        Finally
            ' Deletes every TST row even if the insert or the lookup failed.
            For Each r In airlines.Select("code='TST'")
                r.Delete()
            Next
        End Try
    End Sub

    <Theory>
    <InlineData("", 9001)>
    <InlineData("command=drop", 9002)>
    <InlineData("command=query&table=airlines", 9999)>
    <InlineData("command=query&table=Airlines&filter=", 9101)>
    <InlineData("command=query&table=airlines&filter=nocolumn%3D1", 9102)>
    <InlineData("command=query&table=airlines&filter=&format=CSV", 9003)>
    Public Sub DatabaseErrorCodes(query As String, code As Integer)
        ' Each case pairs a request with the error id it must return. A missing command gives
        ' 9001, drop gives 9002, and a query without filter gives 9999. The upper-case table name
        ' gives 9101, an unknown column 9102, and CSV format 9003.
        Assert.Contains("<id>" & code & "</id>", [get]("/database?" & query))
    End Sub

    <Fact>
    Public Sub ModuleStatusGoesToProSimWhenItChanges()
        ' Counts output lines that match the status send under Like. In Like, # matches one digit,
        ' so "##2##" is any status with 2 in the middle. A /server answer holds no wildcards, so
        ' it matches only that exact string.
        Dim sent = Function(pattern As String)
                       SyncLock ProgramFixture.hostOutput
                           Return ProgramFixture.hostOutput.ToString.Split({vbCrLf, vbLf}, 0).Count(Function(l) l Like "CDU technical.send.server.status " & pattern)
                       End SyncLock
                   End Function
        VATSIM.ServiceTask()
        ' Waits until the middle status digit reads 0 and the current /server string has been sent
        ' to ProSim.
        waitFor(Function() [get]("/server").Substring(2, 1) = "0" AndAlso sent([get]("/server")) > 0)
        Dim before As Integer = sent("##2##")
        ' Disabling VATSIM must send a status with 2 in the middle position, and the current
        ' /server string must be among the sent ones.
        config.setConfig("General.VATSIMEnabled", "False")
        Try
            waitFor(Function() sent("##2##") > before)
            Assert.True(sent([get]("/server")) > 0)
        Finally
            ' Re-enables VATSIM so the tests that follow run with it on.
            config.setConfig("General.VATSIMEnabled", "True")
        End Try
    End Sub
End Class
