Option Compare Text

Imports System.IO
Imports System.Text
Imports ProSimSDK

Public Class clsProsim

    Public Enum prosimFlightPlanError
        ALL_OK = 0
        VALIDATION_ERROR = 1
        PATH_NOT_FOUND = 2
    End Enum
    ''' <summary>
    ''' Info is a field, so callers change it in place. lblStatus also writes status and address.
    ''' </summary>
    Public Structure _INFO
        Public status As Integer
        Public version As String
        Public message As String
        Public correctFolder As Boolean
        Public correctACARSProfile As Boolean

        Private address As String

        Function lblStatus() As String
            Try
                Dim strTemp As String

                ' Side effect: when the folder or ACARS profile check has failed, status is
                ' overwritten with 1 every time the label is built. Otherwise status keeps the
                ' value set elsewhere: 0 after a good connect, 1 for a problem, 2 when not
                ' connected.
                status = If(correctACARSProfile And correctFolder, status, mdlUtils.STATUS.WARN)

                address = mySYS.config.getConfig("ProSim737.IPAddress")

                strTemp = ""
                strTemp &= "Version: " & version & vbCrLf
                strTemp &= "Address: " & address & vbCrLf
                strTemp &= If(correctFolder, "", "PROSIM.EXE NOT FOUND" & vbCrLf)
                strTemp &= If(correctACARSProfile, "", "ACARS PROFILE" & vbCrLf)
                strTemp &= message

                Return strTemp

            Catch ex As Exception
                handleException(ex, "PROSIM", "info.lblStatus")
                Return "ERROR"
            End Try
        End Function

    End Structure

    Private Structure ProsimVersion
        Public Major As Object
        Public Minor As Object
        Public Build As Object

        Sub New(version As String)
            parse(version)
        End Sub

        ''' <summary>
        ''' "1.46b16" gives Major 1, Minor 46, Build 16. "1.47" gives Major 1, Minor 47, Build 0.
        ''' </summary>
        Private Sub parse(version As String)
            Dim minorBuild As String

            ' A version with no dot, such as "-", throws here. isProsimRecent catches it and
            ' returns False.
            Me.Major = CInt(version.Split("."c)(0))
            minorBuild = version.Split("."c)(1)

            If minorBuild.Contains("b") Then
                Me.Build = CInt(minorBuild.Split("b"c)(1))
                Me.Minor = CInt(minorBuild.Split("b"c)(0))
            Else
                Minor = CInt(minorBuild)
                Build = 0
            End If
        End Sub
    End Structure

#Region "classVariables"
    Private _isRunning As Boolean

    ''' <summary>
    ''' Must contain a dot. The part after a "b" is taken as the build.
    ''' </summary>
    Private versionCheck As String = "1.46b16"
    Private Shared strIP As String

    Private allDataRefs As New Dictionary(Of String, DataRefDescription)
    Private allFailures As New Dictionary(Of String, Failure)
    Private activeFailures As New ArrayList
    Public airDataRefs As New Dictionary(Of String, DataRef)

    ''' <summary>
    ''' Must stay above the DataRef fields. Field initializers run in declaration order, and each
    ''' DataRef below is built with this link.
    ''' </summary>
    Private WithEvents link As New ProSimConnect
    Private WithEvents serviceTimer As New Timers.Timer
    Private moduleFrequency As Integer = 0
    Private lastStatus As String
    Private moduleName As String = "PROSIM"
#End Region

    Public Info As _INFO

#Region "dataRefs"
    Private WithEvents noSmoke As New DataRef("system.gates.B_NO_SMOKING_SIGN", link)
    Private WithEvents seatBelt As New DataRef("system.gates.B_SEATBELT_SIGN", link)
    Private WithEvents doors_fwd_entry As New DataRef("doors.fwd_entry", link)
    Private WithEvents doors_aft_entry As New DataRef("doors.aft_entry", link)
    Private WithEvents doors_fwd_service As New DataRef("doors.fwd_service", link)
    Private WithEvents doors_aft_service As New DataRef("doors.aft_service", link)
    Private WithEvents doors_fwd_cargo As New DataRef("doors.fwd_cargo", link)
    Private WithEvents doors_aft_cargo As New DataRef("doors.aft_cargo", link)
    Private WithEvents gearDown As New DataRef("aircraft.gearDown", link)
    Private WithEvents onGround As New DataRef("aircraft.ground", link)
    Private WithEvents eng1Running As New DataRef("aircraft.engine1.running", link)
    Private WithEvents eng2Running As New DataRef("aircraft.engine2.running", link)
    Private WithEvents simConnected As New DataRef("simulator.connected", link)
    Private WithEvents groundPower As New DataRef("groundservice.groundpower", link)
    Private WithEvents groundAir As New DataRef("groundservice.pneumatic", link)

    Private WithEvents FMSOrigin As New DataRef("aircraft.fms.origin", link)
    Private WithEvents FMSDestination As New DataRef("aircraft.fms.destination", link)
    Private WithEvents FMSFlightNumber As New DataRef("aircraft.fms.flightNumber", link)

    Public CG As New DataRef("aircraft.balance.MAC", link)

#End Region


    Public ReadOnly Property isRunning As Boolean
        Get
            Return _isRunning
        End Get
    End Property

    Public doors As clsDoors

#Region "dataRef events"
    Private Sub paxSigns_onDataChange() Handles noSmoke.onDataChange, seatBelt.onDataChange
        ' A change to one sign is ignored until the other sign has a value, so the IFE never gets
        ' a half-known pair.
        If Not IsNothing(noSmoke.value) And Not IsNothing(seatBelt.value) Then
            mySYS.log.addlog("PAXSIGNS_CHANGED", clsLog2.Level.DEBUG, moduleName)
            clsIFE.setSigns(CBool(seatBelt.value), CBool(noSmoke.value))
        End If
    End Sub

    Private Sub groundService_onDataChange() Handles groundPower.onDataChange, groundAir.onDataChange
        ' Sends only once both ground refs report DataRefState 2 and both have values. Data is
        ' power then air as digits: power on and air off gives "10".
        If (groundPower.DataRefState = 2 And groundAir.DataRefState = 2) AndAlso (Not IsNothing(groundAir.value) And Not IsNothing(groundPower.value)) Then
            Dim packet As clsMessages.dataPacket
            packet.data = CStr(If(CBool(groundPower.value), 1, 0)) & CStr(If(CBool(groundAir.value), 1, 0))
            packet.ProSimMessageID = "service.data.groundservice"
            mySYS.prosim.sendDataPacket2CDU(packet)
        End If
    End Sub

    Private Sub entryDoors_onDataChange() Handles doors_fwd_entry.onDataChange, doors_aft_entry.onDataChange
        If Not IsNothing(doors_aft_entry.value) And Not IsNothing(doors_fwd_entry.value) Then
            ' Reports closed only when both entry doors are closed. The DOORSCLOSED gate event
            ' fires on every change that leaves both closed.
            If doors_aft_entry.value Or doors_fwd_entry.value Then
                mySYS.log.addlog("ENTRY_DOORS_OPENED", clsLog2.Level.DEBUG, moduleName)
            Else
                mySYS.log.addlog("ENTRY_DOORS_CLOSED", clsLog2.Level.DEBUG, moduleName)
                clsGateMonitor.clsStatus.instance.fromEvent(clsGateMonitor.gateEvents.DOORSCLOSED)
            End If
        End If
    End Sub

    Private Sub serviceDoors_onDataChange() Handles doors_fwd_service.onDataChange, doors_aft_service.onDataChange
        If Not IsNothing(doors_aft_service.value) And Not IsNothing(doors_fwd_service.value) Then
            If doors_aft_service.value Or doors_fwd_service.value Then
                mySYS.log.addlog("SERVICE_DOORS_OPENED", clsLog2.Level.DEBUG, moduleName)
            Else
                mySYS.log.addlog("SERVICE_DOORS_CLOSED", clsLog2.Level.DEBUG, moduleName)
            End If
        End If
    End Sub

    Private Sub cargoDoors_onDataChange() Handles doors_fwd_cargo.onDataChange, doors_aft_cargo.onDataChange
        If Not IsNothing(doors_aft_cargo.value) And Not IsNothing(doors_fwd_cargo.value) Then
            If doors_aft_cargo.value Or doors_fwd_cargo.value Then
                mySYS.log.addlog("CARGO_DOORS_OPENED", clsLog2.Level.DEBUG, moduleName)
            Else
                mySYS.log.addlog("CARGO_DOORS_CLOSED", clsLog2.Level.DEBUG, moduleName)
            End If
        End If
    End Sub

    Private Sub onGround_onDataChange() Handles onGround.onDataChange
        If Not IsNothing(onGround.value) Then
            If onGround.value Then
                mySYS.log.addlog("ON_GROUND", clsLog2.Level.DEBUG, moduleName)
            Else
                mySYS.log.addlog("OFF_GROUND", clsLog2.Level.DEBUG, moduleName)
            End If
        End If
    End Sub

    Private Sub gearDown_onDataChange() Handles gearDown.onDataChange
        If Not IsNothing(gearDown.value) Then
            If gearDown.value Then
                mySYS.log.addlog("GEAR_DOWN", clsLog2.Level.DEBUG, moduleName)
            Else
                mySYS.log.addlog("GEAR_UP", clsLog2.Level.DEBUG, moduleName)
            End If
        End If
    End Sub

    Private Sub simConnected_onDataChange() Handles simConnected.onDataChange
        If Not IsNothing(simConnected.value) Then
            If simConnected.value Then
                mySYS.log.addlog("SIM_CONNECTED", clsLog2.Level.DEBUG, moduleName)
                ' Writes go to the instance held in mySYS.prosim, not to Me.
                mySYS.prosim.Info.status = mdlUtils.STATUS.OK
                mySYS.prosim.Info.message = ""
            Else
                mySYS.log.addlog("SIM_DISCONNECTED", clsLog2.Level.DEBUG, moduleName)
                mySYS.prosim.Info.status = mdlUtils.STATUS.WARN
                mySYS.prosim.Info.message = "SIM NOT RUNNING"
            End If
        End If
    End Sub

    Private Sub fmsRoute_onDataChange() Handles FMSOrigin.onDataChange, FMSDestination.onDataChange
        If Not IsNothing(FMSDestination.value) And Not IsNothing(FMSOrigin.value) Then
            Dim packet As clsMessages.dataPacket
            ' Origin and destination are joined with no separator: "EGLL" and "LEMD" give
            ' "EGLLLEMD". The packet goes to the data buffer, not straight to the CDU.
            packet.data = FMSOrigin.value & FMSDestination.value
            packet.ProSimMessageID = "aoc.data.fms"
            mySYS.messages.send2DataBuffer(packet)
        End If
    End Sub
#End Region

    Sub New()

        _isRunning = False
        Info.status = mdlUtils.STATUS.FAIL
        Info.version = "-"
        Info.correctFolder = False
        Info.correctACARSProfile = False

        mySYS.log.addlog("Loading Prosim module", clsLog2.Level.INFO, moduleName)
        ' The address is read once here. connect and the connection logs use this copy, while
        ' lblStatus and the HTTP calls read config each time.
        strIP = mySYS.config.getConfig("ProSim737.IPAddress")

        initializeAirDataVars()

        AddHandler ArmedFailure.onNew, AddressOf failure_onNew

        doors = New clsDoors

        If fileExists(mySYS.config.getConfig("ProSim737.Folder") & "\prosim737.exe") = False Then
            mySYS.log.addlog("Prosim737.exe NOT found!", clsLog2.Level.WARN, moduleName)
            Info.message &= vbCrLf & "PROSIM.EXE not found!"

            ' A background thread keeps the modal box from blocking construction. IsBackground
            ' lets the process exit while the box is still open.
            Dim tProsimNotFound As New Threading.Thread(AddressOf _prosimNotFound)
            tProsimNotFound.IsBackground = True
            tProsimNotFound.Start()
            Info.correctFolder = False
        Else
            Info.correctFolder = True
            mySYS.log.addlog("Prosim737.exe found!", clsLog2.Level.INFO, moduleName)
        End If

        ' Runs even when prosim737.exe was not found. It shows its own message boxes and sets
        ' correctACARSProfile.
        CheckACARSProfile()

    End Sub

    ''' <summary>
    ''' SystemModal keeps the box above other windows, because it is raised from a background
    ''' thread.
    ''' </summary>
    Private Sub _prosimNotFound()
        MsgBox("Prosim.exe not found in folder " & vbCrLf & mySYS.config.getConfig("ProSim737.Folder") & vbCrLf & "Check config!", MsgBoxStyle.SystemModal)
    End Sub

    Private Sub initializeAirDataVars()
        Try
            mySYS.log.addlog("Populating AirData dataRefs", clsLog2.Level.DEBUG, moduleName)

            airDataRefs.Clear()
            addVar("aircraft.altitude")
            addVar("aircraft.speed.ground")
            addVar("aircraft.heading.true")
            addVar("aircraft.latitude")
            addVar("aircraft.longitude")
            addVar("aircraft.temperature.oat")

        Catch ex As Exception
            mySYS.log.addlog("Error Initializing AirData Vars: " & ex.ToString, clsLog2.Level.FATAL, moduleName)
        End Try

    End Sub

    Sub addVar(name As String)
        Try
            ' Dictionary.Add throws on a duplicate name. The error is logged and the first DataRef
            ' is kept.
            airDataRefs.Add(name, New DataRef(name, link))
        Catch ex As Exception
            mySYS.log.addlog(String.Format("Unable to add {0}: ", name) & ex.ToString, clsLog2.Level.ERROR, moduleName)
        End Try
    End Sub

#Region "loadDataRefs"
    Private Sub loadDataRefs()
        Try
            mySYS.log.addlog("Populating dataRefs", clsLog2.Level.DEBUG, moduleName)
            allDataRefs.Clear()


            ' A duplicate name throws out of the loop. The catch logs it and keeps the refs added
            ' so far.
            For Each dataRef As DataRefDescription In link.getDataRefDescriptions
                allDataRefs.Add(dataRef.Name, dataRef)
            Next

        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, moduleName)
        End Try
    End Sub
#End Region

    Private Sub loadFailures()
        Try
            Dim strTemp As String
            mySYS.log.addlog("Populating failures", clsLog2.Level.DEBUG, moduleName)
            allFailures.Clear()

            For Each Failure In link.getFailures
                strTemp = ""
                ' Failures are keyed by name. On a duplicate the first one is kept and the details
                ' of both are logged.
                If allFailures.ContainsKey(Failure.name) Then
                    strTemp = vbCrLf & "Duplicated entry: " & Failure.id & " | " & Failure.name & " | " & Failure.description
                    strTemp = strTemp & vbCrLf & "Duplicated with: " & allFailures.Item(Failure.name).id & " | " & allFailures.Item(Failure.name).name & " | " & allFailures.Item(Failure.name).description
                    mySYS.log.addlog(strTemp, clsLog2.Level.WARN, moduleName)
                Else
                    allFailures.Add(Failure.name, Failure)
                End If
            Next

        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, moduleName)
        End Try
    End Sub

    Private Function isValidDataRef(dataRef As String) As Boolean

        Try
            If allDataRefs.ContainsKey(dataRef) Then Return True Else Return False

        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, moduleName)
            Return False
        End Try
    End Function

    Private Function setDataRef(dataRef As String, value As String, request As String) As String

        Try
            If isValidDataRef(dataRef) Then
                If allDataRefs.Item(dataRef).CanWrite Then
                    Dim newDataRef As New DataRef(dataRef, link)
                    ' Only the text "true", in any case, writes True. Every other value, including
                    ' "1", writes False.
                    newDataRef.value = (value.ToLower() = "true")
                    Return clsXML.success(request, newDataRef.value)
                Else
                    Return clsXML.fromError(191, request, "", "DataRef (" & dataRef & ") is read only!")
                End If
            Else
                Return clsXML.fromError(192, request, "", "DataRef (" & dataRef & ") doesn not exist!")
            End If

        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, moduleName)
            Return clsXML.fromException(ex, request, True)
        End Try

    End Function

    Private Function getDataRef(dataRefs() As String, request As String) As String
        Try

            ' Two or more names give one CSV line with "-" for each unknown name, e.g.
            ' "aircraft.altitude,bad" gives the altitude value followed by ",-". A single unknown
            ' name returns error 192 instead. An empty array throws and returns exception XML.
            If dataRefs.Count > 1 Then
                Dim datarefs_values As New ArrayList

                For Each s In dataRefs
                    datarefs_values.Add(If(isValidDataRef(s), link.ReadDataRef(s), "-"))
                Next

                Return clsXML.success(request, String.Join(",", datarefs_values.ToArray()))
            Else
                If isValidDataRef(dataRefs(0)) Then
                    Return clsXML.success(request, link.ReadDataRef(dataRefs(0)))
                Else
                    Return clsXML.fromError(192, request, "", "DataRef (" & dataRefs(0) & ") doesn not exist!")
                End If
            End If
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, moduleName)
            Return clsXML.fromException(ex, request, True)
        End Try
    End Function

    Private Function isProsimRecent() As Boolean
        Try

            Dim curME As New ProsimVersion(Info.version)
            Dim minME As New ProsimVersion(versionCheck)


            ' Compares Major, then Minor, then Build. A version equal to versionCheck counts as
            ' recent.
            If curME.Major > minME.Major Then Return True
            If curME.Major = minME.Major Then
                If curME.Minor > minME.Minor Then Return True
                If curME.Minor = minME.Minor Then
                    If curME.Build >= minME.Build Then Return True

                    Return False
                End If

                Return False
            End If

            Return False

        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, moduleName)
            Return False
        End Try
    End Function

    Sub connect()

        Try
            ' A failed connection is only logged. On success the link raises onConnect, which does
            ' the setup.
            link.Connect(strIP, True)
        Catch ex As Exception
            mySYS.log.addlog("ProSim not running!", clsLog2.Level.WARN, moduleName)
        End Try
    End Sub

    ''' <summary>
    ''' Order matters. The version must be read before isProsimRecent, and both dictionaries must be
    ''' loaded before _isRunning lets ProcessHTTPRequest use them.
    ''' </summary>
    Private Sub onConnect() Handles link.onConnect
        Try
            Info.version = link.ReadDataRef("system.version")
            mySYS.log.addlog(String.Format("Connected to ProSim (Version: {0}) on {1}!", Info.version, strIP), clsLog2.Level.INFO, moduleName)

            loadDataRefs()
            loadFailures()

            If isProsimRecent() = True Then
                Info.status = mdlUtils.STATUS.OK
            Else
                Dim strTemp As String = "Incorrect ProSim version." & vbCrLf _
                    & "Current: " & Info.version & vbCrLf _
                    & "Required: " & versionCheck

                ' An old version still connects and sets _isRunning. Only the status and the
                ' message flag it.
                Info.status = mdlUtils.STATUS.WARN
                Info.message = "INCORRECT VERSION"

                mySYS.log.addlog(strTemp, clsLog2.Level.WARN, moduleName)
            End If

            _isRunning = True
            doors.setDoorsDictionary()

            mySYS.FMS.connectFMS()

            initializeProsim()

        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, moduleName)
        End Try
    End Sub

    Private Sub onDisconnect() Handles link.onDisconnect
        mySYS.log.addlog("Connection lost to ProSim on " & strIP & "!", clsLog2.Level.WARN, moduleName)
        Info.version = "-"
        Info.status = mdlUtils.STATUS.FAIL
        ' Status 2 makes send2CDU and sendDataPacket2CDU return False without sending anything.
        _isRunning = False

        mySYS.FMS.disconnectFMS()
    End Sub


    ''' <summary>
    ''' Each armed failure gets its own remove handler, so listActiveFailures shows only failures
    ''' that are still armed.
    ''' </summary>
    Private Sub failure_onNew(failure As ArmedFailure)
        AddHandler failure.onRemove, AddressOf failure_OnRemove
        activeFailures.Add(failure)
    End Sub

    Private Sub failure_OnRemove(failure As ArmedFailure)
        activeFailures.Remove(failure)
    End Sub

#Region "CheckACARSProfile"
    ''' <summary>
    ''' Returns True only when both ACARS files exist and config.xml selects ProSimUtils. Any read
    ''' error, including a missing acars node, goes to handleException and returns False.
    ''' </summary>
    Public Function CheckACARSProfile() As Boolean
        Dim procDir As String = mySYS.config.getConfig("ProSim737.Folder")
        Dim pathXML As String = procDir & "\config.xml"
        Dim ACARSProfile As String = ""
        Dim UtilsFound As Boolean = False

        Try
            Dim pathUtilsFile As String = procDir & "\ACARS\ProSimUtils.xml"
            Dim pathMenuFile As String = procDir & "\ACARS\menu.xml"

            'first check if UTILS xml file and menu.xml files exist
            If (File.Exists(pathUtilsFile) = True And File.Exists(pathMenuFile) = True) Then
                mySYS.log.addlog("XML ACARS files found inside ProSim737 systems ACARS directory!", clsLog2.Level.DEBUG, moduleName)
                UtilsFound = True
            Else
                mySYS.log.addlog("One or more XML ACARS files were NOT found inside ProSim737 systems ACARS directory!", clsLog2.Level.WARN, moduleName)
                MsgBox("You need to install XML ACARS files first!", , "WARNING")
                ' correctACARSProfile is left unchanged, which is False after New.
                Return False
            End If

            'if we found UTILS file, then we can move on to check ACARS Profile
            Dim xmlDoc As New System.Xml.XmlDocument
            xmlDoc.Load(pathXML)
            Dim node As System.Xml.XmlNode
            Dim root = xmlDoc.DocumentElement
            node = root.SelectSingleNode("/config/acars")


            'ACARS Profile
            If IsNothing(node.Attributes("profile")) Then
                mySYS.log.addlog("Could not read XML: " & pathXML, clsLog2.Level.ERROR, moduleName)
                Return False
            End If
            ACARSProfile = node.Attributes("profile").InnerText
            ' Option Compare Text makes this = case-insensitive, so "prosimutils" also matches.
            If ACARSProfile = "ProSimUtils" Then
                mySYS.log.addlog("ProSimUtils is selected in config", clsLog2.Level.DEBUG, moduleName)
                Info.correctACARSProfile = True
                Return True
            Else
                'check if ACARS is selected for ProsimUtils, if XML files are found
                If UtilsFound = True Then
                    MsgBox("Please select ProSimUtils profile from Prosim->Configuration->ACARS" & vbCrLf & "Restart ProSim737", , "WARNING")
                    mySYS.log.addlog("ProSimUtils is not selected in Prosim Config", clsLog2.Level.WARN, moduleName)
                    Info.correctACARSProfile = False
                    Return False
                End If
            End If

            Return True

        Catch ex As Exception
            handleException(ex, moduleName, "CheckACARSProfile: Unable to read config.xml to get ACARS Profile selected (" & pathXML & ")")
            Return False
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Replaces any existing PROSIMUTILS route with this one. validateRoute and acceptRoute query
    ''' that same fixed name.
    ''' </summary>
    Function saveRouteToCompanyRoutes(route As String) As Boolean
        Try
            Dim companyRoutesFile As String = mySYS.config.getConfig("ProSim737.Folder") & "\" & "companyroutes.xml"

            If IO.File.Exists(companyRoutesFile) Then mySYS.log.addlog("Company Routes file found!", clsLog2.Level.VERB, moduleName) Else mySYS.log.addlog(String.Format("Company Routes file NOT found ({0})!", companyRoutesFile), clsLog2.Level.ERROR, moduleName) : Return False

            Dim xmlDoc As New System.Xml.XmlDocument
            xmlDoc.Load(companyRoutesFile)
            Dim root = xmlDoc.DocumentElement
            Dim xNode = root.SelectSingleNode("/companyroutes")

            For Each x As Xml.XmlNode In xNode
                ' Option Compare Text makes this match case-insensitive. A child without a name
                ' attribute throws here, so the file is not saved and False is returned.
                If x.Attributes("name").Value = "PROSIMUTILS" Then xNode.RemoveChild(x)
            Next

            Dim xElem As System.Xml.XmlElement = xmlDoc.CreateElement("route")
            xElem.SetAttribute("name", "PROSIMUTILS")
            xElem.InnerText = route
            xNode.AppendChild(xElem)

            'save route into CompanyRoutes.xml file
            xmlDoc.Save(companyRoutesFile)
            mySYS.log.addlog("SAVED ROUTE: " & route, clsLog2.Level.DEBUG, moduleName)
            ' Blocks the caller for three seconds before reporting success.
            Threading.Thread.Sleep(3000)
            Return True
        Catch ex As Exception
            mySYS.log.addlog("Unable to save route to companyRoutes file: " & vbCrLf & ex.ToString, clsLog2.Level.FATAL, moduleName)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 when the route has legs, 1 when it exists with no legs, 2 when ProSim reports no
    ''' success, and 99 on any network or XML error, including a missing success node.
    ''' </summary>
    Function validateRoute() As Integer
        Try
            mySYS.log.addlog("Validating company file route...", clsLog2.Level.DEBUG, moduleName)
            Dim URL As String = String.Format("http://{0}:{1}/{2}", mySYS.config.getConfig("ProSim737.IPAddress"), mySYS.config.getConfig("ProSim737.Port"), "xml?query=companyRoute&route=PROSIMUTILS")
            Dim results As String = mdlUtils.getHTML(URL, True)

            Dim xmlDoc As New System.Xml.XmlDocument
            xmlDoc.LoadXml(results)
            Dim root = xmlDoc.DocumentElement
            Dim xNode = root.SelectSingleNode("/root")

            Dim isSuccess As Boolean = CBool(xNode.SelectSingleNode("success").InnerText)
            If isSuccess Then
                If xNode.SelectNodes("answer/route/legs").Count > 0 Then
                    mySYS.log.addlog("ROUTE VALID", clsLog2.Level.DEBUG, moduleName)
                    Return 0
                Else
                    mySYS.log.addlog("ROUTE WITH INVALID WAYPOINTS", clsLog2.Level.WARN, moduleName)
                    Return 1
                End If
            Else
                mySYS.log.addlog("ROUTE NOT FOUND", clsLog2.Level.ERROR, moduleName)
                Return 2
            End If
        Catch ex As Exception
            mySYS.log.addlog("Unable to validate route " & ex.ToString, clsLog2.Level.FATAL, moduleName)
            Return 99
        End Try
    End Function

    ''' <summary>
    ''' There is no Try block, so a network or XML error propagates to the caller.
    ''' </summary>
    Function acceptRoute() As Boolean
        mySYS.log.addlog("Route valid, loading route into FMS...", clsLog2.Level.DEBUG, moduleName)
        Dim URL As String = String.Format("http://{0}:{1}/{2}", mySYS.config.getConfig("ProSim737.IPAddress"), mySYS.config.getConfig("ProSim737.Port"), "xml?query=companyRoute&load=PROSIMUTILS")
        Dim results As String = mdlUtils.getHTML(URL, True)

        Dim xmlDoc As New System.Xml.XmlDocument
        xmlDoc.LoadXml(results)
        Dim root = xmlDoc.DocumentElement
        Dim xNode = root.SelectSingleNode("/root")

        Dim isSuccess As Boolean = CBool(xNode.SelectSingleNode("success").InnerText)
        If isSuccess Then
            mySYS.log.addlog("LOAD OK", clsLog2.Level.DEBUG, moduleName)
            Return True
        Else
            mySYS.log.addlog("LOAD FAIL", clsLog2.Level.ERROR, moduleName)
            Return False
        End If
    End Function

    'send a DataLinkMessage
    Function send2CDU(msg As clsMessages.DataLinkMessage) As Boolean
        Try
            mySYS.log.addlog("Sending message to CDU: " & msg.rawContent, clsLog2.Level.INFO, moduleName)

            ' Activity is registered before the status check, so even a refused send counts as
            ' activity.
            frmConfig.registerActivity("")

            If mySYS.prosim.Info.status = mdlUtils.STATUS.FAIL Then Return False

            ' Only the content is encoded. ProSimMessageID goes into the URL as it is.
            Dim newMessage As String = System.Web.HttpUtility.UrlEncode(msg.rawContent)
            Dim URL As String = String.Format("http://{0}:{1}/xml?query=acars&type=uplink&message={2}&content={3}", mySYS.config.getConfig("ProSim737.IPAddress"), mySYS.config.getConfig("ProSim737.Port"), msg.ProSimMessageID, newMessage)

            Dim data As String = ""

            Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(URL)
            Using response As System.Net.WebResponse = request.GetResponse, responseStream As StreamReader = New StreamReader(response.GetResponseStream)
                data = responseStream.ReadToEnd()
            End Using

            mySYS.log.addlog(data, clsLog2.Level.DEBUG, moduleName)

            ' Only an explicit false success fails. Any other reply, including an empty one,
            ' counts as sent.
            If data.ToUpper.Contains("<SUCCESS>FALSE</SUCCESS>") Then
                mySYS.log.addlog("MESSAGE NOT SENT!", clsLog2.Level.ERROR, moduleName)
                Return False
            Else
                mySYS.log.addlog("Message sent!", clsLog2.Level.DEBUG, moduleName)
                Return True
            End If

        Catch ex As Exception
            mySYS.log.addlog("Unable to send message to ProSimCDU: " & ex.ToString, clsLog2.Level.FATAL, moduleName)
            Return False
        End Try
    End Function

    'send DataPacket
    Function sendDataPacket2CDU(msg As clsMessages.dataPacket) As Boolean
        Try
            mySYS.log.addlog("Sending data packet: " & msg.data, clsLog2.Level.INFO, moduleName)

            If mySYS.prosim.Info.status = mdlUtils.STATUS.FAIL Then Return False

            ' Unlike send2CDU, the data is not URL-encoded, so packet data must already be
            ' URL-safe.
            Dim URL As String = String.Format("http://{0}:{1}/xml?query=acars&type=uplink&message={2}&content={3}", mySYS.config.getConfig("ProSim737.IPAddress"), mySYS.config.getConfig("ProSim737.Port"), msg.ProSimMessageID, msg.data)
            Dim data As String = ""

            Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(URL)
            Using response As System.Net.WebResponse = request.GetResponse, responseStream As StreamReader = New StreamReader(response.GetResponseStream)
                data = responseStream.ReadToEnd()
            End Using

            mySYS.log.addlog(data, clsLog2.Level.DEBUG, moduleName)

            ' As in send2CDU, any reply other than an explicit false success counts as sent.
            If data.ToUpper.Contains("<SUCCESS>FALSE</SUCCESS>") Then
                mySYS.log.addlog("DATA PACKET NOT SENT!", clsLog2.Level.ERROR, moduleName)
                Return False
            Else
                mySYS.log.addlog("Data packet sent!", clsLog2.Level.DEBUG, moduleName)
                Return True
            End If

        Catch ex As Exception
            mySYS.log.addlog("Unable to send data packet to ProSimCDU: " & ex.ToString, clsLog2.Level.FATAL, moduleName)
            Return False
        End Try
    End Function

    Function ProcessHTTPRequest(request As Uri) As clsWebServer.httpResponse
        Dim fResponse As New clsWebServer.httpResponse With {
            .ContentType = "text/xml"
        }

        Try
            ' Error codes: 150 not connected, 9001 no command key, 9002 unknown command, 199
            ' failed parameter check. setDataRef and getDataRef add 191 for read-only and 192 for
            ' an unknown name.
            If isRunning Then
                If mdlUtils.validKey("command", request) = False Then
                    fResponse.ResponseString = clsXML.fromError(ErrorID.missing_command, request.ToString, "", "")
                    Return fResponse
                End If

                Dim query As System.Collections.Specialized.NameValueCollection = System.Web.HttpUtility.ParseQueryString(request.Query)

                '' command
                Dim strCommand As String = query.Get("command")

                Select Case strCommand.ToLower
                    Case "readdataref"
                        Dim r = mdlUtils.validateHTTPRequest(request, {"dataref"}, False, True)

                        If r("result") = "True" Then
                            If r("dataref").Contains(",") Then
                                'if only aircraft.latitude show string, if two or more, show CSV
                                fResponse.ResponseString = getDataRef(r("dataref").Split(","c), request.ToString)
                            Else
                                fResponse.ResponseString = getDataRef({r("dataref")}, request.ToString)
                            End If
                        Else
                            fResponse.ResponseString = clsXML.fromError(ErrorID.missing_paramater, request.ToString, "", r("errorMessage"))
                        End If
                    Case "writedataref"
                        Dim r = mdlUtils.validateHTTPRequest(request, {"dataref", "value"}, False, True)

                        If r("result") = "True" Then
                            fResponse.ResponseString = setDataRef(r("dataref"), r("value"), request.ToString)
                        Else
                            fResponse.ResponseString = clsXML.fromError(ErrorID.missing_paramater, request.ToString, "", r("errorMessage"))
                        End If
                    Case "listdatarefs"
                        Dim k As String = "<pre>"
                        For Each dataRef As KeyValuePair(Of String, DataRefDescription) In allDataRefs
                            With dataRef.Value
                                k &= String.Format("{0} | {1} | {2}", .Name, .Description, .DataType) & vbCrLf
                            End With
                        Next

                        fResponse.ResponseString = k
                        ' The output is an unclosed pre block with one "name | description | type"
                        ' line per ref.
                        fResponse.ContentType = "text/html"
                    Case "activefailures"
                        fResponse.ResponseString = listActiveFailures()
                        fResponse.ContentType = "text/html"
                    Case Else
                        fResponse.ResponseString = clsXML.fromError(ErrorID.invalid_command, request.ToString, "", "")
                End Select
            Else
                fResponse.ResponseString = clsXML.fromError(150, request.ToString, "", "")
            End If
            Return fResponse
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, moduleName)
            fResponse.ResponseString = clsXML.fromException(ex, request.ToString, True)
            Return fResponse
        End Try

    End Function

    Private Sub initializeProsim()
        Try
            Dim initMessage As New clsACARS.clsINIT
            initMessage.UpdateInit()
            Dim initMessage_Content As String = initMessage.getInitString()
            mySYS.log.addlog("Sending Initialization: " & initMessage_Content, clsLog2.Level.INFO, moduleName)

            ' The init string goes into the URL unencoded.
            getHTML("http://" & mySYS.config.getConfig("ProSim737.IPAddress") & ":" & mySYS.config.getConfig("ProSim737.Port") & "/xml?query=acars&type=uplink&message=technical.response.initialize&content=" & initMessage_Content, True)

        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, moduleName)
        End Try
    End Sub

    Private Function listActiveFailures() As String
        Try
            Dim strTemp As New StringBuilder

            ' One line per Failure inside each armed failure. On error the exception text itself
            ' becomes the response body.
            For Each Failure As ArmedFailure In activeFailures
                For Each f As Failure In Failure.failures
                    strTemp.AppendLine(f.description)
                Next
            Next

            Return "<pre>" & strTemp.ToString

        Catch ex As Exception
            Return ex.ToString

        End Try
    End Function

#Region "Doors Operation Code"
    ''' <summary>
    ''' Maps simulator door numbers from doorMappings.xml to one or more ProSim door refs. The names
    ''' in the file must match the keys set in setDoorsDictionary.
    ''' </summary>
    Public Class clsDoors

        Private moduleName As Object = "PROSIM.DOORS"
        Sub New()
            loadDoorMappings()
        End Sub
        ''' <summary>
        ''' This is declared after New, but VB runs all field initializers before the constructor
        ''' body, so mappings and doors already exist when loadDoorMappings runs.
        ''' </summary>
        Private mappings As New Dictionary(Of Integer, ArrayList)
        Public doors As New Dictionary(Of String, ProSimSDK.DataRef)

        ''' <summary>
        ''' Until this runs after connect, doors is empty and commandDoor only logs errors.
        ''' </summary>
        Sub setDoorsDictionary()
            'This sub is called AFTER prosim is connected to update reference to the current KEY's NEW VALUE. KEY remains the same but VALUE is updated. Startup List of doors.
            doors.Clear()
            doors.Add("FWD_ENTRY", mySYS.prosim.doors_fwd_entry)
            doors.Add("AFT_ENTRY", mySYS.prosim.doors_aft_entry)
            doors.Add("FWD_SERVICE", mySYS.prosim.doors_fwd_service)
            doors.Add("AFT_SERVICE", mySYS.prosim.doors_aft_service)
            doors.Add("FWD_CARGO", mySYS.prosim.doors_fwd_cargo)
            doors.Add("AFT_CARGO", mySYS.prosim.doors_aft_cargo)

        End Sub
        Sub loadDoorMappings()
            Try
                Dim doorMappingsFile As String = System.Windows.Forms.Application.StartupPath & "\config\doorMappings.xml"

                ' A missing file leaves mappings empty, so commandDoor finds no id and only logs.
                If Not fileExists(doorMappingsFile) Then
                    mySYS.log.addlog("Door mappings file not found", clsLog2.Level.ERROR, moduleName)
                    Exit Sub
                End If

                mappings.Clear()

                Dim xString As String = System.IO.File.ReadAllText(doorMappingsFile)
                Dim doorList As List(Of XElement) = System.Xml.Linq.XDocument.Parse(xString).Element("mappings").Elements.ToList

                For Each door In doorList
                    For Each d As XElement In door.Elements.ToList
                        mySYS.log.addlog(String.Format("Door mapping FS: {0} => PROSIM: {1}", door.Attribute("id").Value, d.Attribute("name").Value), clsLog2.Level.DEBUG, moduleName)

                        'Add to array duplicating if necessary
                        If Not mappings.ContainsKey(door.Attribute("id").Value) Then
                            mappings.Add(door.Attribute("id").Value, New ArrayList)
                        End If

                        'Add to list of doors to command when FS door is opened or closed
                        mappings(door.Attribute("id").Value).Add(d.Attribute("name").Value)
                    Next
                Next

            Catch ex As Exception
                mySYS.log.addlog("Error mapping doors: " & ex.ToString, clsLog2.Level.FATAL, moduleName)
            End Try

        End Sub
        Sub commandDoor(door As Integer, command As Boolean)

            Dim currentDoor As String
            Try
                ' The config text is converted to Boolean. A value that cannot convert throws and
                ' is logged.
                If mySYS.config.getConfig("ProSim737.SyncDoors") Then
                    ' The file id is door + 1, so door 0 uses id 1. An unmapped id, or a name
                    ' missing from doors, throws and is only logged.
                    For Each currentDoor In mappings.Item(door + 1)
                        doors.Item(currentDoor).value = command
                        mySYS.log.addlog(String.Format("Setting door {0}: {1}", currentDoor, command), clsLog2.Level.DEBUG, moduleName)
                    Next
                End If

            Catch ex As Exception
                mySYS.log.addlog(String.Format("Error commanding door {0} to {1}: {2}", door, command, ex.ToString), clsLog2.Level.FATAL, moduleName)
            End Try
        End Sub

    End Class

#End Region

End Class
