' Stand-in for ProSim737, the cockpit-avionics host program. It plays ProSim's side of what ProSimUtils uses:
' - the SDK side on 127.0.0.1:8082 that the ProSimSDK stand-in library (stubs/ProSimSDK) reaches, in the line
'   protocol written at the top of that library: datarefs with values, change events, writes, descriptions,
'   failures and armed failures;
' - ProSim's HTTP "xml" interface on 127.0.0.1:8080 (/xml?query=aircraft, acars uplink/downlink, companyRoute);
'   each message the CDU receives is kept and printed as "CDU <id> <content>";
' - the install folder prosim/ (prosim737.exe, config.xml, ACARS profile, companyroutes.xml).
' Tester commands ("prosim <command> <argument>" on standard input): see command below.
Imports System.Net.Sockets
Imports System.Threading
Imports System.Web

Module ProSimHost
    Private ReadOnly folder As String = Path.Combine(Here, "prosim")
    ''' <summary>Datarefs: name -> {value, type, canwrite, description}.</summary>
    Private ReadOnly refs As New Dictionary(Of String, String())
    Private ReadOnly failures As String() = {"1|ENG1_FIRE|Engine 1 fire", "2|HYD_A_LOSS|Hydraulic system A pressure loss", "3|GEN1_FAIL|Generator 1 failure"}
    Private ReadOnly clients As New List(Of StreamWriter)
    Private ReadOnly subs As New Dictionary(Of StreamWriter, HashSet(Of String))
    ''' <summary>Messages the CDU received: "id content".</summary>
    Private ReadOnly cdu As New List(Of String)
    ''' <summary>Known navigation data: airports and waypoints, then airways (DCT included).</summary>
    Private ReadOnly fixes As New HashSet(Of String)("EGLL LEMD LSGG LPFR EDDF LFPG MID DVR OCK SAM LATEK BAKUR NASOS TERPO".Split)
    Private ReadOnly airways As New HashSet(Of String)("DCT UL612 UN869 UM605 UN10".Split)
    Private refuse As Boolean
    Private sdk As TcpListener

    Sub Start()
        For Each d In {"system.version|String|False|1.46b16|ProSim737 version", "simulator.connected|Boolean|False|True|Flight simulator connected",
                       "system.gates.B_SEATBELT_SIGN|Boolean|True|False|Fasten seat belt sign", "system.gates.B_NO_SMOKING_SIGN|Boolean|True|False|No smoking sign",
                       "doors.fwd_entry|Boolean|True|False|Forward entry door", "doors.aft_entry|Boolean|True|False|Aft entry door",
                       "doors.fwd_service|Boolean|True|False|Forward service door", "doors.aft_service|Boolean|True|False|Aft service door",
                       "doors.fwd_cargo|Boolean|True|False|Forward cargo door", "doors.aft_cargo|Boolean|True|False|Aft cargo door",
                       "doors.equip|Boolean|True|False|Equipment bay door", "aircraft.apu|Boolean|False|False|APU running",
                       "aircraft.parkingBrake|Boolean|True|True|Parking brake set", "aircraft.gearDown|Boolean|False|True|Gear down",
                       "aircraft.ground|Boolean|False|True|Aircraft on the ground", "aircraft.engine1.running|Boolean|False|False|Engine 1 running",
                       "aircraft.engine2.running|Boolean|False|False|Engine 2 running", "groundservice.groundpower|Boolean|True|False|Ground power connected",
                       "groundservice.pneumatic|Boolean|True|False|Ground air connected", "aircraft.fms.flightNumber|String|True||FMS flight number",
                       "aircraft.fms.origin|String|True||FMS origin", "aircraft.fms.destination|String|True||FMS destination",
                       "aircraft.fms.route|String|True||FMS route", "aircraft.fms.cruiseLevel|String|True||FMS cruise level",
                       "aircraft.balance.MAC|Double|False|25.5|Centre of gravity (%MAC)", "aircraft.altitude|Double|False|362|Altitude (ft)",
                       "aircraft.speed.ground|Double|False|0|Ground speed (kt)", "aircraft.heading.true|Double|False|270|True heading",
                       "aircraft.latitude|Double|False|51.4706|Latitude", "aircraft.longitude|Double|False|-0.461941|Longitude",
                       "aircraft.temperature.oat|Double|False|15|Outside air temperature (C)"}
            Dim p = d.Split("|"c)
            refs(p(0)) = {p(3), p(1), p(2), p(4)}
        Next
        listen()
        Dim web As New HttpListener
        web.Prefixes.Add("http://127.0.0.1:8080/")
        Program.serve(web, AddressOf answer)
    End Sub

    Private Sub run(a As ThreadStart)
        Dim t As New Thread(a) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>Opens the SDK side and serves each client on its own thread.</summary>
    Private Sub listen()
        sdk = New TcpListener(IPAddress.Loopback, 8082)
        sdk.Start()
        Dim l = sdk
        run(Sub()
                Try
                    Do
                        Dim c = l.AcceptTcpClient()
                        run(Sub() serve(c))
                    Loop
                Catch ex As Exception ' stopped
                End Try
            End Sub)
    End Sub

    Private Sub serve(c As TcpClient)
        Dim w As New StreamWriter(c.GetStream) With {.AutoFlush = True, .NewLine = vbLf}
        SyncLock clients
            clients.Add(w)
            subs(w) = New HashSet(Of String)
        End SyncLock
        Try
            Dim rd As New StreamReader(c.GetStream)
            Dim line = rd.ReadLine()
            While line IsNot Nothing
                Dim p = line.Split({" "c}, 3)
                Dim name = If(p.Length > 1, p(1), "")
                Select Case p(0)
                    Case "SUB"
                        SyncLock clients
                            subs(w).Add(name)
                            If refs.ContainsKey(name) Then send({w}, "VAL " & name & " " & refs(name)(0))
                        End SyncLock
                    Case "GET"
                        send({w}, If(refs.ContainsKey(name), {"VAL " & name & " " & refs(name)(0), "END"}, {"END"}))
                    Case "SET"
                        Console.WriteLine("SDK SET " & name & " " & If(p.Length > 2, p(2), ""))
                        setRef(name, If(p.Length > 2, p(2), ""))
                    Case "DESC"
                        send({w}, refs.Select(Function(r) String.Format("DESC {0}|{1}|{2}|{3}", r.Key, r.Value(1), r.Value(2), r.Value(3))).Concat({"END"}).ToArray)
                    Case "FAILURES" ' this client then hears of armed failures too
                        SyncLock clients
                            subs(w).Add(" failures")
                        End SyncLock
                        send({w}, failures.Select(Function(f) "FAIL " & f).Concat({"END"}).ToArray)
                End Select
                line = rd.ReadLine()
            End While
        Catch ex As Exception ' the client or a stop closed the connection
        End Try
        SyncLock clients
            clients.Remove(w)
            subs.Remove(w)
        End SyncLock
        c.Close()
    End Sub

    ''' <summary>Sends lines to each client given; a client that has gone is dropped by its own loop.</summary>
    Private Sub send(targets As IEnumerable(Of StreamWriter), ParamArray lines() As String)
        SyncLock clients
            For Each w In targets.ToList
                Try
                    For Each l In lines
                        w.WriteLine(l)
                    Next
                Catch ex As Exception
                End Try
            Next
        End SyncLock
    End Sub

    ''' <summary>Changes a dataref and sends the change to its subscribers. False for an unknown name.</summary>
    Private Function setRef(name As String, value As String) As Boolean
        SyncLock clients
            If Not refs.ContainsKey(name) Then Return False
            If refs(name)(0) = value Then Return True
            refs(name)(0) = value
            send(clients.Where(Function(x) subs(x).Contains(name)), "VAL " & name & " " & value)
        End SyncLock
        Return True
    End Function


    ''' <summary>One request to the HTTP "xml" interface; answers &lt;root&gt;&lt;success/&gt;[answer]&lt;/root&gt;.</summary>
    Private Sub answer(c As HttpListenerContext)
        Dim ok As Boolean = False, body As XElement = Nothing
        Try
            Dim q = HttpUtility.ParseQueryString(c.Request.Url.Query)
            Select Case If(c.Request.Url.AbsolutePath = "/xml", q("query"), "")
                Case "aircraft"
                    Dim doors = {"Fwd entry", "Aft Entry", "Fwd Service", "Aft Service", "Fwd Cargo", "Aft Cargo", "Equip"}
                    body = New XElement("aircraft", doors.Select(Function(d) New XElement("door", New XAttribute("name", d), New XAttribute("open", v("doors." & d.Replace(" ", "_").ToLower).ToLower))),
                                        New XElement("APU", If(v("aircraft.apu") = "True", "on", "off")), New XElement("parkingBrake", v("aircraft.parkingBrake").ToLower),
                                        New XElement("groundState", v("aircraft.ground").ToLower), New XElement("gear", If(v("aircraft.gearDown") = "True", "down", "up")),
                                        New XElement("engineState", New XAttribute("engine1", If(v("aircraft.engine1.running") = "True", "On", "Off")), New XAttribute("engine2", If(v("aircraft.engine2.running") = "True", "On", "Off"))))
                    ok = True
                Case "acars"
                    Dim id = q("message")
                    If id IsNot Nothing AndAlso q("type") = "uplink" Then
                        ok = Not refuse
                        Console.WriteLine(If(ok, "CDU ", "CDU REFUSED ") & id & " " & q("content"))
                        If ok Then
                            SyncLock cdu
                                cdu.Add(id & " " & q("content"))
                            End SyncLock
                        End If
                    ElseIf id IsNot Nothing AndAlso q("type") = "downlink" Then
                        Console.WriteLine("CDU DOWNLINK " & id)
                        ok = True
                    End If
                Case "companyRoute"
                    Dim name = If(q("load"), q("route")), route = findRoute(name)
                    Dim l = If(route Is Nothing, Nothing, legs(route))
                    If q("load") IsNot Nothing Then
                        ok = l IsNot Nothing
                        If ok Then
                            Dim t = route.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                            setRef("aircraft.fms.origin", t.First)
                            setRef("aircraft.fms.destination", t.Last)
                            setRef("aircraft.fms.route", String.Join(" ", t.Skip(1).Take(t.Length - 2)))
                            Console.WriteLine("FMS LOADED " & name & ": " & route)
                        End If
                    ElseIf route IsNot Nothing Then
                        ok = True
                        body = New XElement("route", New XAttribute("name", name), l)
                    End If
            End Select
        Catch ex As Exception
            Console.WriteLine("PROSIM HTTP ERROR " & ex.Message)
        End Try
        Dim x As New XElement("root", New XElement("success", ok.ToString.ToLower), If(body Is Nothing, Nothing, New XElement("answer", body)))
        Dim b = Text.Encoding.UTF8.GetBytes(x.ToString)
        Try
            c.Response.ContentType = "text/xml"
            c.Response.OutputStream.Write(b, 0, b.Length)
            c.Response.Close()
        Catch ex As Exception ' the caller went away
        End Try
    End Sub

    Private Function v(name As String) As String
        SyncLock clients
            Return refs(name)(0)
        End SyncLock
    End Function

    ''' <summary>The text of the named route in companyroutes.xml, or Nothing.</summary>
    Private Function findRoute(name As String) As String
        Dim r = XDocument.Load(Path.Combine(folder, "companyroutes.xml")).Root.Elements("route").FirstOrDefault(Function(e) e.Attribute("name")?.Value = name)
        Return r?.Value
    End Function

    ''' <summary>
    ''' "ORIGIN [fix|airway ...] DESTINATION": one leg per fix after the origin, reached by the airway before it
    ''' (DCT when none). Nothing when a name is not in the navigation data.
    ''' </summary>
    Private Function legs(route As String) As XElement
        Dim t = route.ToUpper.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If t.Length < 2 OrElse Not t.All(Function(n) fixes.Contains(n) OrElse airways.Contains(n)) Then Return Nothing
        Dim x As New XElement("legs"), via As String = "DCT"
        For Each n In t.Skip(1)
            If airways.Contains(n) Then
                via = n
            Else
                x.Add(New XElement("leg", New XAttribute("ident", n), New XAttribute("via", via)))
                via = "DCT"
            End If
        Next
        Return x
    End Function

    ''' <summary>
    ''' set NAME VALUE: change a dataref (doors, signs, ...). cdu: list the messages the CDU received.
    ''' refuse on|off: the CDU refuses uplinks. arm ID / disarm ID: failure ID is armed / no longer armed.
    ''' stop / start: close / open the SDK side (the HTTP side stays).
    ''' </summary>
    Function command(name As String, arg As String) As String
        Select Case name.ToLower
            Case "set"
                Dim p = arg.Split({" "c}, 2)
                Return If(setRef(p(0), If(p.Length > 1, p(1), "")), "OK", "UNKNOWN DATAREF " & p(0))
            Case "cdu"
                SyncLock cdu
                    Return String.Join(vbLf, cdu)
                End SyncLock
            Case "refuse"
                refuse = arg = "on"
                Return "OK"
            Case "arm"
                Dim f = failures.FirstOrDefault(Function(x) x.StartsWith(arg & "|"))
                If f Is Nothing Then Return "UNKNOWN FAILURE " & arg
                send(clients.Where(Function(x) subs(x).Contains(" failures")), "ARMED " & arg & "|" & f)
                Return "OK"
            Case "disarm"
                send(clients.Where(Function(x) subs(x).Contains(" failures")), "DISARMED " & arg)
                Return "OK"
            Case "stop"
                sdk.Stop()
                SyncLock clients
                    For Each w In clients
                        w.BaseStream.Close()
                    Next
                End SyncLock
                Return "OK"
            Case "start"
                listen()
                Return "OK"
        End Select
        Return "UNKNOWN COMMAND " & name
    End Function
End Module
