' Stand-ins for the host programs and servers that ProSimUtils talks to and that cannot be had here
' (ProSim737, the flight simulator, network servers): one file each, all started by this console program.
' Usage: Hosts.exe [program folder]. With the program's folder it points the program's config\config.xml at
' the stand-ins on 127.0.0.1. A tester changes the simulated state with "host command ..." lines on standard
' input (see the host's file).
Module Program
    Public ReadOnly Here As String = AppDomain.CurrentDomain.BaseDirectory

    Sub Main(args As String())
        If args.Length > 0 Then
            setConfig(args(0), "ProSim737", "Folder", Path.Combine(Here, "prosim"))
            ' TOPCAT (stubs/TOPCAT) registers itself as installed (App Paths, its aircraft records); D-ATUA is chosen.
            setConfig(args(0), "General", "TOPCATEnabled", "True")
            setConfig(args(0), "TOPCAT", "AircraftID", "1")
            Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo(Path.Combine(Here, "../../../../TOPCAT/bin/Debug/net48/TOPCAT.exe"), "/REGISTER") With {.UseShellExecute = False}).WaitForExit()
        End If
        ProSimHost.Start()
        SimHost.Start()
        Dim folder As String = If(args.Length > 0, args(0), Nothing)
        HoppieHost.Start(folder)
        NetworkHost.Start(folder)
        CompanyHost.Start(folder)
        VAHost.Start(folder)
        WeatherHost.Start(folder)
        Console.WriteLine("Hosts ready")
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Try
                Console.WriteLine(command(line.Split({" "c}, 3, StringSplitOptions.RemoveEmptyEntries)))
            Catch ex As Exception
                Console.WriteLine("ERROR " & ex.Message)
            End Try
            line = Console.ReadLine()
        End While
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' A tester's command: the host's name, then its command and argument.
    ''' </summary>
    Function command(words As String()) As String
        Select Case words(0).ToLower
            Case "prosim"
                Return ProSimHost.command(words(1), If(words.Length > 2, words(2), ""))
            Case "sim"
                Return SimHost.command(words(1), If(words.Length > 2, words(2), ""))
            Case "hoppie"
                Return HoppieHost.command(words(1), If(words.Length > 2, words(2), ""))
            Case "network"
                Return NetworkHost.command(words(1), If(words.Length > 2, words(2), ""))
            Case "company"
                Return CompanyHost.command(words(1), If(words.Length > 2, words(2), ""))
            Case "va"
                Return VAHost.command(words(1), If(words.Length > 2, words(2), ""))
            Case "weather"
                Return WeatherHost.command(words(1), If(words.Length > 2, words(2), ""))
            Case "skype" ' a caller: "skype call <name>" rings the program's Skype stand-in (stubs/SKYPE4COMLib)
                If words(1).ToLower <> "call" Then Return "UNKNOWN COMMAND " & words(1)
                Using c As New Sockets.TcpClient("127.0.0.1", 8095), w As New StreamWriter(c.GetStream)
                    w.WriteLine(words(2))
                End Using
                Return "SKYPE CALL " & words(2)
        End Select
        Return "UNKNOWN HOST " & words(0)
    End Function

    ''' <summary>
    ''' Starts an HTTP stand-in: each request is answered on a pool thread.
    ''' </summary>
    Sub serve(web As HttpListener, answer As Action(Of HttpListenerContext))
        web.Start()
        Dim t As New Threading.Thread(Sub()
                                          Do
                                              Dim c = web.GetContext()
                                              Threading.ThreadPool.QueueUserWorkItem(Sub(o) answer(c))
                                          Loop
                                      End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>
    ''' Sets one setting in the program's config\config.xml (created when missing; the program keeps its
    ''' defaults for the rest). Without a program folder nothing is set.
    ''' </summary>
    Sub setConfig(programFolder As String, section As String, key As String, value As String)
        If programFolder Is Nothing Then Exit Sub
        Dim file As String = Path.Combine(programFolder, "config", "config.xml")
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Dim doc As XDocument = If(IO.File.Exists(file), XDocument.Load(file), New XDocument(New XElement("Config")))
        Dim s As XElement = doc.Root.Element(section)
        If s Is Nothing Then
            s = New XElement(section)
            doc.Root.Add(s)
        End If
        s.SetElementValue(key, value)
        doc.Save(file)
    End Sub
End Module
