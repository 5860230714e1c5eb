Module ProSimHost
    Sub Start()
    End Sub
    Function command(name As String, arg As String) As String
        Return ""
    End Function
End Module
