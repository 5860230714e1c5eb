Namespace My.Resources
    Friend Module Resources
        'DEFAULT SATCOM DIRECTORY, WRITTEN TO config/satcomDirectory.xml WHEN THAT FILE IS MISSING
        Friend Const satcomDirectory As String = "<directory>" & vbCrLf &
            "  <!-- <x service=""SKYPE"" alias=""OPS"" skype=""skype.name""/> -->" & vbCrLf &
            "</directory>" & vbCrLf
    End Module
End Namespace
