Namespace My.Resources
    Friend Module Resources
        'DEFAULT SATCOM DIRECTORY, WRITTEN TO config/satcomDirectory.xml WHEN THAT FILE IS MISSING
        Friend Const satcomDirectory As String = "<directory/>"
    End Module
End Namespace
