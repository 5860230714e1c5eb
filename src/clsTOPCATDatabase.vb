Option Compare Text

Public Class clsTOPCATDatabase
    Private myDBPath As String
    Public general As _general
    Private Const conMod As String = "TOPCAT.DATABASE"

    Public Sub New()
        myDBPath = Application.StartupPath & "\database\"
    End Sub

    ''' <summary>
    ''' Reads the database file at path and fills general from its [General] section (the
    ''' key=value lines up to the next section).
    ''' </summary>
    Public Sub New(path As String)
        myDBPath = path
        Try
            Dim m = System.Text.RegularExpressions.Regex.Match(System.IO.File.ReadAllText(path), "\[General\]([^\[]*)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            general = New _general(m.Groups(1).Value)
        Catch ex As Exception
            HandleException(ex, conMod, "NEW")
        End Try
    End Sub

    Public Structure _general
        Public status As Boolean
        Public Name As String
        Public Version As String
        Public Created As String
        Public LastChange As String
        Public Creator As String
        ''' <summary>
        ''' Each line of section is read as key=value. Option Compare Text makes the key match
        ''' ignore case, and lines with an unknown key or no "=" are skipped.
        ''' </summary>
        Public Sub New(ByVal section As Object)
            Try
                For Each line As String In section.split(vbLf)
                    Select Case If(line.Contains("="), line.Split("=")(0), "")
                        Case "Name"
                            ' Only the text between the first and a second "=" is kept, and only
                            ' tabs and line breaks are trimmed, not spaces.
                            Name = line.Split("=")(1).Trim(vbLf, vbCr, vbTab)
                        Case "Version"
                            Version = line.Split("=")(1).Trim(vbLf, vbCr, vbTab)
                        Case "Created"
                            Created = line.Split("=")(1).Trim(vbLf, vbCr, vbTab)
                        Case "LastChange"
                            LastChange = line.Split("=")(1).Trim(vbLf, vbCr, vbTab)
                        Case "Creator"
                            Creator = line.Split("=")(1).Trim(vbLf, vbCr, vbTab)
                    End Select
                Next

                ' This is reached only after every line was read, so any exception leaves status
                ' False.
                status = True
            Catch ex As Exception
                HandleException(ex, conMod, "GENERAL:NEW")
                status = False
            End Try
        End Sub
    End Structure
End Class
