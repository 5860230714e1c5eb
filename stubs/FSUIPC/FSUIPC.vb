' Stand-in for the FSUIPC .NET client library (the link to the flight simulator through FSUIPC), used by src/clsFS.vb.
' It is a small real client: Connection.Open connects by TCP to the simulator stand-in on 127.0.0.1:8083 and speaks
' this line protocol (ASCII lines ending in LF, one reply line per request; offsets in hex, sizes in bytes):
'   HELLO                            -> OK <FSUIPC version> <simulator name (rest of the line)>
'   READ <offset> <size>             -> OK <value>    (a number with "." as decimal point, or text for string offsets)
'   WRITE <offset> <size> <value>    -> OK
'   any failure                      -> ERR <reason>  (raised here as IOException)
' With nothing listening, Open throws (the simulator is not running).
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets

Namespace FSUIPC
    ''' <summary>One simulator offset: address and size, with the value last read or to be written.</summary>
    Public Class Offset
        Public ReadOnly Address As Integer
        Public ReadOnly Size As Integer
        Friend pending As Boolean
        Friend raw As Object

        Public Sub New(address As Integer, size As Integer)
            Me.Address = address
            Me.Size = size
        End Sub

        ''' <summary>Value from the last Process. Setting it makes the next Process write it.</summary>
        Public Property Value As Object
            Get
                Return raw
            End Get
            Set(v As Object)
                raw = v
                pending = True
            End Set
        End Property
    End Class

    ''' <summary>The connection to the simulator. Process is safe to call from several threads.</summary>
    Public Class Connection
        Public Const Port As Integer = 8083
        Private client As TcpClient
        Private reader As StreamReader
        Private writer As StreamWriter
        Public Version As String = ""
        Public Simulator As String = ""

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return client IsNot Nothing AndAlso client.Connected
            End Get
        End Property

        Public Sub Open()
            SyncLock Me
                Close()
                Try
                    client = New TcpClient()
                    client.Connect("127.0.0.1", Port)
                    client.ReceiveTimeout = 5000
                    reader = New StreamReader(client.GetStream())
                    writer = New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbLf}
                    Dim hello() As String = ask("HELLO").Split(New Char() {" "c}, 2)
                    Version = hello(0)
                    Simulator = If(hello.Length > 1, hello(1), "")
                Catch
                    Close()
                    Throw
                End Try
            End SyncLock
        End Sub

        Public Sub Close()
            SyncLock Me
                If client IsNot Nothing Then client.Close()
                client = Nothing
            End SyncLock
        End Sub

        ''' <summary>Writes each offset whose Value was set, and reads every other one.</summary>
        Public Sub Process(ParamArray offsets() As Offset)
            SyncLock Me
                If Not IsOpen Then Throw New IOException("Connection is not open")
                For Each o As Offset In offsets
                    If o.pending Then
                        ask(String.Format("WRITE {0:X4} {1} {2}", o.Address, o.Size, Convert.ToString(o.raw, CultureInfo.InvariantCulture)))
                        o.pending = False
                    Else
                        o.raw = ask(String.Format("READ {0:X4} {1}", o.Address, o.Size))
                    End If
                Next
            End SyncLock
        End Sub

        Private Function ask(request As String) As String
            Dim reply As String
            Try
                writer.WriteLine(request)
                reply = reader.ReadLine()
            Catch
                Close()
                Throw
            End Try
            If reply Is Nothing Then Close() : Throw New IOException("Connection closed by the simulator")
            If Not reply.StartsWith("OK") Then Throw New IOException(request & ": " & reply)
            Return reply.Substring(2).Trim()
        End Function
    End Class
End Namespace
