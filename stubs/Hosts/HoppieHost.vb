Module HoppieHost
    Sub Start(programFolder As String)
    End Sub
    Function command(name As String, arg As String) As String
        Return ""
    End Function
End Module
