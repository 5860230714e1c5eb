Option Compare Text
Imports System.IO
Imports System.Xml
Imports Ionic.Zip

''' <summary>
''' Reinstalls the datalink files under ProSim737.Folder\ACARS, taking a zip backup of the current
''' XML files first.
''' </summary>
Module mdlInstallACARS


    Private installModule As String = "INSTALL"

    ''' <summary>
    ''' InstallACARSFiles
    ''' 1. Backup files
    ''' 2. delete old files
    ''' 3. Copy new files
    ''' 4. Update saved settings (ACARS Profile)
    ''' </summary>
    Sub InstallACARSFiles()
        Dim function_backupDone As Boolean = False
        Dim function_installationOK As Boolean = False
        'Ask if user wants to continue
        Try
            Dim str_message As String
            str_message = "This step will:" & ControlChars.CrLf
            str_message &= "Backup your current ACARS files" & ControlChars.CrLf
            str_message &= "Install a fresh set of ACARS files" & ControlChars.CrLf
            str_message &= "Rebuild ProSimUtils ACARS Profile" & ControlChars.CrLf
            str_message &= "Do you want to continue?"

            ' Any answer other than Yes leaves before a single file is backed up or touched.
            If MsgBox(str_message, MsgBoxStyle.Question + MsgBoxStyle.YesNo, "REBUILD") <> MsgBoxResult.Yes Then Exit Sub

            'Backup files
            If backupACARS() <> True Then
                ' Nothing has been deleted yet, so stopping here leaves the ACARS folder as it
                ' was.
                MsgBox("Backup not successful!" & ControlChars.CrLf & "Canceling...", MsgBoxStyle.OkOnly, installModule)
                Exit Sub
            End If

            mySYS.log.addlog("Starting ACARS files installation...", clsLog2.Level.INFO, installModule)

            'Delete current files in ACARS folder
            deleteACARSFile("ivap.xml")
            ' Only these two files are deleted up front. Any other file with the same name as a
            ' source file is overwritten by the copy instead.
            deleteACARSFile("myCustom.xml")

            'Copy files installation
            If CopyACARSFiles() <> True Then
                ' A failed copy does not stop the profile rebuild below; it only suppresses the
                ' success message.
                MsgBox("Error extracting files." & ControlChars.CrLf & "Check Log", MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, installModule)
            Else
                function_installationOK = True
            End If
            ' The backup already succeeded by this point, so the completion message depends only
            ' on function_installationOK.
            function_backupDone = True

            'Rebuild ACARS ProSimUtils profile
            If Not buildACARSProfile() Then function_installationOK = False

            If function_installationOK And function_backupDone = True Then
                Dim message_backupOK As String
                message_backupOK = "ACARS Files installation and configuration completed!"
                ' The restart hint is added only when ProSim reports STATUS_STARTED.
                If mySYS.prosim.Info.status = ProSimUtils.mdlDeclarations.PROSIM_STATUS.STATUS_STARTED Then
                    message_backupOK = message_backupOK & ControlChars.CrLf & "Restart ProSim to make changes effective."
                End If
                MsgBox(message_backupOK, MsgBoxStyle.OkOnly + MsgBoxStyle.Information, installModule)
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            mySYS.log.addlog("InstallACARSFiles" & ControlChars.CrLf & ex.ToString, clsLog2.Level.FATAL, installModule)
        End Try
    End Sub
    ''' <summary>
    ''' Failures are logged through handleException and swallowed, so a file that cannot be deleted
    ''' never stops the install.
    ''' </summary>
    Sub deleteACARSFile(ByVal filename As String)
        'Delete old Files.
        Try
            ' The parameter now holds the full path, so the catch message shows the full path too.
            filename = mySYS.config.getConfig("ProSim737.Folder") & "\ACARS\" & filename
            If (IO.File.Exists(filename)) Then
                mySYS.log.addlog(filename.ToUpper & " found, deleting it...", clsLog2.Level.DEBUG, installModule)
                IO.File.Delete(filename)
                mySYS.log.addlog(filename.ToUpper & " deleted!", clsLog2.Level.DEBUG, installModule)
            Else
                mySYS.log.addlog(filename.ToUpper & " not found, no action needed.", clsLog2.Level.DEBUG, installModule)
            End If
        Catch ex As Exception
            handleException(ex, installModule, "Unable to delete ACARS file( " & filename.ToUpper & " )!")
        End Try
    End Sub
    ''' <summary>
    ''' Returns False if the ACARS folder is missing or the zip cannot be written. Only top-level
    ''' *.xml files go into the backup.
    ''' </summary>
    Function backupACARS() As Boolean
        Dim backupFilename As String = ""
        Try
            mySYS.log.addlog("Starting ACARS files backup...", clsLog2.Level.INFO, installModule)
            Dim acarsFolder As String = mySYS.config.getConfig("ProSim737.Folder") & "\ACARS"
            If IO.Directory.Exists(acarsFolder) <> True Then
                Dim strLoc = String.Format("Directory <{0}> not found.", acarsFolder)
                mySYS.log.addlog(strLoc, clsLog2.Level.FATAL, installModule)
                MsgBox(strLoc, MsgBoxStyle.Critical, "ERROR")
                Return False
            End If

            Dim diACARS As New IO.DirectoryInfo(acarsFolder)
            Dim arrFiles As IO.FileInfo() = diACARS.GetFiles("*.xml")
            mySYS.log.addlog("Looking for XML ACARS files in " & acarsFolder, clsLog2.Level.DEBUG, installModule)
            If IO.Directory.Exists(acarsFolder & "\backup\") <> True Then IO.Directory.CreateDirectory(acarsFolder & "\backup\")

            ' Name pattern is <smallVersion>-yyyyMMdd-HHmmss.zip in local time, with each field
            ' padded to two digits ("#00"), so names are distinct only to the second.
            backupFilename = acarsFolder & "\backup\" & mySYS.config.version.smallVersion() _
                & "-" _
                & Now.Year.ToString _
                & Now.Month.ToString("#00") _
                & Now.Day.ToString("#00") _
                & "-" _
                & Now.Hour.ToString("#00") _
                & Now.Minute.ToString("#00") _
                & Now.Second.ToString("#00") _
                & ".zip"

            Using zipPackage As ZipFile = New ZipFile
                For Each myFile As IO.FileInfo In arrFiles
                    mySYS.log.addlog("Adding " & myFile.ToString, clsLog2.Level.DEBUG, installModule)
                    ' Passing "\" as the archive directory puts every file at the root of the zip.
                    zipPackage.AddFile(myFile.FullName, "\")
                Next
                'Save Backup
                zipPackage.Save(backupFilename)
            End Using
            mySYS.log.addlog("Backup completed (" & backupFilename & ")!", clsLog2.Level.INFO, installModule)
            Return True
        Catch ex As Exception
            handleException(ex, installModule, "backupACARS: Could not create backup file (" & backupFilename & ").")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Copies every top-level file from the application's ACARS folder over same-named files in the
    ''' ProSim folder. An exception mid-loop leaves the earlier files copied and returns False.
    ''' </summary>
    Function CopyACARSFiles() As Boolean
        ''Copy Files from local ACARS folder
        Dim DestFolder As String = mySYS.config.getConfig("ProSim737.Folder") & "\" & "ACARS"
        Dim SrcFolder As String = Application.StartupPath & "\ACARS"
        Try
            If IO.Directory.Exists(SrcFolder) = False Then
                mySYS.log.addlog("ACARS source folder not found: " & SrcFolder, clsLog2.Level.ERROR, installModule)
                Return False
            End If

            If IO.Directory.Exists(DestFolder) = False Then
                mySYS.log.addlog("ACARS destination folder not found: " & DestFolder, clsLog2.Level.ERROR, installModule)
                Return False
            End If

            mySYS.log.addlog("Copying new files to: " & DestFolder, clsLog2.Level.INFO, installModule)
            For Each file As String In IO.Directory.GetFiles(SrcFolder)
                IO.File.Copy(file, (DestFolder & "\" & IO.Path.GetFileName(file)), True)
                ' Logged after the copy, so an entry appears only for a file that was copied.
                mySYS.log.addlog("Copying file: " & file, clsLog2.Level.DEBUG, installModule)
            Next
            mySYS.log.addlog("Files copied!", clsLog2.Level.INFO, installModule)
            Return True
        Catch ex As Exception
            handleException(ex, installModule, "CopyACARSFiles: Could not copy files")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same target as CopyACARSFiles, but the source is ACARS.zip. Entries keep their archive paths
    ''' under DestFolder and replace existing files silently.
    ''' </summary>
    Function ExtractACARSFiles() As Boolean
        ''Extract Files from local ACARS.zip file
        Dim ZipSource As String = ""
        Dim DestFolder As String = ""
        ZipSource = Application.StartupPath & "\" & "ACARS.zip"
        DestFolder = mySYS.config.getConfig("ProSim737.Folder") & "\" & "ACARS"
        Try
            If IO.File.Exists(ZipSource) = False Then
                mySYS.log.addlog("ACARS.zip not found: " & ZipSource, clsLog2.Level.ERROR, installModule)
                Return False
            End If

            mySYS.log.addlog("Extracting new files to: " & DestFolder, clsLog2.Level.INFO, installModule)
            Using zipPackage As ZipFile = ZipFile.Read(ZipSource)
                For Each e As ZipEntry In zipPackage
                    e.Extract(DestFolder, ExtractExistingFileAction.OverwriteSilently)
                    mySYS.log.addlog("Extracting file: " & e.FileName, clsLog2.Level.DEBUG, installModule)
                Next
            End Using
            mySYS.log.addlog("Files extracted!", clsLog2.Level.INFO, installModule)
            Return True
        Catch ex As Exception
            handleException(ex, installModule, "InstallACARSFiles: Could not copy files")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites ProSimUtils.xml from scratch, then edits the subsystem attribute of the menu entry
    ''' in menu.xml.
    ''' </summary>
    Function buildACARSProfile() As Boolean
        Dim filename_ACARS_profile
        Dim filename_ACARS_menu

        Dim xml_include As XmlNode
        Dim arrAcarsSystems As ArrayList

        Try
            filename_ACARS_profile = mySYS.config.getConfig("ProSim737.Folder") & "/ACARS/ProSimUtils.xml"
            filename_ACARS_menu = mySYS.config.getConfig("ProSim737.Folder") & "/ACARS/menu.xml"

            ' Include order follows the order added here: nine fixed systems, then the optional
            ' ones whose config flags are set.
            arrAcarsSystems = New ArrayList
            'Add Systems to the list
            arrAcarsSystems.Add("menu")
            arrAcarsSystems.Add("technical")
            arrAcarsSystems.Add("service")
            arrAcarsSystems.Add("aoc")
            arrAcarsSystems.Add("ats")
            arrAcarsSystems.Add("messaging")
            arrAcarsSystems.Add("topcat")
            arrAcarsSystems.Add("pfpx")
            arrAcarsSystems.Add("dfdmu")
            If mySYS.config.getConfig("General.CPDLCEnabled") Then
                arrAcarsSystems.Add("cpdlc")
            End If
            If mySYS.config.getConfig("General.HOPPIEEnabled") Then
                arrAcarsSystems.Add("hoppie")
            End If
            If mySYS.config.getConfig("General.IVAOEnabled") Then
                arrAcarsSystems.Add("ivao")
            End If
            If mySYS.config.getConfig("General.VATSIMEnabled") Then
                arrAcarsSystems.Add("vatsim")
            End If
            If mySYS.config.getConfig("ACARS.SATCOMEnabled") Then
                arrAcarsSystems.Add("satcom")
            End If

            ' Create our core XML document.
            Dim xml_coreFile As XmlDocument = New XmlDocument
            ' Output shape: <acars name="ProSimUtils" id="ProSimUtils"><include id="menu"
            ' />…</acars>.
            Dim xml_rootNode As XmlNode = xml_coreFile.CreateElement("acars")

            Dim xml_rootAttribute As XmlAttribute
            xml_rootAttribute = xml_coreFile.CreateAttribute("name")
            xml_rootAttribute.Value = "ProSimUtils"

            Dim xml_rootAttribute_id As XmlAttribute
            xml_rootAttribute_id = xml_coreFile.CreateAttribute("id")
            xml_rootAttribute_id.Value = "ProSimUtils"

            ' Append the attributes.
            xml_rootNode.Attributes.Append(xml_rootAttribute)
            xml_rootNode.Attributes.Append(xml_rootAttribute_id)

            ' Append the first child to the document.
            xml_coreFile.AppendChild(xml_rootNode)

            ' Construct include nodes for the systems
            For Each str_system As String In arrAcarsSystems
                xml_include = xml_coreFile.CreateElement("include")
                Dim xml_includeAttribute_id As XmlAttribute
                xml_includeAttribute_id = xml_coreFile.CreateAttribute("id")
                xml_includeAttribute_id.Value = str_system
                xml_include.Attributes.Append(xml_includeAttribute_id)
                xml_rootNode.AppendChild(xml_include)
            Next

            ' Save our core XML document.
            xml_coreFile.Save(filename_ACARS_profile)

            ' NOW UPDATE the Menu XML Tree
            ' Create Source XML Document
            Dim xml_masterMenu As XmlDocument
            xml_masterMenu = New XmlDocument
            ' With no resolver, loading menu.xml does not fetch external resources the document
            ' refers to.
            xml_masterMenu.XmlResolver = Nothing
            xml_masterMenu.Load(filename_ACARS_menu)

            Dim xml_menuElements As XmlElement
            xml_menuElements = xml_masterMenu.DocumentElement
            ' Only the element children of the root are looked at; comments and text are skipped.
            For Each xml_menuElement As XmlElement In xml_menuElements.SelectNodes("*")
                If xml_menuElement.HasAttribute("id") = True Then
                    If (xml_menuElement.GetAttribute("id") = "menu") Then
                        ' DLNK when CPDLC is enabled, otherwise ACARS.
                        xml_menuElement.SetAttribute("subsystem", If(mySYS.config.getConfig("General.CPDLCEnabled"), "DLNK", "ACARS"))
                    End If
                End If
            Next
            ' Save the menu XML document.
            xml_masterMenu.Save(filename_ACARS_menu)
            Return True
        Catch ex As Exception
            ' The error is reported here and returned, so InstallACARSFiles does not show its
            ' completion message.
            mySYS.log.addlog("buildACARSProfile: " & ex.ToString, clsLog2.Level.ERROR, installModule)
            MsgBox("Unable to build ProSimUtils ACARS profile file", MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
End Module
