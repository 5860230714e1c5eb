' Stand-in for System.Speech (Windows' .NET speech library, System.Speech.Synthesis), which Mono lacks.
' Only what src/Voice.vb calls: SpeechSynthesizer.SelectVoiceByHints and Speak. Each spoken text is
' appended to speech/speech.log beside the program; when espeak-ng is on the PATH it is also spoken
' into speech/<ticks>.wav.
Imports System.Diagnostics
Imports System.IO

Namespace System.Speech.Synthesis
    Public Enum VoiceGender
        NotSet = 0
        Male = 1
        Female = 2
        Neutral = 3
    End Enum

    Public Class SpeechSynthesizer
        Implements IDisposable

        Private gender As VoiceGender = VoiceGender.NotSet

        Public Sub SelectVoiceByHints(gender As VoiceGender)
            Me.gender = gender
        End Sub

        Public Sub Speak(textToSpeak As String)
            Dim dir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "speech")
            Directory.CreateDirectory(dir)
            SyncLock GetType(SpeechSynthesizer)
                File.AppendAllText(Path.Combine(dir, "speech.log"), String.Format("{0:u} {1}: {2}{3}", DateTime.Now, gender, textToSpeak, Environment.NewLine))
            End SyncLock
            Try
                Dim voice As String = If(gender = VoiceGender.Female, "en+f3", If(gender = VoiceGender.Male, "en+m3", "en"))
                Dim psi As New ProcessStartInfo("espeak-ng", String.Format("--stdin -v {0} -w ""{1}""", voice, Path.Combine(dir, DateTime.Now.Ticks & ".wav"))) With {.UseShellExecute = False, .RedirectStandardInput = True}
                Using p As Process = Process.Start(psi)
                    p.StandardInput.Write(textToSpeak)
                    p.StandardInput.Close()
                    p.WaitForExit()
                End Using
            Catch ex As Global.System.ComponentModel.Win32Exception
                ' espeak-ng is not installed: the log line is the only trace.
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
