Imports System.IO
Imports System.Threading

''' <summary>Weather sources, the 2S uplink, the METAR parser, ATIS and speech, through the weather stand-in.</summary>
<Collection("program")>
Public Class WeatherTests

    ''' <summary>
    ''' Reads the captured host output under the lock the fixture also holds, so the text is a
    ''' consistent snapshot. Callers slice it with a length they took earlier, so they see only text
    ''' written after that point.
    ''' </summary>
    Private Shared Function output() As String
        SyncLock ProgramFixture.hostOutput
            Return ProgramFixture.hostOutput.ToString
        End SyncLock
    End Function

    ''' <summary>A tester's command to the weather stand-in, waited for until it is echoed.</summary>
    Private Shared Sub weather(line As String)
        ' The output length taken before sending marks where new text starts. Without it, an echo
        ' of an earlier identical command would end the wait at once.
        Dim n As Integer = output.Length
        ProgramFixture.host("weather " & line)
        waitFor(Function() output.Substring(n).Contains("WEATHER " & line))
    End Sub

    Private Shared Function speech() As String
        ' A missing speech log reads as an empty string. This lets waitFor keep polling instead of
        ' failing on a file that does not exist yet.
        Dim f As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "speech", "speech.log")
        Return If(File.Exists(f), File.ReadAllText(f), "")
    End Function

    <Fact>
    Public Sub EachSourceAnswersMetarAndTafOrUnavailable()
        ' Fetches the IVAO status and services VATSIM before switching to those sources, so their
        ' METAR lookups have data.
        If mySYS.IVAO.Info.status <> mdlUtils.STATUS.OK Then mySYS.IVAO.getStatusFile()
        mySYS.VATSIM.ServiceTask()
        Try
            ' Each entry is source|station|expected METAR prefix, split on the bar. The TAF for
            ' XXXX must be unavailable from every source.
            For Each s In {"ONLINE|LEMD|LEMD 121200Z 33008KT CAVOK", "ACTIVESKY|EDDF|EDDF 121150Z 07010KT", "IVAO|EGLL|EGLL 121150Z 24012KT 9999", "VATSIM|EGLL|EGLL 121150Z 24012KT 9999"}
                Dim w = s.Split("|"c)
                Assert.Equal(w(0), ProgramFixture.get("/config?command=weathersource&newsource=" & w(0)))
                Assert.StartsWith(w(2), ProgramFixture.get("/weather?command=metar&station=" & w(1)))
                Assert.Equal("TAF UNAVAILABLE FOR XXXX", ProgramFixture.get("/weather?command=taf&station=XXXX"))
            Next
            ' An unknown source name leaves the current one in place. The answer is therefore
            ' VATSIM, the last source the loop set.
            Assert.Equal("VATSIM", ProgramFixture.get("/config?command=weathersource&newsource=bogus"))
        Finally
            ' Restores the online source even if an assertion fails, since the tests in this
            ' collection share one running program.
            ProgramFixture.get("/config?command=weathersource&newsource=online")
        End Try
    End Sub

    <Fact>
    Public Sub WeatherRequestOfThreeStationsIsUplinked()
        Dim n As Integer = output.Length
        ' Station names go in mixed case, and lemd must come back as LEMD. XXXX exercises the
        ' unavailable path for both METAR and TAF.
        ProgramFixture.get("/acars?message=2S&station1=KJFK&station2=lemd&station3=XXXX&metar=SEL&taf=SEL")
        waitFor(Function() output.Substring(n).Contains("CDU message.uplink.weather"))
        ' Starts the text at the first uplink marker after n, so the six checks below look only at
        ' this request's uplink.
        Dim sent As String = output.Substring(output.IndexOf("CDU message.uplink.weather", n))
        For Each part In {"KJFK 121151Z", "LEMD 121200Z", "METAR UNAVAILABLE FOR XXXX", "TAF UNAVAILABLE FOR KJFK", "TAF LEMD 121100Z", "TAF UNAVAILABLE FOR XXXX"}
            Assert.Contains(part, sent)
        Next
    End Sub

    <Fact>
    Public Sub MetarParserKeepsPrevailingVisibilityFractionsAndStationLetters()
        ' Neither the directional group 1500SW nor the RVR group may replace the prevailing 6000,
        ' so Direction stays empty.
        Dim m = New clsWeatherHelper("SBGR 121200Z 08005KT 6000 1500SW R09L/M0050V0200D BR SCT010 20/18 Q1018").process()("PRESENT")
        Assert.Equal({"6000", ""}, {m.visibility.Distance, m.visibility.Direction})
        Assert.Equal("BR", Assert.Single(m.presentWeather).obscuration)
        Assert.True(CType(m.RVR(0), ProSimUtilsCore.METAR._RVR).variableRVR.lessThan)
        m = New clsWeatherHelper("KJFK 121151Z 18005KT 1/2SM FG VV002 09/09 A2992 RMK AO2 TSNO").process()("PRESENT")
        ' The fraction 1/2 is kept as written, VV keeps its three digits, and A2992 keeps four
        ' digits with no decimal point.
        Assert.Equal({"1/2", "002", "2992"}, {m.visibility.Distance, m.VV, m.pressure.value})
        Assert.Equal("FG", Assert.Single(m.presentWeather).obscuration)
        ' A whole number and a fraction separated by a space stay together as one distance, "1
        ' 1/2".
        Assert.Equal("1 1/2", New clsWeatherHelper("KBOS 121154Z 1 1/2SM -SN").process()("PRESENT").visibility.Distance)
        ' A station whose letters are weather codes (VA, PO); statute miles in the trend only.
        m = New clsWeatherHelper("VAPO 121200Z 27005KT 3000 HZ NSC 30/20 Q1008").process()("PRESENT")
        Assert.Equal("HZ", Assert.Single(m.presentWeather).obscuration)
        Dim t = New clsWeatherHelper("EGLL 121150Z 24012KT 9999 FEW030 14/08 Q1018 TEMPO 3SM").process()
        ' The trend is parsed apart from the present report. Its 3SM becomes "3", while the
        ' present 9999 is kept.
        Assert.Equal({"9999", "3"}, {t("PRESENT").visibility.Distance, t("TREND").visibility.Distance})
    End Sub

    <Fact>
    Public Sub AtisIsGeneratedSpokenAndMonitored()
        ' The station is upper-cased, VRB is spelled VARIABLE, +SN becomes HEAVY SN, and A2980 is
        ' written 29.80.
        Assert.Equal("XXXX INFORMATION 0950Z" & vbCrLf & "WIND VARIABLE 03 KT" & vbCrLf & "VISIBILITY 1/4 SM" & vbCrLf & "WEATHER HEAVY SN" & vbCrLf & "ALTIMETER 29.80",
                     ProgramFixture.get("/atis?command=generate&metar=xxxx%20120950Z%20VRB03KT%201%2F4SM%20%2BSN%20A2980"))
        Assert.StartsWith("LEMD INFORMATION 1200Z", ProgramFixture.get("/atis?command=generic&airport=LEMD&mode=synth"))
        ' Synth mode speaks with the Male voice, while natural mode for the unknown airport logs
        ' NotSet.
        waitFor(Function() speech.Contains("Male: LEMD INFORMATION 1200Z"))
        Assert.Equal("ATIS UNAVAILABLE FOR XXXX", ProgramFixture.get("/atis?command=generic&airport=XXXX&mode=natural"))
        waitFor(Function() speech.Contains("NotSet: ATIS UNAVAILABLE FOR XXXX"))
        weather("metar LFMN LFMN 121200Z 18005KT CAVOK 20/10 Q1015")
        Dim n As Integer = output.Length
        ProgramFixture.get("/acars?message=5D&mode=autoupdatestart&airport=LFMN&type=arrival")
        waitFor(Function() output.Substring(n).Contains("LFMN INFORMATION 1200Z"))
        weather("metar LFMN LFMN 121230Z 18005KT CAVOK 20/10 Q1016")
        ' Two service passes after the METAR change must still produce exactly one 1230Z uplink,
        ' which the regex count below checks.
        mySYS.ATIS.ServiceTask()
        mySYS.ATIS.ServiceTask()
        waitFor(Function() output.Substring(n).Contains("LFMN INFORMATION 1230Z"))
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(output.Substring(n), "LFMN INFORMATION 1230Z").Count)
        ' With no report for the station, the next service pass must uplink STATION NOT FOUND and
        ' stop the monitor.
        weather("metar LFMN")
        mySYS.ATIS.ServiceTask()
        waitFor(Function() output.Substring(n).Contains("STATION NOT FOUND"))
        Assert.False(mySYS.ATIS.isRunning)
        ' A single report while the monitor runs ends it with that one uplink alone.
        weather("metar LFMN LFMN 121300Z 18005KT CAVOK 20/10 Q1017")
        ProgramFixture.get("/acars?message=5D&mode=autoupdatestart&airport=LFMN&type=arrival")
        waitFor(Function() output.Substring(n).Contains("LFMN INFORMATION 1300Z"))
        ' Moving n past the 1300Z uplink means any later LFMN text could only come from a monitor
        ' still running.
        n = output.Length
        ProgramFixture.get("/acars?message=5D&mode=singlereport&airport=LEMD&type=departure")
        waitFor(Function() output.Substring(n).Contains("LEMD INFORMATION"))
        ' Gives a still-running monitor time to send again, so the absence check below means
        ' something.
        Thread.Sleep(3000)
        Assert.DoesNotContain("LFMN", output.Substring(n))
        Assert.False(mySYS.ATIS.isRunning)
        ' Leaves LFMN without a report again for the tests that follow.
        weather("metar LFMN")
    End Sub

    <Fact>
    Public Sub AudioSynthSpeaksTheMessage()
        ' The endpoint answers "saying" at once. The spoken text reaches the speech log later,
        ' under the Female voice.
        Assert.Equal("saying", ProgramFixture.get("/audio?command=synth&msg=CABIN%20CREW%20SEATS"))
        waitFor(Function() speech.Contains("Female: CABIN CREW SEATS"))
    End Sub
End Class
