''' <summary>
''' Weight and balance: the CG in %MAC from the empty weight and arm plus the loaded stations,
''' and the stabilizer takeoff trim for that CG. Arms are longitudinal positions in the frame of
''' clsAircraft.clsWing, positive forward (LEMAC = apex minus the sweep offset), so the CG lies
''' (LEMAC - CG arm) behind the leading edge of the MAC.
''' </summary>
Public Class clsWeightAndBalance

    Public Class Station
        Public ARM As Double
        Public WT As Double
    End Class

    Private _ewKg, _ewArm As Double
    Private _wing As clsAircraft.clsWing
    ''' <summary>
    ''' Keyed by name, so adding a station again replaces its load.
    ''' </summary>
    Private _stations As New Dictionary(Of String, Station)

    Public Sub New(ewKg As Double, ewArm As Double, wing As clsAircraft.clsWing)
        _ewKg = ewKg
        _ewArm = ewArm
        _wing = wing
    End Sub

    Public Sub addStation(name As String, arm As Double, weight As Double)
        _stations(name) = New Station With {.ARM = arm, .WT = weight}
    End Sub

    ''' <summary>
    ''' CG in %MAC: the sum of moments over the sum of weights gives the CG arm, measured back
    ''' from LEMAC as a share of the MAC. mac and lemac are numbers kept as current-culture
    ''' strings. A missing wing throws, and the callers' Catch handles it.
    ''' </summary>
    Public Function calculateCG() As Double
        Dim wt As Double = _ewKg
        Dim moment As Double = _ewKg * _ewArm
        For Each s As Station In _stations.Values
            wt += s.WT
            moment += s.WT * s.ARM
        Next
        Return (CDbl(_wing.lemac) - moment / wt) / CDbl(_wing.mac) * 100
    End Function

    ''' <summary>
    ''' Takeoff stabilizer trim units, a linear fit to the shape of the 737 takeoff trim table:
    ''' about 8.5 units at 6% MAC falling to 3 units at 30% MAC (-0.23 units per %MAC), 0.25 units
    ''' more per 10 t above 60 t, and 0.5 units less for flaps 10 and above than for flaps 1 and 5.
    ''' </summary>
    Public Function macToTrim(flaps As Integer, cg As Double, tow As mdlUtils.Weight) As Double
        Return 9.9 - 0.23 * cg + 0.025 * (tow.kg / 1000 - 60) - If(flaps >= 10, 0.5, 0)
    End Function

End Class
