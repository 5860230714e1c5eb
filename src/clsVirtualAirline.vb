Option Compare Text
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Net.WebRequestMethods
Imports System.Xml.Linq
Imports System.Net
Imports Newtonsoft

''' <summary>
''' Only built when General.VAEnabled is set. Otherwise the paths stay empty, so getService
''' stops at its empty-address check and getFlight at its length check.
''' </summary>
Public Class clsVirtualAirline
    Dim moduleName As String = "VIRTUALAIRLINE"
    Dim VA_PilotID As String = ""
    Dim VA_ServicePath As String = ""
    Dim VA_FlightPath As String = ""

    Public Sub New()
        If CBool(mySYS.config.getConfig("General.VAEnabled")) Then
            mySYS.log.addlog("Loading Virtual Airline module...", clsLog2.Level.INFO, moduleName)
            VA_PilotID = mySYS.config.getConfig("VA.PilotID")
            VA_ServicePath = mySYS.config.getConfig("VA.GetMyServicePath")
            VA_FlightPath = mySYS.config.getConfig("VA.GetFlightPath")
            ' The pilot ID is put into the service path once, here. A later change to
            ' VA.PilotID is not picked up until the next construction.
            VA_ServicePath = VA_ServicePath.Replace("{pilotid}", VA_PilotID)
        Else
            Finalize()
        End If
    End Sub

    ''' <summary>
    ''' params must hold the flight number, departure and arrival at indexes 0, 1 and 2.
    ''' </summary>
    Public Function getFlight(ByRef currentFlight As clsACARS.clsACARSFlight, params As ArrayList) As Boolean
        Try

            If VA_FlightPath.Trim.Length < 8 Then
                mySYS.log.addlog("Invalid VA Flight address: " & VA_FlightPath, clsLog2.Level.ERROR, moduleName)
                Return False
            End If

            Dim flightPath As String = VA_FlightPath
            flightPath = Text.RegularExpressions.Regex.Replace(flightPath, "{flightno}", params(0))
            flightPath = Text.RegularExpressions.Regex.Replace(flightPath, "{departure}", params(1))
            flightPath = Text.RegularExpressions.Regex.Replace(flightPath, "{arrival}", params(2))


            Dim XML As String = getHTML(flightPath, True)
            ' The reply must begin exactly with the root tag. A leading XML declaration,
            ' whitespace or attribute returns False without a log entry.
            If Not XML.StartsWith("<VA_FLIGHTS>") Then Return False
            Dim root As XElement = XDocument.Parse(XML).Element("VA_FLIGHTS")

            ' Option Compare Text makes this match "true" or "TRUE" as well.
            If root.Element("Result").Value = "True" Then
                mySYS.log.addlog("Flight found. loading...", clsLog2.Level.DEBUG, moduleName)
                Dim flt As XElement = XElement.Parse(root.Element("Flight").ToString)

                ' Airline code and number are joined with no separator, e.g. "ABC" and "123"
                ' give "ABC123".
                currentFlight.FlightNumber = flt.Element("Airline").Value & flt.Element("FlightNumber").Value
                currentFlight.Origin = flt.Element("From").Value
                currentFlight.Destination = flt.Element("To").Value
                currentFlight.Route = flt.Element("Route").Value

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            mySYS.log.addlog("VA getFlight error: " & ex.ToString, clsLog2.Level.FATAL, moduleName)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' On success the result is "0" followed by the route. "1INVALID..." means invalid
    ''' waypoints in the origin-destination retry too, "2ROUTE NOT FOUND" means not found.
    ''' An unprefixed message means a failed save or an unknown status, and "" means an
    ''' exception.
    ''' </summary>
    Public Function getRoute(FlightID As String, Optional small As Boolean = False) As String
        Try


            Dim routeToLoad As String = ""
            If small Then
                ' Fallback form is "ORIGIN DEST", for example "EGLL LFPG", with the route
                ' dropped.
                routeToLoad = String.Format("{0} {1}",
                                  mySYS.ACARS.currentFlight.Origin,
                     mySYS.ACARS.currentFlight.Destination)
            Else
                routeToLoad = String.Format("{0} {1} {2}",
                                  mySYS.ACARS.currentFlight.Origin,
                     mySYS.ACARS.currentFlight.Route,
                     mySYS.ACARS.currentFlight.Destination)
            End If

            If mySYS.prosim.saveRouteToCompanyRoutes(routeToLoad) Then
                Threading.Thread.Sleep(5000)
                Select Case mySYS.prosim.validateRoute
                    Case clsProsim.prosimFlightPlanError.ALL_OK
                        mySYS.log.addlog("Route OK", clsLog2.Level.VERB, moduleName)
                        Return "0" & routeToLoad
                    Case clsProsim.prosimFlightPlanError.VALIDATION_ERROR
                        If small Then Return "1INVALID WAYPOINTS FOUND. ROUTE NOT LOADED."
                        mySYS.log.addlog("Invalid waypoints found. Reloading just Origin and Destination", clsLog2.Level.WARN, moduleName)
                        ' Retries the save with origin and destination only.
                        Return getRoute(FlightID, True)
                    Case clsProsim.prosimFlightPlanError.PATH_NOT_FOUND
                        mySYS.log.addlog("Route not found", clsLog2.Level.WARN, moduleName)
                        Return "2ROUTE NOT FOUND"
                End Select

            End If
            mySYS.log.addlog("OPERATIONS SERVER ERROR", clsLog2.Level.ERROR, moduleName)
            Return "OPERATIONS SERVER ERROR"
        Catch ex As Exception
            mySYS.log.addlog("GetRoute: " & ex.ToString, clsLog2.Level.FATAL, moduleName)
        End Try
        Return ""
    End Function

    Function getService(ByRef currentFlight As clsACARS.clsACARSFlight) As Boolean
        Try
            If VA_ServicePath.Trim = "" Then
                mySYS.log.addlog("Empty VA address", clsLog2.Level.ERROR, moduleName)
                Return False
            End If

            mySYS.log.addlog("Looking for flight... ", clsLog2.Level.DEBUG, moduleName)
            Dim xmlDOC As XmlDocument = New XmlDocument()
            ' Load takes a file path as well as a URL, hence the file-not-found handler below.
            xmlDOC.Load(VA_ServicePath)

            Dim root As XmlNode = xmlDOC.DocumentElement.SelectSingleNode("/VA_FLIGHTS")

            If root.SelectSingleNode("Result").InnerText = "True" Then
                mySYS.log.addlog("Flight found: " & vbCrLf & root.InnerXml, clsLog2.Level.DEBUG, moduleName)

                ' Local clock, e.g. 14:05 on the 7th gives STD "1405" and DAY "07". Set before
                ' the fields below, so these change even if a later read throws.
                currentFlight.STD = Now.ToString("HHmm")
                currentFlight.DAY = Now.ToString("dd")
                currentFlight.FlightNumber = root.SelectSingleNode("Flight/Airline").InnerText & root.SelectSingleNode("Flight/FlightNumber").InnerText
                currentFlight.Origin = root.SelectSingleNode("Flight/From").InnerText
                currentFlight.Destination = root.SelectSingleNode("Flight/To").InnerText
                currentFlight.Route = root.SelectSingleNode("Flight/Route").InnerText
                Return True
            Else
                mySYS.log.addlog("No flight found for pilot " & mySYS.config.getConfig("VA.PilotID"), clsLog2.Level.WARN, moduleName)
                Return False
            End If
        Catch ex As IO.FileNotFoundException
            mySYS.log.addlog("GetService->File not found: " & VA_ServicePath, clsLog2.Level.ERROR, moduleName)
            Return False
        Catch ex As Net.WebException
            Select Case ex.Status
                Case Net.WebExceptionStatus.NameResolutionFailure
                    mySYS.log.addlog("GetService->The remote name could not be resolved: " & VA_ServicePath, clsLog2.Level.ERROR, moduleName)
                Case Else
                    mySYS.log.addlog("GetService: " & vbCrLf & ex.ToString, clsLog2.Level.ERROR, moduleName)
            End Select
            Return False

        Catch ex As Exception
            mySYS.log.addlog("VA getService error: " & vbCrLf & ex.ToString, clsLog2.Level.FATAL, moduleName)
            Return False
        End Try
    End Function


End Class
