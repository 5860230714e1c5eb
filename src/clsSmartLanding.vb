Option Compare Text

Imports System.Threading

Public Class clsSmartLanding
    Private label As String = "SMARTLANDING"

    Public Info As _INFO
    Public SmartRunway As clsSmartRunway 'smartrunway module
    ''' <summary>
    ''' Private event, so only this class raises and handles it.
    ''' </summary>
    Private Event RestartSystem()

    ''' <summary>
    ''' Runs the delay on a background thread so the constructor returns at once and a pending timer
    ''' does not keep the process alive.
    ''' </summary>
    Private Sub CallRestartSys()
        Dim t As New Thread(AddressOf CallRestartSysThread)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub CallRestartSysThread()
        ' Waits 10000 ms, that is ten seconds after construction.
        Thread.Sleep(10000)
        ' RestartSys handles this on the background thread, not on the thread that built the
        ' object.
        RaiseEvent RestartSystem()
    End Sub

    Private Sub RestartSys() Handles Me.RestartSystem
    End Sub

    Public Sub New()
        mySYS.log.addlog("Initializing SmartLanding module", clsLog2.Level.INFO, Me.label)
        ' SmartRunway is created before the restart timer starts.
        Me.SmartRunway = New clsSmartRunway
        Me.CallRestartSys()
    End Sub

    Public Structure _INFO
        Dim status As Integer
        Dim message As String
        Dim metarPath As String
        Dim whazzupPath As String
        Dim url0 As ArrayList
        Public Function lblStatus() As String
            ' Adds no separator, so a message of "OK" gives "smartlandingOK".
            Return "smartlanding" & Me.message
        End Function
    End Structure

    Public Class clsSmartRunway
        Private label As String = "SMARTLANDING.SMARTRUNWAY"
        Public Info As clsSmartLanding.clsSmartRunway._INFO

        Public Sub New()
            mySYS.log.addlog("Initializing SmartRunway module", clsLog2.Level.INFO, Me.label)
        End Sub

        Public Structure _INFO
            Dim status As Integer
            Dim message As String
            Public Function lblStatus() As String
                ' Same format as the outer label, e.g. "smartrunwayOK".
                Return "smartrunway" & Me.message
            End Function
        End Structure
    End Class

End Class
