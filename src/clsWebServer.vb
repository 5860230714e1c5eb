Option Compare Text

Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.IO
Imports System.Web.HttpServerUtility
Imports System.Web



''' <summary>
''' HTTP Server submodule of ProSimUtils
''' </summary>
''' <remarks></remarks>
Public Class clsWebServer

    ''' <summary>
    ''' Module tag passed with every log call in this class, so entries written by the web server
    ''' are grouped under one name.
    ''' </summary>
    Private myModule As String = "HTTPD"

    ''' <summary>
    ''' Shared root folder for static files. The request callback appends the URL path to it, and
    ''' isInsideWWW resolves candidate paths against it, so every instance serves files from the
    ''' same folder.
    ''' </summary>
    Public Shared wwwPath As String = Application.StartupPath & "\www"
    ''' <summary>
    ''' Shared flag tested by the accept loop in AsynchronousListener before each new accept. It is
    ''' checked only between accepts, so once it turns False the loop ends after the next request
    ''' arrives.
    ''' </summary>
    Public Shared runServer As Boolean = True

    ''' <summary>
    ''' Background thread created by startServer. stopServer aborts it, so stopServer needs
    ''' startServer to have run first; otherwise this field is Nothing.
    ''' </summary>
    Private listenerThread As Thread

    ''' <summary>
    ''' HTTPServerThread appends the IPv4 addresses of this host here as text. Nothing in this class
    ''' clears the list.
    ''' </summary>
    Public myIPs As ArrayList

    ''' <summary>
    ''' Shared because stopServer and the callback's error handler both reach the listener through
    ''' this field. AsynchronousListener replaces it with a new instance on every call.
    ''' </summary>
    Private Shared listener As HttpListener


    ''' <summary>
    ''' Maps an extension, dot included, to a content type. The callback looks it up with a
    ''' lowercased extension. The dictionary compares keys by exact case regardless of Option
    ''' Compare Text, so entries in the custom file must be lowercase to be found.
    ''' </summary>
    Private myMimeTypes As Dictionary(Of String, String)


    ''' <summary>
    ''' Body text plus content type, returned by getResponse and by the module handlers that set
    ''' their own type. A ContentType left empty or Nothing makes the callback send text/html.
    ''' </summary>
    Public Structure httpResponse
        Dim ResponseString As String
        Dim ContentType As String
    End Structure

    ''' <summary>
    ''' Creates new web server object
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        ' The constructor only logs and prepares state; no socket is opened until startServer
        ' runs.
        log.addlog("Loading ProSimUtils HTTP server...", clsLog2.Level.INFO, myModule)

        ' Must exist before HTTPServerThread adds addresses on the listener thread.
        myIPs = New ArrayList

        ' Mime types are read once per instance, so edits to the custom file take effect only when
        ' a new server object is built.
        loadMimeTypes()

    End Sub

    Private Sub loadMimeTypes()

        Try
            ' Rebuilt from scratch, so calling this again drops any earlier custom entries before
            ' the file is reapplied.
            myMimeTypes = New Dictionary(Of String, String)

            With myMimeTypes
                ' Built-in defaults. They are added before the custom file is read, so they stay
                ' available even if that file fails to parse.
                .Add(".gif", "image/gif")
                .Add(".jpg", "image/jpg")
                .Add(".png", "image/png")
                .Add(".css", "text/css")
                .Add(".js", "text/javascript")
                .Add(".xml", "text/xml")
                .Add(".xsl", "text/xsl")
                .Add(".wav", "audio/x-wav")
                .Add(".ico", "image/x-icon")
            End With


            'check for custom file, if it exists load it to dictionary
            Dim customFile As String = mySYS.configPath & "\contentType.xml"
            Dim xml As String
            Dim extension As String
            Dim type As String

            ' The custom file is optional. It needs a root element named types whose child
            ' elements each carry extension and type attributes; for example, an element with
            ' extension ".mp3" and type "audio/mpeg" adds an audio type.
            If File.Exists(customFile) Then
                log.addlog("Loading custom mime type file...", clsLog2.Level.DEBUG, myModule)
                xml = File.ReadAllText(customFile)

                ' Element returns Nothing when the root is not named types, and the following
                ' Elements call then throws. The catch below logs it, leaving the built-in types
                ' in place. Child element names are not checked.
                Dim result = From p In XDocument.Parse(xml).Element("types").Elements()

                Dim Lists As List(Of XElement) = result.ToList

                For Each li As XElement In Lists
                    ' Attribute values are converted to strings. A missing attribute yields
                    ' Nothing, which the dictionary rejects with an exception, so the catch stops
                    ' the loop and keeps only the entries already added.
                    extension = li.Attribute("extension")
                    type = li.Attribute("type")

                    ' A duplicate extension, whether built-in or repeated in the file, overwrites
                    ' the earlier value, so the last occurrence in the file wins.
                    If myMimeTypes.ContainsKey(extension) Then
                        log.addlog(String.Format("Overriding <{0}: {1}> mime type...", extension, type), clsLog2.Level.DEBUG, myModule)
                        myMimeTypes(extension) = type
                    Else
                        log.addlog(String.Format("Creating <{0}: {1}> mime type...", extension, type), clsLog2.Level.DEBUG, myModule)
                        myMimeTypes.Add(extension, type)
                    End If
                Next

            End If

        Catch ex As Exception
            ' Loading errors are logged but not rethrown, so construction finishes and the server
            ' runs with whatever types were added before the failure.
            log.addlog(ex.ToString, clsLog2.Level.FATAL, myModule)
        End Try

    End Sub

    ''' <summary>
    ''' Stops HTTP Server
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub stopServer()
        ' The listener thread is blocked inside AsynchronousListener waiting for a request.
        ' Aborting it raises ThreadAbortException there, which HTTPServerThread catches silently.
        listenerThread.Abort()
        listener.Stop() ' frees the port, and a request still awaited ends at once
        listener.Close()
        log.addlog("Stoping HTTP Server...", clsLog2.Level.INFO, myModule)

        ' Marks the server as down; the status page and other modules read this shared status.
        mySYS.Info.status = mdlUtils.STATUS.FAIL

    End Sub

    ''' <summary>
    ''' Creates new thread and inits HTTP server
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub startServer()

        log.addlog("Starting ProSimUtils HTTP Server...", clsLog2.Level.INFO, myModule)

        ' The listen loop blocks for the server's whole life, so it runs on its own thread to keep
        ' the caller free.
        listenerThread = New Threading.Thread(AddressOf HTTPServerThread)

        listenerThread.Start()

    End Sub

    Private Sub HTTPServerThread()

        ' Read before the Try, so the port value is resolved before any address lookup or listener
        ' setup.
        Dim WWWListeningPort As Integer = config.getConfig("General.WWWPort")

        Dim txt As String = ""


        Try
            Dim ipHostInfo As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName())

            ' Stores the full host entry, IPv6 addresses included, in _INFO.IPs.
            _INFO.IPs = ipHostInfo

            For Each ipAddress As System.Net.IPAddress In ipHostInfo.AddressList

                If ipAddress.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                    txt = txt & ipAddress.ToString & " "
                    myIPs.Add(ipAddress.ToString)
                End If
            Next

            log.addlog("... on IP addresses: " & txt, clsLog2.Level.VERB, myModule)

            AsynchronousListener({"http://+:" & WWWListeningPort & "/"})

            mySYS.Info.status = mdlUtils.STATUS.OK
            mySYS.Info.message = ""

        Catch ex As ThreadAbortException ' stopServer: it logs the stop and sets the status

        Catch ex As Exception

            ' Reached when resolving the host, registering the prefix or starting the listener
            ' fails, for example when the port is taken. The message is kept in the shared status
            ' so it can be shown to the user.
            log.addlog("Could not start HTTP server: " & ex.Message, clsLog2.Level.FATAL, myModule)

            mySYS.Info.status = mdlUtils.STATUS.FAIL
            mySYS.Info.message = ex.Message

        End Try

    End Sub

    ''' <summary>
    ''' Starts async listener (BLOCKING CALL)
    ''' </summary>
    ''' <param name="prefixes"></param>
    ''' <remarks></remarks>
    Public Sub AsynchronousListener(ByVal prefixes As String())

        ' A fresh listener each call; the shared field then points at it for stopServer and the
        ' callback.
        listener = New HttpListener()

        For Each s As String In prefixes
            listener.Prefixes.Add(s)
            log.addlog("Adding prefix: " & s, clsLog2.Level.VERB, myModule)
        Next

        ' Start registers the prefixes and can throw. The exception reaches the catch in
        ' HTTPServerThread, which records the failure status.
        listener.Start()

        log.addlog("Server started. Listening...", clsLog2.Level.INFO, myModule)

        ' Each pass posts exactly one BeginGetContext and blocks until that accept completes, so
        ' only one accept is outstanding at a time. The request itself is handled in
        ' AsynchronousListenerCallback.
        While runServer

            ' Re-marked OK on every pass, so the status returns to OK as soon as the loop accepts
            ' again.
            mySYS.Info.status = mdlUtils.STATUS.OK

            ' The listener is passed as state so the callback ends the accept on the same instance
            ' that began it, even if the shared field is replaced later.
            Dim result As IAsyncResult = listener.BeginGetContext(New AsyncCallback(AddressOf AsynchronousListenerCallback), listener)
            result.AsyncWaitHandle.WaitOne()

        End While

        ' Reached only when runServer is False after an accept completes; an abort from stopServer
        ' skips these lines.
        listener.Close()
        mySYS.Info.status = mdlUtils.STATUS.FAIL

    End Sub


    ''' <summary>
    ''' Callback from AsyncListener
    ''' </summary>
    ''' <param name="result"></param>
    ''' <remarks></remarks>
    Public Sub AsynchronousListenerCallback(result As IAsyncResult)

        Dim buffer As Byte()
        Dim response As HttpListenerResponse = Nothing

        Try
            ' Taken from the async state rather than the shared field, matching the instance that
            ' began this accept.
            Dim listener = CType(result.AsyncState, HttpListener)

            Dim context As HttpListenerContext = listener.EndGetContext(result)

            Dim request As HttpListenerRequest = context.Request
            Dim filePath As String
            response = context.Response

            Dim httpResponse As New httpResponse

            ' LocalPath is the decoded URL path. For example, "/css/instructor.css" gives the www
            ' folder followed by "/css/instructor.css", and GetFullPath in isInsideWWW normalises
            ' the mixed separators.
            filePath = wwwPath & request.Url.LocalPath

            ' A static file is served only when the resolved path stays under the www folder and
            ' fileExists accepts it. Every other request, including "/" and module paths such as
            ' "/log", goes to getResponse.
            If isInsideWWW(filePath) AndAlso fileExists(filePath) Then

                ' The whole file is read into memory and sent as one buffer with its length set up
                ' front.
                buffer = File.ReadAllBytes(filePath)

                ' Per-file logging is optional because static assets are requested far more often
                ' than module pages.
                If config.getConfig("Advanced.LogHTTPFileCalls") Then
                    log.addlog(String.Format("File: {0}", request.Url.LocalPath), clsLog2.Level.DEBUG, myModule)
                End If

                ' Lowercased so ".PNG" matches the ".png" key. An extension with no entry, such as
                ' ".mp3" without a custom type, is sent as text/html.
                Dim extension = Path.GetExtension(filePath).ToLower()

                If myMimeTypes.ContainsKey(extension) Then
                    response.ContentType = myMimeTypes(extension)
                Else
                    'if not found set to text/html
                    response.ContentType = "text/html"
                End If
            Else

                ' Dynamic content: getResponse routes on the first path segment and query.
                httpResponse = getResponse(request)

                ' Under VB string equality, Nothing equals an empty string, so handlers that never
                ' set ContentType also fall back to text/html.
                If httpResponse.ContentType = "" Then
                    response.ContentType = "text/html"
                Else
                    response.ContentType = httpResponse.ContentType
                End If

                ' Dynamic bodies are always encoded as UTF-8 before sending.
                buffer = Encoding.UTF8.GetBytes(httpResponse.ResponseString)
            End If


            'Response
            response.ContentLength64 = buffer.Length
            ' The single-string overload of Headers.Add splits the header at the colon into name
            ' and value.
            response.Headers.Add("Server: ProSimUtils")

            ' Closing the output stream completes the response; nothing is written to this context
            ' after it.
            Dim output As Stream = response.OutputStream
            output.Write(buffer, 0, buffer.Length)
            output.Flush()

            'Clean resources
            output.Close()

        Catch ex As Exception
            If Not listener.IsListening Then Return ' stopServer closed it with a request still awaited
            ' Any other failure is logged, and the response, if one was obtained, is aborted so
            ' the client connection is dropped instead of left open. It is still Nothing when
            ' EndGetContext itself failed.
            handleException(ex, myModule, "AsynchronousListenerCallback")
            If response IsNot Nothing Then response.Abort()
        End Try
    End Sub

    ''' <summary>
    ''' Both paths go through GetFullPath, so ".." segments are resolved before comparing. The base
    ''' always ends in exactly one separator, so a sibling such as "www2" never matches "www".
    ''' Example: "C:\app\www/../cfg.xml" becomes "C:\app\cfg.xml" and returns False, and the bare
    ''' root "C:\app\www" for a request of "/" also returns False. An empty wwwPath means the
    ''' current directory, and any path error returns False.
    ''' </summary>
    Private Shared Function isInsideWWW(ByVal candidate As String) As Boolean
        Try
            Dim basePath As String = Path.GetFullPath(If(String.IsNullOrEmpty(wwwPath), ".", wwwPath)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim fullPath As String = Path.GetFullPath(candidate)
            Return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Return http response
    ''' </summary>
    ''' <param name="objRequest"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getResponse(ByVal objRequest) As httpResponse

        ' A literal plus is re-escaped as %2b before parsing, so handlers that decode the query
        ' with ParseQueryString get "+" rather than a space.
        Dim uri As New System.Uri(objRequest.url.ToString().Replace("+", "%2b"))
        ' The path without its leading slash selects the module: "/log" gives "log" and "/" gives
        ' "none". A nested path such as "/gatemonitor/control.html" reaches this point only when
        ' no static file matched, and it then falls to Case Else.
        Dim requestModule As String = If(uri.AbsolutePath.Length > 1, uri.AbsolutePath.Substring(1), "none")
        ' The query without its "?" is passed only when it holds an "="; for example,
        ' "?command=view" gives "command=view" and "?abc" gives "none". Only the hoppie and adsc
        ' handlers use this string; the others receive the whole uri.
        Dim command As String = If(uri.Query.Contains("="), uri.Query.Substring(1), "none")
        Dim response As New httpResponse
        response.ContentType = ""

        ' Only controls the INFO log line at the end; the log and virtualpaper routes clear it so
        ' their requests are not logged.
        Dim returnHTML As Boolean = True

        Try

            ' Used only by Case Else, so an unknown path "/foo" answers "Module foo not
            ' implemented".
            Dim result As String = "not implemented"

            If Not requestModule = "none" Then
                ' Option Compare Text makes these cases case-insensitive, so "/LOG" or
                ' "/atcstation" reach the log and ATCStation branches.
                Select Case requestModule

                    Case "test"

                        response.ResponseString = "TEST OK"

                    Case "server"

                        Dim serverCommand As String = HttpUtility.ParseQueryString(uri.Query).Get("command")

                        response.ResponseString = getModuleStatus()

                    Case "hoppie"

                        ' Each optional module is checked against its config flag first. When
                        ' disabled, a WARN is logged and a plain message is returned instead of
                        ' calling the module.
                        If config.getConfig("General.HOPPIEEnabled") = True Then
                            response.ResponseString = hoppie.ProcessHTTPRequest(command)
                        Else
                            log.addlog("Cannot send request to Hoppie: Module Disabled", clsLog2.Level.WARN, myModule)
                            response.ResponseString = "Hoppie Module disabled"
                        End If

                    Case "ivao"

                        If config.getConfig("General.IVAOEnabled") Then
                            response.ResponseString = IVAO.ProcessHTTPRequest(uri)
                        Else
                            log.addlog("Cannot send request to IVAO: Module Disabled", clsLog2.Level.WARN, myModule)
                            response.ResponseString = "IVAO Module disabled"
                        End If

                    Case "vatsim"

                        If config.getConfig("General.VATSIMEnabled") Then
                            response.ResponseString = VATSIM.ProcessHTTPRequest(uri)
                        Else
                            log.addlog("Cannot send request to VATSIM: Module Disabled", clsLog2.Level.WARN, myModule)
                            response.ResponseString = "VATSIM Module disabled"
                        End If

                    Case "vatclient"

                        If config.getConfig("VATSIM.ClientEnabled") Then
                            response.ResponseString = VATSIM.VATClient.ProcessHTTPRequest(uri)
                        Else
                            log.addlog("Cannot send request to VATSIM client: Sub-Module Disabled", clsLog2.Level.WARN, myModule)
                            response.ResponseString = "VATSIM Client sub-module disabled"
                        End If

                    Case "prosim"

                        ' Handlers that return a whole httpResponse can set their own content
                        ' type. Those that return only a string leave ContentType empty, so the
                        ' callback sends text/html.
                        response = prosim.ProcessHTTPRequest(uri)

                    Case "config"

                        response = config.ProcessHTTPRequest(uri)

                    Case "fs"

                        response.ResponseString = fs.ProcessHTTPRequest(uri)

                    Case "message"

                        response.ResponseString = messages.ProcessHTTPRequest(uri)

                    Case "adsc"

                        response.ResponseString = ADSC.processHTTPRequest(command)

                    Case "acars"

                        response.ResponseString = ACARS.ProcessHTTPRequest(uri)

                    Case "printer"

                        response.ResponseString = ACARS.printer.ProcessHTTPRequest(uri)

                    Case "topcat"

                        response.ResponseString = TOPCAT.ProcessHTTPRequest(uri)

                    Case "pfpx"

                        response = PFPX.ProcessHTTPRequest(uri)

                    Case "cpdlc"

                        If config.getConfig("General.CPDLCEnabled") Then
                            response.ResponseString = CPDLC.ProcessHTTPRequest(uri)
                        Else
                            log.addlog("Cannot send request to CPDLC: Module Disabled", clsLog2.Level.WARN, myModule)
                            response.ResponseString = "CPDLC Module disabled"
                        End If


                    Case "atis"

                        response.ResponseString = ATIS.ProcessHTTPRequest(uri)

                    Case "satcom"

                        If config.getConfig("ACARS.SATCOMEnabled") Then
                            response.ResponseString = SATCOM.ProcessHTTPRequest(uri)
                        Else
                            log.addlog("Cannot send request to SATCOM: Module Disabled", clsLog2.Level.WARN, myModule)
                            response.ResponseString = "SATCOM Module disabled"
                        End If

                    Case "log"

                        response = log.ProcessHTTPRequest(uri)
                        returnHTML = False

                    Case "errors"

                        'sanitize string
                        response.ResponseString = "<pre>" & HttpUtility.HtmlEncode(log.getErrors()) & "</pre>"

                    Case "debug"

                        response.ResponseString = "<pre>" & utilsDebug()

                    Case "sendmessage"

                        response.ResponseString = mdlWebPages.getMessageSenderHTML()

                    Case "dispatch"

                        response.ResponseString = mdlWebPages.getDispatchHTML()

                    Case "ATCStation"

                        response.ResponseString = mdlWebPages.getATCStationHTML()

                    Case "weather"

                        response = clsWeatherService.ProcessHTTPRequest(uri)


                    Case "ping"

                        ' The reply is sent only after a fixed 2000 ms delay.
                        Thread.Sleep(2000)
                        response.ResponseString = "PONG"


                    Case "gatemonitor"

                        response = clsGateMonitor.ProcessHTTPRequest(uri)

                    Case "airportmonitor"

                        response.ResponseString = clsAirportMonitor.load(uri)

                    Case "database"

                        response = clsDatabase.ProcessHTTPRequest(uri)

                    Case "seatmap"

                        response = clsSeatmap.ProcessHTTPRequest(uri)

                    Case "instructor"

                        response.ResponseString = instructorPage()


                    Case "ife"


                        response = clsIFE.ProcessHTTPRequest(uri)

                    Case "efb"

                        response.ResponseString = "<pre>SOON - PSU.EFB"

                    ' These names return the same main page as a bare "/", which never reaches
                    ' this Select because its module is "none".
                    Case "index.htm", "index.html", "default.htm", "default.html"

                        response.ResponseString = createMainPage()


                    Case "audio"

                        'call audio module
                        Dim wCommand As String = HttpUtility.ParseQueryString(uri.Query).Get("command")
                        Dim wMessage As String = HttpUtility.ParseQueryString(uri.Query).Get("msg")

                        ' A missing or unknown command answers INVALID COMMAND. "synth" in any
                        ' case speaks the msg value with a female voice; for example,
                        ' "/audio?command=synth&msg=hello" says hello.
                        Select Case LCase(wCommand)

                            Case "synth"
                                presentText(wMessage, System.Speech.Synthesis.VoiceGender.Female)
                                response.ResponseString = "saying"
                            Case Else
                                response.ResponseString = "INVALID COMMAND"

                        End Select


                        'call status module
                    Case "status"
                        response.ResponseString = createStatusPage()

                    Case "virtualpaper"

                        If config.getConfig("Advanced.EnableVirtualPrinter") Then
                            ' The virtual printer's paper lines are rendered through
                            ' clsHTMLHelper.fromArray using the names "paper" and "line", and the
                            ' request is left out of the log.
                            response.ResponseString = clsHTMLHelper.fromArray(ACARS.printer.virtualPrinter.paper.ToArray, "paper", "line")
                        Else
                            response.ResponseString = "VIRTUAL PRINTER DISABLED"
                        End If

                        returnHTML = False

                    Case Else

                        response.ResponseString = String.Format("Module {0} {1}", requestModule, result)

                End Select
            Else
                response.ResponseString = createMainPage()
            End If

            If returnHTML = True Then
                log.addlog("HTTP request processed: " & uri.ToString, clsLog2.Level.INFO, myModule)
            End If

        Catch ex As Exception
            ' Exceptions from any handler are logged, and their message becomes the body with an
            ' empty content type, so the client receives it as text/html.
            handleException(ex, myModule, "getResponse")
            response.ResponseString = ex.Message
        End Try

        Return response
    End Function

    ''' <summary>
    ''' Creates Html page for status
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function createStatusPage() As String

        Try
            ' The page shows name and version in the title, then one table of the current status
            ' messages built by the title-and-messages overload of makeTable.
            Dim _return As New StringBuilder

            With _return
                .AppendLine("<html>")
                .AppendLine("<head>")
                .AppendLine(String.Format("<title>{0} {1}</title>", mySYS.name, config.version.longVersion))
                .AppendLine("</head>")
                .AppendLine("<body style=""font-family: sans-serif;"">")

                .AppendLine(makeTable("STATUS", mySYS.status.messages))

                .AppendLine("</body>")
                .AppendLine("</html>")
            End With

            Return _return.ToString

        Catch ex As Exception
            log.addlog(ex.ToString, clsLog2.Level.FATAL, myModule)
            ' On failure the exception text itself becomes the page, wrapped in an unclosed pre
            ' tag.
            Return "<pre>" & ex.ToString
        End Try

    End Function

    ''' <summary>
    ''' Basic System Status Table
    ''' </summary>
    ''' <param name="msgClass"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function makeTable(ByVal title As String, ByVal msgClass As clsStatus._messages) As String

        Dim _return As New StringBuilder

        _return.AppendLine("<table border=""1"">")
        _return.AppendLine(String.Format("<tr><th colspan=""2"">{0}</th></tr>", title))

        Dim msgID As Integer

        ' An empty message list gives a single NO MESSAGES row rather than an empty table.
        If msgClass.items.Count = 0 Then
            _return.AppendLine("<tr><td colspan=""2"">NO MESSAGES</td></tr>")
        Else

            ' Each item is a message ID looked up in applicationMessages. Every message gets a
            ' blank spacer row followed by five label and value rows.
            For Each msgID In msgClass.items

                _return.AppendLine("<tr><td colspan=""2"">&nbsp;</td></tr>")
                _return.AppendLine(String.Format("<tr><th>{0}</th><td>{1}</td></tr>", "ID", msgID))
                _return.AppendLine(String.Format("<tr><th>{0}</th><td>{1}</td></tr>", "Type", mySYS.status.applicationMessages(msgID).type))
                _return.AppendLine(String.Format("<tr><th>{0}</th><td>{1}</td></tr>", "Message", mySYS.status.applicationMessages(msgID).message))
                _return.AppendLine(String.Format("<tr><th>{0}</th><td>{1}</td></tr>", "Description", mySYS.status.applicationMessages(msgID).description))
                _return.AppendLine(String.Format("<tr><th>{0}</th><td>{1}</td></tr>", "To Clear", mySYS.status.applicationMessages(msgID).clear))

            Next
        End If

        _return.AppendLine("</table>")
        Return _return.ToString

    End Function

    ''' <summary>
    ''' Creates html doc for main utils page
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function createMainPage() As String

        Try

            ' A static page of links to the gate monitor, IFE, log and config routes. Its image is
            ' fetched through the static-file branch from the www folder.
            Dim _return As New StringBuilder

            With _return
                .AppendLine("<html>")
                .AppendLine("<head>")
                .AppendLine(String.Format("<title>{0} {1}</title>", mySYS.name, config.version.longVersion))
                .AppendLine("</head>")
                .AppendLine("<body style=""font-family: sans-serif;"">")

                .AppendLine("<center>")
                .AppendLine("<img src=""/images/ProSimUtils1.png"" /><br>")
                .AppendLine(String.Format("<h2>{0} {1}</h2>", mySYS.name, config.version.longVersion))
                .AppendLine("<br /><br />")
                .AppendLine("GATE MONITOR")
                .AppendLine("<br />")
                .AppendLine("<li style=""display: inline;""><a href=""/gatemonitor?profile=default"">Default</a></li>")
                .AppendLine("<li style=""display: inline;""><a href=""/gatemonitor/control.html"">Control</a></li>")
                .AppendLine("<br /><br />")
                .AppendLine("In-Flight Entertainment")
                .AppendLine("<br />")
                .AppendLine("<li style=""display: inline;""><a href=""/ife?profile=default"">Default (Seat 1A)</a></li>")
                .AppendLine("<li style=""display: inline;""><a href=""/ife/console.html"">Console</a></li>")
                .AppendLine("<br /><br />")
                .AppendLine("SYSTEM")
                .AppendLine("<br />")
                .AppendLine("<li style=""display: inline;""><a href=""/log?command=view&format=html"">Log</a></li>")
                .AppendLine("<li style=""display: inline;""><a href=""/config"">PSU Config</a></li>")
                .AppendLine("<li style=""display: inline;""><a href=""http://www.psu-docs.example/prosimutils/documentation"">PSU Online Help</a></li>")
                .AppendLine("<br /><br />")
                .AppendLine("<hr />")
                .AppendLine("ProSimUtils by Alex Sample - <i>NOT FOR COMMERCIAL USE</i>")
                .AppendLine("</center>")
                .AppendLine("</body>")
                .AppendLine("</html>")
            End With

            Return _return.ToString

        Catch ex As Exception
            log.addlog(ex.ToString, clsLog2.Level.FATAL, myModule)
            Return "<pre>" & ex.ToString
        End Try

    End Function

    ''' <summary>
    ''' Returns only a skeleton page with empty left and main divs, plus links to instructor.css and
    ''' instructor.js, both served from the www folder.
    ''' </summary>
    Private Function instructorPage() As String

        Try

            Dim _return As New StringBuilder

            With _return
                .AppendLine("<html>")
                .AppendLine("<head>")
                .AppendLine(String.Format("<title>PSU.Instructor {0}</title>", config.version.longVersion))
                .AppendLine(clsHTMLHelper.linkCSS("/css/instructor.css"))
                .AppendLine(clsHTMLHelper.linkJS("/js/instructor.js"))
                .AppendLine("</head>")
                .AppendLine("<body>")
                .AppendLine("<div id=""wrapper"">")
                .AppendLine("<div id=""left""></div>")
                .AppendLine("<div id=""main""></div>")
                .AppendLine("</div>")
                .AppendLine("</body>")

                .AppendLine("</html>")
            End With

            Return _return.ToString

        Catch ex As Exception
            log.addlog(ex.ToString, clsLog2.Level.FATAL, myModule)
            Return "<pre>" & ex.ToString
        End Try

    End Function

    ''' <summary>
    ''' Builds plain text lines that the debug route prefixes with a pre tag. A status value not
    ''' listed in a Select adds no line for that system.
    ''' </summary>
    Private Function utilsDebug() As String
        'creates debug text

        Try

            Dim txt As String = ""

            Select Case fs.Info.status
                Case FSUIPC.simStatusType.NOT_RUNNING
                    txt = txt & "FS NOT RUNNING!" & vbNewLine
                Case FSUIPC.simStatusType.NOT_READY
                    txt = txt & "FS Running but not ready: " & fs.Info.message & vbNewLine
                Case FSUIPC.simStatusType.CONNECTED
                    txt = txt & "FS FOUND: " & fs.Info.FS & "(FSUIPC: " & fs.Info.FSUIPC & ")" & vbNewLine
            End Select

            Select Case prosim.Info.status
                Case mdlUtils.STATUS.FAIL
                    txt = txt & "PROSIM NOT FOUND!" & vbNewLine
                Case mdlUtils.STATUS.WARN
                    txt = txt & "PROSIM PROBLEM: " & prosim.Info.message & vbNewLine
                Case mdlUtils.STATUS.OK
                    txt = txt & "PROSIM FOUND: " & prosim.Info.version & vbNewLine
            End Select

            ' OOOI times and ETA are read from ACARS.VARS and shown as they are stored.
            txt = txt & "Current OOOI: " & ACARS.OOOI.current & vbNewLine

            txt = txt & "OUT: " & ACARS.VARS._OUT & vbNewLine
            txt = txt & "OFF: " & ACARS.VARS._OFF & vbNewLine
            txt = txt & "ON: " & ACARS.VARS._ON & vbNewLine
            txt = txt & "IN: " & ACARS.VARS._IN & vbNewLine

            txt = txt & vbNewLine

            txt = txt & "ETA: " & ACARS.VARS._ETA & vbNewLine

            ' Fuel on board is shown through the toKg conversion of the aircraft fuel weight.
            txt = txt & "FOB: " & fs.aircraft.weights.FUEL.toKg & "Kg" & vbNewLine

            Return txt

        Catch ex As Exception
            handleException(ex, myModule, "utilsDebug")
            Return "ERROR: " & ex.Message
        End Try

    End Function


    ''' <summary>
    ''' This overload takes raw log text rather than a status message collection and is used by
    ''' ListMessages.
    ''' </summary>
    Private Function makeTable(ByVal msgs As String) As String

        Dim _return As String = ""

        Dim string1 As String()
        Dim string2 As String()

        Dim line As String
        Dim col As String
        Dim BGcolor As String
        Dim Color As String

        Try


            string1 = Split(msgs, vbNewLine)

            _return = _return & "<table>" & vbNewLine


            For Each line In string1
                ' Lines of ten characters or fewer, including blank ones, are skipped.
                If line.Length > 10 Then
                    ' The third "|" field picks the row colours. For example, "12:00 | HTTPD |
                    ' WARN | text" trims to "WARN" and gives an orange background with black text.
                    ' A line with fewer than three fields throws here, and the catch then returns
                    ' the exception text instead of a table.
                    col = Trim(line.Split("|")(2))

                    ' Option Compare Text applies here too, so "warn" or "Warn" pick the same
                    ' colours.
                    Select Case col
                        Case "DEBUG"
                            BGcolor = "#70B8FF"
                            Color = "#FFFFFF"

                        Case "VERB"
                            BGcolor = "#0033CC"
                            Color = "#FFFFFF"

                        Case "INFO"
                            BGcolor = "#00FF00"
                            Color = "#000000"

                        Case "WARN"
                            BGcolor = "#FF6600"
                            Color = "#000000"

                        Case "ERR"
                            BGcolor = "#FF0000"
                            Color = "#FFFFFF"

                        Case Else
                            BGcolor = "#FFFFFF"
                            Color = "#000000"
                    End Select


                    _return = _return & "<tr bgcolor=""" & BGcolor & """ color=""" & Color & """>" & vbNewLine

                    string2 = Split(line, "|")
                    ' Every field, untrimmed, becomes one cell, so a row has as many cells as the
                    ' line has "|" separators plus one.
                    For Each col In string2
                        _return = _return & "<td>" & col & "</td>"
                    Next
                    _return = _return & "</tr>" & vbNewLine
                End If
            Next

            _return = _return & "</table>" & vbNewLine

            Return _return


        Catch ex As Exception
            ' The partly built table is discarded; the error is logged, written to the error log
            ' and returned as the result.
            log.addlog("Unable to create table: " & ex.Message, clsLog2.Level.ERROR, myModule)
            mySYS.debug.WriteToErrorLog(ex.Message, ex.ToString, myModule)
            Return ex.ToString
        End Try

    End Function

    ''' <summary>
    ''' Creates Message List pages
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ListMessages(ByVal messages As String) As String

        ' Wraps the coloured table from makeTable in a clsHTMLHelper document titled Messages.
        Dim htmlHelper As New clsHTMLHelper

        Dim result As String = ""
        Dim html As String = ""

        html = html & "<H1>MESSAGE LIST</H1>" & vbNewLine
        html = html & "<H2>Under Development</H2>" & vbNewLine
        html = html & htmlHelper.hBR
        html = html & htmlHelper.hBR

        html = html & makeTable(messages)

        html = html & htmlHelper.hBR

        htmlHelper.header.setTitle("Messages")
        htmlHelper.buildHTMLBody(html)

        Return htmlHelper.getHtmlDoc

    End Function

    ''' <summary>
    ''' ProSimUtils and submodule status
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getModuleStatus() As String

        Try

            ' Builds one character per module in a fixed order: Hoppie, IVAO, VATSIM, IVAP,
            ' TOPCAT. A disabled module contributes "2", so with all five disabled the result is
            ' "22222". The server route and sendModuleStatus both use this string.
            Dim result As String = ""


            If config.getConfig("General.HOPPIEEnabled") Then
                result = result & hoppie.Info.status
            Else
                result = result & "2"
            End If

            If config.getConfig("General.IVAOEnabled") Then
                result = result & IVAO.Info.status
            Else
                result = result & "2"
            End If

            If config.getConfig("General.VATSIMEnabled") Then
                result = result & VATSIM.Info.status
            Else
                result = result & "2"
            End If

            If config.getConfig("IVAO.IVAPEnabled") Then
                result = result & IVAO.IVAP.Info.status
            Else
                result = result & "2"
            End If

            If config.getConfig("General.TOPCATEnabled") Then
                result = result & TOPCAT.Info.status
            Else
                result = result & "2"
            End If

            Return result

        Catch ex As Exception
            handleException(ex, myModule, "getModuleStatus")
            ' Any failure replaces the whole string with "ERROR", so callers cannot receive a
            ' partial status.
            Return "ERROR"
        End Try

    End Function

    ''' <summary>
    ''' Creates Help Page
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getHelpPage() As String

        ' A static link page built through clsHTMLHelper, pointing at the log, table log, send
        ' message and downlink list routes.
        Dim htmlHelper As New clsHTMLHelper

        Dim result As String = ""
        Dim html As String = ""

        html = html & "<H1>HELP PAGE</H1>" & vbNewLine
        html = html & "<H2>Under Development</H2>" & vbNewLine
        html = html & htmlHelper.hBR

        html = html & htmlHelper.hAhref("Log", "/log") & vbNewLine

        html = html & htmlHelper.hBR
        html = html & htmlHelper.hAhref("Table Log", "/log2") & vbNewLine

        html = html & htmlHelper.hBR
        html = html & htmlHelper.hAhref("Send Message", "/sendmessage") & vbNewLine

        html = html & htmlHelper.hBR
        html = html & htmlHelper.hAhref("List Downlinks", "/message?command=view") & vbNewLine

        htmlHelper.header.setTitle("Prosim Utils Help Page")
        htmlHelper.buildHTMLBody(html)

        Return htmlHelper.getHtmlDoc

    End Function

    ''' <summary>
    ''' Sends STATUS MESSAGE
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub sendModuleStatus()

        Try

            ' Nothing is sent while ProSim is in FAIL status.
            If prosim.Info.status = mdlUtils.STATUS.FAIL Then
                Exit Sub
            End If

            Dim message As String = getModuleStatus()

            log.addlog("Sending STATUS: " & message, clsLog2.Level.INFO, myModule)

            ' Sends the module status string as the content parameter of an ACARS uplink query to
            ' the xml endpoint at the configured ProSim737 IP address and port.
            getHTML("http://" & config.getConfig("ProSim737.IPAddress") & ":" & config.getConfig("ProSim737.Port") & "/xml?query=acars&type=uplink&message=technical.send.server.status&content=" & getModuleStatus(), True)

        Catch ex As Exception
            ' Failures are handled here and not rethrown, so a failed status send never reaches
            ' the caller.
            handleException(ex, myModule, "sendModuleStatus")
        End Try

    End Sub

End Class
