Option Compare Text
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Net.Sockets
Imports System.Speech.Synthesis
''' <summary>
''' Builds ATIS text through the weather service and answers HTTP requests for it. It can also watch
''' one station and push a datalink uplink whenever that station's ATIS text changes.
''' </summary>
Public Class clsATIS

    Inherits ProSimUtilsCore.ProSimUtilsService

    Private _module As String = "ATIS"

    Public templatePath As String = Application.StartupPath & "/templates/atis/"

    Public currentStation As String = ""
    Public currentATIS As String = ""

    Public Info As _INFO
    Public TEMPLATE As _TEMPLATE

    ''' <summary>
    ''' Status stays FAIL unless load() completes. While it is FAIL, ProcessHTTPRequest answers
    ''' every request with SERVICE ERROR.
    ''' </summary>
    Sub New()
        Try
            'Set status to FAIL until we confirm everything is OK
            Info.status = mdlUtils.STATUS.FAIL

            mySYS.log.addlog("Initializing ATIS module...", clsLog2.Level.INFO, _module)
            load(_module, 60)

            Info.status = mdlUtils.STATUS.OK
            Info.engine = _INFO._engine.IDLE

        Catch ex As Exception
            mySYS.log.addlog("Unable to initialize ATIS Module: " & ex.StackTrace.ToString, clsLog2.Level.FATAL, _module)
            Info.status = mdlUtils.STATUS.FAIL
            Info.engine = _INFO._engine.ERROR
        End Try
    End Sub


    Enum VARS
        MALE
        FEMALE
    End Enum


    Structure _INFO
        Enum _engine
            IDLE
            MONITOR
            [ERROR]
        End Enum

        Public status As mdlUtils.STATUS
        Public message As String
        Public engine As _engine
        ''' <summary>
        ''' Returns one line each for the source, the engine state and, while a station is being
        ''' watched, the station, followed by the free-text message. It reads the station from
        ''' mySYS.ATIS, not from this instance.
        ''' </summary>
        Public Function lblStatus() As String
            Dim res As String = ""

            res &= "SOURCE: " & mySYS.config.getConfig("ACARS.SourceATIS") & vbCrLf
            res &= engine.ToString & vbCrLf

            If Not mySYS.ATIS.currentStation = "" Then
                res &= "STA: " & mySYS.ATIS.currentStation & vbCrLf
            End If

            res &= message

            Return res

        End Function
    End Structure

    ''' <summary>
    ''' Answers a query such as ?command=generate&amp;metar=... or
    ''' ?command=generic&amp;airport=...&amp;mode=synth with plain text. If the command parameter is
    ''' missing, ToLower throws and the catch returns SERVICE ERROR.
    ''' </summary>
    Public Function ProcessHTTPRequest(request As Uri) As String

        Dim result As String
        Dim res As Dictionary(Of String, String)
        Dim res2 As Dictionary(Of String, String)

        Try
            If mySYS.ATIS.Info.status = mdlUtils.STATUS.FAIL Then
                result = "SERVICE ERROR"
                Exit Try
            End If

            Dim command As String = System.Web.HttpUtility.ParseQueryString(request.Query).Get("command")

            Select Case command.ToLower
                Case "generate"

                    'E. Mandatory Parameter
                    res = mdlUtils.validateHTTPRequest(request, New String() {"metar"}, False, True)

                    If CBool(res("result")) Then

                        ' An empty ICAO with a custom METAR means the text comes from the supplied
                        ' METAR rather than from a station lookup.
                        Dim strMetar As String = compose("", res("metar").ToUpper).ToUpper

                        Return strMetar
                    Else
                        Return res("errorMessage")
                    End If

                Case "generic" 'v1

                    res2 = mdlUtils.validateHTTPRequest(request, New String() {"airport", "mode"}, False, True)

                    If CBool(res2("result")) Then

                        Dim strAIRPORT As String = res2("airport").ToUpper
                        Dim strMODE = res2("mode")
                        Dim strATIS As String = compose(strAIRPORT).ToUpper

                        ' Option Compare Text makes these matches case-insensitive. Any other mode
                        ' returns the text without speaking it.
                        Select Case strMODE
                            Case "synth"
                                Voice.SpeakATIS(strATIS)
                            Case "natural"
                                Voice.SpeakATIS(strATIS, VoiceGender.NotSet)
                        End Select


                        Return strATIS
                    Else
                        Return res2("errorMessage")
                    End If


                Case Else
                    Return "INVALID COMMAND"
            End Select

        Catch ex As Exception
            mySYS.log.addlog("Error Processing ATIS request: " & ex.ToString, clsLog2.Level.FATAL, _module)
            result = "SERVICE ERROR"
        End Try

        Return result

    End Function
    Private Function decompose(ByVal s As String) As String
        Try

            Dim tmp As String = ""

            For i As Integer = 0 To s.Length - 1
                tmp &= s.Substring(i, 1) & " "
            Next

            Return tmp

        Catch ex As Exception
            mySYS.log.addlog("Decompose: " & ex.ToString, clsLog2.Level.FATAL, _module)
            Return "ERROR"
        End Try
    End Function

    ''' <summary>
    ''' Never throws. On failure the caller gets the literal text ERROR, and ProcessHTTPRequest
    ''' passes that straight to the client.
    ''' </summary>
    Public Function compose(ByVal ICAO As String, Optional ByVal customMetar As String = Nothing) As String
        Try

            Return mySYS.WeatherService.getATIS(ICAO, customMetar).message

        Catch ex As Exception
            mySYS.log.addlog("compose: Unable to create ATIS for (" & ICAO & ") -> " & ex.ToString, clsLog2.Level.FATAL, _module)
            Return "ERROR"
        End Try
    End Function

    ''' <summary>
    ''' The station is set before start() so the service loop polls the right station. The direct
    ''' ServiceTask call sends the first report without waiting for the loop.
    ''' </summary>
    Public Sub startMonitor(ByVal station As String)
        currentStation = station

        If Not isRunning Then
            start()
        End If


        Info.status = mdlUtils.STATUS.OK
        Info.engine = _INFO._engine.MONITOR

        ServiceTask()

    End Sub

    ''' <summary>
    ''' Before clearing the station, this sends one final one-shot ATIS for it. The same happens
    ''' when autoATIS stops the monitor on an error, but not when a one-shot request stops it.
    ''' </summary>
    Public Sub stopMonitor(Optional ByVal finalReport As Boolean = True)
        If isRunning Then
            [stop]()
        End If

        If finalReport Then singleATIS(currentStation)

        currentStation = ""
        ' Clearing the last text means the next monitor session always sends its first report.
        currentATIS = ""

        Info.engine = _INFO._engine.IDLE
        Info.status = mdlUtils.STATUS.OK
    End Sub

    Public Overrides Sub ServiceTask()

        autoATIS()

    End Sub


    ''' <summary>
    ''' One-shot request that always queues exactly one uplink, carrying either the ATIS or an error
    ''' text. An unrecognised ACARS.SourceATIS value gives SERVICE ERROR.
    ''' </summary>
    Public Sub singleATIS(airport As String)

        Dim rAtis As ProSimUtilsCore.DATIS

        Dim sAtisSource As Object
        Dim msg As New clsMessages.DataLinkMessage
        rAtis = Nothing


        sAtisSource = mySYS.config.getConfig("ACARS.SourceATIS")

        ' Under Option Compare Text, "vatsim" or "Weather" in the config still selects a source.
        Select Case sAtisSource
            Case "VATSIM"
                rAtis = mySYS.VATSIM.getATIS(airport)
                msg.source = clsMessages.DataLinkMessage.messageNetwork.VATSIM

            Case "IVAO"
                rAtis = mySYS.IVAO.multiATIS(airport)
                msg.source = clsMessages.DataLinkMessage.messageNetwork.IVAO

            Case "WEATHER"
                rAtis = mySYS.WeatherService.getATIS(airport)
                msg.source = clsMessages.DataLinkMessage.messageNetwork.DATALINK

            Case Else
                rAtis.result = ProSimUtilsCore.DATIS.ATISResult.ERROR
        End Select

        msg.address = airport
        msg.type = clsMessages.DataLinkMessage.messageType.ATIS

        msg.queue = clsMessages.DataLinkQueues.ATS

        msg.status = clsMessages.DataLinkMessage.MessageStatus.NEW

        Select Case rAtis.result

            Case ProSimUtilsCore.DATIS.ATISResult.OK
                msg.textContent = rAtis.message

            Case ProSimUtilsCore.DATIS.ATISResult.STATION_NOT_FOUND
                msg.textContent = "STATION NOT FOUND"

            Case Else
                msg.textContent = "SERVICE ERROR"

        End Select

        msg.rawContent = msg.toATISmessage
        msg.ProSimMessageID = "A9"
        mySYS.messages.send2Buffer(clsMessages.bufferQueues.UPLINK, msg)


        ' A one-shot request ends any running monitor, without a further uplink.
        If isRunning Then
            stopMonitor(False)
        End If
    End Sub


    ''' <summary>
    ''' Runs on every service tick for currentStation. An OK result is sent only when its text
    ''' differs from the last one sent. STATION_NOT_FOUND or any other failure sends one message and
    ''' stops the monitor.
    ''' </summary>
    Public Sub autoATIS()
        Dim rAtis As ProSimUtilsCore.DATIS
        Dim sAtisSource As Object

        Dim msg As New clsMessages.DataLinkMessage


        rAtis = Nothing

        sAtisSource = mySYS.config.getConfig("ACARS.SourceATIS")

        Select Case sAtisSource
            Case "VATSIM"
                rAtis = mySYS.VATSIM.getATIS(currentStation)
                msg.source = clsMessages.DataLinkMessage.messageNetwork.VATSIM

            Case "IVAO"
                rAtis = mySYS.IVAO.multiATIS(currentStation)
                msg.source = clsMessages.DataLinkMessage.messageNetwork.IVAO

            Case "WEATHER"
                rAtis = mySYS.WeatherService.getATIS(currentStation)
                msg.source = clsMessages.DataLinkMessage.messageNetwork.DATALINK

            Case Else
                rAtis.result = ProSimUtilsCore.DATIS.ATISResult.ERROR
        End Select

        msg.address = currentStation
        msg.type = clsMessages.DataLinkMessage.messageType.ATIS
        msg.status = clsMessages.DataLinkMessage.MessageStatus.NEW

        msg.queue = clsMessages.DataLinkQueues.ATS

        msg.ProSimMessageID = "A9"

        Select Case rAtis.result
            Case ProSimUtilsCore.DATIS.ATISResult.OK
                ' If two ticks return identical text, only the first produces an uplink. A later
                ' change is sent once and then becomes the new reference.
                If Not rAtis.message = currentATIS Then
                    currentATIS = rAtis.message

                    msg.textContent = rAtis.message
                    msg.rawContent = msg.toATISmessage
                    mySYS.messages.send2Buffer(clsMessages.bufferQueues.UPLINK, msg)
                End If

            Case ProSimUtilsCore.DATIS.ATISResult.STATION_NOT_FOUND

                msg.textContent = "STATION NOT FOUND"
                msg.rawContent = msg.toATISmessage
                mySYS.messages.send2Buffer(clsMessages.bufferQueues.UPLINK, msg)

                stopMonitor()


            Case Else

                msg.textContent = "SERVICE ERROR"

                msg.rawContent = msg.toATISmessage
                mySYS.messages.send2Buffer(clsMessages.bufferQueues.UPLINK, msg)

                stopMonitor()

        End Select

    End Sub


    ''' <summary>
    ''' The constructor creates ARRIVAL and DEPARTURE only. TERMINAL, ENROUTE and type keep their
    ''' default values.
    ''' </summary>
    Public Structure _TEMPLATE
        Public name As String
        Public type As String
        Public TERMINAL As _section
        Public ARRIVAL As _section
        Public DEPARTURE As _section
        Public ENROUTE As _section

        Public Sub New(ICAO As String)
            name = ICAO
            ARRIVAL = New _section
            DEPARTURE = New _section
        End Sub

        Public Structure _section
            Public format As String
            Public remarks As String
            Public rate As Integer
        End Structure
    End Structure

End Class
