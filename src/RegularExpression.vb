Imports System.Text
Imports AlveZa.Components.Communications
Imports AlveZa.Components.Tags
Imports DataservData
Imports AlveZa.Global
Imports AlveZa.My
Imports AlveZa.Resources
Imports DataservCustmizations = AlveZa.GlobalCustomizations.GlobalCustomizations
Imports DataservNeighborhood
Imports DataservPLC
Imports DataservPLC.Transport.Modbus
Imports DataservParseEngine
Imports AlveZa.Components.Communications.Integration.ExactPro.Data
Imports DataservSampling
Imports DataservCycle
Imports DataservCycle.Recipe.Unique

''' <summary>
''' Evaluates text expressions against the application's runtime objects and returns either an
''' object or formatted text. Parse is the entry point. It sends a string to a named function
''' written as NAME(args), to an infix comparison, to a leading '!', or to a '::'-separated path
''' that parseVal walks. The function handlers call Parse again on each argument, so expressions
''' nest to any depth. ExpandInserts fills '%%expr%%' and '%%expr|format%%' placeholders in free
''' text by calling Parse for each one, and the lookup and query functions use it to build message
''' and SQL text. The module keeps no state of its own between calls; everything is read from the
''' global collections named by the path keys.
''' </summary>
Module RegularExpression
    ''' <summary>
    ''' Expands '%%...%%' placeholders without doubling single quotes, for lookup and display text;
    ''' the query functions call ExpandInserts with quote doubling instead.
    ''' </summary>
    Function ParseInserts(sBaseText As String) As String
        Return ExpandInserts(sBaseText, False)
    End Function

    ''' <summary>
    ''' Consumes sBaseText from the front, one placeholder per pass. Each pass copies the text
    ''' before the opening '%%', cuts out the expression up to the closing '%%', evaluates it with
    ''' Parse and appends the formatted result. The loop ends when no marker is left. Markers must
    ''' come in pairs: an opening '%%' with no closing one gives Mid a negative length, which
    ''' raises.
    ''' </summary>
    Private Function ExpandInserts(sBaseText As String, escapeQuotes As Boolean) As String
        Dim sb As StringBuilder = New StringBuilder("")
        ' encounter is always 1, so Mid(sBaseText, 1, firstEncounter) copies exactly the
        ' characters before the marker: IndexOf is 0-based while Mid is 1-based.
        Dim encounter As Integer = 1
        While sBaseText.Length <> 0
            Dim firstEncounter As Integer = sBaseText.IndexOf("%%")
            If firstEncounter <> -1 Then
            Else
                sb.Append(sBaseText)
                sBaseText = ""
                Continue While
            End If
            ' Example: for 'Lot %%LITERAL::42%% ok', firstEncounter is 4, so 'Lot ' is appended
            ' and the remainder starts at 1-based position 7, giving 'LITERAL::42%% ok'.
            sb.Append(Mid(sBaseText, encounter, firstEncounter - encounter + 1))
            sBaseText = Mid(sBaseText, firstEncounter + 3, sBaseText.Length - firstEncounter - 2)
            ' The closing marker is found in the remainder, so the text up to it, 'LITERAL::42' in
            ' the example, is the expression. Skipping two characters past it leaves ' ok' for the
            ' next pass.
            Dim secondEncounter As Integer = sBaseText.IndexOf("%%")
            Dim sThisPart As String = Mid(sBaseText, 1, secondEncounter)
            Dim sThisFormat As String = "{0}"
            ' The text after the first '|' becomes a composite format item, so 'expr|N2' formats
            ' with '{0:N2}'. Only the part between the first and second '|' is used.
            If sThisPart.Contains("|") Then
                Dim vals = sThisPart.Split("|")
                sThisPart = vals(0)
                sThisFormat = "{0:" & vals(1) & "}"
            End If
            sBaseText = Mid(sBaseText, secondEncounter + 3, sBaseText.Length - secondEncounter - 2)
            ' LITERAL paths return strings, and String.Format ignores a format specifier on a
            ' string. '%%LITERAL::42|D5%%' therefore still gives '42'; a specifier only takes
            ' effect on numbers, dates and similar values.
            Dim oThisVal = Parse(sThisPart)
            Dim sFormatted As String = Nothing
            ' Types are matched exactly with GetType, so a value of any other type, including a
            ' subclass of these, leaves sFormatted Nothing and the placeholder disappears from the
            ' output. The placeholder must resolve to an object, since GetType is called on the
            ' result.
            Select Case oThisVal.GetType()
                Case GetType(Tag)
                    sFormatted = String.Format(sThisFormat, CType(oThisVal, Tag).Value)
                Case GetType(String)
                    sFormatted = String.Format(sThisFormat, oThisVal)
                Case GetType(Int64), GetType(Int32), GetType(Int16), GetType(Single), GetType(Double), GetType(Decimal), GetType(DateTime), GetType(Boolean)
                    sFormatted = String.Format(sThisFormat, oThisVal)
                Case GetType(DataservEnvironmentItem)
                    sFormatted = String.Format(sThisFormat, CType(oThisVal, DataservEnvironmentItem).Value)
                Case GetType(ScanItem)
                    sFormatted = String.Format(sThisFormat, CType(oThisVal, ScanItem).Value)
            End Select
            If sFormatted IsNot Nothing Then
                ' Doubling single quotes lets an inserted value sit inside a SQL string literal
                ' built by RunQuery or RunQuickQuery.
                If escapeQuotes Then sFormatted = sFormatted.Replace("'", "''")
                sb.Append(sFormatted)
            End If

        End While
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Calls Parse with no default, so text that is neither a function, a comparison nor a '::'
    ''' path yields Nothing.
    ''' </summary>
    Public Function FuncParse(str As String) As Object
        Dim def As Object
        def = Parse(str)
        Return def
    End Function

    'Top-level parsing function. Takes the full parse string and an optional default value, and pattern matches 
    'the parse string against the needed datatypes for conversion.
    Function Parse(str As String, Optional objDefault As Object = Nothing) As Object

        ' A Nothing input returns Nothing before objDefault is considered, so the default is never
        ' returned for it.
        If str Is Nothing Then
            Return Nothing
        End If
        Dim holder As Object = Nothing                             'Holds the specified value of the parse
        Dim command As String = ""                                 'Holds the base of each command to test against
        ' Scans left to right, and the first special character decides the route. '(' makes the
        ' characters read so far the function name. Any of < > = & | ^ sends the whole string to
        ' ParseExp, and '!' sends it to parseNot. 'ADD(LITERAL::1,LITERAL::2)' is therefore a
        ' call, while 'LITERAL::1=LITERAL::1' is a comparison. Operator characters inside a call's
        ' parentheses are never seen here, because '(' returns first.
        For i As Integer = 0 To str.Length - 1
            Select Case str.Chars(i)
                Case "("
                    'Get the parentheses component of the function (the passed values to be parsed for this particular function)
                    'Then parse all of these function arguments and run the function
                    Dim funArgs As String = str.Substring(str.IndexOf("(") + 1, str.Length - str.IndexOf("(") - (str.Length - str.LastIndexOf(")")) - 1)
                    ' funArgs spans from the first '(' to the last ')' in the string, so any text
                    ' after the call must not contain ')'.
                    Dim retval = parseFunc(command, funArgs)
                    'Because the function may have failed for the context because of something in practice like the tag is un-populated, say its too early to ask for the scannedValue, then the command+funArgs will not uniquely define the parse string.
                    'by checking that there is something extra after the arguments of the current function, we know that we have not successfully parsed the string yet and should try again.
                    If (command.Length + funArgs.Length + 2) < str.Length Then
                        ' Example: for 'ADD(LITERAL::1,LITERAL::2)::SPECIAL::VALUE', command is 3
                        ' characters and funArgs 21, and 3 + 21 + 2 = 26 is less than the length
                        ' of 43. The sum 3 is spliced in to give 'LITERAL::3::SPECIAL::VALUE',
                        ' which parseVal then reads. A Tag or ScanItem is reduced to its value
                        ' first so that its value text is what gets spliced.
                        If TypeOf (retval) Is Tag Then
                            retval = retval.value
                        ElseIf TypeOf (retval) Is ScanItem Then
                            retval = retval.value
                        Else
                            retval = retval
                        End If
                        ' The remaining text keeps its leading '::', so the spliced string
                        ' continues as a path. A value containing '::' would shift the key/param
                        ' pairs.
                        Return Parse(String.Format("LITERAL::{0}{1}", retval, str.Substring(command.Length + funArgs.Length + 2)))

                    Else
                        Return retval
                    End If

                ' If ParseExp raises, for example because an operand resolved to Nothing, control
                ' jumps to Skip. There a string containing '::' is read as a single path, with the
                ' operator characters becoming part of the params.
                Case "<", ">", "=", "&", "|", "^"
                    Try
                        Return ParseExp(str)
                    Catch ex As Exception
                        GoTo Skip
                    End Try
                ' Example: '!LITERAL::1=LITERAL::1' reaches here at index 0. parseNot evaluates
                ' the comparison and returns False.
                Case "!"
                    Return parseNot(str)
            End Select
            command &= str.Chars(i)
        Next
Skip:
        ' Anything without '::' and without a special character, such as a bare word 'abc',
        ' returns objDefault, which is Nothing unless the caller gave a default.
        If str.Contains("::") Then
            Return parseVal(str)
        Else
            holder = objDefault
        End If
        Return holder
    End Function

    ''' <summary>
    ''' Arguments are split at top-level commas but not evaluated here. Each handler parses its own
    ''' arguments, which lets IIF evaluate only one branch and lets QUERY receive raw SQL text.
    ''' Names are compared upper-cased and trimmed, and an unknown name returns Nothing rather than
    ''' raising.
    ''' </summary>
    Public Function parseFunc(funName As String, S0 As String) As Object
        Dim oHolder As Object = Nothing
        Dim args As String() = SplitFunctionArgs_WithBuilder(S0)
        Select Case funName.ToUpper.Trim()
            Case "QUERY"
                Return RunQuery(args)
            Case "QUICKQUERY"
                Return RunQuickQuery(args)
            Case "CACHEDRESULT"
                Return CachedResult(args)
            Case "IIF"
                Return runIIF(args)
            Case "ADD", "SUB", "MULTI", "DIV", "FLOOR", "CEILING", "MOD", "ABS", "BITATPOS"
                Return runMath(funName, args)
            Case "CONCAT", "LENGTH", "LEFT", "RIGHT", "MID", "INDEXOF", "DRARIVIACHECKDIGIT", "BINARYCONCAT", "ASCII", "BYTESTRINGTOBYTES"
                Return runString(funName, args)
            Case "IN"
                Return runIn(args)
            Case "AND", "OR", "XOR"
                Return runLogic(funName, args)
            Case "EQUAL", "EQUALS", "GREATERTHAN", "LESSTHAN", "NOTEQUAL", "NOTEQUALS", "GREATERTHANOREQUAL", "GREATERTHANOREQUALS", "LESSTHANOREQUAL", "LESSTHANOREQUALS"
                Return runExp(funName, args)
            Case "FORMAT"
                Return runFormat(args)
            Case "FENDENOBINCONVERT"
                Return FendenoBINConvert(args)
            Case "TAGEXISTS"
                Return runTagExists(args)
            Case "LOOKUP"
                Return runLookup(args)
            Case "ISTRUE"
                Return RunTruthCheck(args)
            Case "PARSE"
                ' PARSE evaluates twice: the first result is converted to a string, and that
                ' string is parsed again as an expression.
                Dim parseMe = Parse(args(0))
                Return Parse(parseMe)
            Case Else
                Return oHolder
        End Select
    End Function

    ''' <summary>
    ''' Environment items and tags are judged by their Value, anything else by its own ToString. The
    ''' upper-cased text counts as true only when it is '-1', '1' or 'TRUE', so Boolean True and the
    ''' integer -1 pass, while '2' or 'YES' do not. An argument that resolves to Nothing gives
    ''' False.
    ''' </summary>
    Public Function RunTruthCheck(args As String()) As Boolean
        Dim oPar1 = Parse(args(0))
        If IsNothing(oPar1) Then
            Return False
        Else
            Dim rVal As Object
            Select Case oPar1.GetType()
                Case GetType(DataservEnvironmentItem)
                    Dim oEnvItm = CType(oPar1, DataservEnvironmentItem)
                    rVal = oEnvItm.Value.ToString.ToUpper
                Case GetType(Tag)
                    Dim oTag = CType(oPar1, Tag)
                    rVal = oTag.Value.ToString.ToUpper
                Case Else
                    rVal = oPar1.ToString.ToUpper
            End Select
            Return rVal IsNot Nothing AndAlso (rVal = "-1" OrElse rVal = "1" OrElse rVal = "TRUE")
        End If
    End Function

    ''' <summary>
    ''' Any argument that resolves to a non-Nothing object counts as existing, whether it is a Tag
    ''' or not.
    ''' </summary>
    Public Function runTagExists(args As String()) As Boolean
        Dim exists As Boolean = False
        Dim oPar1 = Parse(args(0))
        If IsNothing(oPar1) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Handles two forms. With one argument, that argument must resolve to a Tag, which is looked
    ''' up directly. With two arguments, the first gives an identifier (a tag's FullName or a
    ''' string) and the second a numeric key (a tag's value, a string parsed as Double, or any other
    ''' parsed value), converted to Decimal for the lookup. Found text containing '%%' is expanded
    ''' with ParseInserts. The result is '' when the lookup finds nothing or the argument count is
    ''' neither 1 nor 2, and 'Parse Failure' when an argument does not resolve or anything raises.
    ''' </summary>
    Public Function runLookup(args() As String) As String
        Dim retval As String = ""
        Try
            If args.Count = 1 Then
                Dim oTag As Object = Nothing
                Try
                    ' With a default of '', a bare word parses to '' rather than Nothing; it is
                    ' not a Tag, so it ends in 'Parse Failure'.
                    Dim oParse As Object = Parse(args(0), "")
                    If TypeOf oParse Is Tag Then
                        oTag = oParse
                    End If
                Catch ex As Exception
                    oTag = Nothing
                End Try
                If oTag IsNot Nothing Then
                    Dim lookupResult As LookupState = AllDataservLookups.LookupValue(CType(oTag, Tag))
                    If lookupResult IsNot Nothing Then
                        If lookupResult.BaseText.Contains("%%") Then
                            retval = ParseInserts(lookupResult.BaseText)
                        Else
                            retval = lookupResult.BaseText
                        End If
                    End If
                Else
                    retval = "Parse Failure"
                End If
            ElseIf args.Count = 2 Then
                Dim sIdentifier As String = Nothing
                Try
                    ' Here a bare word parses to '', which is a String, so it becomes an empty
                    ' identifier rather than a failure.
                    Dim oParse As Object = Parse(args(0), "")
                    If TypeOf oParse Is Tag Then
                        sIdentifier = CType(oParse, Tag).FullName
                    ElseIf TypeOf oParse Is String Then
                        sIdentifier = CType(oParse, String)
                    End If
                Catch ex As Exception
                    sIdentifier = Nothing
                End Try
                Dim dIdentifier As Object = Nothing
                Try
                    Dim oParse As Object = Parse(args(1), "")
                    If TypeOf oParse Is Tag Then
                        dIdentifier = CType(oParse, Tag).value
                    ElseIf TypeOf oParse Is String Then
                        ' A string that is not a number makes Double.Parse raise. The catch then
                        ' leaves dIdentifier Nothing, and the result is 'Parse Failure'.
                        dIdentifier = Double.Parse(oParse)
                    Else
                        dIdentifier = oParse
                    End If
                Catch ex As Exception
                    dIdentifier = Nothing
                End Try
                If Not sIdentifier Is Nothing AndAlso Not dIdentifier Is Nothing Then
                    Dim lookupResult As LookupState = AllDataservLookups.LookupValue(sIdentifier, CType(dIdentifier, Decimal))
                    If lookupResult IsNot Nothing Then
                        If lookupResult.BaseText.Contains("%%") Then
                            retval = ParseInserts(lookupResult.BaseText)
                        Else
                            retval = lookupResult.BaseText
                        End If
                    End If
                Else
                    retval = "Parse Failure"
                End If
            End If
        Catch ex As Exception
            ' Failures outside the per-argument catches, such as the Decimal conversion or the
            ' lookup itself, are logged at Info level and turned into 'Parse Failure'.
            AllDataservLog.AddLogItem(String.Format("Failed to parse runLookup with '{0}'", String.Join(",", args)), LogItem.DataservEvents.ParseValueException, ex.Message, ex.StackTrace, LogLevel.Info)
            retval = "Parse Failure"
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Builds a bit string from one bit of each '|'-separated source. A piece containing '::' is
    ''' resolved first; each piece is then treated as an integer and masked with 2^bit. The first
    ''' source gives the leftmost character, and the string is padded with '0' on the right before
    ''' Legacy_Bin2Dec receives it. Example: sources '5|2' with bit 0 give '1' (5 And 1) and '0' (2
    ''' And 1), so '10' is padded to '1000000000000000'.
    ''' </summary>
    Public Function FendenoBINConvert(args As String()) As Object
        Dim retBin As String = ""
        Dim strBinOrg() As String = Split(args(0), "|")
        Dim intBinBit As Integer = args(1)

        For intI As Integer = 0 To strBinOrg.Count - 1
            If strBinOrg(intI).Contains("::") Then strBinOrg(intI) = Parse(strBinOrg(intI))
            Dim blnBitVal As Boolean = strBinOrg(intI) And Math.Pow(2, intBinBit)
            retBin = (retBin & If(blnBitVal, "1", "0"))
        Next
        ' The loop runs from the current length to 15, filling up to 16 characters; a string
        ' already 16 or more characters long gets no padding.
        For intI As Integer = retBin.Length To 15
            retBin = retBin & "0"
        Next
        Return Legacy_Bin2Dec(retBin)
    End Function

    ''' <summary>
    ''' Joins the elements from startIndex onward with no separator, so top-level commas removed by
    ''' the argument split are not restored. Example: 'SELECT a' and ' b FROM x' join to 'SELECT a b
    ''' FROM x'. A Nothing array gives Nothing, and a startIndex past the end gives ''.
    ''' </summary>
    Public Function ConcatArray(array() As String, startIndex As Integer) As Object
        If array Is Nothing Then Return Nothing
        Dim retval = ""
        For i As Integer = startIndex To array.Length - 1
            retval = retval & array(i)
        Next
        Return retval
    End Function

    ''' <summary>
    ''' The first argument names a table in AllDataservTables whose Database runs the query. Every
    ''' later argument is rejoined with ConcatArray, and '%%' placeholders are expanded with single
    ''' quotes doubled. The result is the first column of the first row as text, or Nothing for an
    ''' empty result. A missing table or a table without a database raises
    ''' InvalidOperationException.
    ''' </summary>
    Public Function RunQuickQuery(args() As String) As Object
        Dim lookupTable As String = (args(0))
        Dim customQuery As String = ExpandInserts(ConcatArray(args, 1), True)
        Dim oTable As DataservData.Table = AllDataservTables(lookupTable)
        If oTable Is Nothing Then Throw New InvalidOperationException("Table '" & lookupTable & "' does not exist")
        If oTable.Database Is Nothing Then Throw New InvalidOperationException("Table '" & lookupTable & "' database not defined")
        Dim ds As DataSet = oTable.Database.QuickQuery(customQuery)
        If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
            Return Nothing
        Else
            Return ds.Tables(0).Rows(0)(0).ToString
        End If
    End Function

    ''' <summary>
    ''' Arguments are the table, the column name, the row index, and then query text from the fourth
    ''' argument on, built as in RunQuickQuery. The table name only chooses which database runs the
    ''' query. Only an empty result returns Nothing; otherwise the row index and column name are
    ''' read as given, so both must exist in the result set.
    ''' </summary>
    Public Function RunQuery(args() As String) As Object
        Dim lookupTable As String = (args(0))
        Dim lookupField As String = args(1)
        ' The row index text is converted implicitly to Integer, and a non-numeric value raises.
        Dim lookupResultRow As Integer = args(2)
        Dim customQuery As String = ExpandInserts(ConcatArray(args, 3), True)

        Dim ds As DataSet = AllDataservTables(lookupTable).Database.QuickQuery(customQuery)
        If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then
            Return Nothing
        Else
            Return ds.Tables(0).Rows(lookupResultRow)(ds.Tables(0).Columns(lookupField).Ordinal).ToString
        End If
    End Function

    ''' <summary>
    ''' Takes three arguments: the lookup identifier, the field name and a default. Each is resolved
    ''' with Parse and unwrapped from a Tag or ScanItem. The result is the MappingValue of the
    ''' newest matching FieldMappingSystemTable row by InsertDate, or the default when no row
    ''' matches. It is 'Server Unavailable' when the table is not configured or either key is empty,
    ''' and 'Invalid' when the query raises.
    ''' </summary>
    Function CachedResult(args() As String) As String
        Dim FieldMapTable As String = "FieldMappingSystemTable"
        'Will do a check against the local database Cached Results, looking for the most recent entry of the lookup value
        'that matches the requested parameter idenfier
        '2 possible parameters the first being the LookupValue identifier and second being the lookup field identifier
        Dim LookupValue As String = ""
        ' Each argument is read inside its own Try, so a missing argument (index out of range) or
        ' a failed parse becomes '' instead of ending the call. A missing third argument therefore
        ' means a default of ''.
        Try
            Dim oParsed As Object = Parse(args(0), "")

            If TypeOf oParsed Is Tag Then
                LookupValue = oParsed.value
            ElseIf TypeOf oParsed Is ScanItem Then
                LookupValue = oParsed.value
            Else
                LookupValue = oParsed
            End If
        Catch ex As Exception
            LookupValue = ""
        End Try
        Dim FieldName As String = ""
        Try
            Dim oParsed As Object = Parse(args(1), "")

            If TypeOf oParsed Is Tag Then
                FieldName = oParsed.value
            ElseIf TypeOf oParsed Is ScanItem Then
                FieldName = oParsed.value
            Else
                FieldName = oParsed
            End If
        Catch ex As Exception
            FieldName = ""
        End Try
        Dim DefaultValue As String = ""
        Try
            Dim oParsed As Object = Parse(args(2), "")

            If TypeOf oParsed Is Tag Then
                DefaultValue = oParsed.value
            ElseIf TypeOf oParsed Is ScanItem Then
                DefaultValue = oParsed.value
            Else
                DefaultValue = oParsed
            End If
        Catch ex As Exception
            DefaultValue = ""
        End Try

        If AllDataservTables(FieldMapTable) Is Nothing OrElse String.IsNullOrEmpty(LookupValue) OrElse String.IsNullOrEmpty(FieldName) Then
            AllDataservLog.AddLogItem(String.Format("Could Not Process CachedResult of '{0}'. Default FieldMappingSystemTable is not configured.", String.Join(",", args)), LogItem.DataservEvents.DatabaseRequiredTableMissing, LogLevel.Info)
            Return "Server Unavailable"
        Else
            Try
                ' Both keys have single quotes doubled before they are placed inside the SQL
                ' string literals, and TOP 1 with descending InsertDate picks the latest entry.
                Dim sSavedValue As DataSet = AllDataservTables(FieldMapTable).Database.QuickQuery(String.Format("SELECT top 1 MappingValue from FieldMappingSystemTable WHERE FieldName='{0}' AND LookupIdentifier='{1}' ORDER BY InsertDate DESC", FieldName.Replace("'", "''"), LookupValue.Replace("'", "''")))
                If sSavedValue Is Nothing OrElse sSavedValue.Tables.Count = 0 OrElse sSavedValue.Tables(0).Rows.Count = 0 Then
                    Return DefaultValue
                Else
                    ' The cell comes back as an Object and is converted to String by the
                    ' function's return type.
                    Return sSavedValue.Tables(0).Rows(0)(0)
                End If
            Catch ex As Exception
                AllDataservLog.AddLogItem(String.Format("Could Not Process CachedResult of '{0}'. Default FieldMappingSystemTable is not configured.", String.Join(",", args)), LogItem.DataservEvents.DatabaseRequiredTableMissing, LogLevel.Info)
                Return "Invalid"
            End Try
        End If
    End Function

    ''' <summary>
    ''' Returns True when the first argument's text equals the text of any later argument, and stops
    ''' at the first match; a Tag is compared by its value's ToString. Candidates are parse
    ''' expressions too, so a constant needs a prefix such as LITERAL::. A bare word parses to
    ''' Nothing, and calling ToString on it raises. A first argument that is neither a Tag nor a
    ''' String raises NotImplementedException, but only when at least one candidate exists.
    ''' </summary>
    Public Function runIn(sArgs() As String) As Object
        Dim retVal As Boolean = False
        Dim oExp1 As Object = Parse(sArgs(0))
        For con As Integer = 1 To sArgs.Length - 1
            If TypeOf oExp1 Is Tag Then
                If CType(oExp1, Tag).value.ToString = Parse(sArgs(con)).ToString Then
                    retVal = True
                    Exit For
                End If
            ElseIf TypeOf oExp1 Is String Then
                If oExp1.ToString = Parse(sArgs(con)).ToString Then
                    retVal = True
                    Exit For
                End If
            Else
                Throw New NotImplementedException("Must implement type " & oExp1.GetType.ToString & "to 'IN' formula parsing.")
            End If
        Next
        Return retVal
    End Function

    'Mathematical parsing function. Will attempt to cast the parameters as decimals (will throw a fail exception for trying to parse a string) and return the resulting value. Assumes all values called are decimals
    Public Function runMath(op As String, sArgs() As String) As Object
        ' An operand whose own value, or whose tag's value, is a DateTime stays a DateTime. Every
        ' other operand is converted to Decimal. The second operand is read only when a second
        ' argument is given, so FLOOR, CEILING and ABS work with one argument while exp2 stays
        ' Nothing.
        Dim retval As Object = Nothing
        Dim exp1 As Object = Parse(sArgs(0))                        'Get the value of the first parameter
        If TypeOf exp1 Is Tag Then
            Dim oTag1 As Tag = CType(exp1, Tag)
            If TypeOf oTag1.Value Is DateTime Then
                exp1 = oTag1.Value
            Else
                exp1 = CType(CType(exp1, Tag).Value, Decimal)
            End If
        Else
            If Not TypeOf exp1 Is DateTime Then exp1 = CType(exp1, Decimal)
        End If
        Dim exp2 As Object                                          'Get the value of the second parameter if more than 1 value is passed
        If (sArgs.Length > 1) Then
            exp2 = Parse(sArgs(1))
            If TypeOf exp2 Is Tag Then
                Dim oTag2 As Tag = CType(exp2, Tag)
                If TypeOf oTag2.Value Is DateTime Then
                    exp2 = oTag2.Value
                Else
                    exp2 = CType(CType(exp2, Tag).Value, Decimal)
                End If
            Else
                If Not TypeOf exp2 Is DateTime Then exp2 = CType(exp2, Decimal)
            End If
        End If

        Select Case op.ToUpper.Trim()
            Case "ADD"
                Return exp1 + exp2
            Case "SUB"
                Return exp1 - exp2
            Case "MULTI"
                Return exp1 * exp2
            Case "DIV"
                ' When either side is 0, DIV returns 0 instead of raising, so
                ' DIV(LITERAL::0,LITERAL::5) and DIV(LITERAL::5,LITERAL::0) both give 0. Otherwise
                ' the division is Decimal, so 7 divided by 2 gives 3.5.
                If (exp1 = 0 Or exp2 = 0) Then
                    Return 0
                Else
                    Return exp1 / exp2
                End If
            Case "FLOOR"
                retval = Math.Floor(exp1)
            Case "CEILING"
                retval = Math.Ceiling(exp1)
            Case "MOD"
                retval = exp1 Mod exp2
            Case "ABS"
                retval = Math.Abs(exp1)
            Case "BITATPOS"
                ' Example: BITATPOS(LITERAL::2,LITERAL::5) masks 5 with 1<<2 = 4, giving 1, while
                ' position 1 masks 5 with 2, giving 0.
                retval = If(CBool(exp2 And 1 << exp1), 1, 0)          '1 if BIT ON at POSITION indicated by exp1 in exp2
            Case Else
        End Select
        Return retval
    End Function

    ''' <summary>
    ''' Every argument is resolved through Parse, and a Tag is replaced by its value's text, except
    ''' in LENGTH, ASCII and DRARIVIACHECKDIGIT, which use the parsed object itself. Some cases
    ''' return directly and the rest fall through to the final Return; an unknown name gives
    ''' Nothing.
    ''' </summary>
    Private Function runString(fun As String, sArgs() As String) As Object
        Dim retVal As Object = Nothing
        Select Case fun.ToUpper().Trim()
            Case "BINARYCONCAT"
                Dim retVal1 As String = ""
                For Each oArg As String In sArgs
                    Dim oTempResp As Object = Parse(oArg)
                    If TypeOf (oTempResp) Is Tag Then
                        ' Each value is prepended, so the first argument is the least significant
                        ' bit. Example: arguments 1, 1, 0 build '011', which is 3.
                        retVal1 = CType(oTempResp, Tag).value.ToString & retVal1
                    Else
                        retVal1 = oTempResp.ToString & retVal1
                    End If
                Next

                ' Strings longer than 16 characters are read as Int32, shorter ones as Int16. A
                ' 16-character string starting with '1' is read as two's complement, so
                ' '1000000000000000' gives -32768.
                If retVal1.Length > 16 Then
                    retVal = Convert.ToInt32(retVal1, 2)
                Else
                    retVal = Convert.ToInt16(retVal1, 2)
                End If

            Case "CONCAT"
                Dim retVal1 As String = ""
                For Each oArg As String In sArgs
                    Dim tTemp = Parse(oArg)
                    If TypeOf (tTemp) Is Tag Then
                        retVal1 = retVal1 & CType(tTemp, Tag).value.ToString
                    Else
                        retVal1 = retVal1 & tTemp.ToString
                    End If
                Next
                retVal = retVal1
            Case "LENGTH"
                ' Measures the parsed object's own ToString; a Tag is not unwrapped here.
                Dim retVal1 As String = Parse(sArgs(0)).ToString
                retVal = retVal1.Length
            Case "LEFT"
                Dim iPar1 As Object = Parse(sArgs(0))
                Dim iPar2 As Object = Parse(sArgs(1))
                Dim iNum As Integer
                Dim strWork As String = ""
                If TypeOf (iPar2) Is Tag Then
                    iNum = CInt(CType(iPar2, Tag).value)
                Else
                    iNum = CInt(iPar2)
                End If
                If TypeOf (iPar1) Is Tag Then
                    strWork = CType(iPar1, Tag).value.ToString
                Else
                    strWork = iPar1.ToString
                End If
                ' A negative count gives Nothing. A count larger than the text returns the whole
                ' text, as VB Left does.
                If iNum < 0 Then
                    Return Nothing
                Else
                    retVal = Left(strWork, iNum)
                End If
            Case "RIGHT"
                Dim iPar1 As Object = Parse(sArgs(0))
                Dim strWork As String = ""
                If TypeOf (iPar1) Is Tag Then
                    strWork = CType(iPar1, Tag).value.ToString
                Else
                    strWork = CStr(iPar1)
                End If
                ' The count is the parsed object, converted implicitly to Integer by Right.
                retVal = Right(strWork, Parse(sArgs(1)))
            Case "MID"
                'Check if we're dealing with a tag or a string
                Dim iPar1 As Object = Parse(sArgs(0))
                Dim strWork As String = ""
                If TypeOf (iPar1) Is Tag Then
                    strWork = CType(iPar1, Tag).Value.ToString
                Else
                    strWork = iPar1.ToString
                End If
                ' The start position is 1-based, as in VB Mid, while INDEXOF returns a 0-based
                ' position. An INDEXOF result plus one is the matching MID start.
                If sArgs.Length >= 3 Then
                    Return Mid(strWork, Parse(sArgs(1)), Parse(sArgs(2)))
                Else
                    Return Mid(strWork, Parse(sArgs(1)))
                End If
            Case "INDEXOF"
                'Check if we're dealing with a tag or a string
                Dim iPar1 As Object = Parse(sArgs(0))
                Dim strWork As String = ""
                If TypeOf (iPar1) Is Tag Then
                    strWork = CType(iPar1, Tag).value.ToString
                Else
                    strWork = iPar1.ToString
                End If
                ' The result is 0-based, or -1 when the search text is absent.
                Return strWork.IndexOf(Parse(sArgs(1)))
            Case "ASCII"
                Try
                    ' Byte.Parse accepts 0 to 255. The single byte is decoded as ASCII, so 65
                    ' gives 'A' and values above 127 decode to '?'. Any failure, including a Tag
                    ' whose ToString is not a number, is rethrown as NotImplementedException.
                    Dim intASCII As Byte = Byte.Parse(Parse(sArgs(0)).ToString())
                    Dim bar As Byte() = New Byte() {intASCII}
                    Return System.Text.Encoding.ASCII.GetString(bar)
                Catch ex As Exception
                    Throw New NotImplementedException("ASCII is only partially implemented, try putting '::SPECIAL::VALUE' at the end of your tag, or improve the implentation.")
                End Try

            Case "BYTESTRINGTOBYTES"
                Try
                    Dim sString As Object = Parse(sArgs(0))
                    If TypeOf sString Is Tag Then
                        sString = CType(sString, Tag).Value
                    End If
                    ' A Tag is unwrapped to its value. The text must be space-separated hex pairs,
                    ' so '0A FF' gives the bytes 10 and 255, returned as a List(Of Byte).
                    Dim bars As Byte() = EXPGetBytesFromString(sString.ToString, " ")
                    Return bars.ToList
                Catch ex As Exception
                    Throw New NotImplementedException("BYTESTRINGTOBYTES is only partially implemented, if you need this, improve the implentation.")
                End Try

            Case "DRARIVIACHECKDIGIT"
                ' The part before '~' is the parsed value, but the customization receives the raw
                ' argument text sArgs(0), not its parsed value.
                Return Parse(sArgs(0)) & "~" & DataservCustmizations.GenerateDrariviaCheckDigit(sArgs(0))
            Case Else
                Return retVal
        End Select
        Return retVal
    End Function
    

    ''' <summary>
    ''' Splits on the delimiter and parses each piece as hexadecimal with no '0x' prefix, giving one
    ''' byte per piece. An empty piece, from a doubled delimiter or empty input, makes Byte.Parse
    ''' raise, and a piece above FF overflows a Byte and raises.
    ''' </summary>
    Function EXPGetBytesFromString(sIN As String, sDelimiter As String) As Byte()
        Dim bits() As String = Split(sIN, sDelimiter)
        Dim bytes(bits.Length - 1) As Byte
        For i As Integer = 0 To bytes.Length - 1
            Dim completeBit As String = bits(i)
            bytes(i) = Byte.Parse(completeBit, Globalization.NumberStyles.HexNumber)
        Next
        Return bytes
    End Function

    ''' <summary>
    ''' Numeric strings, and tags with numeric values, are converted to Double first so numeric
    ''' specifiers apply. A failed conversion is ignored and the value is formatted as it is.
    ''' Example, with '.' as the decimal separator: LITERAL::3.14159 with LITERAL::F2 gives '3.14'.
    ''' The spec is itself a parse expression, and a top-level comma in it would be split off into a
    ''' third argument that is not read.
    ''' </summary>
    Public Function runFormat(sArgs() As String) As String
        Dim val As Object = Parse(sArgs(0))
        Dim formatSpec As Object = Parse(sArgs(1))
        Try
            If TypeOf (val) Is String AndAlso IsNumeric(val) Then
                val = Convert.ToDouble(val)
            ElseIf TypeOf (val) Is Tag AndAlso IsNumeric(val.Value) Then
                val = Convert.ToDouble(val.Value)
            Else
            End If
        Catch ex As Exception
        End Try
        Return String.Format("{0:" & formatSpec & "}", val)
    End Function

    'Logic parsing function. Will attempt to cast the parameters as booleans (will throw a fail exception for trying to parse a string) and return the resulting value. Assumes all values called are booleans
    Public Function runLogic(op As String, sArgs() As String) As Object
        ' If the Boolean conversion fails, the original objects are passed to the late-bound
        ' operator, which may then raise. LITERAL values arrive as strings, and 'True', 'False' or
        ' numeric text such as '1' convert, so AND(LITERAL::1,LITERAL::True) gives True.
        Dim retVal As Object = Nothing
        Dim exp1 As Object = Parse(sArgs(0))
        Dim exp2 As Object = Parse(sArgs(1))
        Try
            exp1 = CType(exp1, Boolean)
            exp2 = CType(exp2, Boolean)
        Catch ex As Exception
        End Try
        Select Case op.ToUpper.Trim()
            Case "AND"
                retVal = exp1 And exp2
            Case "OR"
                retVal = exp1 Or exp2
            Case "XOR"
                retVal = exp1 Xor exp2
        End Select
        Return retVal
    End Function

    'Expression parsing function. Will parse values using default casting to the type of the first term INSIDE this function.
    Public Function runExp(exp As String, sArgs() As String) As Object
        ' An operand that resolves to Nothing is logged and raised as NullReferenceException.
        ' Neither this function nor parseFunc catches it, so it reaches the caller of Parse. The
        ' operands are then normalized in two passes and numeric text is turned into Double before
        ' the named comparison runs.
        Dim retval As Object = Nothing
        'Define the arguments
        Dim exp1 As Object = Parse(sArgs(0))
        Dim exp2 As Object = Parse(sArgs(1))

        'Make sure that they aren't nothing
        If exp1 Is Nothing Then
            AllDataservLog.AddLogItem(String.Format("'{0}' in '{1}' evaluated as nothing, and cannot be processed.", sArgs(0), exp), LogItem.DataservEvents.RequestParseFailed, LogLevel.Info)
            Throw New NullReferenceException(String.Format("The value of s1:`{0}` in RegularExpressions.ParseExp was Null. False would be invalid for this statement.", sArgs(0)))
        End If
        If exp2 Is Nothing Then
            AllDataservLog.AddLogItem(String.Format("'{0}' in '{1}' evaluated as nothing, and cannot be processed.", sArgs(1), exp), LogItem.DataservEvents.RequestParseFailed, LogLevel.Info)
            Throw New NullReferenceException(String.Format("The value of s2:`{0}` in RegularExpressions.ParseExp was Null. False would be invalid for this statement.", sArgs(1)))
        End If

        ' The first pass unwraps a Tag's value and turns a Boolean-typed environment item into
        ' True or False by matching '-1', 'True' or '1'. A Boolean is written as its text.
        Select Case exp1.GetType
            Case GetType(Tag)
                exp1 = CType(exp1, Tag).Value
            Case GetType(DataservEnvironmentItem)
                With CType(exp1, DataservEnvironmentItem)
                    If .DataType Is GetType(Boolean) Then
                        Select Case .Value.ToString
                            Case "-1", CStr(Convert.ToDouble(-1)), "True", "1"
                                exp1 = True
                            Case Else
                                exp1 = False
                        End Select
                    Else
                        exp1 = .Value
                    End If
                End With
            Case GetType(Boolean)
                exp1 = exp1.ToString
            Case Else

        End Select
        Select Case exp2.GetType
            Case GetType(Tag)
                exp2 = CType(exp2, Tag).Value
            Case GetType(DataservEnvironmentItem)
                With CType(exp2, DataservEnvironmentItem)
                    If .DataType Is GetType(Boolean) Then
                        Select Case .Value.ToString
                            Case "-1", CStr(Convert.ToDouble(-1)), "True", "1"
                                exp2 = True
                            Case Else
                                exp2 = False
                        End Select
                    Else
                        exp2 = .Value
                    End If
                End With
            Case GetType(Boolean)
                exp2 = exp2.ToString
            Case Else
        End Select

        ' The second pass repeats the environment-item and Boolean steps for values produced by
        ' the first pass, such as a tag whose value is Boolean. After it, every Boolean is the
        ' text 'True' or 'False'.
        Select Case exp1.GetType
            Case GetType(DataservEnvironmentItem)
                exp1 = CType(exp1, DataservEnvironmentItem).Value
            Case GetType(Boolean)
                exp1 = exp1.ToString
            Case Else
        End Select
        Select Case exp2.GetType
            Case GetType(DataservEnvironmentItem)
                exp2 = CType(exp2, DataservEnvironmentItem).Value
            Case GetType(Boolean)
                exp2 = exp2.ToString
            Case Else
        End Select

        ' Text that reads as a number becomes a Double, so '1.0' and '1' compare as equal numbers;
        ' other values keep their type.
        Dim myN1 = Double.MinValue
        If Double.TryParse(exp1, myN1) Then
            exp1 = myN1
        End If
        Dim myN2 = Double.MinValue
        If Double.TryParse(exp2, myN2) Then
            exp2 = myN2
        End If
        ' Comparisons are late-bound on whatever types remain. An unconvertible pair, such as a
        ' Double against non-numeric text, raises and is caught, giving False. EQUALS uses
        ' type-sensitive Equals after the VB6 fix-up, so 'True' against '-1' compares True with
        ' True and gives True.
        Try
            Select Case exp.ToUpper.Trim()
                Case "EQUAL", "EQUALS"
                    CheckBooleansForVB6Notation(exp1, exp2)
                    Return exp1.Equals(exp2)
                Case "LESSTHAN"
                    Return (exp1 < exp2)
                Case "LESSTHANOREQUAL", "LESSTHANOREQUALS"
                    Return (exp1 <= exp2)
                Case "GREATERTHAN"
                    Return (exp1 > exp2)
                Case "GREATERTHANOREQUAL", "GREATERTHANOREQUALS"
                    Return (exp1 >= exp2)
                Case "NOTEQUAL", "NOTEQUALS"
                    CheckBooleansForVB6Notation(exp1, exp2)
                    Return Not exp1.Equals(exp2)
                Case "AND"
                    Return exp1 And exp2
                Case "OR"
                    Return exp1 Or exp2
                Case "XOR"
                    Return exp1 Xor exp2
                Case Else
            End Select
        Catch
            retval = False
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Evaluates text such as 'LITERAL::5&gt;=LITERAL::3'. The string is split on the six operator
    ''' characters: the first piece is the left operand, the last piece the right operand, and the
    ''' characters between them the operator. Here both pieces are 10 characters, so expr is
    ''' Substring(10, 2), which is '&gt;='. Three operands, or an operand containing an operator
    ''' character, leave operator text that matches no case, so the result is False once both ends
    ''' resolve.
    ''' </summary>
    Function ParseExp(exp As String) As Boolean
        Dim retVal As Boolean
        Dim strExp = exp.Split(New Char() {"<"c, "="c, ">"c, "&"c, "^"c, "|"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim s1, s2, expr As String
        s1 = strExp(0)
        s2 = strExp(strExp.Length - 1)
        expr = exp.Substring(s1.Length, exp.Length - (s1.Length + s2.Length))
        Dim exp1 As Object = Parse(s1)
        Dim exp2 As Object = Parse(s2)

        ' This exception is caught by Parse, which then falls back to reading the whole string as
        ' a '::' path.
        If exp1 Is Nothing Then
            AllDataservLog.AddLogItem(String.Format("'{0}' in '{1}' evaluated as nothing, and cannot be processed.", s1, exp), LogItem.DataservEvents.RequestParseFailed, LogLevel.Info)
            Throw New NullReferenceException(String.Format("The value of s1:`{0}` in RegularExpressions.ParseExp was Null. False would be invalid for this statement.", s1))
        End If
        If exp2 Is Nothing Then
            AllDataservLog.AddLogItem(String.Format("'{0}' in '{1}' evaluated as nothing, and cannot be processed.", s2, exp), LogItem.DataservEvents.RequestParseFailed, LogLevel.Info)
            Throw New NullReferenceException(String.Format("The value of s2:`{0}` in RegularExpressions.ParseExp was Null. False would be invalid for this statement.", s2))
        End If

        ' Environment items give their raw Value here, without the Boolean matching in runExp.
        ' There is no VB6 fix-up either, so 'LITERAL::True=LITERAL::-1' compares 'True' with -1.0
        ' and gives False.
        Select Case exp1.GetType
            Case GetType(Tag)
                exp1 = CType(exp1, Tag).Value
            Case GetType(DataservEnvironmentItem)
                exp1 = CType(exp1, DataservEnvironmentItem).Value
            Case GetType(Boolean)
                exp1 = exp1.ToString
            Case Else

        End Select
        Select Case exp2.GetType
            Case GetType(Tag)
                exp2 = CType(exp2, Tag).Value
            Case GetType(DataservEnvironmentItem)
                exp2 = CType(exp2, DataservEnvironmentItem).Value
            Case GetType(Boolean)
                exp2 = exp2.ToString
            Case Else

        End Select

        Select Case exp1.GetType
            Case GetType(DataservEnvironmentItem)
                exp1 = CType(exp1, DataservEnvironmentItem).Value
            Case GetType(Boolean)
                exp1 = exp1.ToString
            Case Else
        End Select
        Select Case exp2.GetType
            Case GetType(DataservEnvironmentItem)
                exp2 = CType(exp2, DataservEnvironmentItem).Value
            Case GetType(Boolean)
                exp2 = exp2.ToString
            Case Else
        End Select

        Dim myN1 = Double.MinValue
        If Double.TryParse(exp1, myN1) Then
            exp1 = myN1
        End If
        Dim myN2 = Double.MinValue
        If Double.TryParse(exp2, myN2) Then
            exp2 = myN2
        End If

        Try

            ' '&', '|' and '^' use late-bound And, Or and Xor. On Doubles these work bitwise on
            ' whole numbers and the result converts to Boolean, so 6&3 gives 2, which is read as
            ' True.
            Select Case expr
                Case "="
                    Return exp1.Equals(exp2)
                Case "<"
                    Return (exp1 < exp2)
                Case "<="
                    Return (exp1 <= exp2)
                Case ">"
                    Return (exp1 > exp2)
                Case ">="
                    Return (exp1 >= exp2)
                Case "<>"
                    Return Not exp1.Equals(exp2)
                Case "&"
                    Return (exp1 And exp2)
                Case "|"
                    Return (exp1 Or exp2)
                Case "^"
                    Return (exp1 Xor exp2)
                Case Else
                    Return False
            End Select
        Catch
            retVal = False
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Only the first piece between '!' characters is evaluated, and only a Boolean result is
    ''' negated. Anything else gives Nothing, including the string 'True' from LITERAL and a Tag
    ''' holding a Boolean.
    ''' </summary>
    Function parseNot(exp As String) As Object
        Dim strExp = exp.Split(New Char() {"!"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim s1 As String
        s1 = strExp(0)

        Dim exp1 = Parse(s1)
        If TypeOf exp1 Is Boolean Then
            Return Not exp1
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Walks KEY::param pairs from left to right. Each pair either selects a root object from a
    ''' global collection, replacing the current object, or navigates from the current one. Example:
    ''' 'PLC::P1::TAGGROUP::G1::TAG::T1' goes to the PLC, then its tag group, then the tag. Keys are
    ''' upper-cased, while params are used as written. A leftover key without a param is logged and
    ''' gives Nothing, and an unknown key leaves the current object unchanged.
    ''' </summary>
    Function parseVal(val As String) As Object
        Dim objHolder As Object = Nothing                                               'Holds the current object of the parse evaluation
        Dim sVal = Split(val, "::")
        Dim partIndex As Integer = 0
        While partIndex < sVal.Length
            Dim key As String = sVal(partIndex)
            key = key.ToUpper
            partIndex += 1
            If Not partIndex < sVal.Length Then
                AllDataservLog.AddLogItem("Failed to Properly ParseVal" & vbCrLf & "'" & val & "' is possibly malformed.", LogItem.DataservEvents.ParseValueException, 3, LogLevel.Info)
                Return Nothing
            End If
            Dim param As String = sVal(partIndex)
            partIndex += 1
            Select Case key.ToUpper.Trim()
                Case "DATEFORMAT"
                    ' The current object is turned into text, reparsed with Date.Parse and
                    ' formatted with param, returning a String. It follows a date-producing pair,
                    ' as in 'SPECIAL::Now::DATEFORMAT::yyyyMMdd'.
                    objHolder = Date.Parse(objHolder).ToString(param)
                Case "INFICON", "GBIP"
                    objHolder = GbipDeviceCollection(param)
                Case "MODBUS"
                    ' Takes the first device whose Name equals param exactly, or Nothing when none
                    ' does.
                    objHolder = AllDataservModDevices.FirstOrDefault(Function(dev) dev.Name = param)
                Case "REGISTER"
                    ' REGISTER navigates only after a MODBUS pair; with no current object it stays
                    ' Nothing.
                    If objHolder IsNot Nothing Then
                        objHolder = CType(objHolder, ModbusDevice).GetRegister(param)
                    End If
                Case "FLOWMETER"
                    objHolder = AllDataservFlowmeters(param)
                Case "ENVIRONMENT", "ENV"
                    objHolder = AllDataservEnvironmentItems(param)
                Case "STREAMSAMPLING"
                    objHolder = AllDataservStreamSamplings(param)
                Case "SAMPLEITEM"
                    ' Returns at once, ending the walk; this param match is case-sensitive.
                    ' SampleTime is SampleIndex times SampleInterval, so index 4 with interval 15
                    ' gives 60.
                    Select Case param
                        Case "SampleIndex"
                            Return CType(objHolder, DataservSample).SampleIndex
                        Case "SampleTime"
                            Return CType(objHolder, DataservSample).SampleIndex * CType(objHolder, DataservSample).SampleInterval
                        Case Else
                            Throw New NotImplementedException("The Sample Item '" & param & "' has not been implemented in the parse library.")
                    End Select
                Case "PROMPTREQUEST"
                    objHolder = AllDataservPromptRequests(param)
                Case "DICTIONARY"
                    ' Reading a key that is missing creates it with an empty value, so this lookup
                    ' changes the PromptRequest. A current object of another type is left as it
                    ' is.
                    If objHolder.GetType Is GetType(PromptRequest) Then
                        If Not CType(objHolder, PromptRequest).Values.ContainsKey(param) Then CType(objHolder, PromptRequest).Values.Add(param, New PromptRequestDictionaryValue(""))
                        objHolder = CType(objHolder, PromptRequest).Values(param)
                    End If
                ' The param becomes a String. Because the text was split on '::', a literal cannot
                ' contain '::', and a following pair such as SPECIAL::VALUE continues from this
                ' string.
                Case "LITERAL"
                    objHolder = param
                Case "RECIPE"
                    objHolder = AllDataservRecipes(param)
                Case "TABLE"
                    objHolder = AllDataservTables(param)
                Case "PLC"
                    objHolder = AllDataservPLCs(param)
                Case "TAGGROUP"
                    ' Without a current object the global tag list is used; otherwise the current
                    ' object must be a PLC.
                    If objHolder Is Nothing Then
                        objHolder = AllDataservTaglist.TagGroups(param)
                    Else
                        objHolder = CType(objHolder, PLC).GetTagGroup(param)
                    End If
                Case "TAG"
                    ' TAG navigates only from a TagGroup; as the first pair it yields Nothing.
                    If objHolder Is Nothing Then
                        objHolder = Nothing
                    Else
                        objHolder = CType(objHolder, TagGroup).Tags.Get(param)
                    End If
                Case "RUNNINGCYCLE"
                    objHolder = AllRunningCycles(param)
                    If objHolder Is Nothing Then Continue While
                Case "CYCLE"
                    objHolder = AllDataservCycles(param)
                Case "SCANITEM"
                    ' A scan item that is missing is replaced by a new ScanItem whose Value is
                    ' 'N/A' when the cycle runs this model, and '[ERROR]' otherwise.
                    If CType(objHolder, Cycle).ScanItems(param) Is Nothing Then
                        If CType(objHolder, Cycle).IsRunThisModel Then
                            objHolder = New ScanItem
                            CType(objHolder, ScanItem).Value = "N/A"
                        Else
                            objHolder = New ScanItem
                            CType(objHolder, ScanItem).Value = "[ERROR]"
                        End If
                    Else
                        objHolder = CType(objHolder, Cycle).ScanItems(param)
                    End If
                Case "RUNNINGCIRCUIT"
                    ' Finds the first circuit with this name across all running cycles; the GoTo
                    ' ends both loops and moves on to the next pair. If no circuit matches, the
                    ' current object is kept as it was.
                    For Each oThisCycle As Cycle In AllRunningCycles
                        For jCirc As Integer = 0 To oThisCycle.RunningCircuits.Count - 1
                            If oThisCycle.RunningCircuits(jCirc).Name = param Then
                                objHolder = oThisCycle.RunningCircuits(jCirc)
                                GoTo GetOutWithIt1
                            End If
                        Next
                    Next
                Case "CIRCUIT"
                    ' Same search over the Circuits of every configured cycle, with the same
                    ' result when nothing matches.
                    For Each oThisCycle As Cycle In AllDataservCycles
                        For jCirc As Integer = 0 To oThisCycle.Circuits.Count - 1
                            If oThisCycle.Circuits(jCirc).Name = param Then
                                objHolder = oThisCycle.Circuits(jCirc)
                                GoTo GetOutWithIt1
                            End If
                        Next
                    Next
                Case "SPECIAL"
                    ' Both sides are upper-cased, so SPECIAL names match case-insensitively. Some
                    ' entries need a current Circuit, Cycle or value holder, while the clock,
                    ' machine-name and path entries ignore the current object and replace it.
                    Select Case param.ToUpper
                        Case "CircuitStartTime".ToUpper
                            ' CircuitStartTime without a circuit only logs and leaves Nothing,
                            ' whereas CircuitElapsed without one gives 0.
                            If objHolder Is Nothing Then
                                AllDataservLog.AddLogItem("objHolder is NOTHING, won't be able to return CircuitStartTime for '" & val & "'", LogItem.DataservEvents.ParseValueException, LogLevel.Info)
                            Else
                                objHolder = CType(objHolder, Circuit).CircuitStartTime
                            End If
                        Case "CycleID".ToUpper
                            objHolder = CType(objHolder, Cycle).CycleID
                        Case "CircuitElapsed".ToUpper
                            If objHolder Is Nothing Then
                                objHolder = 0
                            Else
                                objHolder = CType(objHolder, Circuit).MillisElapsed
                            End If
                        Case "KeyComponentsVerified".ToUpper
                            If TypeOf (objHolder) Is Cycle Then
                                objHolder = CType(objHolder, Cycle).KeyComponentsVerified
                            ElseIf TypeOf (objHolder) Is Circuit Then
                                objHolder = CType(objHolder, Circuit).KeyComponentsVerified
                            End If
                        Case "CircuitID".ToUpper
                            objHolder = CType(objHolder, Circuit).CircuitID
                        Case "Circuit_CycleName".ToUpper
                            objHolder = CType(objHolder, Circuit).Cycle
                        Case "Now.Ticks".ToUpper
                            objHolder = Now.Ticks
                        Case "Now.SortDate".ToUpper
                            objHolder = DateTime.SpecifyKind(Now, DateTimeKind.Local).ToString("yyyy_MM_dd_HH_mm_ss_tt")
                        Case "Now.IsoDate".ToUpper
                            objHolder = DateTime.SpecifyKind(Now, DateTimeKind.Local).ToString("yyyyMMdd_HHmmss")
                        Case "Now.Short".ToUpper
                            objHolder = DateTime.SpecifyKind(Now, DateTimeKind.Local).ToShortDateString & " " & Now.ToShortTimeString
                        Case "Now".ToUpper
                            ' Returns a DateTime object rather than text, so a following
                            ' DATEFORMAT, ToUTC or ToLocalTime pair can act on it.
                            objHolder = DateTime.SpecifyKind(Now, DateTimeKind.Local)
                        Case "NowOffset".ToUpper
                            Dim dtoffsetNow = DateTimeOffset.Now
                            objHolder = dtoffsetNow
                        Case "ComputerName".ToUpper
                            objHolder = Environment.MachineName
                        Case "ConfigurationDataPath".ToUpper
                            objHolder = Configuration.ConfigurationDataPath
                        Case "AppPath".ToUpper
                            objHolder = Windows.Forms.Application.StartupPath
                            ' The path always ends with a backslash, so a file name can be
                            ' appended directly.
                            If Not objHolder.ToString.EndsWith("\") Then
                                objHolder = objHolder.ToString & "\"
                            End If
                        Case "Value".ToUpper
                            ' Unwraps Tag, environment item and ScanItem values; any other object
                            ' becomes its text, so a Double 3 gives '3'.
                            Select Case objHolder.GetType
                                Case GetType(Tag)
                                    objHolder = CType(objHolder, Tag).Value
                                Case GetType(DataservEnvironmentItem)
                                    objHolder = CType(objHolder, DataservEnvironmentItem).Value
                                Case GetType(ScanItem)
                                    objHolder = CType(objHolder, ScanItem).Value
                                Case Else
                                    objHolder = objHolder.ToString
                            End Select
                        Case "ToUTC".ToUpper
                            ' Only a DateTime is converted. The DateTimeOffset from NowOffset and
                            ' every other object pass through unchanged.
                            If objHolder.GetType() Is GetType(DateTime) Then
                                objHolder = CType(objHolder, DateTime).ToUniversalTime
                            End If
                        Case "ToLocalTime".ToUpper
                            If objHolder.GetType() Is GetType(DateTime) Then
                                objHolder = CType(objHolder, DateTime).ToLocalTime
                            End If
                        Case Else
                            AllDataservLog.AddLogItem("Unknown running circuit special sub-member: '" & param & "'", LogItem.DataservEvents.ParseValueException, LogLevel.Info)
                    End Select
                Case "ACTIVERECIPE"
                    ' Reads a field of the current circuit's active recipe; without a circuit or
                    ' an active recipe the result is Nothing.
                    Dim oRunningCircuit As Circuit = CType(objHolder, Circuit)
                    If oRunningCircuit IsNot Nothing AndAlso oRunningCircuit.ActiveRecipe IsNot Nothing Then
                        objHolder = oRunningCircuit.ActiveRecipe.RecipeFields(param)
                    Else
                        objHolder = Nothing
                    End If
                Case "ACTIVERECIPETABLEVALUE"
                    Dim oRunningCircuit As Circuit = CType(objHolder, Circuit)
                    If oRunningCircuit IsNot Nothing AndAlso oRunningCircuit.ActiveRecipe IsNot Nothing Then
                        objHolder = CType(objHolder, Circuit).ActiveRecipe.RecipeTableValues(param)
                    Else
                        objHolder = Nothing
                    End If
                Case "REQUEST"
                    ' REQUEST selects a request by GUID, and a following COMMAND pair reads a
                    ' query-string value from it.
                    objHolder = AllDataservRequests.ByGUID(param)
                Case "COMMAND"
                    objHolder = CType(objHolder, Request).QueryString(param)
            End Select
' The label marks the end of the loop body; the circuit searches jump here, and the loop then
' takes the next pair.
GetOutWithIt1:
        End While
        Return objHolder
    End Function

    ''' <summary>
    ''' Only the chosen branch is parsed, so queries or lookups in the other branch never run. Three
    ''' arguments are required.
    ''' </summary>
    Public Function runIIF(sArgs() As String) As Object
        If Parse(sArgs(0)) = True Then
            Return Parse(sArgs(1))
        Else
            Return Parse(sArgs(2))
        End If
        
    End Function

    ''' <summary>
    ''' Splits at commas outside parentheses and keeps the parentheses in the pieces, so
    ''' 'LITERAL::a,ADD(LITERAL::1,LITERAL::2)' gives two pieces. There is always at least one
    ''' piece: '' gives one empty string, and a trailing comma adds an empty last piece. Quotes are
    ''' not recognised, so a comma inside quoted text still splits.
    ''' </summary>
    Function SplitFunctionArgs(input As String) As String()
        Dim retList As New List(Of String)
        Dim parenLevel As Integer = 0
        Dim currentBuilder As String = ""
        For Each oC In input
            If oC = "," And parenLevel = 0 Then
                retList.Add(currentBuilder)
                currentBuilder = ""
            ElseIf oC = "(" Then
                currentBuilder &= oC
                parenLevel += 1
            ElseIf oC = ")" Then
                currentBuilder &= oC
                parenLevel -= 1
            Else
                currentBuilder &= oC
            End If
        Next
        retList.Add(currentBuilder)
        Return retList.ToArray
    End Function

    ''' <summary>
    ''' Splits the same way as SplitFunctionArgs, comparing character codes (44 for the comma, 40
    ''' and 41 for the parentheses) and building each piece with a StringBuilder. parseFunc calls
    ''' this version.
    ''' </summary>
    Function SplitFunctionArgs_WithBuilder(input As String) As String()
        Dim retList As New List(Of String)
        Dim parenLevel As Integer = 0
        Dim currentBuilder As New StringBuilder()
        For Each oC In input
            If AscW(oC) = 44 And parenLevel = 0 Then
                retList.Add(currentBuilder.ToString)
                currentBuilder.Clear()
            ElseIf AscW(oC) = 40 Then
                currentBuilder.Append(oC)
                parenLevel += 1
            ElseIf AscW(oC) = 41 Then
                currentBuilder.Append(oC)
                parenLevel -= 1
            Else
                currentBuilder.Append(oC)
            End If
        Next
        retList.Add(currentBuilder.ToString)
        Return retList.ToArray
    End Function

    ''' <summary>
    ''' Runs only when either side equals 'True' or 'False' exactly, with case. Each side that
    ''' parses as a Boolean becomes one, -1 or 1 (as text or Double) become True, and 0 becomes
    ''' False, written back through the ByRef parameters. Example: 'True' and -1.0 become True and
    ''' True. The return value tells whether the conversion ran, and runExp does not use it.
    ''' </summary>
    Private Function CheckBooleansForVB6Notation(ByRef p1 As Object, ByRef p2 As Object) As Boolean
        Dim retval As Boolean = False
        If p1.GetType Is GetType(String) AndAlso p1.Equals("True") OrElse p1.Equals("False") OrElse p2.GetType Is GetType(String) AndAlso p2.Equals("True") OrElse p2.Equals("False") Then
            Dim bp1 As Boolean
            If Boolean.TryParse(p1, bp1) Then
                p1 = bp1
            End If
            Dim bp2 As Boolean
            If Boolean.TryParse(p2, bp2) Then
                p2 = bp2
            End If
            
            If p1.Equals("-1") OrElse p1.Equals("1") OrElse p1.Equals(Convert.ToDouble(-1)) OrElse p1.Equals(Convert.ToDouble(1)) Then
                p1 = True
            ElseIf p1.Equals("0") OrElse p1.Equals(Convert.ToDouble(0)) Then
                p1 = False
            End If
            If p2.Equals("-1") OrElse p2.Equals("1") OrElse p2.Equals(Convert.ToDouble(-1)) OrElse p2.Equals(Convert.ToDouble(1)) Then
                p2 = True
            ElseIf p2.Equals("0") OrElse p2.Equals(Convert.ToDouble(0)) Then
                p2 = False
            End If
            retval = True
        End If
        
        Return retval
    End Function
End Module
