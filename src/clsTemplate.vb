Option Compare Text

Public Class clsTemplate

    Private LOGSOURCE As String = "TEMPLATE"
    Private templateVars As Dictionary(Of String, String)
    Private _templateOut As String = ""
    ''' <summary>
    ''' The default width applies when the template header has no width attribute.
    ''' </summary>
    Private templateWidth As Integer = 24
    ''' <summary>
    ''' Only "txt" and "raw" are handled when elements are rendered.
    ''' </summary>
    Private templateFormat As String = "txt"

    ''' <summary>
    ''' A tag matches only when its content has no '&lt;', so only the innermost elements match at
    ''' first; outer ones match on a later pass once their children are replaced. Characters outside
    ''' these sets (such as '#' or '%') keep a tag from matching, and it stays in the output as
    ''' plain text.
    ''' </summary>
    Private REGEX_FULL_TEMPLATE_TAG As String = "(<(\w+)([\s\w\.\:\""\=\$\{\}\+\-\*\/\&\(\)\,]*)>)([\s\w\.\:\""\=\$\{\}\+\-\*\/\&\(\)\,]*)(<\/\2>){1}|(<(\w+)([\s\w\.\:\""\=\$\{\}\+\-\*\/\&\(\)\,]+)\/>)"
    Private REGEX_ATTRIBUTE As String = "\w+\=\""[\s\w\.\=\$\{\}\+\-\*\/\&\(\)\,]*\"""
    Private REGEX_VAR As String = "\$\{([\w\.]+)\}"
    Private REGEX_VAR_FUNC As String = "[\w\.]+"
    Private REGEX_ARITHMETIC_FUNC As String = "(\w+)\(([\w\.\+\-\*\/]+)\)|([\w\.\+\-\*\/]+)"
    Private REGEX_ARITHMETIC_OPS As String = "[\+\-\*\/]+"

    Public Sub New(templateName As String, ByRef tplVars As Dictionary(Of String, String))
        mySYS.log.addlog("Loading template " & templateName, clsLog2.Level.INFO, LOGSOURCE)
        ' The caller's dictionary is kept by reference, so changes the caller makes before
        ' processing are seen.
        templateVars = tplVars
        ' All rendering happens here in the constructor, and output stays fixed afterwards.
        _templateOut = generateTemplateOut(templateName)
    End Sub

    Public ReadOnly Property output As String
        Get
            Return _templateOut
        End Get
    End Property

    Private Function generateTemplateOut(templateName As String) As String
        Try
            Dim templateString As String
            Dim templatePath As String = Application.StartupPath & "/templates/" & templateName
            If IO.File.Exists(templatePath) Then
                templateString = IO.File.ReadAllText(templatePath)
            Else
                Dim errorMsg As String = String.Format("Template {0} not found", templateName)
                mySYS.log.addlog(errorMsg, clsLog2.Level.ERROR, LOGSOURCE)
                ' A missing file puts this message into the output text instead of rendered
                ' content.
                Return errorMsg
            End If
            mySYS.log.addlog("Sending to template processor.", clsLog2.Level.DEBUG, LOGSOURCE)
            Return processTemplate(templateString)

        Catch ex As Exception
            mySYS.log.addlog("TEMPLATE CRITICAL ERROR: " & vbNewLine & Err.GetException().ToString(), clsLog2.Level.FATAL, LOGSOURCE)
            Return ""
        End Try
    End Function

    Private Function processTemplate(strTemplate As String) As String            'Here starts the processing...

        Dim templateCheckElement As String = Nothing
        Try

            mySYS.log.addlog("Processing template...", clsLog2.Level.DEBUG, LOGSOURCE)

            ' The first line by itself has to parse as a well-formed XML element. Otherwise the
            ' catch below returns "TEMPLATE ERROR".
            templateCheckElement = strTemplate.Split(vbCrLf.ToCharArray)(0).Trim()
            Dim rootElement As XElement = XElement.Parse(templateCheckElement)

            If rootElement.Name.LocalName.ToLower = "template" Then
                If Not IsNothing(rootElement.Attribute("format")) Then
                    templateFormat = CStr(rootElement.Attribute("format"))
                End If
                mySYS.log.addlog(String.Format("Setting template type to {0}", templateFormat), clsLog2.Level.DEBUG, LOGSOURCE)
                ' '.' does not cross line breaks, so this removes the header up to the last '>' on
                ' its line, plus the whitespace after it.
                _templateOut = Text.RegularExpressions.Regex.Replace(strTemplate, "<template.*>{1}\s*", "")
                If Not IsNothing(rootElement.Attribute("width")) Then
                    templateWidth = CInt(rootElement.Attribute("width"))
                End If
                mySYS.log.addlog(String.Format("Setting template width to {0}", templateWidth), clsLog2.Level.DEBUG, LOGSOURCE)
            End If


            processElements(_templateOut)
            ' ${name} references anywhere in the output are resolved only after every element has
            ' been processed.
            Return processVariables(_templateOut)
        Catch ex As Exception
            mySYS.log.addlog("Error processing template element(" & templateCheckElement & "): " & vbNewLine & Err.GetException().ToString(), clsLog2.Level.FATAL, LOGSOURCE)
            Return "TEMPLATE ERROR"
        End Try

    End Function

    Private Function processElements(Optional template As String = "") As String
        Dim thisElement As String = Nothing
        Try
            mySYS.log.addlog("Processing template elements...", clsLog2.Level.DEBUG, LOGSOURCE)

            ' Option Compare Text makes these string comparisons case-insensitive, so "RAW" also
            ' selects raw mode.
            If templateFormat = "raw" Then
                ' Raw mode keeps only the results of the matched elements. Text between tags is
                ' dropped, and line breaks are stripped at the end.
                _templateOut = ""
            End If

            Dim elements As Text.RegularExpressions.MatchCollection = Text.RegularExpressions.Regex.Matches(If(templateFormat = "raw", template, _templateOut), REGEX_FULL_TEMPLATE_TAG, Text.RegularExpressions.RegexOptions.IgnoreCase)


            For Each tplElement As Text.RegularExpressions.Match In elements

                thisElement = tplElement.Value
                Dim element As XElement = XElement.Parse(thisElement)
                mySYS.log.addlog(String.Format("New element <{0}> found, processing >>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>>", element.Name.LocalName), clsLog2.Level.DEBUG, LOGSOURCE)

                Select Case templateFormat.ToLower
                    Case "raw"
                        _templateOut &= processElement(element)
                    Case "txt"
                        ' Replaces every identical copy of the tag text at once, so a later match
                        ' of the same text has nothing left to replace.
                        _templateOut = _templateOut.Replace(tplElement.ToString, processElement(element))
                End Select

            Next

            ' Repeats until no tag pattern remains, which is how nested elements get resolved from
            ' the inside out. The call passes no template because "txt" mode works on
            ' _templateOut.
            If System.Text.RegularExpressions.Regex.Matches(_templateOut, REGEX_FULL_TEMPLATE_TAG, System.Text.RegularExpressions.RegexOptions.IgnoreCase).Count > 0 And templateFormat <> "raw" Then
                mySYS.log.addlog("Recursive Call", clsLog2.Level.DEBUG, LOGSOURCE)
                _templateOut = processElements()
            End If

            If templateFormat.ToLower = "raw" Then
                _templateOut = Text.RegularExpressions.Regex.Replace(_templateOut, "[\n\r]+", "")
            End If

            Return _templateOut

        Catch ex As Exception
            mySYS.log.addlog("Error processing template: " & vbNewLine & Err.GetException().ToString(), clsLog2.Level.FATAL, LOGSOURCE)
            mySYS.log.addlog("Last Element: " & thisElement, clsLog2.Level.FATAL, LOGSOURCE)
            Return "TEMPLATE ERROR"
        End Try
    End Function

    Private Function processInvalidElements(template As String) As String
        Dim _retval As String = template
        On Error GoTo err_

        mySYS.log.addlog("Processing invalid elements", clsLog2.Level.DEBUG, LOGSOURCE)
        Dim invalidRegex As String = "<.*>{1}"
        For Each badElement As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(template, invalidRegex)
            mySYS.log.addlog(String.Format("Invalid element found: {0} Deleting...", badElement.ToString), clsLog2.Level.DEBUG, LOGSOURCE)
            _retval = Text.RegularExpressions.Regex.Replace(_retval, badElement.ToString, "")
        Next
        Return _retval

err_:
        mySYS.log.addlog("Error processing invalid elements: " & vbNewLine & Err.GetException().ToString(), clsLog2.Level.FATAL, LOGSOURCE)
        Resume Next
    End Function

    Private Function processElement(element As XElement) As String
        Dim _retval As String = ""
        Dim type As String
        Dim data As String
        ' With Resume Next, a failing statement is logged and skipped. _retval keeps its previous
        ' value and processing goes on with the next step.
        On Error GoTo err_
        mySYS.log.addlog("Processing element: " & element.ToString, clsLog2.Level.DEBUG, LOGSOURCE)
        data = element.Value
        type = element.Name.LocalName
        Select Case type.ToLower
            Case "caption"
                ' Attributes are handled in document order, so "text" has to come before "attr";
                ' the padding step works on whatever _retval holds at that point.
                For Each att As XAttribute In element.Attributes
                    Select Case att.Name
                        Case "text"
                            _retval = att.Value
                            mySYS.log.addlog(String.Format("Text In: {0}", _retval), clsLog2.Level.DEBUG, LOGSOURCE)
                        Case "attr"
                            ' Only the first letter and fill character count. For example, "R,-"
                            ' right-aligns with dashes and "L,." left-aligns with dots.
                            Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(att.Value, "(L|C|R),(\s|\-|\.)")
                            Dim attAlign As String = m.Groups(1).ToString()
                            Dim attChar As String = m.Groups(2).ToString()
                            Dim attTextIn As String = _retval
                            ' A group that did not match gives "", and "" = Nothing is True in VB.
                            ' So an absent or unmatched attr means centre alignment padded with
                            ' spaces.
                            attAlign = If(attAlign = Nothing, "C", attAlign)
                            attChar = If(attChar = Nothing, " ", attChar)
                            Select Case attAlign
                                Case "R"
                                    _retval = StrDup(templateWidth - attTextIn.Length, attChar) & attTextIn
                                Case "L"
                                    _retval = attTextIn & StrDup(templateWidth - attTextIn.Length, attChar)
                                Case "C"
                                    ' Any odd remainder is dropped. With width 24 and a
                                    ' 5-character text, attCenter = Int(19 / 2) = 9, so the result
                                    ' is 9 + 5 + 9 = 23 characters.
                                    Dim attCenter As Integer = CInt(Int((templateWidth - attTextIn.Length) / 2))
                                    _retval = StrDup(attCenter, attChar) & attTextIn & StrDup(attCenter, attChar)
                            End Select
                            mySYS.log.addlog(String.Format("Attr: {0} Text In: {1} Text Out. {2}", att.Value, attTextIn, _retval), clsLog2.Level.DEBUG, LOGSOURCE)
                    End Select
                Next

            Case "output"
                ' Steps run in attribute order, so "value" comes first and each later step
                ' (format, prefix, pad, cut) acts on the result so far.
                For Each att As XAttribute In element.Attributes
                    Select Case att.Name
                        Case "value"
                            mySYS.log.addlog("processing value...", clsLog2.Level.DEBUG, LOGSOURCE)
                            _retval = processFunction(att.Value)
                            mySYS.log.addlog(String.Format("Value In: {0} Value Out: {1}", att.Value, _retval), clsLog2.Level.DEBUG, LOGSOURCE)
                        Case "format"
                            mySYS.log.addlog(String.Format("Format: {0}", att.Value), clsLog2.Level.DEBUG, LOGSOURCE)
                            Dim format As String = att.Value
                            ' The implicit string-to-Double conversion follows the current
                            ' culture. For example, 12.345 with format "0.0" becomes 12.3 with the
                            ' culture's decimal sign.
                            Dim val As Double = _retval
                            _retval = val.ToString(format)
                            mySYS.log.addlog(String.Format("Format: {0}({1}) = {2}", format, val, _retval), clsLog2.Level.DEBUG, LOGSOURCE)
                        Case "prefix"
                            Dim vprefix As String = processVariables(att.Value)
                            _retval = vprefix & _retval
                            mySYS.log.addlog(String.Format("Prefix In: {0} Value Out: {1}", att.Value, _retval), clsLog2.Level.DEBUG, LOGSOURCE)
                        Case "suffix"
                            Dim vsuffix As String = processVariables(att.Value)
                            _retval &= vsuffix
                            mySYS.log.addlog(String.Format("Suffix In: {0} Value Out: {1}", att.Value, _retval), clsLog2.Level.DEBUG, LOGSOURCE)
                        Case "padleft"
                            _retval = _retval.PadLeft(CInt(att.Value))
                            mySYS.log.addlog(String.Format("Pad left value: {0} Out: ""{1}""", att.Value, _retval), clsLog2.Level.DEBUG, LOGSOURCE)
                        Case "padright"
                            _retval = _retval.PadRight(CInt(att.Value))
                            mySYS.log.addlog(String.Format("Pad right value: {0} Out: ""{1}""", att.Value, _retval), clsLog2.Level.DEBUG, LOGSOURCE)
                        Case "left"
                            Dim _valLen As Integer = _retval.Length
                            ' Text is cut only when it is longer than the limit. For example,
                            ' "ABCDEF" with left="3" gives "ABC", and shorter text stays as it is.
                            If _valLen > CDbl(att.Value) Then
                                _retval = Left(_retval, CInt(att.Value))
                            End If
                            mySYS.log.addlog(String.Format("Left value: {0} Out: ""{1}""", att.Value, _retval), clsLog2.Level.DEBUG, LOGSOURCE)
                        Case "right"
                            Dim _valLen As Integer = _retval.Length
                            If _valLen > CDbl(att.Value) Then
                                _retval = Right(_retval, CInt(att.Value))
                            End If
                            mySYS.log.addlog(String.Format("Right value: {0} Out: ""{1}""", att.Value, _retval), clsLog2.Level.DEBUG, LOGSOURCE)
                    End Select
                Next
            Case "variable"
                ' The first definition of a name wins. A repeat only logs a warning and leaves the
                ' stored value unchanged.
                If Not (IsNothing(element.Attribute("name"))) And Not (IsNothing(element.Attribute("value"))) Then
                    If Not mySYS.PFPX.pfpxVars.ContainsKey(CStr(element.Attribute("name"))) Then
                        mySYS.PFPX.pfpxVars.Add(element.Attribute("name").Value, element.Attribute("value").Value)
                        mySYS.log.addlog(String.Format("Creating Variable {0} = {1}", element.Attribute("name").Value, element.Attribute("value").Value), clsLog2.Level.DEBUG, LOGSOURCE)
                    Else
                        mySYS.log.addlog(String.Format("Variable {0} already exists", element.Attribute("name").Value), clsLog2.Level.WARN, LOGSOURCE)
                    End If
                End If
            Case "if"
                If Not (IsNothing(element.Attribute("variable"))) Then
                    Dim ifVar As String = replaceVariables(element.Attribute("variable").Value)
                    If Not IsNothing(element.Attribute("equals")) Then
                        ' String.Equals compares ordinally and case-sensitively; Option Compare
                        ' Text does not change that. If both attributes are given, either test
                        ' passing emits the body.
                        If String.Equals(ifVar, CStr(element.Attribute("equals"))) Then
                            ' data is the element's concatenated text content.
                            _retval = data
                        End If
                    End If
                    If Not IsNothing(element.Attribute("notEquals")) Then
                        If Not String.Equals(ifVar, CStr(element.Attribute("notEquals"))) Then
                            _retval = data
                        End If
                    End If
                End If
            Case "trim"
                Dim isEmpty = Text.RegularExpressions.Regex.Replace(data, "\s", "").Length = 0
                If isEmpty Then
                    ' Returning Nothing makes String.Replace in the caller remove the tag
                    ' entirely.
                    _retval = Nothing
                    mySYS.log.addlog(String.Format("Trimming..."), clsLog2.Level.DEBUG, LOGSOURCE)
                Else
                    _retval = data
                End If
            Case Else
                mySYS.log.addlog(String.Format("Unknown element: {0}", element.ToString), clsLog2.Level.WARN, LOGSOURCE)
                ' Unknown element names produce an empty string, so the tag disappears from the
                ' output.
                Return ""
        End Select

        Return _retval

err_:
        mySYS.log.addlog("Error processing element: " & vbNewLine & Err.GetException().ToString(), clsLog2.Level.FATAL, LOGSOURCE)
        Resume Next
    End Function

    Private Function processFunction(strVal As String) As String
        On Error GoTo err_
        Dim _retval As String = strVal
        ' Only the first match is used. "name(expr)" fills groups 1 and 2, and a bare expression
        ' fills group 3. Variables are written as bare names here, not as ${name}.
        Dim myMatch As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(strVal, REGEX_ARITHMETIC_FUNC)
        If myMatch.Success Then
            If myMatch.Groups(1).Success Then
                mySYS.log.addlog("Function: " & myMatch.Groups(1).Value, clsLog2.Level.DEBUG, LOGSOURCE)
                Dim f As String = myMatch.Groups(1).Value
                Dim mathOp As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(myMatch.Groups(2).Value, REGEX_ARITHMETIC_OPS)
                Dim vars As Text.RegularExpressions.MatchCollection = Text.RegularExpressions.Regex.Matches(myMatch.Groups(2).Value, REGEX_VAR_FUNC)
                Select Case f
                    Case "round"
                        _retval = doArithmetics(myMatch.Groups(2).Value, mathOp.Success)
                        ' Math.Round to 0 digits rounds midpoints to even: 2.5 gives 2 and 3.5
                        ' gives 4.
                        _retval = Math.Round(convert2local(_retval), 0)
                    Case "lb"
                        _retval = doArithmetics(myMatch.Groups(2).Value, mathOp.Success)
                        _retval = kg2lb(convert2local(_retval))
                    Case "concat"
                        ' Only the "+" operator joins. For example, "concat(a+b)" appends the
                        ' value of a to the value of b with nothing in between.
                        If mathOp.Value = "+" Then
                            Dim _valconcat As String = ""
                            For Each tplVar As Text.RegularExpressions.Match In vars
                                _valconcat &= replaceVariables(tplVar.Value)
                            Next
                            _retval = _valconcat
                        Else
                            mySYS.log.addlog("Invalid concatenation: " & strVal, clsLog2.Level.ERROR, LOGSOURCE)
                            _retval = ""
                        End If
                    Case Else
                        mySYS.log.addlog("INVALID FUNCTION: " & f, clsLog2.Level.ERROR, LOGSOURCE)
                        _retval = ""
                End Select
            Else
                Dim mathOp As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(myMatch.Groups(3).Value, REGEX_ARITHMETIC_OPS)
                Dim vars As Text.RegularExpressions.MatchCollection = Text.RegularExpressions.Regex.Matches(myMatch.Groups(3).Value, REGEX_VAR_FUNC)
                _retval = doArithmetics(myMatch.Groups(3).Value, mathOp.Success)
            End If
        Else
            mySYS.log.addlog("Invalid output value: " & strVal, clsLog2.Level.ERROR, LOGSOURCE)
        End If

        Return _retval

err_:
        mySYS.log.addlog("Error processing function: " & vbNewLine & Err.GetException().ToString(), clsLog2.Level.FATAL, LOGSOURCE)
        Resume Next
    End Function

    Private Function doArithmetics(opTemplate As String, defined As Boolean) As String
        Try
            Dim _retval As String = ""
            If defined Then
                Dim mathOp As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(opTemplate, REGEX_ARITHMETIC_OPS)
                Dim vars As Text.RegularExpressions.MatchCollection = Text.RegularExpressions.Regex.Matches(opTemplate, REGEX_VAR_FUNC)

                ' Each name is replaced at its own place, from the last back, so a name inside a longer
                ' name and numeric constants (as in "a/1000") stay whole.
                For Each tplVar As Text.RegularExpressions.Match In vars.Cast(Of Text.RegularExpressions.Match).Reverse
                    If Not IsNumeric(tplVar.Value) Then opTemplate = opTemplate.Remove(tplVar.Index, tplVar.Length).Insert(tplVar.Index, CStr(replaceVariables(tplVar.Value)))
                Next

                If mathOp.Success Then
                    ' Only vals(0) and vals(1) are used, so each expression holds one operation.
                    ' For example, "a*b" with a=2 and b=3 gives "6".
                    Dim vals() = opTemplate.Split(mathOp.Value)
                    Dim result As Double
                    Select Case mathOp.Value
                        Case "+"
                            ' Operands are read with "." or "," as decimal sign, whatever the culture.
                            result = convert2local(vals(0)) + convert2local(vals(1))
                            _retval = result.ToString
                        Case "-"
                            result = convert2local(vals(0)) - convert2local(vals(1))
                            _retval = result.ToString
                        Case "/"
                            result = convert2local(vals(0)) / convert2local(vals(1))
                            _retval = result.ToString()
                        Case "*"
                            result = convert2local(vals(0)) * convert2local(vals(1))
                            _retval = result.ToString()
                        Case Else
                            mySYS.log.addlog("Invalid arithmetic opperand: " & opTemplate, clsLog2.Level.ERROR, LOGSOURCE)
                    End Select

                    mySYS.log.addlog(String.Format("Operation: {0} {1} {2} = {3}", vals(0), mathOp, vals(1), _retval), clsLog2.Level.DEBUG, LOGSOURCE)
                End If

            Else
                _retval = CStr(replaceVariables(opTemplate))
            End If
            Return _retval
        Catch ex As Exception
            mySYS.log.addlog("doArithmetics: " & ex.ToString, clsLog2.Level.FATAL, LOGSOURCE)
            ' Any parse or arithmetic failure yields "0" as the result.
            Return 0
        End Try
    End Function

    Private Function replaceVariables(varName As String)
        On Error GoTo err_
        Dim _variable As String = varName
        ' Takes a bare key without ${}. A known key yields its value, and an unknown key yields
        ' "".
        If templateVars.ContainsKey(varName) Then
            mySYS.log.addlog(String.Format("Variable {0} = {1}", varName, templateVars.Item(varName)), clsLog2.Level.DEBUG, LOGSOURCE)
            _variable = Text.RegularExpressions.Regex.Replace(_variable, varName, templateVars.Item(varName))
        Else
            mySYS.log.addlog(String.Format("Variable {0} not found", varName), clsLog2.Level.WARN, LOGSOURCE)
            _variable = Text.RegularExpressions.Regex.Replace(_variable, varName, "")
        End If
        Return _variable

err_:
        mySYS.log.addlog("Error parsing var: " & vbNewLine & Err.GetException().ToString(), clsLog2.Level.FATAL, LOGSOURCE)
        Resume Next
    End Function

    Private Function processVariables(str As String) As String
        On Error GoTo err_
        Dim _retval As String = str
        Dim varMatches As Text.RegularExpressions.MatchCollection = Text.RegularExpressions.Regex.Matches(str, REGEX_VAR)

        If varMatches.Count = 0 Then
            mySYS.log.addlog("No variables found.", clsLog2.Level.DEBUG, LOGSOURCE)
            Return _retval
        End If

        mySYS.log.addlog("Multiple variables found.", clsLog2.Level.DEBUG, LOGSOURCE)
        Dim varName As String = ""
        For Each varMatch As Text.RegularExpressions.Match In varMatches
            varName = varMatch.Groups.Item(1).ToString()
            If templateVars.ContainsKey(varName) Then
                mySYS.log.addlog(String.Format("Variable {0} = {1}", varName, templateVars.Item(varName)), clsLog2.Level.DEBUG, LOGSOURCE)
                ' For example, "FL${alt}" with alt=350 gives "FL350". A name repeated in the text
                ' is replaced everywhere on its first pass, so later passes find nothing.
                _retval = Text.RegularExpressions.Regex.Replace(_retval, "\$\{" & varName & "\}", templateVars.Item(varName))
            Else
                mySYS.log.addlog(String.Format("Variable {0} not found", varName), clsLog2.Level.WARN, LOGSOURCE)
                _retval = Text.RegularExpressions.Regex.Replace(_retval, "\$\{" & varName & "\}", "")
            End If
        Next

        mySYS.log.addlog(String.Format("In: {0} Out: {1}", str, _retval), clsLog2.Level.DEBUG, LOGSOURCE)
        Return _retval

err_:
        mySYS.log.addlog("Error processing vars: " & vbNewLine & Err.GetException().ToString(), clsLog2.Level.FATAL, LOGSOURCE)
        Resume Next
    End Function


End Class
