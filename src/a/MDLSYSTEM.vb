Imports ProSimUtils
Imports System.Net.Sockets

Namespace Global.a
''' <summary>
''' Holds the shared subsystem instances and runs the startup and shutdown sequence.
''' </summary>
Module mdlSystem
    'GUI
    Private systemModule As String = "SYSTEM"
    ''' <summary>
    ''' Pause in milliseconds after each startup step.
    ''' </summary>
    Private sleepTime As Integer = 500
    Public myFrmConfig As frmConfig = Nothing
    Public myFrmMain As frmMain = Nothing
    Public myFrmDatabase As frmDatabase = Nothing

    Public WithEvents myLog As clsLog
    Public myConfig As clsConfig2
    Public WithEvents ProSim As clsProsim 'This is the key class to manage ProSim
    Public myFS As clsFS
    Public myMessages As clsMessages
    Public myACARS As clsACARS
    Public myWebServer As clsWebServer
    Public myIVAO As clsIVAO
    Public myVATSIM As clsVATSIM
    Public myTOPCAT As clsTOPCAT
    Public myHoppie As clsHoppie
    Public myDatabase As clsDatabase
    Public myPFPX As clsPFPX
    Public myCPDLC As clsCPDLC

    ''' <summary>
    ''' Keys are set only after each constructor returns; the ACARS module is recorded as "dlm900".
    ''' </summary>
    Public modulesStatus As New Dictionary(Of String, Boolean)

    'System Information
    Friend appName As String = "ProSimUtils"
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
    Function isEnabled(ByVal bb_object As Object) As Boolean
        'Sometimes the object is null but the object is declared, so a test of the enabled property fails.
        Try
            Return bb_object.enabled
        Catch
            Return False
        End Try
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
            myLog = New clsLog
            setModuleStatus("log", True)
            Threading.Thread.Sleep(sleepTime)
            '===========================
            'LOAD INFRASTRUCTURE
            '===========================
            'Display useful info
            showSystemInfo()
            statusMessage = "CONFIG: Loading..."
            myConfig = New clsConfig2
            setModuleStatus("config", True)
            Threading.Thread.Sleep(sleepTime)
            'Local HTTPD sever for helpsystem and MCDU
            statusMessage = "HTTPD: Loading..."
            myWebServer = New clsWebServer
            setModuleStatus("httpd", True)
            Threading.Thread.Sleep(sleepTime)
            'Local database. Optional for future enhancements. Currently used to store config files for MCDU
            statusMessage = "DATABASE: Loading..."
            myDatabase = New clsDatabase
            setModuleStatus("database", True)
            Threading.Thread.Sleep(sleepTime)
            statusMessage = "PROSIM: Loading..."
            'ProSim (industry agnostic)
            ProSim = New clsProsim
            setModuleStatus("prosim", True)
            Threading.Thread.Sleep(sleepTime)
            statusMessage = "FS: Loading..."
            'FS interface
            myFS = New clsFS
            setModuleStatus("fs", True)
            Threading.Thread.Sleep(sleepTime)
            statusMessage = "ACARS: Loading..."
            myACARS = New clsACARS
            setModuleStatus("dlm900", True)
            Threading.Thread.Sleep(sleepTime)
            statusMessage = "MESSAGES: Loading..."
            myMessages = New clsMessages
            setModuleStatus("messages", True)
            Threading.Thread.Sleep(sleepTime)
            '===========================
            'LOAD DATA LINK MODULES
            '===========================
            loadDataLinkModules()
            'End
            statusMessage = "SYSTEM: Ready!"
            Threading.Thread.Sleep(sleepTime)
            ' Set only after every step, including the data link modules, has run.
            loadingCompleted = True
            myLog.addLog("Loading completed!", clsLog.Level.INFO, systemModule)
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

    End Sub
    Public Sub unloadDataLinkModules()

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
    ''' Requires myDatabase to be set; if it is Nothing, the unload call throws.
    ''' </summary>
    Public Sub unloadInfrastructure()
        myMessages = Nothing
        myACARS = Nothing
        myFS = Nothing
        ProSim = Nothing
        myDatabase.unload()
        myDatabase = Nothing
        myWebServer = Nothing
    End Sub
    Public Sub unloadApplication()
        ' Data link modules go first, then the infrastructure they were loaded on.
        unloadDataLinkModules()
        unloadInfrastructure()
    End Sub
End Module
End Namespace
