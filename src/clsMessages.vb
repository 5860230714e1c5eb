Option Compare Text

Imports System.Web

''' <summary>
''' Messaging service: buffers uplink, downlink and data-packet traffic, sends one item per buffer
''' each pass, and keeps a per-channel log that the web requests list and print from.
''' </summary>
Public Class clsMessages
    Inherits ProSimUtilsCore.ProSimUtilsService

    Private _classname As String = "MESSAGES"
    ''' <summary>
    ''' Data packets waiting to go to the CDU.
    ''' </summary>
    Private buffer As Queue(Of dataPacket)
    ''' <summary>
    ''' Uplink and downlink buffers, keyed as described in send2Buffer.
    ''' </summary>
    Private BufferQueue As New Dictionary(Of DataLinkQueues, Queue(Of DataLinkMessage))
    ''' <summary>
    ''' Stored messages per channel; only enabled networks get an entry.
    ''' </summary>
    Public PSUqueue As New Dictionary(Of DataLinkQueues, MessageQueue)
    Public messageList As DataGrid

    ''' <summary>
    ''' list of the differernt datalink queues provided by MCDU
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum DataLinkQueues
        AOC
        ATS
        CPDLC
        HOPPIE
        IVAO
        VATSIM
    End Enum

    Public Enum bufferQueues
        UPLINK
        DOWNLINK
    End Enum

    Public Sub New()
        MyBase.New()

        mySYS.log.addlog("Loading messaging module", clsLog2.Level.INFO, _classname)

        Try

            Me.load(_classname, 1)

            mySYS.log.addlog("Initializing uplink buffer...", clsLog2.Level.INFO, _classname)
            ' Both buffer keys must be present before start; the process routines and bufferSize
            ' index them with Item, which throws on a missing key.
            BufferQueue.Add(DataLinkQueues.ATS, New Queue(Of DataLinkMessage))

            mySYS.log.addlog("Initializing downlink buffer...", clsLog2.Level.INFO, _classname)
            BufferQueue.Add(DataLinkQueues.AOC, New Queue(Of DataLinkMessage))

            mySYS.log.addlog("Initializing data buffer...", clsLog2.Level.INFO, _classname)
            buffer = New Queue(Of dataPacket)

            ' The size is only logged; nothing in MessageQueue limits the number of rows to it.
            PSUqueue.Add(DataLinkQueues.AOC, New MessageQueue("AOC", 20))
            PSUqueue.Add(DataLinkQueues.ATS, New MessageQueue("ATS", 25))
            PSUqueue.Add(DataLinkQueues.CPDLC, New MessageQueue("CPDLC", 32))
            ' A config value that CBool cannot convert throws, the Catch below ends loading, and
            ' the queues after it are not added and start is never called.
            If CBool(mySYS.config.getConfig("General.HOPPIEEnabled")) Then
                PSUqueue.Add(DataLinkQueues.HOPPIE, New MessageQueue("HOPPIE", 64))
            End If

            If CBool(mySYS.config.getConfig("IVAO.IVAPEnabled")) Then
                PSUqueue.Add(DataLinkQueues.IVAO, New MessageQueue("IVAO", 64))
            End If

            If CBool(mySYS.config.getConfig("VATSIM.ClientEnabled")) Then
                PSUqueue.Add(DataLinkQueues.VATSIM, New MessageQueue("VATSIM", 64))
            End If

            ' Started last so the service loop only runs once both buffers and the channel logs
            ' exist.
            Me.start()

        Catch ex As Exception
            mySYS.log.addlog("Error loading messaging module: " & ex.ToString, clsLog2.Level.FATAL, _classname)
        End Try

    End Sub

    ''' <summary>
    ''' One datalink message; the to...message functions build the fixed-layout record sent to the
    ''' CDU.
    ''' </summary>
    Public Class DataLinkMessage

        Public Enum messageNetwork
            DATALINK
            HOPPIE
            IVAO
            VATSIM
        End Enum

        Public Enum messageDirection
            UPLINK
            DOWNLINK
        End Enum

        Public Enum messageType

            ' datalink
            TELEX
            WEATHER
            ATIS
            CLD
            CLX
            CPDLC
            ATC

            ' ACARS
            PERFORMANCE
            OOOI

            ' others
            DATAPACKET
            OTHER
        End Enum

        Public Enum MessageStatus
            [NEW]
            OPEN
            VIEWED
            TIMEDOUT
            REJECTED
            CLOSED
        End Enum

        Public queue As DataLinkQueues
        ''' <summary>
        ''' Milliseconds since 1970 measured on local time, so 1.5 seconds past that instant gives
        ''' "1500". Two messages built in the same millisecond get the same ID, and print then finds
        ''' only the first.
        ''' </summary>
        Public ID As String = CStr(CLng((Date.Now - New Date(1970, 1, 1)).TotalMilliseconds))

        Public source As messageNetwork
        Public destination As messageNetwork
        Public type As messageType
        Public direction As messageDirection
        Public status As MessageStatus
        Public address As String
        Public textContent As String
        Public rawContent As String
        Public wrap As Boolean = True

        Public ProSimMessageID As String

        Public Overrides Function ToString() As String
            Try
                Return textContent
            Catch ex As Exception
                mySYS.log.addlog("Unable to get string message: " & ex.ToString, clsLog2.Level.FATAL, "MESSAGES.MESSAGE")
            End Try

            Return ""
        End Function

        ''' <summary>
        ''' Record layout: queue as its enum number (AOC=0 up to VATSIM=5), then ID right-aligned to
        ''' 15, time to 5 and status to 8. For AOC with ID "123" it starts with "0", 12 spaces,
        ''' "123". PadLeft never truncates, so longer values shift the rest of the line.
        ''' </summary>
        Public Function toATISmessage()
            Try
                Dim m As String = ""

                m = m & CInt(queue)
                m = m & ID.PadLeft(15, " ")
                m = m & formatTimestamp(Now, False).PadLeft(5)
                m = m & (status.ToString).PadLeft(8)
                m = m & textContent

                Return m
            Catch ex As Exception
                mySYS.log.addlog("Unable to get atis message: " & ex.ToString, clsLog2.Level.FATAL, "MESSAGES.MESSAGE")
            End Try

            Return ""
        End Function

        Public Function toWEATHERmessage()
            Try
                Dim m As String = ""

                m = m & CInt(queue)
                m = m & ID.PadLeft(15, " ")
                m = m & textContent

                Return m
            Catch ex As Exception
                mySYS.log.addlog("Unable to get weather message: " & ex.ToString, clsLog2.Level.FATAL, "MESSAGES.MESSAGE")
            End Try

            Return ""
        End Function

        Public Function toTELEXMessage()
            Try
                Dim m As String = ""

                m = m & CInt(queue)
                m = m & ID.PadLeft(15, " ")
                m = m & formatTimestamp(Now, False).PadLeft(5)
                m = m & (source.ToString).PadLeft(10)
                ' address must be set; a Nothing address throws here and the function returns an
                ' empty string.
                m = m & (address).PadLeft(8)
                m = m & textContent

                Return m
            Catch ex As Exception
                mySYS.log.addlog("Unable to get text message: " & ex.ToString, clsLog2.Level.FATAL, "MESSAGES.MESSAGE")
            End Try

            Return ""
        End Function

        Public Function toLOADSHEETmessage()
            Try
                Dim m As String = ""

                m = m & CInt(queue)
                m = m & ID.PadLeft(15, " ")
                m = m & textContent

                Return m
            Catch ex As Exception
                mySYS.log.addlog("Unable to get loadsheet message: " & ex.ToString, clsLog2.Level.FATAL, "MESSAGES.MESSAGE")
            End Try

            Return ""
        End Function

        Public Function toOFPmessage()
            Try
                Dim m As String = ""

                m = m & CInt(queue)
                m = m & ID.PadLeft(15, " ")
                m = m & textContent

                Return m
            Catch ex As Exception
                mySYS.log.addlog("Unable to get loadsheet message: " & ex.ToString, clsLog2.Level.FATAL, "MESSAGES.MESSAGE")
            End Try

            Return ""
        End Function

        Public Function toPERFORMANCEmessage()
            Try
                Dim m As String = ""

                m = m & CInt(queue)
                m = m & ID.PadLeft(15, " ")
                m = m & formatTimestamp(Now, False).PadLeft(5)
                m = m & (status.ToString).PadLeft(8)
                m = m & textContent

                Return m
            Catch ex As Exception
                mySYS.log.addlog("Unable to get performance message: " & ex.ToString, clsLog2.Level.FATAL, "MESSAGES.MESSAGE")
            End Try

            Return ""
        End Function

        Public Function toCLDmessage()
            Try
                Dim m As String = ""

                m = m & CInt(queue)
                m = m & ID.PadLeft(15, " ")
                m = m & formatTimestamp(Now, False).PadLeft(5)
                m = m & (status.ToString).PadLeft(8)
                m = m & textContent

                Return m
            Catch ex As Exception
                mySYS.log.addlog("Unable to get CLD message: " & ex.ToString, clsLog2.Level.FATAL, "MESSAGES.MESSAGE")
            End Try

            Return ""
        End Function

    End Class

    ''' <summary>
    ''' Per-channel message log held in a DataTable whose columns are taken from fields.
    ''' </summary>
    Public Class MessageQueue

        Private _classname As String = "MESSAGES.QUEUE"
        Public Structure _field
            Public _name As String
            Public _caption As String
            Public _size As Integer

            Public Sub New(mName As String, mCaption As String, mSize As Integer)
                _name = mName
                _caption = mCaption
                _size = mSize
            End Sub
        End Structure

        Public queue As DataTable
        Public queueName As String
        Public queueSize As Integer
        Dim _type As DataLinkMessage.messageType

        Public fields As New Dictionary(Of String, _field)

        Public Sub New(ByVal name As String, size As Integer)


            Dim f As KeyValuePair(Of String, _field)

            Try

                ' save adds values by position and print reads index 5 as the message text and 6
                ' as the wrap flag, so these columns must stay in this order.
                fields.Add("id", New _field With {._caption = "ID", ._size = 10})
                fields.Add("type", New _field With {._caption = "Type", ._size = 50})
                fields.Add("direction", New _field With {._caption = "Direction", ._size = 50})
                fields.Add("address", New _field With {._caption = "Address", ._size = 100})
                fields.Add("datestamp", New _field With {._caption = "DATE/TIME", ._size = 100})
                fields.Add("message", New _field With {._caption = "MSG", ._size = 999})
                fields.Add("wrap", New _field With {._caption = "WRAP", ._size = 0})

                queueName = name
                queueSize = size

                mySYS.log.addlog("Initializing " & queueName & " message queue with " & queueSize & " slots.", clsLog2.Level.INFO, _classname)

                queue = New DataTable

                For Each f In fields
                    queue.Columns.Add(New DataColumn(f.Value._caption))
                Next

            Catch ex As Exception
                mySYS.log.addlog(String.Format("Error initializing {0} queue.", name), clsLog2.Level.FATAL, _classname)
            End Try
        End Sub

        Public Sub save(msg As DataLinkMessage, Optional print As Boolean = False)
            Try
                ' The timestamp is taken when the message is stored, not when it was created;
                ' direction is stored as its enum value.
                queue.Rows.Add(msg.ID, msg.type.ToString, msg.direction, msg.address, mySYS.getTimeStamp(), msg.textContent, msg.wrap)
                mySYS.log.addlog("Message stored", clsLog2.Level.DEBUG, _classname)
            Catch ex As Exception
                mySYS.log.addlog("Unable to store the message: " & ex.ToString, clsLog2.Level.FATAL, _classname)
            End Try
        End Sub

        Public Function load(id As Integer) As DataLinkMessage
            Dim msg As New DataLinkMessage

            For Each m As DataRow In queue.Rows
                If m(0) = id Then
                    msg.rawContent = m(5)
                    MsgBox("found")
                    Return msg
                End If
            Next

            Return Nothing
        End Function

        Public Function print(id As String) As Integer
            Try
                mySYS.log.addlog(String.Format("looking for message {0} to print", id), clsLog2.Level.DEBUG, _classname)
                For Each m As DataRow In queue.Rows
                    ' First matching row wins; with Option Compare Text the ID match ignores case.
                    If m(0) = id Then
                        mySYS.log.addlog(String.Format("message {0} found", id), clsLog2.Level.DEBUG, _classname)
                        mySYS.ACARS.printer.printMessage(m(5), m(6))
                        Return PrintCodes.ok_print
                    End If
                Next
                mySYS.log.addlog(String.Format("message {0} NOT found", id), clsLog2.Level.WARN, _classname)
                Return PrintCodes.no_message
            Catch ex As Exception
                mySYS.log.addlog("Unable to print message: " & ex.ToString, clsLog2.Level.FATAL, _classname)
                Return PrintCodes.fail
            End Try
        End Function

    End Class

    Structure dataPacket
        Public ProSimMessageID As String
        Public data As String
    End Structure

    ''' <summary>
    ''' handles HTTP requests from PSUweb
    ''' </summary>
    ''' <param name="request"></param>
    ''' <returns></returns>
    ''' <remarks>/messages?command=list</remarks>
    Public Function ProcessHTTPRequest(request As Uri) As String
        ' A request without a command parameter makes command Nothing, so ToLower throws and the
        ' Catch returns the error text.
        Dim command As String = System.Web.HttpUtility.ParseQueryString(request.Query).Get("command")
        Dim msgId, msgQueue, msgText, msgPrinter, msgCDUchecked, _return As String
        Dim msg As DataLinkMessage
        Try

            Select Case command.ToLower
                Case "list"
                    Return listMessageQueues()
                Case "print"
                    msgQueue = System.Web.HttpUtility.ParseQueryString(request.Query).Get("queue")
                    msgId = System.Web.HttpUtility.ParseQueryString(request.Query).Get("message")
                    ' The print result is discarded; the response is empty whether the message was
                    ' printed, missing or failed.
                    PSUqueue(msgQueue).print(msgId)
                    Return "" ' nothing to do

                Case "send"
                    ' Text is uppercased once, so the CDU copy and the printed copy match.
                    msgText = System.Web.HttpUtility.ParseQueryString(request.Query).Get("text").ToUpper
                    msgPrinter = System.Web.HttpUtility.ParseQueryString(request.Query).Get("printer")
                    msgCDUchecked = System.Web.HttpUtility.ParseQueryString(request.Query).Get("cdu")

                    _return = "<pre>"

                    If msgCDUchecked = "on" Then
                        msg = New DataLinkMessage
                        msg.address = "DISPATCH"
                        msg.direction = DataLinkMessage.messageDirection.UPLINK
                        msg.ProSimMessageID = "aoc.uplink.message"
                        msg.textContent = msgText
                        msg.rawContent = msg.toTELEXMessage
                        msg.queue = DataLinkQueues.AOC
                        ' Goes through the uplink buffer so the CDU send is retried on failure and
                        ' the message is stored in the AOC log once accepted.
                        mySYS.messages.send2Buffer(bufferQueues.UPLINK, msg)
                        _return += "Message added to queue" & vbNewLine
                    End If

                    If msgPrinter = "on" Then
                        mySYS.ACARS.printer.printMessage(msgText, True)
                        _return += "Message sent to printer" & vbNewLine
                    End If

                    If _return = "<pre>" Then Return "nothing to do"

                    Return _return
                Case Else
                    ' The command is echoed back into the HTML response, so it is encoded first.
                    _return = "Invalid message commmand: " & HttpUtility.HtmlEncode(command)
                    mySYS.log.addlog(_return, clsLog2.Level.WARN, _classname)
                    Return _return
            End Select

        Catch ex As Exception
            mySYS.log.addlog("Error processing request: " & ex.ToString, clsLog2.Level.FATAL, _classname)
            Return "Error processing request: " & ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' MAIN LOOP of clsMessages
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub ServiceTask()
        Try
            ' While the sim client is loading, nothing is sent and messages wait in their buffers.
            If mySYS.prosim.Info.status <> ProSimStatus.ProSimClientStates.LOADING Then
                processUplinkBuffer() '' check if there are messages to uplink
                processDownlinkBuffer() ' check if there are messages to downlink
                processDataBuffer() ' check if there are messages to datapacket
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

    ' BUFFER FUNCTIONS
    Public Sub send2Buffer(q As bufferQueues, msg As DataLinkMessage)
        Select Case q
            Case bufferQueues.DOWNLINK
                ' The downlink buffer is the queue stored under the ATS key and the uplink buffer
                ' the one under AOC; send2Buffer, the process routines and bufferSize must all
                ' keep this same mapping.
                SyncLock BufferQueue.Item(DataLinkQueues.ATS)
                    BufferQueue.Item(DataLinkQueues.ATS).Enqueue(msg) ' ATS
                End SyncLock
            Case bufferQueues.UPLINK
                SyncLock BufferQueue.Item(DataLinkQueues.AOC)
                    BufferQueue.Item(DataLinkQueues.AOC).Enqueue(msg) ' AOC
                End SyncLock
        End Select
    End Sub

    Public Sub send2DataBuffer(msg As dataPacket)
        SyncLock buffer
            Me.buffer.Enqueue(msg)
        End SyncLock
    End Sub

    Public Sub processDataBuffer()
        Try
            ' Count is read outside the lock and only one message is taken per pass, so a burst of
            ' packets drains one per ServiceTask run.
            If buffer.Count > 0 Then
                SyncLock buffer
                    doDataBuffer(buffer.Dequeue())
                End SyncLock
            End If
        Catch ex As Exception
            mySYS.log.addlog("Unable to process DATA buffer: " & ex.ToString, clsLog2.Level.FATAL, _classname)
        End Try
    End Sub

    Public Sub doDataBuffer(msg As dataPacket)
        Try
            If IsNothing(msg) Then Exit Sub
            If Not mySYS.prosim.sendDataPacket2CDU(msg) Then
                mySYS.log.addlog("Unable to send data packet to CDU, sending back to queue.", clsLog2.Level.ERROR, _classname)
                ' A failed packet goes to the tail of the buffer, so it is retried after anything
                ' queued behind it and keeps being retried on later passes until the CDU accepts
                ' it.
                send2DataBuffer(msg)
            End If
        Catch ex As Exception
            mySYS.log.addlog(String.Format("Unable to data packet {0}: {1}", msg.data, ex.ToString), clsLog2.Level.FATAL, _classname)
        End Try
    End Sub

    Public Sub processUplinkBuffer()
        Try
            If BufferQueue.Item(DataLinkQueues.AOC).Count > 0 Then
                SyncLock BufferQueue.Item(DataLinkQueues.AOC)
                    doUplink(BufferQueue.Item(DataLinkQueues.AOC).Dequeue())
                End SyncLock
            End If
        Catch ex As Exception
            mySYS.log.addlog("Unable to process uplink buffer: " & ex.ToString, clsLog2.Level.FATAL, _classname)
        End Try
    End Sub

    Public Sub doUplink(msg As DataLinkMessage)
        Try

            If IsNothing(msg) Then
                mySYS.log.addlog("Empty message, nothing to do!", clsLog2.Level.WARN, _classname)
                Exit Sub
            End If

            msg.direction = DataLinkMessage.messageDirection.UPLINK

            If Not mySYS.prosim.send2CDU(msg) Then
                mySYS.log.addlog("Unable to send message to CDU, sending back to queue.", clsLog2.Level.ERROR, _classname)
                ' A failed uplink is re-queued at the tail and not stored; it lands in the channel
                ' log only once send2CDU returns True.
                send2Buffer(bufferQueues.UPLINK, msg)
                Exit Sub
            End If

            ' msg.queue must be a key of PSUqueue; HOPPIE, IVAO and VATSIM exist only when enabled
            ' in config, otherwise this throws and is logged by the Catch below.
            Me.PSUqueue.Item(msg.queue).save(msg)
        Catch ex As Exception
            mySYS.log.addlog(String.Format("Unable to uplink {0} message ({1}): {2}", msg.type.ToString, msg, ex.ToString), clsLog2.Level.FATAL, _classname)
        End Try
    End Sub

    Public Sub processDownlinkBuffer()
        Try
            If BufferQueue.Item(DataLinkQueues.ATS).Count > 0 Then
                SyncLock BufferQueue.Item(DataLinkQueues.ATS)
                    doDownlink(BufferQueue.Item(DataLinkQueues.ATS).Dequeue())
                End SyncLock
            End If
        Catch ex As Exception
            mySYS.log.addlog("Unable to process downlink buffer: " & ex.ToString, clsLog2.Level.FATAL, _classname)
        End Try
    End Sub

    Public Sub doDownlink(msg As DataLinkMessage)
        Try
            If IsNothing(msg) Then
                mySYS.log.addlog("Empty message, nothing to do!", clsLog2.Level.WARN, _classname)
                Exit Sub
            End If

            ' Only DOWNLINK messages are sent and stored; any other direction is removed from the
            ' buffer without a log entry. A DATALINK destination matches no case, so it is stored
            ' without being sent to a network.
            If msg.direction = DataLinkMessage.messageDirection.DOWNLINK Then
                Select Case msg.destination
                    Case DataLinkMessage.messageNetwork.IVAO
                        mySYS.IVAO.IVAP.SendMessage2IVAP(msg.textContent)
                    Case DataLinkMessage.messageNetwork.VATSIM
                        mySYS.VATSIM.VATClient.SendMessage2VATClient(msg.textContent)
                    Case DataLinkMessage.messageNetwork.HOPPIE
                        ' Hoppie messages go out as telex to the message address.
                        mySYS.hoppie.hSendMessage("telex", msg.textContent, msg.address)
                End Select
                Me.PSUqueue.Item(msg.queue).save(msg)
            End If
        Catch ex As Exception
            mySYS.log.addlog(String.Format("Unable to downlink {0} message ({1}): {2}", msg.type.ToString, msg, ex.ToString), clsLog2.Level.FATAL, _classname)
        End Try
    End Sub

    Public Function listMessageQueues()
        Dim r As String
        Dim q As KeyValuePair(Of DataLinkQueues, MessageQueue)
        Try
            r = "<pre>"

            ' Counts are read without locking, so they are a snapshot that may already be stale.
            r = r & "Buffer (uplink / downlink): " & Me.bufferSize(bufferQueues.UPLINK) & "/" & Me.bufferSize(bufferQueues.DOWNLINK) & "<BR />"

            For Each q In Me.PSUqueue
                r = r & String.Format(" - {0}: {1} message(s)", q.Key.ToString, q.Value.queue.Rows.Count) & "<BR />"
                ' Rows are encoded in a copy so the stored text stays unchanged for printing while
                ' network-supplied text cannot inject markup into the page.
                r = r & clsHTMLHelper.hTable(htmlEncodedCopy(q.Value.queue))
                r = r & "<BR />"
            Next

            Return r
        Catch ex As Exception
            mySYS.log.addlog("listMessageQueues: " & ex.ToString, clsLog2.Level.FATAL, _classname)
            Return ex.ToString
        End Try
    End Function

    ''' <summary>
    ''' Returns an encoded copy; DBNull cells are left as they are.
    ''' </summary>
    Private Shared Function htmlEncodedCopy(source As DataTable) As DataTable
        Dim t As DataTable = source.Copy()
        For Each row As DataRow In t.Rows
            For i As Integer = 0 To t.Columns.Count - 1
                If Not IsDBNull(row(i)) Then row(i) = HttpUtility.HtmlEncode(row(i).ToString)
            Next
        Next
        Return t
    End Function

    ''' <summary>
    ''' Unknown buffer types report 0.
    ''' </summary>
    Public ReadOnly Property bufferSize(ByVal bufferType As bufferQueues) As Integer
        Get
            Select Case bufferType
                Case bufferQueues.DOWNLINK
                    Return BufferQueue.Item(DataLinkQueues.ATS).Count
                Case bufferQueues.UPLINK
                    Return BufferQueue.Item(DataLinkQueues.AOC).Count
            End Select
            Return 0
        End Get
    End Property

End Class
