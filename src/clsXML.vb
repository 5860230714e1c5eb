''' <summary>
''' XML replies of the HTTP services:
''' &lt;root&gt;&lt;success&gt;true|false&lt;/success&gt;&lt;request/&gt;&lt;answer/&gt; or &lt;error/&gt;&lt;/root&gt;.
''' </summary>
Public Class clsXML
    Shared Function success(request As String, value As Object) As String
        Return reply(True, request, New XElement("answer", value))
    End Function

    Shared Function fromXML(x As XElement, request As String) As String
        Return success(request, x)
    End Function

    Shared Function fromError(id As Integer, request As String, title As String, message As String) As String
        Return reply(False, request, New XElement("error", New XElement("id", id), New XElement("title", title), New XElement("message", message)))
    End Function

    ''' <summary>With details the message holds the whole exception text, else only its message.</summary>
    Shared Function fromException(ex As Exception, request As String, details As Boolean) As String
        Return fromError(ErrorID.exception, request, ex.GetType.Name, If(details, ex.ToString, ex.Message))
    End Function

    ''' <summary>
    ''' Rows as &lt;rows&gt;&lt;row/&gt;...; type FULL gives one element per column, any other type
    ''' puts the columns in attributes.
    ''' </summary>
    Shared Function fromDatarow(rows As DataRow(), type As String) As XElement
        Return New XElement("rows", rows.Select(Function(r) New XElement("row", r.Table.Columns.Cast(Of DataColumn).Select(Function(c) If(type.ToUpper = "FULL", CObj(New XElement(c.ColumnName, r(c))), New XAttribute(c.ColumnName, r(c)))))))
    End Function

    Private Shared Function reply(ok As Boolean, request As String, body As XElement) As String
        Return New XElement("root", New XElement("success", ok), New XElement("request", request), body).ToString
    End Function
End Class

Public Enum ErrorID
    missing_paramater = 199
    missing_command = 9001
    invalid_command = 9002
    exception = 9999
End Enum
