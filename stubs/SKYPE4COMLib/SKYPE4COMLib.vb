' Stand-in for SKYPE4COMLib, the Skype4COM COM library (the API of the Skype desktop client) used by src/clsSATCOM.vb.
' This is a stand-in: there is no voice client here. Calls are kept in memory, and each status change raises CallStatus.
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

        ''' <summary>Starts an outgoing call with a new id; it goes to routing, then ringing.</summary>
        Public Function PlaceCall(target As String) As [Call] Implements Skype.PlaceCall
            Dim c As New CallClass With {.Type = TCallType.cltOutgoingP2P, .PartnerHandle = target, .PartnerDisplayName = target, .owner = Me}
            SyncLock calls
                c.Id = calls.Count + 1
                calls(c.Id) = c
            End SyncLock
            c.setStatus(TCallStatus.clsRouting)
            c.setStatus(TCallStatus.clsRinging)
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
            setStatus(TCallStatus.clsInProgress)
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
