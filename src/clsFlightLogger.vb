Option Compare Text

Imports System.IO

Public Class clsFlightLogger
    Dim _module As String = "FLIGHTLOGGER"
    Dim _flightFileName As String = ""
    Dim _path As String = Application.StartupPath & "\flights"

    Sub New()
        mySYS.log.addlog("Loading Flight Logger module", clsLog2.Level.INFO, _module)
        'check if the flight log directory exists
        checkDir()
    End Sub

    Private Sub checkDir()
        Try
            mySYS.log.addlog("Checking for Flight Logger directory...", clsLog2.Level.DEBUG, _module)

            ' Does path exist?
            If Not System.IO.Directory.Exists(_path) Then
                mySYS.log.addlog("Flight Logger directory not found. Creating it...", clsLog2.Level.WARN, _module)
                ' Create the directory
                System.IO.Directory.CreateDirectory(_path)
                Return
            End If

            'File directory exists. We are done.
            mySYS.log.addlog("Flight Logger directory found.", clsLog2.Level.INFO, _module)

        Catch ex As Exception
            handleException(ex, _module, "checkDir (" & _path & ")")
        End Try
    End Sub

    ''' <summary>
    ''' Create a Flight Log file
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub createFlight()
        'log filename will be: airline code + flightnumber + origin + destination
        _flightFileName = mySYS.airline.code & "-" & mySYS.FMS.leg.FlightNumber & mySYS.FMS.leg.origin & mySYS.FMS.leg.Destination & ".txt"

        Try
            mySYS.log.addlog("Creating Flight Log file: " & _flightFileName, clsLog2.Level.INFO, _module)

            'create the file and add the header
            Dim sLine As String = ""

            'flight header info
            sLine &= "Flight ID: " & mySYS.FMS.leg.FlightNumber & vbCrLf
            sLine &= "Origin: " & mySYS.FMS.leg.origin & vbCrLf
            sLine &= "Destination: " & mySYS.FMS.leg.Destination & vbCrLf
            sLine &= "Registration: " & mySYS.FMS.TailNumber & vbCrLf

            'write to file
            writeLine(sLine)

        Catch ex As Exception
            handleException(ex, _module, "createFlight: " & ex.Message)
        End Try
    End Sub


    Private Sub writeLine(ByVal line As String)
        Try
            ' The file is opened in append mode. Creating the same flight again adds to the
            ' existing file. Before createFlight runs the file name is empty, so the write
            ' fails and is only reported through handleException.
            Dim history As New StreamWriter(_path & "\" & _flightFileName, True)
            history.WriteLine(line)
            history.Close()
        Catch ex As Exception
            handleException(ex, _module, "appendLog: " & ex.Message)
        End Try
    End Sub

    Public Sub logEvent(_type As Integer, msg As String)
        Try
            ' Types other than 0, 1 and 2 are ignored silently.
            Select Case _type
                Case 0 'OOOI times log
                    writeLine(mySYS.FMS.leg.progress & " -> OOOI: " & msg)
                Case 1 'Sensor triggering log
                    writeLine(mySYS.FMS.leg.progress & " -> SENSOR: " & msg)
                Case 2 'Flight route event
                    writeLine(mySYS.FMS.leg.progress & " -> ROUTE: " & msg)
            End Select
        Catch ex As Exception
            handleException(ex, _module, "logEvent: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Close the log file
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub closeFlight()
        Try
            writeLine(mySYS.FMS.leg.progress & " -> END OF FLIGHT")

        Catch ex As Exception
            handleException(ex, _module, "closeFlight: " & ex.Message)
        End Try
    End Sub
End Class
