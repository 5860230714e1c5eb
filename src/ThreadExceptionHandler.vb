Option Compare Text

Imports System.Threading

Public Class ThreadExceptionHandler
    Public Sub Application_ThreadException(ByVal sender As Object, ByVal e As ThreadExceptionEventArgs)
        Try

            Dim result As DialogResult = ShowThreadExceptionDialog(e.Exception)

            ' Only Abort exits. Retry and Ignore both return, and the application keeps
            ' running.
            If (result = DialogResult.Abort) Then
                Application.Exit()
            End If
        Catch
            ' If the dialog itself fails, a short message is shown. Exit then runs in every
            ' case because of Finally.
            Try
                MessageBox.Show("Fatal Error", "Fatal Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Finally
                Application.Exit()
            End Try
        End Try
    End Sub


    Private Function ShowThreadExceptionDialog(ByVal e As Exception) As DialogResult
        Dim errorMsg As String = "Unhandled Exception:" & vbCrLf & vbCrLf
        errorMsg = errorMsg & e.Message & vbCrLf & vbCrLf
        errorMsg = errorMsg & e.GetType().ToString() & vbCrLf & vbCrLf
        errorMsg = errorMsg & "Stack Trace:" & vbCrLf
        errorMsg = errorMsg & e.StackTrace

        Return MessageBox.Show(errorMsg, "Application Error", MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Stop)

    End Function
End Class
