Option Compare Text
Imports ProSimSDK
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Linq

''' <summary>
''' Builds a takeoff request from toInfo and the current aircraft, keeps the raw reply, and fills
''' the report template from parsedResult.
''' </summary>
Public Class clsTakeOffPerformance

    Public myAircraft As clsTOPCAT.aircraft
    Dim templatesFolder As String = Application.StartupPath & "\templates\"
    Dim toInfo As clsTOPCAT.TOInfo
    Dim myRawResult As String
    Dim parsedResult As _TOresult
    ''' <summary>
    ''' Shared by all instances, and every constructor overwrites it from config, so the most
    ''' recently built instance decides the units for all.
    ''' </summary>
    Shared weightsInKG As Boolean

    Shared mySource As String = "TOPCAT.TAKEOFF"

    Public ReadOnly Property RawResult As Object
        Get
            Return myRawResult
        End Get
    End Property
    Public ReadOnly Property TplResult As Object
        Get
            ' Reads the template file again and re-renders on every read of this property.
            Return takeOffTpl(myRawResult)
        End Get
    End Property


    Sub New(ByVal toInfo As clsTOPCAT.TOInfo)

        Me.toInfo = toInfo
        Me.myAircraft = mySYS.TOPCAT.myAircraft
        ' Option Compare Text makes this comparison case-insensitive, so "kg" also counts; any
        ' other value means pounds.
        weightsInKG = mySYS.config.getConfig("TOPCAT.WeightUnits") = "KG"

    End Sub
    'Structure to store result data
    Structure _TOresult
        Public OK As Boolean
        Public V1a, V1b, V2, VR As Integer
        Public EngOut As String
        Public TOLimit As String
        Public limitTOW As Integer
        Public thrust As String
        Public flaps As String
        Public margin As Integer
        Public n1 As String
        Public errorMessage As String
        Public XW As Integer
        Public HW As Integer

        'Parsing results to _TOresult instance
        Sub New(result As String, _toInfo As clsTOPCAT.TOInfo)
            Try
                If result.StartsWith("OK") Then
                    OK = True
                    parseResult(result, _toInfo)
                Else
                    OK = False
                    If result.StartsWith("ERROR") Then
                        ' TOPCAT's message is its second line; the program's own errors are one line.
                        errorMessage = If(result.Split(vbCr).ElementAtOrDefault(1), result).Trim(vbLf)
                    Else
                        errorMessage = "UNKNOWN ERROR"
                    End If
                End If

            Catch ex As Exception
                Call handleException(ex, mySource, "TOResult:new")
                OK = False
                errorMessage = "UNKNOWN ERROR: " & ex.Message
            End Try
        End Sub
        Private Sub parseResult(ByVal data As String, _toInfo As clsTOPCAT.TOInfo)
            ' A failure part way through makes the result an error, so the fields it left at their
            ' defaults are not shown.
            Try
                Dim result() As String
                Dim runwayList() As String
                Dim perfResult As String
                Dim speeds() As String
                Dim runwayReply As String
                Dim rwyDir As Integer

                mySYS.log.addlog("Parsing results... ", clsLog2.Level.INFO, mySource)
                result = data.Split(vbNewLine)
                'Engine out
                EngOut = result(5).Trim(vbTab, vbCr, vbLf)
                mySYS.log.addlog("Engout: " & EngOut, clsLog2.Level.DEBUG, mySource)
                'Flaps
                flaps = result(4).Split(vbTab)(0).Trim(vbTab, vbCr, vbLf)
                mySYS.log.addlog("Flaps: " & flaps, clsLog2.Level.DEBUG, mySource)
                'TOLimit
                perfResult = result(6)
                TOLimit = perfResult.Split(vbTab)(3)
                mySYS.log.addlog("TOLimit: " & TOLimit, clsLog2.Level.DEBUG, mySource)
                'Thrust
                thrust = perfResult.Split(vbTab)(0).Trim(vbTab, vbCr, vbLf)
                mySYS.log.addlog("Thrust: " & thrust, clsLog2.Level.DEBUG, mySource)
                'Max margin
                mySYS.log.addlog("Margin(IN): " & perfResult.Split(vbTab)(8), clsLog2.Level.DEBUG, mySource)
                margin = Math.Round(feet2meters(CInt(convert2local(perfResult.Split(vbTab)(8)))))
                mySYS.log.addlog("Margin(OUT): " & margin, clsLog2.Level.DEBUG, mySource)
                'Limit TOW
                mySYS.log.addlog("LimitTOW(IN): " & perfResult.Split(vbTab)(2), clsLog2.Level.DEBUG, mySource)
                limitTOW = Math.Round(CInt(convert2local(perfResult.Split(vbTab)(2))))
                ' Converted with kg2lb only when weights are not shown in KG.
                limitTOW = If(weightsInKG, limitTOW, kg2lb(limitTOW))
                mySYS.log.addlog("LimitTOW(OUT): " & limitTOW, clsLog2.Level.DEBUG, mySource)
                'N1
                n1 = perfResult.Split(vbTab)(9)
                mySYS.log.addlog("N1: " & n1, clsLog2.Level.DEBUG, mySource)
                'V Speeds
                speeds = perfResult.Split(vbTab)
                ' Implicit string-to-Integer conversion; a non-numeric field throws.
                V1a = speeds(4)
                V1b = speeds(5)
                mySYS.log.addlog("V1: " & V1a & "-" & V1b, clsLog2.Level.DEBUG, mySource)
                VR = speeds(6)
                mySYS.log.addlog("Vr: " & VR, clsLog2.Level.DEBUG, mySource)
                V2 = speeds(7)
                mySYS.log.addlog("V2: " & V2, clsLog2.Level.DEBUG, mySource)
                'rwy directions
                runwayReply = mySYS.TOPCAT.connect("/RUNWAYLIST AIRPORT=" & _toInfo.airport, False)
                If runwayReply.StartsWith("OK") Then
                    runwayList = runwayReply.Split(vbNewLine)
                    ' Rows from index 3 on are runway records: column 2 is matched against the
                    ' runway name, and column 7 is the heading.
                    For i = 3 To runwayList.Length - 1
                        If runwayList(i).Split(vbTab)(2) = _toInfo.runway Then
                            rwyDir = convert2local(runwayList(i).Split(vbTab)(7))
                            mySYS.log.addlog("RWY Direction: " & rwyDir, clsLog2.Level.DEBUG, mySource)
                            mySYS.log.addlog("Wind Direction: " & _toInfo.winddir, clsLog2.Level.DEBUG, mySource)
                            mySYS.log.addlog("Wind Speed: " & _toInfo.windspeed, clsLog2.Level.DEBUG, mySource)
                            '#### This is not calibrated to match perf data, but ok... ###
                            XW = Math.Round(CalcXW(rwyDir, If(_toInfo.winddir = "VRB", 0, _toInfo.winddir), _toInfo.windspeed))
                            mySYS.log.addlog("XW: " & XW, clsLog2.Level.DEBUG, mySource)
                            HW = Math.Round(CalcHW(rwyDir, If(_toInfo.winddir = "VRB", 0, _toInfo.winddir), _toInfo.windspeed))
                            mySYS.log.addlog("HW: " & HW, clsLog2.Level.DEBUG, mySource)
                            Exit For
                        End If
                    Next
                End If
                mySYS.log.addlog("Parse completed!", clsLog2.Level.DEBUG, mySource)
            Catch Ex As Exception
                Call handleException(Ex, mySource, "TOresult:parseResult")
                OK = False
                errorMessage = "UNKNOWN ERROR: " & Ex.Message
            End Try
        End Sub
    End Structure
    Public Function takeOffTpl(ByVal data As String) As String
        Try
            Dim myTpl As String
            Dim tplFile As String
            Dim DEPDT As String
            Dim DEPTIME As String
            'Check if we have a valid result
            If parsedResult.OK = False Then Return parsedResult.errorMessage
            tplFile = templatesFolder & "topcat.to.txt"
            ' A missing template file throws and the function returns "ERROR".
            myTpl = File.ReadAllText(tplFile)
            mySYS.log.addlog("Applying template: " & tplFile, clsLog2.Level.INFO, mySource)

            DEPDT = getDateString()
            DEPTIME = formatTimestamp(Now, True)
            'Completamos el template
            myTpl = myTpl.Replace("{REG}", myAircraft.registration)
            myTpl = myTpl.Replace("{AIRCRAFT}", myAircraft.shortName & " " & myAircraft.engines)
            myTpl = myTpl.Replace("{FLTNO}", mySYS.FMS.leg.FlightNumber)
            myTpl = myTpl.Replace("{TOW}", toInfo.TOW)
            myTpl = myTpl.Replace("{DATE}", DEPDT)
            myTpl = myTpl.Replace("{TIME}", DEPTIME)
            myTpl = myTpl.Replace("{WDDIR}", toInfo.winddir)
            myTpl = myTpl.Replace("{WDSPEED}", toInfo.windspeed)
            myTpl = myTpl.Replace("{TEMP}", toInfo.temperature)
            myTpl = myTpl.Replace("{PRESSURE}", toInfo.pressure)
            myTpl = myTpl.Replace("{ICAO}", toInfo.airport)
            myTpl = myTpl.Replace("{RWY}", toInfo.runway)

            myTpl = myTpl.Replace("{RWYCOND}", toInfo.runwaycond)
            myTpl = myTpl.Replace("{ANTIICE}", toInfo.antiice)
            myTpl = myTpl.Replace("{AIRCOND}", toInfo.aircond)
            myTpl = myTpl.Replace("{FLAPS}", parsedResult.flaps)
            myTpl = myTpl.Replace("{THRUST}", parsedResult.thrust)
            myTpl = myTpl.Replace("{ENGOUT}", parsedResult.EngOut)
            'Reemplazamos los v-speeds
            If parsedResult.V1a = parsedResult.V1b Then
                myTpl = myTpl.Replace("{V1}", parsedResult.V1a)
            Else
                myTpl = myTpl.Replace("{V1}", parsedResult.V1a & "-" & parsedResult.V1b)
            End If
            myTpl = myTpl.Replace("{VR}", parsedResult.VR)
            myTpl = myTpl.Replace("{V2}", parsedResult.V2)
            'XW / HW
            If parsedResult.XW < 0 Then
                myTpl = myTpl.Replace("{XW}", (parsedResult.XW * -1) & "KT XW(L)")
            Else
                myTpl = myTpl.Replace("{XW}", parsedResult.XW & "KT XW(R)")
            End If
            ' Negative headwind is a tailwind: -3 becomes "3KT TW".
            If parsedResult.HW < 0 Then
                myTpl = myTpl.Replace("{HW}", (parsedResult.HW * -1) & "KT TW")
            Else
                myTpl = myTpl.Replace("{HW}", parsedResult.HW & "KT HW")
            End If


            'shorten runway
            ' In metres for the report only; toInfo keeps the entered feet.
            Dim shortBegin As Integer = Math.Round(feet2meters(convert2local(toInfo.shortbegin)))
            Dim shortEnd As Integer = Math.Round(feet2meters(convert2local(toInfo.shortend)))
            If shortBegin > 0 Or shortEnd > 0 Then
                Dim shortStr As String = ""
                shortStr &= "************************" & vbNewLine
                shortStr &= "TEMPO RWY SHORTENING" & vbNewLine
                If shortBegin > 0 Then
                    shortStr &= (shortBegin & " M FROM RWY HEAD" & vbNewLine)
                End If
                If shortEnd > 0 Then
                    shortStr &= (shortEnd & " M FROM RWY END" & vbNewLine)
                End If
                shortStr &= ("************************")

                myTpl = myTpl.Replace("{RWYSHORT}", shortStr)
            Else
                ' The line break goes with the placeholder so no blank line is left in the report.
                myTpl = myTpl.Replace("{RWYSHORT}" & vbNewLine, "")
            End If

            myTpl = myTpl.Replace("{LIMITTOW}", parsedResult.limitTOW)
            myTpl = myTpl.Replace("{TOLIMIT}", parsedResult.TOLimit)
            myTpl = myTpl.Replace("{MARGIN}", parsedResult.margin)
            myTpl = myTpl.Replace("{N1}", parsedResult.n1)
            myTpl = myTpl.Replace("{WU}", mySYS.config.getConfig("TOPCAT.WeightUnits"))
            Return myTpl
        Catch ex As Exception
            Call handleException(ex, mySource, "takeOffTpl")
            Return "ERROR"
        End Try
    End Function

    'Parses the stored raw reply into parsedResult, which takeOffTpl renders
    Public Sub process()
        parsedResult = New _TOresult(myRawResult, toInfo)
    End Sub

    'Requests a takeoff calculation and stores the rawResult !!
    Public Sub calculate()
        Dim req1 As String = ""
        Dim req2 As String = ""
        Dim req3 As String = ""
        Dim REQ As String = ""
        Dim REQTO As String = ""
        Dim REQSTATUS As String = ""
        Dim flaps As String
        Dim thrust As String
        Dim aircond As String
        Dim antiice As String
        Dim contamin As String
        Dim REQSHORT As String = ""

        Dim wu As String
        Dim rwyID As Integer = 0
        Try
            wu = mySYS.config.getConfig("TOPCAT.WeightUnits")
            mySYS.log.addlog("Calculating TakeOff performance...", clsLog2.Level.INFO, mySource)
            mySYS.log.addlog("Getting runway information for " & toInfo.airport, clsLog2.Level.DEBUG, mySource)
            'Get the runway info
            If mySYS.TOPCAT.GetRunwayList(toInfo.airport) = "OK" Then
                rwyID = mySYS.TOPCAT.GetRunwayID(toInfo.runway)
                If rwyID >= 0 Then
                    mySYS.log.addlog("Runway " & toInfo.runway & " found", clsLog2.Level.DEBUG, mySource)
                    'Requesting TOPCAT calculation
                    flaps = Array.IndexOf(myAircraft.TakeOffData.Flaps, toInfo.flaps)
                    aircond = Array.IndexOf(myAircraft.TakeOffData.Aircond, toInfo.aircond)
                    antiice = Array.IndexOf(myAircraft.TakeOffData.AntiIce, toInfo.antiice)
                    contamin = Array.IndexOf(myAircraft.TakeOffData.RunwayCond, toInfo.runwaycond)
                    thrust = Array.IndexOf(myAircraft.TakeOffData.Thrust, toInfo.thrust)

                    req1 = "/TAKEOFF AIRPORT=" & toInfo.airport & " RUNWAY=" & rwyID & " AIRCRAFT=" & myAircraft.ID
                    req2 = " WINDDIR=" & toInfo.winddir & " WINDSPEED=" & toInfo.windspeed & " TEMP=" & toInfo.temperature & " PRESSURE=" & toInfo.pressure
                    ' TOW is sent in kg, converted when the configured unit is not KG; MAXTOW is
                    ' always the kg figure.
                    req3 = "TOW=" & If(weightsInKG, toInfo.TOW, Math.Abs(lb2kg(toInfo.TOW))) & " MAXTOW=" & myAircraft.weights.MTOW.kg
                    REQTO = "FLAPS=" & flaps & " THRUST=" & thrust & " AIRCOND=" & aircond & " ANTIICE=" & antiice & " CONTAMIN=" & contamin
                    REQSTATUS = "REGISTRATION=" & myAircraft.registration & " WU=" & wu & " DU=M"

                    ' The shortening values are sent unconverted.
                    REQSHORT = "SHORTBEGIN=" & toInfo.shortbegin & " SHORTEND=" & toInfo.shortend

                    ' The parts are joined with single spaces; req3 has no leading space of its
                    ' own.
                    REQ &= req1 & " "
                    REQ &= req2 & " "
                    REQ &= req3 & " "
                    REQ &= REQTO & " "
                    REQ &= REQSTATUS & " "
                    REQ &= REQSHORT

                    ' Every path leaves myRawResult set, either to the reply or to a text starting
                    ' with "ERROR".
                    myRawResult = mySYS.TOPCAT.connect(REQ, True)
                Else
                    mySYS.log.addlog("Runway " & toInfo.runway & " NOT found", clsLog2.Level.ERROR, mySource)
                    myRawResult = "ERROR: INVALID INTERSECTION (" & toInfo.runway & ")"
                End If
            Else
                mySYS.log.addlog("AIRPORT NOT FOUND: " & toInfo.airport, clsLog2.Level.ERROR, mySource)
                myRawResult = "ERROR: INVALID AIRPORT (" & toInfo.airport & ")"
            End If
        Catch ex As Exception
            Call handleException(ex, mySource, "GetTAKEOFF")
            myRawResult = "ERROR: UNKNOWN"
        End Try
    End Sub

End Class
