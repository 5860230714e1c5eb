Option Compare Text

<CLSCompliant(True)> Public Class clsDebugger

    Public Sub WriteToErrorLog(ByVal msg As String, ByVal stkTrace As String, ByVal title As String)
        ' Does path exist?
        If Not System.IO.Directory.Exists(Application.StartupPath + "\error\") Then
            System.IO.Directory.CreateDirectory(Application.StartupPath + "\error\")
        End If

        '------------------------
        'get the date
        '------------------------
        Dim FILENAME As String = ""
        ' Year, month and day are each padded to at least two digits. All entries from one day
        ' go to the same file.
        FILENAME &= String.Concat(Now.Year.ToString("#00"), Now.Month.ToString("#00"), Now.Day.ToString("#00"))

        ' Make file if it doesn't exists
        Dim file As New System.IO.FileStream(Application.StartupPath + "\error\" + FILENAME + ".debug.txt", System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.ReadWrite)
        Dim sw As New System.IO.StreamWriter(file)

        sw.Close()
        file.Close()


        ' Open the file for appending
        Dim fileExisting As New System.IO.FileStream(Application.StartupPath + "\error\" + FILENAME + ".debug.txt", System.IO.FileMode.Append, System.IO.FileAccess.Write)
        Dim swExisting As New System.IO.StreamWriter(fileExisting)

        swExisting.Write("Module: " + title + vbCrLf)

        ' Write to the file.
        swExisting.Write("Message: " + msg + vbCrLf)
        swExisting.Write("StackTrace: " + stkTrace + vbCrLf)
        swExisting.Write("Date/Time: " + System.DateTime.Now.ToString + vbCrLf)
        swExisting.Write("===========================================================================================" + vbCrLf)

        ' close file.
        swExisting.Close()
        fileExisting.Close()

    End Sub





End Class
