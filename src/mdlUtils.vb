Imports System.Web

Public Module mdlUtils
    Public Enum STATUS
        OK = 0
        WARN = 1
        FAIL = 2
        CRITICAL = 3
    End Enum
    ''' <summary>
    ''' A mass held in kg, also readable and settable in lb.
    ''' </summary>
    Public Structure Weight
        Public kg As Double
        Property lbs As Double
            Get
                Return kg * 2.2046
            End Get
            Set(v As Double)
                kg = lb2kg(v)
            End Set
        End Property
        Function toKg() As Double
            Return kg
        End Function
        Function toLbs() As Double
            Return lbs
        End Function
    End Structure

    Public Sub handleException(ex As Exception, moduleName As String, context As String)
        mySYS.log?.addlog(context & ": " & ex.ToString, clsLog2.Level.FATAL, moduleName)
    End Sub

    Public Function fileExists(path As String) As Boolean
        Return IO.File.Exists(path)
    End Function

    ''' <summary>
    ''' HTTP GET returning the body as text; network errors are thrown to the caller. With noCache
    ''' no cached copy is used or kept.
    ''' </summary>
    Public Function getHTML(url As String, noCache As Boolean) As String
        Using w As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
            If noCache Then w.CachePolicy = New Net.Cache.RequestCachePolicy(Net.Cache.RequestCacheLevel.NoCacheNoStore)
            Return w.DownloadString(url)
        End Using
    End Function

    ''' <summary>
    ''' Checks that every required key is in the query. Returns "result" ("True"/"False"),
    ''' "errorMessage", each required key as given and, with includeAll, every query key
    ''' upper-cased. With decode the values are URL-decoded, otherwise left as sent.
    ''' </summary>
    Public Function validateHTTPRequest(uri As Uri, required As String(), includeAll As Boolean, decode As Boolean) As Dictionary(Of String, String)
        Dim r As New Dictionary(Of String, String), q As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase), miss As New List(Of String)
        For Each p In uri.Query.TrimStart("?"c).Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim kv = p.Split({"="c}, 2)
            q(HttpUtility.UrlDecode(kv(0))) = If(kv.Length = 1, "", If(decode, HttpUtility.UrlDecode(kv(1)), kv(1)))
        Next
        If includeAll Then
            For Each kv In q
                r(kv.Key.ToUpper) = kv.Value
            Next
        End If
        For Each k In If(required, New String() {})
            If q.ContainsKey(k) Then r(k) = q(k) Else miss.Add(k)
        Next
        r("result") = (miss.Count = 0).ToString
        r("errorMessage") = If(miss.Count = 0, "", "MISSING PARAMETER: " & String.Join(", ", miss).ToUpper)
        Return r
    End Function

    Public Function validKey(key As String, request As Uri) As Boolean
        Return HttpUtility.ParseQueryString(request.Query).Get(key) IsNot Nothing
    End Function

    ''' <summary>
    ''' Reads a number written with "." (or ",") as decimal separator, whatever the culture.
    ''' </summary>
    Public Function convert2local(value As Object) As Double
        Return Val(Replace(value, ",", "."))
    End Function

    ''' <summary>
    ''' Decodes text written as pairs of hex digits ("4849" gives "HI").
    ''' </summary>
    Public Function HexToString(hex As String) As String
        Dim s As New Text.StringBuilder
        For i = 0 To hex.Length - 2 Step 2
            s.Append(ChrW(Convert.ToInt32(hex.Substring(i, 2), 16)))
        Next
        Return s.ToString
    End Function

    ''' <summary>
    ''' Simulated radio delay in seconds (ACARS.COMDelay).
    ''' </summary>
    Public Function VHFDelay() As Double
        Return mySYS.config.getConfig("ACARS.COMDelay")
    End Function
End Module
