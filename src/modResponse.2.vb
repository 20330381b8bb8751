Imports System.Windows
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text
Imports System.Threading
Imports System.Xml
''' <summary>
''' <para>Description: Contains AlveZa Response / Request procedures, functions, and variables</para>
''' </summary>
Partial Friend Module modResponse
    ''' <summary>
    ''' Handles a delete request. It rebuilds the row to delete from the "&lt;field&gt;_OLD" query
    ''' parameters of the table named by "Table" and logs it. It then passes the row to the table's
    ''' database DeleteData and answers with either a plain XML success or a bad-command reply.
    ''' </summary>
    Private Sub RespondDeleteData(ByVal myRequest As AlveZa.Components.Communications.Request)
        ' okay turns False at the first value that cannot be converted; errmsg then holds the
        ' value, type and field for the reply text.
        Dim okay As Boolean = True
        Dim errmsg As String = ""

        ' The table is looked up by the "Table" parameter, and its Fields drive every later step
        ' of this method.
        Dim myTable As DataservData.Table = modMainProgram.AllBeltadorTables.Item(myRequest.QueryString("Table"))

        ' The row takes its columns from the table's DataTable schema so they can be set by field
        ' name; it is never added to a table, only handed to DeleteData as the set of old values.
        Dim mydatarow As DataRow = myTable.ToDataTable.NewRow
        ' Fields that have no "_OLD" parameter are collected here and passed as the third argument
        ' of DeleteData; their columns in the row are left unassigned.
        Dim nonNullableMissing As New List(Of String)

        ' Built up across the loop and written to the log as one Checkpoint item, but only if
        ' every field converted.
        Dim SystemLogText As New System.Text.StringBuilder   'for supplemental logging info

        'first line of logging text indicating which Table is being modified
        SystemLogText.AppendLine(String.Format("Delete Command issued on Table '{0}'", myTable.Name))

        ' Fields are handled in table order, and the loop stops at the first conversion failure,
        ' so later fields are neither converted nor logged.
        For x As Integer = 0 To myTable.Fields.Count - 1
            ' Old values arrive under the field name plus "_OLD", so a field Model is read from
            ' the parameter Model_OLD.
            Dim TheString As String = myRequest.QueryString(myTable.Fields(x).Name & "_OLD")
            Dim converter As System.ComponentModel.TypeConverter = System.ComponentModel.TypeDescriptor.GetConverter(myTable.Fields(x).DataType)

            ' A missing parameter is not treated as an error here: the field name is only recorded
            ' and the loop moves on.
            If TheString Is Nothing Then
                nonNullableMissing.Add(myTable.Fields(x).Name)
            ElseIf TheString = "[NULL]" Then
                ' The literal text "[NULL]" marks an explicit database null, which is different
                ' from an absent parameter, and is logged as that text.
                mydatarow(myTable.Fields(x).Name) = System.DBNull.Value
                SystemLogText.AppendLine(String.Format("{0} = {1}", myTable.Fields(x).Name, TheString))
            Else
                ' Parse failures and unsupported types are all thrown inside this Try, so a single
                ' Catch builds the error message for every case.
                Try
                    ' The value is appended before conversion, but the log is only written when
                    ' all fields convert, so a failing value never reaches the Checkpoint entry.
                    SystemLogText.AppendLine(String.Format("{0} = {1}", myTable.Fields(x).Name, TheString))

                    ' Dispatch is on the full type name of the field's DataType, for example
                    ' "System.Int32"; a type without a matching Case lands in Case Else and fails
                    ' the whole request.
                    Select Case myTable.Fields(x).DataType.ToString
                        Case "System.String" : mydatarow(myTable.Fields(x).Name) = TheString.ToString
                        Case "System.Int16"
                            Dim myVal As Int16
                            ' TryParse rejects values out of range, so "70000" fails for an Int16
                            ' field (maximum 32767) and becomes a parse failure.
                            If Int16.TryParse(TheString, myVal) Then
                                mydatarow(myTable.Fields(x).Name) = myVal
                            Else
                                Throw New Exception("Parse Failure")
                            End If
                        Case "System.Int64"
                            Dim myVal As Int64
                            If Int64.TryParse(TheString, myVal) Then
                                mydatarow(myTable.Fields(x).Name) = myVal
                            Else
                                Throw New Exception("Parse Failure")
                            End If
                        Case "System.Integer"           ' like int32
                        Case "System.Int32"           ' like int32
                            Dim myVal As Integer
                            If Integer.TryParse(TheString, myVal) Then
                                mydatarow(myTable.Fields(x).Name) = myVal
                            Else
                                Throw New Exception("Parse Failure")
                            End If
                        Case "System.Boolean"
                            Dim myVal As Boolean
                            ' Boolean.TryParse accepts only "True" or "False" in any letter case,
                            ' with surrounding spaces allowed, so "1" or "-1" fail here.
                            If Boolean.TryParse(TheString, myVal) Then
                                mydatarow(myTable.Fields(x).Name) = myVal
                            Else
                                Throw New Exception("Parse Failure")
                            End If
                        Case "System.Double"
                            Dim myVal As Double
                            If Double.TryParse(TheString, myVal) Then
                                mydatarow(myTable.Fields(x).Name) = myVal
                            Else
                                Throw New Exception("Parse Failure")
                            End If
                        Case "System.Decimal"
                            Dim myVal As Decimal
                            ' Float together with AllowThousands under the current culture lets
                            ' "1e3" parse to 1000, and under an en-US culture "1,234.5" parses to
                            ' 1234.5.
                            If Decimal.TryParse(TheString, System.Globalization.NumberStyles.Float Or System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.CurrentCulture, myVal) Then
                                mydatarow(myTable.Fields(x).Name) = myVal
                            Else
                                Throw New Exception("Parse Failure")
                            End If
                        Case "System.Single"
                            Dim myVal As Single
                            If Single.TryParse(TheString, myVal) Then
                                mydatarow(myTable.Fields(x).Name) = myVal
                            Else
                                Throw New Exception("Parse Failure")
                            End If
                        Case "System.DateTime"
                            Dim myVal As DateTime
                            ' The date text is read under the current culture, so the same string
                            ' can give a different value, or fail, on a machine with other
                            ' regional settings.
                            If DateTime.TryParse(TheString, myVal) Then
                                mydatarow(myTable.Fields(x).Name) = myVal
                            Else
                                Throw New Exception("Parse Failure")
                            End If
                        Case Else
                            Throw New Exception("Conversion Not Implemented Integer modResponse.vb Respone Set Data")
                    End Select

                Catch ex As Exception
                    ' The message names the value, the type and the field, for example "Could not
                    ' convert 'abc' to type System.Int32, 'Qty'"; it is logged as
                    ' DatabaseWriteFailed and also returned to the client.
                    errmsg = "Could not convert '" & TheString _
                        & "' to type " & myTable.Fields(x).DataType.ToString & ", '" & myTable.Fields(x).Name & "'"
                    modMainProgram.AllBeltadorLog.AddLogItem(errmsg, LogItem.DataservEvents.DatabaseWriteFailed, LogLevel.Info)
                    okay = False
                    ' Leaving the loop here skips the remaining fields, and because okay is now
                    ' False the partly filled row is never used.
                    Exit For
                End Try
            End If
        Next x

        If okay Then
            ' The field list is logged before the delete is attempted, so it appears in the log
            ' even when DeleteData then fails.
            modMainProgram.AllBeltadorLog.AddLogItem(SystemLogText.ToString, LogItem.DataservEvents.Checkpoint, LogLevel.Info)

            ' The Boolean result of DeleteData alone decides whether the client gets the success
            ' reply or the failure reply.
            okay = myTable.Database.DeleteData(myTable, mydatarow, nonNullableMissing)

            If okay Then
                Dim sucessful As Boolean = True

                'Write Recipe Revision Note if neccessary
                If myRequest.QueryString("RecipeRevisionRecipeName") IsNot Nothing Then
                    ' The revision note is written only after a successful delete and only when
                    ' RecipeRevisionRecipeName was sent; the reply below is the same whatever it
                    ' returns.
                    sucessful = SetRecipeRevisionNotesFromDeleteData(myRequest, myTable)
                End If

                RespondPlainXML(myRequest, "Data Deleted Successfully")

            Else
                ' Reached when every value converted but DeleteData returned False.
                RespondBadCommand(myRequest, "Failed to Delete Data")
            End If
        Else
            ' Reached only through a conversion failure, so errmsg holds the text that was built
            ' in the Catch.
            RespondBadCommand(myRequest, "Failed to Write Data: " & errmsg)
        End If

    End Sub
    ''' <summary>
    ''' Inserts one RecipeRevision row describing the delete, using the user, date, number and
    ''' comment taken from the request. It returns False only when QuickQuery returns Nothing.
    ''' </summary>
    Private Function SetRecipeRevisionNotesFromDeleteData(ByVal myRequest As AlveZa.Components.Communications.Request, ByVal myTable As DataservData.Table) As Boolean
        Dim returnSuccessful As Boolean = True

        ' The recipe is needed only for its LookupField, which names the field whose old value is
        ' stored as RevModel.
        Dim myRecipe As BeltadorCycle.Recipe = AllBeltadorRecipes.Item(myRequest.QueryString("RecipeRevisionRecipeName"))

        Dim revUser As String = myRequest.QueryString("RecipeRevisionUser")
        ' revDate is parsed as a DateTimeOffset and written as its clock time only, with the
        ' offset dropped, in the invariant form yyyy-MM-ddTHH:mm:ss.fff; text that cannot be
        ' parsed throws out of this function.
        Dim revDate As String = myRequest.QueryString("RecipeRevisionDate")
        Dim recipeName As String = myRequest.QueryString("RecipeRevisionRecipeName")
        Dim revNum As String = myRequest.QueryString("RecipeRevisionNumber")
        ' Each text value has its single quotes doubled before it is spliced into the INSERT, so
        ' it's is written as it''s inside the SQL literal.
        Dim revComment As String = myRequest.QueryString("RecipeRevisionComment")
        ' The action value 2 is inserted into RevAction as a bare number, without quotes, unlike
        ' the other values.
        Dim revisionAction As Integer = 2
        Dim revisionActionValue As String = revisionAction.ToString

        'Original (OLD) Value of Model in Table being deleted 
        Dim recipeLookupFieldValue As String = myRequest.QueryString(myRecipe.LookupField & "_OLD")

        'Create New Recipe Revision Record
        Dim NewID_Get As DataSet = BeltadorSystemDatabase.QuickQuery("INSERT INTO RecipeRevision (RecipeName, RevModel, RevUser, RevDate, RevNum, RevAction, Comment) " &
                                                                      "Values('" & Replace(recipeName, "'", "''") & "', '" & Replace(recipeLookupFieldValue, "'", "''") & "', '" & Replace(revUser, "'", "''") & "', '" & DateTimeOffset.Parse(revDate).DateTime.ToString("yyyy-MM-ddTHH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "', '" & Replace(revNum, "'", "''") & "', " & revisionActionValue & ", '" & Replace(revComment, "'", "''") & "') Select @@IDENTITY")

        'Check Return of on Response Table 
        If NewID_Get Is Nothing Then
            ' A Nothing result from QuickQuery is the only failure this function reports; the
            ' identity that the query selects is not read.
            returnSuccessful = False
        End If

        Return returnSuccessful
    End Function
    ''' <summary>
    ''' Answers GETXAML. For OBJECTTYPE RECIPE it resolves "RECIPE::&lt;OBJECTNAME&gt;" and returns
    ''' the text of that recipe's XAML file; every other type is logged and refused.
    ''' </summary>
    Private Sub RespondXAML(ByVal myRequest As AlveZa.Components.Communications.Request)
        Dim objectType As String = myRequest.QueryString("OBJECTTYPE")
        'obviously object type will come from a typical request, so maybe not all have names
        'but for now, I only handle the ones that have names.
        Dim objectName As String = myRequest.QueryString("OBJECTNAME")

        Select Case objectType
            Case "RECIPE"

                Dim objectPath As String = "RECIPE::" & objectName
                ' The next line casts the result to BeltadorCycle.Recipe, so the path has to
                ' resolve to a recipe.
                Dim myObject As Object = RegularExpression.Parse(objectPath, Nothing)

                ' RecipeXAMLFile is appended directly to ConfigurationDataPath, so it is read
                ' relative to that folder; errors from reading the file are not caught here.
                Dim myXaml As String = System.IO.File.ReadAllText([Global].Configuration.ConfigurationDataPath & CType(myObject, BeltadorCycle.Recipe).RecipeXAMLFile)
                RespondPlainXML(myRequest, myXaml)

            Case Else
                ' The refusal is logged as ResponseFailed before the bad-command reply names the
                ' type that was rejected.
                AllBeltadorLog.AddLogItem("Unsupported object type requested by GETXAML command", LogItem.DataservEvents.ResponseFailed, LogLevel.Info)
                RespondBadCommand(myRequest, objectType & " is currently not a supported GETXAML object type.")

        End Select

    End Sub
    Private Sub RespondChildRowsAndDetails(ByVal myRequest As AlveZa.Components.Communications.Request)
        ' TABLE names the parent table and every other parameter one of its fields (FIELD=value).
        ' The answer holds the parent rows that match (their details) and, for each relation of
        ' that table, the child rows related to them.
        Dim parentTable As DataservData.Table = AllDataservTables(CStr(myRequest.QueryString("TABLE")))
        ' A table name that AllDataservTables does not know ends the request with a bad-command
        ' reply before any query is run.
        If parentTable Is Nothing Then
            RespondBadCommand(myRequest, "Table '" & CStr(myRequest.QueryString("TABLE")) & "' does not exist.")
            Exit Sub
        End If
        Dim parentCriteria As New DataservData.CriterionCollection
        ' Every key except TABLE (compared in upper case) becomes an Equal criterion on the field
        ' of the same name, so TABLE=Orders&ID=5 selects the Orders rows whose ID is 5.
        For Each sKey As String In myRequest.GetCleanQueryString().Keys
            If sKey.ToUpper <> "TABLE" Then parentCriteria.Add(New DataservData.Criterion(parentTable.Fields(sKey), DataservData.Criterion.CompareType.Equal, myRequest.QueryString(sKey)))
        Next
        Dim dsResult As New DataSet
        ' The result is renamed to the table's name so the client can find it in the DataSet by
        ' that name.
        Dim dtParent As DataTable = parentTable.Database.GetData(parentTable, parentCriteria, "", ComponentModel.ListSortDirection.Ascending)
        dtParent.TableName = parentTable.Name
        dsResult.Tables.Add(dtParent)
        ' Every relation is scanned, but only those whose ParentTable matches the parent name
        ' (ignoring case) and whose child table exists are used.
        For Each myRelation As DataservData.Relation In AllDataservTableRelations
            Dim childTable As DataservData.Table = AllDataservTables(myRelation.ChildTable)
            If Not myRelation.ParentTable.Equals(parentTable.Name, StringComparison.OrdinalIgnoreCase) OrElse childTable Is Nothing Then Continue For
            Dim dtChildren As DataTable = Nothing
            ' One child query runs per parent row, matching each child field of the relation to
            ' that row's paired parent value, so three parent rows mean three GetData calls on the
            ' child table.
            For Each drParent As DataRow In dtParent.Rows
                Dim childCriteria As New DataservData.CriterionCollection
                For Each myField As DataservData.RelationField In myRelation.RelationFields
                    childCriteria.Add(New DataservData.Criterion(childTable.Fields(myField.ChildField), DataservData.Criterion.CompareType.Equal, drParent(myField.ParentField)))
                Next
                Dim dtRows As DataTable = childTable.Database.GetData(childTable, childCriteria, "", ComponentModel.ListSortDirection.Ascending)
                ' The first result becomes the accumulating table and later results merge into it;
                ' with no parent rows dtChildren stays Nothing and the relation adds no table.
                If dtChildren Is Nothing Then dtChildren = dtRows Else dtChildren.Merge(dtRows)
            Next
            ' A DataSet cannot hold two tables with the same name, so when two relations lead to
            ' the same child table only the first relation's rows are kept.
            If dtChildren IsNot Nothing AndAlso Not dsResult.Tables.Contains(childTable.Name) Then
                dtChildren.TableName = childTable.Name
                dsResult.Tables.Add(dtChildren)
            End If
        Next
        ' The whole DataSet goes back as a single serialized object, with its runtime type name as
        ' the class name.
        RespondSerializedObject(myRequest, AlveZa.Global.Functions.SerializeToBase64(dsResult), dsResult.GetType.ToString, "1", False)
    End Sub
    ''' <summary>
    ''' Builds one Response DataSet with six rows and sends its XML. Each row holds a Base64
    ''' serialized object and its type name: lookup lists, cycles, recipes, tables, environment
    ''' items, and scan items with the INCOMING ones removed.
    ''' </summary>
    Private Sub RespondRunThisModelComponents(ByVal myRequest As AlveZa.Components.Communications.Request)
        'This is sort of a combination of Respond All and Get All Lookups
        Dim lookupTable As New DataSet
        ' Declares ROOT/LOOKUPLIST with one UNKNOWNSTATE, one SOURCE and any number of ITEM
        ' elements; ITEM value is xs:decimal, the colors are xs:int, isDefault defaults to false
        ' and isSubmitable to true.
        Dim LookupListSchema As String = "<?xml version=""1.0"" encoding=""utf-16""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""ROOT"">    <xs:complexType>      <xs:sequence>        <xs:element name=""LOOKUPLIST"">          <xs:complexType>            <xs:sequence>              <xs:element name=""UNKNOWNSTATE"">                <xs:complexType>                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element name=""SOURCE"">                <xs:complexType>                  <xs:attribute name=""path"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""parameter1"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""parameter2"" type=""xs:string"" use=""required"" />                </xs:complexType>              </xs:element>              <xs:element maxOccurs=""unbounded"" name=""ITEM"">                <xs:complexType>                  <xs:attribute name=""value"" type=""xs:decimal"" use=""required"" />                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />                  <xs:attribute name=""isDefault"" type=""xs:boolean"" default=""false"" />                  <xs:attribute name=""isSubmitable"" type=""xs:boolean"" default=""true"" />                </xs:complexType>              </xs:element>            </xs:sequence>            <xs:attribute name=""description"" type=""xs:string"" use=""required"" />          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"
        'read the schema for the lookuplist... this helps coerce numeric boolean values properly into the DataSet
        'If you look at this schema, value is an integer
        'In the XML, from the serializer, values are "-1" and "0"
        'The boolean values will NOT be correctly assigned when the dataset is imported without the aid of a schema
        'they will be defaulted to true
        'To be honest, I would love to have the serializer serialize these into 1 and 0, or true and false
        'This then would make this schema unnecessary, I think in this context.  Other contexts where data is only in
        'Java or SQL would benefit
        lookupTable.ReadXmlSchema(New IO.StringReader(LookupListSchema))
        'then read data file into the lookupTable
        'We are responding using a lookuptable to hold the lookup data
        lookupTable.ReadXml([Global].Configuration.ConfigurationDataPath & "IDLookups.xml")
        'create lookuplists collection in order to serialize these objects later
        Dim LookupsStr As String = [Global].Functions.SerializeToBase64([Global].Functions.CompileLookupListCollectionFromDataset(lookupTable, New String() {""}))

        ' CycleCollection
        Dim CyclesStr As String = [Global].Functions.SerializeToBase64(AllBeltadorCycles)

        ' RecipeCollection
        Dim RecipesStr As String = [Global].Functions.SerializeToBase64(AllBeltadorRecipes)

        ' TableCollection
        Dim TablesStr As String = [Global].Functions.SerializeToBase64(AllBeltadorTables)

        ' EnvironmentItemCollection
        Dim EnvironmentItemsStr As String = [Global].Functions.SerializeToBase64(AllBeltadorEnvironmentItems)

        ' ScanItems Collection
        Dim ScanItemsString As String = ""

        'Response DataSet to Hold the Above Serialized Data
        Dim myDataSet As DataSet = CreateResponseDataSet()

        'add Lookups to dataset
        Dim newrow As DataRow = myDataSet.Tables("Response").NewRow
        ' Every Response row below fills the same six columns, carrying the request's text and
        ' GUID so the client can match the row to its request.
        newrow.Item("OriginalRequest") = myRequest.OriginalRequest
        newrow.Item("RequestGUID") = myRequest.GUID.ToString
        newrow.Item("ResponseStatus") = 1
        newrow.Item("ObjectClass") = AllBeltadorLookups.GetType.ToString
        newrow.Item("ObjectData") = LookupsStr
        newrow.Item("ObjectCompressed") = False
        myDataSet.Tables("Response").Rows.Add(newrow)

        'add Cycles to dataset
        newrow = myDataSet.Tables("Response").NewRow
        newrow.Item("OriginalRequest") = myRequest.OriginalRequest
        newrow.Item("RequestGUID") = myRequest.GUID.ToString
        newrow.Item("ResponseStatus") = 1
        newrow.Item("ObjectClass") = AllBeltadorCycles.GetType.ToString
        newrow.Item("ObjectData") = CyclesStr
        newrow.Item("ObjectCompressed") = False
        myDataSet.Tables("Response").Rows.Add(newrow)

        'add Recipes to dataset
        newrow = myDataSet.Tables("Response").NewRow
        newrow.Item("OriginalRequest") = myRequest.OriginalRequest
        newrow.Item("RequestGUID") = myRequest.GUID.ToString
        newrow.Item("ResponseStatus") = 1
        newrow.Item("ObjectClass") = AllBeltadorRecipes.GetType.ToString
        newrow.Item("ObjectData") = RecipesStr
        newrow.Item("ObjectCompressed") = False
        myDataSet.Tables("Response").Rows.Add(newrow)

        'add Tables to dataset
        newrow = myDataSet.Tables("Response").NewRow
        newrow.Item("OriginalRequest") = myRequest.OriginalRequest
        newrow.Item("RequestGUID") = myRequest.GUID.ToString
        newrow.Item("ResponseStatus") = 1
        newrow.Item("ObjectClass") = AllBeltadorTables.GetType.ToString
        newrow.Item("ObjectData") = TablesStr
        newrow.Item("ObjectCompressed") = False
        myDataSet.Tables("Response").Rows.Add(newrow)

        'add Items to dataset
        newrow = myDataSet.Tables("Response").NewRow
        newrow.Item("OriginalRequest") = myRequest.OriginalRequest
        newrow.Item("RequestGUID") = myRequest.GUID.ToString
        newrow.Item("ResponseStatus") = 1
        newrow.Item("ObjectClass") = AllBeltadorEnvironmentItems.GetType.ToString
        newrow.Item("ObjectData") = EnvironmentItemsStr
        newrow.Item("ObjectCompressed") = False
        myDataSet.Tables("Response").Rows.Add(newrow)
        '------------------------------------------------------------------------------------------------------------
        'Load Scan Items 
        Dim ScanItems As ScanItemCollection = LoadScanItems()

        'Remove all Incoming Scan Items
        For i As Integer = ScanItems.Count - 1 To 0 Step -1
            ' The loop runs from the end so that RemoveAt does not shift items still to be
            ' checked; the ToUpper compare also removes types such as "Incoming".
            If ScanItems.Item(i).Type.ToUpper = "INCOMING" Then
                ScanItems.RemoveAt(i)
            End If
        Next
        'SerializeToBase64
        ScanItemsString = [Global].Functions.SerializeToBase64(ScanItems)
        'Create new row for Response Table 
        newrow = myDataSet.Tables("Response").NewRow
        'Add Original Request
        newrow.Item("OriginalRequest") = myRequest.OriginalRequest
        'Add GUID from the Request
        newrow.Item("RequestGUID") = myRequest.GUID.ToString
        'Add Response Status
        newrow.Item("ResponseStatus") = 1
        'Add Object Class Field 
        newrow.Item("ObjectClass") = ScanItems.GetType.ToString
        'Add Object Data Field
        newrow.Item("ObjectData") = ScanItemsString
        'Add Object Compressed Field
        newrow.Item("ObjectCompressed") = False
        'Add Row 
        myDataSet.Tables("Response").Rows.Add(newrow)

        ' Client expects class names of objects being passed

        Respond(myRequest, myDataSet.GetXml)

    End Sub
    ''' <summary>
    ''' Restarts the engine. It optionally kills DataservHMI processes, replies, then writes
    ''' Restart.bat, which force-kills this process, optionally applies staged files after a backup,
    ''' waits, and relaunches the same command line. The batch runs only once no cycles are running.
    ''' </summary>
    Private Sub RespondRestart(ByVal myRequest As AlveZa.Components.Communications.Request)
        modMainProgram.AllBeltadorLog.AddLogItem("Engine Restart Requested from: '" & myRequest.HostIP & "'", LogItem.DataservEvents.Checkpoint)

        ' KillHMI and UpdateStaged are query string texts used directly as conditions, so VB's
        ' implicit conversion turns text such as "True" or "False" into the Boolean.
        If myRequest.QueryString("KillHMI") Then
            For Each pros As Process In Process.GetProcessesByName("DataservHMI")
                ' A process that has already exited or cannot be killed raises an exception that
                ' is swallowed, so the loop goes on to the remaining processes.
                Try
                    pros.Kill()
                    pros.WaitForExit()
                Catch ex As System.ComponentModel.Win32Exception

                Catch ex As System.InvalidOperationException

                End Try
            Next
        End If

        ' The reply is sent before any restart work because this process is about to be killed and
        ' could not answer afterwards.
        RespondPlainXML(myRequest, "Attempting to Restart '" & System.Environment.CommandLine & "'")

        Dim pid As Integer = Process.GetCurrentProcess.Id
        ' The batch's first line force-kills this process by its id, so the lines after it run
        ' with the program already stopped.
        Dim cmdText As String = "TaskKill /F /pid " & CStr(pid) & vbNewLine

        If myRequest.QueryString("UpdateStaged") Then
            Dim timestamp As String = [Global].Functions.SortDate
            Dim ProgramPath As String = Application.StartupPath
            If Not ProgramPath.EndsWith("\") Then ProgramPath &= "\"
            ' The backup and copy happen only when a Staging folder exists and holds at least one
            ' file directly inside it; subfolders alone do not count.
            If IO.Directory.Exists(ProgramPath & "Staging") AndAlso IO.Directory.GetFiles(ProgramPath & "Staging").Length > 0 Then
                If Not IO.Directory.Exists(ProgramPath & "Backup") Then IO.Directory.CreateDirectory(ProgramPath & "Backup")
                Dim TempZipDirectory As String = ProgramPath & "Backup\tempzip"
                Dim BackupFolderPath As String = ProgramPath & "Backup\Backup_" & timestamp & "\"
                IO.Directory.CreateDirectory(BackupFolderPath)
                IO.Directory.CreateDirectory(TempZipDirectory)
                IO.Directory.CreateDirectory(TempZipDirectory & "\x86")
                IO.Directory.CreateDirectory(TempZipDirectory & "\x64")
                ' Top-level program files are copied flat into tempzip under their own names, to
                ' be zipped as the backup.
                For Each file As String In IO.Directory.GetFiles(ProgramPath)
                    Dim FileAttr As IO.FileAttributes = IO.File.GetAttributes(file)
                    Dim IsDirectory As Boolean = (FileAttr And IO.FileAttributes.Directory) = IO.FileAttributes.Directory
                    If Not IsDirectory Then
                        IO.File.Copy(file, TempZipDirectory & "\" & file.Substring(file.LastIndexOf("\", StringComparison.Ordinal)))
                    End If
                Next
                ' Both SQLite.Interop.dll files must exist in the x86 and x64 subfolders, or
                ' File.Copy throws and no restart takes place.
                IO.File.Copy(ProgramPath & "x86\SQLite.Interop.dll", TempZipDirectory & "\x86\SQLite.Interop.dll")
                IO.File.Copy(ProgramPath & "x64\SQLite.Interop.dll", TempZipDirectory & "\x64\SQLite.Interop.dll")
                ' The zip is written to Backup\Backup_<timestamp>\<timestamp>.zip with tempzip's
                ' contents at its root, and tempzip is deleted afterwards.
                IO.Compression.ZipFile.CreateFromDirectory(TempZipDirectory, BackupFolderPath & timestamp & ".zip", IO.Compression.CompressionLevel.Optimal, False)
                IO.Directory.Delete(TempZipDirectory, True)
                ' XCOPY copies subfolders including empty ones (/E), hidden and system files (/H),
                ' overwrites without asking (/Y) and replaces read-only files (/R); the Staging
                ' folder is removed afterwards.
                cmdText &= "XCOPY """ & ProgramPath & "Staging"" """ & ProgramPath & """ /H /Y /R /E " & vbNewLine
                cmdText &= "rd /s /q """ & ProgramPath & "Staging""" & vbNewLine
            End If
        End If
        ' After a 10 second pause the batch runs the program's original command line, which starts
        ' it again.
        cmdText &= "TIMEOUT /T 10 /NOBREAK" & vbNewLine & System.Environment.CommandLine
        ' "Restart.bat" is a relative path, so both this write and the Shell call below resolve it
        ' against the current working directory.
        IO.File.WriteAllText("Restart.bat", cmdText)

        'Wait for all busy cycles to stop before restarting...
        While AllRunningCycles.Count <> 0
            ' Polls every 500 ms with no time limit, so a cycle that never finishes holds the
            ' restart here indefinitely.
            Thread.Sleep(500)
        End While
        myNotifier.Visible = False
        myNotifier.Dispose()
        myNotifier = Nothing
        ' Shell starts the batch hidden and does not wait for it, so this method returns and the
        ' batch's TaskKill then ends the process.
        Shell("Restart.bat", AppWinStyle.Hide, False, -1)
    End Sub
End Module
