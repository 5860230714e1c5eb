Imports System.Threading

Namespace ProSimUtilsCore
    ''' <summary>
    ''' Base of the background services: load() names the service and sets its interval, start()
    ''' runs ServiceTask on a background thread once every interval (the first run comes one
    ''' interval after start), and [stop]() ends the loop.
    ''' </summary>
    Public Class ProSimUtilsService
        Private _name As String
        Private _seconds As Integer
        Private _stop As ManualResetEvent
        ''' <summary>True from start() until [stop](); [stop]() clears it at once.</summary>
        Public isRunning As Boolean

        Public Sub load(name As String, seconds As Integer)
            _name = name
            _seconds = seconds
            mySYS.log.addlog(String.Format("Service loaded, interval {0} s", seconds), clsLog2.Level.INFO, name)
        End Sub

        ''' <summary>
        ''' Each start gets its own stop signal, so a loop left over from an earlier start ends at
        ''' its next wait even when the service is started again at once.
        ''' </summary>
        Public Sub start()
            Try
                If isRunning Then Exit Sub
                Dim ev As New ManualResetEvent(False)
                _stop = ev
                isRunning = True
                Dim t As New Thread(Sub()
                                        Do Until ev.WaitOne(_seconds * 1000)
                                            Try
                                                ServiceTask()
                                            Catch ex As Exception
                                                handleException(ex, _name, "ServiceTask")
                                            End Try
                                        Loop
                                    End Sub)
                t.IsBackground = True
                t.Name = _name
                t.Start()
                mySYS.log.addlog("Service started", clsLog2.Level.INFO, _name)
            Catch ex As Exception
                isRunning = False
                handleException(ex, _name, "start")
            End Try
        End Sub

        Public Sub [stop]()
            isRunning = False
            _stop?.Set()
            mySYS.log.addlog("Service stopped", clsLog2.Level.INFO, _name)
        End Sub

        Public Overridable Sub ServiceTask()
        End Sub
    End Class

    ''' <summary>
    ''' One METAR (or its trend part) as parsed by clsWeatherHelper. Values are kept as the report's
    ''' text; lists hold _cloud, _RVR and _weather items.
    ''' </summary>
    Public Class METAR
        Public station As String
        Public timeStamp As _timeStamp
        Public TEMPO, BECMG, SKC, NSW, NSC, NCD, NOSIG, WS_ALL_RUNWAYS As Boolean
        Public wind As _wind
        Public visibility As _visibility
        Public clouds, RVR, presentWeather, recentWeather As ArrayList
        Public VV, WS_RWY, temperature, dewPoint As String
        Public pressure As _pressure
        Public icon As Integer

        Public Structure _timeStamp
            Public day, time As String
        End Structure

        Public Structure _wind
            Public direction, intensity, gust, unit As String
            Public variable As _variable
            Public Structure _variable
                Public start, [end] As String
            End Structure
        End Structure

        Public Structure _visibility
            Public Distance, Direction As String
            Public CAVOK, StatuteMiles As Boolean
        End Structure

        Public Structure _pressure
            Public value As String
            ''' <summary>True for a Q group (hPa), False for an A group (inHg x 100).</summary>
            Public ishPa As Boolean
        End Structure

        Public Class _cloud
            Public base, type As String
            Public isCB, isTCU As Boolean
        End Class

        Public Class _RVR
            Public runway As _runway
            Public singleRVR As _singleRVR
            Public variableRVR As _variableRVR
            Public trend As _trend
            Public isFeet As Boolean

            Public Structure _runway
                Public id As String
                Public designator As _designator
                Public Enum _designator
                    NONE
                    LEFT
                    RIGHT
                    CENTER
                End Enum
            End Structure

            Public Structure _singleRVR
                Public Value As String
                Public lessThan, moreThan As Boolean
            End Structure

            Public Structure _variableRVR
                Public minValue, maxValue As String
                Public lessThan, moreThan As Boolean
            End Structure

            Public Enum _trend
                NONE
                UPWARD
                DOWNWARD
                NO_CHANGE
            End Enum
        End Class

        Public Class _weather
            Public intensity As _intensity
            Public vicinity As Boolean
            Public descriptor, obscuration, other As String
            Public precipitation As ArrayList
            Public Enum _intensity
                LIGHT
                MODERATE
                HEAVY
            End Enum
        End Class
    End Class

    ''' <summary>
    ''' Hands out message numbers 1..max in turn, then starts again at 1 (0 stays free for "no
    ''' reference", as a missing MRN is 0).
    ''' </summary>
    Public Class counter
        Private _max, _value As Integer

        Public Sub New(max As Integer)
            _max = max
        End Sub

        Public Function count() As Integer
            SyncLock Me
                _value = _value Mod _max + 1
                Return _value
            End SyncLock
        End Function
    End Class

    Public Structure DATIS
        Public Enum ATISResult
            OK
            STATION_NOT_FOUND
            [ERROR]
        End Enum
        Public message As String
        Public result As ATISResult
    End Structure
End Namespace
