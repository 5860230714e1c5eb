Option Compare Text

Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Web
Imports ProSimUtils.ProSimUtilsCore

''' <summary>
''' One flight of an online network's data file (IVAO whazzup, VATSIM data).
''' </summary>
Public Structure onlineData
    Public callsign, origin, destination, route As String
End Structure

''' <summary>
''' VATSIM twin of clsIVAO: downloads the network status file and the data file it points to into
''' the temp folder, and answers station, ATIS, METAR and flight queries from them.
''' </summary>
Public Class clsVATSIM
    Inherits ProSimUtilsService

    Private moduleName As String = "VATSIM"
    Private dataPath As String = Application.StartupPath & "\temp"
    Private dataFile As String = dataPath & "\vatsim.data.txt"

    ''' <summary>Nearby ATC: callsign with "." for "_" => {frequency}, UNICOM first.</summary>
    Public ClosestStations As New Dictionary(Of String, String())
    Public Info As _INFO
    Public VATClient As clsVATClient

    Public Sub New()
        If mySYS.config.getConfig("VATSIM.ClientEnabled") Then VATClient = New clsVATClient
        If mySYS.config.getConfig("General.VATSIMEnabled") Then
            Info.status = mdlUtils.STATUS.FAIL
            MyBase.load(moduleName, 60)
            start()
        End If
    End Sub

    Public Structure _INFO
        Public status As STATUS
        Public message As String
        Public url0 As ArrayList
        Public metarPath As String

        Public Function lblStatus() As String
            Return message
        End Function
    End Structure

    ''' <summary>
    ''' Reads the status file (url0= data file mirrors, metar0= METAR service) while status is not
    ''' OK, then downloads the data file from a random mirror and refreshes ClosestStations.
    ''' </summary>
    Public Overrides Sub ServiceTask()
        Try
            Directory.CreateDirectory(dataPath)
            Using w As New WebClient
                If Info.status <> mdlUtils.STATUS.OK Then
                    mySYS.log.addlog("Downloading VATSIM status.txt...", clsLog2.Level.INFO, moduleName)
                    Info.url0 = New ArrayList
                    For Each l In w.DownloadString(CStr(mySYS.config.getConfig("VATSIM.StatusAddress"))).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                        If l.StartsWith("url0=") Then Info.url0.Add(l.Substring(5).Trim)
                        If l.StartsWith("metar0=") Then Info.metarPath = l.Substring(7).Trim
                    Next
                End If
                Dim url As String = Info.url0(New Random().Next(Info.url0.Count))
                mySYS.log.addlog("Downloading VATSIM data from " & url, clsLog2.Level.INFO, moduleName)
                ' Downloaded beside the data file and then copied over it, so readers keep the last good copy.
                w.DownloadFile(url, dataFile & "_")
                File.Copy(dataFile & "_", dataFile, True)
            End Using
            Info.status = mdlUtils.STATUS.OK
            Info.message = "VATSIM DATA OK"
        Catch ex As Exception
            handleException(ex, moduleName, "ServiceTask")
            Info.status = mdlUtils.STATUS.FAIL
            Info.message = "VATSIM DATA ERROR"
            Exit Sub
        End Try
        If mySYS.fs.Info.status = FSUIPC.simStatusType.CONNECTED And mySYS.config.getConfig("CPDLC.Source") = "VATSIM" Then getClosestStations()
    End Sub

    ''' <summary>Records (fields split on ":") of the !CLIENTS section of the local data file.</summary>
    Private Function clients() As List(Of String())
        Dim res As New List(Of String())
        Dim inClients As Boolean = False
        For Each l In File.ReadAllLines(dataFile)
            If l.StartsWith("!") Then
                inClients = l.StartsWith("!CLIENTS")
            ElseIf inClients Then
                res.Add(l.Split(":"c))
            End If
        Next
        Return res
    End Function

    ''' <summary>
    ''' Keeps ATC stations within the range of their position (DEL/GND 10, TWR 20, APP/DEP 200,
    ''' CTR 500) from the aircraft. Fields: 0 callsign, 3 type, 4 frequency, 5 lat, 6 lon.
    ''' </summary>
    Private Sub getClosestStations()
        Try
            Dim ranges As New Dictionary(Of String, Integer) From {{"DEL", 10}, {"GND", 10}, {"TWR", 20}, {"APP", 200}, {"DEP", 200}, {"CTR", 500}}
            Dim sep As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            Dim st As New Dictionary(Of String, String()) From {{"UNICOM", {"122.800"}}}
            For Each c In clients()
                Dim m = Regex.Match(c(0), "^([A-Z]{4})_(\w+_)?(DEL|GND|TWR|APP|DEP|CTR)")
                If m.Success AndAlso c(3) = "ATC" AndAlso
                   calcDistance(c(5).Replace(".", sep), c(6).Replace(".", sep), mySYS.fs.Airdata.lat.Replace(".", sep), mySYS.fs.Airdata.lon.Replace(".", sep)) < ranges(m.Groups(3).Value) Then
                    st(m.Value.Replace("_", ".")) = {c(4)}
                End If
            Next
            ClosestStations = st
            mySYS.log.addlog(String.Format("Found {0} closest stations", st.Count - 1), clsLog2.Level.DEBUG, moduleName)
        Catch ex As Exception
            handleException(ex, moduleName, "getClosestStations")
        End Try
    End Sub

    ''' <summary>
    ''' Every online ATIS of the airport (callsigns ICAO*_ATIS), each as its callsign line and its
    ''' text (field 35, "^" plus a symbol is a line break, first segment the voice channel dropped).
    ''' </summary>
    Public Function getATIS(station As String) As DATIS
        Dim atis As New DATIS With {.message = "", .result = DATIS.ATISResult.STATION_NOT_FOUND}
        Try
            For Each c In clients()
                If c.Length > 35 AndAlso c(3) = "ATC" AndAlso c(0) Like station & "*_ATIS" Then
                    atis.message &= c(0) & vbCrLf & String.Join(vbLf, Regex.Replace(c(35), "\^\W", vbLf).Split(CChar(vbLf)).Skip(1)) & vbCrLf
                    atis.result = DATIS.ATISResult.OK
                End If
            Next
            atis.message = atis.message.Replace("_", ".")
        Catch ex As Exception
            handleException(ex, moduleName, "getATIS " & station)
            atis.result = DATIS.ATISResult.ERROR
        End Try
        Return atis
    End Function

    ''' <summary>METAR from the network's METAR service (metar0= of the status file).</summary>
    Public Function getMETAR(station As String) As String
        Return getHTML(Info.metarPath & "?id=" & station, True)
    End Function

    ''' <summary>
    ''' Fills the flight from the pilot record of VATSIM.CID (fields 1 CID, 3 type, 0 callsign,
    ''' 11 origin, 13 destination, 30 route).
    ''' </summary>
    Public Function getService(ByRef currentFlight As clsACARS.clsACARSFlight) As Boolean
        Try
            For Each c In clients()
                If c.Length > 30 AndAlso c(1) = mySYS.config.getConfig("VATSIM.CID") AndAlso c(3) = "PILOT" Then
                    currentFlight.STD = Now.ToString("HHmm")
                    currentFlight.DAY = Now.ToString("dd")
                    currentFlight.FlightNumber = c(0)
                    currentFlight.Origin = c(11)
                    currentFlight.Destination = c(13)
                    currentFlight.Route = c(30)
                    Return True
                End If
            Next
            mySYS.log.addlog("No flight found for CID " & mySYS.config.getConfig("VATSIM.CID"), clsLog2.Level.WARN, moduleName)
        Catch ex As Exception
            handleException(ex, moduleName, "getService")
        End Try
        Return False
    End Function

    ''' <summary>Loads the current flight's route into ProSim, the same way as for IVAO.</summary>
    Public Function getRoute(FlightID As String, Optional small As Boolean = False) As String
        Return mySYS.IVAO.getRoute(FlightID, small)
    End Function

    ''' <summary>
    ''' /vatsim?command=atis&amp;station=ICAO (ATIS text) or command=weather&amp;station=ICAO (METAR).
    ''' </summary>
    Public Function ProcessHTTPRequest(request As Uri) As String
        Try
            Dim res = validateHTTPRequest(request, {"command", "station"}, False, True)
            If Not CBool(res("result")) Then Return res("errorMessage")
            Select Case res("command")
                Case "atis"
                    Dim atis As DATIS = getATIS(res("station").ToUpper)
                    Return If(atis.result = DATIS.ATISResult.STATION_NOT_FOUND, "STATION NOT FOUND", atis.message)
                Case "weather" : Return getMETAR(res("station").ToUpper)
                Case Else : Return "INVALID COMMAND"
            End Select
        Catch ex As Exception
            handleException(ex, moduleName, "ProcessHTTPRequest")
            Return "ERROR"
        End Try
    End Function

    ''' <summary>
    ''' The VATSIM pilot client (VATSIM.ClientName: vPilot, SB or FSINN). Like IVAP it is fed by
    ''' typing into it: the client's window is brought to the front and the text is keyed in with Enter.
    ''' </summary>
    Public Class clsVATClient
        Private moduleName As String = "VATSIM.CLIENT"

        <DllImport("user32.dll")>
        Private Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
        End Function

        Public Function SendMessage2VATClient(msg As String) As Boolean
            Try
                Dim p = Process.GetProcesses().FirstOrDefault(Function(x) x.ProcessName Like mySYS.config.getConfig("VATSIM.ClientName") & "*")
                If p Is Nothing Then
                    mySYS.log.addlog("Cannot send message '" & msg & "': VATSIM CLIENT NOT RUNNING", clsLog2.Level.WARN, moduleName)
                    Return False
                End If
                ' user32 (Windows only) brings the client's window to the front, so the keys go to it.
                If Not SetForegroundWindow(p.MainWindowHandle) Then Throw New Exception("VATSIM CLIENT WINDOW NOT ACTIVATED")
                ' SendKeys treats + ^ % ~ ( ) { } [ ] as keys; braces make them literal.
                SendKeys.SendWait(Regex.Replace(msg, "[+^%~(){}\[\]]", "{$0}") & "{ENTER}")
                mySYS.log.addlog("Message sent to VATSIM client: " & msg, clsLog2.Level.VERB, moduleName)
                Return True
            Catch ex As Exception
                handleException(ex, moduleName, "SendMessage2VATClient")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' /vatclient?command=message&amp;msg=TEXT, or command=private&amp;msg=TEXT&amp;target=CALLSIGN
        ''' (".msg CALLSIGN TEXT"). "" when sent.
        ''' </summary>
        Public Function ProcessHTTPRequest(request As Uri) As String
            Try
                Dim command As String = HttpUtility.ParseQueryString(request.Query).Get("command")
                If command <> "message" And command <> "private" Then Return "INVALID COMMAND"
                Dim res = validateHTTPRequest(request, If(command = "private", {"msg", "target"}, {"msg"}), False, True)
                If Not CBool(res("result")) Then Return res("errorMessage")
                ' Network callsigns use "_" where replies to the caller use ".".
                Dim msg As String = If(command = "private", ".msg " & res("target").Replace(".", "_") & " " & res("msg"), res("msg"))
                Return If(SendMessage2VATClient(msg), "", "VATSIM CLIENT NOT RUNNING")
            Catch ex As Exception
                handleException(ex, moduleName, "ProcessHTTPRequest")
                Return "ERROR"
            End Try
        End Function
    End Class

End Class
