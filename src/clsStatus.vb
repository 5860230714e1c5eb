''' <summary>
''' Application status messages (mySYS.status): the modules set and unset message ids, the main window and
''' the status page show the active ones with their texts.
''' </summary>
Public Class clsStatus

    ''' <summary>
    ''' Holds the ids of the messages that are active now, while applicationMessages gives the texts
    ''' for each id.
    ''' </summary>
    Public messages As New _messages
    ''' <summary>
    ''' Texts keyed by message id; the type is ERROR or FATAL in the entries here, and an id that is
    ''' set but missing from this table has no text to show.
    ''' </summary>
    Public applicationMessages As New Dictionary(Of Integer, applicationMessage) From {
        {350, New applicationMessage("ERROR", "IVAP NOT RUNNING", "The IVAO pilot client (IVAP) window was not found.", "Start IVAP.")},
        {351, New applicationMessage("ERROR", "IVAO STATUS.TXT ERROR", "The IVAO status file could not be downloaded or read.", "Check IVAO.StatusAddress and the connection.")},
        {352, New applicationMessage("ERROR", "IVAO WHAZZUP ERROR", "The IVAO online data (whazzup) could not be downloaded.", "Check the connection; it is retried on the next cycle.")},
        {781, New applicationMessage("ERROR", "PFPX SCHEDULES NOT FOUND", "schedules.txt was not found in PFPX.DataFolder.", "Set PFPX.DataFolder to the PFPX data folder.")},
        {782, New applicationMessage("ERROR", "PFPX SCHEDULES ERROR", "schedules.txt could not be read.", "Check the file; it is read again when it changes.")},
        {9199, New applicationMessage("FATAL", "DATABASE ERROR", "A database table could not be loaded.", "See the log; check the database folder.")}}

    ''' <summary>
    ''' One message text: type is the severity, message the short title, description what went wrong
    ''' and clear the step that makes the condition go away.
    ''' </summary>
    Public Class applicationMessage
        Public type, message, description, clear As String
        Public Sub New(type As String, message As String, description As String, clear As String)
            Me.type = type
            Me.message = message
            Me.description = description
            Me.clear = clear
        End Sub
    End Class

    ''' <summary>
    ''' The ids of the active messages.
    ''' </summary>
    Public Class _messages
        Public items As New List(Of Integer)
        ''' <summary>
        ''' Adding an id that is already active changes nothing, so each id appears in the list at
        ''' most once.
        ''' </summary>
        Public Sub [set](id As Integer)
            ' Locks on the list itself, so set and unset calls from different threads do not
            ' interleave.
            SyncLock items
                If Not items.Contains(id) Then items.Add(id)
            End SyncLock
        End Sub
        ''' <summary>
        ''' Removing an id that is not active does nothing.
        ''' </summary>
        Public Sub unset(id As Integer)
            SyncLock items
                items.Remove(id)
            End SyncLock
        End Sub
    End Class

End Class
