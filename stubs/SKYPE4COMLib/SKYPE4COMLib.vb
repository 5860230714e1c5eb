' Stand-in for SKYPE4COMLib, the Skype4COM COM library (the API of the Skype desktop client) used by src/clsSATCOM.vb.
' It plays a plain Skype client without voice: calls are kept in memory, and each status change raises CallStatus.
' An outgoing call goes routing, then ringing (1 s later), then in progress (the partner answers 2 s later).
' An incoming call rings for each caller's name sent as a line to 127.0.0.1:8095 (stubs/Hosts: "skype call <name>").
Imports System.Threading

Namespace SKYPE4COMLib
    Public Enum TCallType
        cltIncomingP2P = 2
        cltOutgoingP2P = 3
    End Enum

    Public Enum TCallStatus
        clsRouting = 1
        clsEarlyMedia = 2
        clsFailed = 3
        clsRinging = 4
        clsInProgress = 5
        clsOnHold = 6
        clsFinished = 7
        clsMissed = 8
        clsRefused = 9
        clsBusy = 10
        clsCancelled = 11
    End Enum

    Public Interface Skype
        Event CallStatus(pCall As [Call], Status As TCallStatus)
        ReadOnly Property Client As Client
        ReadOnly Property ApiWrapperVersion As String
        ReadOnly Property Protocol As Integer
        ReadOnly Property [Call](id As Integer) As [Call]
        Function PlaceCall(target As String) As [Call]
        Sub Attach(protocol As Integer, wait As Boolean)
    End Interface

    Public Class SkypeClass
        Implements Skype
        Public Event CallStatus(pCall As [Call], Status As TCallStatus) Implements Skype.CallStatus
        Private ReadOnly calls As New Dictionary(Of Integer, [Call])
        Private _protocol As Integer = 5 ' the API protocol version this stand-in speaks

        Public ReadOnly Property Client As New Client() Implements Skype.Client

        Public Sub New()
            Dim incoming As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 8095)
            incoming.Start()
            Dim t As New Thread(Sub()
                                    Do
                                        Try
                                            Using c = incoming.AcceptTcpClient(), r As New IO.StreamReader(c.GetStream)
                                                newCall(TCallType.cltIncomingP2P, r.ReadLine(), TCallStatus.clsRinging)
                                            End Using
                                        Catch ex As Exception ' a caller gone before naming itself, or a CallStatus handler's fault
                                        End Try
                                    Loop
                                End Sub) With {.IsBackground = True}
            t.Start()
        End Sub

        Public ReadOnly Property ApiWrapperVersion As String Implements Skype.ApiWrapperVersion
            Get
                Return GetType(SkypeClass).Assembly.GetName().Version.ToString()
            End Get
        End Property

        Public ReadOnly Property Protocol As Integer Implements Skype.Protocol
            Get
                Return _protocol
            End Get
        End Property

        ''' <summary>A call known to this client; throws KeyNotFoundException for an unknown id.</summary>
        Public ReadOnly Property [Call](id As Integer) As [Call] Implements Skype.Call
            Get
                SyncLock calls
                    Return calls(id)
                End SyncLock
            End Get
        End Property

        ''' <summary>Starts an outgoing call with a new id; it moves on by itself unless finished before.</summary>
        Public Function PlaceCall(target As String) As [Call] Implements Skype.PlaceCall
            Dim c = newCall(TCallType.cltOutgoingP2P, target, TCallStatus.clsRouting)
            Task.Run(Sub()
                         Thread.Sleep(1000)
                         c.advance(TCallStatus.clsRouting, TCallStatus.clsRinging)
                         Thread.Sleep(2000)
                         c.advance(TCallStatus.clsRinging, TCallStatus.clsInProgress)
                     End Sub)
            Return c
        End Function

        Private Function newCall(type As TCallType, partner As String, s As TCallStatus) As [Call]
            Dim c As New CallClass With {.Type = type, .PartnerHandle = partner, .PartnerDisplayName = partner, .owner = Me}
            SyncLock calls
                c.Id = calls.Count + 1
                calls(c.Id) = c
            End SyncLock
            c.setStatus(s)
            Return c
        End Function

        ''' <summary>Fails when the client is not running; otherwise uses the given protocol version.</summary>
        Public Sub Attach(protocol As Integer, wait As Boolean) Implements Skype.Attach
            If Not Client.IsRunning Then Throw New InvalidOperationException("Skype client is not running")
            _protocol = protocol
        End Sub

        Friend Sub raiseStatus(c As [Call], s As TCallStatus)
            RaiseEvent CallStatus(c, s)
        End Sub
    End Class

    Public Class Client
        Private minimized As Boolean
        Public ReadOnly Property IsRunning As Boolean

        Public Sub Start(minimized As Boolean, nosplash As Boolean)
            _IsRunning = True
            Me.minimized = minimized
        End Sub

        Public Sub Minimize()
            minimized = True
        End Sub
    End Class

    Public Class [Call]
        Public Property Id As Integer
        Public Property Type As TCallType
        Public Property Status As TCallStatus
        Public Property PartnerDisplayName As String
        Public Property PartnerHandle As String
        Friend owner As SkypeClass

        Public Sub Finish()
            setStatus(TCallStatus.clsFinished)
        End Sub

        Public Sub Answer()
            advance(TCallStatus.clsRinging, TCallStatus.clsInProgress)
        End Sub

        ''' <summary>Moves the call to s only while it is in status from.</summary>
        Friend Sub advance(from As TCallStatus, s As TCallStatus)
            If Status = from Then setStatus(s)
        End Sub

        Friend Sub setStatus(s As TCallStatus)
            Status = s
            owner?.raiseStatus(Me, s)
        End Sub
    End Class

    Public Class CallClass
        Inherits [Call]
    End Class
End Namespace
