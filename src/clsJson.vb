Option Compare Text
Imports Newtonsoft.Json.Linq

Public Class clsJson
    Public Shared _module As String = "JSON"


    ''' <summary>
    ''' Builds {"root": {"0": [...], "1": [...]}}, one array of column values per row, keyed by
    ''' the row's position. An empty array gives an empty root object.
    ''' </summary>
    Public Shared Function datarow2JSON(DataRows As DataRow()) As String
        Try
            Dim obj As JObject = New Newtonsoft.Json.Linq.JObject()
            Dim objItems = New Newtonsoft.Json.Linq.JObject()
            Dim rIdx As Integer = 0

            For Each dr In DataRows
                Dim row As JArray = New Newtonsoft.Json.Linq.JArray(dr.ItemArray())
                objItems(rIdx.ToString()) = row
                rIdx += 1
            Next

            obj("root") = objItems

            Return obj.ToString

        Catch ex As Exception
            ' Failures are logged as FATAL and return the text "ERROR" instead of throwing, so
            ' callers must check for it. A null array ends up here too.
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, _module)
            Return "ERROR"
        End Try
    End Function

    ''' <summary>
    ''' Produces {"root": [...]} with the items in array order.
    ''' </summary>
    Public Shared Function array2JSON(values As Array) As String
        Try
            Dim obj As JObject = New Newtonsoft.Json.Linq.JObject()
            Dim rowItems As JArray = New Newtonsoft.Json.Linq.JArray(values)
            obj("root") = rowItems
            Return obj.ToString

        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, _module)
            Return "ERROR"
        End Try
    End Function

End Class
