Imports System.IO
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Starts the host stand-ins (stubs/Hosts), which point the program's config at them, then the program once
''' through Sub Main on its own UI thread. The test host's folder is the program folder (Application.StartupPath).
''' </summary>
Public Class ProgramFixture
    Implements IDisposable
    Public Shared ReadOnly Folder As String = Windows.Forms.Application.StartupPath
    Public Shared hostOutput As New Text.StringBuilder
    Private hosts As Process

    Public Sub New()
        instance = Me
        ' The build copies the files that ship with the program beside the tests; the fixture puts them in the
        ' program folder.
        For Each shipped In {"database", "config", "ACARS", "templates", "www"}
            Dim from As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, shipped)
            If Not Directory.Exists(from) Then Continue For
            For Each f In Directory.GetFiles(from, "*", SearchOption.AllDirectories)
                Dim target As String = Path.Combine(Folder, f.Substring(AppDomain.CurrentDomain.BaseDirectory.Length).TrimStart("/"c, "\"c))
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                File.Copy(f, target, True)
            Next
        Next
        File.Delete(Path.Combine(Folder, "config", "config.xml"))
        Dim exe As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/Hosts/bin/Debug/net48/Hosts.exe"))
        hosts = Process.Start(New ProcessStartInfo("mono", """" & exe & """ """ & Folder & """") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardInput = True})
        Dim ready As New ManualResetEvent(False)
        AddHandler hosts.OutputDataReceived, Sub(s, e)
                                                 SyncLock hostOutput
                                                     hostOutput.AppendLine(e.Data)
                                                 End SyncLock
                                                 If e.Data = "Hosts ready" Then ready.Set()
                                             End Sub
        hosts.BeginOutputReadLine()
        ready.WaitOne(30000)
        Dim ui As New Thread(AddressOf mySYS.Main)
        ui.IsBackground = True
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Dim until As Date = Now.AddSeconds(60)
        While Not loadingCompleted AndAlso Now < until
            Thread.Sleep(200)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        hosts.Kill()
    End Sub

    ''' <summary>
    ''' A tester's command to the host stand-ins ("prosim set doors.fwd_entry True").
    ''' </summary>
    Public Shared Sub host(line As String)
        instance.hosts.StandardInput.WriteLine(line)
    End Sub

    Public Shared Function [get](path As String) As String
        Using web As New Net.WebClient
            Return web.DownloadString("http://127.0.0.1:8085" & path)
        End Using
    End Function

    Public Shared Function onUI(Of T)(f As Func(Of T)) As T
        Return myFrmMain.Invoke(f)
    End Function

    Private Shared instance As ProgramFixture
End Class

''' <summary>Waiting for what the program and the stand-ins do, shared by the test classes.</summary>
Public Module ProgramWaits
    Public Sub waitFor(cond As Func(Of Boolean), Optional seconds As Integer = 40)
        Dim until As Date = Now.AddSeconds(seconds)
        While Not cond() AndAlso Now < until
            Thread.Sleep(200)
        End While
        Assert.True(cond())
    End Sub

    ''' <summary>Where the stand-ins' output ends now.</summary>
    Public Function mark() As Integer
        SyncLock ProgramFixture.hostOutput
            Return ProgramFixture.hostOutput.Length
        End SyncLock
    End Function

    ''' <summary>True once the stand-ins printed, after mark m, a line starting with start and holding each part.</summary>
    Public Function printed(m As Integer, start As String, ParamArray parts() As String) As Boolean
        SyncLock ProgramFixture.hostOutput
            Return ProgramFixture.hostOutput.ToString.Substring(m).Split({vbCrLf, vbLf}, 0).Any(Function(l) l.StartsWith(start) AndAlso parts.All(Function(p) l.Contains(p)))
        End SyncLock
    End Function
End Module

<CollectionDefinition("program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class
