Module mdlUnitsConverter
    Public unitsModule = "UNITSCONVERTER"
    ''' <summary>
    ''' 1 ft = 0.3048 m exactly; 1000 ft → 304.8 m.
    ''' </summary>
    Function feet2meters(ByVal feet As Double) As Double
        Try
            Return feet * 0.3048
        Catch ex As Exception
            handleException(ex, unitsModule, "feet2meters")
            Return 0
        End Try
    End Function
    Function meters2feet(ByVal meters As Double) As Double
        Try
            ' Approximate reciprocal of 0.3048, so a round trip through feet2meters is not exact.
            Return meters * 3.2808399
        Catch ex As Exception
            handleException(ex, unitsModule, "meters2feet")
            Return 0
        End Try
    End Function
    Function kg2lb(ByVal kg As Double) As Integer
        Try
            Dim factor As Double = 2.2046
            ' Implicit conversion to Integer rounds: 100 kg → 220.46 → 220. An overflow is caught
            ' and returns 0.
            Dim lb As Integer = kg * factor
            mySYS.log.addlog(String.Format("Converting {0} Kg into Lb. Result: {1}", kg, lb), clsLog2.Level.DEBUG, unitsModule)
            Return lb
        Catch ex As Exception
            handleException(ex, unitsModule, "kg2lb")
            Return 0
        End Try
    End Function
    Function X1000(ByVal value As String) As Integer
        Try
            If value.Contains(".") = True Then
                ' The dot is the decimal point whatever the culture: "12.25" → 12250, "-12.5" →
                ' -12500. Only the first two dot-separated parts are read.
                Return Val(value) * 1000
            Else
                Return CDbl(value) * 1000
            End If
        Catch ex As Exception
            mySYS.log.addlog("X1000(" & value & ") : " & ControlChars.CrLf & ex.ToString, clsLog2.Level.FATAL, unitsModule)
            Return 0
        End Try
    End Function
    Function convert2hPa(ByVal value As String) As String
        Try
            ' Input is in hundredths: "2992" → 29.92 × 33.8639 ≈ 1013.2 → 1013. Non-numeric input
            ' returns "1013".
            Dim mmHg As Double = CDbl(value) / 100
            '29.92 inches = 1013.2hPa = 760mmHg
            Dim hPa As Integer = mmHg * 33.8639
            mySYS.log.addlog(String.Format("Converting {0} mmHg into {1} hPa.", mmHg, hPa), clsLog2.Level.DEBUG, unitsModule)
            Return hPa
        Catch ex As Exception
            mySYS.log.addlog("Unable to convert to hPa: " & ex.ToString, clsLog2.Level.FATAL, unitsModule)
            Return "1013"
        End Try
    End Function
End Module
