Imports System.Speech.Synthesis

''' <summary>
''' Text to speech for ATIS and the /audio route, through System.Speech.
''' </summary>
Public Module Voice

    Public Sub SpeakATIS(text As String, Optional gender As VoiceGender = VoiceGender.Male)
        presentText(text, gender)
    End Sub

    ''' <summary>
    ''' Speaks the text on a background task so the caller does not wait; NotSet keeps the
    ''' system's default voice, any other gender picks a voice of that gender.
    ''' </summary>
    Public Sub presentText(text As String, gender As VoiceGender)
        Task.Run(Sub()
                     Try
                         Using s As New SpeechSynthesizer
                             If gender <> VoiceGender.NotSet Then s.SelectVoiceByHints(gender)
                             s.Speak(text)
                         End Using
                     Catch ex As Exception
                         handleException(ex, "VOICE", "presentText")
                     End Try
                 End Sub)
    End Sub

End Module
