' Stand-in for TOPCAT, the take-off and landing performance calculator ProSimUtils runs on its command line
' (clsTOPCAT.connect, found through the registry). One command per run, "/COMMAND KEY=VALUE ...", answered on
' standard output as CRLF lines: "OK", two header lines, the data lines and a closing line break; or "ERROR" and the
' message on the second line. Weights are kg and distances ft on the command line (WU and DU are only echoed).
' Its data (aircraft, their option lists and factors, runways) is topcat.txt, beside it with configurations\*.txt.
'   /AIRCRAFTLIST                        the aircraft (13 fields)
'   /TAKEOFFDATA|/LANDINGDATA AIRCRAFT=  the option lists ("FLAPS:<tab>1<tab>5 ...")
'   /RUNWAYLIST AIRPORT=                 idx, runway, intersection, LDA, TORA, ASDA, TODA, heading
'   /TAKEOFF ... and /LANDING ...        the performance (see answer)
'   /REGISTER                            the install step: writes App Paths\TOPCAT.exe and the HKCU aircraft records
Imports System.Globalization
Imports Microsoft.Win32

Module Program
    ReadOnly data As String()() = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "topcat.txt")).
        Where(Function(l) l <> "" AndAlso Not l.StartsWith(";")).Select(Function(l) l.Split(CChar(vbTab))).ToArray
    ReadOnly parameters As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Sub Main(args As String())
        For Each a In args.Skip(1)
            Dim kv = a.Split({"="c}, 2)
            parameters(kv(0)) = If(kv.Length > 1, kv(1), "")
        Next
        Dim reply As String()
        Try
            If args.Length = 0 OrElse Not args(0).StartsWith("/") Then Throw New Exception("UNKNOWN COMMAND " & If(args.Length > 0, args(0), ""))
            reply = answer(args(0).Substring(1).ToUpper)
        Catch ex As Exception
            reply = {"ERROR", ex.Message}
        End Try
        Console.Write(String.Join(vbCrLf, reply) & vbCrLf)
    End Sub

    Function v(key As String) As String
        Return If(parameters.ContainsKey(key), parameters(key), "")
    End Function

    Function rows(kind As String) As IEnumerable(Of String())
        Return data.Where(Function(r) r(0) = kind)
    End Function

    Function f(x As Double) As String
        Return Math.Round(x).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The value chosen by the request's option index: {name, factor}.</summary>
    Function opt(kind As String, param As String) As String()
        Dim o = rows(kind).First(Function(r) r(2) = param).Skip(3).ToArray
        Dim i As Integer = CInt(Val(v(param)))
        If i < 0 OrElse i >= o.Length Then Throw New Exception("INVALID " & param & " " & v(param))
        Return o(i).Split("="c)
    End Function

    Function answer(cmd As String) As String()
        Dim a = rows("AIRCRAFT").FirstOrDefault(Function(r) r(1) = v("AIRCRAFT"))
        Dim rwys = rows("RWY").Where(Function(r) r(1) = v("AIRPORT").ToUpper).ToArray
        Select Case cmd
            Case "REGISTER"
                Using k = Registry.LocalMachine.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\App Paths\TOPCAT.exe")
                    k.SetValue("", Reflection.Assembly.GetEntryAssembly.Location)
                End Using
                Using k = Registry.CurrentUser.CreateSubKey("Software\TOPCAT - Jordan Blake\TOPCAT\AIRCRAFT_DATABASE")
                    For Each r In rows("AIRCRAFT")
                        k.SetValue(r(2), String.Join(";", {r(2), r(3), r(4), r(5), r(6), r(7), r(8), r(16), r(9), r(10), r(11), r(12), r(13), r(17)}))
                    Next
                End Using
                Return {"OK", "REGISTERED", Reflection.Assembly.GetEntryAssembly.Location}
            Case "AIRCRAFTLIST"
                Return {"OK", cmd, "ID"}.Concat(rows("AIRCRAFT").Select(Function(r) String.Join(vbTab, r.Skip(1).Take(13)))).ToArray
            Case "TAKEOFFDATA", "LANDINGDATA"
                If a Is Nothing Then Throw New Exception("UNKNOWN AIRCRAFT " & v("AIRCRAFT"))
                Return {"OK", cmd, a(2)}.Concat(rows(If(cmd = "TAKEOFFDATA", "TO", "L")).
                    Select(Function(r) r(1) & vbTab & String.Join(vbTab, r.Skip(3).Select(Function(x) x.Split("="c)(0))))).ToArray
            Case "RUNWAYLIST"
                If rwys.Length = 0 Then Throw New Exception("UNKNOWN AIRPORT " & v("AIRPORT"))
                Return {"OK", cmd, rwys(0)(1)}.Concat(rwys.Select(Function(r, n) n & vbTab & String.Join(vbTab, r.Skip(2)))).ToArray
        End Select
        If cmd <> "TAKEOFF" AndAlso cmd <> "LANDING" Then Throw New Exception("UNKNOWN COMMAND " & cmd)
        If a Is Nothing Then Throw New Exception("UNKNOWN AIRCRAFT " & v("AIRCRAFT"))
        Dim i As Integer = CInt(Val(v("RUNWAY")))
        If rwys.Length = 0 OrElse i < 0 OrElse i >= rwys.Length Then Throw New Exception("UNKNOWN RUNWAY " & v("AIRPORT") & " " & v("RUNWAY"))
        Dim rw = rwys(i), hdg As Double = Val(rw(8))
        ' Density against the standard day (QNH hPa, or inHg as 2992; OAT C), and the head wind (kt) along the runway.
        Dim qnh As Double = Val(v("PRESSURE")) * If(Val(v("PRESSURE")) > 2000, 0.338639, 1)
        Dim sigma As Double = qnh / 1013.25 * 288.15 / (273.15 + Val(v("TEMP")))
        If sigma <= 0 Then Throw New Exception("INVALID PRESSURE " & v("PRESSURE"))
        Dim hw As Double = Val(v("WINDSPEED")) * Math.Cos((Val(v("WINDDIR")) - hdg) * Math.PI / 180)
        Dim head As String = rw(1) & vbTab & rw(3) & vbTab & v("REGISTRATION") & vbTab & v("WU") & vbTab & v("DU")
        Dim kind As String = If(cmd = "TAKEOFF", "TO", "L")
        Dim chosen = rows(kind).Where(Function(r) r(2) <> "-").Select(Function(r) opt(kind, r(2))).ToArray
        Dim fac As Double = chosen.Aggregate(1.0, Function(x, c) x * Val(c(1)))
        Dim names As String = String.Join(vbTab, chosen.Select(Function(c) c(0)))
        If cmd = "TAKEOFF" Then
            ' Speeds grow with the root of weight and flaps factor; the distance with the square of the weight.
            Dim tow As Double = Val(v("TOW")), maxTow As Double = Val(v("MAXTOW"))
            Dim v2 As Double = Math.Round(18.5 * Math.Sqrt(tow / 1000 * Val(chosen(0)(1)))), vr As Double = v2 - 5
            Dim avail As Double = Val(rw(5)) - Val(v("SHORTBEGIN")) - Val(v("SHORTEND"))
            Dim need As Double = Val(a(14)) * (tow / Val(a(12))) ^ 2 * fac / sigma * ((v2 - hw) / v2) ^ 2
            Dim field As Double = tow * Math.Sqrt(avail / need), margin As Double = avail - need
            Dim n1 As Double = 96 / Math.Sqrt(Val(opt(kind, "THRUST")(1))) + (Val(v("TEMP")) - 15) * 0.1
            Return {"OK", cmd, head, f(tow) & vbTab & f(maxTow), names, "ENG OUT: RWY HDG " & f(hdg) & " TO 1000 FT",
                String.Join(vbTab, opt(kind, "THRUST")(0), f(avail), f(Math.Min(field, maxTow)), If(field < maxTow, "FIELD", "STRUCT"),
                f(vr - 2 - Math.Max(0, Math.Min(10, margin / 500))), f(vr - 2), f(vr), f(v2), f(margin), n1.ToString("0.0", CultureInfo.InvariantCulture))}
        End If
        ' Landing: VREF from weight and flaps, VAPP adds half the head wind (5 to 20 kt); a row per braking mode.
        Dim lw As Double = Val(v("LDW")), maxLw As Double = Val(v("MAXLDW"))
        Dim vref As Double = Math.Round(17 * Math.Sqrt(lw / 1000 * Val(chosen(0)(1)))), vapp As Double = vref + Math.Round(Math.Max(5, Math.Min(20, hw / 2)))
        Dim lda As Double = Val(rw(4)) - Val(v("SHORTBEGIN")), ga As Double = maxLw * 1.3 * sigma
        Dim dist = Function(b As String) Val(a(15)) * lw / Val(a(13)) * fac * Val(b) / sigma * ((vapp - hw) / vapp) ^ 2
        Dim brakes = rows(kind).First(Function(r) r(2) = "-").Skip(3).Select(Function(x) x.Split("="c)).ToArray
        Dim lfield As Double = lw * lda / (1.15 * brakes.Min(Function(b) dist(b(1))))
        Return {"OK", cmd, head, f(lw) & vbTab & f(maxLw), names, String.Join(vbTab, f(lw), f(Math.Min(Math.Min(lfield, maxLw), ga)), f(ga), f(vref), f(vapp)),
            "GO AROUND: RWY HDG " & f(hdg) & ", CLIMB " & (2.5 * ga / lw).ToString("0.0", CultureInfo.InvariantCulture) & "%"}.
            Concat(brakes.Select(Function(b) String.Join(vbTab, b(0), f(dist(b(1))), f(1.15 * dist(b(1))), f(lda - 1.15 * dist(b(1)))))).ToArray
    End Function
End Module
