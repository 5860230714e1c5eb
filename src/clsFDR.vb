Option Compare Text

Imports System.IO
Imports System.Threading

Public Class clsFDR
    Dim moduleName As String = "FDR"
    Dim _ruta As String = Application.StartupPath & "\fdr"
    Dim _archivo As String = "test.txt"
    Private Timer As New System.Windows.Forms.Timer
    Private buffer As New Estructura


    Private Sub setTimer(Interval As Integer)
        Try
            'set the interval (millisecs)
            Timer.Interval = Interval
            Timer.Enabled = True
            ' Each call attaches another Tick handler, so calling this more than once writes
            ' multiple records per tick.
            AddHandler Timer.Tick, AddressOf AccionTimer

        Catch ex As Exception
            handleException(ex, moduleName, "setTimer")
        End Try
    End Sub

    ''' <summary>
    ''' This is a Windows Forms timer, so the tick runs on the UI thread. Data is written only
    ''' while the simulator is connected.
    ''' </summary>
    Private Sub AccionTimer(ByVal Sender As Object, ByVal e As System.EventArgs)
        Try
            If mySYS.fs.Info.status = FSUIPC.simStatusType.CONNECTED Then saveData(buffer.getData)
        Catch ex As Exception
            handleException(ex, moduleName, "tmrTick")
        End Try
    End Sub

    Private Sub saveData(ByRef buff As Estructura)
        Try
            ' This appends one line per tick in the form ias|alt|lat|lon. The fdr directory
            ' must already exist (see checkDir), otherwise the write fails and is only
            ' reported through handleException.
            Dim __history As New StreamWriter(_ruta & "\" & _archivo, True)
            __history.WriteLine(buff.Registro.ias & "|" & buff.Registro.alt & "|" & buff.Registro.lat & "|" & buff.Registro.lon)
            __history.Close()
        Catch ex As Exception
            handleException(ex, moduleName, "saveData")
        End Try
    End Sub

    Private Sub checkDir()
        Try
            mySYS.log.addlog("Checking for FDR directory...", clsLog2.Level.DEBUG, moduleName)

            ' Does path exist?
            If Not System.IO.Directory.Exists(_ruta) Then
                mySYS.log.addlog("FDR directory not found. Creating it...", clsLog2.Level.WARN, moduleName)
                ' Create the directory
                System.IO.Directory.CreateDirectory(_ruta)
                Return
            End If

            'File directory exists. We are done.
            mySYS.log.addlog("FDR directory found.", clsLog2.Level.INFO, moduleName)

        Catch ex As Exception
            handleException(ex, moduleName, "checkDir (" & _ruta & ")")
        End Try
    End Sub

    Public Sub New()
        checkDir()
        setTimer(1000)
    End Sub

    Private Class Estructura
        Structure Rates
            Dim agl As Integer
            Dim vs As Integer
        End Structure
        Structure Specs
            Structure gear
                Dim leftMain As Double
                Dim rightMain As Double
                Dim leftSec As Double
                Dim rightSec As Double
            End Structure
            Dim actual As gear
            Dim deployed As gear
        End Structure
        Public rate As Rates
        Public Registro As Registry
        Public spec As Specs
        Structure Registry
            Dim ias As Integer
            Dim alt As Integer
            Dim lat As Double
            Dim lon As Double
        End Structure

        ''' <summary>
        ''' This refreshes Registro from the current air data and returns the same instance, not
        ''' a copy.
        ''' </summary>
        Public Function getData() As Object
            Registro.ias = mySYS.fs.Airdata.ias
            Registro.alt = mySYS.fs.Airdata.altitude
            Registro.lat = mySYS.fs.Airdata.lat
            Registro.lon = mySYS.fs.Airdata.lon
            Return Me
        End Function


        Sub setRate()
            setRate()

        End Sub

    End Class

End Class
