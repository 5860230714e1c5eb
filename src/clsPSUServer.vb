Option Compare Text

Imports System.Net.Sockets

Public Class clsPSUServer
    ''' <summary>
    ''' Bound to every local interface on the port from the "General.APPPort" setting; the
    ''' constructor starts it, so a port already in use makes construction throw.
    ''' </summary>
    Private server As TcpListener
    Private listenerTHR As Threading.Thread
    ''' <summary>
    ''' Connected clients. Every read or change locks this list, because the accept thread adds to
    ''' it while each client's read thread removes from it through DISCONNECT handling.
    ''' </summary>
    Private listClients As New List(Of clsConnectedClient)
    Private Shared moduleName As String = "SERVER"

    Public Sub New()
        mySYS.log.addlog("Loading application server", clsLog2.Level.INFO, moduleName)

        Dim serverPort As Integer = mySYS.config.getConfig("General.APPPort")
        Me.server = New TcpListener(Net.IPAddress.Any, serverPort)
        Me.server.Start()

        Me.listenerTHR = New Threading.Thread(AddressOf listenerTHR_fn)
        ' Background thread, so the endless accept loop does not keep the process alive once
        ' foreground threads end.
        Me.listenerTHR.IsBackground = True
        Me.listenerTHR.Start()
    End Sub

    Private Sub listenerTHR_fn()
        While True
            ' AcceptTcpClient blocks until a peer connects, and the loop has no exit, so this
            ' thread runs for the life of the process.
            Dim client As TcpClient = Me.server.AcceptTcpClient
            SyncLock Me.listClients ' a client's first line waits until it is in the list
                Dim connectedClient As New clsConnectedClient(client, AddressOf client_dataReceived)
                Me.listClients.Add(connectedClient)
            End SyncLock
        End While
    End Sub

    ''' <summary>
    ''' The Contains guard makes a second DISCONNECT for the same client, or a call for a client
    ''' never added, do nothing. When this runs on that client's own read thread, stop clears its
    ''' fields; if the read loop then continues, it fails on the cleared client and its Catch stays
    ''' silent.
    ''' </summary>
    Public Sub removeClient(ByVal client As clsConnectedClient)
        SyncLock Me.listClients
            If Me.listClients.Contains(client) Then
                mySYS.log.addlog("Closing client : " & client.clientName, clsLog2.Level.DEBUG, moduleName)
                client.stop()
                Me.listClients.Remove(client)
            End If
        End SyncLock
    End Sub

    Private Sub client_dataReceived(ByVal sender As clsConnectedClient, ByVal message As String)
        ' Messages are pipe-separated fields with the verb first; Option Compare Text makes the
        ' Select Case match without regard to case, so "connect|X" is handled like "CONNECT|X".
        Dim data() As String = message.Split("|")
        Select Case data(0)
            Case "CONNECT"
                ' A CONNECT with no name field gets the same reply as an unknown verb.
                If data.Length < 2 Then sender.SendMessage("anything else") : Return
                Dim clnt = Me.getConnectedClient(data(1))
                ' A name is taken only when no client already holds it, compared without regard to
                ' case. Otherwise the sender keeps its earlier name, which may be Nothing. For
                ' example, a second "CONNECT|GND" from another socket gets back its old name
                ' rather than "GND".
                If clnt Is Nothing Then
                    sender.clientName = data(1)
                    mySYS.log.addlog("Client name: " & sender.clientName, clsLog2.Level.DEBUG, moduleName)
                End If
                sender.SendMessage(sender.clientName)
            Case "DISCONNECT"
                Me.removeClient(sender)
            Case Else
                sender.SendMessage("anything else")
        End Select
    End Sub

    ''' <summary>
    ''' Linear search under the list lock that returns the first match; returning from inside
    ''' SyncLock still releases the lock.
    ''' </summary>
    Private Function getConnectedClient(ByVal clientname As String) As clsConnectedClient
        SyncLock Me.listClients
            For Each conClient In Me.listClients
                If conClient.clientName = clientname Then
                    Return conClient
                End If
            Next
        End SyncLock
        Return Nothing
    End Function

End Class

Public Class clsConnectedClient

    Private client As TcpClient
    Private _clientname As String
    Private listenerTHR As Threading.Thread
    ''' <summary>
    ''' Carriage return ends each incoming message; SendMessage appends no terminator to replies.
    ''' </summary>
    Private Const endOfData As Char = ControlChars.Cr
    ''' <summary>
    ''' Raised on the client's own read thread, so handlers run one message at a time per client but
    ''' concurrently across clients.
    ''' </summary>
    Public Event dataReceived(ByVal sender As clsConnectedClient, ByVal message As String)

    Public Sub New(ByVal client As TcpClient, ByVal received As dataReceivedEventHandler)
        Me.client = client
        AddHandler dataReceived, received ' before the read thread starts, so a client's first line is not lost
        Me.listenerTHR = New Threading.Thread(AddressOf doWork)
        Me.listenerTHR.IsBackground = True
        Me.listenerTHR.Start()
    End Sub

    ''' <summary>
    ''' Closing the socket ends a blocked Read in doWork with an exception, and clearing the fields
    ''' lets doWork's Catch see that the client was stopped.
    ''' </summary>
    Public Sub [stop]()
        Me.client.Close()
        Me.listenerTHR = Nothing
        Me.client = Nothing
    End Sub

    Public Property clientName() As String
        Get
            Return Me._clientname
        End Get
        Set(ByVal value As String)
            Me._clientname = value
        End Set
    End Property

    Private Sub doWork()
        Try
            ' The upper bound of 255 gives a 256-byte buffer, of which each Read fills at most 255
            ' bytes.
            Dim buffer(255) As Byte
            Dim utf8 As Text.Decoder = Text.Encoding.UTF8.GetDecoder ' keeps a character split across two reads
            ' Sized from the buffer's maximum decoded length, so one GetChars call always fits.
            Dim chars(Text.Encoding.UTF8.GetMaxCharCount(buffer.Length)) As Char
            Dim data As New Text.StringBuilder
            Dim strReceived As String
            Dim byteCount As Integer

            While True
                byteCount = Me.client.GetStream().Read(buffer, 0, 255)
                If byteCount > 0 Then
                    strReceived = New String(chars, 0, utf8.GetChars(buffer, 0, byteCount, chars, 0))
                    If strReceived.IndexOf(endOfData) > -1 Then
                        ' Example: with pending text "AB" and a read of "C\rD\rE", the parts are
                        ' "C", "D", "E". "ABC" is raised, then "D", and "E" becomes the new
                        ' pending text. A read of "C\r" splits into "C" and "", so "ABC" is raised
                        ' and nothing is left pending.
                        Dim strParts() As String = strReceived.Split(endOfData)
                        data.Append(strParts(0))
                        RaiseEvent dataReceived(Me, data.ToString)
                        data = New Text.StringBuilder
                        If strParts.Length = 2 Then
                            data.Append(strParts(1))
                        Else
                            ' Middle parts are whole messages raised in order. A doubled carriage
                            ' return raises an empty message, which the server answers like an
                            ' unknown verb.
                            For i As Integer = 1 To strParts.GetUpperBound(0) - 1
                                RaiseEvent dataReceived(Me, strParts(i))
                            Next
                            data.Append(strParts(strParts.GetUpperBound(0)))
                        End If
                    Else
                        data.Append(strReceived)
                    End If
                Else ' the client closed its socket
                    RaiseEvent dataReceived(Me, "DISCONNECT")
                    Exit While
                End If
            End While

        Catch ex As Exception
            If Me.client IsNot Nothing Then ' not stopped yet: a reset or failed read drops the client too
                mySYS.log.addlog("Client " & Me.clientName & ": " & ex.Message, clsLog2.Level.WARN, "SERVER")
                RaiseEvent dataReceived(Me, "DISCONNECT")
            End If
        End Try
    End Sub

    Public Sub SendMessage(ByVal msg As String)
        Try
            ' Locking the stream keeps replies from different threads from interleaving. A new
            ' StreamWriter writes UTF-8 text, and Flush sends it at once. Any failure, including
            ' one on a client already stopped, goes to handleException instead of the caller.
            SyncLock Me.client.GetStream
                Dim wr As New IO.StreamWriter(Me.client.GetStream)
                wr.Write(msg)
                wr.Flush()
            End SyncLock
        Catch ex As Exception
            handleException(ex, "SERVER", "SendMessage")
        End Try
    End Sub
End Class
