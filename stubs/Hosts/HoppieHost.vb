' Stand-in for Hoppie's ACARS server (HOPPIE.Address), the store-and-forward HTTP service the program's Hoppie module
' talks to, on 127.0.0.1:8091: every request must carry one of the logon codes it holds and a callsign (from);
' telex, cpdlc, ads-c, position, posreq and progress messages are kept for the receiving callsign (to) and handed over
' when that callsign polls ("ok {FROM TYPE {PACKET}} ..."); ping answers "ok", with ALL-CALLSIGNS the callsigns seen
' ("ok {A B}"); datareq and inforeq are answered from its data ("ok {TO datareq HEX}", "ok {TO info {TEXT}}").
' Each message kept is printed: "HOPPIE <from> <to> <type> <packet>".
' Start points the program's config at it (address, the first logon code, company code PSU) and, for a run, enables
' the Hoppie and CPDLC modules with CPDLC over Hoppie.
' Tester commands (standard input):
'   hoppie send <from> <to> <type> [packet]   another station sends a message ("hoppie send LECM_CTR EC-PSU cpdlc /data2/1/1/NE/LOGON ACCEPTED")
'   hoppie data <packet>|<text>               the answer to a datareq or inforeq with that packet ("hoppie data metar LEMD|LEMD 141030Z CAVOK")
Imports System.Threading
Imports System.Web

Module HoppieHost
    Private ReadOnly logons As String() = {"H6PSU7Q2", "H6ATC9K4"}
    ''' <summary>Messages waiting for each callsign, as the poll answer writes them.</summary>
    Private ReadOnly inbox As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly seen As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly data As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Sub Start(programFolder As String)
        For Each s In {"General|HOPPIEEnabled|True", "General|CPDLCEnabled|True", "CPDLC|Source|HOPPIE", "HOPPIE|Logon|" & logons(0),
                       "HOPPIE|CompanyCode|PSU", "HOPPIE|Address|http://127.0.0.1:8091/acars/system/connect.html"}
            Dim p = s.Split("|"c)
            setConfig(programFolder, p(0), p(1), p(2))
        Next
        Dim web As New HttpListener
        web.Prefixes.Add("http://127.0.0.1:8091/")
        serve(web, AddressOf answer)
    End Sub

    Private Sub answer(c As HttpListenerContext)
        Dim q = HttpUtility.ParseQueryString(c.Request.Url.Query), reply As String
        Try
            reply = request(q("logon"), q("from"), q("to"), q("type"), If(q("packet"), ""))
        Catch ex As Exception
            reply = "error {" & ex.Message & "}"
        End Try
        Dim b = Text.Encoding.UTF8.GetBytes(reply)
        Try
            c.Response.ContentLength64 = b.Length ' not chunked: Mono's client fails on some chunked replies
            c.Response.OutputStream.Write(b, 0, b.Length)
            c.Response.Close()
        Catch ex As Exception ' the caller went away
        End Try
    End Sub

    Private Function request(logon As String, from As String, [to] As String, type As String, packet As String) As String
        If Not logons.Contains(logon) Then Return "error {illegal logon code}"
        If String.IsNullOrEmpty(from) Then Return "error {illegal callsign}"
        SyncLock inbox
            seen.Add(from)
            Select Case type
                Case "poll"
                    Dim waiting As List(Of String) = Nothing
                    inbox.TryGetValue(from, waiting)
                    inbox.Remove(from)
                    Return If(waiting Is Nothing, "ok", "ok " & String.Join(" ", waiting))
                Case "ping"
                    Return If(packet = "ALL-CALLSIGNS", "ok {" & String.Join(" ", seen) & "}", "ok")
                Case "datareq", "inforeq"
                    If Not data.ContainsKey(packet) Then Return "error {no data for " & packet & "}"
                    Return "ok {" & [to] & If(type = "datareq", " datareq " & String.Concat(data(packet).Select(Function(ch) AscW(ch).ToString("X2"))), " info {" & data(packet) & "}") & "}"
                Case "telex", "cpdlc", "ads-c", "position", "posreq", "progress"
                    keep(from, [to], type, packet)
                    Return "ok"
            End Select
        End SyncLock
        Return "error {illegal type " & type & "}"
    End Function

    Private Sub keep(from As String, [to] As String, type As String, packet As String)
        Console.WriteLine(String.Join(" ", "HOPPIE", from, [to], type, packet))
        If Not inbox.ContainsKey([to]) Then inbox([to]) = New List(Of String)
        inbox([to]).Add("{" & from & " " & type & " {" & packet & "}}")
    End Sub

    Function command(name As String, arg As String) As String
        SyncLock inbox
            Select Case name.ToLower
                Case "send"
                    Dim p = arg.Split({" "c}, 4)
                    seen.Add(p(0))
                    keep(p(0), p(1), p(2), If(p.Length > 3, p(3), ""))
                    Return "OK"
                Case "data"
                    Dim p = arg.Split({"|"c}, 2)
                    data(p(0)) = p(1)
                    Return "OK"
            End Select
        End SyncLock
        Return "UNKNOWN HOPPIE COMMAND " & name
    End Function
End Module
