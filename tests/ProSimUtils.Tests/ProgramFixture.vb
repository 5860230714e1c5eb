Imports System.IO
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Starts the program once through Sub Main, on its own UI thread,
''' with ProSim737.Folder pointed at a folder holding what clsProsim checks for.
''' </summary>
Public Class ProgramFixture
    Public Shared ReadOnly Folder As String = Windows.Forms.Application.StartupPath

    Public Sub New()
        Dim prosimDir As String = Path.Combine(Folder, "prosim")
        Directory.CreateDirectory(Path.Combine(prosimDir, "ACARS"))
        For Each f In {"prosim737.exe", "ACARS/ProSimUtils.xml", "ACARS/menu.xml"}
            File.WriteAllText(Path.Combine(prosimDir, f), "")
        Next
        File.WriteAllText(Path.Combine(prosimDir, "config.xml"), "<config><acars profile=""ProSimUtils""/></config>")
        ' The test host's folder is the program folder (Application.StartupPath): the build copies the database
        ' seed files beside the tests, the fixture puts them there.
        Dim seeds As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "database", "default")
        Directory.CreateDirectory(Path.Combine(Folder, "database", "default"))
        For Each f In Directory.GetFiles(seeds)
            File.Copy(f, Path.Combine(Folder, "database", "default", Path.GetFileName(f)), True)
        Next
        Directory.CreateDirectory(Path.Combine(Folder, "config"))
        File.WriteAllText(Path.Combine(Folder, "config", "config.xml"), "<Config><ProSim737><Folder>" & prosimDir & "</Folder></ProSim737></Config>")
        Dim ui As New Thread(AddressOf mySYS.Main)
        ui.IsBackground = True
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Dim until As Date = Now.AddSeconds(60)
        While Not loadingCompleted AndAlso Now < until
            Thread.Sleep(200)
        End While
    End Sub

    Public Shared Function [get](path As String) As String
        Using web As New Net.WebClient
            Return web.DownloadString("http://127.0.0.1:8085" & path)
        End Using
    End Function

    Public Shared Function onUI(Of T)(f As Func(Of T)) As T
        Return myFrmMain.Invoke(f)
    End Function
End Class

<CollectionDefinition("program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class
