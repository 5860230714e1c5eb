' Stand-in for the flight simulator with FSUIPC, as the FSUIPC stand-in library (stubs/FSUIPC) reaches it: a TCP
' server on 127.0.0.1:8083 answering that library's line protocol (HELLO, READ, WRITE) from a table of the
' simulator's values by offset, kept in FSUIPC's units. The simulator is off until a tester starts it.
' Tester commands (standard input):
'   sim start | sim stop       the simulator runs, or quits (every connection is closed)
'   sim set <name> <value>     a value in plain units, e.g. "sim set alt 35000"
'   sim get <name>             prints a value
' Names: lat, lon (degrees), alt (ft), hdg (true), gs, ias (kt), onground, pause (0/1), winddir, windspeed (kt),
' oat (C), fuel, zfw, gw (lb), stations (number of payload stations), station0, station1, ... (lb), tail (ATC id),
' doors (bit n set: door n+1 open), ivapreload (IvAp's reload flight plan flag), simulator (name), fsuipc (version).
' Each WRITE from a client is printed: "SIM WRITE 6640 1".
Imports System.Globalization
Imports System.Net.Sockets
Imports System.Threading

Module SimHost
    Private ReadOnly inv As CultureInfo = CultureInfo.InvariantCulture
    ''' <summary>Name: offset and the factor from plain units to FSUIPC's (0 for text).</summary>
    Private ReadOnly names As New Dictionary(Of String, Tuple(Of Integer, Double))(StringComparer.OrdinalIgnoreCase) From {
        {"lat", Tuple.Create(&H560, 10001750.0 * 2 ^ 32 / 90)}, {"lon", Tuple.Create(&H568, 2 ^ 64 / 360)},
        {"alt", Tuple.Create(&H570, 2 ^ 32 / 3.28084)}, {"hdg", Tuple.Create(&H580, 2 ^ 32 / 360)},
        {"gs", Tuple.Create(&H2B4, 65536 / 1.943844)}, {"ias", Tuple.Create(&H2BC, 128.0)},
        {"onground", Tuple.Create(&H366, 1.0)}, {"pause", Tuple.Create(&H264, 1.0)},
        {"windspeed", Tuple.Create(&HE90, 1.0)}, {"winddir", Tuple.Create(&HE92, 65536 / 360)},
        {"oat", Tuple.Create(&HE8C, 256.0)}, {"fuel", Tuple.Create(&H126C, 1.0)}, {"zfw", Tuple.Create(&H3BFC, 256.0)},
        {"gw", Tuple.Create(&H30C0, 1.0)}, {"stations", Tuple.Create(&H13FC, 1.0)}, {"tail", Tuple.Create(&H313C, 0.0)},
        {"doors", Tuple.Create(&H3367, 1.0)}, {"ivapreload", Tuple.Create(&H6640, 1.0)},
        {"simulator", Tuple.Create(-1, 0.0)}, {"fsuipc", Tuple.Create(-2, 0.0)}}
    ''' <summary>Raw values by offset, as READ answers them.</summary>
    Private ReadOnly values As New Dictionary(Of Integer, String)
    Private listener As TcpListener
    Private ReadOnly clients As New List(Of TcpClient)

    ''' <summary>
    ''' Loads the table: a 737-800 parked at Madrid with two payload stations (passengers, cargo).
    ''' </summary>
    Sub Start()
        For Each v In ("simulator Flight simulator stand-in|fsuipc 1.0|lat 40.4722|lon -3.5608|alt 1998|hdg 323|gs 0|ias 0|onground 1|pause 0|" &
                       "winddir 270|windspeed 8|oat 15|fuel 12000|zfw 119300|gw 131300|stations 2|station0 20000|station1 8000|tail EC-PSU|doors 0|ivapreload 0").Split("|"c)
            command("set", v)
        Next
    End Sub

    Function command(name As String, arg As String) As String
        Dim words() As String = arg.Split({" "c}, 2)
        SyncLock values
            Select Case name.ToLower
                Case "start"
                    If listener Is Nothing Then
                        listener = New TcpListener(IPAddress.Loopback, 8083)
                        listener.Start()
                        Dim l As TcpListener = listener
                        Call New Thread(Sub() accept(l)) With {.IsBackground = True}.Start()
                    End If
                    Return "SIM RUNNING"
                Case "stop"
                    listener?.Stop()
                    listener = Nothing
                    clients.ForEach(Sub(c) c.Close())
                    clients.Clear()
                    Return "SIM STOPPED"
                Case "set"
                    Dim f = find(words(0))
                    values(f.Item1) = If(f.Item2 = 0, words(1), (Double.Parse(words(1), inv) * f.Item2).ToString("0.####", inv))
                    Return "SIM " & words(0) & " " & words(1)
                Case "get"
                    Dim f = find(words(0))
                    Return "SIM " & words(0) & " " & If(f.Item2 = 0, values(f.Item1), (Double.Parse(values(f.Item1), inv) / f.Item2).ToString("0.######", inv))
            End Select
        End SyncLock
        Return "UNKNOWN SIM COMMAND " & name
    End Function

    ''' <summary>A value's offset and factor; payload station n is 8 bytes at 1400 + 48 n.</summary>
    Private Function find(name As String) As Tuple(Of Integer, Double)
        If names.ContainsKey(name) Then Return names(name)
        If name.ToLower.StartsWith("station") Then Return Tuple.Create(&H1400 + 48 * CInt(name.Substring(7)), 1.0)
        Throw New ArgumentException("unknown value " & name)
    End Function

    Private Sub accept(l As TcpListener)
        Try
            Do
                Dim c As TcpClient = l.AcceptTcpClient()
                SyncLock values
                    clients.Add(c)
                End SyncLock
                Call New Thread(Sub() serve(c)) With {.IsBackground = True}.Start()
            Loop
        Catch ex As SocketException
            ' "sim stop" closed the listener.
        End Try
    End Sub

    Private Sub serve(c As TcpClient)
        Try
            Using c
                Dim r As New StreamReader(c.GetStream())
                Dim w As New StreamWriter(c.GetStream()) With {.AutoFlush = True, .NewLine = vbLf}
                Dim line As String = r.ReadLine()
                While line IsNot Nothing
                    w.WriteLine(answer(line))
                    line = r.ReadLine()
                End While
            End Using
        Catch ex As Exception
            ' The client left, or "sim stop" closed the connection.
        End Try
    End Sub

    ''' <summary>One request line; an offset never set reads 0.</summary>
    Private Function answer(line As String) As String
        Dim p() As String = line.Split({" "c}, 4)
        Try
            SyncLock values
                Select Case p(0)
                    Case "HELLO"
                        Return "OK " & values(-2) & " " & values(-1)
                    Case "READ"
                        Dim v As String = Nothing
                        values.TryGetValue(Convert.ToInt32(p(1), 16), v)
                        Return "OK " & If(v, "0")
                    Case "WRITE"
                        values(Convert.ToInt32(p(1), 16)) = p(3)
                        Console.WriteLine("SIM WRITE {0} {1}", p(1), p(3))
                        Return "OK"
                End Select
            End SyncLock
        Catch ex As Exception
            Return "ERR " & ex.Message
        End Try
        Return "ERR unknown request " & line
    End Function
End Module
