Option Compare Text

Imports System.Text.RegularExpressions
Imports System.Web
Imports ProSimUtils.ProSimUtilsCore

''' <summary>
''' Fetches METAR and TAF reports from the chosen source (Online, ActiveSky, IVAO or VATSIM), builds
''' ATIS text from a METAR and uplinks weather reports to the CDU.
''' </summary>
Public Class clsWeatherService

    ''' <summary>
    ''' Module name passed to handleException when any method here fails.
    ''' </summary>
    Private Const moduleName As String = "WEATHER"

    ''' <summary>Current source, lower-cased: online, activesky, ivao or vatsim.</summary>
    Public weatherSource As String
    ''' <summary>Sources that may be chosen; IVAO and VATSIM only when their module is enabled.</summary>
    Public validSources As New List(Of String) From {"online", "activesky"}
    ''' <summary>
    ''' Created only by loadActiveSky; if fetch runs with the activesky source before that, the call
    ''' on Nothing throws and fetch answers "SERVICE UNAVAILABLE".
    ''' </summary>
    Private activeSky As clsActiveSky

    Public Sub New()
        Try
            ' The lower-case entries match weatherSource, which is lower-cased below.
            If mySYS.config.getConfig("General.IVAOEnabled") Then validSources.Add("ivao")
            If mySYS.config.getConfig("General.VATSIMEnabled") Then validSources.Add("vatsim")
            weatherSource = CStr(mySYS.config.getConfig("ACARS.SourceWeather")).ToLower
            If weatherSource = "activesky" Then loadActiveSky()
        Catch ex As Exception
            ' If the config read fails, weatherSource stays Nothing, which matches no named case
            ' in fetch, so the online source is used.
            handleException(ex, moduleName, "New")
        End Try
    End Sub

    Public Sub loadActiveSky()
        activeSky = New clsActiveSky
    End Sub

    ''' <summary>METARs of the given stations (empty entries skipped), one per line.</summary>
    Public Function getMETAR(stations As ArrayList) As String
        Return getWeather("METAR", stations)
    End Function

    Public Function getTAF(stations As ArrayList) As String
        Return getWeather("TAF", stations)
    End Function

    Private Function getWeather(type As String, stations As ArrayList) As String
        Dim res As New List(Of String)
        ' Nothing and "" are skipped; every other station gives exactly one line, even on failure,
        ' so {"eddf", "", "klax"} gives two lines.
        For Each s In stations
            If Not String.IsNullOrEmpty(s) Then res.Add(fetch(type, CStr(s).ToUpper))
        Next
        Return String.Join(vbCrLf, res)
    End Function

    ''' <summary>
    ''' One report from the current source. No report gives "TYPE UNAVAILABLE FOR ICAO", a failing
    ''' source "TYPE SERVICE UNAVAILABLE" (the shapes clsActiveSky answers with).
    ''' </summary>
    Private Function fetch(type As String, icao As String) As String
        Try
            Dim r As String
            ' Option Compare Text makes these case comparisons ignore case.
            Select Case weatherSource
                Case "activesky"
                    r = If(type = "METAR", activeSky.getMetar(icao), activeSky.getTaf(icao))
                Case "ivao"
                    r = mySYS.IVAO.getIVAOWeather(type, icao)
                Case "vatsim"
                    ' The VATSIM network serves METARs only.
                    r = If(type = "METAR", mySYS.VATSIM.getMETAR(icao), "")
                Case Else
                    ' The config value for ACARS.SourceMETAR or ACARS.SourceTAF is a URL template
                    ' whose {STATION} is replaced by the upper-case ICAO.
                    r = getHTML(CStr(mySYS.config.getConfig("ACARS.Source" & type)).Replace("{STATION}", icao), True)
            End Select
            ' Station files start with a "yyyy/MM/dd HH:mm" line.
            r = Regex.Replace(If(r, ""), "^\d{4}/\d\d/\d\d \d\d:\d\d\s*", "").Trim
            If r = "ERROR" Then Return type & " SERVICE UNAVAILABLE"
            ' Fewer than five characters cannot hold a report, so "" or a bare code counts as no
            ' data for the station, not as a failed service.
            If r.Length < 5 Or r = "NO DATA AVAILABLE" Then Return type & " UNAVAILABLE FOR " & icao
            Return r
        Catch ex As Net.WebException When TypeOf ex.Response Is Net.HttpWebResponse AndAlso CType(ex.Response, Net.HttpWebResponse).StatusCode = Net.HttpStatusCode.NotFound
            Return type & " UNAVAILABLE FOR " & icao ' the source has no file for the station
        Catch ex As Exception
            handleException(ex, moduleName, "fetch " & type & " " & icao)
            Return type & " SERVICE UNAVAILABLE"
        End Try
    End Function

    ''' <summary>
    ''' ATIS text built from the station's METAR, or from customMetar when one is given.
    ''' </summary>
    Public Function getATIS(icao As String, Optional customMetar As String = Nothing) As DATIS
        ' This default stays when the METAR text reports a failed service, or when parsing throws.
        Dim atis As New DATIS With {.result = DATIS.ATISResult.ERROR, .message = "ATIS SERVICE UNAVAILABLE"}
        Try
            ' A custom METAR skips fetch entirely, so the chosen source is not consulted.
            Dim metar As String = If(String.IsNullOrEmpty(customMetar), fetch("METAR", icao.ToUpper), customMetar)
            ' The branches rely on fetch's fixed phrases; a custom METAR that contains them is
            ' treated the same way.
            If metar.Contains("UNAVAILABLE FOR") Then
                atis.result = DATIS.ATISResult.STATION_NOT_FOUND
                atis.message = "ATIS UNAVAILABLE FOR " & icao.ToUpper
            ElseIf Not metar.Contains("SERVICE UNAVAILABLE") Then
                ' Only the entry under "PRESENT" of the parsed result is turned into ATIS text.
                atis.message = composeATIS(New clsWeatherHelper(metar).process()("PRESENT"))
                atis.result = DATIS.ATISResult.OK
            End If
        Catch ex As Exception
            handleException(ex, moduleName, "getATIS " & icao)
        End Try
        Return atis
    End Function

    Private Function composeATIS(m As METAR) As String
        ' Each line below is added only when its METAR field is filled; the lines are joined with
        ' CRLF and upper-cased.
        Dim t As New List(Of String) From {m.station & " INFORMATION " & m.timeStamp.time & "Z"}
        With m.wind
            ' For example, direction 270, intensity 15, unit KT and gust 25 give "WIND 270 15 KT
            ' GUSTING 25"; VRB reads as VARIABLE.
            If .direction <> "" Then t.Add("WIND " & If(.direction = "VRB", "VARIABLE", .direction) & " " & .intensity & " " & .unit &
                                             If(.gust <> "", " GUSTING " & .gust, "") &
                                             If(.variable.start <> "", " VARIABLE BETWEEN " & .variable.start & " AND " & .variable.end, ""))
        End With
        With m.visibility
            If .CAVOK Then
                t.Add("CAVOK")
            ElseIf .Distance <> "" Then
                ' 9999 reads as "10 KM OR MORE"; a distance of 1500 with direction NE gives
                ' "VISIBILITY 1500 M NE", and " SM" is used for statute miles.
                t.Add("VISIBILITY " & If(.Distance = "9999", "10 KM OR MORE", .Distance & If(.StatuteMiles, " SM", " M")) & If(.Direction <> "", " " & .Direction, ""))
            End If
        End With
        For Each w As METAR._weather In m.presentWeather
            ' Moderate intensity is left unsaid, and empty parts are filtered out so no double
            ' spaces appear.
            Dim parts = {If(w.intensity = METAR._weather._intensity.MODERATE, "", w.intensity.ToString), If(w.vicinity, "VICINITY", ""), w.descriptor}.
                Concat(w.precipitation.Cast(Of String)).Concat({w.obscuration, w.other}).Where(Function(x) x <> "")
            t.Add("WEATHER " & String.Join(" ", parts))
        Next
        For Each c As METAR._cloud In m.clouds
            ' Bases are in hundreds of feet: "025" becomes 25 * 100 = "2500 FT".
            t.Add("CLOUDS " & c.type & " " & CInt(c.base) * 100 & " FT" & If(c.isCB, " CB", If(c.isTCU, " TCU", "")))
        Next
        If m.SKC Then t.Add("SKY CLEAR")
        If m.NSC Then t.Add("NO SIGNIFICANT CLOUDS")
        If m.NCD Then t.Add("NO CLOUDS DETECTED")
        If m.VV <> "" Then t.Add("VERTICAL VISIBILITY " & CInt(m.VV) * 100 & " FT")
        ' "M05" reads as "MINUS 05".
        If m.temperature <> "" Then t.Add("TEMPERATURE " & m.temperature.Replace("M", "MINUS ") & " DEWPOINT " & m.dewPoint.Replace("M", "MINUS "))
        ' An hPa value reads as "QNH 1013"; otherwise inches get a point after two digits, so
        ' "2992" becomes "ALTIMETER 29.92".
        If m.pressure.value <> "" Then t.Add(If(m.pressure.ishPa, "QNH " & m.pressure.value, "ALTIMETER " & m.pressure.value.Insert(2, ".")))
        If m.NOSIG Then t.Add("NOSIG")
        Return String.Join(vbCrLf, t).ToUpper
    End Function

    ''' <summary>Queues the report text as an AOC weather uplink to the CDU.</summary>
    Public Sub uplinkWeather(text As String)
        Try
            Dim msg As New clsMessages.DataLinkMessage With {
                .ProSimMessageID = "message.uplink.weather",
                .source = clsMessages.DataLinkMessage.messageNetwork.DATALINK,
                .direction = clsMessages.DataLinkMessage.messageDirection.UPLINK,
                .status = clsMessages.DataLinkMessage.MessageStatus.NEW,
                .type = clsMessages.DataLinkMessage.messageType.WEATHER,
                .queue = clsMessages.DataLinkQueues.AOC,
                .textContent = text}
            ' The raw content is filled in a separate step because toWEATHERmessage is a member of
            ' the message being built.
            msg.rawContent = msg.toWEATHERmessage
            ' A failure here is only logged; the caller is not told.
            mySYS.messages.send2Buffer(clsMessages.bufferQueues.UPLINK, msg)
        Catch ex As Exception
            handleException(ex, moduleName, "uplinkWeather")
        End Try
    End Sub

    ''' <summary>/weather?command=metar|taf&amp;station=ICAO: the report as plain text.</summary>
    Public Shared Function ProcessHTTPRequest(request As Uri) As clsWebServer.httpResponse
        ' The reply is always plain text, including error texts.
        Dim response As New clsWebServer.httpResponse With {.ContentType = "text/plain"}
        Try
            Dim res = validateHTTPRequest(request, {"command", "station"}, False, True)
            If Not CBool(res("result")) Then
                response.ResponseString = res("errorMessage")
            Else
                Dim st As New ArrayList From {res("station")}
                Select Case res("command")
                    ' Goes through the shared service instance, so the current weatherSource
                    ' applies.
                    Case "metar" : response.ResponseString = mySYS.WeatherService.getMETAR(st)
                    Case "taf" : response.ResponseString = mySYS.WeatherService.getTAF(st)
                    Case Else : response.ResponseString = "INVALID COMMAND"
                End Select
            End If
        Catch ex As Exception
            handleException(ex, moduleName, "ProcessHTTPRequest")
            response.ResponseString = "SERVICE ERROR"
        End Try
        Return response
    End Function

End Class
