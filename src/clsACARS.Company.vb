Option Compare Text

Partial Public Class clsACARS
    Private _OOOI_Updater As New clsOOOIUpdaterService    'SENSORS + OOOI UPDATER SERVICE THREAD

    Partial Public Class clsACARSMSG
        'BUILDS THE LABEL'S MESSAGE FROM ITS TEMPLATE AND QUEUES IT: FOR THE CUSTOM SERVER (CUSTOM TEMPLATE) WHEN
        'ACARS.SendToCustomServer IS ON, ELSE FOR THE COMPANY SERVER (serverAdress) WHEN send2server IS ON
        Public Sub New(ByVal label As String)
            Try
                Me.label = label
                If Not validLabel(label) Then
                    log.addlog("INVALID ACARS LABEL: " & label, clsLog2.Level.WARN, _module)
                    Exit Sub
                End If
                Dim custom As Boolean = config.getConfig("ACARS.SendToCustomServer")
                ' The custom templates are read at start when the setting is on; turned on later, they are read now.
                If custom AndAlso config.ACARS.customACARSMessages.defaultMessages Is Nothing Then config.ACARS.customACARSMessages.setCustom()
                msg = New _ACARSMSG(label)
                content = replaceContent(template(If(custom, config.ACARS.customACARSMessages, config.ACARS.ACARSMessages).defaultMessages))
                msg.content = content
                address = replaceAddress(If(custom, config.getConfig("ACARS.CustomServerAddress"), config.ACARS.serverAdress), msg)
                If custom Or config.ACARS.send2server Then sendMsg(address)
            Catch ex As Exception
                handleException(ex, _module, "ACARSMSG:new (" & label & ")")
            End Try
        End Sub

        'TEMPLATE OF THIS LABEL IN A LIST OF {LABEL, TEMPLATE} PAIRS
        Private Function template(ByVal messages As ArrayList) As String
            For Each m As String() In messages
                If m(0) = label Then Return m(1)
            Next
            Return ""
        End Function
    End Class

    'REFRESHES THE SENSORS FROM PROSIM AND STEPS THE OOOI STATE MACHINE; KEEPS THE FLIGHT LOG FROM OUT TO IN
    Private Class clsOOOIUpdaterService
        Inherits ProSimUtilsCore.ProSimUtilsService
        Private flightLog As New clsFlightLogger
        Private lastSensors, lastRoute As String

        Public Sub New()
            load("ACARS.OOOI", 5)
            start()
        End Sub

        Public Overrides Sub ServiceTask()
            Try
                If mySYS.prosim.Info.status = mdlUtils.STATUS.OK Then
                    mySYS.ACARS.sensors.updateSensors()
                    Dim s As String = mySYS.ACARS.sensors.getSensors, route As String = mySYS.FMS.leg.Route
                    ' No OOOI step on a failed poll: unread sensors would look like an OUT.
                    If s = "E" Then Exit Sub
                    With mySYS.ACARS.OOOI
                        Dim was As Integer = .current
                        .updateOOOI()
                        Dim changed As Boolean = .current <> was, open As Boolean = .current <> clsOOOI.OOOI._IN
                        If changed And .current = clsOOOI.OOOI._OUT Then
                            flightLog.createFlight()
                            lastSensors = Nothing
                            lastRoute = Nothing
                        End If
                        If open And s <> lastSensors Then flightLog.logEvent(1, s)
                        If open And route <> lastRoute Then flightLog.logEvent(2, route)
                        lastSensors = s
                        lastRoute = route
                        If changed Then flightLog.logEvent(0, .getOOOI)
                        If changed And Not open Then flightLog.closeFlight()
                    End With
                End If
            Catch ex As Exception
                handleException(ex, _module, "OOOI updater")
            End Try
        End Sub
    End Class
End Class
