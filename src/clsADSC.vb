Option Compare Text
Imports FSUIPC
Imports System.Threading
Imports System
Imports System.Timers
Imports VB = Microsoft.VisualBasic
Imports System.Collections.Generic
Imports System.Net.Sockets
Imports clsMySystemTables
Imports System.Windows.Forms

''' <summary>
''' Implements the A320 ADSC. 
''' </summary>
''' <remarks>This class provides ADS-C functionality</remarks>
Public Class clsADSC

    Dim myID As String = "ADS-C"
    Dim _currADSCMessage As String = ""
    ' The station whose REQUEST PERIODIC is served; Nothing (the company code) until one arrives.
    Dim _requester As String

    Structure _INFO
        Dim status As Integer
        Dim enabled As Boolean
        Dim interval As Integer
        Dim message As String
        Function lblStatus() As String
            Dim ret As String = ""
            ret &= If(enabled, "ENABLED", "DISABLED") & vbCrLf
            ret &= "Interval: " & CStr(interval) & vbCrLf
            ret &= message
            Return ret
        End Function
    End Structure
    Public Info As _INFO

    <ThreadStatic()> Public WithEvents reportTimer As New System.Windows.Forms.Timer
    Private WithEvents serviceTimer As Timers.Timer ' service timer

    Sub New()
        mySYS.log.addlog("Loading ADS-C Module...", clsLog2.Level.INFO, myID)

    End Sub

    Public Sub start()
        mySYS.log.addlog("Starting ADS-C Service...", clsLog2.Level.INFO, myID)

        ' A new timer is created on every call, and WithEvents rewires the Elapsed handler to it.
        ' Elapsed fires every 1000 ms on a thread-pool thread.
        serviceTimer = New Timers.Timer

        ' set callback timer
        serviceTimer.Interval = 1000
        serviceTimer.Start()

    End Sub

    ''' <summary>
    ''' Stop system timer
    ''' </summary>
    Public Sub [stop]()

        ' start must have run first; before that serviceTimer is Nothing and this throws.
        serviceTimer.Stop()

    End Sub

    Public Enum ADSCSource
        SELF
        HOPPIE
    End Enum

    ''' <summary>
    ''' Processes an ADS-C request. Sends the reply back to the HoppieSource
    ''' </summary>
    ''' <param name="request">The received request</param>
    ''' <param name="source">The request source module</param>
    Public Function processRequest(request As String, Optional source As ADSCSource = clsADSC.ADSCSource.HOPPIE) As Boolean

        ' Both known sources only return True, and nothing is sent from here. Before start, the
        ' Enabled check throws and the catch returns False.
        Try

            'see if the ADSC service is running
            If Not serviceTimer.Enabled Then
                mySYS.log.addlog(String.Format("ADSC Service not running!", source), clsLog2.Level.WARN, myID)
                Return False
            End If

            Select Case source

                Case clsADSC.ADSCSource.SELF
                    '--request came from same aircraft
                    Return True

                Case clsADSC.ADSCSource.HOPPIE
                    Return True

                Case Else
                    mySYS.log.addlog(String.Format("Unknown ADSC source: {0}", source), clsLog2.Level.ERROR, myID)
                    Return False

            End Select


        Catch ex As Exception
            mySYS.log.addlog(String.Format("Unable to process request ({0}->{1}): " & ex.ToString, request, source), clsLog2.Level.FATAL, myID)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' The query is key=value pairs joined by "&amp;", and a later duplicate key overrides an
    ''' earlier one. A pair without "=" throws and returns "Cannot process request.". Status 0 means
    ''' the simulator is ready, 1 paused or slewing, 2 not found.
    ''' </summary>
    Function processHTTPRequest(_query As String) As String

        Try

            Select Case mySYS.fs.Info.status

                Case FSUIPC.simStatusType.CONNECTED

                    Dim pairs As New List(Of KeyValuePair(Of String, String))
                    For Each s In _query.Split("&"c)
                        pairs.Add(New KeyValuePair(Of String, String)(s.Split("="c)(0), s.Split("="c)(1)))
                    Next

                    Dim command As String = ""
                    Dim value As String = ""
                    For Each p In pairs
                        Select Case p.Key
                            Case "command"
                                command = p.Value
                            Case "value"
                                value = p.Value
                        End Select
                    Next

                    Select Case command
                        Case "enable"
                            mySYS.log.addlog("Enabling ADSC...", clsLog2.Level.INFO, myID)
                            If enableADSC() Then
                                ' The interval is in ms and "/" divides as Double, so 600000 gives
                                ' "ENABLED 600 SEC" and 90500 would give "90.5".
                                Return "ENABLED " & reportTimer.Interval / 1000 & " SEC"
                            Else
                                Return "ERROR"
                            End If

                        Case "disable"
                            mySYS.log.addlog("Disabling ADSC...", clsLog2.Level.INFO, myID)
                            If disableADSC() Then
                                Return "DISABLED"
                            Else
                                Return "ERROR"
                            End If

                        Case "status"
                            Dim r As String = ""
                            ' The trailing space in "ENABLED " separates the seconds appended
                            ' below; "DISABLED" stands alone.
                            r &= If(reportTimer.Enabled, "ENABLED ", "DISABLED")
                            If reportTimer.Enabled Then
                                r &= reportTimer.Interval / 1000 & " SEC"
                            End If
                            Return r

                        Case Else
                            Dim des As String = "Invalid ADSC commmand: " & command
                            mySYS.log.addlog(des, clsLog2.Level.WARN, myID)
                            Return des
                    End Select

                Case FSUIPC.simStatusType.NOT_READY
                    mySYS.log.addlog("Could not process request, FS in pause or slew ... : " & _query, clsLog2.Level.ERROR, myID)
                    ' The spaces inside these replies are part of the returned text, so keep them
                    ' unchanged.
                    Return "FS      IN PAUSE"

                Case FSUIPC.simStatusType.NOT_RUNNING
                    mySYS.log.addlog("Could not process request, FS not found... : " & _query, clsLog2.Level.ERROR, myID)
                    Return "FS NOT  RUNNING"

                Case Else
                    mySYS.log.addlog("UNKNOWN ERROR: " & _query, clsLog2.Level.ERROR, myID)
                    Return "UNKNOWN ERROR"

            End Select

        Catch ex As Exception

            Dim des = "Cannot process request."
            handleException(ex, myID, "processHTTRequest: " & des)
            Return des

        End Try


    End Function

    ''' <summary>
    ''' Returns the ADSC interval in milliseconds
    ''' </summary>
    Private Function ADSCInterval() As Integer

        Try


            Dim ret As Integer
            Dim multiplier As Integer = 1000
            Dim elem As String = ""

            ' Takes the last space-separated token, up to the first "}", as seconds: "... 300}"
            ' gives 300, which becomes 300000 ms. An empty or non-numeric token falls back to 600
            ' s; this happens when enabling over HTTP with no stored message.
            elem = _currADSCMessage.Split(" "c)(_currADSCMessage.Split(" "c).Count - 1).Split("}")(0)
            If Integer.TryParse(elem, ret) Then
                ret = CInt(elem) * multiplier
            Else
                ret = 600 * multiplier
            End If
            mySYS.log.addlog("Setting ADSC Timer interval: " & ret / multiplier & " Seconds", clsLog2.Level.DEBUG, myID)

            Info.interval = CInt(ret / multiplier)

            Return ret
        Catch ex As Exception
            handleException(ex, myID, "ADSCInterval: Cannot set timer interval.")
            ' Nothing converts to 0 here, so a failure yields a zero interval.
            Return Nothing
        End Try

    End Function
    Public Function enableADSC() As Boolean

        ' The interval must be set before enabling, because the timer starts counting on Enabled =
        ' True.
        reportTimer.Interval = ADSCInterval()
        reportTimer.Enabled = True
        ' reportTimer keeps the state only (a Windows Forms timer ticks only on a thread with a message
        ' loop); the service timer sends the reports every interval.
        start()
        serviceTimer.Interval = reportTimer.Interval

        Try

            If reportTimer.Enabled Then
                mySYS.log.addlog("ADS-C Timer enabled: " & reportTimer.Interval.ToString, clsLog2.Level.DEBUG, myID)
                Info.enabled = True
                ' Sends the first report at once instead of waiting a full interval.
                sendADSC()
                Return True
            Else
                mySYS.log.addlog("Error enabling ADSC Timer.", clsLog2.Level.ERROR, myID)
                Return False
            End If
        Catch ex As Exception
            handleException(ex, myID, "enableADSC: Error enabling ADS-C")
            Return False
        End Try

    End Function
    Public Function disableADSC() As Boolean
        Try

            If reportTimer.Enabled Then
                reportTimer.Enabled = False
                [stop]()
            End If

            If Not reportTimer.Enabled Then
                mySYS.log.addlog("ADS-C Timer disabled", clsLog2.Level.DEBUG, myID)
                Me.Info.enabled = False
                Return True
            Else
                mySYS.log.addlog("Error disabling ADSC Timer.", clsLog2.Level.ERROR, myID)
                Info.message = "ERROR DISABLING ADSC"
                Return False
            End If
        Catch ex As Exception
            handleException(ex, myID, "disableADSC: Error disabling ADS-C")
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Processes an A320 ADS-C message type REQUEST
    ''' </summary>
    ''' <param name="m">The ADSC request message, sender first: "LECM_CTR ads-c {REQUEST PERIODIC 300"</param>
    Public Function processADSCMessage(m As String) As Boolean

        Try

            ' Stored only for ADSCInterval to read during enableADSC, then cleared. Contains is
            ' case-sensitive regardless of Option Compare Text. A message holding both phrases
            ' enables and then disables.
            _currADSCMessage = m

            If m.Contains("REQUEST PERIODIC") Then
                _requester = m.Split(" "c)(0)
                enableADSC()
            End If

            If m.Contains("REQUEST CANCEL") Then
                disableADSC()
            End If

            _currADSCMessage = ""

            Return True

        Catch ex As Exception
            handleException(ex, myID, "processADSCMessage: Error processing ADS-C message")
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Sends the ADS-C report
    ''' </summary>
    Public Sub sendADSC()

        Try

            '--check status
            If mySYS.fs.Info.status = FSUIPC.simStatusType.CONNECTED Then

                ' No report is sent on the ground; only Info.message changes.
                If mySYS.fs.Airdata.onGround Then
                    mySYS.log.addlog("Unable to send ADSC message. Aircraft on ground. ", clsLog2.Level.VERB, myID)
                    Info.message = "AIRCRAFT ON GROUND"
                    Exit Sub
                End If

                Dim adsc As String = ""
                mySYS.log.addlog("Creating ADSC message", clsLog2.Level.DEBUG, myID)
                ' DDHHMM in UTC, with each part two digits: day 5 at 09:07 gives "050907".
                Dim utcNow As Date = Now.ToUniversalTime
                Dim zTime As String = utcNow.Day.ToString("#00") & utcNow.Hour.ToString("#00") & utcNow.Minute.ToString("#00")

                adsc &= "REPORT "
                ' Identification is compared case-insensitively, and any value other than FLIGHTID
                ' sends the tail number.
                adsc &= If(mySYS.config.getConfig("HOPPIE.Identification") = "FLIGHTID", mySYS.FMS.leg.FlightNumber, mySYS.FMS.TailNumber)
                adsc &= " " & zTime
                ' Commas become dots so that a comma decimal separator does not break the report.
                ' Left truncates, so "-33.94612" becomes "-33.946" and a longitude of "151.17722"
                ' becomes "151.1772".
                adsc &= " " & Left(mySYS.fs.Airdata.lat.Replace(",", "."), 7)
                adsc &= " " & Left(mySYS.fs.Airdata.lon.Replace(",", "."), 8)
                adsc &= " " & CStr(mySYS.fs.Airdata.altitude)
                adsc &= " " & CStr(mySYS.fs.Airdata.tHdg)
                adsc &= " " & CStr(mySYS.fs.Airdata.gs)
                adsc &= " " & mySYS.fs.Environment.windDir & "/" & mySYS.fs.Environment.windSpeed
                adsc &= " " & mySYS.fs.Environment.oat
                adsc &= " LVL"

                mySYS.log.addlog("ADSC message created: " & adsc, clsLog2.Level.DEBUG, myID)

                '--send message back
                If Not mySYS.hoppie.hSendMessage("ads-c", adsc, _requester) Then
                    mySYS.log.addlog("Error sending message back to Hoppie module", clsLog2.Level.ERROR, myID)
                    Exit Sub
                End If

            Else

                mySYS.log.addlog("Unable to create ADSC message: Fs not ready.", clsLog2.Level.ERROR, myID)
                Info.message = "FS NOT READY"

            End If

        Catch ex As Exception
            handleException(ex, myID, "Unable to send ADS-C message")
        End Try

    End Sub
    Public Sub dispose()

        If serviceTimer IsNot Nothing Then serviceTimer.Dispose()
        reportTimer.Dispose()
        MyBase.Finalize()

    End Sub
    Private Sub serviceTimer_Elapsed() Handles serviceTimer.Elapsed

        ' Each Elapsed tick starts a new background thread, which does not keep the process alive.
        Dim worker As New Thread(AddressOf serviceThread)
        worker.IsBackground = True
        worker.Start()

    End Sub
    Private Sub serviceThread()
        sendADSC()
    End Sub

End Class
