Option Compare Text

Partial Public Class clsACARS
    Private _OOOI_Updater As New clsOOOIUpdaterService    'SENSORS + OOOI UPDATER SERVICE THREAD

    Partial Public Class clsACARSMSG
        'BUILDS THE LABEL'S MESSAGE FROM ITS TEMPLATE AND QUEUES IT FOR THE COMPANY SERVER,
        'AND FOR THE CUSTOM SERVER (CUSTOM TEMPLATE) WHEN ACARS.SendToCustomServer IS ON
        Public Sub New(ByVal label As String)
            Try
                Me.label = label
                If Not validLabel(label) Then
                    log.addlog("INVALID ACARS LABEL: " & label, clsLog2.Level.WARN, _module)
                    Exit Sub
                End If
                msg = New _ACARSMSG(label)
                content = replaceContent(template(config.ACARS.ACARSMessages.defaultMessages))
                msg.content = content
                address = replaceAddress(config.ACARS.serverAdress, msg)
                If config.ACARS.send2server Then sendMsg(address)

                If config.hp("ACARS.SendToCustomServer") Then
                    customMsg = New _ACARSMSG(label)
                    customContent = replaceContent(template(config.ACARS.customACARSMessages.defaultMessages))
                    customMsg.content = customContent
                    customAddress = replaceAddress(config.hp("ACARS.CustomServerAddress"), customMsg)
                    sendMsg(customAddress)
                End If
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

    'REFRESHES THE SENSORS FROM PROSIM AND STEPS THE OOOI STATE MACHINE
    Private Class clsOOOIUpdaterService
        Inherits ProSimUtilsCore.ProSimUtilsService

        Public Sub New()
            load("ACARS.OOOI", 5)
            start()
        End Sub

        Public Overrides Sub ServiceTask()
            Try
                If mySYS.prosim.Info.status = mdlUtils.STATUS.OK Then
                    mySYS.ACARS.sensors.updateSensors()
                    ' No OOOI step on a failed poll: unread sensors would look like an OUT.
                    If mySYS.ACARS.sensors.getSensors <> "E" Then mySYS.ACARS.OOOI.updateOOOI()
                End If
            Catch ex As Exception
                handleException(ex, _module, "OOOI updater")
            End Try
        End Sub
    End Class
End Class
