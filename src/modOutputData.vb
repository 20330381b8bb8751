' Turns a finished circuit, or a stream sample, into output cache files. For each of the object's
' output mappings it builds a DataSet with two tables: a DESTINATION table describing the target,
' and a table holding one row whose columns come from the mapping's field mappings. It fills each
' column by parsing that field's source expression, then writes the DataSet as XML with schema
' under ConfigurationDataPath\OutputCache\<table name>. ProcessOutgoingData builds and writes in
' one pass, while ProcessOutgoingData_Split first collects the DataSets through
' ProcessOutgoingData_GenerateDataset and then writes each one with
' ProcessOutgoingData_SaveRecord. For circuits, each table's code field value is pushed into a
' ten-slot tag history in the SpecialStreams tag group and compared with environment items to set
' the running circuit's pass/fail state.
#Region "Imports"

Imports DataservComponents.SnifferTests
Imports DataservNeighborhood
Imports AlveZa.Global
Imports DataservData
Imports AlveZa.Components
Imports System.Collections.Concurrent
Imports Oracle.ManagedDataAccess.Client
Imports System.IO
Imports DataservPlugin

#End Region

''' <summary>
''' The module keeps no fields of its own, so each call works only on its locals and on shared
''' collections such as AllDataservTaglist, AllDataservEnvironmentItems and AllRunningCycles.
''' </summary>
Module modOutputData

#Region "Private Methods"

	''' <summary>
	''' Accepts a Circuit, a DataservSample or a SampleTimer (whose Sample is used), and any other
	''' type throws. It optionally writes sniffer test output, then turns each output mapping into
	''' one row and one XML file. After that it may set the running circuit's PassFail. Most
	''' failures are logged and do not stop later mappings.
	''' </summary>
	Public Sub ProcessOutgoingData(obj As Object)

		Dim CurrentOutputMapping As OutputMapping = Nothing
		' Holds the last mapping index, so an object with no mappings gives -1 and the mapping
		' loop body never runs.
		Dim OutputMappingEnd As Integer = 0
		Dim IsCircuit As Boolean = False
		Dim controlled As Boolean = True
		' Maps a destination table name to the numeric code field value parsed for it during this
		' call, and is read after the loop for the pass/fail check.
		Dim completionCodeKeeper As New Dictionary(Of String, Double)

		If TypeOf obj Is DataservCycle.Circuit Then
			OutputMappingEnd = DirectCast(obj, DataservCycle.Circuit).OutputMappings.Count - 1
			IsCircuit = True
		ElseIf TypeOf obj Is DataservSampling.DataservSample Then
			OutputMappingEnd = DirectCast(obj, DataservSampling.DataservSample).OutputMappings.Count - 1
			IsCircuit = False
		ElseIf TypeOf obj Is SampleTimer Then
			OutputMappingEnd = DirectCast(obj, SampleTimer).Sample.OutputMappings.Count - 1
			IsCircuit = False
		Else
			' OK, WE COULDN'T IDENTIFY THEM - LET'S SCREAM
			Throw New NotImplementedException("Invalid Object Type '" + obj.GetType().ToString() + "' sent to method 'ProcessOutgoingData'")
		End If

		' CLOSURE TEST OUTPUT DATA
		Try
			Dim sniffertestenabled = AllDataservEnvironmentItems.Item("SnifferTestEnabled")

			' Accepts either "-1" or "True", the two string forms a Boolean true commonly takes
			' once converted to text.
			If sniffertestenabled IsNot Nothing AndAlso (sniffertestenabled.Value.ToString.Equals("-1") OrElse sniffertestenabled.Value.ToString.Equals("True")) Then
				' Only a circuit gets past this cast. Any other object, when the flag is on, ends
				' in the outer Catch, which logs it and lets mapping processing continue.
				Dim recipeSnifferTestId As Object = DirectCast(obj, DataservCycle.Circuit).ActiveRecipe.RecipeTableValues("SnifferTest")
				' The Id comparison is late-bound against an Object, and FirstOrDefault yields
				' Nothing when no test matches, so nothing is written.
				Dim snifferTest As SnifferTest = AllDataservSnifferTests.Values.FirstOrDefault(Function(test) test.Id = recipeSnifferTestId)

				If snifferTest IsNot Nothing Then
					' Copies current tag values into the test before any table write, so every
					' sniffer table sees the same values.
					SnifferTestHelpers.SetActualValues(snifferTest, AllDataservTaglist)

					Try
						Dim circuitId As Long = DirectCast(obj, DataservCycle.Circuit).CircuitID
						' Only tables flagged as sniffer tables get a write, one call per table. A
						' throw in any of them skips the remaining tables and is logged below.
						Dim snifferTables As List(Of DataservData.Table) = AllDataservTables.Cast(Of DataservData.Table)().Where(Function(t) t.IsSnifferTable).ToList()

						snifferTables.ForEach(Sub(table) SnifferTestHelpers.WriteToOutputCacheByTable(snifferTest, circuitId, Configuration.ConfigurationDataPath, table))

					Catch ex As Exception
						AllDataservLog.AddLogItem("Failed to write Inficon 'SnifferResult' Data",
											LogItem.DataservEvents.InficonGeneralError,
											ex.Message,
											ex.StackTrace,
											LogLevel.Info)
					End Try
				End If
			End If

		Catch ex As Exception
			AllDataservLog.AddLogItem("Failed to write Inficon 'SnifferResult' Data",
										LogItem.DataservEvents.InficonGeneralError,
										ex.Message,
										ex.StackTrace,
										LogLevel.Info)
		End Try


		' PARSE EACH OF THE OUTPUT MAPPING INTO A RECORD
		For CurrentOutputMappingIndex = 0 To OutputMappingEnd
			' Reset for each mapping, so a parse failure in one mapping does not block the rows of
			' the mappings after it.
			controlled = True

			If IsCircuit = True Then
				CurrentOutputMapping = DirectCast(obj, DataservCycle.Circuit).OutputMappings(CurrentOutputMappingIndex)

				' skip writing output data here if a plugin has processed this mapping
				If (PluginManager.Plugins.Any(Function(p) p.OutputMappingProcessed(CurrentOutputMapping))) Then
					' A plugin claiming the mapping skips it entirely: no dataset, no file and no
					' completion code entry. Only circuits consult plugins.
					Continue For
				End If

				' CUSTOMER SPECIFIC OUTPUT
				Try
					' Runs before the dataset is built and independently of it. Its failure is
					' logged and the mapping is still written to the cache.
					DrariviaCustomOutput(CurrentOutputMapping)
				Catch ex As Exception
					AllDataservLog.AddLogItem("Failure Processing AMS Output", LogItem.DataservEvents.CycleProcessError, ex.Message, ex.StackTrace, LogLevel.Info)
				End Try
			Else
				If TypeOf obj Is DataservSampling.DataservSample Then
					CurrentOutputMapping = DirectCast(obj, DataservSampling.DataservSample).OutputMappings(CurrentOutputMappingIndex)

				Else
					CurrentOutputMapping = DirectCast(obj, SampleTimer).Sample.OutputMappings(CurrentOutputMappingIndex)
				End If
			End If

			' Filled ByRef by CreateOutputDataset with a detached row of the mapping's table. The
			' row only joins that table at Rows.Add, once all fields have parsed.
			Dim drOutputRow As DataRow = Nothing

			' CREATES THE BASIC DATASET THAT WE NEED
			Dim dsOut As DataSet = CreateOutputDataset(CurrentOutputMapping, drOutputRow)

			' The dataset is already built when this check runs, so a disabled table simply
			' discards it. If the check itself throws, the mapping is processed as if enabled.
			Try
				If (CurrentOutputMapping.DestinationTable.DisableProcessing) Then
					Continue For
				End If
			Catch ex As Exception
				AllDataservLog.AddLogItem("Failed to check disable processing correctly.", LogItem.DataservEvents.OutputCacheProcessingFailed, ex.Message, ex.StackTrace, LogLevel.Error)
			End Try

			' ITERATE THROUGH EACH OF THE FIELDS THAT NEED TO BE PARSED HERE - PARSE AND SET THEM IF TO THEIR VALUE
			For FieldMappingIndex = 0 To CurrentOutputMapping.FieldMappings.Count - 1
				Dim strSource As String = CurrentOutputMapping.FieldMappings(FieldMappingIndex).Source
				Dim strDestination As String = CurrentOutputMapping.FieldMappings(FieldMappingIndex).Destination.Name
				' A missing column is only logged. The assignment further down then throws, and
				' its Catch finds no column, so nothing is set for that field.
				If drOutputRow.Table.Columns.Contains(strDestination) = False Then
					AllDataservLog.AddLogItem("The Output Mapping '" & CurrentOutputMapping.Name & "' Contains an Invalid Field Mapping '" & strDestination & "'", LogItem.DataservEvents.OutputDataWriteFailed, LogLevel.Info)
				End If

				If IsVerboseLogging = True Then
					AllDataservLog.AddLogItem("Processing Output Field in Mapping '" + CurrentOutputMapping.Name + "', Source='" + strSource + "', Destination='" + strDestination + "'", LogItem.DataservEvents.OutputFieldParseAttempted, LogLevel.Info)
				End If

				Dim item As Object = Nothing

				Try

					' Resolves the source expression to an object (string, tag, scan item, number,
					' date and so on) or to Nothing, and the Select Case below unwraps it.
					item = RegularExpression.Parse(strSource, Nothing)

					' With "OVERRIDE NULL VALUES" enabled, a TAGGROUP:: source that yields Nothing
					' counts as a broken mapping. For example, "TAGGROUP::G::TAG::X" resolving to
					' Nothing throws here, while a non-tag source yielding Nothing just becomes
					' DBNull.
					If item Is Nothing AndAlso DataservCustomizations.CustomizationHandler.GetInstance.IsEnabled("OVERRIDE NULL VALUES") = True Then

						' DID WE REALLY TRY TO GET A TAG?
						If strSource.Contains("TAGGROUP::") Then
							Throw New System.Exception("Parse Returned Nothing, But Source Indicates its a Real Tag.")
						End If
					End If
				Catch ex As System.Exception
					' Marks the mapping as failed, which means no row is added and no file is
					' written. Exit For abandons the remaining fields of this mapping.
					controlled = False
					AllDataservLog.AddLogItem("Failed to parse OutputMapping field source '" + strSource, LogItem.DataservEvents.OutputFieldParseFailed, ex.Message, ex.StackTrace, LogLevel.Fatal)
					NotifyAllClients(String.Format("Output Mapping '{0}' is broken, record is incomplete.", CurrentOutputMapping.Name))
					Exit For
				End Try


				Try
					' if null, set it to null
					If item Is Nothing Then
						drOutputRow.Item(strDestination) = System.DBNull.Value
					Else
						' Matches the exact runtime type, so a subclass of a listed type, or a
						' numeric width not listed, falls through to Case Else.
						Select Case item.GetType

							' IF ITS JUST A STRING - JUST ASSIGN IT
							Case GetType(String)
								drOutputRow.Item(strDestination) = CType(item, String)

							' IF ITS A RECIPE FIELD USE ITS VALUE
							Case GetType(DataservCycle.RecipeField)
								' Wrapper objects (recipe fields, scan items, tags, environment
								' items) contribute their Value, not the wrapper itself.
								drOutputRow.Item(strDestination) = CType(item, DataservCycle.RecipeField).Value

							Case GetType(Date)
								' A Date goes only into a Date or DateTimeOffset column. Into any
								' other column type neither case matches and the field keeps the
								' row's default.
								Select Case drOutputRow.Table.Columns(strDestination).DataType
									Case GetType(Date)
										drOutputRow.Item(strDestination) = CType(item, Date)

									Case GetType(DateTimeOffset)
										' The DateTimeOffset constructor takes its offset from the
										' Date's Kind: a Utc date gets a zero offset, while a
										' Local or Unspecified date gets the local offset.
										drOutputRow.Item(strDestination) = New DateTimeOffset(CDate(item))

								End Select

							Case GetType(DateTimeOffset)
								drOutputRow.Item(strDestination) = CType(item, DateTimeOffset)

							Case GetType(ScanItem)
								drOutputRow.Item(strDestination) = CType(item, ScanItem).Value

							Case GetType(AlveZa.Components.Tags.Tag)
								drOutputRow.Item(strDestination) = CType(item, AlveZa.Components.Tags.Tag).Value

							' THE INT IS USUALLY COMING BACK FROM A SIZED COMPONENT, LIKE INT32 OR IN16, ETC
							Case GetType(Int32)
								' Only exact Int32 matches here. An Int16 or UInt32 result lands
								' in Case Else and relies on the DataRow's own conversion.
								drOutputRow.Item(strDestination) = CType(item, Int32)

							Case GetType(Int64)
								drOutputRow.Item(strDestination) = CType(item, Int64)

							Case GetType(Decimal)
								drOutputRow.Item(strDestination) = CType(item, Decimal)

							Case GetType(Double)
								drOutputRow.Item(strDestination) = CType(item, Double)

							Case GetType(Single)
								drOutputRow.Item(strDestination) = CType(item, Single)

							Case GetType(Byte)
								drOutputRow.Item(strDestination) = CType(item, Byte)

							Case GetType(DataservEnvironmentItem)
								drOutputRow.Item(strDestination) = CType(item, DataservEnvironmentItem).Value

							Case Else
								' Unknown types are logged first and then still assigned as-is,
								' letting the column type decide whether the value converts.
								AllDataservLog.AddLogItem("Unhandled Output Field Type " & item.GetType.ToString() & " in " & If(IsCircuit, "output data", "stream sample") & " parsing, Mapping='" & CurrentOutputMapping.Name & "', Field='" & strDestination & "'", LogItem.DataservEvents.OutputFieldParseFailed, LogLevel.Info)

								Try

									drOutputRow.Item(strDestination) = item

								Catch ex As Exception
									' This inner Catch keeps a failed conversion away from the
									' outer Catch, so the field keeps its default instead of being
									' explicitly set to DBNull.
									AllDataservLog.AddLogItem("Failed to set Unhandled Output Field Type " & item.GetType.ToString() & " in " & If(IsCircuit, "output data", "stream sample") & " parsing, Mapping='" & CurrentOutputMapping.Name & "', Field='" & strDestination & "' to '" & item.ToString() & "'", LogItem.DataservEvents.OutputFieldParseFailed, LogLevel.Info)

								End Try

						End Select

					End If

				Catch ex As Exception

					' A failed assignment is logged and, when the column exists and the failed
					' value was not already DBNull, the field is set to DBNull so the row can
					' still be written.
					AllDataservLog.AddLogItem(String.Format("Failed To Insert '{0}' of type '{1}' into Output Cache for field '{2}' of type '{3}', assigning 'NULL'", item, If(item Is Nothing, Nothing, item.GetType()), strDestination, If(drOutputRow.Table.Columns.Contains(strDestination), drOutputRow.Table.Columns(strDestination).DataType, Nothing)), LogItem.DataservEvents.OutputCacheProcessingFailed, LogLevel.Info)
					If item IsNot Nothing AndAlso drOutputRow.Table.Columns.Contains(strDestination) Then
						drOutputRow.Item(strDestination) = System.DBNull.Value
					End If
				End Try

				' Only circuits record completion codes, and only for the field named as the
				' table's CodeField. For example, a cell holding 3 gives "3", which parses to 3.0
				' and is stored under the table name, while a DBNull cell gives "" and is not
				' recorded.
				If IsCircuit AndAlso CurrentOutputMapping.DestinationTable.CodeField = strDestination Then
					Dim tmpCodeVal As Double
					If Double.TryParse(drOutputRow.Item(strDestination).ToString, tmpCodeVal) Then
						' Several mappings to the same table overwrite the entry, so the last one
						' processed wins.
						If completionCodeKeeper.ContainsKey(CurrentOutputMapping.DestinationTable.Name) Then
							completionCodeKeeper.Item(CurrentOutputMapping.DestinationTable.Name) = tmpCodeVal
						Else
							completionCodeKeeper.Add(CurrentOutputMapping.DestinationTable.Name, tmpCodeVal)
						End If
					End If
				End If

			Next FieldMappingIndex

			If controlled Then
				' Set Special Circuit Tags for Completion Code Lookup Status
				If IsCircuit AndAlso CurrentOutputMapping.DestinationTable.CodeField <> "" Then
					' obj is passed where a Circuit is expected. This block runs only when
					' IsCircuit is true, so the conversion holds.
					Try
						AddCompletionStatusTags(obj, CurrentOutputMapping.DestinationTable, drOutputRow)
					Catch ex As Exception
						AllDataservLog.AddLogItem("Failed to update Completion Code Stream Tags for Circuit '" & DirectCast(obj, DataservCycle.Circuit).Name & "'", LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace, LogLevel.Info)
					End Try
				End If

				' ADD THE ROW TO THE TABLE
				drOutputRow.Table.Rows.Add(drOutputRow)

				' CREATE OUR FILENAME - UTILIZING DEFINED TAGGROUPS::SCANITEM FOR ALL IDENTIFYING INFO
				Dim strFilename As String = ""
				' The file name carries cycle, circuit, serial, model, local time to the
				' millisecond and a GUID, and the GUID keeps names unique even within the same
				' millisecond.
				If IsCircuit Then
					Dim circuit = DirectCast(obj, DataservCycle.Circuit)
					Try
						' Serial and model are read as scan items of the running cycle. If either
						' does not resolve to a ScanItem, the cast or .Value throws and the Catch
						' builds a shorter name.
						strFilename = "Output_" & circuit.Cycle & "_" & circuit.Name &
									  "_" & DirectCast(RegularExpression.Parse("RUNNINGCYCLE::" & circuit.Cycle & "::SCANITEM::Serial", Nothing), ScanItem).Value &
									  "_" & DirectCast(RegularExpression.Parse("RUNNINGCYCLE::" & circuit.Cycle & "::SCANITEM::Model", Nothing), ScanItem).Value &
									  "_" & Now.Year & "_" & Now.Month & "_" & Now.Day &
									  "_" & Now.Hour & "_" & Now.Minute & "_" & Now.Second & "_" & Now.Millisecond &
									  "_" & Guid.NewGuid().ToString() & ".xml"
					Catch ex As Exception
						' Fallback name in the form Output_<cycle>_<circuit>_<UTC sortable
						' time>_<guid>.xml. The colons of the "s" time format are invalid in
						' Windows file names, so the loop below strips them.
						strFilename = String.Format("Output_{0}_{1}_{2}_{3}.xml", circuit.Cycle, circuit.Name, DateTime.UtcNow.ToString("s", System.Globalization.CultureInfo.InvariantCulture), Guid.NewGuid.ToString())
					End Try
				Else
					Dim tmpSample As DataservSampling.DataservSample

					If TypeOf obj Is DataservSampling.DataservSample Then

						tmpSample = DirectCast(obj, DataservSampling.DataservSample)

					Else

						tmpSample = DirectCast(obj, SampleTimer).Sample

					End If

					strFilename = "StreamSample_" & tmpSample.Name &
								  "_" & Now.Year & "_" & Now.Month & "_" & Now.Day &
								  "_" & Now.Hour & "_" & Now.Minute & "_" & Now.Second & "_" & Now.Millisecond &
								  "_" & Guid.NewGuid().ToString() & ".xml"
				End If
				' Removes NUL characters, then "%", then every character the platform rejects in
				' file names. This only affects the name; the directory part is built separately.
				strFilename = strFilename.Replace(Convert.ToChar(0), "")
				strFilename = Replace(strFilename, "%", "")
				For Each c As Char In Path.GetInvalidFileNameChars()
					strFilename = Replace(strFilename, c, "")
				Next

				' PUT EACH SET (FILE) OF DATA INTO ITS OWN DIRECTORY STRUCTURE
				Dim strFullFilename As String = Path.Combine(Configuration.ConfigurationDataPath, "OutputCache", CurrentOutputMapping.DestinationTable.Name)

				Try
					'determine if the directory exists yet
					If Not Directory.Exists(strFullFilename) Then
						' IF WE CAN'T CREATE THE DIRECTORY STRUCTURE - THEN THROW AN EXCEPTION
						Directory.CreateDirectory(strFullFilename)
					End If

					' BUILD FULL FILENAME INTO FULLY QUALIFIED PATH
					Dim newfilename As String = Path.Combine(Path.GetFullPath(strFullFilename), strFilename)
					' Checks the full path against 255 characters. When it is longer, a bare GUID
					' name (36 characters plus ".xml") in the same directory replaces it, so the
					' identifying parts are lost from the name but are still inside the data.
					If newfilename.Length > 255 Then
						newfilename = Path.Combine(strFullFilename, Guid.NewGuid().ToString() & ".xml")
						AllDataservLog.AddLogItem("File name '" & strFilename & "' caused the file name to be to long, consider renaming the table '" & CurrentOutputMapping.DestinationTable.Name & "' to make the filename shoreter.  A GUID will be substituted.", LogItem.DataservEvents.OutputFileNameTooLarge, LogLevel.Info)
					End If

					' WRITE THE XML OUT TO THE FILE
					dsOut.WriteXml(newfilename, XmlWriteMode.WriteSchema)
				Catch ex As Exception
					' The fallback path below is built by concatenation, so the file lands
					' directly in ConfigurationDataPath, outside the OutputCache tree.
					AllDataservLog.AddLogItem("Failed to write output cache file '" + strFullFilename + strFilename + "'", LogItem.DataservEvents.FileOperationFailed, ex.Message, ex.StackTrace, LogLevel.Info)
					' ConfigurationDataPath is joined by plain concatenation, so it is
					' expected to end with a separator. A failure of this write is ignored.
					Try
						dsOut.WriteXml(AlveZa.Global.Configuration.ConfigurationDataPath + "FailedWrite_" + strFilename, XmlWriteMode.WriteSchema)
					Catch
					End Try
				End Try

			Else
				' A failed mapping writes nothing and adds no completion status tags. The log line
				' is all that records it.
				AllDataservLog.AddLogItem("Output Mapping Not 100% Successful, Completion Status Tags will not be created.", LogItem.DataservEvents.OutputFieldParseFailed, LogLevel.Info)
			End If

		Next CurrentOutputMappingIndex

		'check for a completion code success
		If IsCircuit Then
			' After all mappings, two environment items name a table and the expected code value
			' for it. If either is missing, PassFail is left untouched.
			Dim completionCodeTableString = AllDataservEnvironmentItems("CompletionCodeCheck_Table")
			Dim completionCodeValueString = AllDataservEnvironmentItems("CompletionCodeCheck_Value")
			If completionCodeTableString IsNot Nothing AndAlso completionCodeValueString IsNot Nothing Then
				' Only a code actually recorded for that table in this call decides the result. A
				' table whose code did not parse leaves PassFail as it was.
				If completionCodeKeeper.ContainsKey(completionCodeTableString.Value.ToString) Then
					Dim tmpCodeVal As Double
					Dim tmpCircuit As DataservCycle.Circuit = DirectCast(obj, DataservCycle.Circuit)
					' PassFail is set on the circuit instance held in AllRunningCycles, looked up
					' by cycle and name, not on obj directly.
					Dim circuitFromEngine As DataservCycle.Circuit = AllRunningCycles.Item(tmpCircuit.Cycle).Circuits.Item(tmpCircuit.Name)
					If Double.TryParse(completionCodeValueString.Value.ToString, tmpCodeVal) Then
						' Uses exact Double equality. For example, expected "0" with a recorded 0
						' gives Pass, while a recorded 12 gives Fail. An expected value that does
						' not parse changes nothing.
						If completionCodeKeeper(completionCodeTableString.Value.ToString) = tmpCodeVal Then
							circuitFromEngine.PassFail = DataservCycle.Circuit.PassFailState.Pass
						Else
							circuitFromEngine.PassFail = DataservCycle.Circuit.PassFailState.Fail
						End If
					End If
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Runs the same processing as ProcessOutgoingData, but in two phases: every dataset is built,
	''' and pass/fail set, before any file is written. A save failure for one dataset is logged and
	''' does not stop the others.
	''' </summary>
	Public Sub ProcessOutgoingData_Split(obj As Object)

		Dim listDataSets As List(Of System.Data.DataSet) = ProcessOutgoingData_GenerateDataset(obj)

		' PARSE EACH OF THE OUTPUT MAPPING INTO A RECORD
		For Each dsOut As System.Data.DataSet In listDataSets

			Try
				' The Boolean result is ignored here. Only exceptions reach the Catch.
				ProcessOutgoingData_SaveRecord(obj, dsOut)

			Catch ex As Exception
				AllDataservLog.AddLogItem("Failed to Generate Cache File for Output Dataset.", LogItem.DataservEvents.OutputCacheProcessingFailed, ex.Message, ex.StackTrace, LogLevel.Info)
			End Try
		Next

	End Sub


	''' <summary>
	''' Mirrors ProcessOutgoingData step for step, but returns the filled DataSets instead of
	''' writing them. The list holds one DataSet per mapping that parsed fully, in mapping order.
	''' </summary>
	Public Function ProcessOutgoingData_GenerateDataset(obj As Object) As List(Of System.Data.DataSet)

		Dim CurrentOutputMapping As OutputMapping = Nothing
		Dim OutputMappingEnd As Integer = 0
		Dim IsCircuit As Boolean = False
		Dim controlled As Boolean = True
		Dim completionCodeKeeper As New Dictionary(Of String, Double)

		If TypeOf obj Is DataservCycle.Circuit Then
			OutputMappingEnd = DirectCast(obj, DataservCycle.Circuit).OutputMappings.Count - 1
			IsCircuit = True
		ElseIf TypeOf obj Is DataservSampling.DataservSample Then
			OutputMappingEnd = DirectCast(obj, DataservSampling.DataservSample).OutputMappings.Count - 1
			IsCircuit = False
		ElseIf TypeOf obj Is SampleTimer Then
			OutputMappingEnd = DirectCast(obj, SampleTimer).Sample.OutputMappings.Count - 1
			IsCircuit = False
		Else
			' OK, WE COULDN'T IDENTIFY THEM - LET'S SCREAM
			Throw New NotImplementedException("Invalid Object Type '" + obj.GetType().ToString() + "' sent to method 'ProcessOutgoingData'")
		End If

		' datasets return in a list so salesforce can write a new record for each table.  The old way does everything on one record
		Dim listDataSets As New List(Of System.Data.DataSet)()

		' CLOSURE TEST OUTPUT DATA
		Try
			Dim sniffertestenabled = AllDataservEnvironmentItems.Item("SnifferTestEnabled")

			If sniffertestenabled IsNot Nothing AndAlso (sniffertestenabled.Value.ToString.Equals("-1") OrElse sniffertestenabled.Value.ToString.Equals("True")) Then
				' As in ProcessOutgoingData, only a circuit passes this cast when the flag is on.
				' Otherwise the outer Catch logs it and the mapping loop still runs.
				Dim recipeSnifferTestId As Object = DirectCast(obj, DataservCycle.Circuit).ActiveRecipe.RecipeTableValues("SnifferTest")
				Dim snifferTest As SnifferTest = AllDataservSnifferTests.Values.FirstOrDefault(Function(test) test.Id = recipeSnifferTestId)

				If snifferTest IsNot Nothing Then
					SnifferTestHelpers.SetActualValues(snifferTest, AllDataservTaglist)

					Try
						Dim circuitId As Long = DirectCast(obj, DataservCycle.Circuit).CircuitID
						Dim snifferTables As List(Of DataservData.Table) = AllDataservTables.Cast(Of DataservData.Table)().Where(Function(t) t.IsSnifferTable).ToList()

						' Sniffer output is still written straight to the cache here, so it is not
						' part of the returned list.
						snifferTables.ForEach(Sub(dsTable) SnifferTestHelpers.WriteToOutputCacheByTable(snifferTest, circuitId, Configuration.ConfigurationDataPath, dsTable))

					Catch ex As Exception
						AllDataservLog.AddLogItem("Failed to write Inficon 'SnifferResult' Data",
											LogItem.DataservEvents.InficonGeneralError,
											ex.Message,
											ex.StackTrace,
											LogLevel.Info)
					End Try
				End If
			End If

		Catch ex As Exception
			AllDataservLog.AddLogItem("Failed to write Inficon 'SnifferResult' Data",
										LogItem.DataservEvents.InficonGeneralError,
										ex.Message,
										ex.StackTrace,
										LogLevel.Info)
		End Try


		' PARSE EACH OF THE OUTPUT MAPPING INTO A RECORD
		For CurrentOutputMappingIndex = 0 To OutputMappingEnd
			' Reset for each mapping, so one failure excludes only that mapping's DataSet from the
			' list.
			controlled = True

			If IsCircuit = True Then
				CurrentOutputMapping = DirectCast(obj, DataservCycle.Circuit).OutputMappings(CurrentOutputMappingIndex)

				' skip writing output data here if a plugin has processed this mapping
				If (PluginManager.Plugins.Any(Function(p) p.OutputMappingProcessed(CurrentOutputMapping))) Then
					' A plugin-claimed mapping adds no DataSet to the list.
					Continue For
				End If

				' CUSTOMER SPECIFIC OUTPUT
				Try
					DrariviaCustomOutput(CurrentOutputMapping)
				Catch ex As Exception
					AllDataservLog.AddLogItem("Failure Processing AMS Output", LogItem.DataservEvents.CycleProcessError, ex.Message, ex.StackTrace, LogLevel.Info)
				End Try
			Else
				If TypeOf obj Is DataservSampling.DataservSample Then
					CurrentOutputMapping = DirectCast(obj, DataservSampling.DataservSample).OutputMappings(CurrentOutputMappingIndex)

				Else
					CurrentOutputMapping = DirectCast(obj, SampleTimer).Sample.OutputMappings(CurrentOutputMappingIndex)
				End If
			End If

			Dim drOutputRow As DataRow = Nothing

			' CREATES THE BASIC DATASET THAT WE NEED
			Dim dsOut As DataSet = CreateOutputDataset(CurrentOutputMapping, drOutputRow)

			Try
				If (CurrentOutputMapping.DestinationTable.DisableProcessing) Then
					' Disabled tables are left out of the returned list.
					Continue For
				End If
			Catch ex As Exception
				AllDataservLog.AddLogItem("Failed to check disable processing correctly.", LogItem.DataservEvents.OutputCacheProcessingFailed, ex.Message, ex.StackTrace, LogLevel.Error)
			End Try

			' ITERATE THROUGH EACH OF THE FIELDS THAT NEED TO BE PARSED HERE - PARSE AND SET THEM IF TO THEIR VALUE
			For FieldMappingIndex = 0 To CurrentOutputMapping.FieldMappings.Count - 1
				Dim strSource As String = CurrentOutputMapping.FieldMappings(FieldMappingIndex).Source
				Dim strDestination As String = CurrentOutputMapping.FieldMappings(FieldMappingIndex).Destination.Name
				If drOutputRow.Table.Columns.Contains(strDestination) = False Then
					AllDataservLog.AddLogItem("The Output Mapping '" & CurrentOutputMapping.Name & "' Contains an Invalid Field Mapping '" & strDestination & "'", LogItem.DataservEvents.OutputDataWriteFailed, LogLevel.Info)
				End If

				If IsVerboseLogging = True Then
					AllDataservLog.AddLogItem("Processing Output Field in Mapping '" + CurrentOutputMapping.Name + "', Source='" + strSource + "', Destination='" + strDestination + "'", LogItem.DataservEvents.OutputFieldParseAttempted, LogLevel.Info)
				End If

				Dim item As Object = Nothing

				Try

					' When "EVALUATE LITEPORT ITEMS" is off, a TAGGROUP:: source yielding Nothing
					' fails the mapping, and when it is on, the Nothing is stored as DBNull.
					' ProcessOutgoingData instead fails such sources only when its own "OVERRIDE
					' NULL VALUES" customization is on.
					item = RegularExpression.Parse(strSource, Nothing)

					' LitePoint items that record pass/fail events are parsed here; tag evaluation
					' checks whether the item parses here and overrides its value
					If item Is Nothing AndAlso DataservCustomizations.CustomizationHandler.GetInstance.IsEnabled("EVALUATE LITEPORT ITEMS") = False Then

						' DID WE REALLY TRY TO GET A TAG?
						If strSource.Contains("TAGGROUP::") Then
							Throw New System.Exception("Parse Returned Nothing, But Source Indicates its a Real Tag.")
						End If
					End If
				Catch ex As System.Exception
					' Marks the mapping as failed, which keeps its DataSet out of the result. Exit
					' For drops the remaining fields.
					controlled = False
					AllDataservLog.AddLogItem("Failed to parse OutputMapping field source '" + strSource, LogItem.DataservEvents.OutputFieldParseFailed, ex.Message, ex.StackTrace, LogLevel.Fatal)
					NotifyAllClients(String.Format("Output Mapping '{0}' is broken, record is incomplete.", CurrentOutputMapping.Name))
					Exit For
				End Try


				Try
					' if null, set it to null
					If item Is Nothing Then
						drOutputRow.Item(strDestination) = System.DBNull.Value
					Else
						' The same exact-type unwrapping and conversion as in ProcessOutgoingData;
						' a change to one should normally be mirrored in the other.
						Select Case item.GetType

							' IF ITS JUST A STRING - JUST ASSIGN IT
							Case GetType(String)
								drOutputRow.Item(strDestination) = CType(item, String)

							' IF ITS A RECIPE FIELD USE ITS VALUE
							Case GetType(DataservCycle.RecipeField)
								drOutputRow.Item(strDestination) = CType(item, DataservCycle.RecipeField).Value

							Case GetType(Date)
								Select Case drOutputRow.Table.Columns(strDestination).DataType
									Case GetType(Date)
										drOutputRow.Item(strDestination) = CType(item, Date)

									Case GetType(DateTimeOffset)
										drOutputRow.Item(strDestination) = New DateTimeOffset(CDate(item))

								End Select

							Case GetType(DateTimeOffset)
								drOutputRow.Item(strDestination) = CType(item, DateTimeOffset)

							Case GetType(ScanItem)
								drOutputRow.Item(strDestination) = CType(item, ScanItem).Value

							Case GetType(AlveZa.Components.Tags.Tag)
								drOutputRow.Item(strDestination) = CType(item, AlveZa.Components.Tags.Tag).Value

							' THE INT IS USUALLY COMING BACK FROM A SIZED COMPONENT, LIKE INT32 OR IN16, ETC
							Case GetType(Int32)
								drOutputRow.Item(strDestination) = CType(item, Int32)

							Case GetType(Int64)
								drOutputRow.Item(strDestination) = CType(item, Int64)

							Case GetType(Decimal)
								drOutputRow.Item(strDestination) = CType(item, Decimal)

							Case GetType(Double)
								drOutputRow.Item(strDestination) = CType(item, Double)

							Case GetType(Single)
								drOutputRow.Item(strDestination) = CType(item, Single)

							Case GetType(Byte)
								drOutputRow.Item(strDestination) = CType(item, Byte)

							Case GetType(DataservEnvironmentItem)
								drOutputRow.Item(strDestination) = CType(item, DataservEnvironmentItem).Value

							Case Else
								AllDataservLog.AddLogItem("Unhandled Output Field Type " & item.GetType.ToString() & " in " & If(IsCircuit, "output data", "stream sample") & " parsing, Mapping='" & CurrentOutputMapping.Name & "', Field='" & strDestination & "'", LogItem.DataservEvents.OutputFieldParseFailed, LogLevel.Info)

								Try

									drOutputRow.Item(strDestination) = item

								Catch ex As Exception
									AllDataservLog.AddLogItem("Failed to set Unhandled Output Field Type " & item.GetType.ToString() & " in " & If(IsCircuit, "output data", "stream sample") & " parsing, Mapping='" & CurrentOutputMapping.Name & "', Field='" & strDestination & "' to '" & item.ToString() & "'", LogItem.DataservEvents.OutputFieldParseFailed, LogLevel.Info)

								End Try

						End Select

					End If

				Catch ex As Exception

					AllDataservLog.AddLogItem(String.Format("Failed To Insert '{0}' of type '{1}' into Output Cache for field '{2}' of type '{3}', assigning 'NULL'", item, If(item Is Nothing, Nothing, item.GetType()), strDestination, If(drOutputRow.Table.Columns.Contains(strDestination), drOutputRow.Table.Columns(strDestination).DataType, Nothing)), LogItem.DataservEvents.OutputCacheProcessingFailed, LogLevel.Info)
					If item IsNot Nothing AndAlso drOutputRow.Table.Columns.Contains(strDestination) Then
						drOutputRow.Item(strDestination) = System.DBNull.Value
					End If
				End Try

				' Records the parsed code per table, with later mappings to the same table
				' overwriting earlier ones, exactly as in ProcessOutgoingData.
				If IsCircuit AndAlso CurrentOutputMapping.DestinationTable.CodeField = strDestination Then
					Dim tmpCodeVal As Double
					If Double.TryParse(drOutputRow.Item(strDestination).ToString, tmpCodeVal) Then
						If completionCodeKeeper.ContainsKey(CurrentOutputMapping.DestinationTable.Name) Then
							completionCodeKeeper.Item(CurrentOutputMapping.DestinationTable.Name) = tmpCodeVal
						Else
							completionCodeKeeper.Add(CurrentOutputMapping.DestinationTable.Name, tmpCodeVal)
						End If
					End If
				End If

			Next FieldMappingIndex

			If controlled Then
				' Set Special Circuit Tags for Completion Code Lookup Status
				If IsCircuit AndAlso CurrentOutputMapping.DestinationTable.CodeField <> "" Then
					Try
						' The completion status tags are updated during generation, before any
						' DataSet from this call is saved.
						AddCompletionStatusTags(obj, CurrentOutputMapping.DestinationTable, drOutputRow)
					Catch ex As Exception
						AllDataservLog.AddLogItem("Failed to update Completion Code Stream Tags for Circuit '" & DirectCast(obj, DataservCycle.Circuit).Name & "'", LogItem.DataservEvents.TagValueAssignmentFailed, ex.Message, ex.StackTrace, LogLevel.Info)
					End Try
				End If

				' ADD THE ROW TO THE TABLE
				drOutputRow.Table.Rows.Add(drOutputRow)

				' Added only after its row joined the table, so each returned DataSet holds
				' exactly one DESTINATION row and one data row.
				listDataSets.Add(dsOut)
			Else
				AllDataservLog.AddLogItem("Output Mapping Not 100% Successful, Completion Status Tags will not be created.", LogItem.DataservEvents.OutputFieldParseFailed, LogLevel.Info)
			End If

		Next CurrentOutputMappingIndex

		'check for a completion code success
		If IsCircuit Then
			Dim completionCodeTableString = AllDataservEnvironmentItems("CompletionCodeCheck_Table")
			Dim completionCodeValueString = AllDataservEnvironmentItems("CompletionCodeCheck_Value")
			If completionCodeTableString IsNot Nothing AndAlso completionCodeValueString IsNot Nothing Then
				If completionCodeKeeper.ContainsKey(completionCodeTableString.Value.ToString) Then
					Dim tmpCodeVal As Double
					Dim tmpCircuit As DataservCycle.Circuit = DirectCast(obj, DataservCycle.Circuit)
					Dim circuitFromEngine As DataservCycle.Circuit = AllRunningCycles.Item(tmpCircuit.Cycle).Circuits.Item(tmpCircuit.Name)
					If Double.TryParse(completionCodeValueString.Value.ToString, tmpCodeVal) Then
						' Exact Double equality against the configured value decides Pass or Fail.
						' This happens before the caller writes any file.
						If completionCodeKeeper(completionCodeTableString.Value.ToString) = tmpCodeVal Then
							circuitFromEngine.PassFail = DataservCycle.Circuit.PassFailState.Pass
						Else
							circuitFromEngine.PassFail = DataservCycle.Circuit.PassFailState.Fail
						End If
					End If
				End If
			End If
		End If

		' May be empty, when there are no mappings or every mapping was skipped, disabled or
		' failed.
		Return listDataSets

	End Function


	''' <summary>
	''' Writes one DataSet produced by ProcessOutgoingData_GenerateDataset. obj is used only for the
	''' type check and the file name, and the directory comes from the DataSet's own DESTINATION
	''' row. The result is True whenever the function returns: an unknown type throws, and write
	''' failures are logged.
	''' </summary>
	Public Function ProcessOutgoingData_SaveRecord(obj As Object, dsOut As System.Data.DataSet) As Boolean

		Dim retBoolean As Boolean = True

		Dim strSourceName As String = "UNKNOWN"
		' CreateOutputDataset always adds exactly one DESTINATION row. A DataSet without that
		' table, column or a non-null name falls back to the "UNKNOWN" directory.
		If dsOut.Tables.Contains("DESTINATION") _
					AndAlso dsOut.Tables("DESTINATION").Columns.Contains("Name") _
					AndAlso dsOut.Tables("DESTINATION").Rows(0) IsNot Nothing _
					AndAlso IsDBNull(dsOut.Tables("DESTINATION").Rows(0).Item("Name")) = False Then
			' THE DESTINATION TABLE NAME IS USED FOR THE CACHE DIRECTORY
			strSourceName = dsOut.Tables("DESTINATION").Rows(0).Item("Name").ToString()
		End If

		Dim IsCircuit As Boolean = False
		Dim controlled As Boolean = True
		Dim completionCodeKeeper As New Dictionary(Of String, Double)

		' DETERMINE THE TYPE OF ITEM WE ARE PROCESSING
		If TypeOf obj Is DataservCycle.Circuit Then

			IsCircuit = True

		ElseIf TypeOf obj Is DataservSampling.DataservSample Then

			IsCircuit = False

		ElseIf TypeOf obj Is SampleTimer Then

			IsCircuit = False

		Else

			' OK, WE COULDN'T IDENTIFY THEM - LET'S SCREAM
			Throw New NotImplementedException("Invalid Object Type '" + obj.GetType().ToString() + "' sent to method 'ProcessOutgoingData'")

		End If

		' CREATE OUR FILENAME - UTILIZING DEFINED TAGGROUPS::SCANITEM FOR ALL IDENTIFYING INFO
		Dim strFilename As String = ""
		If IsCircuit Then

			Dim outputCircuit = DirectCast(obj, DataservCycle.Circuit)
			Try

				' Same name scheme as ProcessOutgoingData, so files from both paths sort alike. A
				' failed serial or model lookup falls back to the shorter UTC-time name.
				strFilename = "Output_" & outputCircuit.Cycle & "_" & outputCircuit.Name &
									   "_" & DirectCast(RegularExpression.Parse("RUNNINGCYCLE::" & outputCircuit.Cycle & "::SCANITEM::Serial", Nothing), ScanItem).Value &
									   "_" & DirectCast(RegularExpression.Parse("RUNNINGCYCLE::" & outputCircuit.Cycle & "::SCANITEM::Model", Nothing), ScanItem).Value &
									   "_" & Now.Year & "_" & Now.Month & "_" & Now.Day &
									   "_" & Now.Hour & "_" & Now.Minute & "_" & Now.Second & "_" & Now.Millisecond &
									   "_" & Guid.NewGuid().ToString() & ".xml"

			Catch ex As Exception
				strFilename = String.Format("Output_{0}_{1}_{2}_{3}.xml", outputCircuit.Cycle, outputCircuit.Name, DateTime.UtcNow.ToString("s", System.Globalization.CultureInfo.InvariantCulture), Guid.NewGuid.ToString())
			End Try

		Else
			Dim tmpSample As DataservSampling.DataservSample

			If TypeOf obj Is DataservSampling.DataservSample Then

				tmpSample = DirectCast(obj, DataservSampling.DataservSample)

			Else

				tmpSample = DirectCast(obj, SampleTimer).Sample

			End If

			strFilename = "StreamSample_" & tmpSample.Name &
						  "_" & Now.Year & "_" & Now.Month & "_" & Now.Day &
						  "_" & Now.Hour & "_" & Now.Minute & "_" & Now.Second & "_" & Now.Millisecond &
						  "_" & Guid.NewGuid().ToString() & ".xml"
		End If
		' Same cleanup as ProcessOutgoingData: NUL, "%" and invalid file-name characters are
		' removed.
		strFilename = strFilename.Replace(Convert.ToChar(0), "")
		strFilename = Replace(strFilename, "%", "")
		For Each c As Char In Path.GetInvalidFileNameChars()
			strFilename = Replace(strFilename, c, "")
		Next

		' PUT EACH SET (FILE) OF DATA INTO ITS OWN DIRECTORY STRUCTURE
		Dim strFullFilename As String = Path.Combine(Configuration.ConfigurationDataPath, "OutputCache", strSourceName)

		Try
			'determine if the directory exists yet
			If Not Directory.Exists(strFullFilename) Then
				' IF WE CAN'T CREATE THE DIRECTORY STRUCTURE - THEN THROW AN EXCEPTION
				Directory.CreateDirectory(strFullFilename)
			End If

			' BUILD FULL FILENAME INTO FULLY QUALIFIED PATH
			Dim newfilename As String = Path.Combine(Path.GetFullPath(strFullFilename), strFilename)
			' Paths over 255 characters get a GUID file name in the same directory, and the long
			' name is logged.
			If newfilename.Length > 255 Then
				newfilename = Path.Combine(strFullFilename, Guid.NewGuid().ToString() & ".xml")
				AllDataservLog.AddLogItem("File name '" & strFilename & "' caused the file name to be to long, consider renaming the table '" & strSourceName & "' to make the filename shoreter.  A GUID will be substituted.", LogItem.DataservEvents.OutputFileNameTooLarge, LogLevel.Info)
			End If

			' WRITE THE XML OUT TO THE FILE
			dsOut.WriteXml(newfilename, XmlWriteMode.WriteSchema)

		Catch ex As Exception
			AllDataservLog.AddLogItem("Failed to write output cache file '" + strFullFilename + strFilename + "'", LogItem.DataservEvents.FileOperationFailed, ex.Message, ex.StackTrace, LogLevel.Info)
			' As in ProcessOutgoingData, a failure of this fallback write is ignored.
			Try
				' Built by plain concatenation, like the fallback write in ProcessOutgoingData.
				dsOut.WriteXml(AlveZa.Global.Configuration.ConfigurationDataPath + "FailedWrite_" + strFilename, XmlWriteMode.WriteSchema)
			Catch
			End Try
		End Try

		Return (retBoolean)

	End Function

	''' <summary>
	''' Runs only when the "Drarivia_AMS" customization is enabled and licensed. It gathers every
	''' field of the mapping as text keyed by destination field name and sends it with
	''' SaveTestResult, waiting on the task. Any exception is logged, and nothing reaches the
	''' caller, so the cache output still proceeds.
	''' </summary>
	Private Function DrariviaCustomOutput(output As OutputMapping)
		If (DataservCustomizations.CustomizationHandler.GetInstance().IsEnabled("Drarivia_AMS")) Then
			AllDataservLog.AddLogItem("Entering drarivia output method", LogItem.DataservEvents.Checkpoint, "", "", LogLevel.Info)

			Try
				Dim myDictionary As New Dictionary(Of String, String)

				' The dictionary key for the result code defaults to "CompletionCode". It is
				' replaced only by a non-empty CodeField on the destination table; an exception
				' while reading CodeField keeps the default.
				Dim codeFieldName As String = "CompletionCode"

				Try
					If (String.IsNullOrEmpty(output.DestinationTable.CodeField) = False) Then
						codeFieldName = output.DestinationTable.CodeField
					End If
				Catch ex As Exception
				End Try


				Dim amsItem = DataservCustomizations.CustomizationHandler.GetInstance().GetCustomization("Drarivia_AMS")
				Dim customReason As String = ""
				If (modEngineCustomizations.RequireLicense(amsItem, customReason)) Then

					' CustomData is split on "|" and used positionally as host, tester, operator,
					' station and fixture, for example "h|t|o|s|f". A wrong count is logged but
					' execution goes on; with fewer than five parts the indexing below throws and
					' the outer Catch logs it.
					Dim customDataParts As String() = amsItem.CustomData.Split(New Char() {"|"c})
					If (customDataParts.Length <> 5) Then
						customReason = "Customization Data for 'Drarivia_AMS' is Malformed."
						Log.GetInstance.AddLogItem(customReason, LogItem.DataservEvents.RecipeConfigurationInvalid,
						LogLevel.Info)
					End If

					Dim amsHostname As String = customDataParts(0)
					Dim amsTesterId As String = customDataParts(1)
					Dim amsOperatorId As String = customDataParts(2)
					Dim amsStationId As String = customDataParts(3)
					Dim amsFixtureId As String = customDataParts(4)

					For Each mapping As DataservData.FieldMapping In output.FieldMappings
						Dim strSource As String = mapping.Source
						Dim myDestField As DataservData.Field = mapping.Destination
						' Tags and scan items are unwrapped to their Value. A source yielding
						' Nothing makes ToString throw, which ends the whole send in the outer
						' Catch.
						Dim item As Object = RegularExpression.Parse(strSource, Nothing)
						If TypeOf (item) Is Components.Tags.Tag Or TypeOf (item) Is ScanItem Then
							item = item.Value
						End If

						Dim itemVal As String = item.ToString()
						' If two mappings share a destination name, the first value is kept.
						If (myDictionary.ContainsKey(myDestField.Name) = False) Then
							myDictionary.Add(myDestField.Name, itemVal)
						End If
					Next

					' Requires dictionary keys "Serial" and codeFieldName, otherwise a
					' KeyNotFoundException ends in the outer Catch. .Result blocks this thread
					' until the remote save completes.
					Dim savedata As Boolean = DataservCustomizations.Drarivia.Texas.AmsTools.SaveTestResult(amsHostname, amsTesterId, myDictionary("Serial"), amsStationId, amsOperatorId, myDictionary, myDictionary(codeFieldName)).Result

					If (savedata) Then
						AllDataservLog.AddLogItem("Output data written to AMS Host!", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
					Else
						' When the save reports false, SaveTestCode is called with the same
						' arguments, and its returned text is both logged and sent to all clients.
						Dim errorText As String = DataservCustomizations.Drarivia.Texas.AmsTools.SaveTestCode(amsHostname, amsTesterId, myDictionary("Serial"), amsStationId, amsOperatorId, myDictionary, myDictionary(codeFieldName)).Result
						AllDataservLog.AddLogItem(String.Format("AMS Failed - SaveTestResult = '{0}'.", savedata), LogItem.DataservEvents.OutputFieldParseFailed, errorText, "", LogLevel.Info)
						NotifyAllClients("Failed to write data to AMS host. " & errorText)
					End If

				Else
					AllDataservLog.AddLogItem("customization license was invalid", LogItem.DataservEvents.OutputFieldParseFailed, "", "", LogLevel.Info)
				End If
			Catch ex As Exception
				AllDataservLog.AddLogItem("Error in transmitting to AMS host.", LogItem.DataservEvents.OutputFieldParseFailed, ex.Message, "", LogLevel.Info)
			End Try
		End If

	End Function

	''' <summary>
	''' Reads IDLookups.xml from ConfigurationDataPath on every call, validated against the inline
	''' schema, and compiles it into lookup lists. It returns the state for Value in the list named
	''' by Field, or Nothing when no list has that name. Field has the form
	''' "TABLE::&lt;table&gt;::FIELD::&lt;field&gt;". A missing or unreadable file throws to the
	''' caller.
	''' </summary>
	Private Function GetLookupStateForField(Field As String, Value As Decimal) As LookupState
		Dim idLookups As New DataSet
		'Schema of the ID lookup file
		Dim idlookupschema As New StringReader("<?xml version=""1.0"" encoding=""utf-16""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""ROOT"">    <xs:complexType>      <xs:sequence>        <xs:element name=""LOOKUPLIST"">          <xs:complexType>            <xs:sequence>              <xs:element name=""UNKNOWNSTATE"">                <xs:complexType>                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element name=""SOURCE"">                <xs:complexType>                  <xs:attribute name=""path"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""parameter1"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""parameter2"" type=""xs:string"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element maxOccurs=""unbounded"" name=""ITEM"">                <xs:complexType>                  <xs:attribute name=""value"" type=""xs:decimal"" use=""required"" />                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""isDefault"" type=""xs:boolean"" default=""false"" />                  <xs:attribute name=""isSubmitable"" type=""xs:boolean"" default=""true"" />                </xs:complexType>              </xs:element>            </xs:sequence>            <xs:attribute name=""description"" type=""xs:string"" use=""required"" />          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>")
		' The schema is loaded before the data so that attributes get their declared types, for
		' example decimal item values and boolean flags, instead of plain strings.
		idLookups.ReadXmlSchema(idlookupschema)

		'Fill the dataset with the lookup table in the configuration directory 
		idLookups.ReadXml(Configuration.ConfigurationDataPath & "IDLookups.xml")

		'Compile the XML into a lookup list collection
		Dim colLookupLists As LookupListCollection = Functions.CompileLookupListCollectionFromDataset(idLookups, New String() {"TABLE"})

		'get bib lookup
		Dim bibList As LookupList = colLookupLists.LookupListFor(Field)

		' No list for this field is a normal case, not an error, and the caller handles a Nothing
		' state.
		If bibList Is Nothing Then
			Return Nothing
		End If

		'Look to see if the LookupList contains the value
		Return bibList.CurrentState(Value)
	End Function

	''' <summary>
	''' Keeps a ten-slot history per circuit and table in the SpecialStreams tag group, with slot 1
	''' the newest: Numeric, Text, ForeColor, BackColor, Serial, Model and, when present,
	''' CircuitNumber. The first call creates the tags for all ten slots. Later calls shift slots
	''' 9..1 into 10..2, and every call then writes the new row into slot 1.
	''' </summary>
	Private Sub AddCompletionStatusTags(ByVal C As DataservCycle.Circuit, ByVal T As DataservData.Table, ByVal drOut As DataRow)

		'' USED FOR INDICATING WHETHER THE TAGS HAVE THE TO BE CREATED
		Dim NeedNewTags As Boolean = False

		' USED FOR REFERENCES TO THE TAGNAME
		Dim TagName As String

		' REFERENCE TO EACH TAG IN THE TAG COLLECTION
		Dim TestTag As Tags.Tag

		AllDataservLog.AddLogItem("Adding Completion Status Tags", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

		'' REFERENCE THE TAGGROUP WHERE WE KEEP OUR LOOKUP TAGS
		Dim xTaggroup As Tags.TagGroup = AllDataservTaglist.TagGroups("SpecialStreams")

		' CDec needs a numeric code value; a DBNull code throws here, before any tag changes, and
		' the caller logs it. The field path built here must match the list names in
		' IDLookups.xml.
		Dim myState As LookupState = GetLookupStateForField("TABLE::" & T.Name & "::FIELD::" & T.CodeField, CDec(drOut.Item(T.CodeField)))

		' With no state, Text_1, ForeColor_1 and BackColor_1 are not written below. After a shift
		' they still show the previous entry's values, or the initial "N/A", black and white right
		' after creation.
		If myState Is Nothing Then
			' NOTHING GAPPENS WHEN A COMPLETION CODE DOES NOT HAVE AN IDLOOKUP ASSIGNED
			'
			'	ONLY SOME CIRCUITS HAVE COMPLETION CODES, WE ONLY CREATE TAGS AND IDLOOKUP IF THERE IS A COMPLETION CODE.
			'	THERE IS NO NEED TO LOG THAT AN IDLOOKUP CANNOT BE FOUND NOR TO CREATE THE A FALL OUT STATE
			'	ONLY CREATE TAGS AND IDLOOKUPS FOR OUTPUT TABLES THAT DO HAVE COMPLETION CODES.
			' 
			AllDataservLog.AddLogItem("There is no IDLookup assigned to 'TABLE::" & T.Name & "::FIELD::" & T.CodeField & "' or Value '" & drOut.Item(T.CodeField) & "'.", LogItem.DataservEvents.OutputFieldParseFailed, LogLevel.Info)
		End If

		' DO WE HAVE A TAG COLLECTION AVAILABLE?
		If xTaggroup Is Nothing Then
			' NO, NOTHING TO DO
			Exit Sub
		End If

		'' CHECK TO SEE WHETHER OR NOT WE NEED THE TAGS
		TagName = ("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".Numeric_1")
		' Only Numeric_1 is probed. If it exists, every other slot tag is assumed to exist, and
		' the shift below reads them without checks.
		TestTag = RegularExpression.Parse(TagName, Nothing)

		If TestTag Is Nothing Then
			' OK - THAT MEANS WE NEED IT
			NeedNewTags = True
			AllDataservLog.AddLogItem("New tags for output lookups are needed, according to the parse results, adding tags in modOutputData|AddCompletionStatusTags", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
		Else
			' DON'T NEED NEW TAGS
			AllDataservLog.AddLogItem("Parse Tag '" + TagName + "' found.  Completion Status Tag Creation not needed.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
		End If

		' HAVE WE DETERMINED THAT WE NEED THE TAGS?
		If NeedNewTags = True Then
			' YES, PARSED BEFORE AND NO RESULT WAS RETURNED

			'' ADD ENOUGH TAGS AND SET THEM TO INITIAL VALUE
			' LOOP THROUGH THE NUMBER OF TAGS WE NEED TO ADD
			For iCount = 1 To 10
				' ADD TAG WITH INIT VALUE
				TestTag = New Tags.Tag("RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".Numeric_" & iCount.ToString(), "SpecialStreams", "N/A", Tags.Tag.Tag_Type.Int, -1, "", Nothing)
				' Initial values let the shift below copy real values even before ten entries have
				' arrived.
				TestTag.Value = 0
				' ADD TAG WITH INIT VALUE
				xTaggroup.Tags.Add(TestTag)

				TestTag = New Tags.Tag("RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".Text_" & iCount.ToString(), "SpecialStreams", "N/A", Tags.Tag.Tag_Type.STR, -1, "", Nothing)
				' ADD TAG WITH INIT VALUE
				TestTag.Value = "N/A"
				xTaggroup.Tags.Add(TestTag)

				TestTag = New Tags.Tag("RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".ForeColor_" & iCount.ToString(), "SpecialStreams", "N/A", Tags.Tag.Tag_Type.Raw, -1, "", Nothing)
				' ADD TAG WITH INIT VALUE
				TestTag.Value = Drawing.Color.Black
				xTaggroup.Tags.Add(TestTag)

				TestTag = New Tags.Tag("RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".BackColor_" & iCount.ToString(), "SpecialStreams", "N/A", Tags.Tag.Tag_Type.Raw, -1, "", Nothing)
				' ADD TAG WITH INIT VALUE
				TestTag.Value = Drawing.Color.White
				xTaggroup.Tags.Add(TestTag)

				TestTag = New Tags.Tag("RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".Serial_" & iCount.ToString(), "SpecialStreams", "N/A", Tags.Tag.Tag_Type.STR, -1, "", Nothing)
				' ADD TAG WITH INIT VALUE
				TestTag.Value = "N/A"
				xTaggroup.Tags.Add(TestTag)


				TestTag = New Tags.Tag("RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".Model_" & iCount.ToString(), "SpecialStreams", "N/A", Tags.Tag.Tag_Type.STR, -1, "", Nothing)
				' ADD TAG WITH INIT VALUE
				TestTag.Value = "N/A"
				xTaggroup.Tags.Add(TestTag)


				'' ENSURE NON-CRITICAL TAGS DON'T BREAK ANYTHING FOR CERTAIN TABLE NAMES.


				Try
					' CircuitNumber tags are created only if the row that triggers creation has a
					' non-null CircuitNumber, and any error here is ignored so that it cannot
					' block the main tags.
					If drOut.Table.Columns.Contains("CircuitNumber") Then
						If IsDBNull(drOut.Item("CircuitNumber")) = False Then

							TestTag = New Tags.Tag("RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".CircuitNumber_" & iCount.ToString(), "SpecialStreams", "N/A", Tags.Tag.Tag_Type.STR, -1, "", Nothing)
							' ADD TAG WITH INIT VALUE
							TestTag.Value = "N/A"
							xTaggroup.Tags.Add(TestTag)

						End If
					End If
				Catch ex As Exception

				End Try


			Next


		Else

			' SHIFT THE EXISTING VALUES DOWN ONE PLACE
			For iCount = 10 To 2 Step -1

				' Runs from slot 10 down to 2 so each slot is read before being overwritten; going
				' upward would copy slot 1 into every slot. For example, with slot 1 = A and slot
				' 2 = B, slot 3 becomes B, then slot 2 becomes A, and slot 10's old value is
				' dropped.
				CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".Numeric_" & iCount.ToString(), Nothing), Tags.Tag).Value = CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".Numeric_" & (iCount - 1).ToString(), Nothing), Tags.Tag).Value
				CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".Text_" & iCount.ToString(), Nothing), Tags.Tag).Value = CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".Text_" & (iCount - 1).ToString(), Nothing), Tags.Tag).Value
				CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".ForeColor_" & iCount.ToString(), Nothing), Tags.Tag).Value = CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".ForeColor_" & (iCount - 1).ToString(), Nothing), Tags.Tag).Value
				CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".BackColor_" & iCount.ToString(), Nothing), Tags.Tag).Value = CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".BackColor_" & (iCount - 1).ToString(), Nothing), Tags.Tag).Value
				CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".Serial_" & iCount.ToString(), Nothing), Tags.Tag).Value = CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".Serial_" & (iCount - 1).ToString(), Nothing), Tags.Tag).Value
				CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".Model_" & iCount.ToString(), Nothing), Tags.Tag).Value = CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".Model_" & (iCount - 1).ToString(), Nothing), Tags.Tag).Value

				'CircuitNumber_ tag is non-critical!
				Try
					If drOut.Table.Columns.Contains("CircuitNumber") Then
						If IsDBNull(drOut.Item("CircuitNumber")) = False Then

							' CircuitNumber tags may never have been created; then Parse yields
							' Nothing, .Value throws, and the empty Catch skips the shift for that
							' slot.
							CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & String.Format(".CircuitNumber_{0}", iCount.ToString()), Nothing), Tags.Tag).Value = CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & String.Format(".CircuitNumber_{0}", (iCount - 1).ToString()), Nothing), Tags.Tag).Value

						End If
					End If
				Catch ex As Exception

				End Try


			Next

		End If

		' Slot 1 takes the raw code field value, not the CDec value used for the lookup.
		CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".Numeric_1", Nothing), Tags.Tag).Value = drOut.Item(T.CodeField)

		If myState IsNot Nothing Then
			CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".Text_1", Nothing), Tags.Tag).Value = myState.BaseText
			CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".ForeColor_1", Nothing), Tags.Tag).Value = myState.ForegroundColor
			CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".BackColor_1", Nothing), Tags.Tag).Value = myState.BackgroundColor
		End If

		' The Serial column named by the table is read without a presence check. If it is absent,
		' the throw leaves Numeric_1 already updated and reaches the caller's Catch.
		CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".Serial_1", Nothing), Tags.Tag).Value = drOut.Item(T.SerialField)

		' The model is written only when the table names a model field, the row has that column
		' and the value is not null. Otherwise Model_1 keeps the shifted value.
		If String.IsNullOrEmpty(T.ModelField) = False AndAlso drOut.Table.Columns.Contains(T.ModelField) = True Then
			If IsDBNull(drOut.Item(T.ModelField)) = False Then
				CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".Model_1", Nothing), Tags.Tag).Value = drOut.Item(T.ModelField)
			End If
		End If

		If drOut.Table.Columns.Contains("CircuitNumber") Then
			If IsDBNull(drOut.Item("CircuitNumber")) = False Then
				CType(RegularExpression.Parse("TAGGROUP::SpecialStreams::TAG::RunningCircuit." & C.Name & ".CompletionCode." & T.Name & ".CircuitNumber_1", Nothing), Tags.Tag).Value = drOut.Item("CircuitNumber")
			End If
		End If

		AllDataservLog.AddLogItem("Done Adding Completion Status Tags", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

	End Sub

#End Region

#Region "Public Methods"

	''' <summary>
	''' Builds the DataSet for one mapping: a DESTINATION table with one row (Name, DatabaseName,
	''' Display, ConnectionString) plus the output table from CreateOutputTable. drOut receives a
	''' new, detached row of the output table. The caller fills it and must add it through
	''' drOut.Table.Rows.Add, or it is not written.
	''' </summary>
	Public Function CreateOutputDataset(ByVal ThisMapping As OutputMapping, ByRef drOut As DataRow) As DataSet

		Dim dsOut As DataSet = New DataSet()
		Dim dbName As String = ThisMapping.DestinationTable.DatabaseName
		Dim outTable As String = ThisMapping.DestinationTable.Name


		' ADD MAPPING OBJECT TO OUTPUT DATASET
		dsOut.Tables.Add("DESTINATION")
		With dsOut.Tables("DESTINATION")
			Dim Col As DataColumn

			' All four DESTINATION columns are strings. ProcessOutgoingData_SaveRecord reads
			' "Name" from row 0 to choose the cache directory.
			Col = .Columns.Add("Name")
			Col.DataType = GetType(String)

			Col = .Columns.Add("DatabaseName")
			Col.DataType = GetType(String)

			Col = .Columns.Add("Display")
			Col.DataType = GetType(String)

			Col = .Columns.Add("ConnectionString")
			Col.DataType = GetType(String)
		End With
		' Exactly one row is added, which is the row ProcessOutgoingData_SaveRecord expects at
		' index 0.
		Dim dr As DataRow = dsOut.Tables("DESTINATION").NewRow()
		dr.Item("Name") = ThisMapping.DestinationTable.Name
		dr.Item("DatabaseName") = ThisMapping.DestinationTable.DatabaseName
		dr.Item("Display") = ThisMapping.DestinationTable.Display
		dr.Item("ConnectionString") = ThisMapping.DestinationTable.ConnectionString
		dsOut.Tables("DESTINATION").Rows.Add(dr)

		' CREATE A TABLE OF THE CORRECT STRUCTURE
		Dim dtOutTable As DataTable = CreateOutputTable(ThisMapping)

		'Create a row from the output table 
		drOut = dtOutTable.NewRow()

		'add the table to the outgoing dataset
		dsOut.Tables.Add(dtOutTable)

		' RETURN THE RESULT
		Return dsOut

	End Function

	''' <summary>
	''' Creates an unnamed DataTable with one column per field mapping, in mapping order, named
	''' after the destination field and typed with its DataType. When the DataSet adds a table with
	''' an empty name, it gives it a default name such as "Table1". Problem mappings are logged and
	''' skipped, so the table may have fewer columns than there are mappings.
	''' </summary>
	Public Function CreateOutputTable(ThisMapping As OutputMapping) As System.Data.DataTable
		Dim table As New DataTable

		If (ThisMapping Is Nothing) Then
			AllDataservLog.AddLogItem("The mapping is nothing",
						   LogItem.DataservEvents.OutputDataWriteFailed,
						   LogLevel.Info)
		End If
		For i As Integer = 0 To ThisMapping.FieldMappings.Count - 1
			Try
				'If there is an invalid destination set in the config file, it causes a crash.
				'RegEx get destination calls CreateOutputTable during processing.
				'By then, the field and source mappings don't exist in the table because of Regex processing.
				'The error is not completely handled here because the Regex function still does not have
				'Table.Columns.
				If Not ThisMapping.FieldMappings(i).Destination Is Nothing Then
					' DataType is set right after Add, while the column still holds no data, which
					' is the only time it can be changed. A second mapping to the same destination
					' name makes Add throw a duplicate-name error; the Catch logs it and the first
					' column stays.
					table.Columns.Add(ThisMapping.FieldMappings(i).Destination.Name).DataType = ThisMapping.FieldMappings(i).Destination.DataType
				Else
					'log the bad field
					AllDataservLog.AddLogItem("The mapping for '" & ThisMapping.FieldMappings(i).Destination.Name & "' referes to a column that doesn't exist in the table.",
					LogItem.DataservEvents.OutputDataWriteFailed,
					LogLevel.Info)
				End If
			Catch ex As Exception
				Try
					AllDataservLog.AddLogItem("Field '" + ThisMapping.FieldMappings(i).Destination.Name + "' is mapped incorrectly '" + ex.Message + "'",
						   LogItem.DataservEvents.OutputDataWriteFailed,
						   LogLevel.Info)
				Catch ex2 As Exception
					' When the destination itself cannot be read, the log names the field by its
					' source expression instead, or by "Unknown" if that read also fails.
					Dim destinationName As String = "Unknown"
					Try
						destinationName = ThisMapping.FieldMappings(i).Source
					Catch olderr As Exception
					End Try
					AllDataservLog.AddLogItem("Output field at index '" & i & " (" + destinationName + ")' is mapped incorrectly '" + ex.Message + "'",
									   LogItem.DataservEvents.OutputDataWriteFailed,
									   LogLevel.Info)
				End Try
			End Try
		Next i

		Return table
	End Function


#End Region

End Module
