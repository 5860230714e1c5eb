Option Compare Text

Imports System.Web.HttpUtility
Imports Microsoft.Win32

Public Class clsTOPCAT
    Shared moduleName As String = "TOPCAT"
#Region "Structures"

    Public Structure TOInfo
        Public airport As String
        Public runway As String
        Public aircraft As String
        Public aircond As String
        Public flaps As String
        Public TOW As String
        Public MTOW As String
        Public thrust As String
        Public antiice As String
        Public runwaycond As String
        Public windspeed As String
        Public winddir As String
        Public temperature As String
        Public pressure As String
        Public shortbegin As String
        Public shortend As String
    End Structure

    Public Structure LInfo
        Public airport As String
        Public runway As String
        Public aircraft As String
        Public aircond As String
        Public flaps As String
        Public LW As String
        Public MTOW As String
        Public landingmode As String
        Public brakingmode As String
        Public antiice As String
        Public runwaycond As String
        Public windspeed As String
        Public winddir As String
        Public temperature As String
        Public pressure As String
        Public shortbegin As String
    End Structure



    Public Structure _INFO

        Public reqVersion As String
        Public curVersion As String
        Public validVersion As Boolean
        Public status As Integer
        Public path As String
        Public aircraft As String
        Public DBVersion As String
        Public DBCreated As String
        Public message As String

        ''' <summary>
        ''' Empty aircraft, database and creation fields are left out. The message is appended last,
        ''' with no line break after it.
        ''' </summary>
        Public Function lblStatus() As String

            Dim txt As String = ""
            txt &= "Version: " & curVersion & vbCrLf

            If Not Me.aircraft = "" Then
                txt &= "Aircraft: " & Me.aircraft & vbCrLf
            End If


            If Not DBVersion = "" Then
                txt &= "Database: " & DBVersion & vbCrLf
            End If

            If Not DBCreated = "" Then
                txt &= "Created: " & DBCreated & vbCrLf

            End If
            txt &= message
            Return txt
        End Function


        Public Sub checkVersion()

            Try
                If CInt(Me.curVersion.Split(".")(0)) > CInt(Me.reqVersion.Split(".")(0)) Then
                    Me.validVersion = True

                ElseIf CInt(Me.curVersion.Split(".")(0)) = CInt(Me.reqVersion.Split(".")(0)) Then

                    If CInt(Me.curVersion.Split(".")(1)) > CInt(Me.reqVersion.Split(".")(1)) Then
                        Me.validVersion = True
                    ElseIf CInt(Me.curVersion.Split(".")(1)) = CInt(Me.reqVersion.Split(".")(1)) Then

                        If CInt(Me.curVersion.Split(".")(2)) >= CInt(Me.reqVersion.Split(".")(2)) Then
                            Me.validVersion = True
                        Else
                            Me.validVersion = False
                        End If
                    End If
                Else
                    Me.validVersion = False
                End If

            Catch ex As Exception
                handleException(ex, moduleName, "checkVersion")
                Me.validVersion = False
            End Try


        End Sub

    End Structure


    Public Structure aircraft


        Public result As Boolean
        Public ID As Integer
        Public registration As String
        Public longName As String
        Public engines As String
        Public shortName As String
        Public SELCAL As String
        Public cabinLayout As String

        Public PAX As String
        Public wingParams() As Double
        Public cargoCapacity As mdlUtils.Weight
        Public fuelCapacity As mdlUtils.Weight
        Public fuelTanks As Dictionary(Of Integer, String)
        Public weights As _weights
        Public balance As _balance

        Public cargoStations As Dictionary(Of String, clsWeightAndBalance.Station)
        Public paxStations As Dictionary(Of String, clsWeightAndBalance.Station)
        Public fuelStations As Dictionary(Of String, clsWeightAndBalance.Station)


        Public Structure _weights

            Public DOW As mdlUtils.Weight
            Public MZFW As mdlUtils.Weight
            Public MTOW As mdlUtils.Weight
            Public MLW As mdlUtils.Weight
        End Structure

        Public Structure _balance
            Public EW As mdlUtils.Weight
            Public arm As Double
        End Structure
        ''' <summary>
        ''' Each line is a tab-separated key followed by its option values. Only the values after
        ''' the key are copied into the array for that key.
        ''' </summary>
        Public Sub loadTakeoffData(ByVal data() As String)
            Try

                For Each line As String In data
                    line = line.ToUpper
                    Dim parts() As String = line.Split(vbTab)

                    ' Contains rather than an exact match still finds the key when the line keeps
                    ' its leading line feed. Upper-casing first means the file's key case does not
                    ' matter. A key that appears twice keeps only its last line's values.
                    If parts(0).Contains("RUNWAYCOND:") Then
                        ReDim TakeOffData.RunwayCond(parts.Count - 1)
                        For j = 1 To parts.Count - 1
                            TakeOffData.RunwayCond(j - 1) = parts(j)
                        Next
                    End If

                    If parts(0).Contains("FLAPS:") Then
                        ReDim TakeOffData.Flaps(parts.Count - 1)
                        For j = 1 To parts.Count - 1
                            TakeOffData.Flaps(j - 1) = parts(j)
                        Next
                    End If

                    If parts(0).Contains("THRUST:") Then
                        ReDim TakeOffData.Thrust(parts.Count - 1)
                        For j = 1 To parts.Count - 1
                            TakeOffData.Thrust(j - 1) = parts(j)
                        Next
                    End If

                    If parts(0).Contains("AIRCOND:") Then
                        ReDim TakeOffData.Aircond(parts.Count - 1)
                        For j = 1 To parts.Count - 1
                            TakeOffData.Aircond(j - 1) = parts(j)
                        Next
                    End If

                    If parts(0).Contains("ANTIICE:") Then
                        ReDim TakeOffData.AntiIce(parts.Count - 1)
                        For j = 1 To parts.Count - 1
                            TakeOffData.AntiIce(j - 1) = parts(j)
                        Next
                    End If
                Next
                ' OK is set even if none of the keys were present. It is False only when a line
                ' could not be processed.
                TakeOffData.OK = True
            Catch ex As Exception
                handleException(ex, moduleName, "loadTakeoffData")
                TakeOffData.OK = False
            End Try
        End Sub

        Public Sub loadLandingData(ByVal data() As String)
            Try

                For Each line As String In data
                    line = line.ToUpper
                    Dim parts() As String = line.Split(vbTab)

                    If parts(0).Contains("RUNWAYCOND:") Then
                        ReDim LandingData.RunwayCond(parts.Count - 1)
                        For j = 1 To parts.Count - 1
                            LandingData.RunwayCond(j - 1) = parts(j)

                        Next
                    End If

                    If parts(0).Contains("FLAPS:") Then
                        ReDim LandingData.Flaps(parts.Count - 1)
                        For j = 1 To parts.Count - 1
                            LandingData.Flaps(j - 1) = parts(j)

                        Next
                    End If

                    If parts(0).Contains("AIRCOND:") Then
                        ReDim LandingData.Aircond(parts.Count - 1)
                        For j = 1 To parts.Count - 1
                            LandingData.Aircond(j - 1) = parts(j)

                        Next
                    End If

                    If parts(0).Contains("ANTIICE:") Then
                        ReDim LandingData.AntiIce(parts.Count - 1)
                        For j = 1 To parts.Count - 1
                            LandingData.AntiIce(j - 1) = parts(j)

                        Next
                    End If

                    If parts(0).Contains("LANDINGMODE:") Then
                        ReDim LandingData.LandingMode(parts.Count - 1)
                        For j = 1 To parts.Count - 1
                            LandingData.LandingMode(j - 1) = parts(j)
                        Next
                    End If

                    If parts(0).Contains("BRAKINGMODE:") Then
                        ReDim LandingData.BrakingMode(parts.Count - 1)

                        For j = 1 To parts.Count - 1
                            LandingData.BrakingMode(j - 1) = parts(j)

                        Next
                    End If

                Next
                LandingData.OK = True

            Catch ex As Exception
                handleException(ex, moduleName, "loadLandingData")
                LandingData.OK = False
            End Try
        End Sub
        Public TakeOffData As TOData
        Public LandingData As LData


        Public Structure TOData
            Public OK As Boolean
            Public RunwayCond() As String
            Public Flaps() As String
            Public Thrust() As String
            Public Aircond() As String
            Public AntiIce() As String
        End Structure

        Public Structure LData
            Public OK As Boolean
            Public RunwayCond() As String
            Public Flaps() As String
            Public Aircond() As String
            Public AntiIce() As String
            Public LandingMode() As String
            Public BrakingMode() As String
        End Structure
        ''' <summary>
        ''' Expects one tab-separated aircraft line with at least 13 fields. A missing field or a
        ''' non-numeric ID or weight throws, and the method returns False with result False. This
        ''' happens for the error texts that getAircraft returns instead of a line.
        ''' </summary>
        Public Function load(aircraft As String) As Boolean
            Try

                Me.ID = CInt(aircraft.Split(vbTab)(0))
                Me.registration = aircraft.Split(vbTab)(1)
                Me.longName = aircraft.Split(vbTab)(2)
                Me.engines = aircraft.Split(vbTab)(3)
                Me.shortName = aircraft.Split(vbTab)(4)
                Me.SELCAL = aircraft.Split(vbTab)(5)
                Me.cabinLayout = aircraft.Split(vbTab)(6)
                Me.PAX = aircraft.Split(vbTab)(7)
                ' Weights keep only the part before the ".", so "41413.0" becomes 41413 kg.
                Me.cargoCapacity.kg = CInt(aircraft.Split(vbTab)(8).Split(".")(0))
                Me.weights.DOW.kg = CInt(aircraft.Split(vbTab)(9).Split(".")(0))
                Me.weights.MZFW.kg = CInt(aircraft.Split(vbTab)(10).Split(".")(0))
                Me.weights.MTOW.kg = CInt(aircraft.Split(vbTab)(11).Split(".")(0))
                Me.weights.MLW.kg = CInt(aircraft.Split(vbTab)(12).Split(".")(0))

                ' Tank numbers 1 to 11 are the keys the [FUEL] section of the aircraft file refers
                ' to. A tank number outside this range stops that file's loading.
                Me.fuelTanks = New Dictionary(Of Integer, String)
                Me.fuelTanks.Add(1, "Centre Tank")
                Me.fuelTanks.Add(2, "Centre Tank 2")
                Me.fuelTanks.Add(3, "Centre Tank 3")
                Me.fuelTanks.Add(4, "Left Main Tank")
                Me.fuelTanks.Add(5, "Left Aux Tank")
                Me.fuelTanks.Add(6, "Left Tip Tank")
                Me.fuelTanks.Add(7, "Right Main Tank")
                Me.fuelTanks.Add(8, "Right Aux Tank")
                Me.fuelTanks.Add(9, "Right Tip Tank")
                Me.fuelTanks.Add(10, "External Tank 1")
                Me.fuelTanks.Add(11, "External Tank 2")

                ' The station dictionaries are recreated empty here. loadAircraftFile fills them,
                ' so it must run after load or it fails on Nothing.
                Me.paxStations = New Dictionary(Of String, clsWeightAndBalance.Station)
                Me.fuelStations = New Dictionary(Of String, clsWeightAndBalance.Station)
                Me.cargoStations = New Dictionary(Of String, clsWeightAndBalance.Station)

                log.addlog("Aircraft loaded!", clsLog2.Level.VERB, moduleName)
                Me.result = True


                Return True
            Catch ex As Exception
                handleException(ex, moduleName, "LoadMyAircraft")
                Me.result = False
                Return False
            End Try
        End Function
    End Structure

#End Region

#Region "Properties"
    Public database As clsTOPCATDatabase

    Public Info As New _INFO
    Private aircraftID As Integer = CInt(config.getConfig("TOPCAT.AircraftID"))
    Private applyCOMDelay As Boolean = CBool(config.getConfig("ACARS.ApplyCOMDelay"))
    Public myAircraft As aircraft
    Public runwaylist As List(Of clsRunway)

    Public TOPCATApplication As New clsTOPCATAPP

#End Region

#Region "Constructor & destructor"

    Public Sub New()

        ' Status 0 means ready, 1 means wrong version or aircraft, and 2 means not installed, not
        ' found or not loaded. It stays 2 until an aircraft loads.
        Me.Info.status = 2
        Me.Info.reqVersion = "2.7.3.0"
        Me.Info.message = ""
        Me.Info.curVersion = ""
        Me.Info.aircraft = ""
        Me.Info.DBCreated = ""
        Me.Info.DBVersion = ""


        If CBool(config.getConfig("General.TOPCATEnabled")) Then
            log.addlog("Loading TOPCAT module...", clsLog2.Level.INFO, moduleName)

            If GetPath() Then
                ' GetPath can return True with the default "C:\" when the registry entry has no
                ' default value. File.Exists then fails and the status becomes "TOPCAT.EXE NOT
                ' FOUND".
                If System.IO.File.Exists(Me.Info.path) Then
                    log.addlog("TOPCAT.EXE found at " & Info.path, clsLog2.Level.INFO, moduleName)
                    Dim v As String
                    v = GetTOPCATFileVersion(Info.path)
                    Me.Info.curVersion = v
                    Me.Info.checkVersion()
                    If Info.validVersion Then
                        log.addlog("TOPCAT version: " & v, clsLog2.Level.INFO, moduleName)

                        ' The database is optional. Without it, DBVersion and DBCreated stay empty
                        ' and lblStatus leaves those lines out.
                        Dim dbpath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles) & "/TOPCAT/Database.tdb"

                        If System.IO.File.Exists(dbpath) Then
                            log.addlog("TOPCAT Database found!", clsLog2.Level.INFO, moduleName)

                            Me.database = New clsTOPCATDatabase(dbpath)
                            Me.Info.DBVersion = Me.database.general.Version
                            Me.Info.DBCreated = Me.database.general.Created
                        Else
                            log.addlog("TOPCAT Database NOT found!", clsLog2.Level.WARN, moduleName)
                        End If

                        If aircraftID > -1 Then
                            log.addlog("Loading aircraft...", clsLog2.Level.VERB, moduleName)
                            Dim aircraftLine As String
                            aircraftLine = getAircraft(aircraftID)

                            log.addlog("TOPCAT Aircraft selected: " & aircraftLine, clsLog2.Level.VERB, moduleName)
                            ' Order matters here. load sets ID and registration, loadAircraftData
                            ' needs ID, and loadAircraftDefinition needs registration and also
                            ' Info.path for the aircraft file.
                            If myAircraft.load(aircraftLine) Then
                                loadAircraftData(myAircraft.ID)
                                ' Field 1 of the aircraft line is the registration.
                                Me.Info.aircraft = aircraftLine.Split(vbTab)(1)
                                Me.Info.status = 0
                                loadAircraftDefinition(myAircraft.registration)
                            Else
                                log.addlog("Error loading aircraft data!", clsLog2.Level.ERROR, moduleName)
                                Me.Info.message = "CANNOT LOAD AIRCRAFT"
                                Me.Info.status = 2
                            End If
                        Else
                            log.addlog("Incorrect AircraftType selected: " & aircraftID, clsLog2.Level.ERROR, moduleName)

                            Me.Info.aircraft = aircraftID
                            Me.Info.message = "INCORRECT AIRCRAFT"
                            Me.Info.status = 1
                        End If
                    Else
                        log.addlog("Incorrect TOPCAT version " & v & " detected.", clsLog2.Level.ERROR, moduleName)
                        Me.Info.message = "INCORRECT VERSION" & vbCrLf &
                            "Detected: " & v & vbCrLf &
                            "Correct: " & Info.reqVersion
                        Me.Info.status = 1
                    End If
                Else
                    Me.Info.status = 2
                    Me.Info.message = "TOPCAT.EXE NOT FOUND"
                End If
            Else
                Me.Info.status = 2
                Me.Info.message = "TOPCAT NOT INSTALLED"
            End If
        Else
            Me.Finalize()
        End If


    End Sub
#End Region

#Region "Methods"

    Private Sub loadAircraftData(ByVal acftID As Object)
        Dim cmd As String = ""
        Dim value As String = ""

        Try
            log.addlog("Loading Aircraft Take Off data", clsLog2.Level.DEBUG, moduleName)
            myAircraft.TakeOffData.OK = False
            cmd = "/TAKEOFFDATA AIRCRAFT=" & myAircraft.ID
            value = connect(cmd)

            If value.StartsWith("OK") Then

                Dim toLines() As String = value.Split(vbCr)
                ' The calculator's reply is split on vbCr, so every line after the first still
                ' starts with a line feed. This shift drops the first three pieces, and the ReDim
                ' below drops the last one. For example, 10 pieces (UBound 9) leave original
                ' pieces 3 to 8, which is six lines. The same trimming is repeated for landing
                ' data, runways and aircraft.
                For j = 0 To UBound(toLines) - 3
                    toLines(j) = toLines(j + 3)
                Next
                ReDim Preserve toLines(UBound(toLines) - 4)

                myAircraft.loadTakeoffData(toLines)

                If myAircraft.TakeOffData.OK Then
                    log.addlog("Aircraft Take Off data loaded", clsLog2.Level.INFO, moduleName)
                Else
                    log.addlog("Error Loading Take Off data", clsLog2.Level.ERROR, moduleName)
                End If
            Else
                log.addlog("ERROR RETRIEVING TAKE OFF DATA", clsLog2.Level.ERROR, moduleName)
            End If

            log.addlog("Loading Aircraft landing data", clsLog2.Level.DEBUG, moduleName)
            myAircraft.LandingData.OK = False
            cmd = "/LANDINGDATA AIRCRAFT=" & myAircraft.ID
            value = connect(cmd)

            If value.StartsWith("OK") Then

                Dim lLines() As String = value.Split(vbCr)
                For j = 0 To UBound(lLines) - 3
                    lLines(j) = lLines(j + 3)
                Next
                ReDim Preserve lLines(UBound(lLines) - 4)

                myAircraft.loadLandingData(lLines)

                If myAircraft.LandingData.OK Then
                    log.addlog("Aircraft Landing data loaded", clsLog2.Level.INFO, moduleName)
                Else
                    log.addlog("Error loading landing data", clsLog2.Level.ERROR, moduleName)
                End If
            Else
                log.addlog("ERROR RETRIEVING LANDING DATA", clsLog2.Level.ERROR, moduleName)
            End If

        Catch ex As Exception
            handleException(ex, moduleName, "LoadAircraftData")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the idx of the first runway whose intersection matches. It returns -1 when nothing
    ''' matches or when no runway list has been loaded yet.
    ''' </summary>
    Public Function GetRunwayID(intersection As String) As Integer
        Try
            For Each rwy As clsRunway In runwaylist
                If rwy.intersection = intersection Then
                    Return rwy.idx
                End If
            Next
            Return -1
        Catch ex As Exception
            handleException(ex, moduleName, "getRunwayID")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Loads the data of the current Aircraft from the Registry
    ''' </summary>
    Public Function loadAircraftDefinition(tail As String) As Boolean

        ' Try to get data from Registry
        Try
            Dim record() As String = Nothing

            Dim SubKey As String = "Software\\" &
        "TOPCAT - Jordan Blake\\" &
        "TOPCAT\\" &
        "AIRCRAFT_DATABASE"

            Dim myKey As RegistryKey = Registry.CurrentUser.OpenSubKey(SubKey)

            Dim value As String = ""

            'If the RegistryKey exists I read its values
            If Not myKey Is Nothing Then
                log.addlog("TOPCAT Registry Key Found, reading database " & SubKey, clsLog2.Level.DEBUG, moduleName)

                ' Each value is a ";"-separated record whose first field is the registration. When
                ' several records match, the last one read wins.
                For Each valName In myKey.GetValueNames
                    value = myKey.GetValue(valName)

                    ' With no matching record, record stays Nothing and the next index throws, so the
                    ' method returns False. If the key itself is absent, it returns True without
                    ' loading anything.
                    If value.Split(";")(0) = tail Then
                        record = value.Split(";")
                    End If
                Next
                myKey.Close()

                ' Field 7 of the record is the fuel capacity in kg, and field 13 is the aircraft
                ' file name.
                myAircraft.fuelCapacity.kg = record(7)

                loadAircraftFile(record(13))
            End If

            Return True
        Catch ex As Exception
            log.addlog("Unable to get TOPCAT registry data: " & ex.ToString, clsLog2.Level.FATAL, moduleName)
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Loads the aircraft configuration file from TOPCAT
    ''' </summary>
    ''' <param name="acft">The aircraft variable inside the registry</param>
    Public Sub loadAircraftFile(acft As String)
        Try

            Dim unit As String = "KG"
            ' The aircraft file sits in a configurations folder next to the executable. The
            ' executable name is replaced regardless of case.
            Dim fPath As String = System.Text.RegularExpressions.Regex.Replace(Info.path,
            "topcat\.exe",
            "configurations/" & acft & ".txt",
            System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            Dim lines() As String = Nothing

            ' wingParams is cleared first, so it stays Nothing whenever the file cannot be fully
            ' read. This happens when the file is missing, a trim key is absent, or a station name
            ' is duplicated.
            myAircraft.wingParams = Nothing

            If mdlUtils.fileExists(fPath) Then
                lines = System.IO.File.ReadAllLines(fPath)
            End If
            Dim section As String = ""
            Dim rootChord As String = ""
            Dim area As String = ""
            Dim span As String = ""
            Dim sweep As String = ""
            Dim apex As String = ""
            Dim emptyCG As String = ""

            For Each line As String In lines
                If line.StartsWith(";") Then
                    Continue For
                End If

                Select Case line
                    Case "[GENERAL]"
                        section = "General"
                    Case "[TRIM]"
                        section = "trim"
                    Case "[PASSENGER_STATIONS]"
                        section = "pax"
                    Case "[CARGO_STATIONS]"
                        section = "cargo"
                    Case "[FIXED_STATIONS]"
                        section = "fixed"
                    Case "[FUEL]"
                        section = "fuel"
                    ' Blank lines fall through here and are ignored.
                    Case ""
                    Case Else

                        Select Case section
                            Case "General"

                                ' Option Compare Text makes this = comparison ignore case, so a
                                ' lower-cased key still matches "Units". The Select Case labels in
                                ' this method are case-insensitive for the same reason.
                                If line.Split("=")(0).ToLower.Trim = "Units" Then
                                    unit = line.Split("=")(1).ToUpper.Trim
                                End If

                            Case "trim"
                                Select Case line.Split("=")(0).ToLower.Trim
                                    Case "wing_root_chord"
                                        rootChord = convert2local(line.Split("=")(1))
                                    Case "wing_area"
                                        area = convert2local(line.Split("=")(1))
                                    Case "wing_span"
                                        span = convert2local(line.Split("=")(1))
                                    Case "wing_sweep"
                                        sweep = convert2local(line.Split("=")(1))
                                    Case "wing_pos_apex_lon"
                                        apex = convert2local(line.Split("=")(1))
                                    Case "empty_weight_CG_position"
                                        emptyCG = convert2local(line.Split("=")(1))

                                End Select
                            Case "pax"

                                ' Passenger and cargo entries hold the arm in field 1 and the
                                ' station name in field 2. Names are lower-cased, and a repeated
                                ' name makes Add throw.
                                Dim tmp() As String = line.ToLower.Split("=")(1).Split(";")

                                myAircraft.paxStations.Add(tmp(2), New clsWeightAndBalance.Station With {
                                                           .ARM = convert2local(tmp(1)),
                                                           .WT = 0})
                                log.addlog("Creating pax station: " & myAircraft.paxStations.Last.Key, clsLog2.Level.DEBUG, moduleName)


                            Case "cargo"
                                Dim tmp() As String = line.ToLower.Split("=")(1).Split(";")

                                myAircraft.cargoStations.Add(tmp(2), New clsWeightAndBalance.Station With {
                                                           .ARM = convert2local(tmp(1)),
                                                           .WT = 0})
                                log.addlog("Creating cargo station: " & myAircraft.cargoStations.Last.Key, clsLog2.Level.DEBUG, moduleName)


                            Case "fuel"
                                ' Fuel entries hold the arm in field 0 and the tank number in
                                ' field 1. The number is looked up in fuelTanks to get the station
                                ' name.
                                Dim tmp() As String = line.ToLower.Split("=")(1).Split(";")

                                myAircraft.fuelStations.Add(myAircraft.fuelTanks(tmp(1)), New clsWeightAndBalance.Station With {
                                                           .ARM = convert2local(tmp(0)),
                                                           .WT = 0})
                                log.addlog("Creating fuel station: " & myAircraft.fuelStations.Last.Key, clsLog2.Level.DEBUG, moduleName)

                        End Select
                End Select
            Next


            ' Span and area are halved, so a 34.3 span gives 17.15. If any trim value is missing,
            ' CDbl("") throws and neither wingParams nor the empty CG arm is set.
            myAircraft.wingParams = {CDbl(span) / 2, CDbl(area) / 2, CDbl(rootChord), CDbl(sweep), CDbl(apex)}
            myAircraft.balance.arm = CDbl(emptyCG)
        Catch ex As Exception
            log.addlog(String.Format("Unable to load aircraft file: {0} {1}", acft, ex.ToString), clsLog2.Level.FATAL, moduleName)

        End Try
    End Sub


    ''' <summary>
    ''' Reads the executable path from the App Paths default value under LocalMachine. On any
    ''' failure the path falls back to "C:\" and the status is set to 2.
    ''' </summary>
    Public Function GetPath() As Boolean
        Try
            Dim path As String = ""

            Dim subKey As String = "Software\\" &
        "Microsoft\\" &
        "Windows\\" &
        "CurrentVersion\\" &
        "App Paths\\" &
        "TOPCAT.exe"


            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(subKey, False)

            If Not key Is Nothing Then
                log.addlog("TOPCAT Registry Key Found, reading path", clsLog2.Level.DEBUG, moduleName)

                path = key.GetValue("", "C:\")
                key.Close()
                Me.Info.path = path
                Return True
            Else
                log.addlog("TOPCAT Registry Key NOT Found.", clsLog2.Level.ERROR, moduleName)
                Me.Info.path = "C:\"
                Me.Info.message = "TOPCAT.exe not found!"
                Me.Info.status = 2

                Return False
            End If
        Catch ex As Exception
            handleException(ex, moduleName, "getPath" & ": Error reading the Registry")
            Me.Info.path = "C:\"
            Me.Info.message = "ERROR READING REGISTRY"
            Me.Info.status = 2

            Return False
        End Try


    End Function

    ''' <summary>
    ''' Every command is refused while the installed version is invalid. TAKEOFF and LANDING return
    ''' an empty string because their result goes out as an uplink message.
    ''' </summary>
    Public Function ProcessHTTPRequest(ByVal request As Uri) As String
        log.addlog("Processing request: " & request.Query.ToString, clsLog2.Level.VERB, moduleName)

        Dim command As String = 0
        Dim airport As String = 0
        Dim runway As String = 0

        Try
            If Info.validVersion Then

                command = ParseQueryString(request.Query).Get("COMMAND")

                Select Case command

                    Case "RUNWAYLIST"
                        airport = ParseQueryString(request.Query).Get("AIRPORT")

                        ' RUNWAYLIST replaces runwaylist. It therefore has to come before
                        ' INTERSECTIONLIST and GetRunwayID, which only search the last list
                        ' loaded.
                        If GetRunwayList(airport) <> "ERROR" Then
                            Return Me.getRunways

                        Else
                            Return "ERR"
                        End If

                    Case "INTERSECTIONLIST"
                        runway = ParseQueryString(request.Query).Get("RUNWAY")
                        Dim res As String

                        res = getIntersections(runway)
                        If res <> "ERRO" Then
                            Return res
                        Else
                            Return "ERROR"
                        End If

                    Case "TAKEOFF"
                        Dim to_info As New TOInfo
                        to_info.airport = ParseQueryString(request.Query).Get("AIRPORT")
                        to_info.runway = ParseQueryString(request.Query).Get("RUNWAY")
                        to_info.flaps = ParseQueryString(request.Query).Get("FLAPS")
                        to_info.TOW = convert2USLocale(ParseQueryString(request.Query).Get("TOW"))
                        to_info.thrust = ParseQueryString(request.Query).Get("THRUST")
                        to_info.antiice = ParseQueryString(request.Query).Get("ANTIICE")
                        to_info.aircond = ParseQueryString(request.Query).Get("AIRCOND")
                        to_info.runwaycond = ParseQueryString(request.Query).Get("RUNWAYCOND")
                        to_info.winddir = ParseQueryString(request.Query).Get("WINDDIR")
                        to_info.windspeed = ParseQueryString(request.Query).Get("WINDSPEED")
                        to_info.temperature = ParseQueryString(request.Query).Get("TEMPERATURE")
                        to_info.pressure = ParseQueryString(request.Query).Get("PRESSURE")
                        to_info.shortbegin = ParseQueryString(request.Query).Get("SHORTBEGIN")
                        to_info.shortend = ParseQueryString(request.Query).Get("SHORTEND")

                        ' Shortened-runway distances are rounded to whole numbers before sending,
                        ' so 152.6 becomes 153.
                        to_info.shortbegin = convert2USLocaleInteger(Math.Round(convert2local(to_info.shortbegin)))
                        to_info.shortend = convert2USLocaleInteger(Math.Round(convert2local(to_info.shortend)))

                        Dim takeOff As New clsTakeOffPerformance(to_info)
                        takeOff.calculate()
                        takeOff.process()
                        Dim performance As String = takeOff.TplResult

                        uplinkPerformance(performance)

                        Return ""

                    Case "LANDING"
                        Dim l_info As New LInfo
                        l_info.airport = ParseQueryString(request.Query).Get("AIRPORT")
                        l_info.runway = ParseQueryString(request.Query).Get("RUNWAY")
                        l_info.flaps = ParseQueryString(request.Query).Get("FLAPS")
                        l_info.LW = convert2USLocale(ParseQueryString(request.Query).Get("LW"))
                        l_info.landingmode = ParseQueryString(request.Query).Get("LANDINGMODE")
                        l_info.brakingmode = ParseQueryString(request.Query).Get("BRAKINGMODE")
                        l_info.antiice = ParseQueryString(request.Query).Get("ANTIICE")
                        l_info.aircond = ParseQueryString(request.Query).Get("AIRCOND")
                        l_info.runwaycond = ParseQueryString(request.Query).Get("RUNWAYCOND")
                        l_info.winddir = ParseQueryString(request.Query).Get("WINDDIR")
                        l_info.windspeed = ParseQueryString(request.Query).Get("WINDSPEED")
                        l_info.temperature = ParseQueryString(request.Query).Get("TEMPERATURE")
                        l_info.pressure = ParseQueryString(request.Query).Get("PRESSURE")
                        l_info.shortbegin = ParseQueryString(request.Query).Get("SHORTBEGIN")

                        ' Landing has only a start shortening. LInfo has no shortend field.
                        l_info.shortbegin = convert2USLocaleInteger(Math.Round(convert2local(l_info.shortbegin)))

                        Dim landing As New clsLandPerformance(l_info)
                        landing.calculate()
                        landing.process()
                        Dim performance As String = landing.TplResult

                        uplinkPerformance(performance)

                        Return ""

                    Case "WEATHER"


                        Dim station As String

                        station = ParseQueryString(request.Query).Get("station1")

                        Dim stations As New ArrayList

                        stations.Add(station)

                        Dim metar As String = WeatherService.getMETAR(stations)

                        Dim wh As New clsWeatherHelper(metar)

                        Dim reports As Dictionary(Of String, ProSimUtilsCore.METAR) = wh.process

                        ' Only the present observation is used.
                        Dim met As ProSimUtilsCore.METAR = reports("PRESENT")
                        Dim press As String

                        ' A pressure already in hPa is passed through unchanged. Other units go
                        ' through convert2USLocaleInteger.
                        If met.pressure.ishPa = True Then
                            press = met.pressure.value
                        Else
                            press = convert2USLocaleInteger(met.pressure.value)
                        End If

                        ' The reply is wind direction, wind intensity, temperature padded to three
                        ' characters and pressure, joined with no separators.
                        Return met.wind.direction & met.wind.intensity & met.temperature.PadLeft(3) & press


                    Case Else
                        Return "INVALID COMMAND"

                End Select

            Else
                log.addlog("Incorrect TOPCAT.EXE version", clsLog2.Level.DEBUG, moduleName)
                Return "TOPCAT VERSION ERROR"
            End If


        Catch ex As Exception
            handleException(ex, moduleName, "ProcessHTTPRequest")
            Return "ERROR"
        End Try

    End Function

    Public Sub uplinkPerformance(message As String)

        Try
            Dim uplink As New clsMessages.DataLinkMessage

            ' An empty result sends nothing.
            If Not message = "" Then

                uplink.ProSimMessageID = "message.uplink.performance"
                uplink.source = clsMessages.DataLinkMessage.messageNetwork.DATALINK
                uplink.direction = clsMessages.DataLinkMessage.messageDirection.UPLINK
                uplink.status = clsMessages.DataLinkMessage.MessageStatus.NEW
                uplink.type = clsMessages.DataLinkMessage.messageType.PERFORMANCE
                uplink.queue = clsMessages.DataLinkQueues.AOC
                uplink.textContent = message
                uplink.rawContent = uplink.toPERFORMANCEmessage

                messages.send2Buffer(clsMessages.bufferQueues.UPLINK, uplink)
            End If
        Catch ex As Exception
            log.addlog("Unable to send loadsheet to buffer: " & ex.ToString, clsLog2.Level.FATAL, moduleName)
        End Try
    End Sub

    ''' <summary>
    ''' Lists each distinct intersection for the runway. Entries alternate between left-aligned and
    ''' right-aligned at width 6 to form two columns, so "A1","B2" becomes "A1    " followed by "
    ''' B2".
    ''' </summary>
    Private Function getIntersections(ByVal runway As String) As String
        Dim line As String = ""
        Try
            Dim res As String = ""
            Dim tmp() As String
            Dim flip As Boolean

            For Each rwy As clsRunway In runwaylist
                If rwy.rwy = runway Then
                    res &= rwy.intersection & "|"
                End If
            Next


            ' The trailing "|" leaves one empty entry, which Distinct keeps and which pads out to
            ' blanks. Distinct keeps first-seen order.
            tmp = res.Split("|").Distinct.ToArray

            flip = True
            For Each entry As String In tmp

                If flip Then
                    ' Padding never truncates, so an entry longer than the width shifts the
                    ' columns that follow it.
                    line = line & entry.PadRight(6)
                    flip = Not flip
                Else
                    line = line & entry.PadLeft(6)
                    flip = Not flip
                End If

            Next

            Return line
        Catch ex As Exception
            handleException(ex, moduleName, "GetIntersections")
            Return "ERROR"
        End Try
    End Function

    ''' <summary>
    ''' Same two-column layout as getIntersections, with width 3 for runway designators.
    ''' </summary>
    Private Function getRunways() As String
        Dim line As String = ""
        Try

            Dim res As String = ""
            Dim tmp() As String
            Dim flip As Boolean

            For Each rwy As clsRunway In runwaylist
                res &= rwy.rwy & "|"
            Next

            tmp = res.Split("|").Distinct.ToArray

            flip = True
            For Each entry As String In tmp

                If flip Then
                    line = line & entry.PadRight(3)
                    flip = Not flip
                Else
                    line = line & entry.PadLeft(3)
                    flip = Not flip
                End If

            Next

            Return line

        Catch ex As Exception
            handleException(ex, moduleName, "GetRunways")
            Return "ERROR"
        End Try
    End Function

    ''' <summary>
    ''' Returns "OK", "ERROR", or the exception text. The list is replaced before the call, so a
    ''' failed call leaves it empty.
    ''' </summary>
    Public Function GetRunwayList(ByVal _airport As String) As String
        Dim cmd As String = ""
        Dim line As String = ""

        runwaylist = New List(Of clsRunway)
        Dim rwy As clsRunway

        Try
            ' Only ASCII letters and digits of the airport code reach the command line, and a
            ' Nothing airport becomes empty.
            cmd = "/RUNWAYLIST AIRPORT=" & System.Text.RegularExpressions.Regex.Replace(If(_airport, ""), "[^A-Za-z0-9]", "")
            Dim value As String = connect(cmd)

            If value.StartsWith("OK") Then

                Dim lines() As String = value.Split(vbCr)
                For j = 0 To UBound(lines) - 3
                    lines(j) = lines(j + 3)
                Next
                ReDim Preserve lines(UBound(lines) - 4)

                For Each line In lines
                    rwy = New clsRunway(line)

                    Me.runwaylist.Add(rwy)


                Next


                Return "OK"

            Else
                Return "ERROR"
            End If
        Catch ex As Exception
            handleException(ex, moduleName, "GetRunwayList")
            Return ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Returns the matching aircraft line, or one of several error texts. Callers detect an error
    ''' only by load failing on it.
    ''' </summary>
    Private Function getAircraft(ByVal aircraftType As Integer) As String
        Dim cmd As String = ""


        Try
            cmd = "/AIRCRAFTLIST"

            Dim TOPCATdata As String = connect(cmd)
            Dim TOPCATLines() As String

            Dim line As String

            If TOPCATdata.StartsWith("OK") Then

                TOPCATLines = TOPCATdata.Split(vbCr)
                For j = 0 To UBound(TOPCATLines) - 3
                    TOPCATLines(j) = TOPCATLines(j + 3)
                Next
                ReDim Preserve TOPCATLines(UBound(TOPCATLines) - 4)

                For Each line In TOPCATLines

                    ' The leading ChrW(10) is the line feed left by the vbCr split. The trailing
                    ' tab anchors the ID, so ID 1 does not match a line for ID 12.
                    If line.StartsWith(ChrW(10) & CStr(aircraftType) & vbTab) Then
                        Return line
                    End If

                Next

                Return "AIRCRAFT TYPE INVALID"

            Else
                Return ("ERROR: GetAIRCRAFT (" & CStr(aircraftType) & ")")
            End If

        Catch ex As Exception
            handleException(ex, moduleName, "GetAircraft (" & CStr(aircraftType) & ")")
            Return "EXCEPTION: GetAIRCRAFT (" & CStr(aircraftType) & ")"
        End Try


    End Function

    Public Function GetAircraftList() As ArrayList
        Dim cmd As String = "/AIRCRAFTLIST"
        Dim retValue As New ArrayList
        Try
            Dim value As String = connect(cmd)
            Dim lines() As String

            If value.StartsWith("OK") Then

                lines = value.Split(vbCr)
                For j = 0 To UBound(lines) - 3
                    lines(j) = lines(j + 3)
                Next
                ReDim Preserve lines(UBound(lines) - 4)

                For Each line As String In lines

                    ' Only lines containing "B737" are offered.
                    If line.Contains("B737") Then
                        retValue.Add(line)
                    End If
                Next

                Return retValue
            Else
                Return retValue
            End If
        Catch ex As Exception
            handleException(ex, moduleName, "getAircraftList")
            Return retValue
        End Try

    End Function

    Public Function GetTOPCATFileVersion(path As String) As String

        Try

            ' Version.Parse throws on a missing or non-dotted file version. The returned error
            ' text then fails checkVersion.
            Return System.Version.Parse(FileVersionInfo.GetVersionInfo(path).FileVersion).ToString
        Catch ex As Exception
            handleException(ex, moduleName, "GetTOPCATFileVersion")
            Return "CANNOT GET TOPCAT VERSION"
        End Try
    End Function
    ''' <summary>
    ''' Runs the executable hidden, with the arguments, and waits up to 30 seconds for it to exit.
    ''' Callers treat only output starting with "OK" as valid, and none of the error texts returned
    ''' here start with it.
    ''' </summary>
    Public Function connect(ByVal arguments As String,
Optional delay As Boolean = False) As String


        Try

            log.addlog("Connecting to TOPCAT...", clsLog2.Level.DEBUG, moduleName)

            Dim errorValue As String
            Dim output As System.IO.StreamReader
            Dim myProcess As System.Diagnostics.Process
            Dim psi As New System.Diagnostics.ProcessStartInfo(Me.Info.path, arguments)

            log.addlog("Arguments: " & arguments, clsLog2.Level.DEBUG, moduleName)

            psi.RedirectStandardOutput = True
            psi.WindowStyle = ProcessWindowStyle.Hidden
            psi.UseShellExecute = False
            myProcess = System.Diagnostics.Process.Start(psi)
            output = myProcess.StandardOutput
            ' Read while TOPCAT writes, so a reply longer than the pipe holds does not stop it.
            Dim reading As Threading.Tasks.Task(Of String) = output.ReadToEndAsync
            myProcess.WaitForExit(30000)

            ' The extra wait of VHFDelay seconds applies only when the caller asks for it and
            ' ACARS.ApplyCOMDelay is set.
            If delay And applyCOMDelay Then
                System.Threading.Thread.Sleep(mdlUtils.VHFDelay * 1000)
            End If

            ' Output is returned only after the process has exited. A process still running at the
            ' timeout is ended and returns the timeout error.
            If myProcess.HasExited Then
                Dim value As String = reading.Result
                myProcess.Dispose()

                If value.StartsWith("OK") Then
                    log.addlog("OK - OUTPUT VALID", clsLog2.Level.DEBUG, moduleName)
                    log.addlog("OUTPUT: " & value, clsLog2.Level.DEBUG, moduleName)
                Else
                    log.addlog("ERROR - OUTPUT NOT VALID: " & value, clsLog2.Level.ERROR, moduleName)
                End If

                Return value
            Else
                myProcess.Kill()
                myProcess.Dispose()
                errorValue = "ERROR: TIMEOUT EXCEEDED"
                log.addlog(errorValue, clsLog2.Level.ERROR, moduleName)
                Return errorValue

            End If

        Catch ex As Exception
            handleException(ex, moduleName, "connect")
            Return "ERROR: UNABLE TO CONNECT TO TOPCAT"
        End Try


    End Function
#End Region

End Class
