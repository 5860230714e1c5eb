Imports System.Web

''' <summary>
''' Gate monitor: the gate display of the current flight. Its status follows the gate events
''' raised by clsProsim (both entry doors closed) and the ACARS OOOI cycle (OUT, OFF).
''' </summary>
Public Class clsGateMonitor

    Private Const moduleName As String = "GATEMONITOR"

    Public Enum gateEvents
        DOORSCLOSED
        OUT
        OFF
    End Enum

    Public Class clsStatus
        Public Shared ReadOnly Instance As New clsStatus
        Friend text As String = ""

        ''' <summary>
        ''' Sets the displayed status from a gate event, stamped with the local time.
        ''' </summary>
        Public Sub fromEvent(gateEvent As gateEvents)
            text = {"GATE CLOSED", "DEPARTED", "AIRBORNE"}(gateEvent) & " " & Now.ToString("HH:mm")
            mySYS.log.addlog("Gate status: " & text, clsLog2.Level.DEBUG, moduleName)
        End Sub
    End Class

    ''' <summary>
    ''' /gatemonitor: flight, destination, STD and status, refreshed every 10 seconds. With "status"
    ''' (sent by /gatemonitor/control.html) it sets the status instead when GateMonitor.Mode is MANUAL.
    ''' </summary>
    Public Shared Function ProcessHTTPRequest(request As Uri) As clsWebServer.httpResponse
        Dim response As New clsWebServer.httpResponse With {.ContentType = ""}
        Try
            Dim status As String = HttpUtility.ParseQueryString(request.Query).Get("status")
            If status IsNot Nothing Then
                If mySYS.config.getConfig("GateMonitor.Mode") <> "MANUAL" Then
                    response.ResponseString = "GATE MONITOR NOT IN MANUAL MODE"
                Else
                    clsStatus.Instance.text = status.ToUpper
                    response.ResponseString = "STATUS " & HttpUtility.HtmlEncode(clsStatus.Instance.text)
                End If
                Return response
            End If
            With mySYS.ACARS.currentFlight
                response.ResponseString = String.Format("<html><head><meta http-equiv=""refresh"" content=""10""><title>Gate monitor</title></head><body style=""font-family: sans-serif;""><h1>{0}</h1><h2>{1}</h2><p>STD {2}</p><h2>{3}</h2></body></html>",
                    HttpUtility.HtmlEncode(.FlightNumber), HttpUtility.HtmlEncode(.Destination), HttpUtility.HtmlEncode(.STD), HttpUtility.HtmlEncode(clsStatus.Instance.text))
            End With
        Catch ex As Exception
            handleException(ex, moduleName, "ProcessHTTPRequest")
            response.ResponseString = ex.Message
        End Try
        Return response
    End Function

End Class
