Imports System.Web

''' <summary>
''' In-flight entertainment: the cabin screen showing the flight and the passenger signs, which
''' clsProsim passes in whenever the seat-belt or no-smoking sign changes.
''' </summary>
Public Class clsIFE

    Private Const moduleName As String = "IFE"
    Private Shared _seatBelt, _noSmoking As Boolean

    Public Shared Sub setSigns(seatBelt As Boolean, noSmoking As Boolean)
        _seatBelt = seatBelt
        _noSmoking = noSmoking
        mySYS.log.addlog(String.Format("Signs: seat belt {0}, no smoking {1}", seatBelt, noSmoking), clsLog2.Level.DEBUG, moduleName)
    End Sub

    ''' <summary>
    ''' /ife: flight, route and sign states, refreshed every 5 seconds.
    ''' </summary>
    Public Shared Function ProcessHTTPRequest(request As Uri) As clsWebServer.httpResponse
        Dim response As New clsWebServer.httpResponse With {.ContentType = ""}
        Try
            With mySYS.ACARS.currentFlight
                response.ResponseString = String.Format("<html><head><meta http-equiv=""refresh"" content=""5""><title>IFE</title></head><body style=""font-family: sans-serif;""><h1>{0}</h1><h2>{1} - {2}</h2><p>FASTEN SEAT BELT: {3}</p><p>NO SMOKING: {4}</p></body></html>",
                    HttpUtility.HtmlEncode(.FlightNumber), HttpUtility.HtmlEncode(.Origin), HttpUtility.HtmlEncode(.Destination), If(_seatBelt, "ON", "OFF"), If(_noSmoking, "ON", "OFF"))
            End With
        Catch ex As Exception
            handleException(ex, moduleName, "ProcessHTTPRequest")
            response.ResponseString = ex.Message
        End Try
        Return response
    End Function

End Class
