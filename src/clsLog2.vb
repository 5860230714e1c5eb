Option Compare Text

Imports System.Data
Imports System.IO
Imports System.Threading
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web

Public Class clsLog2
    ''' <summary>
    ''' Represents a single log entry
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure logEntry
        Public lCounter As Long
        Public lTimeStamp As String
        Public lThread As Integer
        Public lLevel As Level
        Public lModule As String
        Public lMessage As String

        'creates a new log entry with the given message
        Public Sub New(msg As String, lvl As Integer, _module As String)
            lTimeStamp = mySYS.getTimeStamp()
            lThread = Thread.CurrentThread.ManagedThreadId
            lLevel = lvl
            lModule = _module
            lMessage = msg
            ' This shares the class-wide counter with addlog, so IDs from both paths come from one
            ' sequence.
            lCounter = clsLog2.lCounter
            clsLog2.lCounter += 1

        End Sub
    End Structure

    ''' <summary>
    ''' The numeric order matters because addlog filters with lvl &lt; minLevel. For example, with
    ''' minLevel WARN (1), INFO (0) is dropped.
    ''' </summary>
    Public Enum Level
        DEBUG = -2
        VERB = -1
        INFO = 0
        WARN = 1
        [ERROR] = 2
        FATAL = 3
    End Enum

    ''' <summary>
    ''' the log holding all events
    ''' </summary>
    ''' <remarks></remarks>
    Dim log As New DataTable
    Private Shared lTag As String = "LOG"

    ''' <summary>
    ''' the directory to save the log to
    ''' </summary>
    ''' <remarks></remarks>
    Dim logDir As String = ""
    Private Shared lCounter As Long = 1

    ''' <summary>
    ''' Interval of the log timer in seconds
    ''' </summary>
    ''' <remarks></remarks>
    Dim syncFrequencySeconds As Integer = 60

    Private feedQueue As Queue(Of String)

    ''' <summary>
    ''' Contains the level names for the filter links
    ''' </summary>
    ''' <remarks></remarks>
    Public levels() As String = {"DEBUG", "INFO", "WARN", "ERROR", "FATAL"}

    Private WithEvents logTimer As New Timers.Timer

    Public Shared minLevel As Level

    ''' <summary>
    ''' Constructing an instance resets the Shared minLevel to DEBUG for all instances.
    ''' </summary>
    Public Sub New()
        minLevel = Level.DEBUG
        Dim logHeadings As String() = {"TimeStamp", "Thread", "Level", "Module", "Message"}
        log.Columns.Add("ID", GetType(Long))
        For Each head In logHeadings
            log.Columns.Add(head)
        Next
        feedQueue = New Queue(Of String)

        addlog("Starting Logging module...", Level.INFO, lTag)

        'start the timer
        logTimer.Interval = syncFrequencySeconds * 1000
        ' 60 seconds × 1000 gives a 60000 ms interval. Elapsed runs on a thread-pool thread.
        logTimer.Enabled = True


        logDir = mySYS.logPath
        ensureLogDirExists()


        addlog("Log started", Level.INFO, lTag)

    End Sub

    Private Sub syncWebSocket()


    End Sub

    ''' <summary>
    ''' Runs on every tick of the log timer
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub writeLog(sender As Object, e As System.Timers.ElapsedEventArgs) Handles logTimer.Elapsed

        syncWebSocket()

    End Sub

    Private Sub ensureLogDirExists()
        Try
            ' Creation failures are ignored here. save checks and creates the directory again.
            If Not Directory.Exists(logDir) Then
                Directory.CreateDirectory(logDir)
            End If
        Catch ex As Exception


        End Try



    End Sub

    Public Sub setMinLevel(level As String)
        ' Option Compare Text makes these matches case-insensitive. The string for WARN is
        ' "WARNING", and any unknown name falls back to INFO.
        Select Case level
            Case "DEBUG"
                minLevel = clsLog2.Level.DEBUG

            Case "VERB"
                minLevel = clsLog2.Level.VERB

            Case "INFO"
                minLevel = clsLog2.Level.INFO

            Case "WARNING"
                minLevel = clsLog2.Level.WARN

            Case "ERROR"
                minLevel = clsLog2.Level.ERROR

            Case "FATAL"
                minLevel = clsLog2.Level.FATAL

            Case Else
                minLevel = clsLog2.Level.INFO
        End Select
    End Sub

    ''' <summary>
    ''' Used to add a log entry. The entry is thread safe.
    ''' </summary>
    ''' <param name="msg">the entry to add to the log</param>
    Public Sub addlog(ByVal msg As String, ByVal lvl As Level, Optional [module] As String = "SYSTEM")

        Try
            ' Entries below minLevel are dropped completely, so they reach neither the table nor
            ' the live feed. minLevel is Shared, so one instance's setting applies to every
            ' instance.
            If lvl < minLevel Then
                Return
            End If

            'Log object is thread protected.
            SyncLock log
                log.Rows.Add(lCounter, mySYS.getTimeStamp(), Thread.CurrentThread.ManagedThreadId, lvl, [module], msg)
                lCounter += 1
            End SyncLock

            'pass the very first line only to the feed
            ' Splits on CR and LF separately, so "a" & vbCrLf & "b" gives "a" first. Only that
            ' first line goes to the feed, while the table keeps the whole message.
            Dim sp() As String = msg.Split(Environment.NewLine.ToCharArray)
            enqueue(sp(0))
        Catch ex As Exception


        End Try
    End Sub

    Public Sub enqueue(msg As String)
        Try
            ' The feed holds at most the 50 most recent lines. Adding the 51st drops the oldest.
            Dim limit As Integer = 50
            SyncLock (feedQueue)
                feedQueue.Enqueue(msg)
                If feedQueue.Count > limit Then
                    feedQueue.Dequeue()
                End If
            End SyncLock

        Catch ex As Exception
            addlog(ex.ToString, Level.FATAL, lTag)
        End Try

    End Sub


    Public Sub addException(ByVal e As Exception, Optional _module As String = "SYSTEM")
        Try
            ' The stack trace follows a newline, so only e.Message reaches the feed.
            addlog(e.Message & vbNewLine & e.StackTrace, Level.FATAL, _module)
        Catch ex As Exception


        End Try
    End Sub

    Public Function getLog(Optional [module] As String = "ALL")

        Try


            Dim lContent As String = ""

            SyncLock log
                If [module] = "ALL" Then

                    For Each lRow As DataRow In (New DataView(log)).ToTable.Rows
                        lContent &= String.Join(" | ", lRow.ItemArray.ToArray) & vbNewLine
                    Next
                Else
                    ' Quotes are doubled for the DataTable expression, and the %...% pattern makes
                    ' this a substring match. For example, "SIM" matches any module containing
                    ' SIM.
                    Dim rows() As DataRow = log.Select(String.Format("Module LIKE '%{0}%'", [module].ToUpper.Replace("'", "''")))
                    If rows.Any Then

                        ' Sorting by ID keeps the output in the order entries were added.
                        For Each lRow As DataRow In (New DataView(rows.CopyToDataTable, "", "ID", DataViewRowState.Unchanged)).ToTable.Rows
                            lContent &= String.Join(" | ", lRow.ItemArray.ToArray) & vbNewLine
                        Next
                    Else
                        ' When no module matches, the caller gets this message instead of an empty
                        ' string.
                        Return String.Format("No log entries for module {0}", [module].ToUpper)
                    End If
                End If

            End SyncLock


            Return lContent
        Catch ex As Exception
            addException(ex, lTag)
            Return ex.ToString
        End Try

    End Function

    ''' <summary>
    ''' Gets only error messages with trace
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getErrors()
        Try
            Dim errors As String
            SyncLock log
                errors = String.Join(vbNewLine, log.Select("Level IN ('ERROR', 'FATAL')", "ID").Select(Function(r) String.Join(" | ", r.ItemArray)))
            End SyncLock

            Return errors


        Catch ex As Exception
            addException(ex, lTag)
            ' This returns a Boolean here but a String on success, so callers of this untyped
            ' function must handle both.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves the contents of the log to an individual log file
    ''' in the log directory
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub save()

        Try
            If Not Directory.Exists(logDir) Then
                Directory.CreateDirectory(logDir)
            End If
            logDir &= "/"
            'get a formatted date
            Dim datestamp As String = Now.Year.ToString & Now.Month.ToString("#00") & Now.Day.ToString("#00")

            'make a filename
            'today's date, and the time
            Dim lFile As String = datestamp & "-" & Now.Hour.ToString("#00") & Now.Minute.ToString("#00") & Now.Second.ToString("#00") & ".log.txt"

            'set instances
            Dim fsStream As New FileStream(logDir & lFile, FileMode.OpenOrCreate, FileAccess.ReadWrite)
            ' Opening and closing with OpenOrCreate creates the file without truncating it. Two
            ' saves in the same second share one name, and the second save appends.
            Dim swStream As New StreamWriter(fsStream)

            'create and/or open the file and append
            swStream.Close()
            fsStream.Close()

            Dim lStream As New FileStream(logDir & lFile, FileMode.Append, FileAccess.Write)
            Dim lWriter As New StreamWriter(lStream)

            ' This is logged before getLog so the line appears in the saved text, provided INFO
            ' passes minLevel.
            addlog("Saving Log...bye!", Level.INFO, "SYSTEM")

            lWriter.Write(getLog())


            lWriter.Close()
        Catch ex As Exception
            ' A failed save is only reported to the user and is not added to the log.
            MsgBox("Unable to save log to file", MsgBoxStyle.Information)
        End Try
    End Sub

    Public Sub Purge()
        Dim lPurged As Boolean = False

        Dim logContent As String = ""
        logContent &= "This will delete all log files."
        If MsgBox(logContent & vbNewLine & "Are you sure you want to continue?", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
            lPurged = purgeDir()

            If lPurged Then
                addlog("Log Files purged", Level.INFO, lTag)
                MsgBox("Files purged", MsgBoxStyle.Information)
            Else
                addlog("Not all files purged. Check Log file", Level.ERROR, lTag)
                MsgBox("Not all files purged. Check Log file", MsgBoxStyle.Information)
            End If


        End If


    End Sub

    Private Function purgeDir() As Boolean
        Dim lDir As String = logDir
        Try
            If Directory.Exists(lDir) Then
                ' VERB messages only appear when minLevel is DEBUG or VERB.
                addlog("Log directory found. Deleting files...", Level.VERB, lTag)
                If Not deleteFromDir(lDir) Then Return False
                Return True
            Else
                addlog("Log directory not found. Nothing to do.", Level.VERB, lTag)
                ' A missing directory counts as success.
                Return True
            End If

        Catch ex As Exception
            addException(ex, lTag)
            Return False
        End Try
    End Function

    Private Function deleteFromDir(ByVal dir As String) As Boolean

        Dim lFile As String = ""
        Try
            ' Every file directly in logDir is removed, not only .log.txt files, and
            ' subdirectories are left untouched.
            Dim lFiles() As String = Directory.GetFiles(dir)

            'enumerate files in directory
            For Each lFile In lFiles
                addlog("Deleting file " & lFile, Level.VERB, lTag)
                ' If one delete throws, the remaining files are not attempted.
                File.Delete(lFile)
            Next

            Return True
        Catch ex As Exception

            addException(ex, lTag)
            Return False

        End Try
    End Function

    Public Function ProcessHTTPRequest(request As Uri) As clsWebServer.httpResponse
        Dim response As New clsWebServer.httpResponse
        response.ContentType = ""
        Dim lCommand As String = ""

        Try
            ' With no "command" parameter, the whole log is returned as plain text inside a pre
            ' block.
            If IsNothing(HttpUtility.ParseQueryString(request.Query).Get("command")) Then
                response.ResponseString = "<pre>" & HttpUtility.HtmlEncode(CStr(mySYS.log.getLog("ALL"))) & "</pre>"
                Return response
            Else
                lCommand = HttpUtility.ParseQueryString(request.Query).Get("command")
            End If

            Select Case lCommand.ToLower
                Case "feed"
                    Dim logEntries() As String
                    SyncLock (feedQueue)
                        logEntries = feedQueue.ToArray()
                    End SyncLock
                    ' Reversed so the newest feed line comes first.
                    Array.Reverse(logEntries)
                    response.ResponseString = clsHTMLHelper.fromArray(logEntries, "log-feed", "log-feed-entry").ToString
                    response.ContentType = "text/xml"
                Case "view"
                    Dim params = validateHTTPRequest(request, {"format"}, True, True)

                    If params("result") = "true" Then
                        'valid request. Check for additional filters
                        If Not params.ContainsKey("MODULE") Then
                            ' An empty filter turns into LIKE '%%', which matches every row.
                            params.Add("MODULE", "")
                        End If
                        If Not params.ContainsKey("LEVEL") Then
                            params.Add("LEVEL", "")
                        End If

                        Select Case params("format").ToLower
                            Case "html"
                                'check for filters
                                Dim rows() As DataRow
                                SyncLock mySYS.log.log
                                    rows = mySYS.log.log.Select(String.Format("Module LIKE '%{0}%' AND Level LIKE '%{1}%'", params("MODULE").Replace("'", "''"), params("LEVEL").Replace("'", "''")))
                                End SyncLock
                                If rows.Any Then
                                    response.ResponseString = getTableHTML(New DataView(rows.CopyToDataTable, "", "ID", DataViewRowState.Unchanged))
                                Else
                                    ' Passing Nothing makes the table print no headers and a
                                    ' single NO ENTRIES row.
                                    response.ResponseString = getTableHTML(Nothing)
                                End If

                            Case Else
                                ' With MODULE "" this is not "ALL", so getLog uses LIKE '%%' and
                                ' returns every row sorted by ID.
                                response.ResponseString = "<pre>" & HttpUtility.HtmlEncode(CStr(getLog(params("MODULE")))) & "</pre>"
                        End Select

                    Else
                        response.ResponseString = "<pre>" & HttpUtility.HtmlEncode(CStr(mySYS.log.getLog("ALL"))) & "</pre>"
                    End If

                Case Else
                    response.ResponseString = "<pre>" & HttpUtility.HtmlEncode(CStr(mySYS.log.getLog("ALL"))) & "</pre>"
            End Select

            Return response

        Catch ex As Exception
            response.ResponseString = "<pre>" & HttpUtility.HtmlEncode(ex.ToString) & "</pre>"
            Return response
        End Try
    End Function

    Private Function getTableHTML(log As DataView) As String
        Try
            Dim s As New StringBuilder
            With s
                .AppendLine("<html>")
                .AppendLine("<head>")
                .AppendLine("<title>PSU.Log</title>")
                .AppendLine(clsHTMLHelper.linkCSS("/css/log.css"))
                .AppendLine("</head>")
                .AppendLine("<body>")

                .AppendLine("<table>")
                ' The cell spans one column per level link, which is 5 with the current list.
                .AppendLine(String.Format("<tr><td colspan=""{0}"">", Linq.Enumerable.Count(levels)))
                .AppendLine("<a href=""log?command=view&format=html"">RESET FILTERS</a>")
                .AppendLine("</td></tr>")

                .AppendLine("<tr>")
                For Each levelName As String In levels
                    .AppendLine(String.Format("<td><a href=""log?command=view&format=html&level={0}"">{0}</a></td>", levelName))
                Next
                .AppendLine("</tr>")
                .AppendLine("</table>")

                .AppendLine("<table>")
                'headers
                .AppendLine("<tr>")
                If Not IsNothing(log) Then
                    For Each lCol As DataColumn In log.ToTable.Columns
                        .AppendLine(String.Format("<th>{0}</th>", lCol.ColumnName))
                    Next
                End If
                .AppendLine("</tr>")

                If Not IsNothing(log) Then
                    For Each err As DataRow In log.ToTable.Rows
                        'feed up the entries
                        .AppendLine(String.Format("<tr class=""{0}"">", HttpUtility.HtmlAttributeEncode(err(3).ToString.ToLower)))
                        .AppendLine(String.Format("<td><pre>{0}</pre></td>", err(0)))
                        .AppendLine(String.Format("<td><pre>{0}</pre></td>", err(1)))
                        .AppendLine(String.Format("<td><pre>{0}</pre></td>", err(2)))
                        'filters
                        .AppendLine(String.Format("<td><a href=""log?command=view&format=html&level={0}""><pre>{1}</pre></a></td>", HttpUtility.HtmlAttributeEncode(HttpUtility.UrlEncode(err(3).ToString)), HttpUtility.HtmlEncode(err(3).ToString)))
                        .AppendLine(String.Format("<td><a href=""log?command=view&format=html&module={0}""><pre>{1}</pre></a></td>", HttpUtility.HtmlAttributeEncode(HttpUtility.UrlEncode(err(4).ToString)), HttpUtility.HtmlEncode(err(4).ToString)))
                        Dim escapedMsg As String = HttpUtility.HtmlEncode(err(5).ToString)
                        .AppendLine(String.Format("<td><pre>{0}</pre></td>", escapedMsg))
                        .AppendLine("</tr>")
                    Next
                Else
                    .AppendLine("<tr><td>NO ENTRIES</td></tr>")


                End If
                .AppendLine("</table>")

                .AppendLine("<a href=""log?command=view&format=html"">RESET FILTERS</a>")

                .AppendLine("</body>")
                .AppendLine("</html>")
            End With
            Return s.ToString
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, Level.FATAL, lTag)
            Return ex.ToString
        End Try
    End Function


End Class
