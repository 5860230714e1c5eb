Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Shares the started program with the other collections and does not start or stop any host.
''' </summary>
<Collection("program")>
Public Class StartTests

    Private Shared Function mainWindowText() As String
        ' Gives the program time to refresh its window before the text is read through Invoke on
        ' the UI thread.
        Threading.Thread.Sleep(1500)
        Return ProgramFixture.onUI(Function() myFrmMain.Controls.OfType(Of TextBox).First.Text)
    End Function

    <Fact>
    Public Sub StartEndsReadyWithModulesListedAndServing()
        ' The fixture waits until loading has completed, so the final status is already set.
        Assert.Equal("SYSTEM: Ready!", statusMessage)
        Dim text As String = mainWindowText()
        Assert.Contains("HTTPD: LISTENING", text)
        ' No simulator is running here, because SimTests stop theirs in Dispose.
        Assert.Contains("FS NOT RUNNING", text)
        Assert.Equal("TEST OK", ProgramFixture.get("/test").Trim)
        Assert.Contains("<html>", ProgramFixture.get("/"))
    End Sub

    <Fact>
    Public Sub ConfigWindowSaveIsReadOnNextStart()
        ' The log length is noted first, so only entries added during this test are checked later.
        Dim logged As Integer = log.getLog().Length, lists As String() = {"HOPPIE.Poll", "PFPX.TimeFrameBefore", "ACARS.SourceWeather"}
        Dim shown As String() = ProgramFixture.onUI(Function()
                                                        Dim frm As New frmConfig
                                                        frm.Show()
                                                        ' Finds the ComboBox on the tab named by the part
                                                        ' before the dot, with the part after the dot as its
                                                        ' Tag. For example, "General.LogLevel" gives tab
                                                        ' "General" and Tag "LogLevel".
                                                        Dim box = Function(key As String) frm.TabControl1.TabPages(key.Split("."c)(0)).Controls.OfType(Of ComboBox).First(Function(c) c.Tag = key.Split("."c)(1))
                                                        ' Set to DEBUG, so the reread below can be told
                                                        ' apart from the INFO set just before it.
                                                        box("General.LogLevel").SelectedItem = "DEBUG"
                                                        ' The texts are read before Save, so they show what
                                                        ' the window loaded.
                                                        Dim texts As String() = lists.Select(Function(k) box(k).Text).ToArray
                                                        ' The form's first Button is clicked as Save.
                                                        frm.Controls.OfType(Of Button).First.PerformClick()
                                                        Return texts
                                                    End Function)
        ' Lists of numbers and the weather source show the current setting, and Save writes it back.
        Assert.Equal(lists.Select(Function(k) CStr(config.getConfig(k))), shown)
        Dim logTail As String = CStr(log.getLog()).Substring(logged)
        ' An empty list text would be logged as an invalid empty value when Save runs.
        Assert.DoesNotContain(lists, Function(k) logTail.Contains("Invalid value () for element (" & k & ")"))
        Dim saved As String = File.ReadAllText(Path.Combine(ProgramFixture.Folder, "config", "config.xml"))
        ' 8085 is the port the fixture's web requests use.
        Assert.Contains("<WWWPort>8085</WWWPort>", saved)
        ' The level is forced to INFO, so finding DEBUG afterwards proves the new config object
        ' applied the saved level.
        clsLog2.minLevel = clsLog2.Level.INFO
        Dim reread As New clsConfig2
        Assert.Equal("DEBUG", reread.getConfig("General.LogLevel"))
        Assert.Equal(clsLog2.Level.DEBUG, clsLog2.minLevel)
    End Sub

    <Fact>
    Public Sub DatabaseWindowShowsBothTables()
        Dim rows As Integer() = ProgramFixture.onUI(Function()
                                                        Dim frm As New frmDatabase
                                                        frm.Show()
                                                        ' The first control is the TabControl, and each
                                                        ' tab's first control is a DataGridView.
                                                        Dim tabs As TabControl = frm.Controls(0)
                                                        Return tabs.TabPages.Cast(Of TabPage).Select(Function(p) CType(p.Controls(0), DataGridView).RowCount).ToArray
                                                    End Function)
        Assert.Equal(2, rows.Length)
        Assert.All(rows, Sub(n) Assert.True(n > 1))
    End Sub

    <Fact>
    Public Sub LogSaveWritesEntries()
        log.addlog("entry to keep", clsLog2.Level.FATAL, "TEST")
        log.save()
        ' Every file under the log path is searched, since the saved file's name is not known
        ' here.
        Dim saved = Directory.GetFiles(mySYS.logPath).Select(Function(f) File.ReadAllText(f))
        Assert.Contains(saved, Function(t) t.Contains("entry to keep"))
    End Sub

    <Fact>
    Public Sub OldLogShowsNoErrorsWhenEmptyAndPurgesOnlyWhatIsAsked()
        Dim old As New clsLog
        ' A new log object with no errors recorded gives an empty text.
        Assert.Equal("", old.ShowErrors())
        Dim logFile As String = Path.Combine(ProgramFixture.Folder, "log", "old.log.txt"), errorFile As String = Path.Combine(ProgramFixture.Folder, "error", "old.debug.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(errorFile))
        File.WriteAllText(logFile, "log")
        File.WriteAllText(errorFile, "debug")
        Try
            ' Log files only; OK on the confirmation and on the result.
            ProgramFixture.onUI(Function()
                                    ' The timer ticks on the UI thread while the delete shows its
                                    ' boxes. Every 300 ms it clicks OK on the first open form,
                                    ' other than the main window, that has such a button.
                                    Dim ok As New Timer With {.Interval = 300}
                                    AddHandler ok.Tick, Sub()
                                                            For Each f As Form In Application.OpenForms
                                                                Dim b = f.Controls.OfType(Of Button).FirstOrDefault(Function(c) c.Text.Replace("&", "") = "OK")
                                                                If f IsNot myFrmMain AndAlso b IsNot Nothing Then
                                                                    b.PerformClick()
                                                                    Exit For
                                                                End If
                                                            Next
                                                        End Sub
                                    ok.Start()
                                    old.DeleteLogFiles(True, False)
                                    ' Stopped, so no later dialog gets clicked.
                                    ok.Stop()
                                    Return True
                                End Function)
            Assert.False(File.Exists(logFile))
            Assert.True(File.Exists(errorFile))
        Finally
            ' The error file is removed whatever the outcome.
            File.Delete(errorFile)
        End Try
    End Sub

    <Fact>
    Public Sub UiExceptionShowsDialogAndRetryKeepsRunning()
        Dim dialogTitle As String = Nothing
        ProgramFixture.onUI(Function()
                                ' Same timer pattern as above. It stops itself on the first Retry
                                ' button it finds and keeps that dialog's title.
                                Dim retry As New Timer With {.Interval = 300}
                                AddHandler retry.Tick, Sub()
                                                           For Each f As Form In Application.OpenForms
                                                               Dim b = f.Controls.OfType(Of Button).FirstOrDefault(Function(c) c.Text.Replace("&", "") = "Retry")
                                                               If b IsNot Nothing Then
                                                                   retry.Stop()
                                                                   dialogTitle = f.Text
                                                                   b.PerformClick()
                                                                   Exit For
                                                               End If
                                                           Next
                                                       End Sub
                                retry.Start()
                                ' This raises the thread-exception handler the program set. The
                                ' call returns once Retry is clicked.
                                Application.OnThreadException(New InvalidOperationException("boom"))
                                Return True
                            End Function)
        Assert.Equal("Application Error", dialogTitle)
        ' After Retry, the main form still exists and the web server still answers.
        Assert.False(myFrmMain.IsDisposed)
        Assert.Equal("TEST OK", ProgramFixture.get("/test").Trim)
    End Sub

    <Fact>
    Public Sub StatusMessageShowsAndGoes()
        ' Setting status code 781 shows "781 ERROR" in the main window, and unsetting it removes
        ' the line.
        mySYS.status.messages.set(781)
        Assert.Contains("781 ERROR", mainWindowText())
        mySYS.status.messages.unset(781)
        Assert.DoesNotContain("781 ERROR", mainWindowText())
    End Sub
End Class
