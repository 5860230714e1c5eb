Option Compare Text
''' <summary>
''' Holds the config file path, version and build-date strings taken from the assembly and
''' executable, and the ACARS message templates.
''' </summary>
Public Class clsConfig
    Private Shared _module As String = "CONFIG"

    ''' <summary>
    ''' This is the executable's last write time, so copying or rebuilding the file changes every
    ''' date string below.
    ''' </summary>
    Public Shared fileCreatedDate As DateTime = System.IO.File.GetLastWriteTime(Application.ExecutablePath)

    Private configPath As String = Application.StartupPath & _
    "\config\config.xml"

    Public Shared loglevel As Object = "INFO"

    Public version As _AppVersion

    Public Structure _AppVersion
        Public Function smallVersion() As String
            Return GetType(clsConfig).Assembly.GetName().Version.Major & "." & _
            GetType(clsConfig).Assembly.GetName().Version.Minor & "." & _
            GetType(clsConfig).Assembly.GetName().Version.Build
        End Function

        ''' <summary>
        ''' Appends " Beta: " and the build date only when the revision number is non-zero. IIf
        ''' evaluates both branches, so longDate runs either way.
        ''' </summary>
        Public Function longVersion() As String
            Return GetType(clsConfig).Assembly.GetName().Version.Major & "." & _
             GetType(clsConfig).Assembly.GetName().Version.Minor & "." & _
             GetType(clsConfig).Assembly.GetName().Version.Build & _
             IIf(GetType(clsConfig).Assembly.GetName().Version.Revision = 0, "", _
                 " Beta: " & longDate)
        End Function

        ''' <summary>
        ''' Two-digit day, upper-cased abbreviated month name in the current culture, then a
        ''' four-digit year, with no separators. The output therefore varies with the Windows
        ''' locale.
        ''' </summary>
        Public Function smallDate() As String
            Return clsConfig.fileCreatedDate.Day.ToString("#00") & _
                MonthName(clsConfig.fileCreatedDate.Month, True).ToUpper & _
                clsConfig.fileCreatedDate.Year.ToString("#0000")
        End Function

        ''' <summary>
        ''' Same as smallDate, followed by " - HH:mm" in 24-hour form.
        ''' </summary>
        Public Function longDate() As String
            Return clsConfig.fileCreatedDate.Day.ToString("#00") & _
                MonthName(clsConfig.fileCreatedDate.Month, True).ToUpper & _
                clsConfig.fileCreatedDate.Year.ToString("#0000") & _
                " - " & _
                clsConfig.fileCreatedDate.Hour.ToString("#00") & _
                ":" & _
                clsConfig.fileCreatedDate.Minute.ToString("#00")
        End Function
    End Structure

    Sub New()
        version = New _AppVersion
    End Sub

    ''' <summary>
    ''' Only logs environment details and reports whether config.xml exists. A missing file is a
    ''' warning, not an error, and nothing is read here.
    ''' </summary>
    Sub initialize()

        Dim strVersion As String = String.Format("Version {0}", version.longVersion())
        Dim strOSVersion As String = String.Format("OS Version: {0}", Environment.OSVersion.ToString())
        ' Reports the bitness of the operating system, not of this process.
        Dim strOSArchitecture As String = String.Format("OS Architecture: {0} bits", If(Environment.Is64BitOperatingSystem, "64", "32"))
        ' Environment.Version is the CLR version, so every 4.x framework shows as 4.0.
        Dim strDotNetVersion As String = String.Format(".NET Version: {0}", Environment.Version.ToString())

        mySYS.log.addlog("Loading ProsimUtils " & strVersion, clsLog2.Level.INFO, "SYSTEM")
        mySYS.log.addlog(strOSVersion, clsLog2.Level.INFO, "SYSTEM")
        mySYS.log.addlog(strOSArchitecture, clsLog2.Level.INFO, "SYSTEM")
        mySYS.log.addlog(strDotNetVersion, clsLog2.Level.INFO, "SYSTEM")

        If System.IO.File.Exists(configPath) Then
            mySYS.log.addlog("Config file found!", clsLog2.Level.INFO, _module)
        Else
            mySYS.log.addlog("Config file not found!", clsLog2.Level.WARN, _module)
        End If


    End Sub

    Public Class mACARS

        Public dataComList As Object() = {"VHF", "HF", "SAT"}
        Public inactiveAdvisory As _inactiveAdvisory

        Public ACARSMessages As _acarsMessages
        Public customACARSMessages As _acarsMessages

        Public Sub New()
            inactiveAdvisory.init()

            ACARSMessages = New _acarsMessages
            customACARSMessages = New _acarsMessages

        End Sub

        ''' <summary>
        ''' Each entry is a two-element string array holding the message ID and its template, with
        ''' {NAME} placeholders filled elsewhere.
        ''' </summary>
        Public Structure _acarsMessages
            Public defaultMessages As ArrayList

            ''' <summary>
            ''' Rebuilds the list from scratch, discarding any text previously loaded from files.
            ''' There is no QG entry.
            ''' </summary>
            Public Sub setDefaultMessages()
                defaultMessages = New ArrayList

                defaultMessages.Add(New String() {"QA", "OUTRP {DEP}/{ARR} {TAILNUMBER} OUT/{OUT} FOB/{FOB}"})
                defaultMessages.Add(New String() {"QB", "OFFRP {DEP}/{ARR} {TAILNUMBER} OFF/{OFF}"})
                defaultMessages.Add(New String() {"QC", "ONRP {DEP}/{ARR} {TAILNUMBER} ON/{ON}"})
                defaultMessages.Add(New String() {"QD", "INRP {DEP}/{ARR} {TAILNUMBER} IN/{IN} FOB/{FOB}"})

                defaultMessages.Add(New String() {"QE", "OUTRP {DEP}/{ARR} {TAILNUMBER} OUT/{OUT} FOB/{FOB} ETA/{ETA}"})
                defaultMessages.Add(New String() {"QF", "OFFRP {DEP}/{ARR} {TAILNUMBER} OFF/{OFF} ETA/{ETA}"})

                defaultMessages.Add(New String() {"QH", "OUTRP {DEP}/{ARR} {TAILNUMBER} OUT/{OUT}"})

            End Sub

            Public Sub setDefault()

                mySYS.log.addlog("Setting default ACARS messages... ", clsLog2.Level.INFO, _module)

                setDefaultMessages()
            End Sub

            ''' <summary>
            ''' Starts from the defaults, then replaces each template whose file exists. A missing
            ''' file is first created from the default, so later edits to it take effect.
            ''' </summary>
            Public Sub setCustom()
                Try
                    Dim sMessage As String()

                    mySYS.log.addlog("Setting custom ACARS messages...", clsLog2.Level.INFO, _module)

                    setDefaultMessages()

                    For Each sMessage In defaultMessages
                        ' Returns True whenever no exception escapes, even if the file check or
                        ' creation failed. A failed ID keeps its default text.
                        If loadTemplate(sMessage(0)) Then
                            mySYS.log.addlog("Custom " & sMessage(0).ToUpper & " message set!", clsLog2.Level.DEBUG, _module)
                        End If
                    Next

                Catch ex As Exception
                    handleException(ex, _module, "_acarsMessages->setCustom")
                End Try
            End Sub

            ''' <summary>
            ''' Overwrites every template file with its default text. It stops at the first failure,
            ''' leaving the files already rewritten as defaults.
            ''' </summary>
            Public Function resetCustom() As Boolean

                Try

                    mySYS.log.addlog("Resetting custom ACARS messages...", clsLog2.Level.INFO, _module)

                    setDefaultMessages()

                    For Each sMessage As String() In defaultMessages

                        If createTemplateFile(sMessage(0)) Then

                            mySYS.log.addlog("Custom " & sMessage(0).ToUpper & " message reset!", clsLog2.Level.DEBUG, _module)
                        Else
                            Return False
                        End If
                    Next

                    Return True

                Catch ex As Exception
                    handleException(ex, _module, "_acarsMessages->resetCustom")
                    Return False
                End Try
            End Function

            Private Function loadTemplate(ByVal MessageID As String) As Boolean
                Try

                    mySYS.log.addlog("Loading " & MessageID & " template...", clsLog2.Level.DEBUG, _module)

                    If checkTemplateFile(MessageID) Then
                        loadTemplateFile(MessageID)
                    End If

                    Return True

                Catch ex As Exception
                    handleException(ex, _module, "_acarsMessages->createTemplateFile")
                    Return False
                End Try
            End Function

            Private Function checkTemplateFile(ByVal MessageID As String) As Boolean
                Try

                    mySYS.log.addlog("Checking for acars." & MessageID.ToLower & ".txt...", clsLog2.Level.DEBUG, _module)

                    Dim strPath As String = Application.StartupPath & _
                         "/templates/acars." & MessageID & ".txt"

                    If Not System.IO.File.Exists(strPath) Then
                        mySYS.log.addlog("acars." & MessageID.ToLower & ".txt not found!", clsLog2.Level.DEBUG, _module)

                        'main template file not found. Create new file
                        If Not createTemplateFile(MessageID) Then
                            Return False
                        End If
                    End If

                    Return True
                Catch ex As Exception
                    handleException(ex, _module, "_acarsMessages->checkTemplateFile")
                    Return False
                End Try
            End Function

            ''' <summary>
            ''' StreamWriter replaces any existing file, and the text is written without a trailing
            ''' newline. An ID not found in the list leaves an empty file. A missing templates
            ''' folder throws and returns False.
            ''' </summary>
            Private Function createTemplateFile(ByVal MessageID As String) As Boolean
                Try

                    mySYS.log.addlog("Creating file acars." & MessageID.ToLower & ".txt ...", clsLog2.Level.DEBUG, _module)

                    Dim strPath As String = Application.StartupPath & "\templates\" & "acars." & _
                               MessageID & ".txt"

                    Using w As New System.IO.StreamWriter(strPath)
                        For Each sMessage As String() In defaultMessages
                            If sMessage(0) = MessageID Then
                                w.Write(sMessage(1))
                            End If
                        Next
                        w.Close()
                    End Using

                    Return True

                Catch ex As Exception
                    handleException(ex, _module, "_acarsMessages->createTemplateFile")
                    Return False
                End Try
            End Function

            ''' <summary>
            ''' The whole file, including any trailing newline a text editor adds, becomes the
            ''' template. IDs match case-insensitively under Option Compare Text.
            ''' </summary>
            Private Function loadTemplateFile(ByVal MessageID As String) As Boolean
                Try

                    mySYS.log.addlog("Loading template file acars." & MessageID.ToLower & ".txt ...", clsLog2.Level.DEBUG, _module)

                    Dim strPath As String = Application.StartupPath & "\templates\" & "acars." & _
                               MessageID & ".txt"


                    Using r As New System.IO.StreamReader(strPath)

                        Dim strLine As String = r.ReadToEnd()


                        For Each sMessage As String() In defaultMessages
                            If sMessage(0) = MessageID Then

                                ' Arrays are reference types, so this assignment changes the entry
                                ' held in defaultMessages itself.
                                sMessage(1) = strLine

                            End If
                        Next

                        r.Close()
                    End Using

                    Return True
                Catch ex As Exception
                    handleException(ex, _module, "_acarsMessages->loadTemplateFile")
                    Return False
                End Try
            End Function

        End Structure

        ''' <summary>
        ''' Advisory text for each link named in dataComList.
        ''' </summary>
        Public Structure _inactiveAdvisory
            Public VHF As String
            Public HF As String
            Public SAT As String

            Public Sub init()
                VHF = "VHF IN PROG"
                HF = "HF IN PROG"
                SAT = "SATCOM IN PROG"
            End Sub
        End Structure


    End Class

End Class
