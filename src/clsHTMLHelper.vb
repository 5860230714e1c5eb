Imports System.Web

''' <summary>
''' HTML fragments (Shared) and a simple page builder (instance).
''' </summary>
Public Class clsHTMLHelper
    Public hBR As String = "<br />"
    Public header As New clsHeader
    Private body As String

    Public Class clsHeader
        Public title As String
        Sub setTitle(t As String)
            title = t
        End Sub
    End Class

    Function hAhref(text As String, href As String) As String
        Return String.Format("<a href=""{1}"">{0}</a>", text, href)
    End Function

    Sub buildHTMLBody(html As String)
        body = html
    End Sub

    Function getHtmlDoc() As String
        Return String.Format("<html><head><title>{0}</title></head><body>{1}</body></html>", header.title, body)
    End Function

    Shared Function linkCSS(href As String) As String
        Return String.Format("<link rel=""stylesheet"" type=""text/css"" href=""{0}"" />", href)
    End Function

    Shared Function linkJS(src As String) As String
        Return String.Format("<script type=""text/javascript"" src=""{0}""></script>", src)
    End Function

    ''' <summary>
    ''' The items as &lt;root&gt;&lt;item&gt;text&lt;/item&gt;...&lt;/root&gt;.
    ''' </summary>
    Shared Function fromArray(items As String(), root As String, item As String) As String
        Return New XElement(root, items.Select(Function(i) New XElement(item, i))).ToString
    End Function

    ''' <summary>
    ''' A table with a header row; cell values are written as they are (callers encode).
    ''' </summary>
    Shared Function hTable(t As DataTable) As String
        Dim s = "<table><tr>" & String.Concat(t.Columns.Cast(Of DataColumn).Select(Function(c) "<th>" & c.ColumnName & "</th>")) & "</tr>"
        For Each r As DataRow In t.Rows
            s &= "<tr>" & String.Concat(r.ItemArray.Select(Function(v) "<td>" & v.ToString & "</td>")) & "</tr>"
        Next
        Return s & "</table>"
    End Function

    ''' <summary>
    ''' Rows as an HTML table, values HTML-encoded; columns is a comma list of the columns to
    ''' show ("" for all).
    ''' </summary>
    Shared Function datarow2HTML(rows As DataRow(), columns As String) As String
        Dim t = If(rows.Any, rows.CopyToDataTable, New DataTable)
        If columns <> "" AndAlso rows.Any Then t = t.DefaultView.ToTable(False, columns.Split(","c))
        For Each r As DataRow In t.Rows
            r.ItemArray = r.ItemArray.Select(Function(v) CObj(HttpUtility.HtmlEncode(v.ToString))).ToArray
        Next
        Return hTable(t)
    End Function
End Class
