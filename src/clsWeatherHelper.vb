Option Compare Text

Public Class clsWeatherHelper
    Private Const name As String = "WEATHERHELPER"
    Private _metar As String = ""

    ''' <summary>
    ''' These numbers are stored in the record's icon as plain integers, so changing them changes
    ''' what display pages receive. Only UNKNOWN_OR_ERROR and CAVOK are produced here.
    ''' </summary>
    Private Enum ICON_TYPE
        UNKNOWN_OR_ERROR = 0
        CAVOK = 1
        CLEAR_SKY = 10

        CLOUDY_MANY_CLOUDS_OR_COVERED_SKY_WITH_COULD = 11
        CLOUDY_SOME_CLOUDS_WITHOUT_CLOUD = 12

        RAINY = 13

        THUNDERSTORM = 20
    End Enum


    Public Sub New(ByVal metarString As String)
        Me._metar = metarString
    End Sub

    ''' <summary>
    ''' Parses the stored report into a main record and, when a trend marker appears, a trend
    ''' record. Each word is tested against every pattern in turn with no early exit, so one word
    ''' can set more than one field.
    ''' </summary>
    Public Function process() As Dictionary(Of String, ProSimUtilsCore.METAR)
        Try
            Dim metar As New ProSimUtilsCore.METAR()
            Dim metar_trend As New ProSimUtilsCore.METAR()
            Dim Dict As New Dictionary(Of String, ProSimUtilsCore.METAR)
            Dim pattern As String = ""
            Dim match As System.Text.RegularExpressions.Match = Nothing
            Dim afterTrend As Boolean = False

            'setup
            metar.clouds = New ArrayList()
            metar_trend.clouds = New ArrayList()
            metar.presentWeather = New ArrayList()
            metar_trend.presentWeather = New ArrayList()
            metar.recentWeather = New ArrayList()
            ' Recent-weather and RVR lists are created only on the main record; the loop never
            ' stores those items on the trend record.
            metar.RVR = New ArrayList()

            ' Line breaks become spaces so the report splits into words. Repeated spaces yield
            ' empty words, and those match no pattern.
            _metar = Trim(_metar).Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbNewLine, " ")

            For Each word As String In _metar.Split(" "c)
                'METAR STATION
                If IsNothing(metar.station) Or metar.station = "" Then
                    pattern = "^[A-Z]{4}$"
                    match = Text.RegularExpressions.Regex.Match(word, pattern)
                    If match.Success And Not match.Value = "AUTO" Then
                        metar.station = match.Groups(0).Value
                    End If
                End If

                ' Only the main record's time is tested. Once the main timestamp is set, later
                ' time groups are ignored, so a trend time is stored only if no time group came
                ' before the trend marker.
                If IsNothing(metar.timeStamp.time) Or metar.timeStamp.time = "" Then
                    'METAR TIMESTAMP
                    pattern = "^([0-9]{2})([0-9]{4})Z$"
                    match = Text.RegularExpressions.Regex.Match(word, pattern)
                    If match.Success Then
                        If afterTrend Then
                            metar_trend.timeStamp.day = match.Groups(1).Value
                            metar_trend.timeStamp.time = match.Groups(2).Value
                        Else
                            metar.timeStamp.day = match.Groups(1).Value
                            metar.timeStamp.time = match.Groups(2).Value
                        End If
                    End If
                End If

                'METAR TREND IDENTIFIER
                If word = "TEMPO" Or word = "BECMG" Then
                    If word = "TEMPO" Then
                        metar.TEMPO = True
                    Else
                        metar.BECMG = True
                    End If
                    afterTrend = True
                Else

                    'METAR WIND
                    pattern = "^(\d{3}|VRB)(\d{2,3})(G(\d{2,3}))?(KT|MPS|KMH)$"
                    match = Text.RegularExpressions.Regex.Match(word, pattern)
                    If match.Success Then
                        If afterTrend Then
                            metar_trend.wind.direction = match.Groups(1).Value
                            metar_trend.wind.intensity = match.Groups(2).Value
                            metar_trend.wind.gust = match.Groups(4).Value
                            metar_trend.wind.unit = match.Groups(5).Value
                        Else
                            metar.wind.direction = match.Groups(1).Value
                            metar.wind.intensity = match.Groups(2).Value
                            metar.wind.gust = match.Groups(4).Value
                            metar.wind.unit = match.Groups(5).Value
                        End If
                    End If

                    'METAR WIND VARIABLE
                    pattern = "^(\d{3})V(\d{3})$"
                    match = Text.RegularExpressions.Regex.Match(word, pattern)
                    If match.Success Then
                        If afterTrend Then
                            metar_trend.wind.variable.start = match.Groups(1).Value
                            metar_trend.wind.variable.end = match.Groups(2).Value
                        Else
                            metar.wind.variable.start = match.Groups(1).Value
                            metar.wind.variable.end = match.Groups(2).Value
                        End If
                    End If


                    'VISIBILITY C.D
                    ' A directional minimum ("1500SW") after the prevailing visibility is not kept.
                    pattern = "^(\d{4})((N|S)?(E|W)?)$"
                    match = Text.RegularExpressions.Regex.Match(word, pattern)
                    If match.Success AndAlso (match.Groups(2).Value = "" OrElse If(afterTrend, metar_trend, metar).visibility.Distance = "") Then
                        If afterTrend Then
                            metar_trend.visibility.Distance = match.Groups(1).Value
                            metar_trend.visibility.Direction = match.Groups(2).Value
                        Else
                            metar.visibility.Distance = match.Groups(1).Value
                            metar.visibility.Direction = match.Groups(2).Value
                        End If
                    End If

                    'VISIBILITY CAVOK
                    If word = "CAVOK" And Not afterTrend Then
                        metar.visibility.CAVOK = True
                    End If

                    'VISIBILITY STATUTE MILE
                    pattern = "^(\d+)SM$"
                    match = Text.RegularExpressions.Regex.Match(word, pattern)
                    If match.Success Then
                        If afterTrend Then
                            metar_trend.visibility.Distance = match.Groups(1).Value
                            metar_trend.visibility.StatuteMiles = True
                        Else
                            metar.visibility.Distance = match.Groups(1).Value
                            metar.visibility.StatuteMiles = True
                        End If
                    End If

                    'CLOUDS
                    pattern = "^(FEW|SCT|BKN|OVC)(\d{3})(CB|TCU)?$"
                    match = Text.RegularExpressions.Regex.Match(word, pattern)
                    If match.Success Then
                        Dim new_cloud As New ProSimUtilsCore.METAR._cloud

                        If afterTrend Then
                            With new_cloud
                                .base = match.Groups(2).Value
                                .type = match.Groups(1).Value
                                .isCB = (match.Groups(3).Value = "CB")
                                .isTCU = (match.Groups(3).Value = "TCU")
                            End With
                            metar_trend.clouds.Add(new_cloud)
                        Else
                            With new_cloud
                                .base = match.Groups(2).Value
                                .type = match.Groups(1).Value
                                .isCB = (match.Groups(3).Value = "CB")
                                .isTCU = (match.Groups(3).Value = "TCU")
                            End With
                            metar.clouds.Add(new_cloud)
                        End If
                    End If


                    'SKY CLEAR
                    If word = "SKC" Then
                        metar.SKC = True
                    End If

                    'PRESENT WEATHER SPECIALS
                    If word = "NSW" Then
                        metar.NSW = True
                    End If

                    If word = "NSC" Then
                        metar.NSC = True
                    End If

                    If word = "NCD" Then
                        metar.NCD = True
                    End If


                    'RVR
                    'TE S_M01000P1500N
                    'TE R_16_LDG/090V120+
                    pattern = "^R(\d{2})(R|L|C)?\/((M|P)?(\d{3,4})V(M|P)?(\d{3,4})|(M|P)?(\d{3,4}))(FT)?(\/?(D|U|N))?$"
                    ' Anchored at both ends, so a word gives at most one match and the loop below
                    ' runs once. Groups: 1 runway number, 2 side, 4/5 and 6/7 the prefix and value
                    ' of a variable minimum and maximum, 8/9 a single value, 10 FT, 12 trend
                    ' letter. "R24L/P1500U" gives runway 24, LEFT, single value 1500 with moreThan
                    ' set, and trend UPWARD.
                    Dim matches As System.Text.RegularExpressions.MatchCollection = Text.RegularExpressions.Regex.Matches(word, pattern)
                    Dim rvr As New ProSimUtilsCore.METAR._RVR

                    If matches.Count > 0 Then
                        For Each m As System.Text.RegularExpressions.Match In matches
                            'RunwayIDs
                            rvr.runway.id = m.Groups(1).Value
                            'RunwayDesignator
                            If m.Groups(2).Success Then
                                Select Case m.Groups(2).Value
                                    Case "L"
                                        rvr.runway.designator = ProSimUtilsCore.METAR._RVR._runway._designator.LEFT
                                    Case "R"
                                        rvr.runway.designator = ProSimUtilsCore.METAR._RVR._runway._designator.RIGHT
                                    Case "C"
                                        rvr.runway.designator = ProSimUtilsCore.METAR._RVR._runway._designator.CENTER
                                    Case Else
                                        rvr.runway.designator = ProSimUtilsCore.METAR._RVR._runway._designator.NONE
                                End Select
                            Else
                                rvr.runway.designator = ProSimUtilsCore.METAR._RVR._runway._designator.NONE
                            End If

                            If m.Groups(9).Success Then
                                rvr.singleRVR.Value = m.Groups(9).Value
                                If m.Groups(8).Success Then
                                    Select Case m.Groups(8).Value
                                        Case "M"
                                            rvr.singleRVR.lessThan = True
                                        Case "P"
                                            rvr.singleRVR.moreThan = True
                                    End Select
                                End If
                            Else
                                'VariableRVR
                                rvr.variableRVR.minValue = m.Groups(5).Value
                                If m.Groups(4).Success Then
                                    rvr.variableRVR.lessThan = True
                                End If
                                rvr.variableRVR.maxValue = m.Groups(7).Value
                                If m.Groups(6).Success Then
                                    rvr.variableRVR.moreThan = True
                                End If
                            End If

                            ' Trend
                            If m.Groups(12).Success Then
                                Select Case m.Groups(12).Value
                                    Case "U"
                                        rvr.trend = ProSimUtilsCore.METAR._RVR._trend.UPWARD
                                    Case "D"
                                        rvr.trend = ProSimUtilsCore.METAR._RVR._trend.DOWNWARD
                                    Case "N"
                                        rvr.trend = ProSimUtilsCore.METAR._RVR._trend.NO_CHANGE
                                End Select
                            Else
                                rvr.trend = ProSimUtilsCore.METAR._RVR._trend.NONE
                            End If

                            ' feet
                            If m.Groups(10).Success Then
                                rvr.isFeet = True
                            End If
                        Next
                    End If
                    If matches.Count > 0 Then
                        ' RVR entries always go to the main record, even when they follow TEMPO or
                        ' BECMG.
                        metar.RVR.Add(rvr)
                    End If


                    'VERTICAL VISIBILITY
                    pattern = "^VV(\d{3})$"
                    match = Text.RegularExpressions.Regex.Match(word, pattern)
                    If match.Success Then
                        metar.VV = match.Groups(1).Value
                    End If

                    'PRESENT WEATHER PRESENT
                    pattern = "(\-|\+)?(VC)?(MI|BC|PR|DR|BL|SH|TS|FZ)?((DZ|RA|SN|SG|IC|PL|GR|GS|UP)|(BR|FG|FU|VA|DU|SA|HZ)|(PO|SQ|FC|SS|DS))"
                    ' The pattern is not anchored and Matches is used, so each phenomenon inside
                    ' one word becomes its own entry. "-SHRASN" gives two entries: LIGHT with
                    ' descriptor SH and precipitation RA, then MODERATE with SN. Words starting
                    ' with RE are left to the recent-weather block, and so are words not made of weather groups
                    ' alone (station codes such as SBGR, remarks such as TSNO) and the station word itself
                    ' (VAPO).
                    Dim matchesWeather As System.Text.RegularExpressions.MatchCollection = Text.RegularExpressions.Regex.Matches(word, pattern)

                    If matchesWeather.Count > 0 And Not word.StartsWith("RE") And Text.RegularExpressions.Regex.IsMatch(word, "^(" & pattern & ")+$") And Not word = metar.station Then
                        For Each m As System.Text.RegularExpressions.Match In matchesWeather
                            Dim attributes As New ProSimUtilsCore.METAR._weather
                            attributes.precipitation = New ArrayList

                            'If Group 1-Intensity.
                            Select Case m.Groups(1).Value
                                Case "+"
                                    attributes.intensity = ProSimUtilsCore.METAR._weather._intensity.HEAVY
                                Case "-"
                                    attributes.intensity = ProSimUtilsCore.METAR._weather._intensity.LIGHT
                                Case Else
                                    attributes.intensity = ProSimUtilsCore.METAR._weather._intensity.MODERATE
                            End Select

                            'If Group 2-VC, set vicinity flag10.
                            If m.Groups(2).Success Then
                                attributes.vicinity = True
                            End If

                            'If Group 3-Descriptor, set Descriptor flag10.
                            If m.Groups(3).Success Then
                                attributes.descriptor = m.Groups(3).Value
                            End If

                            'If Group 5-Preciptation, add all nonzero values to Precipitation arraylist.
                            If m.Groups(5).Success Then
                                attributes.precipitation.Add(m.Groups(5).Value)

                            End If

                            'If Group 6-Obscuration, set Obscuration flag10.
                            If m.Groups(6).Success Then
                                attributes.obscuration = m.Groups(6).Value
                            End If

                            'If Group 7-Other then set Other flag10.
                            If m.Groups(7).Success Then
                                attributes.other = m.Groups(7).Value
                            End If

                            If afterTrend Then
                                metar_trend.presentWeather.Add(attributes)
                            Else
                                metar.presentWeather.Add(attributes)
                            End If
                        Next
                    End If

                    'TEMPERATURE AND DEWPOINT
                    pattern = "^(M?\d\d)\/(M?\d\d)$"
                    match = Text.RegularExpressions.Regex.Match(word, pattern)
                    If match.Success Then
                        metar.temperature = match.Groups(1).Value
                        metar.dewPoint = match.Groups(2).Value
                    End If

                    'PRESSURE
                    pattern = "^Q(\d{3,4})$"
                    match = Text.RegularExpressions.Regex.Match(word, pattern)
                    If match.Success Then
                        metar.pressure.value = match.Groups(1).Value
                        metar.pressure.ishPa = True
                    End If

                    pattern = "^A(\d{4})$"
                    match = Text.RegularExpressions.Regex.Match(word, pattern)
                    If match.Success Then
                        metar.pressure.value = match.Groups(1).Value
                        metar.pressure.ishPa = False
                    End If

                    ''RECENT WEATHER
                    pattern = "^RE(\-|\+)?(VC)?(MI|BC|PR|DR|BL|SH|TS|FZ)?((DZ|RA|SN|SG|IC|PL|GR|GS|UP)|(BR|FG|FU|VA|DU|SA|HZ)|(PO|SQ|FC|SS|DS))"
                    Dim matchesRecentWeather As System.Text.RegularExpressions.MatchCollection = Text.RegularExpressions.Regex.Matches(word, pattern)

                    If matchesRecentWeather.Count > 0 And word.StartsWith("RE") Then
                        For Each m As System.Text.RegularExpressions.Match In matchesRecentWeather
                            Dim attributes As New ProSimUtilsCore.METAR._weather
                            attributes.precipitation = New ArrayList
                            'If Group 1-Intensity.
                            Select Case m.Groups(1).Value
                                Case "+"
                                    attributes.intensity = ProSimUtilsCore.METAR._weather._intensity.HEAVY
                                Case "-"
                                    attributes.intensity = ProSimUtilsCore.METAR._weather._intensity.LIGHT
                                Case Else
                                    attributes.intensity = ProSimUtilsCore.METAR._weather._intensity.MODERATE
                            End Select

                            'If Group 2-VC, set vicinity flag10.
                            If m.Groups(2).Success Then
                                attributes.vicinity = True
                            End If

                            'If Group 3-Descriptor, set Descriptor flag10.
                            If m.Groups(3).Success Then
                                attributes.descriptor = m.Groups(3).Value
                            End If

                            'If Group 5-Preciptation, add all nonzero values to Precipitation arraylist.
                            If m.Groups(5).Success Then
                                attributes.precipitation.Add(m.Groups(5).Value)
                            End If

                            'If Group 6-Obscuration, set Obscuration flag10.
                            If m.Groups(6).Success Then
                                attributes.obscuration = m.Groups(6).Value
                            End If

                            'If Group 7-Other then set Other flag10.
                            If m.Groups(7).Success Then
                                attributes.other = m.Groups(7).Value
                            End If
                            metar.recentWeather.Add(attributes)
                        Next
                    End If

                    'NOSIG
                    If word = "NOSIG" Then
                        metar.NOSIG = True
                    End If

                End If
            Next

            'visibility SM special
            ' Only the text before TEMPO or BECMG is searched, so a trend's statute miles never reach the
            ' main record.
            pattern = "(?<![\d/])(\d\s\d/\d|M?\d/\d{1,2}|\d{1,2})SM"
            match = System.Text.RegularExpressions.Regex.Match(System.Text.RegularExpressions.Regex.Split(_metar, "\b(TEMPO|BECMG)\b")(0), pattern)
            If match.Success Then
                metar.visibility.StatuteMiles = True
                metar.visibility.Distance = match.Groups(1).Value
            End If

            '"WS [RWY##(L/R/C)] / [ALL RWY]" at beginning of weater cell
            pattern = "WS\s((RWY(\d{2}(R|L|C)?))|(ALL\sRWY))"
            match = Text.RegularExpressions.Regex.Match(_metar, pattern)
            If match.Success Then
                If match.Groups(5).Success Then metar.WS_ALL_RUNWAYS = True
                If match.Groups(3).Success Then metar.WS_RWY = match.Groups(3).Value
            End If

            metar.icon = Me.getIcon(metar)

            ' "PRESENT" is always added; "TREND" is added only when TEMPO or BECMG was seen. Any
            ' exception is logged and the function returns Nothing, so callers must check for it.
            Dict.Add("PRESENT", metar)
            If metar.BECMG Or metar.TEMPO Then
                Dict.Add("TREND", metar_trend)
            End If

            Return Dict
        Catch ex As Exception
            mySYS.log.addlog("Unable to process METAR: " & ex.ToString, clsLog2.Level.FATAL, name)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' CStr turns the Boolean fields into "True" or "False". Returns Nothing if building the
    ''' dictionary fails.
    ''' </summary>
    Public Shared Function toDictionary(ByVal m As ProSimUtilsCore.METAR) As Dictionary(Of String, String)
        Try
            Dim Dict As New Dictionary(Of String, String)
            Dict.Add("WEATHER.STATION", m.station)

            Dict.Add("WEATHER.VISIBILITY.STATUTEMILES", CStr(m.visibility.StatuteMiles))
            Dict.Add("WEATHER.VISIBILITY.DISTANCE", m.visibility.Distance)
            Dict.Add("WEATHER.VISIBILITY.CAVOK", CStr(m.visibility.CAVOK))
            Return Dict
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, name)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Returns CAVOK when the visibility flag is set and 0 otherwise. On an exception, Nothing
    ''' converts to 0, which is UNKNOWN_OR_ERROR.
    ''' </summary>
    Private Function getIcon(ByRef m As ProSimUtilsCore.METAR) As Integer
        Try
            Dim icn As ICON_TYPE = ICON_TYPE.UNKNOWN_OR_ERROR

            If m.visibility.CAVOK Then
                icn = ICON_TYPE.CAVOK
            End If
            Return icn
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, name)
            Return Nothing
        End Try
    End Function
End Class
