Imports System.Net.Sockets
Imports VB = Microsoft.VisualBasic
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters

Public Class clsACARSServer
    Dim _module As String = "ACARSSERVER"

    Structure _INFO
        Dim status As Integer
        Dim message As String

        ''' <summary>
        ''' Returns the fixed prefix with message appended directly, with no separator; a null
        ''' message leaves only the prefix.
        ''' </summary>
        Function lblStatus() As String
            Dim ret As String = "prosim acars server"
            ret &= message
            Return ret
        End Function

    End Structure
    Public Info As _INFO

End Class
