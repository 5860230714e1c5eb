''' <summary>
''' Checks logic that needs no simulator: a METAR string is split into station, wind, visibility,
''' RVR, cloud, temperature and pressure parts. Query validation must return the keys found, an
''' extra key upper-cased with its value decoded, and an error naming a missing required key. A
''' service subclass counts its timer ticks, which must stop once the service is stopped. A counter
''' must wrap after its maximum, and the weight-and-balance CG is checked as a moment balance
''' measured back from LEMAC in percent of MAC.
''' </summary>
<Collection("program")>
Public Class LogicTests

    <Fact>
    Public Sub MetarIsParsedIntoItsParts()
        Dim m As ProSimUtilsCore.METAR = New clsWeatherHelper("LEMD 141030Z 24015G25KT 200V280 4000 R32L/P1500 -RA BKN012 CB FEW030 08/M02 Q1013 TEMPO 2000 TSRA").process()("PRESENT")
        Assert.Equal("LEMD", m.station)
        ' 24015G25KT splits into direction 240, speed 15 and gust 25, all kept as strings.
        Assert.Equal({"240", "15", "25"}, {m.wind.direction, m.wind.intensity, m.wind.gust})
        Assert.Equal("4000", m.visibility.Distance)
        Assert.Single(m.RVR)
        ' BKN012 CB and FEW030 give two layers, so CB is not a layer of its own.
        Assert.Equal(2, m.clouds.Count)
        Assert.Equal({"08", "M02", "1013"}, {m.temperature, m.dewPoint, m.pressure.value})
        Assert.True(m.TEMPO)
    End Sub

    <Fact>
    Public Sub ValidateHttpRequestReportsMissingKeysAndAddsAll()
        Dim ok = validateHTTPRequest(New Uri("http://x/acars?command=wb&fuel=5000&Extra=a%20b"), {"command", "fuel"}, True, True)
        Assert.Equal("true", ok("result").ToLower)
        Assert.Equal("5000", ok("fuel"))
        Assert.Equal("a b", ok("EXTRA"))
        Dim missing = validateHTTPRequest(New Uri("http://x/acars?command=wb"), {"command", "fuel"}, False, True)
        Assert.Equal("false", missing("result").ToLower)
        Assert.Contains("fuel", missing("errorMessage"), StringComparison.OrdinalIgnoreCase)
    End Sub

    Private Class TickService
        Inherits ProSimUtilsCore.ProSimUtilsService
        Public ticks As Integer
        Public Overrides Sub ServiceTask()
            ticks += 1
        End Sub
    End Class

    <Fact>
    Public Sub ServiceTicksEachIntervalUntilStopped()
        Dim s As New TickService
        s.load("TEST", 1)
        s.start()
        Threading.Thread.Sleep(2600)
        s.stop()
        Assert.False(s.isRunning)
        Dim seen As Integer = s.ticks
        ' After 2.6 s the count must be 2 or 3; the second check shows no tick comes after stop.
        Assert.InRange(seen, 2, 3)
        Threading.Thread.Sleep(1500)
        Assert.Equal(seen, s.ticks)
    End Sub

    <Fact>
    Public Sub CounterWrapsAtMax()
        Dim c As New ProSimUtilsCore.counter(3)
        Assert.Equal({1, 2, 3, 1}, {c.count(), c.count(), c.count(), c.count()})
    End Sub

    <Fact>
    Public Sub CgIsTheMomentBalanceBehindLemac()
        Dim wing As New clsAircraft.clsWing(58.71, 672, 21, 27.2, 7.01)
        Dim wb As New clsWeightAndBalance(1000, CDbl(wing.lemac) - CDbl(wing.mac) * 0.2, wing)
        ' An arm 0.2 MAC behind LEMAC gives 20; adding an equal 1000 at 0.4 MAC puts the balance
        ' at the mean 0.3 MAC, so 30.
        Assert.Equal(20, wb.calculateCG, 6)
        wb.addStation("AFT", CDbl(wing.lemac) - CDbl(wing.mac) * 0.4, 1000)
        Assert.Equal(30, wb.calculateCG, 6)
    End Sub
End Class
