Option Compare Text

Imports System.Web
Imports FSUIPC

Namespace FSUIPC
    ''' <summary>Values of clsFS.Info.status.</summary>
    Public Enum simStatusType
        CONNECTED = 0
        NOT_READY = 1
        NOT_RUNNING = 2
    End Enum
End Namespace

''' <summary>
''' The flight simulator, reached through FSUIPC. A background service polls it every 2 s: it opens
''' the connection when closed, reads the offsets into Airdata, Environment and aircraft, and sets
''' Info (status 0 connected, 1 running but paused, 2 not running).
''' </summary>
Public Class clsFS
    Inherits ProSimUtilsCore.ProSimUtilsService

    Private moduleName As String = "FS"
    Private Const KG_PER_LB As Double = 0.45359237
    Private Const TWO32 As Double = 4294967296.0

    Public Structure _INFO
        ''' <summary>A simStatusType value.</summary>
        Public status As Integer
        Public message As String
        ''' <summary>Simulator name.</summary>
        Public FS As String
        ''' <summary>FSUIPC version.</summary>
        Public FSUIPC As String

        Public Function lblStatus() As String
            Return "FS: " & FS & vbCrLf & "FSUIPC: " & FSUIPC & vbCrLf & message
        End Function
    End Structure

    Public Structure _AIRDATA
        ''' <summary>Degrees as text in the current culture (the decimal separator may be a comma).</summary>
        Public lat, lon As String
        ''' <summary>Feet, true heading in degrees, ground speed and IAS in knots.</summary>
        Public altitude, tHdg, gs, ias As Double
        Public onGround As Boolean
    End Structure

    Public Structure _ENVIRONMENT
        ''' <summary>Wind direction in degrees and speed in knots; OAT in degrees C.</summary>
        Public windDir, windSpeed, oat As Integer
    End Structure

    Public Structure _WEIGHTS
        Public EW, FUEL, PAYLOAD, ZFW, GW As Weight
    End Structure

    Public Structure _AIRCRAFT
        Public weights As _WEIGHTS
        ''' <summary>ATC identifier of the loaded aircraft (its tail number).</summary>
        Public tailNumber As String
    End Structure

    Public Class _IVAO
        ''' <summary>IvAp's "reload flight plan" flag.</summary>
        Public ReadOnly reloadFP As New Offset(&H6640, 1)
    End Class

    Public Info As _INFO
    Public Airdata As _AIRDATA
    Public Environment As _ENVIRONMENT
    Public aircraft As _AIRCRAFT
    Public ivao As New _IVAO
    ''' <summary>Simulator doors open: bit n set means door n+1 is open (FSUIPC 3367).</summary>
    Public doors As Integer

    Private link As New Connection
    Private oLat As New Offset(&H560, 8), oLon As New Offset(&H568, 8), oAlt As New Offset(&H570, 8), oHdg As New Offset(&H580, 4)
    Private oGS As New Offset(&H2B4, 4), oIAS As New Offset(&H2BC, 4), oGround As New Offset(&H366, 2), oPause As New Offset(&H264, 2)
    Private oWindSpeed As New Offset(&HE90, 2), oWindDir As New Offset(&HE92, 2), oOAT As New Offset(&HE8C, 2)
    Private oFuel As New Offset(&H126C, 4), oZFW As New Offset(&H3BFC, 4), oGW As New Offset(&H30C0, 8)
    Private oStations As New Offset(&H13FC, 4), oTail As New Offset(&H313C, 12), oDoors As New Offset(&H3367, 1)
    Private stations() As Offset = {}

    Sub New()
        mySYS.log.addlog("Loading FS module", clsLog2.Level.INFO, moduleName)
        Info.status = FSUIPC.simStatusType.NOT_RUNNING
        Info.message = "FS NOT RUNNING"
        aircraft.tailNumber = ""
        load(moduleName, 2)
        start()
    End Sub

    Public Overrides Sub ServiceTask()
        Try
            If Not link.IsOpen Then
                link.Open()
                Info.FS = link.Simulator
                Info.FSUIPC = link.Version
                mySYS.log.addlog(String.Format("Connected to {0} (FSUIPC {1})", Info.FS, Info.FSUIPC), clsLog2.Level.INFO, moduleName)
            End If

            link.Process(oLat, oLon, oAlt, oHdg, oGS, oIAS, oGround, oPause, oWindSpeed, oWindDir, oOAT, oFuel, oZFW, oGW, oStations, oTail, oDoors)

            Airdata.lat = Math.Round(Val(oLat.Value) * 90 / (10001750.0 * TWO32), 6).ToString
            Airdata.lon = Math.Round(Val(oLon.Value) * 360 / (TWO32 * TWO32), 6).ToString
            Airdata.altitude = Math.Round(Val(oAlt.Value) / TWO32 * 3.28084)
            Airdata.tHdg = Math.Round((Val(oHdg.Value) * 360 / TWO32 + 360) Mod 360)
            Airdata.gs = Math.Round(Val(oGS.Value) / 65536 * 1.943844)
            Airdata.ias = Math.Round(Val(oIAS.Value) / 128)
            Airdata.onGround = Val(oGround.Value) = 1
            Environment.windSpeed = Val(oWindSpeed.Value)
            Environment.windDir = CInt(Val(oWindDir.Value) * 360 / 65536 + 360) Mod 360
            Environment.oat = Val(oOAT.Value) / 256
            aircraft.tailNumber = Trim(oTail.Value)
            doors = Val(oDoors.Value)
            ' Door sync: each simulator door that changed commands the ProSim doors mapped to it (door n is bit n).
            Static synced As Integer
            For n = 0 To 7
                If ((doors Xor synced) And (1 << n)) <> 0 Then mySYS.prosim.doors.commandDoor(n, (doors And (1 << n)) <> 0)
            Next
            synced = doors

            ' Payload is the sum of the payload stations, each a weight in lbs 48 bytes apart.
            If stations.Length <> Val(oStations.Value) Then
                stations = Enumerable.Range(0, Val(oStations.Value)).Select(Function(i) New Offset(&H1400 + 48 * i, 8)).ToArray
            End If
            link.Process(stations)

            With aircraft.weights
                .FUEL.kg = Val(oFuel.Value) * KG_PER_LB
                .ZFW.kg = Val(oZFW.Value) / 256 * KG_PER_LB
                .GW.kg = Val(oGW.Value) * KG_PER_LB
                .PAYLOAD.kg = stations.Sum(Function(s) Val(s.Value)) * KG_PER_LB
                .EW.kg = .ZFW.kg - .PAYLOAD.kg
                If mySYS.Aircraft IsNot Nothing Then mySYS.Aircraft.weights.EW = .EW
            End With

            Info.status = If(Val(oPause.Value) = 0, FSUIPC.simStatusType.CONNECTED, FSUIPC.simStatusType.NOT_READY)
            Info.message = If(Info.status = FSUIPC.simStatusType.CONNECTED, "", "PAUSED")

        Catch ex As Exception
            If Info.status <> FSUIPC.simStatusType.NOT_RUNNING Then mySYS.log.addlog("FS not running: " & ex.Message, clsLog2.Level.WARN, moduleName)
            link.Close()
            Info.status = FSUIPC.simStatusType.NOT_RUNNING
            Info.message = "FS NOT RUNNING"
        End Try
    End Sub

    ''' <summary>
    ''' Writes value into the offset at once. name is the offset's label for the log (e.g. its hex
    ''' address).
    ''' </summary>
    Public Sub writeOffset(offset As Offset, value As Object, name As String)
        Try
            offset.Value = value
            link.Process(offset)
            mySYS.log.addlog(String.Format("Offset {0} set to {1}", name, value), clsLog2.Level.DEBUG, moduleName)
        Catch ex As Exception
            handleException(ex, moduleName, "writeOffset " & name)
        End Try
    End Sub

    ''' <summary>
    ''' /fs?command=status gives the simulator state and data; readoffset (offset in hex, size)
    ''' reads one offset; writeoffset (offset, size, value) writes one.
    ''' </summary>
    Public Function ProcessHTTPRequest(request As Uri) As String
        Try
            Dim q = HttpUtility.ParseQueryString(request.Query)
            Select Case q("command")
                Case "status"
                    Return String.Format("<pre>STATUS: {0}{1}{2}{1}LAT/LON: {3} {4} ALT: {5} HDG: {6} GS: {7} IAS: {8} ONGROUND: {9}{1}WIND: {10}/{11} OAT: {12}{1}EW: {13} FUEL: {14} PAYLOAD: {15} ZFW: {16} GW: {17} KG</pre>",
                        Info.status, vbCrLf, Info.lblStatus, Airdata.lat, Airdata.lon, Airdata.altitude, Airdata.tHdg, Airdata.gs, Airdata.ias, Airdata.onGround,
                        Environment.windDir, Environment.windSpeed, Environment.oat, aircraft.weights.EW.toKg, aircraft.weights.FUEL.toKg, aircraft.weights.PAYLOAD.toKg, aircraft.weights.ZFW.toKg, aircraft.weights.GW.toKg)
                Case "readoffset"
                    Dim o As New Offset(Convert.ToInt32(q("offset"), 16), CInt(q("size")))
                    link.Process(o)
                    Return o.Value
                Case "writeoffset"
                    writeOffset(New Offset(Convert.ToInt32(q("offset"), 16), CInt(q("size"))), q("value"), q("offset"))
                    Return ""
                Case Else
                    Return "INVALID COMMAND"
            End Select
        Catch ex As Exception
            handleException(ex, moduleName, "ProcessHTTPRequest")
            Return "ERROR: " & ex.Message
        End Try
    End Function
End Class
