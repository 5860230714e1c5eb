Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' SATCOM calls (clsSATCOM through the Skype stand-in) and the PSU application server (clsPSUServer). SATCOM is turned
''' on as a user does (the config route) and its module started again once, as the setting takes effect at start; each
''' test turns it off again, so the other tests see the default.
''' </summary>
<Collection("program")>
Public Class SatcomTests
    Implements IDisposable
    ''' <summary>
    ''' Shared because xUnit builds a new instance of the class for each test. The flag limits the
    ''' rebuild of the module to the first test that runs, while the setting and directory file are
    ''' redone each time.
    ''' </summary>
    Private Shared started As Boolean
    Private Shared ReadOnly directoryFile As String = Path.Combine(ProgramFixture.Folder, "config", "satcomDirectory.xml")

    Public Sub New()
        ' The setting goes through the program's own web config route before the module is built,
        ' so the rebuilt module starts with it on.
        enable(True)
        File.WriteAllText(directoryFile, "<directory><x service=""SKYPE"" alias=""OPS"" skype=""ops.desk""/><x service=""TEAMSPEAK"" alias=""ATC"" channel=""Radio 1""/></directory>")
        If Not started Then SATCOM = New clsSATCOM
        started = True
        ' Queries the directory once through the web route, after the file is in place and before
        ' any test's own query.
        sat("directory")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        enable(False)
    End Sub

    Private Shared Sub enable(enabled As Boolean)
        ' Concatenating a Boolean gives "True" or "False", the text the config update route
        ' receives.
        ProgramFixture.get("/config?command=update&element=ACARS.SATCOMEnabled&value=" & enabled)
    End Sub

    Private Shared Function sat(query As String) As String
        ' The query may carry further parameters, such as "call&alias=OPS", and these are appended
        ' as they stand.
        Return ProgramFixture.get("/satcom?command=" & query)
    End Function

    ''' <summary>Waits for the CDU packet id whose content starts with state and gives the call id after it.</summary>
    Private Shared Function cdu(m As Integer, id As String, state As String) As String
        ' Polls every 200 ms for up to 20 seconds. The lock keeps the read in step with the
        ' fixture's handler, which appends output.
        Dim found As String = Nothing, until As Date = Now.AddSeconds(20)
        While found Is Nothing AndAlso Now < until
            Thread.Sleep(200)
            SyncLock ProgramFixture.hostOutput
                ' Only output after mark m is searched, so lines from earlier tests cannot match.
                ' Each call starts again at m, so several states of one call are found from the
                ' same mark.
                found = ProgramFixture.hostOutput.ToString.Substring(m).Split({vbCrLf, vbLf}, 0).FirstOrDefault(Function(l) l.StartsWith("CDU " & id & " " & state))
            End SyncLock
        End While
        Assert.NotNull(found)
        ' For example, id "satcom.call.status", state "1" and the line "CDU satcom.call.status
        ' 1X7" give "X7".
        Return found.Substring(("CDU " & id & " " & state).Length)
    End Function

    <Fact>
    Public Sub CommandsNeedTheSettingAndTheDirectoryListsAliases()
        ' Checked off first, because the constructor turned it on.
        enable(False)
        Assert.Equal("SATCOM Module disabled", sat("directory"))
        enable(True)
        ' Each alias and its Skype handle or TeamSpeak channel is padded left to 20 characters, in
        ' file order.
        Assert.Equal("OPS".PadLeft(20) & "ops.desk".PadLeft(20) & "ATC".PadLeft(20) & "Radio 1".PadLeft(20), sat("directory"))
        Assert.Equal("COMMAND INVALID", sat("dial"))
    End Sub

    <Fact>
    Public Sub CallStatesReachTheCdu()
        ' One mark serves the whole outgoing call. The states 1, 2 and 0 are tied together by the
        ' same call id.
        Dim m = mark()
        Assert.Equal("", sat("call&alias=OPS"))
        Dim id = cdu(m, "satcom.call.status", "1")
        Assert.Equal(id, cdu(m, "satcom.call.status", "2"))
        Assert.Equal("", sat("end&callid=" & id))
        Assert.Equal(id, cdu(m, "satcom.call.status", "0"))
        ' A fresh mark, so the state-0 search below cannot find the end of the first call.
        m = mark()
        ProgramFixture.host("skype call ops.desk")
        id = cdu(m, "satcom.call.incoming", "3")
        Assert.Equal("", sat("answer&callid=" & id))
        Assert.Equal(id, cdu(m, "satcom.call.status", "2"))
        sat("reject&callid=" & id)
        Assert.Equal(id, cdu(m, "satcom.call.status", "0"))
    End Sub

    <Fact>
    Public Sub MissingDirectoryIsWrittenEmpty()
        ' Without the file, the directory comes back empty and the module writes an empty root
        ' element.
        File.Delete(directoryFile)
        Assert.Equal("", sat("directory"))
        Assert.Equal("<directory/>", File.ReadAllText(directoryFile))
    End Sub

    <Fact>
    Public Sub UnknownAliasAndTeamSpeakChannelPlaceNoCall()
        Dim m = mark()
        ' An unknown alias still gets an empty web answer. The failure shows only in the module's
        ' message.
        Assert.Equal("", sat("call&alias=NOBODY"))
        Assert.Equal("CALL ERROR", SATCOM.Info.message)
        Assert.Equal("", sat("call&alias=ATC"))
        Assert.Equal("", SATCOM.Info.message)
        ' An absence can only be checked after some time has passed, so this waits 3 seconds
        ' before looking for any SATCOM line on the CDU.
        Thread.Sleep(3000)
        Assert.DoesNotContain("CDU satcom.", ProgramFixture.hostOutput.ToString.Substring(m))
    End Sub

    Private Shared Function psu() As TcpClient
        ' The 5-second receive timeout makes a Read that gets nothing fail instead of hanging.
        Return New TcpClient("127.0.0.1", CInt(config.getConfig("General.APPPort"))) With {.ReceiveTimeout = 5000}
    End Function

    ''' <summary>Sends CR-ended lines and gives what the server answers (Nothing once it closed the connection).</summary>
    Private Shared Function ask(c As TcpClient, ParamArray lines() As String) As String
        ' The lines are joined and ended with CR, so several commands go out in one write. Answers
        ' are read into a 256-byte buffer.
        Dim b = Text.Encoding.UTF8.GetBytes(String.Join(vbCr, lines) & vbCr), buf(255) As Byte
        c.GetStream.Write(b, 0, b.Length)
        ' A single Read returns whatever has arrived, up to 256 bytes. A count of 0 means the
        ' server closed the connection.
        Dim n = c.GetStream.Read(buf, 0, 256)
        Return If(n = 0, Nothing, Text.Encoding.UTF8.GetString(buf, 0, n))
    End Function

    <Fact>
    Public Sub PsuServerNamesClientsAndDropsThemOnDisconnect()
        Using c = psu()
            Assert.Equal("MCDU1", ask(c, "CONNECT|MCDU1"))
            Assert.Equal("anything else", ask(c, "STATUS"))
            Assert.Null(ask(c, "DISCONNECT"))
        End Using
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub TakenNameIsFreedWhenItsClientClosesOrResetsItsSocket(reset As Boolean)
        ' Each case uses its own name, so a name still held after the other case cannot affect
        ' this one.
        Dim name As String = If(reset, "MCDU3", "MCDU2")
        Using a = psu(), b = psu()
            Assert.Equal(name, ask(a, "CONNECT|" & name))
            ' While a holds the name, b's CONNECT gets no name back; the only answer read is the
            ' reply to STATUS.
            Assert.Equal("anything else", ask(b, "CONNECT|" & name, "STATUS"))
            ' A linger time of 0 makes Close abort the connection with a reset. TcpClient.Close
            ' ends it in the normal way.
            If reset Then a.Client.LingerState = New LingerOption(True, 0) : a.Client.Close() Else a.Close() ' the socket's own Close resets
            Dim until As Date = Now.AddSeconds(10), answer As String
            ' The server may notice the closed socket late, so b retries every 200 ms for up to 10
            ' seconds.
            Do
                Thread.Sleep(200)
                answer = ask(b, "CONNECT|" & name, "STATUS")
            Loop Until answer.StartsWith(name) OrElse Now > until
            Assert.StartsWith(name, answer)
        End Using
    End Sub
End Class
