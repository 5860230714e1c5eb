Option Compare Text

Imports System.Web

''' <summary>
''' Airport monitor: the flight board of an airport (query key "icao", by default the current
''' flight's origin), listing the current flight when it departs from or arrives at it.
''' </summary>
Public Class clsAirportMonitor

    Private Const moduleName As String = "AIRPORTMONITOR"

    Public Shared Function load(request As Uri) As String
        Try
            Dim f As clsACARS.clsACARSFlight = mySYS.ACARS.currentFlight
            Dim icao As String = If(HttpUtility.ParseQueryString(request.Query).Get("icao"), f.Origin)
            Dim row As String = ""
            If icao <> "" And (icao = f.Origin Or icao = f.Destination) Then
                row = "<tr><td>" & String.Join("</td><td>", {f.FlightNumber, f.Origin, f.Destination, f.STD, mySYS.ACARS.VARS._ETA, clsGateMonitor.clsStatus.Instance.text}.Select(Function(v) HttpUtility.HtmlEncode(v))) & "</td></tr>"
            End If
            Return String.Format("<html><head><meta http-equiv=""refresh"" content=""30""><title>Airport monitor</title></head><body style=""font-family: sans-serif;""><h1>{0}</h1><table border=""1""><tr><th>FLIGHT</th><th>FROM</th><th>TO</th><th>STD</th><th>ETA</th><th>STATUS</th></tr>{1}</table></body></html>",
                HttpUtility.HtmlEncode(icao), row)
        Catch ex As Exception
            handleException(ex, moduleName, "load")
            Return ex.Message
        End Try
    End Function

End Class
