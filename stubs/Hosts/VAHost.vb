' Stand-in for the virtual airline's web service (VA.GetMyServicePath, VA.GetFlightPath) on 127.0.0.1:8094. It keeps a
' list of flights per pilot and answers in the VA_FLIGHTS XML the program's clsVirtualAirline parses:
'   /va/service?pilot=ID                  the pilot's next flight (the first of the list)
'   /va/flight?flightno=F&from=A&to=B     the flight F (with or without the airline code) from A to B
'   <VA_FLIGHTS><Result>True|False</Result>[<Flight><Airline/><FlightNumber/><From/><To/><Route/></Flight>]</VA_FLIGHTS>
' Start points the program's config at it (VA.PilotID PSU001 and both paths) and at the PFPX sample data folder pfpx/
' (the flight planner's schedules.txt and FuelPolicy\*.policy, as PFPX.DataFolder), and, for a run, enables the PFPX and
' virtual-airline modules (General.PFPXEnabled, General.VAEnabled).
' Tester command (standard input):
'   va add <pilot> <airline> <number> <from> <to> [route]   the pilot gets a flight ("va add PSU001 PSU 789 LEMD LEPA")
Imports System.Threading
Imports System.Web

Module VAHost
    ''' <summary>Flights per pilot: {airline, number, from, to, route}.</summary>
    Private ReadOnly flights As New Dictionary(Of String, List(Of String()))(StringComparer.OrdinalIgnoreCase) From {
        {"PSU001", New List(Of String()) From {New String() {"PSU", "456", "EGLL", "LFPG", "DVR"}}}}

    Sub Start(programFolder As String)
        For Each s In {"General|PFPXEnabled|True", "General|VAEnabled|True", "PFPX|DataFolder|" & Path.Combine(Here, "pfpx"), "VA|PilotID|PSU001",
                       "VA|GetMyServicePath|http://127.0.0.1:8094/va/service?pilot={pilotid}",
                       "VA|GetFlightPath|http://127.0.0.1:8094/va/flight?flightno={flightno}&from={departure}&to={arrival}"}
            Dim p = s.Split("|"c)
            setConfig(programFolder, p(0), p(1), p(2))
        Next
        Dim web As New HttpListener
        web.Prefixes.Add("http://127.0.0.1:8094/")
        serve(web, AddressOf answer)
    End Sub

    Private Sub answer(c As HttpListenerContext)
        Dim q = HttpUtility.ParseQueryString(c.Request.Url.Query), f As String() = Nothing
        SyncLock flights
            If c.Request.Url.AbsolutePath = "/va/service" AndAlso flights.ContainsKey(If(q("pilot"), "")) Then
                f = flights(q("pilot")).FirstOrDefault
            ElseIf c.Request.Url.AbsolutePath = "/va/flight" Then
                f = flights.Values.SelectMany(Function(l) l).FirstOrDefault(Function(v) {v(1), v(0) & v(1)}.Contains(q("flightno"), StringComparer.OrdinalIgnoreCase) AndAlso
                                                                               v(2) = q("from") AndAlso v(3) = q("to"))
            End If
        End SyncLock
        Dim x As New XElement("VA_FLIGHTS", New XElement("Result", (f IsNot Nothing).ToString),
                              If(f Is Nothing, Nothing, New XElement("Flight", New XElement("Airline", f(0)), New XElement("FlightNumber", f(1)),
                                                                     New XElement("From", f(2)), New XElement("To", f(3)), New XElement("Route", f(4)))))
        Dim b = Text.Encoding.UTF8.GetBytes(x.ToString)
        Try
            c.Response.ContentType = "text/xml"
            c.Response.OutputStream.Write(b, 0, b.Length)
            c.Response.Close()
        Catch ex As Exception ' the caller went away
        End Try
    End Sub

    ''' <summary>add PILOT AIRLINE NUMBER FROM TO [ROUTE]: the pilot gets a flight (after the ones it has).</summary>
    Function command(name As String, arg As String) As String
        If name.ToLower <> "add" Then Return "UNKNOWN COMMAND " & name
        Dim p = arg.Split({" "c}, 6, StringSplitOptions.RemoveEmptyEntries)
        If p.Length < 5 Then Return "USAGE va add <pilot> <airline> <number> <from> <to> [route]"
        SyncLock flights
            If Not flights.ContainsKey(p(0)) Then flights(p(0)) = New List(Of String())
            flights(p(0)).Add({p(1), p(2), p(3).ToUpper, p(4).ToUpper, If(p.Length > 5, p(5), "")})
        End SyncLock
        Return "OK"
    End Function
End Module
