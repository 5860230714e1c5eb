''' <summary>
''' Main window: the loading status, then one line per module with its status and the active status messages.
''' </summary>
Public Class frmMain
    Inherits Form

    Private lblStatus As New Label With {.Dock = DockStyle.Top, .Height = 24}
    Private txtModules As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Font = New Font(FontFamily.GenericMonospace, 9)}
    Private pnlButtons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 36}
    ''' <summary>
    ''' The one-second timer drives every refresh; it starts in the constructor, before loading
    ''' begins, so the label shows startup progress from the first tick.
    ''' </summary>
    Private WithEvents refreshTimer As New Timer With {.Interval = 1000}
    Private WithEvents btnConfig As New Button With {.Text = "Configuration", .AutoSize = True}
    Private WithEvents btnDatabase As New Button With {.Text = "Database", .AutoSize = True}
    Private WithEvents btnInstall As New Button With {.Text = "Install ACARS", .AutoSize = True}
    Private WithEvents btnExit As New Button With {.Text = "Exit", .AutoSize = True}
    ''' <summary>
    ''' Makes the saved-position and start-minimized settings apply once, on the first tick after
    ''' loading completes, because config is set only during loading.
    ''' </summary>
    Private settingsApplied As Boolean = False
    ''' <summary>
    ''' Last combined module and ProSim status sent; it starts as Nothing, so the first tick after
    ''' loading always sends.
    ''' </summary>
    Private sentStatus As String

    Public Sub New()
        Text = mySYS.name
        Size = New Size(520, 420)
        pnlButtons.Controls.AddRange({btnConfig, btnDatabase, btnInstall, btnExit})
        Controls.AddRange({txtModules, pnlButtons, lblStatus})
        refreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Loading starts on Shown rather than in the constructor, so the window is on screen before
    ''' the background loading thread runs.
    ''' </summary>
    Private Sub frmMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        startLoading()
    End Sub

    Private Sub refreshTimer_Tick(sender As Object, e As EventArgs) Handles refreshTimer.Tick
        lblStatus.Text = statusMessage
        If Not loadingCompleted Then Exit Sub
        If Not settingsApplied Then
            settingsApplied = True
            If config.getConfig("General.SaveWindowPosition") Then Location = New Point(config.getConfig("General.WindowX"), config.getConfig("General.WindowY"))
            If config.getConfig("General.StartMinimized") Then WindowState = FormWindowState.Minimized
        End If
        ' The module digits go to ProSim whenever they or ProSim's own state change (it hears them only while connected).
        Dim moduleStatus As String = myWebServer.getModuleStatus() & prosim.Info.status
        If moduleStatus <> sentStatus Then
            sentStatus = moduleStatus
            ' The send runs as a thread-pool task, so the tick on the UI thread does not wait for
            ' it.
            Task.Run(AddressOf myWebServer.sendModuleStatus)
        End If
        Dim lines As New List(Of String) From {mySYS.Info.lblStatus()}
        ' Late binding through Object lets one loop call Info.lblStatus on every module type;
        ' modules still Nothing, or cleared by unloading, are skipped.
        For Each m As Object In New Object() {prosim, fs, ACARS, hoppie, IVAO, VATSIM, TOPCAT, PFPX, CPDLC, ADSC, ATIS, SATCOM}
            If Not IsNothing(m) Then lines.Add(m.Info.lblStatus())
        Next
        If Not IsNothing(FMS) Then lines.Add("FMS: " & FMS.Info.status)
        ' ToArray makes the loop run over a copy of the message ids.
        For Each id In mySYS.status.messages.items.ToArray
            lines.Add(String.Format("{0} {1}: {2}", id, mySYS.status.applicationMessages(id).type, mySYS.status.applicationMessages(id).message))
        Next
        ' Normalizing turns both bare LF and CRLF inside module lines into CRLF for the multiline
        ' box, e.g. "A" & vbLf & "B" becomes "A" & vbCrLf & "B".
        Dim text As String = String.Join(vbCrLf, lines).Replace(vbCr & vbLf, vbLf).Replace(vbLf, vbCrLf)
        ' Assigning only on change keeps the text box from being reset every second.
        If txtModules.Text <> text Then txtModules.Text = text
    End Sub

    Private Sub btnConfig_Click(sender As Object, e As EventArgs) Handles btnConfig.Click
        ' The button does nothing until loading completes.
        If loadingCompleted Then
            myFrmConfig = New frmConfig
            myFrmConfig.Show()
        End If
    End Sub

    Private Sub btnDatabase_Click(sender As Object, e As EventArgs) Handles btnDatabase.Click
        If loadingCompleted Then
            myFrmDatabase = New frmDatabase
            myFrmDatabase.Show()
        End If
    End Sub

    Private Sub btnInstall_Click(sender As Object, e As EventArgs) Handles btnInstall.Click
        If loadingCompleted Then InstallACARSFiles()
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Close()
    End Sub

    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Before loading completes, closing skips the prompt, the position save and unloading.
        If Not loadingCompleted Then Exit Sub
        If config.getConfig("General.WarnWhenClose") AndAlso MsgBox("Exit " & mySYS.name & "?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
            e.Cancel = True
            Exit Sub
        End If
        ' The position is saved before unloadApplication clears the modules.
        If config.getConfig("General.SaveWindowPosition") Then config.saveWindowPos(Location)
        unloadApplication()
    End Sub
End Class
