' Stand-in for ProSimSDK, the .NET SDK of ProSim737 (the cockpit-avionics host program).
' This is a stand-in: it has only the members src/clsProsim.vb and src/clsFMS.vb use. It is a small TCP client.
' Connect(host) opens TCP <host>:8082. Both sides send text lines (UTF-8, LF-ended):
'   client -> host                       host -> client
'   SUB <name>          subscribe        VAL <name> <value>   after SUB, on each change, and as the GET answer
'   GET <name>          read once        DESC <name>|<type>|<canwrite>|<description>   one per dataref (DESC answer)
'   SET <name> <value>  write            FAIL <id>|<name>|<description>               one per failure (FAILURES answer)
'   DESC                list datarefs    END                  closes the answer to GET, DESC or FAILURES
'   FAILURES            list failures    ARMED <armid>|<id>|<name>|<description>   a failure was armed
'                                        DISARMED <armid>     that armed failure is gone
' Values are text. True/False are read as Boolean, invariant-culture numbers as Double, and anything else as String.
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

Namespace ProSimSDK
    Public Class ProSimConnect
        Public Const Port As Integer = 8082
        Public Event onConnect()
        Public Event onDisconnect()
        Private client As TcpClient, writer As StreamWriter
        Private ReadOnly refs As New List(Of DataRef), armed As New Dictionary(Of String, ArmedFailure)
        Private ReadOnly requestLock As New Object, done As New AutoResetEvent(False)
        Private reply As List(Of String) ' collects lines while a GET/DESC/FAILURES answer is awaited

        ''' <summary>Throws if nothing listens on host:8082. wait=True raises onConnect before returning; False raises it on a pool thread.</summary>
        Public Sub Connect(host As String, wait As Boolean)
            Dim c As New TcpClient
            c.Connect(host, Port)
            SyncLock Me
                client = c
                writer = New StreamWriter(c.GetStream) With {.AutoFlush = True, .NewLine = vbLf}
            End SyncLock
            Dim t As New Thread(Sub() readLoop(c)) With {.IsBackground = True}
            t.Start()
            SyncLock refs
                For Each r In refs
                    subscribe(r)
                Next
            End SyncLock
            If wait Then RaiseEvent onConnect() Else ThreadPool.QueueUserWorkItem(Sub(o) RaiseEvent onConnect())
        End Sub

        Public Function ReadDataRef(name As String) As Object
            Dim v As Object = Nothing
            For Each l In request("GET " & name)
                Dim p = cut(l, " "c, 3)
                If p(0) = "VAL" AndAlso p(1) = name Then v = parse(p(2))
            Next
            Return v
        End Function

        Public Function getDataRefDescriptions() As List(Of DataRefDescription)
            Return (From l In request("DESC") Where l.StartsWith("DESC ") Let p = cut(l.Substring(5), "|"c, 4)
                    Select New DataRefDescription With {.Name = p(0), .DataType = p(1), .CanWrite = p(2).ToLower = "true", .Description = p(3)}).ToList
        End Function

        Public Function getFailures() As List(Of Failure)
            Return (From l In request("FAILURES") Where l.StartsWith("FAIL ") Let p = cut(l.Substring(5), "|"c, 3)
                    Select New Failure With {.id = p(0), .name = p(1), .description = p(2)}).ToList
        End Function

        Friend Sub register(r As DataRef)
            SyncLock refs
                refs.Add(r)
                If writer IsNot Nothing Then subscribe(r)
            End SyncLock
        End Sub

        Private Sub subscribe(r As DataRef)
            send("SUB " & r.name)
            r.DataRefState = 1
        End Sub

        Friend Sub send(line As String)
            SyncLock Me
                If writer Is Nothing Then Throw New InvalidOperationException("Not connected to ProSim")
                writer.WriteLine(line)
            End SyncLock
        End Sub

        ''' <summary>Sends one request and returns every line received until its END (3 s timeout).</summary>
        Private Function request(line As String) As List(Of String)
            SyncLock requestLock
                Dim lines As New List(Of String)
                done.Reset()
                reply = lines
                Try
                    send(line)
                    If Not done.WaitOne(3000) Then Throw New TimeoutException("ProSim did not answer " & line)
                    If writer Is Nothing Then Throw New IOException("Connection to ProSim lost")
                Finally
                    reply = Nothing
                End Try
                Return lines
            End SyncLock
        End Function

        Private Sub readLoop(c As TcpClient)
            Try
                Dim rd As New StreamReader(c.GetStream)
                Do
                    Dim line = rd.ReadLine()
                    If line Is Nothing Then Exit Do
                    Try
                        handle(line)
                    Catch ex As Exception ' an event handler failed; the connection stays up
                        Trace.WriteLine("ProSimSDK: " & ex.ToString)
                    End Try
                Loop
            Catch ex As IOException ' the socket dropped: treated as a close
                Trace.WriteLine("ProSimSDK: " & ex.Message)
            End Try
            c.Close()
            SyncLock Me
                If client IsNot c Then Return ' a newer Connect replaced this connection
                client = Nothing
                writer = Nothing
            End SyncLock
            SyncLock refs
                For Each r In refs
                    r.DataRefState = 0
                Next
            End SyncLock
            done.Set()
            RaiseEvent onDisconnect()
        End Sub

        Private Sub handle(line As String)
            reply?.Add(line)
            Dim p = cut(line, " "c, 2)
            Select Case p(0)
                Case "VAL"
                    Dim v = cut(p(1), " "c, 2), hit As List(Of DataRef)
                    SyncLock refs
                        hit = refs.FindAll(Function(r) r.name = v(0))
                    End SyncLock
                    For Each r In hit
                        r.update(parse(v(1)))
                    Next
                Case "END"
                    done.Set()
                Case "ARMED"
                    Dim f = cut(p(1), "|"c, 4), a As New ArmedFailure
                    a.failures.Add(New Failure With {.id = f(1), .name = f(2), .description = f(3)})
                    armed(f(0)) = a
                    ArmedFailure.raiseNew(a)
                Case "DISARMED"
                    Dim a As ArmedFailure = Nothing
                    If armed.TryGetValue(p(1), a) Then armed.Remove(p(1)) : a.remove()
            End Select
        End Sub

        ''' <summary>Splits into exactly n parts; missing parts are "".</summary>
        Private Shared Function cut(s As String, sep As Char, n As Integer) As String()
            Dim p = s.Split({sep}, n)
            ReDim Preserve p(n - 1)
            Return p.Select(Function(x) If(x, "")).ToArray
        End Function

        Private Shared Function parse(s As String) As Object
            Dim b As Boolean, d As Double
            If Boolean.TryParse(s, b) Then Return b
            If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            Return s
        End Function
    End Class

    Public Class DataRef
        Public Event onDataChange(sender As DataRef)
        Friend ReadOnly name As String
        Private ReadOnly link As ProSimConnect
        Private _value As Object
        ''' <summary>0 = not subscribed, 1 = subscribed, 2 = a value has arrived.</summary>
        Public Property DataRefState As Integer

        ''' <summary>Subscribes now if connected, else when Connect succeeds.</summary>
        Public Sub New(name As String, connection As ProSimConnect)
            Me.name = name
            link = connection
            connection.register(Me)
        End Sub

        ''' <summary>Nothing until the host sends a value. Setting it sends the value to the host.</summary>
        Public Property value As Object
            Get
                Return _value
            End Get
            Set(v As Object)
                link.send("SET " & name & " " & Convert.ToString(v, CultureInfo.InvariantCulture))
                _value = v
            End Set
        End Property

        Friend Sub update(v As Object)
            _value = v
            DataRefState = 2
            RaiseEvent onDataChange(Me)
        End Sub
    End Class

    Public Class DataRefDescription
        Public Property Name As String
        Public Property Description As String
        Public Property DataType As String
        Public Property CanWrite As Boolean
    End Class

    Public Class Failure
        Public Property id As String
        Public Property name As String
        Public Property description As String
    End Class

    Public Class ArmedFailure
        Public Shared Event onNew(failure As ArmedFailure)
        Public Event onRemove(failure As ArmedFailure)
        Public ReadOnly Property failures As New List(Of Failure)

        Friend Shared Sub raiseNew(a As ArmedFailure)
            RaiseEvent onNew(a)
        End Sub

        Friend Sub remove()
            RaiseEvent onRemove(Me)
        End Sub
    End Class
End Namespace
