Option Compare Text

Imports System.Reflection
Imports System.Speech.Synthesis
Imports System.Text.RegularExpressions

''' <summary>
''' Class used to load, save and query the database
''' </summary>
Public Class clsDatabase
    Public tables As New Dictionary(Of String, clsTable)
    Private Shared _module As String = "DATABASE"


    Sub New()
        'start logging
        mySYS.log.addlog("Loading " & _module & " module...", clsLog2.Level.INFO, _module)

        ' Each name is both the dictionary key and the XML file name under DatabasePath.
        Dim tls() As String = {"airlines", "airports"}

        ' A missing directory is only logged. Each table then falls back to its default file
        ' or loads empty.
        _verifyDatabaseDirectory()
        'load tables
        For Each tbl As String In tls
            loadTable(tbl)
        Next
    End Sub


    ''' <summary>
    ''' Funcion de procesamiento de requerimientos HTTP.
    ''' </summary>
    ''' <param name="request"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ProcessHTTPRequest(ByVal request As Uri) As clsWebServer.httpResponse
        ' Every path returns a response, and errors are encoded as XML. Nothing is thrown to
        ' the web server.
        Dim RESPONSE As New clsWebServer.httpResponse
        RESPONSE.ContentType = ""

        Try
            '**ANALIZAR EL REQUEST PARA CONSTRUIR EL RESPONSE
            Dim command As String = Web.HttpUtility.ParseQueryString(request.Query).Get("command")

            ' A request without a command parameter gets error 9001. Commands other than
            ' "query" get 9002.
            If IsNothing(command) Then
                RESPONSE.ResponseString = clsXML.fromError(ErrorID.missing_command, request.ToString, "", "")
                RESPONSE.ContentType = "text/xml"
                Return RESPONSE
            End If

            Select Case command.ToLower
                Case "query"
                    'Return values of a db table
                    '/database?command=query

                    Dim PARAMS As Dictionary(Of String, String) = validateHTTPRequest(request, New String() {"table", "filter"}, True, True)
                    If PARAMS("result") = "true" Then
                        'leer los dos parametro principales
                        Dim strFormat As String = Web.HttpUtility.ParseQueryString(request.Query).Get("format")
                        If IsNothing(strFormat) Then strFormat = "XML"
                        Dim rows As New DataTable
                        ' Dictionary keys ignore Option Compare Text, so the table name must
                        ' match exactly, e.g. "airlines" and not "Airlines".
                        If Not mySYS.DATABASE.tables.ContainsKey(PARAMS("table")) Then
                            RESPONSE.ResponseString = clsXML.fromError(9101, request.ToString, "", "")
                            RESPONSE.ContentType = "text/xml"
                            Return RESPONSE
                        End If
                        ' The filter uses DataTable.Select expression syntax. Every column is
                        ' String, so comparisons are textual: '9' sorts after '10'. Evaluation
                        ' errors go to the EvaluateException handler (9102). Syntax errors are
                        ' a different exception type and reach the general handler.
                        Dim tData() As DataRow = mySYS.DATABASE.tables.Item(PARAMS("table")).table.Select(PARAMS("filter"))


                        ' This guard is needed because CopyToDataTable throws on an empty
                        ' sequence.
                        If (tData.Count <> 0) Then
                            ' LIMIT "0" means no limit. Otherwise the first N matches are kept
                            ' in Select order, e.g. 50 matches with LIMIT=10 give 10 rows. A
                            ' non-numeric LIMIT makes CInt throw, which goes to the general
                            ' handler.
                            If PARAMS.ContainsKey("LIMIT") And tData.Count <> 0 Then
                                If PARAMS("LIMIT") <> "0" Then
                                    rows = tData.CopyToDataTable
                                    rows = rows.AsEnumerable().Take(CInt(PARAMS("LIMIT"))).CopyToDataTable
                                    tData = rows.Select()
                                End If
                            End If
                        End If

                        Dim strType As String = "FULL"
                        If PARAMS.ContainsKey("TYPE") Then strType = PARAMS("TYPE")

                        Dim columns As String = ""
                        If PARAMS.ContainsKey("COLUMN") Then columns = PARAMS("COLUMN")

                        ' Option Compare Text makes these cases case-insensitive, so "json"
                        ' matches "JSON". Unknown formats return error 9003.
                        Select Case strFormat
                            Case "XML"
                                RESPONSE.ResponseString = clsXML.fromXML(clsXML.fromDatarow(tData, strType), request.ToString)
                                RESPONSE.ContentType = "text/xml"
                            ' ContentType stays the empty string set at the start for JSON and
                            ' HTML.
                            Case "JSON"
                                RESPONSE.ResponseString = clsJson.datarow2JSON(tData)
                            Case "HTML"
                                RESPONSE.ResponseString = clsHTMLHelper.datarow2HTML(tData, columns)
                            Case Else
                                RESPONSE.ResponseString = clsXML.fromError(9003, request.ToString, "", "")
                                RESPONSE.ContentType = "text/xml"
                        End Select
                    Else
                        RESPONSE.ResponseString = clsXML.fromError(9999, request.ToString, "Request error", PARAMS("errorMessage"))
                        RESPONSE.ContentType = "text/xml"
                    End If

                Case Else
                    RESPONSE.ResponseString = clsXML.fromError(ErrorID.invalid_command, request.ToString, "", "")
                    RESPONSE.ContentType = "text/xml"
            End Select

            Return RESPONSE
        Catch exData As EvaluateException
            mySYS.log.addlog(exData.Message, clsLog2.Level.ERROR, _module)
            RESPONSE.ResponseString = clsXML.fromError(9102, request.ToString, "", exData.Message)
            RESPONSE.ContentType = "text/xml"
            Return RESPONSE
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, _module)
            RESPONSE.ResponseString = clsXML.fromException(ex, request.ToString, True)
            RESPONSE.ContentType = "text/xml"
            Return RESPONSE
        End Try
    End Function


    ''' <summary>
    ''' Unload a table
    ''' </summary>
    ''' <param name="tableName"></param>
    ''' <remarks></remarks>
    Public Sub unloadTable(tableName As String)
        Try
            mySYS.log.addlog("Unloading table " & tableName & " ...", clsLog2.Level.INFO, _module)
            If tables.ContainsKey(tableName) Then
                tables.Remove(tableName)
            End If
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, _module)
        End Try
    End Sub


    ''' <summary>
    ''' Load a table by name
    ''' </summary>
    ''' <param name="tableName">Table to be loaded</param>
    ''' <remarks></remarks>
    Public Sub loadTable(ByVal tableName As String)
        'parse the XML table file
        Try
            'check if the table already exists
            If tables.ContainsKey(tableName) Then
                ' A second load of the same name is a no-op. Call unloadTable first to reload
                ' from disk.
                mySYS.log.addlog("Table (" & tableName & ") already loaded. Skiping...", clsLog2.Level.VERB, _module)
                Return
            End If

            'add to list of tables
            Dim tb As New clsDatabase.clsTable(tableName)
            tables.Add(tableName, tb)
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, _module)
            mySYS.status.messages.set(9199)
        End Try

    End Sub

    ''' <summary>
    ''' Query the database using SQL.
    ''' </summary>
    ''' <param name="qryString">Query string</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function query(ByVal qryString As String) As DataRow()
        Try
            'Format of statement
            'select table where column expression
            'select * from airlines where name='TAM'


            Dim p As String = "(select) ([a-zA-Z,*]*) from ([a-zA-Z]*)( where (.*))?"
            Dim tData() As DataRow = Nothing
            Dim strTable, strColumn, strFilter As String
            strTable = Nothing
            strColumn = Nothing
            strFilter = Nothing

            Dim m As Match = Regex.Match(qryString, p, RegexOptions.IgnoreCase)
            ' A string that does not match returns Nothing because tData is still Nothing. A
            ' missing where clause leaves group 5 empty, and Select("") returns all rows.
            If m.Success Then
                strTable = m.Groups(3).Value
                strColumn = m.Groups(2).Value
                strFilter = m.Groups(5).Value

                'check if table exist
                If Not tables.ContainsKey(strTable) Then
                    mySYS.log.addlog(String.Format("Table {0} does not exist!", strTable), clsLog2.Level.ERROR, _module)
                    Return Nothing
                End If

                'select all columns
                If strColumn = "*" Then
                    'apply filtering
                    tData = tables.Item(strTable).table.Select(strFilter)
                Else
                    'any other column selection is not supported
                    mySYS.log.addlog(String.Format("Query ({0}) not suported! ", qryString), clsLog2.Level.ERROR, _module)
                    Return Nothing
                End If
            End If

            Return tData
        Catch ex As Exception
            ' Any failure, including a bad filter, is logged and returns Nothing. Callers must
            ' handle Nothing as well as an empty array.
            mySYS.log.addlog(ex.Message, clsLog2.Level.ERROR, _module)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Unload all tables
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub unload()
        'unload databese and all tables
        Try
            mySYS.log.addlog("Unloading " & _module & " ...", clsLog2.Level.INFO, _module)
            ' After this, anything that reads tables fails until a new clsDatabase is created.
            tables = Nothing

            Finalize()
        Catch ex As Exception
            mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, _module)
        End Try
    End Sub


    Private Sub _verifyDatabaseDirectory()
        mySYS.log.addlog("Verifying database folder...", clsLog2.Level.INFO, _module)

        If Not IO.Directory.Exists(mySYS.cSettings.DatabasePath) Then
            mySYS.log.addlog("<database> directory doesn't exist!", clsLog2.Level.WARN, _module)
        End If


    End Sub

    ''' <summary>
    ''' Nested class for handling tables.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class clsTable
        Implements IDisposable
        Dim _module As String = "DATABASE.TABLE"
        Private _table As DataTable
        Private _fields As New ArrayList

        Public Sub New(name As String)
            Try
                'verify that both user and default file exists
                Dim userXMLfile As String = mySYS.cSettings.DatabasePath & "\" & name & ".xml"
                Dim defaultXMLfile As String = mySYS.cSettings.DatabasePath & "\default\" & name & ".xml"

                'create new table
                _table = New DataTable
                _table.TableName = name
                mySYS.log.addlog("Loading table (" & name & ")", clsLog2.Level.INFO, _module)
                'verify if database file exists
                If Not IO.File.Exists(userXMLfile) Then
                    mySYS.log.addlog("Database table (" & name & ") not found. Creating default table...", clsLog2.Level.VERB, _module)
                    ' With neither file present, the table keeps its name but has no columns
                    ' and no rows.
                    If Not IO.File.Exists(defaultXMLfile) Then
                        mySYS.log.addlog("Default table (" & name & ") does not exist!", clsLog2.Level.ERROR, _module)
                        Me.Finalize()
                        Return
                    End If
                    IO.File.Copy(defaultXMLfile, userXMLfile)
                    mySYS.log.addlog("Default table (" & name & ") created!", clsLog2.Level.DEBUG, _module)
                End If

                'load XML
                Dim doc As New Xml.XmlDocument
                doc.Load(userXMLfile)
                'get root
                Dim root As Xml.XmlNode = doc.DocumentElement
                'get the fields
                Dim xFields As Xml.XmlNodeList = root.SelectNodes("/table/fields/field")
                Dim fName As String = ""
                For Each t As Xml.XmlNode In xFields
                    fName = t.Attributes.GetNamedItem("name").InnerText
                    ' Columns are created without a type, so they are String. A repeated field
                    ' name throws and stops the load.
                    _table.Columns.Add(New DataColumn(fName))
                    _fields.Add(fName)
                Next

                'get the data
                Dim xData As Xml.XmlNodeList = root.SelectNodes("/table/data/row")
                For Each t As Xml.XmlNode In xData
                    Dim nRow As DataRow = _table.NewRow
                    For Each fld As String In _fields
                        ' Each field must exist as a child element of the row. A missing one
                        ' throws, and the rows added so far are kept.
                        nRow.Item(fld) = t.SelectSingleNode(fld).InnerText
                    Next
                    _table.Rows.Add(nRow)
                Next

                'log
                mySYS.log.addlog("Table (" & name & ") lodaded with " & _table.Columns.Count & " fields and " & _table.Rows.Count & " rows!", clsLog2.Level.INFO, _module)

            Catch ex As Exception
                mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, _module)
                mySYS.status.messages.set(9199)
            End Try
        End Sub

        Public ReadOnly Property table As DataTable
            Get
                Return _table
            End Get
        End Property

        Public Function getFields() As ArrayList
            Return _fields
        End Function


        ''' <summary>
        ''' Insert a row
        ''' </summary>
        ''' <param name="query"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function insert(ByVal query As String) As QUERYRESULT
            Dim result As New QUERYRESULT

            Try
                'break it into field groups
                Dim sFields() As String = query.Split(",")

                ' insert into airlines values(code=T,name='Test Airline', icao=TST, iata=TT)
                'add a new row
                Dim newRow As DataRow = _table.NewRow
                For Each fld As String In sFields
                    'split by = sign
                    newRow.Item(fld.Split("=")(0).Trim) = fld.Split("=")(1).Trim.Trim("'"c)
                Next
                _table.Rows.Add(newRow)
                result.RESULT = QUERYRESULT._RESULT.OK
                Return result

            Catch ex As Exception
                mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, _module)
                result.RESULT = QUERYRESULT._RESULT.UNKNOWN
                Return result
            End Try

        End Function


        ''' <summary>
        ''' Delete a row
        ''' </summary>
        ''' <param name="query"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function delete(ByVal query As String) As QUERYRESULT
            Dim result As New QUERYRESULT
            Try

                Return result


            Catch ex As Exception
                mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, _module)
                result.RESULT = QUERYRESULT._RESULT.UNKNOWN
                Return result
            End Try

        End Function


        ''' <summary>
        ''' Update a row
        ''' </summary>
        ''' <param name="query"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function update(ByVal query As String) As QUERYRESULT
            Dim result As New QUERYRESULT
            Try


            Catch ex As Exception
                mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, _module)
                result.RESULT = QUERYRESULT._RESULT.UNKNOWN
            End Try
            Return result
        End Function

        Public Sub save(ByRef table As DataTable)
            Try
                Dim xmlFile As String = mySYS.cSettings.DatabasePath & "\" & table.TableName & ".xml"

            Catch ex As Exception
                mySYS.log.addlog(ex.ToString, clsLog2.Level.FATAL, _module)
            End Try
        End Sub

        ''' <summary>
        ''' A new QUERYRESULT starts with RESULT = OK (0) and affectedRows = 0.
        ''' </summary>
        Public Structure QUERYRESULT
            Enum _RESULT
                OK = 0
                ROWNOTFOUND = 1
                UNKNOWN = 99
            End Enum
            Dim RESULT As _RESULT
            Dim affectedRows As Integer
        End Structure


        ''' <summary>
        ''' This is reachable only through the IDisposable interface.
        ''' </summary>
        Private Sub Dispose() Implements IDisposable.Dispose
            If _table IsNot Nothing Then _table.Dispose()
            _table = Nothing
        End Sub

    End Class



End Class
