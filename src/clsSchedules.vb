Option Compare Text

Public Class clsSchedules
    ''' <summary>
    ''' Used both as the module name in log text and as the log source tag.
    ''' </summary>
    Private label As String = "SCHEDULES"
    Public _schedules As DataTable
    ''' <summary>
    ''' Returns the same DataTable as the public _schedules field, so a change made through either
    ''' one is seen through both.
    ''' </summary>
    Public ReadOnly Property schedules As DataTable
        Get
            Return Me._schedules
        End Get
    End Property

    Private cols() As String = New String() {"FLIGHTNR", "ORIGIN", "STA", "STD"}

    Public info As _INFO

    Public Sub New()
        ' Starts as FAIL, so status becomes OK only when loadSchedules returns True.
        info.status = mdlUtils.STATUS.FAIL

        mySYS.log.addlog(String.Format("Initializing {0} Module", Me.label), clsLog2.Level.INFO, Me.label)

        Me._schedules = New DataTable
        If Me.loadSchedules Then Me.info.status = mdlUtils.STATUS.OK

    End Sub

#Region "Public Methods"
    ''' <summary>
    ''' Each public method reports success as a Boolean. An exception is logged at FATAL with this
    ''' module's tag and returned as False rather than thrown.
    ''' </summary>
    Public Function insertSchedule() As Boolean
        Try
            Return True
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, Me.label)
            Return False
        End Try
    End Function

    Public Function updateSchedule() As Boolean
        Try
            Return True
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, Me.label)
            Return False
        End Try
    End Function

    Public Function deleteSchedule() As Boolean
        Try
            Return True
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, Me.label)
            Return False
        End Try
    End Function
#End Region

#Region "Private methods"
    ''' <summary>
    ''' Same contract as the public methods: True on success, False after logging an exception.
    ''' </summary>
    Private Function loadSchedules() As Boolean
        Try
            mySYS.log.addlog("Loading schedules file...", clsLog2.Level.DEBUG, Me.label)
            Return True
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, Me.label)
            Return False
        End Try
    End Function

    Private Function saveSchedules() As Boolean
        Try
            mySYS.log.addlog("Saving schedules file...", clsLog2.Level.DEBUG, Me.label)
            Return True
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, Me.label)
            Return False
        End Try
    End Function

#End Region

#Region "Structures"
    ''' <summary>
    ''' Only a load status: OK after a successful load, otherwise FAIL.
    ''' </summary>
    Public Structure _INFO
        Dim status As mdlUtils.STATUS
    End Structure
#End Region

End Class
