Option Compare Text
Option Explicit On
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Text.RegularExpressions
''' <summary>
''' Answers METAR and TAF lookups from the weather program's snapshot file, rereading the file only
''' when its last write time changes.
''' </summary>
Public Class clsActiveSky

    Dim moduleName As String = "ACTIVESKY"

    Dim weatherProgram As String = ""
    Dim ASFile As String = "current_wx_snapshot.txt"
    Dim ASCurrentFile As String = ""
    Dim ASLastUpdate As Date

    Dim asContents() As String

    Sub New()
        'initialize
        mySYS.log.addlog("Loading Active Sky...", clsLog2.Level.INFO, moduleName)

        Try

            ' The snapshot path is built once here, so a later change to the configured folder
            ' takes effect only in a new instance.
            ASCurrentFile = mySYS.config.getConfig("ACARS.WeatherProgramFolder") & "\" & ASFile

            'List AS Files
            mySYS.log.addlog("Checking AS Directory...", clsLog2.Level.INFO, moduleName)

            If Directory.Exists(mySYS.config.getConfig("ACARS.WeatherProgramFolder")) Then
                mySYS.log.addlog("Directory exists", clsLog2.Level.INFO, moduleName)

            Else
                mySYS.log.addlog("Directory not found", clsLog2.Level.ERROR, moduleName)

            End If


            ' If the folder is missing, GetFiles throws and the catch logs it. ASCurrentFile is
            ' already set by then, so lookups work once the file appears.
            For Each f In Directory.GetFiles(mySYS.config.getConfig("ACARS.WeatherProgramFolder"), "*.txt")
                mySYS.log.addlog(">> file: " & f, clsLog2.Level.DEBUG, moduleName)
            Next


        Catch ex As Exception
            mySYS.log.addlog("Unable to load ActiveSky module: " & ex.ToString, clsLog2.Level.FATAL, moduleName)
        End Try

    End Sub

    ''' <summary>
    ''' Each snapshot line is ICAO::METAR::TAF, and "*" marks a missing report. The ICAO match
    ''' ignores case (Option Compare Text). The loop does not stop at a match, so the last matching
    ''' line wins. A matching line without "::" throws, and the catch returns the
    ''' service-unavailable reply.
    ''' </summary>
    Function getMetar(ICAO As String) As String

        Try

            Dim ret As String = ""
            Dim fields() As String

            mySYS.log.addlog("Request METAR: " & ICAO, clsLog2.Level.DEBUG, moduleName)

            If loadSnapShot() Then

                For Each l In asContents

                    fields = Regex.Split(l, "::")
                    If fields(0) = ICAO Then
                        If fields(1) = "*" Then
                            ret = "METAR UNAVAILABLE FOR " & ICAO
                        Else
                            ret = fields(1)
                        End If
                    End If

                Next
                If ret = "" Then
                    ret = "METAR UNAVAILABLE FOR " & ICAO
                End If
            Else
                ret = "METAR SERVICE UNAVAILABLE"
            End If

            mySYS.log.addlog("Response: " & ret, clsLog2.Level.DEBUG, moduleName)

            ' Only replies built here end in CRLF; the reply from the catch does not.
            Return ret & vbCrLf

        Catch ex As Exception
            mySYS.log.addlog("getMetar: " & vbCrLf & ex.ToString, clsLog2.Level.VERB, moduleName)
            Return "METAR SERVICE UNAVAILABLE"
        End Try

    End Function
    ''' <summary>
    ''' Uses the same line format as getMetar but reads the third field.
    ''' </summary>
    Function getTaf(ICAO As String) As String

        Try

            Dim ret As String = ""
            Dim fields() As String

            mySYS.log.addlog("Request TAF: " & ICAO, clsLog2.Level.DEBUG, moduleName)

            If loadSnapShot() Then

                For Each l In asContents

                    fields = Regex.Split(l, "::")
                    If fields(0) = ICAO Then
                        If fields(2) = "*" Then
                            ret = "TAF UNAVAILABLE FOR " & ICAO
                        Else
                            ret = fields(2)
                        End If
                    End If

                Next
                If ret = "" Then
                    ret = "TAF UNAVAILABLE FOR " & ICAO
                End If

            Else
                ret = "TAF SERVICE UNAVAILABLE"
            End If

            mySYS.log.addlog("Response: " & ret, clsLog2.Level.DEBUG, moduleName)

            Return ret & vbCrLf

        Catch ex As Exception
            mySYS.log.addlog("getTAF: " & vbCrLf & ex.ToString, clsLog2.Level.VERB, moduleName)
            Return "TAF SERVICE UNAVAILABLE"
        End Try

    End Function
    Function loadSnapShot() As Boolean

        Try

            If validatePath() Then

                Dim lastWriteTime As Date = File.GetLastWriteTime(ASCurrentFile)

                ' ASLastUpdate starts at the default date, so the first call always reads the
                ' file. An unchanged file keeps the cached lines and still returns True.
                If ASLastUpdate <> lastWriteTime Then
                    mySYS.log.addlog("New AS file detected, loading...", clsLog2.Level.DEBUG, moduleName)

                    'read contents to array
                    asContents = File.ReadAllLines(ASCurrentFile)

                    ' Stamped only after ReadAllLines succeeds, so a failed read is retried on the
                    ' next request.
                    ASLastUpdate = lastWriteTime

                Else
                    mySYS.log.addlog("No changes detected in AS file. Using cached file.", clsLog2.Level.DEBUG, moduleName)

                End If

                Return True
            Else
                mySYS.log.addlog(String.Format("Active Sky path not valid {0}", ASCurrentFile), clsLog2.Level.ERROR, moduleName)
                Return False
            End If

        Catch ex As Exception
            mySYS.log.addlog("loadSnapShot: " & vbCrLf & ex.ToString, clsLog2.Level.FATAL, moduleName)
            Return False
        End Try

    End Function
    Private Function validatePath() As Boolean

        Try
            mySYS.log.addlog("Looking for AS file...", clsLog2.Level.DEBUG, moduleName)
            If mdlUtils.fileExists(ASCurrentFile) Then
                mySYS.log.addlog("Active Sky file found!", clsLog2.Level.VERB, moduleName)
                Return True
            Else
                mySYS.log.addlog(String.Format("Active Sky file ({0}) NOT found in {1}", ASFile, mySYS.config.getConfig("ACARS.WeatherProgramFolder")), clsLog2.Level.ERROR, moduleName)
                Return False
            End If


        Catch ex As Exception
            mySYS.log.addlog("validatePath: " & vbCrLf & ex.ToString, clsLog2.Level.FATAL, moduleName)
            Return False
        End Try

    End Function

End Class
