''' <summary>
''' Tool pages: GET forms whose fields are exactly the query keys their routes read back. The web
''' server turns "+" into a literal plus (clsWebServer.getResponse), so each form sends spaces as
''' %20 rather than the browser's "+".
''' </summary>
Public Module mdlWebPages

    Private Function page(title As String, action As String, command As String, fields As String) As String
        Return String.Format("<html><head><title>{0}</title></head><body style=""font-family: sans-serif;""><h2>{0}</h2><form action=""{1}"" onsubmit=""location=this.action+'?'+new URLSearchParams(new FormData(this)).toString().replace(/\+/g,'%20');return false""><input type=""hidden"" name=""command"" value=""{2}"">{3}<input type=""submit"" value=""Send""></form></body></html>",
                             title, action, command, fields)
    End Function

    Private Function field(label As String, name As String) As String
        Return String.Format("{0}: <input name=""{1}""><br>", label, name)
    End Function

    ''' <summary>
    ''' /sendmessage: posts /message?command=send with text, cdu and printer ("on" when ticked).
    ''' </summary>
    Public Function getMessageSenderHTML() As String
        Return page("Message sender", "/message", "send", "<textarea name=""text"" rows=""8"" cols=""40""></textarea><br><input type=""checkbox"" name=""cdu"" checked>CDU <input type=""checkbox"" name=""printer"">Printer<br>")
    End Function

    ''' <summary>
    ''' /dispatch: posts /acars?command=dispatch.insertflight with flightno, origin, destination and route.
    ''' </summary>
    Public Function getDispatchHTML() As String
        Return page("Dispatch", "/acars", "dispatch.insertflight", field("Flight", "flightno") & field("Origin", "origin") & field("Destination", "destination") & field("Route", "route"))
    End Function

    ''' <summary>
    ''' /ATCStation: posts /cpdlc?command=ATCStation.sendMessage with originator, response and content.
    ''' </summary>
    Public Function getATCStationHTML() As String
        Return page("ATC station", "/cpdlc", "ATCStation.sendMessage", field("Originator", "originator") & field("Response", "response") & field("Content", "content"))
    End Function

End Module
