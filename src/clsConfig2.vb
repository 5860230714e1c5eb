Option Compare Text
Imports System.Xml
Public Class clsConfig2
    ' This class will handle most of the apps configuration

    ' Types
    ' + the _AppVersion structure is rather self-explanatory
    Structure _AppVersion
        Function smallVersion() As String
            Return Me.GetType.Assembly.GetName.Version.Major & "." & Me.GetType.Assembly.GetName.Version.Minor & "." & Me.GetType.Assembly.GetName.Version.Build
        End Function
        Function longVersion() As String
            Return Me.GetType.Assembly.GetName.Version.Major & "." & Me.GetType.Assembly.GetName.Version.Minor & "." & Me.GetType.Assembly.GetName.Version.Build & If(Me.GetType.Assembly.GetName.Version.Revision = 0, "", " Beta: " & longDate)
        End Function
        Function smallDate() As String
            Return fileCreatedDate.Day.ToString("#00") & MonthName(fileCreatedDate.Month, True).ToUpper & fileCreatedDate.Year.ToString("#0000")
        End Function
        Function longDate() As String
            Return fileCreatedDate.Day.ToString("#00") & MonthName(fileCreatedDate.Month, True).ToUpper & fileCreatedDate.Year.ToString("#0000") & " - " & fileCreatedDate.Hour.ToString("#00") & ":" & fileCreatedDate.Minute.ToString("#00")
        End Function
        Function dateVersion() As String
            Return fileCreatedDate.Year.ToString("#0000") & fileCreatedDate.Month.ToString("#00") & fileCreatedDate.Day.ToString("#00")
        End Function
    End Structure
    ' Structure for any error when setting config items
    Structure setConfigItemResult
        Dim success As Boolean
        Dim message As String
        Dim id As Integer
    End Structure
    ' Config item structure
    Structure cItem
        Dim name As String
        Dim rawValue As String
        Dim b As Boolean
        Dim s As String
        Dim d As Double
        Private _valueList() As String
        Private _vType As VariantType
        Private _isVisible As Boolean
        Private _isEnabled As Boolean
        Public Property valueList As String()
            Get
                Return _valueList
            End Get
            Set(value As String())
                _valueList = value
            End Set
        End Property
        Sub setValueList(ByVal values As ArrayList)
            _valueList = values.ToArray(GetType(String))
        End Sub
        Public Property vType As VariantType
            Get
                Return _vType
            End Get
            Set(value As VariantType)
                _vType = value
            End Set
        End Property
        Public Property isVisible As Boolean
            Get
                Return _isVisible
            End Get
            Set(value As Boolean)
                _isVisible = value
            End Set
        End Property
        Public Property isEnabled As Boolean
            Get
                Return _isEnabled
            End Get
            Set(value As Boolean)
                _isEnabled = value
            End Set
        End Property
        Function [set](value As String) As Boolean
            Try

                rawValue = value.ToString
                Select Case _vType
                    Case VariantType.Boolean
                        Try
                            b = Boolean.Parse(value)
                        Catch ex As FormatException
                            b = False
                        End Try
                    Case VariantType.Double
                        Try
                            d = Double.Parse(value)
                        Catch ex As FormatException
                            d = 0
                        End Try
                    Case VariantType.UserDefinedType
                        Dim reg As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(value, "[\da-fA-F]{4}")
                        If reg.Success Then
                            s = reg.Value
                        Else
                            s = "0"
                        End If
                    Case Else
                        s = value
                End Select
                mySYS.log.addlog(String.Format("Setting {0}({1}) => {2}", name, vType.ToString, [get]), clsLog2.Level.DEBUG, logSource)
                Return True
            Catch ex As Exception
                mySYS.log.addlog("Unable to set config variable " & name & vbNewLine & ex.ToString, clsLog2.Level.FATAL, logSource)
                MsgBox(ex.ToString)
                Return False
            End Try
        End Function
        Function [get]() As Object
            Select Case _vType
                Case VariantType.Boolean
                    Return b
                Case VariantType.Double
                    Return d
                Case Else
                    Return s
            End Select
        End Function
        Public Sub New(ByVal type As VariantType, Optional ByVal enabled As Boolean = True, Optional ByVal visible As Boolean = True)
            _vType = type
            _isEnabled = enabled
            _isVisible = visible
        End Sub
    End Structure
    ' Nested class mACARS
    Class mACARS
        ' This nested class contains the parameters related with ACARS operation
        Public Structure _acarsMessages
            ' defaultMessages contains the templates for all data link messages and are stored as a list of 2 member array strings:
            '   1 - The ACARS label
            '   2 - The default template for this MSG type 
            Public defaultMessages As ArrayList  'this is an array of 2 member string arrays
            Public Sub setDefaultMessages()
                defaultMessages = New ArrayList
                defaultMessages.Add({"QA", "OUTRP {DEP}/{ARR} {TAILNUMBER} OUT/{OUT} FOB/{FOB}"})
                defaultMessages.Add({"QB", "OFFRP {DEP}/{ARR} {TAILNUMBER} OFF/{OFF}"})
                defaultMessages.Add({"QC", "ONRP {DEP}/{ARR} {TAILNUMBER} ON/{ON}"})
                defaultMessages.Add({"QD", "INRP {DEP}/{ARR} {TAILNUMBER} IN/{IN} FOB/{FOB}"})
                defaultMessages.Add({"QE", "OUTRP {DEP}/{ARR} {TAILNUMBER} OUT/{OUT} FOB/{FOB} ETA/{ETA}"})
                defaultMessages.Add({"QF", "OFFRP {DEP}/{ARR} {TAILNUMBER} OFF/{OFF} ETA/{ETA}"})
                defaultMessages.Add({"QH", "OUTRP {DEP}/{ARR} {TAILNUMBER} OUT/{OUT}"})
            End Sub
            Public Sub setDefault()
                mySYS.log.addlog("Setting default ACARS messages... ", clsLog2.Level.INFO, logSource)
                setDefaultMessages()

            End Sub
            Public Sub setCustom()
                'Set and create custom template files:
                Try
                    mySYS.log.addlog("Setting custom ACARS messages...", clsLog2.Level.INFO, logSource)
                    'Start with the default messages:
                    setDefaultMessages()
                    'Create the template files for each message type:
                    For Each item As String() In defaultMessages
                        If loadTemplate(item(0)) Then
                            mySYS.log.addlog("Custom " & item(0).ToUpper & " message set!", clsLog2.Level.DEBUG, logSource)
                        End If
                    Next
                Catch ex As Exception
                    handleException(ex, logSource, "_acarsMessages->setCustom")
                End Try
            End Sub
            Public Function resetCustom() As Boolean
                Try
                    mySYS.log.addlog("Resetting custom ACARS messages...", clsLog2.Level.INFO, logSource)
                    'Set messages to defaults:
                    setDefaultMessages()
                    'If template file already exist, maybe we should backup them up....
                    'Update current template files:
                    For Each item As String() In defaultMessages
                        If createTemplateFile(item(0)) Then
                            mySYS.log.addlog("Custom " & item(0).ToUpper & " message reset!", clsLog2.Level.DEBUG, logSource)
                        Else
                            Return False
                        End If
                    Next
                    Return True
                Catch ex As Exception
                    handleException(ex, logSource, "_acarsMessages->resetCustom")
                    Return False
                End Try
            End Function
            Private Function loadTemplate(ByVal t As String) As Boolean
                Try
                    mySYS.log.addlog("Loading " & t & " template...", clsLog2.Level.DEBUG, logSource)

                    'Create template file:
                    If checkTemplateFile(t) Then
                        'Update message:
                        If Not loadTemplateFile(t) Then Return False
                    End If
                    Return True
                Catch ex As Exception
                    handleException(ex, logSource, "_acarsMessages->createTemplateFile")
                    Return False
                End Try
            End Function
            Private Function checkTemplateFile(ByVal t As String) As Boolean
                Try
                    mySYS.log.addlog("Checking for acars." & t.ToLower & ".txt...", clsLog2.Level.DEBUG, logSource)
                    Dim filename As String = Application.StartupPath & "/templates/acars." & t & ".txt"
                    If Not IO.File.Exists(filename) Then
                        mySYS.log.addlog("acars." & t.ToLower & ".txt not found!", clsLog2.Level.DEBUG, logSource)
                        If Not createTemplateFile(t) Then
                            Return False
                        End If
                    End If
                    Return True
                Catch ex As Exception
                    handleException(ex, logSource, "_acarsMessages->checkTemplateFile")
                    Return False
                End Try
            End Function
            Private Function createTemplateFile(ByVal t As String) As Boolean
                Try
                    mySYS.log.addlog("Creating file acars." & t.ToLower & ".txt ...", clsLog2.Level.DEBUG, logSource)
                    Dim filename As String = Application.StartupPath & "\templates\acars." & t & ".txt"
                    Using writer As New IO.StreamWriter(filename)
                        For Each itm As String() In defaultMessages
                            If itm(0) = t Then
                                writer.Write(itm(1))
                            End If
                        Next
                        writer.Close()
                    End Using
                    Return True
                Catch ex As Exception
                    handleException(ex, logSource, "_acarsMessages->createTemplateFile")
                    Return False
                End Try
            End Function
            Private Function loadTemplateFile(ByVal t As String) As Boolean
                Try
                    mySYS.log.addlog("Loading template file acars." & t.ToLower & ".txt ...", clsLog2.Level.DEBUG, logSource)

                    Dim filename As String = Application.StartupPath & "\templates\acars." & t & ".txt"
                    Dim data As String
                    Using reader As New IO.StreamReader(filename)
                        data = reader.ReadToEnd
                        For Each itm As String() In defaultMessages
                            If itm(0) = t Then
                                itm(1) = data
                            End If
                        Next
                        reader.Close()
                    End Using
                    Return True
                Catch ex As Exception
                    handleException(ex, logSource, "_acarsMessages->loadTemplateFile")
                    Return False
                End Try
            End Function
        End Structure
        Structure _inactiveAdvisory
            ' This Structure holds the messages that can be sent when a receiving entity and/or the user does not have a particular communication system active.
            Public VHF, HF, SAT As String
            Public Sub init()
                VHF = "VHF IN PROG"
                HF = "HF IN PROG"
                SAT = "SATCOM IN PROG"
            End Sub
        End Structure
        Public serverAdress = "http://acars.example/acars/send_message.php?label={LABEL}&tail={TAILNUMBER}&flightid={FLIGHTID}&content={CONTENT}&mode={MODE}&block={BLOCK}" 'Web address used to send ACARS messages
        Public send2server As Boolean = True 'set this variable to true if normal ACARS messages should be sent to a webserver
        Public inactiveAdvisory As _inactiveAdvisory 'List of messages sent when a particular communication system is innactive
        Public ACARSMessages As _acarsMessages
        Public customACARSMessages As _acarsMessages
        'Configuration Items
        Public dataComList() As String = New String() {"VHF", "HF", "SAT"}
        Public Sub New()
            'Constructor gets called when config class is initialized
            Try
                inactiveAdvisory = New _inactiveAdvisory
                inactiveAdvisory.init()
                ACARSMessages = New _acarsMessages
                customACARSMessages = New _acarsMessages
            Catch ex As Exception
                mySYS.log.addlog(ex.ToString(), clsLog2.Level.FATAL, logSource)
            End Try
        End Sub
    End Class

    '__
    'Properties
    Private configFile As String = Application.StartupPath & "\config\config.xml"
    Private Shared logSource As String = "CONFIG"
    Public Shared fileCreatedDate As Date = IO.File.GetLastWriteTime(Application.ExecutablePath)
    Public configurationElements As New Dictionary(Of String, Object)
    'config version is a string representing the executable's last write date in yyyymmdd format
    Public ReadOnly Property configVersion As String
        Get
            Return _configVersion
        End Get
    End Property
    Private _configVersion As String

    Public version As New _AppVersion
    Public ACARS As mACARS
    Public Sub New()
        _configVersion = version.dateVersion
        createConfigElements() 'Declare all the config items
        initialize()
    End Sub
    'Subs
    Public Sub initialize()
        Try
            'Log Version info.
            Dim versionInfo = String.Format("Version {0}", version.longVersion)
            Dim osArchitecture = String.Format("OS Architecture: {0} bits", If(Environment.Is64BitOperatingSystem, "64", "32"))
            Dim osVersionInfo = String.Format("OS Version: {0}", Environment.OSVersion.ToString): Dim dotNetVersionInfo = String.Format(".NET Version: {0}", Environment.Version.ToString)
            'Needs to be loaded before setConfig()
            mySYS.log.addlog("Loading ProsimUtils " & versionInfo, clsLog2.Level.INFO, "SYSTEM")
            mySYS.log.addlog(osVersionInfo, clsLog2.Level.INFO, "SYSTEM")
            mySYS.log.addlog(osArchitecture, clsLog2.Level.INFO, "SYSTEM")
            mySYS.log.addlog(dotNetVersionInfo, clsLog2.Level.INFO, "SYSTEM")
            'We can now instantiate ACARS
            ACARS = New mACARS
            'Next, load config file&settings:
            If IO.File.Exists(configFile) Then
                mySYS.log.addlog("Config file found!", clsLog2.Level.INFO, logSource)
                loadConfigFile() 'Load current settings from config file
            Else
                mySYS.log.addlog("Config file not found! Using defaults...", clsLog2.Level.WARN, logSource)
                saveConfigFile() 'Build default configuration file
                loadConfigFile() 'Load settings from file
            End If
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString(), clsLog2.Level.FATAL, logSource)
            MsgBox("Problem loading config file!" & vbNewLine & ex.Message, MsgBoxStyle.OkOnly & MsgBoxStyle.Critical)
            Application.Exit()
        End Try
    End Sub
    Private Sub createConfigElements()
        Try
            mySYS.log.addlog("Creating Config Dictionary", clsLog2.Level.VERB, logSource)
            configurationElements.Clear()
            'Values are appended in the following way:
            'addConfigElement(NAME, TYPE, VALUE, VALUELIST, ISENABLED, ISINGUI)
            'NAME is the config element name in the format category.element, this will also be the key for the dictionary
            'TYPE is a member of the VariantType enum that represents tha data type (example: vbString or vbBoolean)
            'VALUE is the default value for this item
            'VALUELIST is a string array of all possible choices for this item
            'ISENABLED determines if this value can be set on the GUI
            'ISINGUI determines if this item is shown on the GUI

            'Global config items:
            addConfigElement("General.LogLevel", VariantType.String, "INFO", {"DEBUG", "VERB", "INFO", "WARNING", "ERROR", "FATAL"})
            addConfigElement("General.StartMinimized", VariantType.Boolean, False)
            addConfigElement("General.WarnWhenClose", VariantType.Boolean, False)
            addConfigElement("General.SaveWindowPosition", VariantType.Boolean, False)
            addConfigElement("General.WindowX", VariantType.Double, 0)
            addConfigElement("General.WindowY", VariantType.Double, 0)
            addConfigElement("General.IP", VariantType.String, "127.0.0.1")
            addConfigElement("General.WWWPort", VariantType.Double, "8085")
            addConfigElement("General.APPPort", VariantType.Double, "9393", , , False)
            addConfigElement("General.PHPVersion", VariantType.String, "", , , False)
            addConfigElement("General.HOPPIEEnabled", VariantType.Boolean, False)
            addConfigElement("General.IVAOEnabled", VariantType.Boolean, False)
            addConfigElement("General.VATSIMEnabled", VariantType.Boolean, False)
            addConfigElement("General.TOPCATEnabled", VariantType.Boolean, False)
            addConfigElement("General.PFPXEnabled", VariantType.Boolean, False)
            addConfigElement("General.VAEnabled", VariantType.Boolean, False)
            addConfigElement("General.CPDLCEnabled", VariantType.Boolean, False)

            'ProSim737 Related items:
            addConfigElement("ProSim737.IPAddress", VariantType.String, "127.0.0.1")
            addConfigElement("ProSim737.Port", VariantType.Double, "8080")
            addConfigElement("ProSim737.Folder", VariantType.String, "C:\")
            addConfigElement("ProSim737.SyncDoors", VariantType.Boolean, False)
            addConfigElement("ProSim737.CDUOffset", VariantType.UserDefinedType, "66c9")

            'ACARS settings:
            addConfigElement("ACARS.CompanyName", VariantType.String, "", , , True)
            addConfigElement("ACARS.CompanyICAO", VariantType.String, "", , False)
            addConfigElement("ACARS.CompanyIATA", VariantType.String, "", , False)
            addConfigElement("ACARS.CompanyCallSign", VariantType.String, "", , False)
            addConfigElement("ACARS.PrinterEnabled", VariantType.Boolean, False)
            addConfigElement("ACARS.PrinterName", VariantType.String, "")
            addConfigElement("ACARS.PrinterColumns", VariantType.Double, 32)
            addConfigElement("ACARS.FontName", VariantType.String, "Arial")
            addConfigElement("ACARS.FontSize", VariantType.Double, 10)
            addConfigElement("ACARS.FontStyle", VariantType.Double, 0)
            addConfigElement("ACARS.printerMarginLeft", VariantType.Double, 0)
            addConfigElement("ACARS.printerMarginTop", VariantType.Double, 0)
            addConfigElement("ACARS.VHFEnabled", VariantType.Boolean, True)
            addConfigElement("ACARS.HFEnabled", VariantType.Boolean, False)
            addConfigElement("ACARS.SATCOMEnabled", VariantType.Boolean, False)
            addConfigElement("ACARS.DATACom", VariantType.String, "VHF", {"VHF", "HF", "SAT"})
            addConfigElement("ACARS.ApplyCOMDelay", VariantType.Boolean, False)
            addConfigElement("ACARS.COMDelay", VariantType.Double, 10)
            addConfigElement("ACARS.SendToCustomServer", VariantType.Boolean, False)
            addConfigElement("ACARS.CustomServerAddress", VariantType.String, "")
            addConfigElement("ACARS.SendETA", VariantType.Boolean, False)
            addConfigElement("ACARS.SendFuel", VariantType.Boolean, False)
            addConfigElement("ACARS.SourceMETAR", VariantType.String, "http://weather.noaa.gov/pub/data/observations/metar/stations/{STATION}.TXT")
            addConfigElement("ACARS.SourceTAF", VariantType.String, "http://weather.noaa.gov/pub/data/forecasts/taf/stations/{STATION}.TXT")
            addConfigElement("ACARS.SourceWeather", VariantType.String, "Online")
            addConfigElement("ACARS.WeatherProgramFolder", VariantType.String, "C:/")
            addConfigElement("ACARS.SourceAOCINIT", VariantType.String, "")
            addConfigElement("ACARS.SourceTODCLDC", VariantType.String, "")
            addConfigElement("ACARS.SourceLOADSHEET", VariantType.String, "")
            addConfigElement("ACARS.SourceATIS", VariantType.String, "")
            addConfigElement("ACARS.SourceCLX", VariantType.String, "")
            'CPDLC
            addConfigElement("CPDLC.Source", VariantType.String, "HOPPIE")
            addConfigElement("CPDLC.HMI", VariantType.String, "ROCKWELL/COLLINS", {"ROCKWELL/COLLINS", "HONEYWELL"})

            'Hoppie ACARS relates:
            addConfigElement("HOPPIE.Address", VariantType.String, "http://www.hoppie.nl/flightline/acars/connect.html")
            addConfigElement("HOPPIE.Logon", VariantType.String, "")
            addConfigElement("HOPPIE.CompanyCode", VariantType.String, "")
            addConfigElement("HOPPIE.Poll", VariantType.Double, 15, {15, 30, 45, 60, 90, 120})
            addConfigElement("HOPPIE.SendProgress", VariantType.Boolean, False)
            addConfigElement("HOPPIE.MCDUApplication", VariantType.Boolean, False)
            addConfigElement("HOPPIE.PosReqEnabled", VariantType.Boolean, False)
            addConfigElement("HOPPIE.PosReqAutoResponder", VariantType.Boolean, False)
            addConfigElement("HOPPIE.ADSCenabled", VariantType.Boolean, False)
            addConfigElement("HOPPIE.Identification", VariantType.String, "TAILNUMBER", {"TAILNUMBER", "FLIGHTID"})

            'IVAO config items:
            addConfigElement("IVAO.StatusAddress", VariantType.String, "http://www.ivao.aero/whazzup/status.txt")
            addConfigElement("IVAO.VID", VariantType.String, "")
            addConfigElement("IVAO.IVAPEnabled", VariantType.Boolean, False)
            addConfigElement("IVAO.MTL", VariantType.String, "BOE738WL")
            addConfigElement("IVAO.RMK", VariantType.String, "")

            'VATSIM config items:
            addConfigElement("VATSIM.StatusAddress", VariantType.String, "http://status.vatsim.net/status.txt")
            addConfigElement("VATSIM.CID", VariantType.String, "")
            addConfigElement("VATSIM.ClientEnabled", VariantType.Boolean, False)
            addConfigElement("VATSIM.ClientName", VariantType.String, "vPilot", {"vPilot", "SB", "FSINN"})

            'TOPCAT config items:
            addConfigElement("TOPCAT.AircraftID", VariantType.Double, -1)
            addConfigElement("TOPCAT.WeightUnits", VariantType.String, "KG", {"KG", "LB"})

            'PFPX config items:
            addConfigElement("PFPX.DataFolder", VariantType.String, "C:\Users\Public\Documents\PFPX Data")
            addConfigElement("PFPX.TimeFrameBefore", VariantType.Double, -6, {-24, -12, -6, -4, -2, 0})
            addConfigElement("PFPX.TimeFrameAfter", VariantType.Double, 4, {0, 2, 4, 6, 8})

            'vaPIREP Setup:
            addConfigElement("VA.PilotID", VariantType.String, "")
            addConfigElement("VA.GetMyServicePath", VariantType.String, "")
            addConfigElement("VA.GetFlightPath", VariantType.String, "")

            'WB Calculator:
            addConfigElement("WB.General.Unit", VariantType.String, "KG", {"KG", "LB"})
            addConfigElement("WB.CGSource", VariantType.String, "FS")
            addConfigElement("WB.Weights.Adult", VariantType.Double, 85)
            addConfigElement("WB.Weights.Child", VariantType.Double, 40)
            addConfigElement("WB.Weights.Infant", VariantType.Double, 0)

            'Aircraft Cabin Layout
            addConfigElement("Aircraft.CabinLayout.FirstClass", VariantType.Double, 2, , , False)
            addConfigElement("Aircraft.CabinLayout.Economy", VariantType.Double, 22, , , False)

            'Gate Monitor options
            addConfigElement("GateMonitor.Mode", VariantType.String, "MANUAL", {"MANUAL", "AUTO"}, , False)

            'Advanced options
            addConfigElement("Advanced.LogHTTPFileCalls", VariantType.Boolean, False)
            addConfigElement("Advanced.EnableVirtualPrinter", VariantType.Boolean, True)
        Catch ex As Exception
            MsgBox("Unable to create config elements: " & ex.Message, MsgBoxStyle.Critical)
            mySYS.log.addlog(ex.ToString(), clsLog2.Level.FATAL, logSource)
            Application.Exit()
        End Try
    End Sub
    Private Sub addConfigElement(ByVal name As String,
                 ByVal type As VariantType,
                 ByVal value As Object,
                 Optional ByVal valueList() As String = Nothing,
                 Optional ByVal isEnabled As Boolean = True,
                 Optional ByVal isVisible As Boolean = True)

        Try
            Select Case type
                Case VariantType.Boolean
                    configurationElements.Add(name, New cItem(type, isEnabled, isVisible) With {.name = name, .b = CBool(value), .valueList = {True, False}})
                Case VariantType.Double
                    configurationElements.Add(name, New cItem(type, isEnabled, isVisible) With {.name = name, .d = CDbl(value), .valueList = valueList})
                Case Else
                    configurationElements.Add(name, New cItem(type, isEnabled, isVisible) With {.name = name, .s = value, .valueList = valueList})
            End Select
        Catch ex As Exception
            mySYS.log.addlog(String.Format("Unable to create config element {0} : ", name) & ex.ToString(), clsLog2.Level.FATAL, logSource)
        End Try

    End Sub
    Public Sub resetConfig()
        mySYS.log.addlog("Resetting Config file...", clsLog2.Level.INFO, logSource)
        Try
            createConfigElements() 'Reset all config elements in the configurationElements list
            saveConfig() 'Save the config list to file
            loadConfigFile() 'Reload config
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString(), clsLog2.Level.FATAL, logSource)
        End Try
    End Sub
    Private Sub loadConfigFile()
        mySYS.log.addlog("Loading Config file...", clsLog2.Level.INFO, logSource)
        Try
            Dim xmlc As New XmlDocument
            xmlc.Load(configFile)
            Dim xmlR As XmlNode
            xmlR = xmlc.DocumentElement

            If IsNothing(xmlR.SelectSingleNode("/Config").Attributes("Version")) Then
                mySYS.log.addlog("Invalid Config format.", clsLog2.Level.WARN, logSource)
            Else
                Dim loadedVersion As String = xmlR.SelectSingleNode("/Config").Attributes("Version").Value
                If loadedVersion < _configVersion Then
                    mySYS.log.addlog("Older Config version: " & loadedVersion, clsLog2.Level.WARN, logSource)
                Else
                    mySYS.log.addlog("Config version: " & loadedVersion, clsLog2.Level.INFO, logSource)
                End If
            End If
            'We'll loop through all the defined config sections which are one level below the main parent (config)
            For Each node As XmlNode In xmlR.SelectSingleNode("/Config")
                For Each subNode As XmlNode In xmlR.SelectSingleNode("/Config/" & node.Name)
                    Dim configName As String = node.Name & "." & subNode.Name
                    mySYS.log.addlog(String.Format("Reading {0} => {1}", configName, subNode.InnerText), clsLog2.Level.DEBUG, logSource)
                    'Set config value:
                    setConfig(configName, System.Text.RegularExpressions.Regex.Replace(subNode.InnerText, "[\n\r]", ""))
                    Select Case configName
                        Case "General.LogLevel"
                            mySYS.log.setMinLevel(getConfig("General.LogLevel"))
                    End Select
                Next
            Next
            'Do some extra processing:
            buildSourceLists()
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, logSource)
        End Try
    End Sub
    Private Sub buildSourceLists()
        Try
            Dim lst As New ArrayList
            'WeatherService valuelist contains:
            '   * Online Weather
            '   * ActiveSky
            '   Check config if IVAO/VATSIM services are enabled
            '   If yes => add them to the list
            lst.Add("Online")
            lst.Add("ActiveSky")
            If getConfig("General.IVAOEnabled") Then lst.Add("IVAO")
            If getConfig("General.VATSIMEnabled") Then lst.Add("VATSIM")
            configurationElements("ACARS.SourceWeather") = New cItem(VariantType.String) With {.s = getConfig("ACARS.SourceWeather"), .valueList = lst.ToArray(GetType(String))}
            lst.Clear()
            'InitFPL contains the option for the provider to be VA Services, PFPX or just manually inserted data:
            '   If config is set for VA -> add "VA"
            '   If TOPCAT/PFPX is enabled -> Add "PFPX"
            '   If IVAO/VATSIM is enabled also -> Add "IVAO" & "VATSIM"
            If getConfig("General.VAEnabled") Then lst.Add("VA")
            If getConfig("General.TOPCATEnabled") And getConfig("PFPX.DataFolder") <> "" Then
                lst.Add("PFPX")
            End If
            If getConfig("General.IVAOEnabled") Then lst.Add("IVAO")
            If getConfig("General.VATSIMEnabled") Then lst.Add("VATSIM")
            configurationElements("ACARS.SourceAOCINIT") = New cItem(VariantType.String) With {.s = getConfig("ACARS.SourceAOCINIT"), .valueList = lst.ToArray(GetType(String))}
            lst.Clear()

            'Loadsheet provider options can be Hoppie or FPL Bridge/TOPCAT which are the most popular flight planning software at the moment:
            If getConfig("General.HOPPIEEnabled") Then lst.Add("HOPPIE")
            If getConfig("General.TOPCATEnabled") And getConfig("PFPX.DataFolder") <> "" Then lst.Add("PFPX")
            configurationElements("ACARS.SourceLOADSHEET") = New cItem(VariantType.String) With {.s = getConfig("ACARS.SourceLOADSHEET"), .valueList = lst.ToArray(GetType(String))}
            lst.Clear()

            'The Top of descent and descend clearance request can be sent via Hoppie or TOPCAT
            If getConfig("General.HOPPIEEnabled") Then lst.Add("HOPPIE")
            If getConfig("General.TOPCATEnabled") Then lst.Add("TOPCAT")
            configurationElements("ACARS.SourceTODCLDC") = New cItem(VariantType.String) With {.s = getConfig("ACARS.SourceTODCLDC"), .valueList = lst.ToArray(GetType(String))}
            lst.Clear()

            'ATIS can be obtained from online weather source anytime (if internet is available) but can also be obtained by sending a ATIS request to the ATC liveries
            lst.Add("WEATHER")
            If getConfig("General.VATSIMEnabled") Then lst.Add("VATSIM")
            If getConfig("General.IVAOEnabled") Then lst.Add("IVAO")
            configurationElements("ACARS.SourceATIS") = New cItem(VariantType.String) With {.s = getConfig("ACARS.SourceATIS"), .valueList = lst.ToArray(GetType(String))}
            lst.Clear()

            'Clearance can be obtained from the datalink, from another method (like hoppie connect, etc...)
            'OR just input manually
            lst.Add("SELF")
            If getConfig("General.HOPPIEEnabled") Then lst.Add("HOPPIE")
            If getConfig("General.VATSIMEnabled") Then lst.Add("VATSIM")
            If getConfig("General.IVAOEnabled") Then lst.Add("IVAO")
            configurationElements("ACARS.SourceCLX") = New cItem(VariantType.String) With {.s = getConfig("ACARS.SourceCLX"), .valueList = lst.ToArray(GetType(String))}
            lst.Clear()

            'If we have IVAO or VATSIM and Hoppie Connect then the options should be to choose to have cpdlc via HOPPIE or VATSIM or IVAO
            If getConfig("General.HOPPIEEnabled") Then lst.Add("HOPPIE")
            If getConfig("IVAO.IVAPEnabled") Then lst.Add("IVAO")
            If getConfig("VATSIM.ClientEnabled") Then lst.Add("VATSIM")
            configurationElements("CPDLC.Source") = New cItem(VariantType.String) With {.s = getConfig("CPDLC.Source"), .valueList = lst.ToArray(GetType(String))}
            lst.Clear()

            'CG source can be the simulator or TOPCAT
            lst.Add("FS")
            If getConfig("General.TOPCATEnabled") Then lst.Add("TOPCAT")
            configurationElements("WB.CGSource") = New cItem(VariantType.String) With {.s = getConfig("WB.CGSource"), .valueList = lst.ToArray(GetType(String))}

        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, logSource)
        End Try
    End Sub
    Friend Function getConfig(ByVal nam As String) As Object
        Try

            If configurationElements.ContainsKey(nam) Then
                Return configurationElements(nam).get
            End If
            mySYS.log.addlog(String.Format("Config element ({0}) does not exist", nam), clsLog2.Level.ERROR, logSource)
            Return False
        Catch ex As Exception
            mySYS.log.addlog(String.Format("Invalid config value: Element=> {0} | type => {1} | value => {2}", nam, configurationElements(nam).vType, configurationElements(nam).rawValue), clsLog2.Level.FATAL, logSource)
            Return False
        End Try

    End Function
    Friend Function updateConfig(ByVal nam As String, ByVal vl As String) As setConfigItemResult
        Dim r As New setConfigItemResult
        Try

            'if key exist and value is ok => update value and return true
            If configurationElements.ContainsKey(nam) Then
                'We already know it exists so we don't need to worry about casting null
                Dim c As cItem = DirectCast(configurationElements(nam), cItem)

                'First check if we can set the value by checking if its in the list of valid values:
                If IsNothing(c.valueList) Then

                Else
                    If Not c.valueList.Contains(vl) Then
                        r.message = String.Format("Invalid value ({0}) for element ({1}): [{2}]", vl, nam, String.Join("|", c.valueList))
                        r.id = 10002
                        mySYS.log.addlog(r.message, clsLog2.Level.WARN, logSource)
                        Return r
                    End If

                End If
                If configurationElements(nam).set(vl) Then
                    r.message = String.Format("Config element {0} set with value {1}", nam, vl)
                    r.success = True
                    r.id = 10000
                    mySYS.log.addlog(r.message, clsLog2.Level.DEBUG, logSource)
                    Return r
                Else
                    r.message = String.Format("Unable to set config element {0} with value {1}", nam, vl)
                    r.id = 10008
                    mySYS.log.addlog(r.message, clsLog2.Level.ERROR, logSource)
                    Return r
                End If
            End If
            r.message = String.Format("Config element ({0}) does not exist", nam)
            r.id = 10001
            mySYS.log.addlog(r.message, clsLog2.Level.WARN, logSource)
            Return r
        Catch ex As Exception
            r.message = String.Format("Unknown error: Element=> {0} | type => {1} | value => {2}", nam, configurationElements(nam).vType.ToString, configurationElements(nam).rawValue)
            r.id = 10009
            mySYS.log.addlog(r.message & vbNewLine & ex.ToString, clsLog2.Level.FATAL, logSource)
            Return r
        End Try

        'if key exist and value is ok => update value and return true
        'if key exist and value is wrong => do nothing, create debug log and set function to return false
        'if key doesn't exist => do nothing, create log and return false
    End Function
    Friend Function setConfig(ByVal nam As String, ByVal vl As String) As String
        Dim res As String = ""
        Try

            'if key exist and value is ok => update value and return true
            If configurationElements.ContainsKey(nam) Then
                'We already know it exists so we don't need to worry about casting null
                Dim c As cItem = DirectCast(configurationElements(nam), cItem)

                'First check if we can set the value by checking if its in the list of valid values:
                If Not IsNothing(c.valueList) Then
                    If Not c.valueList.Contains(vl) Then
                        res = String.Format("Invalid value ({0}) for element ({1}): [{2}]", vl, nam, String.Join("|", c.valueList))
                        mySYS.log.addlog(res, clsLog2.Level.WARN, logSource)
                        Return res
                    End If
                End If
                If configurationElements(nam).set(vl) Then
                    res = String.Format("Config element {0} set with value {1}", nam, vl)
                    mySYS.log.addlog(res, clsLog2.Level.DEBUG, logSource)
                    Return res
                Else
                    res = String.Format("Unable to set config element {0} with value {1}", nam, vl)
                    mySYS.log.addlog(res, clsLog2.Level.ERROR, logSource)
                    Return res
                End If
            End If
            res = String.Format("Config element ({0}) does not exist", nam)
            mySYS.log.addlog(res, clsLog2.Level.WARN, logSource)
            Return res
        Catch ex As Exception
            res = String.Format("Invalid config value: Element=> {0} | type => {1} | value => {2}", nam, configurationElements(nam).vType.ToString, configurationElements(nam).rawValue)
            mySYS.log.addlog(res & vbNewLine & ex.ToString, clsLog2.Level.FATAL, logSource)
            Return res
        End Try

        'if key exist and value is ok => update value and return true
        'if key exist and value is wrong => do nothing, create debug log and set function to return false
        'if key doesn't exist => do nothing, create log and return the message
    End Function
    Public Sub saveConfig()
        saveConfigFile()
    End Sub
    Public Sub reloadConfig()
        mySYS.log.addlog("Reloading config... ", clsLog2.Level.INFO, logSource)
        loadConfigFile() ' loadConfigFile() loads the config.xml file
    End Sub
    Private Sub saveConfigFile()
        Try
            mySYS.log.addlog("Saving Config file...", clsLog2.Level.INFO, logSource)
            Dim xmlDoc As New XmlDocument, xRoot As XmlElement
            xRoot = xmlDoc.CreateElement("Config")
            xRoot.SetAttribute("Version", _configVersion)
            Dim xLevelTwo As XmlElement = Nothing
            Dim xLevelThree As XmlElement = Nothing
            Dim currentLevelTwo As String = ""
            Dim newLevelTwo As String = ""
            Dim newElement = False
            'Loop through all the collection keys
            For Each itm As KeyValuePair(Of String, Object) In configurationElements
                'Create the LEVEL 2 element
                newLevelTwo = itm.Key.Split(".")(0)
                newElement = If(currentLevelTwo = newLevelTwo, False, True)
                If newElement Then xLevelTwo = xmlDoc.CreateElement(newLevelTwo)
                'Add the level 3 element:
                xLevelThree = xmlDoc.CreateElement(itm.Key.Split(New Char() {"."c}, 2)(1))
                'VERY IMPORTANT, we remove any newline markups or any other markups hidden inside the string:
                If System.Text.RegularExpressions.Regex.Replace(itm.Value.get, "[\n\r]", "") <> "" Then xLevelThree.InnerText = System.Text.RegularExpressions.Regex.Replace(itm.Value.get, "[\n\r]", "")

                'Add element to level 2:
                xLevelTwo.AppendChild(xLevelThree)
                'Then add level 2 to Root
                If newElement Then xLevelTwo = xRoot.AppendChild(xLevelTwo)
                'update current level
                currentLevelTwo = newLevelTwo
            Next
            'Add root and save
            xmlDoc.AppendChild(xRoot)
            xmlDoc.Save(configFile)
        Catch ex As Exception
            mySYS.log.addlog("saveConfigFile: " & ex.ToString(), clsLog2.Level.FATAL, logSource)
        End Try
    End Sub
    Public Sub updateConfigurationDictionary(ByVal frm As frmConfig)
        'This gets called by the CONFIG GUI when the save button is pressed. Before, the GUI fields will be validated
        'The following is executed for each tab and it's done based on the tab and control tags
        'Each control tag consists of two parts PARENT.CHILD (examples: General.LogLevel)
        'The dictionary will be updated with the respective PARENT.CHILD VALUE (examples: "LogLevel" = "INFO") for every control (child)
        'Then saveConfig is called to save it all to file

        For Each t As TabPage In frm.TabControl1.TabPages
            If t.Tag <> "" Then 'if Tab Tag is blank we should not be processing it
                'Create a list of controls only on the selected tab:
                Dim l As New clsListOfTaggedControls(t)
                Dim lctrls As List(Of Control) = l.getList

                'Loop through each control and update dictionary with their values:
                For Each ctrl As Control In lctrls
                    If TypeOf ctrl Is TextBox Then setConfig(t.Tag & "." & ctrl.Tag, DirectCast(ctrl, TextBox).Text)
                    If TypeOf ctrl Is CheckBox Then setConfig(t.Tag & "." & ctrl.Tag, DirectCast(ctrl, CheckBox).Checked)
                    If TypeOf ctrl Is ComboBox Then setConfig(t.Tag & "." & ctrl.Tag, DirectCast(ctrl, ComboBox).Text)
                    If TypeOf ctrl Is NumericUpDown Then setConfig(t.Tag & "." & ctrl.Tag, DirectCast(ctrl, NumericUpDown).Text)
                Next
            End If
        Next t

    End Sub
    Public Sub saveWindowPos(ByVal windowPos As Point)
        Try
            Dim xmlc As New XmlDocument
            xmlc.Load(configFile)
            Dim xmlR As XmlElement
            xmlR = xmlc.DocumentElement
            xmlR.SelectSingleNode("/Config/General/WindowX").InnerText = windowPos.X
            xmlR.SelectSingleNode("/Config/General/WindowY").InnerText = windowPos.Y
            xmlc.Save(configFile)
        Catch ex As Exception
            mySYS.log.addlog("Unable to save window position: " & ex.ToString(), clsLog2.Level.FATAL, logSource)
        End Try
    End Sub
    'Methods
    Public Function ProcessHTTPRequest(ByVal request As Uri) As clsWebServer.httpResponse
        'Prepare the http response object:
        '-------------------------------
        Dim _response As clsWebServer.httpResponse
        _response.ContentType = ""
        Try
            'Begin processing the request:
            If request.Query = "" Then
                _response.ResponseString = "<pre>"
                For Each itm As KeyValuePair(Of String, Object) In mySYS.config.configurationElements
                    _response.ResponseString &= String.Format("{0} => {1}", System.Web.HttpUtility.HtmlEncode(itm.Key), System.Web.HttpUtility.HtmlEncode(CStr(itm.Value.get))) & vbNewLine
                Next
                Return _response
            End If
            'Query has some text so we try to find the command parameter:
            'Ex: config?command=...
            If Not mdlUtils.validKey("command", request) Then
                _response.ResponseString = clsXML.fromError(ErrorID.missing_command, request.ToString, "", "")
                _response.ContentType = "text/xml"
                Return _response
            Else
                Dim command As String = System.Web.HttpUtility.ParseQueryString(request.Query).Get("command").ToLower
                Select Case command
                    Case "weathersource"

                        'Return current weatherSource if no other commands are specified
                        Dim newSource = ""
                        Dim currentsource = mySYS.WeatherService.weatherSource
                        Dim x = mdlUtils.validateHTTPRequest(request, {"newsource"}, False, True)

                        If x("result") Then
                            newSource = x("newsource").ToLower
                            If mySYS.WeatherService.validSources.Contains(newSource) Then
                                mySYS.WeatherService.weatherSource = newSource
                                Select Case newSource
                                    Case "activesky"
                                        'Create new instance of ActiveSky API to create a connection with it
                                        mySYS.WeatherService.loadActiveSky()
                                End Select
                                mySYS.log.addlog(String.Format("Changing weather source from {0} to {1}", currentsource, newSource), clsLog2.Level.INFO, logSource)
                            Else
                                mySYS.log.addlog(String.Format("Invalid new source: {0}", newSource), clsLog2.Level.WARN, logSource)
                            End If

                            _response.ResponseString = mySYS.WeatherService.weatherSource.ToUpper
                        Else
                            _response.ResponseString = x("errorMessage")
                        End If

                    Case "initfplsource"
                        'Return current INIT/FPL source if no other commands are specified
                        Dim newSource = ""
                        Dim currentsource As String = mySYS.config.getConfig("ACARS.SourceAOCINIT")
                        Dim x = mdlUtils.validateHTTPRequest(request, {"newsource"}, False, True)
                        If x("result") Then
                            newSource = x("newsource").ToUpper
                            'Set config value:
                            mySYS.config.setConfig("ACARS.SourceAOCINIT", newSource)

                            'Change ACARS source:
                            mySYS.log.addlog(String.Format("Changing init/fpl source from {0} to {1}", currentsource, newSource), clsLog2.Level.INFO, logSource)

                            _response.ResponseString = mySYS.config.getConfig("ACARS.SourceAOCINIT").ToUpper
                        Else
                            _response.ResponseString = x("errorMessage")
                        End If


                    Case "atissource"
                        'Return current ATIS source if no other commands are specified
                        Dim newSource = ""
                        Dim currentsource As String = mySYS.config.getConfig("ACARS.SourceATIS")
                        Dim x = mdlUtils.validateHTTPRequest(request, {"newsource"}, False, True)
                        If x("result") Then
                            newSource = x("newsource").ToUpper
                            'Set config value:
                            mySYS.config.setConfig("ACARS.SourceATIS", newSource)

                            'Change ACARS source:
                            mySYS.log.addlog(String.Format("Changing ATIS source from {0} to {1}", currentsource, newSource), clsLog2.Level.INFO, logSource)

                            _response.ResponseString = mySYS.config.getConfig("ACARS.SourceATIS").ToUpper
                        Else
                            _response.ResponseString = x("errorMessage")
                        End If

                    Case "update"
                        Dim x = mdlUtils.validateHTTPRequest(request, {"element", "value"}, False, True)
                        If x("result") Then
                            Dim updateResult = updateConfig(x("element"), x("value"))
                            If updateResult.success Then
                                _response.ResponseString = clsXML.success(request.ToString, updateResult.message)
                            Else
                                _response.ResponseString = clsXML.fromError(updateResult.id, request.ToString, "", updateResult.message)
                            End If
                        Else
                            _response.ResponseString = clsXML.fromError(ErrorID.missing_paramater, request.ToString, "", CStr(x("errorMessage")))
                        End If
                        _response.ContentType = "text/xml"
                    Case "edit"
                        _response.ResponseString = buildConfigEditor()
                    Case Else
                        _response.ResponseString = clsXML.fromError(ErrorID.invalid_command, request.ToString, "", "")
                        _response.ContentType = "text/xml"
                        mySYS.log.addlog("Invalid Config Commmand: " & command, clsLog2.Level.WARN, logSource)
                End Select

                Return _response
            End If
        Catch ex As Exception
            'Something went wrong
            Dim errorMessage As String = "Unable to send command to CONFIG."
            mdlUtils.handleException(ex, logSource, "processHTTRequest: " & errorMessage)
            _response.ResponseString = ""
            Return _response
        End Try
    End Function
    Public Function buildConfigEditor() As String
        Dim html As New Text.StringBuilder
        With html

            .AppendLine("<html>")
            .AppendLine("<head>")
            .AppendLine(String.Format("<title>{0} - Config Editor</title>", mySYS.name))
            'CSS References
            .AppendLine(clsHTMLHelper.linkCSS("/css/prosimutils.css"))
            .AppendLine(clsHTMLHelper.linkCSS("/css/config.css"))
            .AppendLine(clsHTMLHelper.linkCSS("/css/jquery-ui.css"))

            'JS references
            .AppendLine(clsHTMLHelper.linkJS("/js/jquery-1.10.2.js"))
            .AppendLine(clsHTMLHelper.linkJS("/js/jquery-ui.js"))
            .AppendLine(clsHTMLHelper.linkJS("/js/config.js"))

            .AppendLine("</head>")
            .AppendLine("<body>")
            .AppendLine("<form>")
            .AppendLine("<div class=""frmSearch""><input type=""text"" id=""search-box"" placeholder=""Country Name"" /><div id=""suggesstion-box""></div></div>")
            .AppendLine("<table>")
            Dim ci As New cItem
            For Each kvp As KeyValuePair(Of String, Object) In configurationElements
                ci = DirectCast(kvp.Value, cItem)
                If ci.isVisible Then
                    If IsNothing(ci.valueList) Then
                        .AppendLine(String.Format("<tr><td class=""configkey""><label for=""{0}"">{0}</label></td><td class=""configvalue""><input type=""text"" name={0} value=""{1}"" {2}/></td></tr>", kvp.Key, System.Web.HttpUtility.HtmlEncode(CStr(ci.get)), If(ci.isEnabled, "", "disabled")))
                    Else
                        'Parameter has a specific list:
                        .AppendLine(String.Format("<tr><td class=""configkey""><label for=""{0}"">{0}</label></td><td class=""configvalue""><select name=""{0}"" {1}>", kvp.Key, If(ci.isEnabled, "", "disabled")))
                        For Each _itm As String In ci.valueList
                            If ci.get = _itm Then
                                .AppendLine(String.Format("<option value=""{0}"" selected=""selected"">{0}</option>", System.Web.HttpUtility.HtmlEncode(_itm)))
                            Else
                                .AppendLine(String.Format("<option value=""{0}"">{0}</option>", System.Web.HttpUtility.HtmlEncode(_itm)))
                            End If
                        Next
                        .AppendLine("</select></td></tr>")
                    End If
                End If
            Next
            .AppendLine("</table>")
            .AppendLine("</form>")
            .AppendLine("</body>")
            .AppendLine("</html>")
        End With
        Return html.ToString
    End Function
End Class
