Imports System.Text
Imports DataservCycle
Imports DataservCustomizations
Imports AlveZa.Components.Communications
Imports AlveZa.Global
Imports AlveZa.Components.Tags
Imports DataservPLC
Imports System.IO
Imports BeltadorManualOperations
Imports DataservData
Imports AlveZa.Components.Artemis

Partial Module modResponse


    ''' <summary>
    ''' Validates a request to start a cycle for a specific model and then hands it to
    ''' StartCycle_RunThisModel. Checks run in a fixed order and the first failure answers through
    ''' RespondBadCommand and stops: cycle exists, it has circuits, both PLC tags resolve, barcode
    ''' permission is not "0", numeric mode is 1 or 4, at least one circuit starts on scan, no final
    ''' data trigger is set, and every recipe field resolves. Nothing is started until all checks
    ''' pass.
    ''' </summary>
    Private Sub RespondRunThisModel(ByVal myRequest As Components.Communications.Request)
        Dim sDeserializedPreviousScanItem As ScanItemCollection
        Dim myCycle As Cycle
        Dim sBarCodeTag
        Dim reNumericModeTag As Tag
        Dim sBarCodeEnabled As String
        Dim sRecipeString As String

        ' The scan items arrive Base64-serialized in the SCANITEMS query value. They are only read
        ' here, by the "%%" insert expansion and by StartCycle_RunThisModel.
        sDeserializedPreviousScanItem = CType(DeserializeFromBase64(CStr(myRequest.QueryString("SCANITEMS"))), ScanItemCollection)

        ' The cycle is looked up by the CYCLE query value and passed through Clone. Everything
        ' below, including IsRunThisModel and the recipe collection, is set on that Clone result
        ' rather than on the collection entry.
        myCycle = CType(Clone(AllBeltadorCycles.Item(myRequest.QueryString.Item("CYCLE"))), Cycle)

        If myCycle Is Nothing Then
            RespondBadCommand(myRequest, "The Cycle '" & myRequest.QueryString("CYCLE") & "' does not exist'")
            Exit Sub
        End If

        If myCycle.Circuits.Count = 0 Then
            RespondBadCommand(myRequest, "The requested Cycle '" & myCycle.Name & "' has no Circuits associated with it.")
            Exit Sub
        End If

        myCycle.IsRunThisModel = True

        'Check to see if Barcode Scanning is enabled by the PLC
        sBarCodeTag = RegularExpression.Parse(myCycle.BarcodePermissionTag, Nothing)
        reNumericModeTag = CType(RegularExpression.Parse(myCycle.NumericModeTag, Nothing), Tag)


        If sBarCodeTag Is Nothing Then
            RespondBadCommand(myRequest, "Cycle '" & myCycle.Name & "' has an invalid Scanner Enabled Tag defined.")
            Exit Sub
        End If

        If reNumericModeTag Is Nothing Then
            RespondBadCommand(myRequest, "Cycle '" & myCycle.Name & "' has an invalid Numeric Mode Tag defined.")
            Exit Sub
        End If

        ' Only the exact string "0" blocks the start. Any other value passes, including an empty
        ' string or "False".
        sBarCodeEnabled = ""
        If TypeOf sBarCodeTag Is Tag Then
            sBarCodeEnabled = CStr(sBarCodeTag.Value)
        Else
            sBarCodeEnabled = sBarCodeTag.ToString
        End If

        If sBarCodeEnabled = "0" Then
            RespondBadCommand(myRequest, "Cannot start Cycle, barcode scanning is disabled by the PLC, " & myCycle.BarcodePermissionTag & " = " & sBarCodeEnabled)
            Exit Sub
        End If


        'Check Numeric Mode to ensure the VFD is in AUTO MODE
        If Not (reNumericModeTag.Value = 1 OrElse reNumericModeTag.Value = 4) Then
            RespondBadCommand(myRequest, "Cannot start Cycle, Mode is Not Auto, " & reNumericModeTag.Name & " = " & reNumericModeTag.Value)
            Exit Sub
        End If


        Dim CircuitsToBePrepared As IEnumerable(Of Circuit)
        ' The query is deferred, so each Count, each index and the StartCycle_RunThisModel call
        ' enumerate Circuits again. ScanActivation must equal "YES" exactly, because the
        ' comparison is case-sensitive.
        CircuitsToBePrepared = From myCircuit As Circuit In myCycle.Circuits Where myCircuit.ScanActivation = "YES"

        If CircuitsToBePrepared.Count = 0 Then
            RespondBadCommand(myRequest, "Cannot start Cycle, No Circuits are configured to start on 'SCAN'.  Total Circuit Count = " & myCycle.Circuits.Count)
            Exit Sub
        End If


        ' The loop stops at the first scan circuit whose final data trigger value is not "0". One
        ' such circuit is enough to refuse the start.
        Dim bFinalIsStillOn As Boolean = False
        For iIndex = 0 To CircuitsToBePrepared.Count - 1
            Dim sFinalDataTriggerValue = CircuitsToBePrepared(iIndex).FinalDataTriggerTag.Value.ToString

            If sFinalDataTriggerValue <> "0" Then
                bFinalIsStillOn = True
                Exit For
            End If
        Next

        If bFinalIsStillOn = True Then
            AllBeltadorLog.AddLogItem("Final Data Trigger(s) are still on, PLC is in an inconsistent state.", LogItem.DataservEvents.CycleStartFailed, LogLevel.Info)
            RespondBadCommand(myRequest, "Final Data Trigger(s) are still on, PLC is in an inconsistent state.")
            Exit Sub
        End If

        ' The recipes come Base64-serialized in the RECIPES query value and are attached to the
        ' cloned cycle. Their fields are filled in place by the loop below.
        myCycle.RunThisModelRecipes = DirectCast(DeserializeFromBase64(CStr(myRequest.QueryString.Item("RECIPES"))), RecipeCollection)

        ' A field is only resolved when its Source contains "::". Other fields keep whatever Value
        ' they were deserialized with, and are still logged as assigned.
        Dim bCanStart As Boolean = True
        For Each myRecipe As Recipe In myCycle.RunThisModelRecipes
            For x As Integer = 0 To myRecipe.RecipeFields.Count - 1
                Try
                    sRecipeString = myRecipe.RecipeFields(x).Source
                    ' A "%%" insert is expanded first, with raw False, so each insert lands in the
                    ' source text with a "LITERAL::" prefix. RegularExpression.Parse then resolves
                    ' the expanded string. For example, "X::%%THIS.Width%%" with Width 12 becomes
                    ' "X::LITERAL::12" before parsing.
                    If myRecipe.RecipeFields(x).Source.Contains("::") Then
                        If myRecipe.RecipeFields(x).Source.Contains("%%") Then
                            sRecipeString = ParseRunThisModelMetaInserts(myRecipe.RecipeFields(x).Source, myRecipe, sDeserializedPreviousScanItem, False)
                        End If
                        Dim tRecipeValue = RegularExpression.Parse(sRecipeString, Nothing)
                        Dim myRecipeValueType As Type = tRecipeValue.GetType

                        ' The match is on the exact runtime type, so a type derived from Tag falls
                        ' to Case Else. Environment items and tags contribute their Value; strings
                        ' and the three numeric types are stored as returned.
                        Select Case myRecipeValueType

                            Case GetType(DataservEnvironmentItem)
                                myRecipe.RecipeFields(x).Value = DirectCast(tRecipeValue, DataservEnvironmentItem).Value

                            Case GetType(Tag)
                                myRecipe.RecipeFields(x).Value = DirectCast(tRecipeValue, Tag).Value

                            Case GetType(String), GetType(Decimal), GetType(Single), GetType(Double)
                                myRecipe.RecipeFields(x).Value = tRecipeValue

                            Case Else
                                AllBeltadorLog.AddLogItem("Recipe Field '" & myRecipe.RecipeFields(x).Destination & "' resolves to unsupported type '" & tRecipeValue.GetType.ToString & "'", LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                                Throw New NotImplementedException("Recipe Field '" & myRecipe.RecipeFields(x).Destination & "' resolves to unsupported type '" & tRecipeValue.GetType.ToString & "'")
                        End Select
                    End If

                    AllBeltadorLog.AddLogItem("Recipe Field '" & myRecipe.RecipeFields(x).Destination & "' set to '" & myRecipe.RecipeFields(x).Value & "' from source '" & myRecipe.RecipeFields(x).Source & "'", LogItem.DataservEvents.RecipeFieldValueAssigned, LogLevel.Info)
                Catch ex As Exception
                    AllBeltadorLog.AddLogItem("Failure populating recipe field '" & myRecipe.RecipeFields(x).Source, LogItem.DataservEvents.RecipeConfigurationInvalid, ex.Message, ex.StackTrace, LogLevel.Info)
                    myRecipe = Nothing
                    bCanStart = False
                    Exit For

                End Try
            Next
        Next


        If bCanStart = False Then
            RespondBadCommand(myRequest, "Mapping Failure - See Logs")
            Exit Sub
        End If

        ' Exceptions from the start itself are logged and reported as a bad command, so the caller
        ' always receives a response.
        Try
            StartCycle_RunThisModel(myRequest, myCycle, CircuitsToBePrepared, sDeserializedPreviousScanItem)
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Failed To Start Cycle", LogItem.DataservEvents.CycleStartFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            RespondBadCommand(myRequest, "Failed To Start Cycle - See Logs")
            Exit Sub
        End Try

    End Sub


    ''' <summary>
    ''' Replaces each "%%...%%" insert in sBaseText with a value taken from the recipe or the scan
    ''' items; text outside inserts is copied unchanged. Unless raw is True, recipe values are
    ''' prefixed with "LITERAL::". Scan item values always get the prefix. An insert that matches
    ''' nothing contributes an empty string. For example, "A::%%THIS.Width%%mm" with Width 12 yields
    ''' "A::LITERAL::12mm".
    ''' </summary>
    Public Function ParseRunThisModelMetaInserts(ByVal sBaseText As String, ByVal R As Recipe, ByVal sic As ScanItemCollection, Optional ByVal raw As Boolean = False) As String
        Dim sResult As New StringBuilder("")
        Dim iPosition1 As Integer
        Dim iPosition2 As Integer
        Dim x As Integer = 1
        Dim sInsert As String
        Dim sMetaInsertValue As String

        ' Each pass consumes the text up to and including one complete insert. The loop ends when
        ' the remaining text is empty.
        Do While sBaseText.Length <> 0
            iPosition1 = sBaseText.IndexOf("%%")

            If iPosition1 = -1 Then ' No Metainsert keys were found posit between the X loops of the field
                sResult.Append(sBaseText)
                sBaseText = ""
            Else
                ' IndexOf is 0-based and Mid is 1-based. With x at 1, this appends exactly the
                ' iPosition1 characters before the opening "%%". For "A::%%B%%" iPosition1 is 3,
                ' so "A::" is appended and the remainder starts at "B".
                sResult.Append(Mid(sBaseText, x, iPosition1 - x + 1))
                sBaseText = Mid(sBaseText, iPosition1 + 3, (sBaseText.Length - iPosition1 - 2))

                iPosition2 = sBaseText.IndexOf("%%")
                ' The same arithmetic takes the text before the closing "%%" as the insert name
                ' and keeps the text after it for the next pass.
                sInsert = Mid(sBaseText, 1, iPosition2)
                sBaseText = Mid(sBaseText, iPosition2 + 3, sBaseText.Length - iPosition2 - 2)


                ' The insert is split on "." into a keyword and a key. Only THIS and SCANITEM are
                ' accepted, both compared case-insensitively.
                Dim sPayLoad As String() = Split(sInsert, ".")
                sMetaInsertValue = ""
                If sPayLoad(0).ToUpper = "THIS" Then
                    If sPayLoad(1).Contains("::") Then
                        ' A key such as "RECIPEROW::Width" is split on "::". The RecipeTableValues
                        ' lookup still uses the whole key, prefix included.
                        Dim sThisData As String() = Split(sPayLoad(1), "::")
                        If sThisData(0).ToUpper = "RECIPEROW" Then
                            If R.RecipeTableValues.ContainsKey(sPayLoad(1)) Then
                                If raw Then
                                    sMetaInsertValue = R.RecipeTableValues(sPayLoad(1)).ToString
                                Else
                                    sMetaInsertValue = "LITERAL::" & R.RecipeTableValues(sPayLoad(1)).ToString
                                End If
                            Else
                                ' When the table has no such key, the stored recipe layout with
                                ' the same Name is searched for a field whose Source equals the
                                ' key. Its Display is then matched against this recipe's fields,
                                ' and that field's Value is used. The first match at each level
                                ' wins.
                                Dim myRecipeLayout As Recipe = AllBeltadorRecipes(R.Name)

                                For Each RF As RecipeField In myRecipeLayout.RecipeFields
                                    If RF.Source = sPayLoad(1) Then
                                        For Each RF2 As RecipeField In R.RecipeFields
                                            If RF2.Display = RF.Display Then
                                                If raw Then
                                                    sMetaInsertValue = R.RecipeFields(RF2.Source).Value
                                                Else
                                                    sMetaInsertValue = "LITERAL::" & R.RecipeFields(RF2.Source).Value.ToString
                                                End If
                                                Exit For
                                            End If
                                        Next
                                        Exit For
                                    End If
                                Next


                            End If
                        ElseIf sThisData(0).ToUpper = "SCANITEM" Then
                            ' Here the scan item is fetched by indexing the collection with the
                            ' name after "::". The SCANITEM branch below instead scans for a
                            ' case-insensitive name match.
                            sMetaInsertValue = "LITERAL::" & sic(sThisData(1)).Value
                            AllBeltadorLog.AddLogItem("Scan Item " & sThisData(1) & " is '" & sMetaInsertValue & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                        Else
                            Throw New NotImplementedException("Insert type '" & sThisData(0) & "' not supported.")
                        End If
                    Else
                        ' A plain key such as "THIS.Width" follows the same two lookups as
                        ' RECIPEROW: the table values first, then the layout fields matched by
                        ' Source and Display.
                        If R.RecipeTableValues.ContainsKey(sPayLoad(1)) Then
                            If raw Then
                                sMetaInsertValue = R.RecipeTableValues(sPayLoad(1)).ToString
                            Else
                                sMetaInsertValue = "LITERAL::" & R.RecipeTableValues(sPayLoad(1)).ToString
                            End If
                        Else
                            Dim myRecipeLayout As Recipe = AllBeltadorRecipes(R.Name)

                            For Each RF As RecipeField In myRecipeLayout.RecipeFields
                                If RF.Source = sPayLoad(1) Then
                                    For Each RF2 As RecipeField In R.RecipeFields
                                        If RF2.Display = RF.Display Then
                                            If raw Then
                                                sMetaInsertValue = R.RecipeFields(RF2.Source).Value
                                            Else
                                                sMetaInsertValue = "LITERAL::" & R.RecipeFields(RF2.Source).Value.ToString
                                            End If
                                            Exit For
                                        End If
                                    Next
                                    Exit For
                                End If
                            Next
                        End If

                    End If

                ElseIf sPayLoad(0).ToUpper = "SCANITEM" Then

                    ' The name match ignores case and the first match wins. When no item matches,
                    ' the insert becomes an empty string with no "LITERAL::" prefix.
                    For Each sItem As ScanItem In sic
                        If sItem.Name.ToUpper = sPayLoad(1).ToUpper Then
                            sMetaInsertValue = "LITERAL::" & sItem.Value
                            Exit For
                        End If
                    Next

                Else
                    Throw New NotImplementedException("Only the 'THIS' insert keyword is currently supported.")
                End If

                sResult.Append(sMetaInsertValue)
            End If
        Loop

        Return sResult.ToString
    End Function

    ''' <summary>
    ''' Uses the same "%%" scanning as ParseRunThisModelMetaInserts but supports a single insert.
    ''' THIS.LAYOUT, matched case-insensitively, becomes "LITERAL::" followed by the print link's
    ''' Layout. Any other insert throws.
    ''' </summary>
    Public Function ParsePrintConditionInserts(ByVal sBaseText As String, ByVal R As BeltadorGraphics.DataservPrintLink) As String
        Dim sResult As New StringBuilder("")
        Dim iPosition1 As Integer
        Dim iPosition2 As Integer
        Dim x As Integer = 1
        Dim sInsert As String
        Dim sMetaInsertValue As String

        Do While sBaseText.Length <> 0
            iPosition1 = sBaseText.IndexOf("%%")

            If iPosition1 = -1 Then ' No Metainsert keys were found posit between the X loops of the field
                sResult.Append(sBaseText)
                sBaseText = ""
            Else
                sResult.Append(Mid(sBaseText, x, iPosition1 - x + 1))
                sBaseText = Mid(sBaseText, iPosition1 + 3, (sBaseText.Length - iPosition1 - 2))

                iPosition2 = sBaseText.IndexOf("%%")
                sInsert = Mid(sBaseText, 1, iPosition2)
                sBaseText = Mid(sBaseText, iPosition2 + 3, sBaseText.Length - iPosition2 - 2)


                Dim sPayLoad As String() = Split(sInsert, ".")
                sMetaInsertValue = ""
                If sPayLoad(0).ToUpper = "THIS" AndAlso sPayLoad(1).ToUpper = "LAYOUT" Then
                    sMetaInsertValue = "LITERAL::" & R.Layout
                Else
                    Throw New NotImplementedException("Only the 'THIS' insert keyword is currently supported.")
                End If

                sResult.Append(sMetaInsertValue)
            End If
        Loop

        Return sResult.ToString
    End Function


#Region " Data Blob Returns "


    ''' <summary>
    ''' Returns all tables as one response row. The data is Base64-serialized, and ObjectClass
    ''' carries the runtime type name so the receiver knows what to deserialize it into.
    ''' ObjectCompressed is False because no compression is applied.
    ''' </summary>
    Private Sub RespondAllTables(ByVal myRequest As Components.Communications.Request)
        Dim sTableData As String = SerializeToBase64(AllBeltadorTables)

        ' CreateResponseDataSet supplies the Response table whose columns are filled below.
        ' ResponseStatus 1 is the value every row in this region reports.
        Dim mySet As DataSet = CreateResponseDataSet()
        Dim myNewRow As DataRow

        myNewRow = mySet.Tables("Response").NewRow

        myNewRow("OriginalRequest") = myRequest.OriginalRequest
        myNewRow("RequestGUID") = myRequest.GUID.ToString
        myNewRow("ResponseStatus") = 1
        myNewRow("ObjectClass") = AllBeltadorTables.GetType.ToString
        myNewRow("ObjectData") = sTableData
        myNewRow("ObjectCompressed") = False
        mySet.Tables("Response").Rows.Add(myNewRow)

        Respond(myRequest, mySet.GetXml)

    End Sub
    ''' <summary>
    ''' Sends several serialized collections in one reply, one Response row each. The rows are added
    ''' in this order: lookups, cycles, tables, table relations, stream samplings. Every row repeats
    ''' the request's original text and GUID.
    ''' </summary>
    Private Sub RespondAllOutputComponents(ByVal myRequest As Components.Communications.Request)
        Dim myLookups As New DataSet

        ' The schema is loaded before the data, so ReadXml builds typed columns from it instead of
        ' inferring them from the file.
        myLookups.ReadXmlSchema(New System.IO.StringReader("<?xml version=""1.0"" encoding=""utf-16""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""ROOT"">    <xs:complexType>      <xs:sequence>        <xs:element name=""LOOKUPLIST"">          <xs:complexType>            <xs:sequence>              <xs:element name=""UNKNOWNSTATE"">                <xs:complexType>                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element name=""SOURCE"">                <xs:complexType>                  <xs:attribute name=""path"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""parameter1"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""parameter2"" type=""xs:string"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element maxOccurs=""unbounded"" name=""ITEM"">                <xs:complexType>                  <xs:attribute name=""value"" type=""xs:decimal"" use=""required"" />                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""isDefault"" type=""xs:boolean"" default=""false"" />                  <xs:attribute name=""isSubmitable"" type=""xs:boolean"" default=""true"" />                </xs:complexType>              </xs:element>            </xs:sequence>            <xs:attribute name=""description"" type=""xs:string"" use=""required"" />          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        myLookups.ReadXml(Configuration.ConfigurationDataPath & "IDLookups.xml")

        ' The lookup collection is rebuilt from the file on every request. Changes to the lookup
        ' file therefore appear in the next response without a restart.
        Dim lc As LookupListCollection = CompileLookupListCollectionFromDataset(myLookups, "")
        Dim sLookupData As String = SerializeToBase64(lc)
        Dim sCycleData As String = SerializeToBase64(AllBeltadorCycles)
        Dim sTableData As String = SerializeToBase64(AllBeltadorTables)
        Dim sTableRelationData As String = SerializeToBase64(AllBeltadorTableRelations)
        Dim sStreamSamplings As String = SerializeToBase64(AllBeltadorStreamSamplings)

        Dim mySet As DataSet = CreateResponseDataSet()
        Dim myNewRow As DataRow

        myNewRow = mySet.Tables("Response").NewRow

        myNewRow("OriginalRequest") = myRequest.OriginalRequest
        myNewRow("RequestGUID") = myRequest.GUID.ToString
        myNewRow("ResponseStatus") = 1
        myNewRow("ObjectClass") = AllBeltadorLookups.GetType.ToString
        myNewRow("ObjectData") = sLookupData
        myNewRow("ObjectCompressed") = False
        mySet.Tables("Response").Rows.Add(myNewRow)

        ' Each further row is built the same way. Only ObjectClass and ObjectData change between
        ' rows.
        myNewRow = mySet.Tables("Response").NewRow
        myNewRow("OriginalRequest") = myRequest.OriginalRequest
        myNewRow("RequestGUID") = myRequest.GUID.ToString
        myNewRow("ResponseStatus") = 1
        myNewRow("ObjectClass") = AllBeltadorCycles.GetType.ToString
        myNewRow("ObjectData") = sCycleData
        myNewRow("ObjectCompressed") = False
        mySet.Tables("Response").Rows.Add(myNewRow)

        myNewRow = mySet.Tables("Response").NewRow
        myNewRow("OriginalRequest") = myRequest.OriginalRequest
        myNewRow("RequestGUID") = myRequest.GUID.ToString
        myNewRow("ResponseStatus") = 1
        myNewRow("ObjectClass") = AllBeltadorTables.GetType.ToString
        myNewRow("ObjectData") = sTableData
        myNewRow("ObjectCompressed") = False
        mySet.Tables("Response").Rows.Add(myNewRow)

        myNewRow = mySet.Tables("Response").NewRow
        myNewRow("OriginalRequest") = myRequest.OriginalRequest
        myNewRow("RequestGUID") = myRequest.GUID.ToString
        myNewRow("ResponseStatus") = 1
        myNewRow("ObjectClass") = AllBeltadorTableRelations.GetType.ToString
        myNewRow("ObjectData") = sTableRelationData
        myNewRow("ObjectCompressed") = False
        mySet.Tables("Response").Rows.Add(myNewRow)

        myNewRow = mySet.Tables("Response").NewRow
        myNewRow("OriginalRequest") = myRequest.OriginalRequest
        myNewRow("RequestGUID") = myRequest.GUID.ToString
        myNewRow("ResponseStatus") = 1
        myNewRow("ObjectClass") = AllBeltadorStreamSamplings.GetType.ToString
        myNewRow("ObjectData") = sStreamSamplings
        myNewRow("ObjectCompressed") = False
        mySet.Tables("Response").Rows.Add(myNewRow)


        Respond(myRequest, mySet.GetXml)


    End Sub

#End Region

    ''' <summary>
    ''' Changes one environment item in three places, in this order: the Environment.xml file, the
    ''' in-memory item, and the tag list. The new value is converted to the type named in the item's
    ''' DataType entry. The item must match exactly one row. On success the reply is a plain XML
    ''' confirmation.
    ''' </summary>
    Private Sub RespondUpdateEnvironmentItem(ByVal myRequest As Components.Communications.Request)
        Dim sEnvironmentName As String = myRequest.QueryString("ITEMNAME")
        Dim sEnvironmentValue As String = myRequest.QueryString("ITEMVALUE")

        Dim BeltaDorEnvironmentTable As New DataSet
        BeltaDorEnvironmentTable.ReadXmlSchema(New System.IO.StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" targetNamespace=""http://tempuri.org/DataEngineEnvironment.xsd"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""ENVIRONMENT"">    <xs:complexType>      <xs:sequence>        <xs:element maxOccurs=""unbounded"" name=""ENVIRONMENTITEM"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""Value"" type=""xs:string"" />              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""DataType"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""Location"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""RangeValidationMin"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""RangeValidationMax"" type=""xs:string"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        BeltaDorEnvironmentTable.ReadXml(Configuration.ConfigurationDataPath & "Environment.xml")

        ' The copy is taken before any change, so WriteDatasetWithBackup receives the unmodified
        ' data alongside the edited set.
        Dim myDataSetBackup As DataSet = BeltaDorEnvironmentTable.Copy

        ' Single quotes in the name are doubled so the filter expression stays valid. For example,
        ' the name O'Neil becomes Name='O''Neil'.
        Dim myRows() As DataRow = BeltaDorEnvironmentTable.Tables("ENVIRONMENTITEM").Select("Name='" & Replace(sEnvironmentName, "'", "''") & "'")

        ' Both zero matches and duplicate names are reported as not found, and nothing is written
        ' in either case.
        If myRows.Length = 1 Then
            Dim sTypeString As String = myRows(0)("DataType").ToString
            Dim myEnvironmentType As Type = Type.GetType(sTypeString)

            ' Enum items are stored by their integer value. "3" is saved as 3, while a name such
            ' as "Fast" fails TryParse and is rejected. In that case no file or memory change has
            ' been made yet.
            If myEnvironmentType IsNot Nothing AndAlso myEnvironmentType.IsEnum Then
                Dim ntest As Integer = -999
                If Integer.TryParse(sEnvironmentValue, ntest) Then
                    myRows(0)("Value") = ntest
                    WriteDatasetWithBackup(Configuration.ConfigurationDataPath, "Environment.xml", BeltaDorEnvironmentTable, myDataSetBackup)
                    AllBeltadorEnvironmentItems(sEnvironmentName).Value = ntest.ToString
                Else
                    RespondBadCommand(myRequest, $"Environment Item '{sEnvironmentName}' could not be updated with New Value '{sEnvironmentValue}'.")
                    Exit Sub
                End If


            Else
                ' Other types are converted with Convert.ChangeType. If the conversion throws, it
                ' happens before the file is written.
                myRows(0)("Value") = Convert.ChangeType(sEnvironmentValue, myEnvironmentType)
                WriteDatasetWithBackup(Configuration.ConfigurationDataPath, "Environment.xml", BeltaDorEnvironmentTable, myDataSetBackup)
                AllBeltadorEnvironmentItems(sEnvironmentName).Value = Convert.ChangeType(sEnvironmentValue, myEnvironmentType)
            End If
            ' The tag list is refreshed only after both the file and the in-memory item hold the
            ' new value.
            AddEnvironmentItemsToTagList()
            RespondPlainXML(myRequest, "Environment Updated Successfully.")
        Else
            RespondBadCommand(myRequest, "Environment Item '" & sEnvironmentName & "' Not Found")
            Exit Sub
        End If

    End Sub

End Module
