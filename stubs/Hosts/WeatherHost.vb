' Stand-in for the online METAR/TAF source (ACARS.SourceMETAR/SourceTAF, station text files) on 127.0.0.1:8093:
' /metar/<ICAO>.TXT and /taf/<ICAO>.TXT answer a "yyyy/MM/dd HH:mm" line and the report from the table below,
' 404 for a station it has none for. Tester commands ("weather <command> <argument>" on standard input):
'   metar <ICAO> <text> | taf <ICAO> <text> (without text the report is removed) | list
' With the program's folder, Start points both settings here, sets ACARS.SourceATIS to WEATHER and points
' ACARS.WeatherProgramFolder at activesky/, whose current_wx_snapshot.txt (Active Sky's snapshot: ICAO::METAR::TAF
' per line, "*" for none) is plain sample data.
Imports System.Threading

Module WeatherHost
    Private Const Url As String = "http://127.0.0.1:8093/"
    ''' <summary>Reports: "METAR ICAO" or "TAF ICAO" -> text.</summary>
    Private ReadOnly reports As New Dictionary(Of String, String) From {
        {"METAR LEMD", "LEMD 121200Z 33008KT CAVOK 22/05 Q1021 NOSIG"},
        {"METAR EGLL", "EGLL 121150Z 24012G24KT 210V270 6000 1500SW R27L/1200U -SHRA BKN012 OVC030 14/12 Q0998 TEMPO 3000 RA"},
        {"METAR KJFK", "KJFK 121151Z 18005KT 1/2SM FG VV002 09/09 A2992 RMK AO2 TSNO"},
        {"TAF LEMD", "TAF LEMD 121100Z 1212/1312 33008KT CAVOK BECMG 1220/1222 VRB03KT"},
        {"TAF EGLL", "TAF EGLL 121100Z 1212/1318 24012KT 9999 FEW030 TEMPO 1214/1218 7000 SHRA BKN014"}}

    Sub Start(programFolder As String)
        setConfig(programFolder, "ACARS", "SourceMETAR", Url & "metar/{STATION}.TXT")
        setConfig(programFolder, "ACARS", "SourceTAF", Url & "taf/{STATION}.TXT")
        setConfig(programFolder, "ACARS", "SourceATIS", "WEATHER")
        setConfig(programFolder, "ACARS", "WeatherProgramFolder", Path.Combine(Here, "activesky"))
        Dim web As New HttpListener
        web.Prefixes.Add(Url)
        serve(web, AddressOf answer)
    End Sub

    Private Sub answer(c As HttpListenerContext)
        Dim p = c.Request.Url.AbsolutePath.Trim("/"c).Split("/"c), body As String = Nothing
        If p.Length = 2 Then
            SyncLock reports
                reports.TryGetValue(p(0).ToUpper & " " & Path.GetFileNameWithoutExtension(p(1)).ToUpper, body)
            End SyncLock
        End If
        c.Response.StatusCode = If(body Is Nothing, 404, 200)
        Dim b = Text.Encoding.UTF8.GetBytes(If(body Is Nothing, "", Date.UtcNow.ToString("yyyy\/MM\/dd HH:mm") & vbLf & body & vbLf))
        c.Response.OutputStream.Write(b, 0, b.Length)
        c.Response.Close()
    End Sub

    Function command(name As String, arg As String) As String
        Dim w = arg.Split({" "c}, 2, StringSplitOptions.RemoveEmptyEntries)
        SyncLock reports
            Select Case name.ToLower
                Case "metar", "taf"
                    Dim k As String = name.ToUpper & " " & w(0).ToUpper
                    If w.Length > 1 Then reports(k) = w(1) Else reports.Remove(k)
                Case "list"
                    Return String.Join(vbLf, reports.Select(Function(r) r.Key & ": " & r.Value))
                Case Else
                    Return "UNKNOWN COMMAND " & name
            End Select
        End SyncLock
        Return ("WEATHER " & name & " " & arg).TrimEnd
    End Function
End Module
