Imports DataservCycle
Imports AlveZa.Components.Communications
Imports DataservData
Imports AlveZa.Global
Imports AlveZa.Global.Constants
Imports AlveZa.Global.Functions
Imports System.Threading
Imports Newtonsoft.Json

Partial Module modResponse
#Region "all environment components"
    ''' <summary>
    ''' Builds a two-row response for the environment screen. The first row carries the lookup lists
    ''' compiled from IDLookups.xml with the key list {"ENV"}. The second carries the
    ''' ENVIRONMENTITEM table read from Environment.xml. Every row echoes the request's
    ''' OriginalRequest and GUID so the caller can match it to its request, and ObjectClass names
    ''' the type the caller must use to read ObjectData. Both rows report status 1 and are marked
    ''' uncompressed.
    ''' </summary>
    Private Sub RespondAllEnvironmentComponents(ByVal myRequest As Request)
        Dim dsEngineEnvLookup As New System.Data.DataSet
        ' The schema is loaded before ReadXml so that the dataset's tables and column types come
        ' from it instead of being inferred as strings. This makes ITEM value a decimal and the
        ' colors integers, and gives isDefault and isSubmitable their defaults of false and true
        ' when an item omits them.
        dsEngineEnvLookup.ReadXmlSchema(New System.IO.StringReader("<?xml version=""1.0"" encoding=""utf-16""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""ROOT"">    <xs:complexType>      <xs:sequence>        <xs:element name=""LOOKUPLIST"">          <xs:complexType>            <xs:sequence>              <xs:element name=""UNKNOWNSTATE"">                <xs:complexType>                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element name=""SOURCE"">                <xs:complexType>                  <xs:attribute name=""path"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""parameter1"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""parameter2"" type=""xs:string"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element maxOccurs=""unbounded"" name=""ITEM"">                <xs:complexType>                  <xs:attribute name=""value"" type=""xs:decimal"" use=""required"" />                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""isDefault"" type=""xs:boolean"" default=""false"" />                  <xs:attribute name=""isSubmitable"" type=""xs:boolean"" default=""true"" />                </xs:complexType>              </xs:element>            </xs:sequence>            <xs:attribute name=""description"" type=""xs:string"" use=""required"" />          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        ' The file name is joined to ConfigurationDataPath by plain concatenation, so that path
        ' has to end with a directory separator for the file to be found.
        dsEngineEnvLookup.ReadXml(Configuration.ConfigurationDataPath & "IDLookups.xml")

        ' Only the lists picked out by the "ENV" key are compiled and serialized here, not the
        ' whole lookup set that RespondIDLookups sends.
        Dim slLookups As String = SerializeToBase64(CompileLookupListCollectionFromDataset(dsEngineEnvLookup, {"ENV"}))

        Dim dsEngineEnvTable As New System.Data.DataSet
        ' Name, Value, Display and DataType are required in each ENVIRONMENTITEM. Location and the
        ' two range-validation elements have minOccurs 0, so those columns can be DBNull in rows
        ' that omit them.
        dsEngineEnvTable.ReadXmlSchema(New System.IO.StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" targetNamespace=""http://tempuri.org/DataEngineEnvironment.xsd"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""ENVIRONMENT"">    <xs:complexType>      <xs:sequence>        <xs:element maxOccurs=""unbounded"" name=""ENVIRONMENTITEM"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""Value"" type=""xs:string"" />              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""DataType"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""Location"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""RangeValidationMin"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""RangeValidationMax"" type=""xs:string"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        dsEngineEnvTable.ReadXml(Configuration.ConfigurationDataPath & "Environment.xml")

        ' Only the ENVIRONMENTITEM table is serialized. The ENVIRONMENT wrapper table that the
        ' schema also creates is left out of the response.
        Dim sEngineEnvironmentTable As String = SerializeToBase64(dsEngineEnvTable.Tables("ENVIRONMENTITEM"))

        Dim myRespDataSet As DataSet = CreateResponseDataSet()

        Dim myRow As DataRow = myRespDataSet.Tables("Response").NewRow()
        myRow.Item("OriginalRequest") = myRequest.OriginalRequest
        myRow.Item("RequestGUID") = myRequest.GUID.ToString
        myRow.Item("ResponseStatus") = 1
        ' The compiled subset is labeled with the runtime type of the global AllBeltadorLookups
        ' object, not with the type of the value in slLookups. The caller reads the row as that
        ' type.
        myRow.Item("ObjectClass") = AllBeltadorLookups.GetType.ToString
        myRow.Item("ObjectData") = slLookups
        myRow.Item("ObjectCompressed") = False
        myRespDataSet.Tables("Response").Rows.Add(myRow)

        'Add records
        myRow = myRespDataSet.Tables("Response").NewRow()
        myRow.Item("OriginalRequest") = myRequest.OriginalRequest
        myRow.Item("RequestGUID") = myRequest.GUID.ToString
        myRow.Item("ResponseStatus") = 1
        ' GetType(DataTable).ToString gives "System.Data.DataTable", which is the full type name
        ' the caller uses to read this row.
        myRow.Item("ObjectClass") = GetType(DataTable).ToString
        myRow.Item("ObjectData") = sEngineEnvironmentTable
        myRow.Item("ObjectCompressed") = False
        myRespDataSet.Tables("Response").Rows.Add(myRow)

        'Respond
        Respond(myRequest, myRespDataSet.GetXml())

    End Sub
#End Region
#Region "all components for a recipe"
    ''' <summary>
    ''' Gathers everything a recipe editor needs for the recipe named in RECIPENAME and sends it as
    ''' five rows in a fixed order. The rows are: lookup lists for the "TABLE" key, every row of the
    ''' recipe's source table, the recipe object, the text of its XAML file, and the source table's
    ''' definition. The order and the ObjectClass tags are the caller's only way to tell the rows
    ''' apart. Every row reports status 1 and is marked uncompressed.
    ''' </summary>
    Private Sub RespondAllRecipeComponents(ByVal myRequest As Request)
        'gather everything associated with this recipe to send

        Dim sRecipeName As String = CStr(myRequest.QueryString("RECIPENAME"))

        'setup responses
        Dim sRecipe As String = SerializeToBase64(AllBeltadorRecipes.Item(sRecipeName))

        'make look up source lists for responses
        Dim dsEngineRecipeLookup As New System.Data.DataSet
        dsEngineRecipeLookup.ReadXmlSchema(New System.IO.StringReader("<?xml version=""1.0"" encoding=""utf-16""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""ROOT"">    <xs:complexType>      <xs:sequence>        <xs:element name=""LOOKUPLIST"">          <xs:complexType>            <xs:sequence>              <xs:element name=""UNKNOWNSTATE"">                <xs:complexType>                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element name=""SOURCE"">                <xs:complexType>                  <xs:attribute name=""path"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""parameter1"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""parameter2"" type=""xs:string"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element maxOccurs=""unbounded"" name=""ITEM"">                <xs:complexType>                  <xs:attribute name=""value"" type=""xs:decimal"" use=""required"" />                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""isDefault"" type=""xs:boolean"" default=""false"" />                  <xs:attribute name=""isSubmitable"" type=""xs:boolean"" default=""true"" />                </xs:complexType>              </xs:element>            </xs:sequence>            <xs:attribute name=""description"" type=""xs:string"" use=""required"" />          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        dsEngineRecipeLookup.ReadXml(Configuration.ConfigurationDataPath & "IDLookups.xml")

        ' Same lookup compilation as for the environment, but filtered with the "TABLE" key
        ' instead of "ENV".
        Dim slLookups As String = SerializeToBase64(CompileLookupListCollectionFromDataset(dsEngineRecipeLookup, {"TABLE"}))


        ' The recipe's SourceTable names the Table object. That object's own Database fetches all
        ' its rows, with an empty sort field and ascending order, and the result is serialized.
        Dim sTable As String = SerializeToBase64(AllBeltadorTables.Item(AllBeltadorRecipes.Item(sRecipeName).SourceTable).Database.GetData(AllBeltadorTables.Item(AllBeltadorRecipes.Item(sRecipeName).SourceTable), "", System.ComponentModel.ListSortDirection.Ascending))

        ' If the recipe's XAML file is missing, the text stays empty. The fourth row is still sent
        ' with empty ObjectData, so the caller always receives five rows.
        Dim sRecipeXML As String = ""
        If System.IO.File.Exists(Configuration.ConfigurationDataPath & AllBeltadorRecipes.Item(sRecipeName).RecipeXAMLFile) Then
            sRecipeXML = System.IO.File.ReadAllText(Configuration.ConfigurationDataPath & AllBeltadorRecipes.Item(sRecipeName).RecipeXAMLFile)
        End If

        ' This serializes the Table definition itself, not its data. The base-table row above
        ' carries the data.
        Dim sTableStructure = SerializeToBase64(AllBeltadorTables.Item(AllBeltadorRecipes.Item(sRecipeName).SourceTable))

        Dim myRespDataSet As DataSet = CreateResponseDataSet()


        Dim myRow As DataRow = myRespDataSet.Tables("Response").NewRow()
        myRow.Item("OriginalRequest") = myRequest.OriginalRequest
        myRow.Item("RequestGUID") = myRequest.GUID.ToString
        myRow.Item("ResponseStatus") = 1
        myRow.Item("ObjectClass") = AllBeltadorLookups.GetType.ToString
        myRow.Item("ObjectData") = slLookups
        myRow.Item("ObjectCompressed") = False
        myRespDataSet.Tables("Response").Rows.Add(myRow)

        'add base table
        myRow = myRespDataSet.Tables("Response").NewRow()
        myRow.Item("OriginalRequest") = myRequest.OriginalRequest
        myRow.Item("RequestGUID") = myRequest.GUID.ToString
        myRow.Item("ResponseStatus") = 1
        myRow.Item("ObjectClass") = GetType(DataTable).ToString
        myRow.Item("ObjectData") = sTable
        myRow.Item("ObjectCompressed") = False
        myRespDataSet.Tables("Response").Rows.Add(myRow)

        'Add recipe
        myRow = myRespDataSet.Tables("Response").NewRow()
        myRow.Item("OriginalRequest") = myRequest.OriginalRequest
        myRow.Item("RequestGUID") = myRequest.GUID.ToString
        myRow.Item("ResponseStatus") = 1
        myRow.Item("ObjectClass") = GetType(Recipe).ToString
        myRow.Item("ObjectData") = sRecipe
        myRow.Item("ObjectCompressed") = False
        myRespDataSet.Tables("Response").Rows.Add(myRow)

        'Add xml recipe
        myRow = myRespDataSet.Tables("Response").NewRow()
        myRow.Item("OriginalRequest") = myRequest.OriginalRequest
        myRow.Item("RequestGUID") = myRequest.GUID.ToString
        myRow.Item("ResponseStatus") = 1
        ' Written as a literal. It matches what GetType(String).ToString would give, in line with
        ' the other rows' full type names.
        myRow.Item("ObjectClass") = "System.String"
        myRow.Item("ObjectData") = sRecipeXML
        myRow.Item("ObjectCompressed") = False
        myRespDataSet.Tables("Response").Rows.Add(myRow)

        'Add table structure
        myRow = myRespDataSet.Tables("Response").NewRow()
        myRow.Item("OriginalRequest") = myRequest.OriginalRequest
        myRow.Item("RequestGUID") = myRequest.GUID.ToString
        myRow.Item("ResponseStatus") = 1
        ' The type is qualified as DataservData.Table, so ObjectClass carries the full name of
        ' that Table type.
        myRow.Item("ObjectClass") = GetType(DataservData.Table).ToString
        myRow.Item("ObjectData") = sTableStructure
        myRow.Item("ObjectCompressed") = False
        myRespDataSet.Tables("Response").Rows.Add(myRow)

        'Respond
        Respond(myRequest, myRespDataSet.GetXml())

    End Sub
#End Region
#Region "set global preset value"
    ''' <summary>
    ''' Sets one field (RECIPEFIELD) to one value (NEWVALUE) on every row of the recipe's source
    ''' table. When the recipe's RequiresRevisionLogs is set, revision notes are written too. Any
    ''' exception inside the Try is logged and turns into a bad-command reply. A False result from
    ''' the update takes the same reply path without a log entry.
    ''' </summary>
    Private Sub RespondSetGlobalPreset(ByVal myRequest As Request)
        Dim success As Boolean = True

        Dim sRecipeName As String = CStr(myRequest.QueryString("RECIPENAME"))
        Dim sFieldName As String = CStr(myRequest.QueryString("RECIPEFIELD"))
        Dim sNewValue As String = CStr(myRequest.QueryString("NEWVALUE"))
        Dim dtPrevious As DataTable = Nothing

        'Do Work Here
        Dim queueItem As Recipe = AllBeltadorRecipes.Item(sRecipeName)
        Dim myTable As Table = AllBeltadorTables.Item(queueItem.SourceTable)

        Try
            'create revision stamp, for ever model in table stamp
            If queueItem.RequiresRevisionLogs Then
                ' The snapshot of all rows must be taken before UpdateAllRows. The revision notes
                ' compare each row's old value with the new one, and those old values are gone
                ' once the update runs.
                dtPrevious = myTable.Database.GetData(myTable, "", System.ComponentModel.ListSortDirection.Ascending)
            End If

            ' UpdateAllRows reports failure through its Boolean result. On False, revision notes
            ' are skipped and the bad-command reply is sent.
            success = myTable.Database.UpdateAllRows(myTable, sFieldName, sNewValue)
            If success AndAlso queueItem.RequiresRevisionLogs Then
                SetRecipeRevisionNotesFromGlobalUpdate(myRequest, dtPrevious, queueItem, sFieldName, sNewValue)
            End If

        Catch ex As Exception
            ' The exception message and stack trace go to the log at Info level. The caller only
            ' gets the generic failure text.
            AllBeltadorLog.AddLogItem("Failed to perform Global Preset Update.", LogItem.DataservEvents.DatabaseWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            success = False
        End Try

        If success Then
            RespondPlainXML(myRequest, "All Records Updated")
        Else
            RespondBadCommand(myRequest, "Failed to update records, see log for details.")
        End If

    End Sub

    ''' <summary>
    ''' Writes one revision entry for every row captured before a global update. Each row gets a
    ''' RecipeRevision record with action GlobalUpdate and that row's RevNum plus one. A
    ''' RecipeRevisionFieldChange record linked by the new identity is added only when the row's old
    ''' value differs from the new one. Example: rows with old values "10" and "12", new value "12",
    ''' both at RevNum 4. Both get revision "5", but only the first gets a 10-to-12 field change.
    ''' blnSuccess is never changed, so the function returns True unless an exception escapes to the
    ''' caller's Try.
    ''' </summary>
    Private Function SetRecipeRevisionNotesFromGlobalUpdate(ByVal myRequest As Request, ByVal dtPrevious As DataTable, ByVal myRecipe As Recipe, ByVal sFieldName As String, ByVal sNewValue As String) As Boolean

        Dim lRecipeRevision_ID As New List(Of Int64)
        Dim lRecipeRevisionFieldChange_ID As New List(Of Int64)
        Dim blnSuccess As Boolean = True

        Dim sRevUser As String = CStr(myRequest.QueryString("RecipeRevisionUser"))
        Dim sRevDate As String = CStr(myRequest.QueryString("RecipeRevisionDate"))

        Dim sRecipeName As String = myRecipe.Name
        Dim sRevNum As String = CStr(myRequest.QueryString("RecipeRevisionNumber"))
        Dim sVariable As String = myRecipe.LookupField

        Dim sRevComment As String = CStr(myRequest.QueryString("RecipeRevisionComment"))

        'VARIABLES
        ' sRevNum = RevNum.ToString()
        ' sRecipeName = Recipe Name
        ' sRevUser = User entered
        ' sRevDate = Date entered
        ' sVariable = Model/ID
        ' sRevComment = Comment entered
        ' sActionNumber = Action Number --- Used for when short description is enabled.
        ' sFieldChange = list of fields changed  --- Actual short description, not needed as we dont have one here.


        Dim actionNumber As Recipe.RecipeRevisionActions = Recipe.RecipeRevisionActions.GlobalUpdate
        ' The enum's integer value goes into the SQL as an unquoted number.
        Dim sActionNum = CInt(actionNumber).ToString()


        For Each rw As DataRow In dtPrevious.Rows
            ' The row's value in the recipe's LookupField identifies the model, and it is stored
            ' as RevModel.
            Dim oldVariable As String = rw(myRecipe.LookupField)

            'get the revision number
            sRevNum = (rw("RevNum") + 1).ToString


            'Add entry into RecipeRevision
            Dim param1 = modMainProgram.BeltadorSystemDatabase.QuickQuery("INSERT INTO RecipeRevision (RecipeName, RevModel, RevUser, RevDate, RevNum, RevAction, Comment) Values('" & EscapeSqlText(sRecipeName) & "', '" & EscapeSqlText(oldVariable) & "', '" & EscapeSqlText(sRevUser) & "', '" & DateTimeOffset.Parse(sRevDate).DateTime.ToString("yyyy-MM-ddTHH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "', '" & sRevNum & "', " & sActionNum & ", '" & EscapeSqlText(sRevComment) & "')" & " Select @@IDENTITY")
            ' The new revision's key is kept in revID so that the field-change insert below can
            ' link to it.
            Dim revID As Int64 = CType(param1.Tables(0).Rows(0).Item(0), Int64)

            lRecipeRevision_ID.Add(revID)

            'Add entry into RecipeRevisionFieldChange
            Dim sFieldValue As String = rw(sFieldName).ToString()

            ' The comparison is done on strings. A stored 10.0 whose text is "10.0" counts as
            ' changed when the new value is "10". A DBNull old value turns into "" and matches an
            ' empty new value.
            If sNewValue <> sFieldValue Then
                Dim param2 = modMainProgram.BeltadorSystemDatabase.QuickQuery("INSERT INTO RecipeRevisionFieldChange (RecipeRevision_ID, FieldName, OldValue, NewValue) Values(" & revID.ToString() & ", '" & EscapeSqlText(sFieldName) & "', '" & EscapeSqlText(sFieldValue) & "', '" & EscapeSqlText(sNewValue) & "') SELECT @@IDENTITY")
                Dim revFCID As Int64 = CType(param2.Tables(0).Rows(0).Item(0), Int64)

                lRecipeRevisionFieldChange_ID.Add(revFCID)
            End If

        Next

        Return blnSuccess

    End Function

    ''' <summary>
    ''' Doubles every single quote so the text can sit inside a single-quoted SQL literal. For
    ''' example, it's becomes it''s.
    ''' </summary>
    Private Function EscapeSqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function
#End Region

#Region "update multiple models"
    ''' <summary>
    ''' Applies the table fields found in the query string to every model listed in MODELLIST for
    ''' the named recipe. The steps run in order: resolve the recipe, build an IN criterion on its
    ''' LookupField, snapshot the matching rows if revision logging is requested, collect the field
    ''' updates, and ask each plugin to approve. Then the rows are updated, plugins are told
    ''' afterward, revision notes are written, and exactly one reply is sent on every path.
    ''' </summary>
    Private Sub RespondUpdateMultipleModels(ByVal myRequest As Request)
        'Make sure all fields are' in the DB, and update the DB

        Dim success As Boolean = True
        Dim myTable As Table = Nothing
        Dim myRecipe As Recipe = Nothing

        Dim sRecipeName As String = CStr(myRequest.QueryString("RECIPENAME"))

        ' The name is tried as given first and then URI-unescaped, so both plain and encoded
        ' recipe names resolve. The code relies on a missing name giving Nothing.
        myRecipe = AllBeltadorRecipes(myRequest.QueryString("RECIPENAME"))
        If myRecipe Is Nothing Then myRecipe = AllBeltadorRecipes(Uri.UnescapeDataString(CStr(myRequest.QueryString("RECIPENAME"))))

        If myRecipe Is Nothing Then
            AllBeltadorLog.AddLogItem(String.Format("Recipe '{0}' from Multiupdate request was not found.", sRecipeName), LogItem.DataservEvents.RecipeWriteFailed, LogLevel.Info)
            RespondBadCommand(myRequest, String.Format("Failed to write required recipe '{0}'.", sRecipeName))
            Return
        End If

        myTable = AllBeltadorTables(myRecipe.SourceTable)

        'Retrieve current data (required for Recipe Revision code)
        Dim dtPrevious As DataTable = Nothing
        Dim success_GetdtPrevious As Boolean = True
        Dim criteriaCollection As New DataservData.CriterionCollection

        ' One criterion, LookupField IN the raw MODELLIST value, serves both the snapshot and the
        ' update. This keeps the rows captured for revision notes the same as the rows changed.
        criteriaCollection.Add(New DataservData.Criterion(myTable.Fields(myRecipe.LookupField), DataservData.Criterion.CompareType.In, myRequest.QueryString("MODELLIST"), Nothing))

        ' Revision logging here depends on whether the request carries RecipeRevisionRecipeName,
        ' not on the recipe's RequiresRevisionLogs flag as in the global preset.
        If Not myRequest.QueryString.Item("RecipeRevisionRecipeName") Is Nothing Then
            dtPrevious = myTable.Database.GetData(myTable, criteriaCollection, "", System.ComponentModel.ListSortDirection.Ascending)
            ' A Nothing snapshot is treated as a read failure, and the update is then not
            ' attempted at all.
            If dtPrevious Is Nothing Then success_GetdtPrevious = False
        End If

        If success_GetdtPrevious Then

            Dim kvParameters() As KeyValuePair(Of String, String) = Nothing
            ' Only query-string keys that name a field of the table become updates. kvParameters
            ' grows by one slot per match through ReDim Preserve. Example: RECIPENAME, MODELLIST
            ' and Speed=5, where only Speed is a field, give an array of one pair (Speed, "5").
            ' With no matches, kvParameters stays Nothing.
            For Each kvp As DictionaryEntry In myRequest.QueryString
                If Not myTable.Fields(kvp.Key) Is Nothing Then
                    If kvParameters Is Nothing Then
                        ReDim kvParameters(0)
                        kvParameters(0) = New KeyValuePair(Of String, String)(CStr(kvp.Key), CStr(kvp.Value))
                    Else
                        ReDim Preserve kvParameters(kvParameters.Length)
                        kvParameters(kvParameters.Length - 1) = New KeyValuePair(Of String, String)(CStr(kvp.Key), CStr(kvp.Value))
                    End If
                End If
            Next
            Try
                ' The model list for plugins is URI-unescaped, split on commas and stripped of
                ' single quotes. For example, 'A','B' becomes A and B.
                Dim modelList As List(Of String) = Split(DataservUnescapeUriString(CStr(myRequest.QueryString("MODELLIST"))), ",").AsEnumerable().Select(Function(model) model.Replace("'", "")).ToList()
                ' All stops at the first plugin that returns False, so later plugins' pre-update
                ' hooks do not run. With no plugins loaded, All returns True and the update
                ' proceeds.
                If Not BeltadorPlugin.PluginManager.Plugins.All(Function(MyPlugin) MyPlugin.PreUpdateMultipleModels(myTable.Database.Database, myRequest.QueryString.Item("RECIPENAME"), myRequest.QueryString.Item("DATASTREAM"), modelList, kvParameters)) Then
                    RespondBadCommand(myRequest, "Update Multiple Models was rejected by a plugin.")
                    Return
                End If
                ' A False result is turned into an exception so that it reaches the same catch
                ' block, which replies and logs with the message.
                If Not myTable.Database.UpdateManyRows(myTable, criteriaCollection, kvParameters) Then Throw New Exception("Update of the models failed.")
                ' Post-update hooks run after the rows are written, so a False here does not undo
                ' the update. The revision notes below are still written, and this failure message
                ' takes priority in the reply.
                Dim postUpdateOk As Boolean = BeltadorPlugin.PluginManager.Plugins.All(Function(MyPlugin) MyPlugin.PostUpdateMultipleModels(myTable.Database.Database, myRequest.QueryString.Item("RECIPENAME"), myRequest.QueryString.Item("DATASTREAM"), modelList, kvParameters))
                If Not myRequest.QueryString.Item("RecipeRevisionRecipeName") Is Nothing Then
                    ' The revision-note result replaces success. A False result turns the reply
                    ' into the revision-notes failure.
                    success = SetRecipeRevisionNotesFromMultipleWrite(myRequest, myTable, dtPrevious, kvParameters, myRecipe)
                End If
                If Not postUpdateOk Then
                    RespondBadCommand(myRequest, "Records were updated, but a plugin post-update step failed.")
                ElseIf success Then
                    RespondPlainXML(myRequest, "UpdateMultipleRows Successful")
                Else
                    RespondBadCommand(myRequest, "Failed to write required revision notes.")
                    AllBeltadorLog.AddLogItem("Failed to write revision notes while performing Update Multiple Models", LogItem.DataservEvents.DatabaseWriteFailed, LogLevel.Info)
                End If
            Catch ex As Exception
                ' Exceptions thrown while writing revision notes also land here, after the rows
                ' have already been updated.
                success = False
                RespondBadCommand(myRequest, "Failed to write data: '" & ex.Message & "'")
                AllBeltadorLog.AddLogItem("Failed to Update Multiple Models", LogItem.DataservEvents.DatabaseWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try

        Else
            success = False
            RespondBadCommand(myRequest, "Failed to get Original Data for writing Model Revision History and Comments")
            AllBeltadorLog.AddLogItem("Failed to Update Multiple Models, Could not retrieve existing model information.", LogItem.DataservEvents.DatabaseWriteFailed, LogLevel.Info)
        End If

    End Sub

    ''' <summary>
    ''' Writes revision notes after a multi-model update, with one RecipeRevision record per model
    ''' in MODELLIST using action MultiUpdate and the snapshot's RevNum plus one. Each record is
    ''' followed by a field-change record for every updated field whose old value differs from the
    ''' new one. The RecipeName stored comes from the RecipeRevisionRecipeName query value, not from
    ''' the recipe object. The loop stops at the first model that does not match exactly one
    ''' snapshot row and returns False. Records already inserted for earlier models stay in place.
    ''' </summary>
    Private Function SetRecipeRevisionNotesFromMultipleWrite(ByVal myRequest As Request, ByVal myTable As Table, ByVal dtPrevious As DataTable, kvNewValues() As KeyValuePair(Of String, String), ByVal myRecipe As Recipe) As Boolean

        Dim lRecipeRevision_ID As New List(Of Int64)
        Dim lRecipeRevisionFieldChange_ID As New List(Of Int64)
        Dim blnSuccess As Boolean = True

        Dim sRevUser As String = CStr(myRequest.QueryString("RecipeRevisionUser"))
        Dim sRevDate As String = CStr(myRequest.QueryString("RecipeRevisionDate"))


        'Parse models list from CSV to string array
        Dim sModelsArr As String() = Split(CStr(myRequest.QueryString("MODELLIST")), ",")
        For ix As Integer = 0 To sModelsArr.Length - 1
            sModelsArr(ix) = Replace(sModelsArr(ix), "'", "")
        Next

        Dim sRecipeName As String = CStr(myRequest.QueryString("RecipeRevisionRecipeName"))
        Dim sRevNum As String = CStr(myRequest.QueryString("RecipeRevisionNumber"))
        Dim sVariable As String = myRecipe.LookupField


        'set variables
        Dim sFieldChange As String

        Dim sRevComment As String = CStr(myRequest.QueryString("RecipeRevisionComment"))

        'VARIABLES
        ' sRevNum = RevNum.ToString()
        ' sRecipeName = Recipe Name
        ' sRevUser = User entered
        ' sRevDate = Date entered
        ' sVariable = Model/ID
        ' sRevComment = Comment entered
        ' sActionNumber = Action Number --- Used for when short description is enabled.
        ' sFieldChange = list of fields changed  --- Actual short description, not needed as we dont have one here.

        Dim actionNumber As Recipe.RecipeRevisionActions = Recipe.RecipeRevisionActions.MultiUpdate
        Dim sActionNum = CInt(actionNumber).ToString()


        'Add revision logs
        For Each variable As String In sModelsArr
            Dim prevRec() As DataRow
            ' DataTable.Select filters the snapshot with LookupField = 'model'. Zero matches
            ' (model absent) or several matches (duplicate key) both end the loop with False.
            prevRec = dtPrevious.Select(myRecipe.LookupField & " = '" & variable & "'")
            If prevRec.Length = 1 Then
                'get the revision number
                sRevNum = (prevRec(0).Item("RevNum") + 1).ToString


                'Add entry into RecipeRevision
                Dim param1 = modMainProgram.BeltadorSystemDatabase.QuickQuery("INSERT INTO RecipeRevision (RecipeName, RevModel, RevUser, RevDate, RevNum, RevAction, Comment) Values('" & EscapeSqlText(sRecipeName) & "', '" & EscapeSqlText(variable) & "', '" & EscapeSqlText(sRevUser) & "', '" & DateTimeOffset.Parse(sRevDate).DateTime.ToString("yyyy-MM-ddTHH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "', '" & sRevNum & "', " & sActionNum & ", '" & EscapeSqlText(sRevComment) & "')" & " Select @@IDENTITY")
                Dim revID As Int64 = CType(param1.Tables(0).Rows(0).Item(0), Int64)

                lRecipeRevision_ID.Add(revID)


                'Add entry into RecipeRevisionFieldChange 
                For Each newValue As KeyValuePair(Of String, String) In kvNewValues

                    Dim field As String = newValue.Key
                    Dim sNewValue As String = newValue.Value

                    ' The old value comes from the snapshot taken before the update, read from the
                    ' field named by the update's key.
                    Dim sFieldValue As String = prevRec(0).Item(field).ToString()


                    ' As in the global update, the comparison is on text, so only fields whose
                    ' text actually changed get a field-change record.
                    If sNewValue <> sFieldValue Then
                        Dim param2 = modMainProgram.BeltadorSystemDatabase.QuickQuery("INSERT INTO RecipeRevisionFieldChange (RecipeRevision_ID, FieldName, OldValue, NewValue) Values(" & revID.ToString() & ", '" & EscapeSqlText(field) & "', '" & EscapeSqlText(sFieldValue) & "', '" & EscapeSqlText(sNewValue) & "') SELECT @@IDENTITY")
                        Dim revFCID As Int64 = CType(param2.Tables(0).Rows(0).Item(0), Int64)

                        lRecipeRevisionFieldChange_ID.Add(revFCID)
                    End If
                Next
            Else
                blnSuccess = False
                Exit For
            End If

        Next

        Return blnSuccess

    End Function
#End Region

#Region "id lookups"
    ''' <summary>
    ''' Sends the whole global lookup collection, unfiltered, as one serialized object tagged with
    ''' its runtime type, "1.0" and False.
    ''' </summary>
    Private Sub RespondIDLookups(ByVal myRequest As Request)

        Dim sLookups = SerializeToBase64(AllBeltadorLookups)

        'complete response
        RespondSerializedObject(myRequest, sLookups, AllBeltadorLookups.GetType.ToString, "1.0", False)

    End Sub
#End Region
#Region "all recipe definitions"
    ''' <summary>
    ''' Copies only recipes whose ShowToUser is True into a new collection, so the global collection
    ''' is left as it is. If no recipe is visible, an empty collection is still serialized and sent.
    ''' </summary>
    Private Sub RespondAllRecipes(ByVal myRequest As Request)

        Dim collectionForReturn As New RecipeCollection
        'Exclude recipes not marked
        For Each recipe As Recipe In AllBeltadorRecipes
            If recipe.ShowToUser = True Then
                collectionForReturn.Add(recipe)
            End If
        Next
        Dim sRecipes As String = SerializeToBase64(collectionForReturn)

        'complete response
        RespondSerializedObject(myRequest, sRecipes, collectionForReturn.GetType.ToString, "1.0", False)

    End Sub
#End Region
#Region "toggle visibility"
    Private Sub RespondToggleVisibility(ByVal myRequest As Request)
        Dim toggle As New ToggleVisibility()
        ' ForceShow stays False unless the request carries the ForceShow key. When present, its
        ' value is converted to Boolean on assignment, so it must be text such as "True" or
        ' "False".
        toggle.ForceShow = False

        If myRequest.QueryString.Contains("ForceShow") Then
            toggle.ForceShow = myRequest.QueryString("ForceShow")
        End If

        ' The toggle runs on a thread-pool thread, so the reply is sent without waiting.
        ' "Visibility Toggled" is returned whether or not the toggle later succeeds.
        ThreadPool.QueueUserWorkItem(AddressOf toggle.DoToggle)
        RespondPlainXML(myRequest, "Visibility Toggled")
    End Sub

    ''' <summary>
    ''' Carries one request's ForceShow value into the thread-pool callback. A new instance is
    ''' created for each request, so concurrent toggles do not share the flag.
    ''' </summary>
    Private Class ToggleVisibility
        Public ForceShow As Boolean

        ''' <summary>
        ''' The signature matches the thread pool's work-item callback, which is why the unused
        ''' state parameter is there. If AllBeltadorIOObjects has not been set, the call does
        ''' nothing.
        ''' </summary>
        Public Sub DoToggle(ByVal state As Object)

            'Do Work Here
            If AllBeltadorIOObjects IsNot Nothing Then
                AllBeltadorIOObjects.ToggleVisibility(ForceShow)
            End If

        End Sub


    End Class

#End Region

End Module
