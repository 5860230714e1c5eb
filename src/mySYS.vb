Imports System.Net.Sockets

''' <summary>
''' Holds the shared subsystem instances and runs the startup and shutdown sequence.
''' </summary>
Module mySYS
    'GUI
    Private systemModule As String = "SYSTEM"
    ''' <summary>
    ''' Pause in milliseconds after each startup step.
    ''' </summary>
    Private sleepTime As Integer = 500
    Public myFrmConfig As frmConfig = Nothing
    Public myFrmMain As frmMain = Nothing
    Public myFrmDatabase As frmDatabase = Nothing

    Public log As clsLog2
    Public config As clsConfig2
    Public WithEvents prosim As clsProsim 'This is the key class to manage ProSim
    Public fs As clsFS
    Public messages As clsMessages
    Public ACARS As clsACARS
    Public myWebServer As clsWebServer
    Public IVAO As clsIVAO
    Public VATSIM As clsVATSIM
    Public TOPCAT As clsTOPCAT
    Public hoppie As clsHoppie
    Public DATABASE As clsDatabase
    Public PFPX As clsPFPX
    Public CPDLC As clsCPDLC
    Public FMS As clsFMS
    Public ATIS As clsATIS
    Public ADSC As clsADSC
    Public SATCOM As clsSATCOM
    Public VA As clsVirtualAirline
    Public WeatherService As clsWeatherService
    Public Aircraft As clsAircraft
    Public status As clsStatus
    Public debug As New clsDebugger
    Public PSUServer As clsPSUServer
    Public FDR As clsFDR
    Public cSettings As New _SETTINGS
    Public Info As _INFO
    Public airline As _AIRLINE

    Public Structure _INFO
        Public status As Integer
        Public message As String
        Public Shared IPs As Net.IPHostEntry
        Public Function lblStatus() As String
            Return "HTTPD: " & If(status = 0, "LISTENING", "STOPPED " & message)
        End Function
    End Structure
    Public Class _SETTINGS
        Public ReadOnly Property DatabasePath As String
            Get
                Return mySYS.databasePath
            End Get
        End Property
    End Class
    Public Structure _AIRLINE
        Public code As String
    End Structure

    ''' <summary>
    ''' Keys are set only after each constructor returns; the ACARS module is recorded as "dlm900".
    ''' </summary>
    Public modulesStatus As New Dictionary(Of String, Boolean)

    'System Information
    Friend name As String = "ProSimUtils"
    ''' <summary>
    ''' Major.Minor.Revision; the build number is left out.
    ''' </summary>
    Friend appVersion As String = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
    Friend statusMessage As String = "SYSTEM: Starting..."
    Friend loadingCompleted As Boolean = False

    'Directories
    Friend appPath As String = Application.StartupPath
    Friend tmpPath As String = appPath & "\tmp"
    Friend configPath As String = appPath & "\config"
    Friend logPath As String = appPath & "\log"
    Friend wwwPath As String = appPath & "\www"
    Friend phpPath As String = appPath & "\php"
    Friend templatesPath As String = appPath & "\templates"
    Friend databasePath As String = appPath & "\database"

    ''' <summary>
    ''' Late-bound read of enabled. A null reference or a missing member returns False instead of
    ''' throwing.
    ''' </summary>
    Function isEnabled(ByVal obj As Object) As Boolean
        'Sometimes the object is null but the object is declared, so a test of the enabled property fails.
        Try
            Return obj.enabled
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Program start: the main window calls startLoading once it is shown.
    ''' </summary>
    Public Sub Main()
        Application.EnableVisualStyles()
        AddHandler Application.ThreadException, AddressOf New ThreadExceptionHandler().Application_ThreadException
        myFrmMain = New frmMain
        Application.Run(myFrmMain)
    End Sub
    Friend Function getTimeStamp() As String
        Return Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
    End Function
    Friend Sub startLoading()
        ' Background thread, so the process can exit without waiting for loading to finish.
        Dim loading_thread As New Threading.Thread(AddressOf loadApplication)
        loading_thread.IsBackground = True
        loading_thread.Start()
    End Sub
    Private Sub loadApplication()
        Try
            'Be sure to give time to the main form to come up
            Threading.Thread.Sleep(500)
            statusMessage = "LOG: Initilizing..."
            log = New clsLog2
            status = New clsStatus
            For Each folder In {tmpPath, configPath, logPath, wwwPath, templatesPath, databasePath}
                IO.Directory.CreateDirectory(folder)
            Next
            setModuleStatus("log", True)
            Threading.Thread.Sleep(sleepTime)
            '===========================
            'LOAD INFRASTRUCTURE
            '===========================
            'Display useful info
            showSystemInfo()
            statusMessage = "CONFIG: Loading..."
            config = New clsConfig2
            airline.code = config.getConfig("ACARS.CompanyICAO")
            setModuleStatus("config", True)
            Threading.Thread.Sleep(sleepTime)
            'Local HTTPD sever for helpsystem and MCDU
            statusMessage = "HTTPD: Loading..."
            myWebServer = New clsWebServer
            setModuleStatus("httpd", True)
            Threading.Thread.Sleep(sleepTime)
            'Local database. Optional for future enhancements. Currently used to store config files for MCDU
            statusMessage = "DATABASE: Loading..."
            DATABASE = New clsDatabase
            setModuleStatus("database", True)
            Threading.Thread.Sleep(sleepTime)
            statusMessage = "PROSIM: Loading..."
            'ProSim (industry agnostic)
            prosim = New clsProsim
            FMS = New clsFMS
            setModuleStatus("prosim", True)
            Threading.Thread.Sleep(sleepTime)
            statusMessage = "FS: Loading..."
            'FS interface
            fs = New clsFS
            setModuleStatus("fs", True)
            Threading.Thread.Sleep(sleepTime)
            statusMessage = "ACARS: Loading..."
            ACARS = New clsACARS
            setModuleStatus("dlm900", True)
            Threading.Thread.Sleep(sleepTime)
            statusMessage = "MESSAGES: Loading..."
            messages = New clsMessages
            setModuleStatus("messages", True)
            Threading.Thread.Sleep(sleepTime)
            '===========================
            'LOAD DATA LINK MODULES
            '===========================
            loadDataLinkModules()
            Aircraft = New clsAircraft ' after TOPCAT, a source of its weights and stations (WB.CGSource)
            prosim.connect()
            myWebServer.startServer()
            'End
            statusMessage = "SYSTEM: Ready!"
            Threading.Thread.Sleep(sleepTime)
            ' Set only after every step, including the data link modules, has run.
            loadingCompleted = True
            log.addlog("Loading completed!", clsLog2.Level.INFO, systemModule)
        Catch ex As Exception
            ' Any startup failure ends the whole process after showing the stack trace.
            MsgBox("ERROR LOADING THE APPLICATION!" & ControlChars.CrLf & ex.StackTrace, MsgBoxStyle.Critical)
            End
        End Try
    End Sub
    'Manage startup routine
    Private Sub setModuleStatus(module_name As String, module_status As Boolean)
        ' Insert or overwrite, so the same key can be set twice.
        If modulesStatus.ContainsKey(module_name) Then
            modulesStatus(module_name) = module_status
        Else
            modulesStatus.Add(module_name, module_status)
        End If
    End Sub

    Public Sub loadDataLinkModules()
        WeatherService = New clsWeatherService
        IVAO = New clsIVAO
        VATSIM = New clsVATSIM
        TOPCAT = New clsTOPCAT
        hoppie = New clsHoppie
        PFPX = New clsPFPX
        CPDLC = New clsCPDLC
        ADSC = New clsADSC
        ATIS = New clsATIS
        SATCOM = New clsSATCOM
        VA = New clsVirtualAirline
        PSUServer = New clsPSUServer
        ' The recorder's Windows Forms timer ticks on the UI thread.
        myFrmMain.Invoke(Sub() FDR = New clsFDR)
        For Each m In {"weather", "ivao", "vatsim", "topcat", "hoppie", "pfpx", "cpdlc", "adsc", "atis", "satcom", "va", "psu", "fdr"}
            setModuleStatus(m, True)
        Next
    End Sub
    Public Sub unloadDataLinkModules()
        If Not IsNothing(ATIS) AndAlso ATIS.isRunning Then ATIS.stop()
        WeatherService = Nothing
        IVAO = Nothing
        VATSIM = Nothing
        TOPCAT = Nothing
        hoppie = Nothing
        PFPX = Nothing
        CPDLC = Nothing
        ADSC = Nothing
        ATIS = Nothing
        SATCOM = Nothing
        VA = Nothing
        PSUServer = Nothing
        FDR = Nothing
    End Sub
    Public Sub showSystemInfo()
        Dim OSVersion As String
        Dim OSArchitecture As String
        Dim DotNetVersion As String

        OSVersion = String.Format("OS Version: {0}", Environment.OSVersion.ToString())
        OSArchitecture = String.Format("OS Architecture: {0} bits", If(Environment.Is64BitOperatingSystem, "64", "32"))
        DotNetVersion = String.Format("DOT NET Version: {0}", Environment.Version.ToString())
    End Sub
    ''' <summary>
    ''' Requires DATABASE to be set; if it is Nothing, the unload call throws.
    ''' </summary>
    Public Sub unloadInfrastructure()
        messages = Nothing
        ACARS = Nothing
        fs = Nothing
        prosim = Nothing
        DATABASE.unload()
        DATABASE = Nothing
        myWebServer.stopServer()
        myWebServer = Nothing
    End Sub
    Public Sub unloadApplication()
        ' Data link modules go first, then the infrastructure they were loaded on.
        unloadDataLinkModules()
        unloadInfrastructure()
        log.save()
    End Sub
End Module
