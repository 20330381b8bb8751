' Fills file templates with values taken from tag sources and writes the finished output files.
' ProcessFileTemplate_WORD resolves every field mapping into tm.Value, renders a bitmap for each
' child table mapping through CreateGraph, then resolves the template and destination paths. It
' then either replaces %%Destination%% placeholders as plain text on a pool thread, or edits an
' OpenXML copy of the template and copies it to the destination. ProcessFileTemplate_XML resolves
' the mappings the same way and pushes them into a DataSet read from an XML template. Both
' functions change the passed FileTemplate, overwriting each mapping's Value and the
' DestinationFilePath, so the output steps read what the resolving steps stored.
Imports AlveZa.Components
Imports AlveZa.Components.Tags
Imports DataservData
Imports AlveZa.Global
Imports DataservFileTemplate
Imports System.IO

Partial Public Module modMainProgram

    ''' <summary>
    ''' Returns True unless an exception escapes. A malformed destination path, a failed child
    ''' query, a graph failure or an OpenXML error all reach the caller as exceptions rather than as
    ''' False.
    ''' </summary>
    Function ProcessFileTemplate_WORD(This As Object, ByVal ft As FileTemplate) As Boolean
        ProcessFileTemplate_WORD = True

        Dim scrapedException As Exception = Nothing

        ' Every mapping's Value is overwritten here, and both output branches below read only
        ' tm.Value, so this loop must finish before any file is written.
        For Each tm As TemplateMapping In ft.FieldMappings
            ' A null result is logged, then becomes the literal text "NULL", as in the XML templates.
            Dim scrapedItem As Object = RegularExpression.Parse(tm.Source, Nothing)
            If scrapedItem Is Nothing Then
                AllBeltadorLog.AddLogItem("The template mapping source '" & tm.Source & "' Resolved to NOTHING", LogItem.DataservEvents.OutputMappingMalformed, LogLevel.Info)
            End If
            ' Tags are unwrapped to their Value, and ScanItem and RecipeField give their Value
            ' directly. Any other object goes through ToString, so an integer 42 becomes "42".
            If TypeOf scrapedItem Is Tag Then
                tm.Value = CType(scrapedItem, Tag).Value.ToString
            ElseIf TypeOf scrapedItem Is String Then
                tm.Value = scrapedItem.ToString()
            ElseIf TypeOf scrapedItem Is ScanItem Then
                tm.Value = CType(scrapedItem, ScanItem).Value
            ElseIf TypeOf scrapedItem Is BeltadorCycle.RecipeField Then
                tm.Value = CType(scrapedItem, BeltadorCycle.RecipeField).Value
            Else
                tm.Value = If(scrapedItem Is Nothing, "NULL", scrapedItem.ToString())
            End If

            'Numeric Format for Templates
            If tm.DecimalPlaces >= 0 AndAlso IsNumeric(tm.Value.ToString) Then
                Try
                    ' Rounds to two places with a leading zero, so "3.14159" becomes "3.14" and
                    ' ".5" becomes "0.50". Digit grouping and negative parentheses follow the
                    ' regional defaults.
                    tm.Value = FormatNumber(tm.Value, 2, TriState.True, TriState.UseDefault, TriState.UseDefault)
                Catch ex As Exception
                    ' A formatting failure is only logged; the mapping keeps its unformatted value
                    ' and the loop goes on.
                    AllBeltadorLog.AddLogItem("Failed to apply numeric formatting to Template Mapping '" & ft.Description & "', Source was '" & tm.Source & "'.", LogItem.DataservEvents.OutputFieldParseFailed, LogLevel.Info)
                End Try

            End If
        Next

        'This section intends to create graphical output files
        Dim graphFiles(ft.ChildTableMappings.Count - 1) As String
        ' x indexes both the mapping list and graphFiles, so each saved bitmap path sits at the
        ' same position as its mapping. A skipped mapping leaves its slot as Nothing.
        For x = 0 To ft.ChildTableMappings.Count - 1
            Dim childMapping As ChildTableMapping = ft.ChildTableMappings(x)
            ' circuitId is the value the child rows are filtered on. Without it there is nothing
            ' to query, so the mapping is skipped.
            Dim circuitId As Object = RegularExpression.Parse(childMapping.CircuitIDTag, Nothing)
            If circuitId Is Nothing Then
                AllBeltadorLog.AddLogItem("Failed to get CircuitID for template mapping, tag source was '" & childMapping.CircuitIDTag & "'" & vbCrLf &
                                          "Child table parsing aborted.", LogItem.DataservEvents.OutputFieldParseFailed, LogLevel.Info)
                Continue For
            End If

            'Read in the XML template schema that defines a graph
            Dim graphOptionsDataset As New DataSet()
            ' Reading the schema first makes ReadXml produce typed columns instead of inferred
            ' strings. The nested elements become a GraphOptions table and a Series table, linked
            ' by a generated GraphOptions_Id column that CreateGraph uses to find the series.
            ' Elements with minOccurs 0 become columns that may hold DBNull, which CreateGraph
            ' checks for.
            graphOptionsDataset.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""GraphOptionsDataset"">    <xs:complexType>      <xs:sequence>        <xs:element name=""GraphOptions"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Height"" type=""xs:int"" />              <xs:element name=""Width"" type=""xs:int"" />              <xs:element name=""GraphLabel"" type=""xs:string"" />              <xs:element name=""ScalePrecision"" type=""xs:unsignedByte"" />              <xs:element name=""ParentSerialColumn"" type=""xs:string"" default="""" />              <xs:element name=""ParentModelColumn"" type=""xs:string"" default="""" />              <xs:element name=""Series"">                <xs:complexType>                  <xs:sequence>                    <xs:element minOccurs=""0"" name=""SeriesName"" type=""xs:string"" />                    <xs:element name=""AutoScaleX"" type=""xs:boolean"" />                    <xs:element name=""AutoScaleY"" type=""xs:boolean"" />                    <xs:element name=""Color"" type=""xs:int"" />                    <xs:element name=""PointSize"" type=""xs:int"" />                    <xs:element name=""LineSize"" type=""xs:unsignedByte"" />                    <xs:element name=""ConnectPoints"" type=""xs:boolean"" />                    <xs:element name=""YScaleMax"" type=""xs:int"" />                    <xs:element name=""YScaleMin"" type=""xs:int"" />                    <xs:element name=""XScaleMax"" type=""xs:int"" />                    <xs:element name=""XScaleMin"" type=""xs:int"" />                    <xs:element name=""PlotYAxis"" type=""xs:boolean"" />                    <xs:element name=""YAxisAlignment"" type=""xs:unsignedByte"" />                    <xs:element name=""XScaleLogarithmic"" type=""xs:boolean"" />                    <xs:element name=""YScaleLogarithmic"" type=""xs:boolean"" />                    <xs:element name=""FontFamily"" type=""xs:string"" />                    <xs:element name=""FontSize"" type=""xs:unsignedByte"" />                    <xs:element name=""FontStyle"" type=""xs:unsignedByte"" />                    <xs:element name=""XCol"" type=""xs:string"" />                    <xs:element name=""YCol"" type=""xs:string"" />                    <xs:element name=""SortCol"" type=""xs:string"" />                    <xs:element name=""SortDir"" type=""xs:string"" />                    <xs:element minOccurs=""0"" name=""YLabelText"" type=""xs:string"" />                    <xs:element minOccurs=""0"" name=""XLabelText"" type=""xs:string"" />                    <xs:element minOccurs=""0"" name=""DisableYScale"" type=""xs:boolean"" />                    <xs:element minOccurs=""0"" name=""DisableXScale"" type=""xs:boolean"" />                    <xs:element minOccurs=""0"" name=""YScaleLabelPosition"" type=""xs:int"" />                    <xs:element minOccurs=""0"" name=""XScaleLabelPosition"" type=""xs:int"" />                    <xs:element minOccurs=""0"" name=""YLabelPosition"" type=""xs:int"" />                    <xs:element minOccurs=""0"" name=""XLabelPosition"" type=""xs:int"" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))

            'deserialize the graph settings into this dataset
            graphOptionsDataset.ReadXml(childMapping.GraphOptionsFile)

            Dim graphOptionsTableHasRows As Boolean = False
            'If we find the GraphOptions and it has valid rows, create the graph
            'otherwise, this is not a graphable table.
            If graphOptionsDataset.Tables.Contains("GraphOptions") Then
                graphOptionsTableHasRows = True

                'Do Optional Override Options
                If childMapping.OverrideHeight > 0 Then
                    ' Overrides go into row 0, the only options row CreateGraph reads. A zero or
                    ' negative override keeps the value from the options file, while
                    ' OverrideHeight 600 replaces any Height in it.
                    graphOptionsDataset.Tables("GraphOptions").Rows(0)("Height") = childMapping.OverrideHeight
                End If

                If childMapping.OverrideWidth > 0 Then
                    graphOptionsDataset.Tables("GraphOptions").Rows(0)("Width") = childMapping.OverrideWidth
                End If

            End If

            'Run the query to get the child data
            Dim childTable As Table = AllBeltadorTables(childMapping.ChildTable)
            ' The link field of the child table is matched for equality against circuitId, so only
            ' rows belonging to this circuit are returned.
            Dim xCol = childTable.Fields(childMapping.ChildTableLinkField)
            Dim xCollection As New DataservData.CriterionCollection
            xCollection.Add(New Criterion(xCol, Criterion.CompareType.Equal, circuitId, Nothing))
            modMainProgram.AllBeltadorLog.AddLogItem("Performing child table query: Table is '" & childTable.Name & "', Field is '" & xCol.Name & "', and value is '" & circuitId.ToString & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
            ' Sort column and direction come from the first Series row. SortDir is upper-cased
            ' before the compare, so "asc" sorts ascending, while "DESC", blank or any other text
            ' sorts descending.
            Dim xData As DataTable = childTable.Database.GetData(childTable, xCollection, graphOptionsDataset.Tables("Series").Rows(0)("SortCol"), If(graphOptionsDataset.Tables("Series").Rows(0)("SortDir").ToString.ToUpper = "ASC", System.ComponentModel.ListSortDirection.Ascending, System.ComponentModel.ListSortDirection.Descending))
            AllBeltadorLog.AddLogItem("Rows Returned from Query: " & xData.Rows.Count, LogItem.DataservEvents.Checkpoint, LogLevel.Info)

            'Create the graph and save it to a temp file
            If graphOptionsTableHasRows Then
                ' Select with no filter returns every row of the query result as an array, which
                ' CreateGraph turns into points for each series.
                Dim graph As Bitmap = CreateGraph(CType(xData.Select, DataRow()), graphOptionsDataset)
                ' GetTempFileName creates an empty file and returns its name, ending in .tmp. Save
                ' then overwrites it with BMP data.
                graphFiles(x) = System.IO.Path.GetTempFileName()
                modMainProgram.AllBeltadorLog.AddLogItem("Saving Bitmap to: '" & graphFiles(x) & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                graph.Save(graphFiles(x), System.Drawing.Imaging.ImageFormat.Bmp)
                modMainProgram.AllBeltadorLog.AddLogItem("Bitmap Saved", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
            End If

        Next

        'EnsureDestinationPath is VALID
        Try
            ' ParseInserts expands the inserts in the stored path and writes the result back into
            ' ft. A failure is rethrown as a new exception naming the template and path, without
            ' the original as inner exception.
            ft.DestinationFilePath = RegularExpression.ParseInserts(ft.DestinationFilePath)
        Catch ex As Exception
            Throw New Exception($"File Template `{ft.Description}` has a malformed DestinationFilePath: `{ft.DestinationFilePath}`.")
        End Try

        modMainProgram.AllBeltadorLog.AddLogItem("Destination Path is '" & ft.DestinationFilePath & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)


        Try
            ' GetFullPath only probes whether the text is a usable path; its result is discarded.
            ' If it throws, the path is resolved again with Parse and the result is stored.
            Path.GetFullPath(ft.DestinationFilePath)
        Catch ex As Exception
            ft.DestinationFilePath = RegularExpression.Parse(ft.DestinationFilePath, Nothing)
        End Try

        Dim sourceFile As String = RegularExpression.ParseInserts(ft.TemplateFilePath)
        ' A name with no backslash is taken as relative to ConfigurationDataPath and appended with
        ' no separator. "Report.docx" therefore becomes ConfigurationDataPath & "Report.docx", so
        ' that setting must end with a separator.
        If sourceFile.Contains("\") = False Then
            sourceFile = AlveZa.Global.Configuration.ConfigurationDataPath & sourceFile
        End If

        ' The office automation type treats the template as plain text. Every other type opens it
        ' as an OpenXML package and edits its text runs.
        If ft.FileTemplateType = FileTemplate.TemplateType.WORD_OFFICEAUTOMATION Then

            ' This work runs on a pool thread, so the function returns True before the output file
            ' exists. The values in ft.FieldMappings are read later, so ft must not change in the
            ' meantime. A failure inside is logged there; the caller has already been given True.
            Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                       Try

                                                           Dim wordDoc As String = ""

                                                           ' All later work reads the path returned by
                                                           ' CreateTempFile, not sourceFile.
                                                           Dim tempFile = CreateTempFile(sourceFile)
                                                           Try
                                                               ' If the Word instance gBuildWordApp has a document
                                                               ' open under that name, it is closed so the file can
                                                               ' be read. Any error here, including a missing
                                                               ' document, is ignored.
                                                               Dim tempFile1 = gBuildWordApp.ActiveDocuments.Item(tempFile)
                                                               If tempFile1 IsNot Nothing Then
                                                                   tempFile1.Close()
                                                               End If
                                                           Catch ex As Exception

                                                           End Try
                                                           ' The whole file is read as one string, so a
                                                           ' placeholder is found only where its characters
                                                           ' appear side by side in the file.
                                                           wordDoc = System.IO.File.ReadAllText(tempFile)

                                                           For Each tm As TemplateMapping In ft.FieldMappings
                                                               ' Mappings are applied in list order, each replacing
                                                               ' all of its occurrences. If A's value contains
                                                               ' "%%B%%" and B comes later in the list, that
                                                               ' inserted text is replaced too.
                                                               wordDoc = wordDoc.Replace($"%%{tm.Destination}%%", tm.Value)
                                                           Next

                                                           ' CreateDirectory does nothing when the folder
                                                           ' already exists, so no check is needed first.
                                                           System.IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(ft.DestinationFilePath))

                                                           ' WriteAllText overwrites any existing file at the
                                                           ' destination.
                                                           File.WriteAllText(ft.DestinationFilePath, wordDoc)

                                                       Catch ex As Exception
                                                           ' The caller already has True, so this log entry is
                                                           ' the only record of a failed write.
                                                           AllBeltadorLog.AddLogItem("Failed to write the Word template output '" & ft.DestinationFilePath & "'", LogItem.DataservEvents.OutputDataWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                                                       Finally
                                                       End Try
                                                   End Sub)
        Else

            'File Stuff

            Dim tmpFile = System.IO.Path.GetTempFileName()
            ' Work happens on a copy so the template is never changed. Overwrite must be True
            ' because GetTempFileName has already created the file.
            File.Copy(sourceFile, tmpFile, True)

            ' The copy is opened for editing, so changes made to the document tree are saved into
            ' tmpFile when the package closes.
            Dim wordDoc As DocumentFormat.OpenXml.Packaging.WordprocessingDocument = DocumentFormat.OpenXml.Packaging.WordprocessingDocument.Open(tmpFile, True)
            Dim docText As String = Nothing
            Dim sr As StreamReader = New StreamReader(wordDoc.MainDocumentPart.GetStream)
            Using (sr)
                docText = sr.ReadToEnd()
            End Using

            For Each tm As TemplateMapping In ft.FieldMappings

                ' The same document tree is used for every mapping, so each pass sees the edits
                ' made by earlier mappings.
                Dim doc As DocumentFormat.OpenXml.Wordprocessing.Document = wordDoc.MainDocumentPart.Document
                Dim placeholder As String = $"%%{tm.Destination}%%"
                Dim currentToken As New System.Text.StringBuilder
                ' texts is a lazy query, and Count and ElementAtOrDefault enumerate it again each
                ' time. Indexes stay stable because only Text values change, and no nodes are
                ' added or removed.
                Dim texts = doc.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Text)()

                For textIndex = 0 To texts.Count - 1
                    Dim text = texts.ElementAtOrDefault(textIndex)
                    ' A candidate starts only at a text run whose text begins with the
                    ' placeholder's first character, which is always "%".
                    If text.Text.StartsWith(placeholder(0)) Then
                        currentToken.Append(text.Text)
                        Dim idx As Integer = textIndex
                        'Match or buld a match
                        While currentToken.Length < placeholder.Length AndAlso idx < texts.Count - 1
                            idx = idx + 1
                            currentToken.Append(texts.ElementAtOrDefault(idx).Text)
                        End While
                        'We might still be half way thought accumlating the string, if we just exited the string then we're doomed
                        If currentToken.ToString.Contains(placeholder) Then
                            Dim newText = currentToken.ToString.Replace(placeholder, tm.Value)
                            ' The merged text, with the value in place, goes into the first run,
                            ' so the whole result takes that run's formatting.
                            text.Text = newText
                            ' The runs that were used up are emptied. When the placeholder lay in
                            ' one run, idx equals textIndex and this loop does nothing.
                            For idx2 = textIndex + 1 To idx
                                texts.ElementAtOrDefault(idx2).Text = String.Empty
                            Next
                        End If
                        ' The token is cleared so the next candidate run starts from empty.
                        currentToken.Clear()
                    End If
                Next
            Next


            ' Closing the package writes the edited tree back to tmpFile, so this must happen
            ' before tmpFile is copied below.
            wordDoc.Close()

            If Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(ft.DestinationFilePath)) Then
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(ft.DestinationFilePath))
            End If

            Select Case ft.WordFileOutputType
                Case FileTemplate.WordFileOutput.PDF
                Case Else
            End Select

            ' The destination is overwritten, then the temp copy is removed.
            File.Copy(tmpFile, ft.DestinationFilePath, True)
            File.Delete(tmpFile)
        End If

        If scrapedException Is Nothing = False Then
            Throw scrapedException
        End If

    End Function

    ''' <summary>
    ''' Treats row 0 of Tables(0) as the graph-wide options. It adds one series for each Series row
    ''' linked to that row by GraphOptions_Id, gives every series a point from each data row, and
    ''' returns the rendered image.
    ''' </summary>
    Private Function CreateGraph(ByVal dsGraphRows() As DataRow, ByVal dsGraphOptions As DataSet) As Bitmap

        'Get the Options row
        Dim graphOptionsDataRow As DataRow = dsGraphOptions.Tables(0).Rows(0)

        Dim dsGraph As New BeltadorGraphics.DataservGraph
        dsGraph.EnableLegend = True
        dsGraph.Size = New Size(CInt(graphOptionsDataRow("Width")), CInt(graphOptionsDataRow("Height")))
        dsGraph.ScalePrecision = CInt(graphOptionsDataRow("ScalePrecision"))
        dsGraph.GraphLabel = CStr(graphOptionsDataRow("GraphLabel"))

        'Get SERIES settings
        Dim seriesSettings() As DataRow = dsGraphOptions.Tables("Series").Select("GraphOptions_Id=" & graphOptionsDataRow("GraphOptions_Id"))

        ' Each Series row becomes its own series, plotted from the same data rows with its own
        ' XCol and YCol.
        For Each seriesRow In seriesSettings

            'Add SERIES
            With seriesRow
                Dim graphSeries As New BeltadorGraphics.DataservGraphSeries
                graphSeries.AutoScaleX = CBool(.Item("AutoScaleX"))
                graphSeries.AutoScaleY = CBool(.Item("AutoScaleY"))
                ' FromArgb reads the int as packed ARGB with alpha in the high byte. -16776961 is
                ' 0xFF0000FF, opaque blue, while 255 gives a fully transparent blue.
                graphSeries.Color = Color.FromArgb(CInt(.Item("Color")))
                graphSeries.PointSize = CInt(.Item("PointSize"))
                graphSeries.LineSize = CInt(.Item("LineSize"))
                graphSeries.ConnectPoints = CBool(.Item("ConnectPoints"))
                graphSeries.YScaleLogarithmic = CBool(.Item("YScaleLogarithmic"))
                graphSeries.XScaleLogarithmic = CBool(.Item("XScaleLogarithmic"))
                ' Fixed scale limits are read only when auto-scaling is off for that axis;
                ' otherwise those columns are not used.
                If Not .Item("AutoScaleY") Then
                    graphSeries.YScaleMax = CDbl(.Item("YScaleMax"))
                    graphSeries.YScaleMin = CDbl(.Item("YScaleMin"))
                End If
                If Not .Item("AutoScaleX") Then
                    graphSeries.XScaleMax = CDbl(.Item("XScaleMax"))
                    graphSeries.XScaleMin = CDbl(.Item("XScaleMin"))
                End If
                ' "Time" and "Vacuum" stay as labels unless the optional label columns below hold
                ' non-null values.
                graphSeries.XLabelText = "Time"
                graphSeries.YLabelText = "Vacuum"
                ' FontStyle is a set of bit flags, so a stored 3 gives Bold plus Italic.
                graphSeries.Font = New Font(.Item("FontFamily").ToString(), CSng(.Item("FontSize")), CType(.Item("FontStyle"), FontStyle))
                graphSeries.ConnectPoints = True

                ' Each optional column is applied only when it exists and is not DBNull; otherwise
                ' the setting assigned earlier stays.
                If .Table.Columns.Contains("YLabelText") AndAlso Not IsDBNull(.Item("YLabelText")) Then
                    graphSeries.YLabelText = .Item("YLabelText")
                End If

                If .Table.Columns.Contains("XLabelText") AndAlso Not IsDBNull(.Item("XLabelText")) Then
                    graphSeries.XLabelText = .Item("XLabelText")
                End If


                If .Table.Columns.Contains("DisableYScale") AndAlso Not IsDBNull(.Item("DisableYScale")) Then
                    graphSeries.DisableYScaleLabels = CBool(.Item("DisableYScale"))
                End If


                If .Table.Columns.Contains("DisableXScale") AndAlso Not IsDBNull(.Item("DisableXScale")) Then
                    graphSeries.DisableXScaleLabels = CBool(.Item("DisableXScale"))
                End If


                If .Table.Columns.Contains("YScaleLabelPosition") AndAlso Not IsDBNull(.Item("YScaleLabelPosition")) Then
                    ' The stored int is cast straight to the LabelPostion enum, with no range
                    ' check.
                    graphSeries.YScaleLabelPosition = CType(.Item("YScaleLabelPosition"), BeltadorGraphics.DataservGraphSeries.LabelPostion)
                End If

                If .Table.Columns.Contains("XScaleLabelPosition") AndAlso Not IsDBNull(.Item("XScaleLabelPosition")) Then
                    graphSeries.XScaleLabelPosition = CType(.Item("XScaleLabelPosition"), BeltadorGraphics.DataservGraphSeries.LabelPostion)
                End If

                If .Table.Columns.Contains("YLabelPosition") AndAlso Not IsDBNull(.Item("YLabelPosition")) Then
                    graphSeries.YLabelPosition = CType(.Item("YLabelPosition"), BeltadorGraphics.DataservGraphSeries.LabelPostion)
                End If

                If .Table.Columns.Contains("XLabelPosition") AndAlso Not IsDBNull(.Item("XLabelPosition")) Then
                    graphSeries.XLabelPostion = CType(.Item("XLabelPosition"), BeltadorGraphics.DataservGraphSeries.LabelPostion)
                End If

                If .Table.Columns.Contains("SeriesName") AndAlso Not IsDBNull(.Item("SeriesName")) Then
                    graphSeries.Name = .Item("SeriesName")
                End If



                ' The series is added before its points are set; SetPoints below fills this same
                ' object.
                dsGraph.AddSeries(graphSeries)

                'Add POINTS to SERIES
                Dim xCol As Double
                Dim yCol As Double
                Dim listX As New List(Of Double)
                Dim listY As New List(Of Double)
                ' Each data row gives one point. The cells named by XCol and YCol must convert to
                ' Double, or the conversion throws and the exception leaves CreateGraph.
                For Each gDataRow As DataRow In dsGraphRows
                    With gDataRow
                        xCol = .Item(seriesRow("XCol"))
                        yCol = .Item(seriesRow("YCol"))
                        listX.Add(xCol)
                        listY.Add(yCol)
                    End With
                Next
                graphSeries.SetPoints(listX, listY)

            End With
        Next

        ' The graph is redrawn so the image taken next reflects all the series and points added.
        dsGraph.ForcedRedraw()

        Return dsGraph.GetImage(True)
    End Function

    ''' <summary>
    ''' Output is written only when This is a BeltadorCycle.Circuit; otherwise nothing is written.
    ''' Any exception is caught below and logged, and the function then returns False.
    ''' </summary>
    Function ProcessFileTemplate_XML(This As Object, ByVal ft As FileTemplate) As Boolean
        ProcessFileTemplate_XML = True
        Try

            If TypeOf This Is BeltadorCycle.Circuit Then
                ' leakStatus becomes True if any mapping's resolved value is exactly "FAIL". It is
                ' used only for the LEAKSTATUS mapping below.
                Dim leakStatus As Boolean = False
                For Each tm As TemplateMapping In ft.FieldMappings

                    Dim scrapedItem As Object = RegularExpression.Parse(tm.Source, Nothing)
                    ' Same conversion as in the Word path but with no RecipeField branch, so such
                    ' a value goes through ToString. A null result becomes "NULL" without a log
                    ' entry.
                    If TypeOf scrapedItem Is Tag Then
                        tm.Value = CType(scrapedItem, Tag).Value.ToString
                    ElseIf TypeOf scrapedItem Is String Then
                        tm.Value = scrapedItem.ToString()
                    ElseIf TypeOf scrapedItem Is ScanItem Then
                        tm.Value = CType(scrapedItem, ScanItem).Value
                    Else
                        tm.Value = If(scrapedItem Is Nothing, "NULL", scrapedItem.ToString())
                    End If
                    If tm.Value = "FAIL" Then
                        'This should be part of your mapping code, but for now... do it here
                        leakStatus = True

                    End If

                Next

                'Start doing the file transfer
                'EnsureDestinationPath is VALID
                ft.DestinationFilePath = RegularExpression.ParseInserts(ft.DestinationFilePath)

                Try
                    ' Same validity probe as in the Word path: if GetFullPath throws, the text is
                    ' resolved with Parse and stored.
                    Path.GetFullPath(ft.DestinationFilePath)
                Catch ex As Exception
                    ft.DestinationFilePath = RegularExpression.Parse(ft.DestinationFilePath, Nothing)
                End Try


                Dim sourceFile As String = RegularExpression.ParseInserts(ft.TemplateFilePath)
                ' A bare file name is joined to ConfigurationDataPath with no separator, as in the
                ' Word path.
                If sourceFile.Contains("\") = False Then
                    sourceFile = AlveZa.Global.Configuration.ConfigurationDataPath & sourceFile
                End If

                Dim dsTemplate As New DataSet
                AllBeltadorLog.AddLogItem("Reading " & sourceFile & " into dsTemplate", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                ' With ReadSchema, a schema inside the file fixes the column types. Otherwise
                ' tables and columns are inferred from the element structure.
                dsTemplate.ReadXml(sourceFile, If(ft.ReadSchema, XmlReadMode.ReadSchema, XmlReadMode.InferSchema))


                'Now we need to take the scraped data in ft.Mappings and push it unto the DataSet in Memory
                For Each tm As TemplateMapping In ft.FieldMappings

                    'Only really need tm.Value to be set here..., let everything else be resolved in the Scraping section above
                    If tm.Source = "TAGGROUP::DATASERVTAGS::TAG::LEAKSTATUS" Then
                        ' This mapping gets an overall result instead of its own value: "FAIL" if
                        ' any mapping resolved to "FAIL", else "PASS". The table is found by
                        ' DestinationIdentifier, the row by DestinationIndex and the column by
                        ' Destination; a missing one throws and makes the function return False.
                        dsTemplate.Tables(tm.DestinationIdentifier).Rows(tm.DestinationIndex).Item(tm.Destination) = If(leakStatus, "FAIL", "PASS")

                    Else
                        ' Every other mapping writes its resolved text into the cell addressed by
                        ' table name, row index and column name.
                        dsTemplate.Tables(tm.DestinationIdentifier).Rows(tm.DestinationIndex).Item(tm.Destination) = tm.Value
                    End If

                Next

                'update file
                AllBeltadorLog.AddLogItem("Saving file to " & ft.DestinationFilePath, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                ' WriteXml overwrites the destination file, and embeds the schema only when
                ' WriteSchema is set.
                dsTemplate.WriteXml(ft.DestinationFilePath, If(ft.WriteSchema, XmlWriteMode.WriteSchema, XmlWriteMode.IgnoreSchema))

            End If

        Catch ex As Exception
            ' Any failure, from path parsing through writing, ends here. The path logged is
            ' whatever ft.DestinationFilePath held at that moment, resolved or not.
            AllBeltadorLog.AddLogItem("Failed to write the XML template output '" & ft.DestinationFilePath & "'", LogItem.DataservEvents.OutputDataWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            ProcessFileTemplate_XML = False
        End Try
    End Function

End Module
