Option Compare Text

Imports System.IO

Public Class clsLandPerformance
    ''' <summary>
    ''' This is shared, so the last constructed instance sets the unit for every instance and for
    ''' _LResult parsing.
    ''' </summary>
    Private Shared isKG As Boolean
    Public myAircraft As clsTOPCAT.aircraft
    Private Const conMod As String = "TOPCAT.LANDING"
    Private templateFolder As String = Application.StartupPath & "\templates\"
    Private myLInfo As clsTOPCAT.LInfo
    Private _result As String
    Private LResult As _LResult


    Public ReadOnly Property RawResult
        Get
            Return _result
        End Get
    End Property
    Public ReadOnly Property TplResult
        Get
            Return landTpl(_result)
        End Get
    End Property

    Public Sub New(ByVal LInfo As clsTOPCAT.LInfo)
        myLInfo = LInfo
        myAircraft = mySYS.TOPCAT.myAircraft
        isKG = mySYS.config.getConfig("TOPCAT.WeightUnits") = "KG"
    End Sub

    Public Function landTpl(ByVal data As String) As String
        Try
            If Not LResult.OK Then
                Return LResult.errorMessage
            End If
            Dim tplPath As String = templateFolder & "topcat.land.txt"
            Dim tplData As String = File.ReadAllText(tplPath)
            mySYS.log.addlog("Applying template: " & tplPath, clsLog2.Level.INFO, conMod)
            Dim curDate As String = getDateString()
            Dim curTime As String = formatTimestamp(Now, True)
            tplData = tplData.Replace("{REG}", myAircraft.registration)
            tplData = tplData.Replace("{AIRCRAFT}", myAircraft.shortName & " " & myAircraft.engines)
            tplData = tplData.Replace("{FLTNO}", mySYS.FMS.leg.FlightNumber)
            tplData = tplData.Replace("{DATE}", curDate)
            tplData = tplData.Replace("{TIME}", curTime)
            tplData = tplData.Replace("{WDDIR}", myLInfo.winddir)
            tplData = tplData.Replace("{WDSPEED}", myLInfo.windspeed)
            tplData = tplData.Replace("{TEMP}", myLInfo.temperature)
            tplData = tplData.Replace("{PRESSURE}", myLInfo.pressure)

            ' A negative crosswind is printed as its magnitude marked left, and zero or positive
            ' is marked right.
            If LResult.XW < 0 Then
                tplData = tplData.Replace("{XW}", (LResult.XW * -1) & "KT XW(L)")
            Else
                tplData = tplData.Replace("{XW}", LResult.XW & "KT XW(R)")
            End If

            ' A negative headwind component is a tailwind. For example, -7 prints "7KT TW".
            If LResult.HW < 0 Then
                tplData = tplData.Replace("{HW}", (LResult.HW * -1) & "KT TW")
            Else
                tplData = tplData.Replace("{HW}", LResult.HW & "KT HW")
            End If

            tplData = tplData.Replace("{ICAO}", myLInfo.airport)
            tplData = tplData.Replace("{RWY}", myLInfo.runway)
            tplData = tplData.Replace("{RWYCOND}", myLInfo.runwaycond)
            tplData = tplData.Replace("{ANTIICE}", myLInfo.antiice)
            tplData = tplData.Replace("{AIRCOND}", myLInfo.aircond)
            tplData = tplData.Replace("{FLAPS}", myLInfo.flaps)

            tplData = tplData.Replace("{BRKMODE}", myLInfo.brakingmode)
            tplData = tplData.Replace("{LDGMODE}", myLInfo.landingmode)

            tplData = tplData.Replace("{GOAROUND}", LResult.GoAround)
            tplData = tplData.Replace("{GALIMIT}", LResult.GALimit)
            tplData = tplData.Replace("{VREF}", LResult.VREF)
            tplData = tplData.Replace("{VAPP}", LResult.VAPP)
            tplData = tplData.Replace("{LIMITLW}", LResult.limitLW)

            ' shortbegin is converted to metres before {RWYAVL} subtracts it, so this step must
            ' stay above that line. The entered feet are kept for the next report or calculation.
            Dim shortBegin As Integer = Math.Round(feet2meters(mdlUtils.convert2local(myLInfo.shortbegin)))

            If shortBegin > 0 Then
                Dim shrtTXT As String = ""
                shrtTXT &= "TEMPO RWY SHORTENING" & vbCrLf
                shrtTXT &= shortBegin & " M" & vbCrLf
                shrtTXT &= "************************"
                tplData = tplData.Replace("{RWYSHORT}", shrtTXT)
            Else
                ' The placeholder is removed together with its line break so no blank line
                ' remains. It stays in the output if the template has no CRLF after it.
                tplData = tplData.Replace("{RWYSHORT}" & vbCrLf, "")
            End If

            ' The available length is the landing distance minus the shortening. For example, 2800
            ' m minus 400 m gives 2600.
            tplData = tplData.Replace("{RWYAVL}", LResult.distAvailable - shortBegin)
            tplData = tplData.Replace("{RWYREQ}", LResult.distREQ)
            tplData = tplData.Replace("{RWYACT}", LResult.distACT)
            tplData = tplData.Replace("{MARGIN}", LResult.distMargin)
            ' MLW is held in kg. It is rounded first, then converted to pounds when the configured
            ' unit is not KG.
            Dim rMlw As String = Math.Round(CInt(mdlUtils.convert2local(myAircraft.weights.MLW.kg)))
            rMlw = CStr(If(isKG, rMlw, Math.Round(kg2lb(rMlw))))
            tplData = tplData.Replace("{MLW}", rMlw)
            tplData = tplData.Replace("{LW}", myLInfo.LW)
            tplData = tplData.Replace("{WU}", mySYS.config.getConfig("TOPCAT.WeightUnits"))
            Return tplData
        Catch ex As Exception
            HandleException(ex, conMod, "landTpl")
            Return "ERROR"
        End Try
    End Function

    'Parses the stored raw reply into LResult, which landTpl renders
    Public Sub process()
        LResult = New _LResult(_result, myLInfo)
    End Sub

    Public Sub calculate()
        Dim modeTXT As String = ""
        Dim modeWIND As String = ""
        Dim modeWEIGHT As String = ""
        Dim modeAIRPORT As String = ""
        Dim modeREGISTRATION As String = ""
        Dim modeSHORTBEGIN As String = ""
        Try
            Dim wUnit As String = mySYS.config.getConfig("TOPCAT.WeightUnits")
            mySYS.log.addlog("Calculating Landing performance...", clsLog2.Level.VERB, conMod)
            ' The airport's runway list must be loaded before GetRunwayID can resolve the runway.
            ' A negative ID means the runway was not found.
            If mySYS.TOPCAT.GetRunwayList(myLInfo.airport) = "OK" Then
                Dim trwID As Integer
                trwID = mySYS.TOPCAT.GetRunwayID(myLInfo.runway)
                If trwID >= 0 Then ' runway ID
                    ' Options are sent as their positions in the aircraft's LandingData lists, not
                    ' as text. A value that is not in the list gives -1.
                    Dim tflaps As String = Array.IndexOf(myAircraft.LandingData.Flaps, myLInfo.flaps)
                    Dim taircond As String = Array.IndexOf(myAircraft.LandingData.Aircond, myLInfo.aircond)
                    Dim tantiice As String = Array.IndexOf(myAircraft.LandingData.AntiIce, myLInfo.antiice)
                    Dim tcontam As String = Array.IndexOf(myAircraft.LandingData.RunwayCond, myLInfo.runwaycond)
                    Dim tldgmode As String = Array.IndexOf(myAircraft.LandingData.LandingMode, myLInfo.landingmode)
                    Dim tbrkmode As String = Array.IndexOf(myAircraft.LandingData.BrakingMode, myLInfo.brakingmode)
                    modeAIRPORT = "/LANDING AIRPORT=" & myLInfo.airport & " RUNWAY=" & trwID & " AIRCRAFT=" & myAircraft.ID
                    modeWIND = " WINDDIR=" & myLInfo.winddir & " WINDSPEED=" & myLInfo.windspeed & " TEMP=" & myLInfo.temperature & " PRESSURE=" & myLInfo.pressure
                    ' Weights always go to the service in kg, and the entered LW is converted from
                    ' pounds when needed.
                    modeWEIGHT = " LDW=" & If(isKG, myLInfo.LW, lb2kg(myLInfo.LW)) & " MAXLDW=" & myAircraft.weights.MLW.kg
                    modeTXT = " FLAPS=" & tflaps & " AIRCOND=" & taircond & " ANTIICE=" & tantiice & " CONTAMIN=" & tcontam & " LDGMODE=" & tldgmode
                    modeREGISTRATION = " REGISTRATION=" & myAircraft.registration & " WU=" & wUnit & " DU=M"
                    ' shortbegin goes out as entered, because landTpl converts it to metres only
                    ' later.
                    modeSHORTBEGIN = "SHORTBEGIN=" & myLInfo.shortbegin
                    Dim cmd As String = ""
                    cmd &= modeAIRPORT & " "
                    cmd &= modeWIND & " "
                    cmd &= modeWEIGHT & " "
                    cmd &= modeTXT & " "
                    cmd &= modeREGISTRATION & " "
                    cmd &= modeSHORTBEGIN
                    ' The reply is kept raw here and parsed by _LResult.
                    _result = mySYS.TOPCAT.connect(cmd, True)
                Else
                    mySYS.log.addlog("Runway " & myLInfo.runway & " NOT found", clsLog2.Level.ERROR, conMod)
                    _result = "ERROR: INVALID INTERSECTION (" & myLInfo.runway & ")"
                End If
            Else
                mySYS.log.addlog("AIRPORT NOT FOUND: " & myLInfo.airport, clsLog2.Level.ERROR, conMod)
                _result = "ERROR: INVALID AIRPORT (" & myLInfo.airport & ")"
            End If
        Catch ex As Exception
            HandleException(ex, conMod, "CALCULATE")
            _result = "ERROR: UNKNOWN"
        End Try

    End Sub

    Public Structure _LResult
        Public OK As Boolean
        Public VAPP As Integer
        Public VREF As Integer
        Public GoAround As String
        Public GALimit As String
        Public limitLW As Integer
        Public flaps As String
        Public distACT As Integer
        Public distREQ As Integer
        Public distMargin As Integer
        Public distAvailable As Integer
        Public errorMessage As String
        Public XW As Integer
        Public HW As Integer
        Private bMode As String

        ''' <summary>
        ''' A reply starting with OK is parsed. For one starting with ERROR, its second CR-separated
        ''' line becomes the message, or the line itself when it is the only one.
        ''' </summary>
        Public Sub New(ByVal result As String, ByVal _LInfo As clsTOPCAT.LInfo)
            Try
                If result.StartsWith("OK") Then
                    OK = True
                    bMode = _LInfo.brakingmode
                    parseResult(result, _LInfo)
                Else
                    OK = False
                    If result.StartsWith("ERROR") Then
                        errorMessage = If(result.Split(vbCr).ElementAtOrDefault(1), result).Trim(vbLf)
                    Else
                        errorMessage = "UNKNOWN ERROR"
                    End If

                End If
            Catch ex As Exception
                HandleException(ex, conMod, "LandResult:new")
                Me.OK = False
                errorMessage = "UNKNOWN ERROR: " & ex.Message
            End Try

        End Sub

        Private Sub parseResult(ByVal result As String, ByVal LInfo As clsTOPCAT.LInfo)
            Try
                mySYS.log.addlog("Parsing results... ", clsLog2.Level.DEBUG, conMod)
                Dim vResult() As String = result.Split(vbCr)
                GoAround = vResult(6).Trim(vbTab, vbCr, vbLf)
                Dim perfLine As String = vResult(5) ' vapp
                flaps = vResult(4).Split(vbTab)(0).Trim(vbTab, vbCr, vbLf)
                mySYS.log.addlog("Flaps: " & flaps, clsLog2.Level.DEBUG, conMod)
                GALimit = perfLine.Split(vbTab)(2)
                mySYS.log.addlog("GALimit: " & GALimit, clsLog2.Level.DEBUG, conMod)
                Dim strLimitLW As String = perfLine.Split(vbTab)(1)
                mySYS.log.addlog("LimitLW(IN): " & strLimitLW, clsLog2.Level.DEBUG, conMod)
                limitLW = Math.Round(mdlUtils.convert2local(strLimitLW))
                limitLW = If(isKG, limitLW, kg2lb(limitLW))
                mySYS.log.addlog("LimitLW(OUT): " & limitLW, clsLog2.Level.DEBUG, conMod)
                Dim strVREF As String = perfLine.Split(vbTab)(3)
                VREF = strVREF
                mySYS.log.addlog("VREF: " & strVREF, clsLog2.Level.DEBUG, conMod)
                Dim strVAPP As String = perfLine.Split(vbTab)(4)
                VAPP = strVAPP
                mySYS.log.addlog("VAPP: " & strVAPP, clsLog2.Level.DEBUG, conMod)

                mySYS.log.addlog("Selected braking mode: " & bMode, clsLog2.Level.DEBUG, conMod)

                ' Each row holds the mode, then the actual, required and margin distances. The
                ' mode match ignores case under Option Compare Text. If no row matches, the
                ' distances stay 0, and if several match, the last one wins.
                For i As Integer = 7 To vResult.Length - 1
                    vResult(i) = vResult(i).Trim(vbTab, vbLf, vbCr)
                    If vResult(i).Split(vbTab)(0) = bMode Then
                        mySYS.log.addlog("-->> " & vResult(i), clsLog2.Level.DEBUG, conMod)
                        Me.distACT = Math.Round(feet2meters(CInt(mdlUtils.convert2local(vResult(i).Split(vbTab)(1)))))
                        mySYS.log.addlog("Actual Distance required: " & distACT, clsLog2.Level.DEBUG, conMod)
                        Me.distREQ = Math.Round(feet2meters(CInt(mdlUtils.convert2local(vResult(i).Split(vbTab)(2)))))
                        mySYS.log.addlog("Distance Required: " & distREQ, clsLog2.Level.DEBUG, conMod)
                        Me.distMargin = Math.Round(feet2meters(CInt(mdlUtils.convert2local(vResult(i).Split(vbTab)(3)))))
                        mySYS.log.addlog("Margin: " & distMargin, clsLog2.Level.DEBUG, conMod)
                    End If
                Next
                Dim runwayReply As String = mySYS.TOPCAT.connect("/RUNWAYLIST AIRPORT=" & LInfo.airport, False)
                If runwayReply.StartsWith("OK") Then
                    Dim runwayLines As String() = runwayReply.Split(vbCr)
                    For i As Integer = 3 To runwayLines.Length - 1
                        If runwayLines(i).Split(vbTab)(2) = LInfo.runway Then
                            Me.distAvailable = Math.Round(feet2meters(CInt(mdlUtils.convert2local(runwayLines(i).Split(vbTab)(3)))))
                            mySYS.log.addlog("LDA: " & distAvailable, clsLog2.Level.DEBUG, conMod)
                            Dim rwheading As Integer
                            rwheading = mdlUtils.convert2local(runwayLines(i).Split(vbTab)(7))
                            mySYS.log.addlog("RWY Direction: " & rwheading, clsLog2.Level.DEBUG, conMod)
                            mySYS.log.addlog("Wind Direction: " & LInfo.winddir, clsLog2.Level.DEBUG, conMod)
                            mySYS.log.addlog("Wind Speed: " & LInfo.windspeed, clsLog2.Level.DEBUG, conMod)

                            ' Variable wind, given as VRB, is treated as direction 0 for the wind
                            ' components.
                            Me.XW = Math.Round(CalcXW(rwheading, If(LInfo.winddir = "VRB", 0, LInfo.winddir), LInfo.windspeed))
                            mySYS.log.addlog("XW: " & XW, clsLog2.Level.DEBUG, conMod)
                            Me.HW = Math.Round(CalcHW(rwheading, If(LInfo.winddir = "VRB", 0, LInfo.winddir), LInfo.windspeed))
                            mySYS.log.addlog("HW: " & HW, clsLog2.Level.DEBUG, conMod)
                            ' Only the first matching runway row is used. Without a match, the
                            ' closing line break has too few fields and the result is an error.
                            Exit For
                        End If
                    Next
                End If
                mySYS.log.addlog("Results parsed ", clsLog2.Level.DEBUG, conMod)
            Catch ex As Exception
                HandleException(ex, conMod, "LandResult:parseResult")
                OK = False
                errorMessage = "UNKNOWN ERROR: " & ex.Message
            End Try
        End Sub

    End Structure
End Class
