' Stand-in for the company's ACARS servers that ProSimUtils reports to over HTTP:
' - the company-message server, clsConfig2's serverAdress (http://acars.example/acars/send_message.php?label=&tail=
'   &flightid=&content=&mode=&block=), and the custom server, ACARS.CustomServerAddress, which Start points at
'   http://127.0.0.1/custom/send_message.php with the same query (Start also names the company PSU, ACARS.CompanyICAO);
' - the position server (http://www.acars.example/acars/save_pos.php?fltnr=&reg=&lat=&lon=&alt=&hdg=&gs=&ori=&dest=).
' It listens on 127.0.0.1:80; the two names reach it through the /etc/hosts line "127.0.0.1 acars.example www.acars.example".
' Each request is kept and printed as "COMPANY <host><path> key=value ..." and answered "OK <number kept>"; a request
' to another path, or without label and content (messages) or lat and lon (positions), is answered "ERROR ...".
' Tester command (standard input): company list   (the requests kept, one a line)
Imports System.Threading
Imports System.Web

Module CompanyHost
    Private ReadOnly kept As New List(Of String)
    Private ReadOnly required As New Dictionary(Of String, String()) From {
        {"/acars/send_message.php", {"label", "content"}}, {"/custom/send_message.php", {"label", "content"}}, {"/acars/save_pos.php", {"lat", "lon"}}}

    Sub Start(programFolder As String)
        setConfig(programFolder, "ACARS", "CompanyICAO", "PSU")
        setConfig(programFolder, "ACARS", "CustomServerAddress", "http://127.0.0.1/custom/send_message.php?label={LABEL}&tail={TAILNUMBER}&flightid={FLIGHTID}&content={CONTENT}&mode={MODE}&block={BLOCK}")
        Dim web As New HttpListener
        web.Prefixes.Add("http://127.0.0.1:80/")
        ' Mono binds a name that does not resolve to every address: such names are left out.
        For Each n In {"acars.example", "www.acars.example"}
            Try
                If Dns.GetHostAddresses(n).All(AddressOf IPAddress.IsLoopback) Then web.Prefixes.Add("http://" & n & ":80/") : Continue For
            Catch ex As Exception
            End Try
            Console.WriteLine("COMPANY: " & n & " does not resolve to 127.0.0.1: add ""127.0.0.1 acars.example www.acars.example"" to /etc/hosts")
        Next
        serve(web, AddressOf answer)
    End Sub

    Private Sub answer(c As HttpListenerContext)
        Dim q = HttpUtility.ParseQueryString(c.Request.Url.Query), path = c.Request.Url.AbsolutePath, reply As String
        If Not required.ContainsKey(path) Then
            reply = "ERROR unknown " & path
        ElseIf required(path).Any(Function(k) String.IsNullOrEmpty(q(k))) Then
            reply = "ERROR missing " & String.Join(" or ", required(path))
        Else
            Dim line = "COMPANY " & c.Request.Url.Host & path & " " & String.Join(" ", q.AllKeys.Select(Function(k) k & "=" & q(k)))
            Console.WriteLine(line)
            SyncLock kept
                kept.Add(line)
                reply = "OK " & kept.Count
            End SyncLock
        End If
        Dim b = Text.Encoding.UTF8.GetBytes(reply)
        Try
            c.Response.OutputStream.Write(b, 0, b.Length)
            c.Response.Close()
        Catch ex As Exception ' the caller went away
        End Try
    End Sub

    Function command(name As String, arg As String) As String
        If name.ToLower <> "list" Then Return "UNKNOWN COMPANY COMMAND " & name
        SyncLock kept
            Return String.Join(vbLf, kept)
        End SyncLock
    End Function
End Module
