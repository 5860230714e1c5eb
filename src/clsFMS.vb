Imports ProSimSDK

''' <summary>
''' ProSim's FMS flight. connectFMS (called when clsProsim connects) opens this module's own SDK link;
''' the FMS datarefs then fill leg and keep it current. Info.status is 0 while the FMS holds a flight
''' number, origin and destination, 1 while connected without them, 2 while ProSim is not connected.
''' </summary>
Public Class clsFMS
    Private moduleName As String = "FMS"

    Public Structure _INFO
        Public status As Integer
    End Structure

    ''' <summary>One leg as entered in the FMS.</summary>
    Public Class clsLeg
        Public FlightNumber As String = "", origin As String = "", Destination As String = "", Route As String = "", CruiseLevel As String = ""
        Private started As Date = Now

        ''' <summary>Time since the leg began, hh:mm:ss (stamped on each flight log line).</summary>
        Public ReadOnly Property progress As String
            Get
                Return (Now - started).ToString("hh\:mm\:ss")
            End Get
        End Property
    End Class

    Public Info As _INFO
    Public leg As New clsLeg

    ''' <summary>The aircraft's tail number: the ATC identifier of the aircraft loaded in the simulator.</summary>
    Public ReadOnly Property TailNumber As String
        Get
            Return mySYS.fs.aircraft.tailNumber
        End Get
    End Property

    Private link As New ProSimConnect
    Private WithEvents refFlightNumber As New DataRef("aircraft.fms.flightNumber", link)
    Private WithEvents refOrigin As New DataRef("aircraft.fms.origin", link)
    Private WithEvents refDestination As New DataRef("aircraft.fms.destination", link)
    Private WithEvents refRoute As New DataRef("aircraft.fms.route", link)
    Private WithEvents refCruiseLevel As New DataRef("aircraft.fms.cruiseLevel", link)

    Sub New()
        Info.status = mdlUtils.STATUS.FAIL
        mySYS.log.addlog("Loading FMS module", clsLog2.Level.INFO, moduleName)
    End Sub

    Public Sub connectFMS()
        Try
            Info.status = mdlUtils.STATUS.WARN
            link.Connect(mySYS.config.getConfig("ProSim737.IPAddress"), True)
            mySYS.log.addlog("Connected to ProSim FMS", clsLog2.Level.INFO, moduleName)
            fms_onDataChange()
        Catch ex As Exception
            Info.status = mdlUtils.STATUS.FAIL
            handleException(ex, moduleName, "connectFMS")
        End Try
    End Sub

    Public Sub disconnectFMS()
        Info.status = mdlUtils.STATUS.FAIL
        mySYS.log.addlog("Disconnected from ProSim FMS", clsLog2.Level.WARN, moduleName)
    End Sub

    ''' <summary>Starts a new leg (progress from zero) holding the FMS's current values.</summary>
    Public Sub resetFMS()
        leg = New clsLeg
        mySYS.log.addlog("FMS reset", clsLog2.Level.INFO, moduleName)
        fms_onDataChange()
    End Sub

    Private Sub fms_onDataChange() Handles refFlightNumber.onDataChange, refOrigin.onDataChange, refDestination.onDataChange, refRoute.onDataChange, refCruiseLevel.onDataChange
        Try
            leg.FlightNumber = Trim(CStr(refFlightNumber.value))
            leg.origin = Trim(CStr(refOrigin.value))
            leg.Destination = Trim(CStr(refDestination.value))
            leg.Route = Trim(CStr(refRoute.value))
            leg.CruiseLevel = Trim(CStr(refCruiseLevel.value))
            If Info.status <> mdlUtils.STATUS.FAIL Then Info.status = If(leg.FlightNumber = "" Or leg.origin = "" Or leg.Destination = "", mdlUtils.STATUS.WARN, mdlUtils.STATUS.OK)
        Catch ex As Exception
            handleException(ex, moduleName, "fms_onDataChange")
        End Try
    End Sub
End Class
