Option Compare Text
Imports System.Collections.Generic
Imports System.Web.Script.Serialization
Imports System.Math

''' <summary>
''' Represents the aircraft in ProSim. 
''' </summary>
Public Class clsAircraft

    Private Shared c_myID As String = "AIRCRAFT"
#Region "PROPERTIES"

    Private m_Registration As String
    Private m_SELCAL As String

    ''' <summary>
    ''' Contains information about the wing of the aircraft
    ''' </summary>
    Public Class clsWing
        Private _span As Double
        Private _area As Double
        Private _rootChord As Double
        Private _tipChord As Double
        Private _sweep As Double
        Private _apexLon As Double
        Private _mac As String
        Private _leMac As String
        ''' <summary>
        ''' Tip chord must be computed first, because calcMAC and calcLeMAC both read _tipChord. MAC
        ''' and LEMAC are Double results stored in String fields, so they are converted using the
        ''' current culture.
        ''' </summary>
        Sub New(span As Double, area As Double, rootChord As Double, sweep As Double, apexLon As Double)

            _span = span
            _area = area
            _rootChord = rootChord
            _sweep = sweep
            _apexLon = apexLon

            _tipChord = calcTipChord()
            _mac = calcMAC()
            _leMac = calcLeMAC()

            mySYS.log.addlog(String.Format("WING DATA: SPAN={0} | AREA={1} | ROOTCHORD={2} | TIPCHORD={3} | SWEEP={4} | APEXLON={5} | MAC={6} | LEMAC={7}", _span, _area, _rootChord, _tipChord, _sweep, _apexLon, _mac, _leMac), clsLog2.Level.DEBUG, c_myID)

        End Sub
        Public ReadOnly Property mac As String
            Get
                Return _mac
            End Get
        End Property
        Public ReadOnly Property lemac As String
            Get
                Return _leMac
            End Get
        End Property
        ''' <summary>
        ''' This is the trapezoid area S = B(C+c)/2 solved for c. Example: S=120, B=30, C=6 gives
        ''' 8-6 = 2. A zero span gives Infinity rather than an exception, since this is Double
        ''' division.
        ''' </summary>
        Private Function calcTipChord() As Double

            'Tip chord = 2S/B - C
            'Where, S (wing area) = 1950 Sq. ft
            'B (Wing span) = 240 Ft
            'C (Root chord) = 22.5 Ft

            Dim ret As Double = (2 * _area / _span) - _rootChord

            Return ret

        End Function
        ''' <summary>
        ''' Example: C=6, c=2 gives 6 - 2*4*5/24 = 4.333, matching 2/3*C*(1+r+r²)/(1+r) with taper
        ''' r=c/C.
        ''' </summary>
        Private Function calcMAC() As Double

            'MAC (Mean Aerodynamic Cord) = C - 2(C-c)[0.5C+c] / 3[C+c]
            'Where c = Tip Chord
            'C = Cr= Root Chord

            Dim ret As Double = _rootChord - (2 * (_rootChord - _tipChord) * ((0.5 * _rootChord) + _tipChord) / (3 * (_rootChord + _tipChord)))

            Return ret

        End Function
        Private Function calcLeMAC() As Double

            'LEMAC is the point located on the root chord where  chord line meets the leading edge of the mean area chord

            'LEMAC = 2B(0.5C+c)/ 3(C+c) X TAN θ
            'Where,
            'B = Wing span
            'C = Root chord
            'c = Tip chord
            'θ = Angle of Sweep

            Dim _long As Double

            ' Example: B=30, C=6, c=2 gives 2*30*5/24 = 12.5.
            Dim a As Double = 2 * _span * (0.5 * _rootChord + _tipChord) / (3 * (_rootChord + _tipChord))
            ' Sweep is stored in degrees, but Tan needs radians. With 25° and a=12.5, b is about
            ' 5.83, so an apexLon of 10 gives 4.17.
            Dim b As Double = Tan(_sweep * PI / 180) * a
            _long = _apexLon - b

            Return _long

        End Function

    End Class
    Public wing As clsWing

    Structure _weights
        Dim unit As String
        Dim EW As Weight
        Dim DOW As Weight
        Dim MTOW As Weight
        Dim MLW As Weight
        Dim MZFW As Weight
        Dim fuelCapacity As Weight
        Dim CargoCapacity As Weight
        Dim fuel As Weight
        Dim pax As Weight
        Dim cargo As Weight
    End Structure
    Public weights As _weights

    Public seatMap As clsSeatmap

    Public ewArm As Double
    Public cargoStations As Dictionary(Of String, clsWeightAndBalance.Station)
    Public paxStations As Dictionary(Of String, clsWeightAndBalance.Station)
    Public fuelStations As Dictionary(Of String, clsWeightAndBalance.Station)

    Property Registration As String
        Get
            Return m_Registration
        End Get
        Set(value As String)
            m_Registration = value
            ' Every assignment is logged, including repeats of the same value.
            mySYS.log.addlog("Setting aircraft registration: " & value, clsLog2.Level.DEBUG, c_myID)
        End Set
    End Property
    Property SELCAL As String
        Get
            Return m_SELCAL
        End Get
        Set(value As String)
            m_SELCAL = value
        End Set
    End Property

    Sub New()

        Dim aircraftSource As String = mySYS.config.getConfig("WB.CGSource")

        Try

            mySYS.log.addlog("Initializing aircraft ...", clsLog2.Level.INFO, c_myID)

            weights.unit = "KG"
            Select Case aircraftSource

                Case "TOPCAT"
                    mySYS.log.addlog("Copying aircraft definition from TOPCAT...", clsLog2.Level.DEBUG, c_myID)

                    weights.MTOW.kg = mySYS.TOPCAT.myAircraft.weights.MTOW.kg
                    weights.MZFW.kg = mySYS.TOPCAT.myAircraft.weights.MZFW.kg
                    weights.MLW.kg = mySYS.TOPCAT.myAircraft.weights.MLW.kg
                    weights.EW.kg = mySYS.TOPCAT.myAircraft.weights.DOW.kg
                    weights.fuelCapacity.kg = 20820
                    weights.CargoCapacity.kg = mySYS.TOPCAT.myAircraft.cargoCapacity.kg

                    ewArm = mySYS.TOPCAT.myAircraft.balance.arm
                    With mySYS.TOPCAT
                        ' The wingParams order must match the constructor: span, area, root chord,
                        ' sweep, apex longitude.
                        wing = New clsWing(.myAircraft.wingParams(0), .myAircraft.wingParams(1), .myAircraft.wingParams(2), .myAircraft.wingParams(3), .myAircraft.wingParams(4))
                    End With
                    cargoStations = mySYS.TOPCAT.myAircraft.cargoStations
                    fuelStations = mySYS.TOPCAT.myAircraft.fuelStations
                    paxStations = mySYS.TOPCAT.myAircraft.paxStations

                Case "FS"
                    mySYS.log.addlog("Copying aircraft definition from aircraft.cfg ...", clsLog2.Level.DEBUG, c_myID)
                    ' The 737 of the ACARS W&B (clsACARS "wb"): half span and area, root chord, sweep and apex
                    ' (ft), and the empty weight's arm. The empty weight follows the simulator (clsFS).
                    wing = New clsWing(58.71, 672, 21, 27.2, 7.01)
                    ewArm = -9

                Case Else
                    mySYS.log.addlog("Loading aircraft definition ...", clsLog2.Level.DEBUG, c_myID)

            End Select

            ' Runs for every source. A non-numeric cabin setting makes CInt throw; the catch logs
            ' it and leaves seatMap Nothing.
            seatMap = New clsSeatmap(CInt(mySYS.config.getConfig("Aircraft.CabinLayout.Economy")), CInt(mySYS.config.getConfig("Aircraft.CabinLayout.FirstClass")))

            mySYS.log.addlog("... aircraft initializitation completed!", clsLog2.Level.DEBUG, c_myID)

        Catch ex As Exception
            ' The constructor never throws. After a failure, fields set before it keep their
            ' values and later ones stay at their defaults.
            mySYS.log.addlog("ERROR INITIALIZING AIRCRAFT! " & vbCrLf & ex.ToString, clsLog2.Level.FATAL, c_myID)
        End Try

    End Sub
    Public Sub loadFuel(ByVal ammount As Weight)

        Try

        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, c_myID)
        End Try

    End Sub
    Sub loadPAX(adults As Integer, children As Integer, infants As Integer)
        Try

            Dim nChildren As Integer = 0
            Dim nAdultsInfant As Integer = 0
            Dim nInfant As Integer = 0

        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, c_myID)
        End Try

    End Sub
    Public Sub loadCargo(ByVal ammount As Weight)

        Try

        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, c_myID)
        End Try

    End Sub

#End Region

End Class
