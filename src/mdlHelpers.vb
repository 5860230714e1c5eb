Imports System.Globalization
Imports System.IO

Module mdlHelpers
    ReadOnly Property appIcon As Icon
        Get
            Return Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        End Get
    End Property

    ''' <summary>Appends an exception text to error\yyyyMMdd.dump.txt.</summary>
    Sub dumpException(text As String)
        Dim p = Path.Combine(Application.StartupPath, "error")
        Directory.CreateDirectory(p)
        File.AppendAllText(Path.Combine(p, Now.ToString("yyyyMMdd") & ".dump.txt"), mySYS.getTimeStamp & " " & text & vbCrLf)
    End Sub

    Sub deleteAllFiles(dir As String)
        For Each f In Directory.GetFiles(dir)
            File.Delete(f)
        Next
    End Sub

    ''' <summary>ATIS text for the CDU: upper case, CRLF line breaks.</summary>
    Function formatText(s As String) As String
        Return Text.RegularExpressions.Regex.Replace(s, "\r?\n", vbCrLf).ToUpper
    End Function

    ''' <summary>Great-circle distance in nautical miles.</summary>
    Function calcDistance(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Double
        Dim r = Math.PI / 180
        Return 3440.065 * Math.Acos(Math.Min(1, Math.Sin(lat1 * r) * Math.Sin(lat2 * r) + Math.Cos(lat1 * r) * Math.Cos(lat2 * r) * Math.Cos((lon2 - lon1) * r)))
    End Function

    Function lb2kg(lb As Double) As Double
        Return lb / 2.2046
    End Function

    ''' <summary>Crosswind component (positive from the right) for a runway heading.</summary>
    Function CalcXW(rwyHdg As Double, windDir As Double, windSpeed As Double) As Double
        Return windSpeed * Math.Sin((windDir - rwyHdg) * Math.PI / 180)
    End Function

    ''' <summary>Headwind component (negative for a tailwind).</summary>
    Function CalcHW(rwyHdg As Double, windDir As Double, windSpeed As Double) As Double
        Return windSpeed * Math.Cos((windDir - rwyHdg) * Math.PI / 180)
    End Function

    ''' <summary>A number as sent to TOPCAT: "." decimals, no grouping.</summary>
    Function convert2USLocale(s As String) As String
        Return convert2local(s).ToString(CultureInfo.InvariantCulture)
    End Function
    ''' <summary>A whole number as sent to TOPCAT.</summary>
    Function convert2USLocaleInteger(v As Object) As String
        Return CLng(convert2local(v)).ToString(CultureInfo.InvariantCulture)
    End Function
    ''' <summary>A number as a whole-number field.</summary>
    Function wholeNumber(v As Double) As String
        Return Format(v, "0")
    End Function
    ''' <summary>Text as the CDU shows it (upper case).</summary>
    Function uplinkMessage(s As String) As String
        Return s.ToUpper
    End Function
End Module

''' <summary>Times as HHMM; with utc the time is converted to UTC first.</summary>
Module mdlDateUtils
    Function formatTimestamp(d As Date, utc As Boolean) As String
        Return If(utc, d.ToUniversalTime, d).ToString("HHmm")
    End Function
    ''' <summary>Today's UTC date as DDMMMYY, e.g. 05MAR24.</summary>
    Function getDateString() As String
        Return Now.ToUniversalTime.ToString("ddMMMyy", CultureInfo.InvariantCulture).ToUpper
    End Function
    ''' <summary>Time from earlier to later as HHMM.</summary>
    Function ElapsedTime(later As Date, earlier As Date) As String
        Return (later - earlier).ToString("hhmm")
    End Function
End Module

Public Enum PrintCodes
    ok_print = 0
    no_message = 1
    fail = 2
End Enum

Module ProSimStatus
    ''' <summary>Values of clsProsim.Info.status.</summary>
    Enum ProSimClientStates
        LOADING = 1
    End Enum
End Module

Module mdlDeclarations
    Enum PROSIM_STATUS
        STATUS_STARTED = 0
    End Enum
End Module
