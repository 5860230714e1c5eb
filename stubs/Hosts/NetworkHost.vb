' Stand-in for the IVAO and VATSIM online networks' data servers, on 127.0.0.1:8092:
' - IVAO: /ivao/status.txt (url0= the whazzup, metar0=, taf0=, shorttaf0= the weather paths) and /ivao/whazzup.txt;
' - VATSIM: /vatsim/status.txt (url0= the data file, metar0=) and /vatsim/vatsim-data.txt;
' - the weather paths /ivao/metar, /ivao/taf, /ivao/shorttaf and /vatsim/metar (?id=ICAO) from a small table.
' Both data files list the same online clients under "!CLIENTS", one record of ":"-separated fields each: 0 callsign,
' 1 id, 3 PILOT or ATC, 4 frequency, 5 lat, 6 lon, 11 origin, 13 destination, 30 route, 35 ATIS (the voice channel,
' then each line after "^§"). Tester commands ("network <command> <argument>" on standard input):
'   add ATC <callsign> <id> <lat> <lon> <frequency>
'   add PILOT <callsign> <id> <lat> <lon> <origin> <destination> <route...>
'   remove <callsign> | atis <callsign> <text, "|" between lines> | list | down | up (while down it answers 503)
' With the program's folder, Start points IVAO.StatusAddress and VATSIM.StatusAddress here and enables both networks
' and their pilot clients (General.IVAOEnabled, General.VATSIMEnabled, IVAO.IVAPEnabled, VATSIM.ClientEnabled), the
' own flight being id 900001 (IVAO.VID, VATSIM.CID).
Imports System.Text.RegularExpressions
Imports System.Threading

Module NetworkHost
    Private Const Url As String = "http://127.0.0.1:8092/"
    ''' <summary>Online clients: callsign -> the record's fields.</summary>
    Private ReadOnly clients As New Dictionary(Of String, String())
    Private ReadOnly metars As New Dictionary(Of String, String) From {
        {"EGLL", "EGLL 121150Z 24012KT 9999 FEW030 14/08 Q1018 NOSIG"}, {"LEMD", "LEMD 121200Z 33008KT CAVOK 22/05 Q1021 NOSIG"}}
    Private ReadOnly tafs As New Dictionary(Of String, String) From {
        {"EGLL", "TAF EGLL 121100Z 1212/1318 24012KT 9999 FEW030 TEMPO 1214/1218 7000 SHRA BKN014"},
        {"LEMD", "TAF LEMD 121100Z 1212/1312 33008KT CAVOK BECMG 1220/1222 VRB03KT"}}
    Private down As Boolean

    Sub Start(programFolder As String)
        setConfig(programFolder, "IVAO", "StatusAddress", Url & "ivao/status.txt")
        setConfig(programFolder, "VATSIM", "StatusAddress", Url & "vatsim/status.txt")
        For Each k In {"IVAOEnabled", "VATSIMEnabled"}
            setConfig(programFolder, "General", k, "True")
        Next
        setConfig(programFolder, "IVAO", "IVAPEnabled", "True")
        setConfig(programFolder, "VATSIM", "ClientEnabled", "True")
        setConfig(programFolder, "IVAO", "VID", "900001")
        setConfig(programFolder, "VATSIM", "CID", "900001")
        Dim web As New HttpListener
        web.Prefixes.Add(Url)
        serve(web, AddressOf answer)
    End Sub

    Private Sub answer(c As HttpListenerContext)
        Dim id As String = UCase(c.Request.QueryString("id")), body As String = Nothing
        Select Case c.Request.Url.AbsolutePath.ToLower
            Case "/ivao/status.txt"
                body = String.Format("url0={0}ivao/whazzup.txt{1}metar0={0}ivao/metar{1}taf0={0}ivao/taf{1}shorttaf0={0}ivao/shorttaf{1}", Url, vbCrLf)
            Case "/vatsim/status.txt"
                body = String.Format("url0={0}vatsim/vatsim-data.txt{1}metar0={0}vatsim/metar{1}", Url, vbCrLf)
            Case "/ivao/whazzup.txt", "/vatsim/vatsim-data.txt"
                body = data()
            Case "/ivao/metar", "/vatsim/metar"
                body = If(metars.ContainsKey(id), metars(id), "")
            Case "/ivao/taf"
                body = If(tafs.ContainsKey(id), tafs(id), "")
            Case "/ivao/shorttaf" ' the TAF's base forecast, up to its first change group
                body = If(tafs.ContainsKey(id), Regex.Split(tafs(id), " (?=TEMPO|BECMG|PROB|FM)")(0), "")
        End Select
        If down Then body = Nothing
        c.Response.StatusCode = If(body Is Nothing, If(down, 503, 404), 200)
        Dim b = Text.Encoding.UTF8.GetBytes(If(body, ""))
        c.Response.OutputStream.Write(b, 0, b.Length)
        c.Response.Close()
    End Sub

    ''' <summary>The online-clients data file (IVAO whazzup, VATSIM data).</summary>
    Private Function data() As String
        SyncLock clients
            Return String.Join(vbCrLf, {"!GENERAL", "UPDATE = " & Date.UtcNow.ToString("yyyyMMddHHmmss"), "CONNECTED CLIENTS = " & clients.Count, "!CLIENTS"}.Concat(clients.Values.Select(Function(f) String.Join(":", f)))) & vbCrLf
        End SyncLock
    End Function

    Function command(name As String, arg As String) As String
        Dim w = arg.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        SyncLock clients
            Select Case name.ToLower
                Case "add"
                    Dim f(46) As String
                    f(3) = w(0).ToUpper : f(0) = w(1) : f(1) = w(2) : f(5) = w(3) : f(6) = w(4)
                    If f(3) = "ATC" Then
                        f(4) = w(5)
                    Else
                        f(11) = w(5) : f(13) = w(6) : f(30) = String.Join(" ", w.Skip(7))
                    End If
                    clients(f(0)) = f
                Case "remove"
                    clients.Remove(arg.Trim)
                Case "atis"
                    clients(w(0))(35) = w(0) & "^§" & arg.Substring(arg.IndexOf(w(0)) + w(0).Length).Trim.Replace("|", "^§")
                Case "list"
                    Return data()
                Case "down", "up"
                    down = name.ToLower = "down"
                Case Else
                    Return "UNKNOWN COMMAND " & name
            End Select
        End SyncLock
        Return ("NETWORK " & name & " " & arg).TrimEnd
    End Function
End Module
