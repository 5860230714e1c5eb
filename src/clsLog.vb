Option Compare Text
Imports System.IO

''' <summary>
''' Log instance class.
''' </summary>
''' <remarks></remarks>
Public Class clsLog

	Public Enum Level
		DEBUG = -2
		VERB = -1
		INFO = 0
		WARN = 1
		ERR = 2
		FATAL = 3
	End Enum

	Public LogLevelList() As String = {"DEBUG", "VERB", "INFO", "WARN", "ERROR", "FATAL"}
	Private _module As String = "LOG"
	Public lineNumber As Integer = 1
	''' <summary>
	''' Each thread keeps its own log text, so ShowLog, ShowErrors and saveLog see only lines added
	''' on the calling thread. lineNumber is shared across threads, so numbers in one thread's text
	''' can skip.
	''' </summary>
	<ThreadStatic> Private strLog As String


	Sub New()

	End Sub


	''' <summary>
	''' Adds info to the log, and dumps debug info if expected
	''' </summary>
	''' <param name="message">The message to be added to the log</param>
	''' <param name="Level">DEBUG, VERB, INFO, WARN, ERR or FATAL</param>
	''' <param name="_module"></param>
	''' <remarks></remarks>
	Public Sub addLog(message As String, Level As clsLog.Level, Optional _module As String = "UNDEFINED")

		Try
			Dim LogLevelStr As String
			' Every level is at least -2, so nothing is filtered here. Raise this value to drop
			' the lower levels.
			Dim minLoglevel As Integer = -99

			Select Case Level
				Case clsLog.Level.DEBUG
					LogLevelStr = "DEBUG"
				Case clsLog.Level.VERB
					LogLevelStr = "VERB"
				Case clsLog.Level.INFO
					LogLevelStr = "INFO"
				Case clsLog.Level.WARN
					LogLevelStr = "WARN"
				Case clsLog.Level.ERR
					LogLevelStr = "ERROR"
				Case clsLog.Level.FATAL
					LogLevelStr = "FATAL"
				Case Else
					LogLevelStr = "UNDEFINED"

			End Select


			' Example line: "7 - <timestamp> | 12 | JSON | ERROR | message". ShowErrors matches
			' the "| ERROR |" and "| FATAL |" separators, so keep this layout.
			Dim scratchStr = lineNumber & " - " & mySYS.getTimeStamp() & " | " & Threading.Thread.CurrentThread.ManagedThreadId & " | " & _module & " | " & LogLevelStr & " | " & message & vbCrLf

			If Level >= minLoglevel Then
				strLog &= scratchStr
				lineNumber += 1
			End If

		Catch ex As Exception
			Dim ex_str As String = ex.ToString()
			Dim excep As String = mySYS.getTimeStamp() & ex_str
			strLog &= excep & vbLf
			dumpException(ex_str)
			mySYS.debug.WriteToErrorLog(ex.Message, ex.ToString(), "titulo")
		End Try

	End Sub

	Public Function ShowLog()
		Return strLog
	End Function

	Public Function ShowErrors()
		Dim out As String = ""
		' Splitting on CR leaves the LF at the start of every later line.
		For Each l In If(strLog, "").Split(vbCr)
			If l.Contains("| FATAL |") Or l.Contains("| ERROR |") Then
				out &= l & vbNewLine
			End If
		Next
		Return out
	End Function

	Public Function saveLog() As Boolean
		Try
			If Not Directory.Exists(Application.StartupPath & "\log\") Then
				Directory.CreateDirectory(Application.StartupPath & "\log\")
			End If

			' The name has the form yyyyMMdd-HHmmss.log.txt. A second save within the same second
			' appends to the same file.
			Dim fn As String = Now.Year.ToString & Now.Month.ToString("#00") & Now.Day.ToString("#00") & "-" & Now.Hour.ToString("#00") & Now.Minute.ToString("#00") & Now.Second.ToString("#00") & ".log.txt"
			' Opening with OpenOrCreate makes sure the file exists before it is reopened for
			' append below.
			Dim fs As New FileStream(Application.StartupPath & "\log\" & fn, FileMode.OpenOrCreate, FileAccess.ReadWrite)
			Dim w As New StreamWriter(fs)
			w.Close()
			fs.Close()

			Dim fs1 As New FileStream(Application.StartupPath & "\log\" & fn, FileMode.Append, FileAccess.Write)
			Dim w1 As New StreamWriter(fs1)

			mySYS.log.addlog("Saving Log...bye!", clsLog2.Level.INFO, "SYSTEM")

			w1.Write(strLog)
			w1.Close()
			Return True
		Catch ex As Exception
			' Returns True even here; the user learns of the failure only from this message box.
			MsgBox("Unable to save log to file", MsgBoxStyle.Information)
			Return True
		End Try
	End Function

	Sub DeleteLogFiles(deleteLog As Boolean, deleteDebug As Boolean)

		' A category that was not asked for counts as already purged.
		Dim DeleteLogOK As Boolean = Not deleteLog, DeleteDebugOK As Boolean = Not deleteDebug
		Dim ans As MsgBoxResult
		Dim mystr As String = ""
		mystr &= "This will delete all "
		mystr &= If(deleteLog, "Log files", "")
		mystr &= If(deleteDebug And deleteLog, " and ", "")
		mystr &= If(deleteDebug, "Debug files", "")
		mystr &= "."
		ans = MsgBox(mystr & vbCrLf & "Are you sure you want to continue?", MsgBoxStyle.Critical Or MsgBoxStyle.OkCancel Or MsgBoxStyle.Question)

		' Cancel or closing the box leaves all files in place.
		If ans <> MsgBoxResult.Ok Then Exit Sub

		If deleteLog AndAlso purgeLogFiles() Then DeleteLogOK = True
		If deleteDebug AndAlso purgeDebugFiles() Then DeleteDebugOK = True

		If DeleteLogOK And DeleteDebugOK Then
			MsgBox("Files purged", MsgBoxStyle.Information)
		Else
			MsgBox("Not all files purged. Check Log file", MsgBoxStyle.Information)
		End If

	End Sub
	Private Function purgeLogFiles() As Boolean
		Dim _path As String = Application.StartupPath & "\log\"
		Try
			' A missing folder counts as success; only an exception returns False.
			If Directory.Exists(_path) Then
				mySYS.log.addlog("Log directory found. Deleting files...", clsLog2.Level.DEBUG, _module)
				deleteAllFiles(_path)
				Return True
			Else
				mySYS.log.addlog("Log directory not found. Nothing to do.", clsLog2.Level.DEBUG, _module)
				Return True
			End If
		Catch ex As Exception
			handleException(ex, _module, "purgeLogFiles: Could not delete log files")
			Return False
		End Try

	End Function

	Private Function purgeDebugFiles() As Boolean
		Dim _path As String = Application.StartupPath & "\error\"
		Try
			If Directory.Exists(_path) Then
				mySYS.log.addlog("Error directory found. Deleting files...", clsLog2.Level.DEBUG, _module)
				deleteAllFiles(_path)
				Return True
			Else
				mySYS.log.addlog("Error directory not found. Nothing to do.", clsLog2.Level.DEBUG, _module)
				Return True
			End If
		Catch ex As Exception
			handleException(ex, _module, "PurgeDebugFiles: Could not delete debug files")
			Return False
		End Try

	End Function

End Class
