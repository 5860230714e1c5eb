''' <summary>
''' Cabin seat map from the configured layout: first class rows of 4 (A C D F) ahead of economy
''' rows of 6 (ABC DEF), numbered from 1. A last short row holds the remaining seats from A on.
''' </summary>
Public Class clsSeatmap

    Private Const moduleName As String = "SEATMAP"
    Private _lines As New List(Of String)

    Public Sub New(economySeats As Integer, firstClassSeats As Integer)
        Dim row As Integer = 0
        For Each c In {Tuple.Create("FIRST", firstClassSeats, "A C D F"), Tuple.Create("ECONOMY", economySeats, "ABC DEF")}
            _lines.Add(c.Item1)
            Dim n As Integer = c.Item2
            Do While n > 0
                row += 1
                Dim line As String = row.ToString.PadLeft(3) & "  "
                For Each l As Char In c.Item3
                    If l <> " "c And n > 0 Then
                        line &= l
                        n -= 1
                    Else
                        line &= " "
                    End If
                Next
                _lines.Add(line)
            Loop
        Next
        mySYS.log.addlog(String.Format("Seat map: {0} first class and {1} economy seats in {2} rows", firstClassSeats, economySeats, row), clsLog2.Level.DEBUG, moduleName)
    End Sub

    ''' <summary>
    ''' /seatmap: the seat map of mySYS.Aircraft as a plain HTML page.
    ''' </summary>
    Public Shared Function ProcessHTTPRequest(request As Uri) As clsWebServer.httpResponse
        Dim response As New clsWebServer.httpResponse With {.ContentType = ""}
        Try
            response.ResponseString = "<html><head><title>Seat map</title></head><body><pre>" & String.Join(vbCrLf, mySYS.Aircraft.seatMap._lines) & "</pre></body></html>"
        Catch ex As Exception
            handleException(ex, moduleName, "ProcessHTTPRequest")
            response.ResponseString = ex.Message
        End Try
        Return response
    End Function

End Class
