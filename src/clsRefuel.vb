Option Compare Text

Public Class clsRefuel
    Private Shared moduleName As String = "REFUEL"

    Private _refuelRate As Integer = 400
    Private Sub tmrRefuel_tickEH()
    End Sub

    Private tmrRefuel_tickDL As New System.Threading.TimerCallback(AddressOf tmrRefuel_tickEH)
    Private tmrRefuel As System.Threading.Timer ' held here, so the collector does not stop it

    Public Sub New()
        tmrRefuel = New System.Threading.Timer(tmrRefuel_tickDL, Nothing, 0, 1000)
    End Sub
End Class
