Imports System.ComponentModel
Imports DataservData
Imports AlveZa.Global.Objects
Imports AlveZa.Components
Imports AlveZa.Components.Communications
Imports AlveZa.Components.PLC
Imports AlveZa.Components.Customizations
Imports DataservCycle
Imports AlveZa.Components.HybridUI
Imports AlveZa.Components.DataManagement
Imports System.Xml
Imports AlveZa.Components.Security
Imports AlveZa.Components.Lookups


Partial Module modResponse

    ''' <summary>
    ''' Handles a sync request. It reads the table definition sent by the client, looks up the local
    ''' table of the same name, reads the sent rows, and passes the rows to that table's database
    ''' only when the local definition equals the one sent. Each failure path clears IsGood and sets
    ''' outMsg, and a single reply is chosen at the end.
    ''' </summary>
    Private Sub RespondSyncData(ByVal myRequest As Request)
        Dim IsGood As Boolean = True
        Dim outMsg As String = "Table Synced Successfully."
        Dim requestedTable As Table
        Dim refreshedTable As Table
        Dim incomingDataset As DataSet

        ' Both query keys must be present. Otherwise nothing is deserialized or written and the
        ' request is answered as malformed.
        If (myRequest.QueryString.Contains("DataservTable") AndAlso myRequest.QueryString.Contains("Dataset")) Then
            Try
                requestedTable = DeserializeFromBase64(myRequest.QueryString("DataservTable"))
                ' The local table is found by the name carried inside the deserialized definition.
                ' The client's copy is then used only for the equality check below, never for the
                ' write.
                refreshedTable = AllBeltadorTables(requestedTable.Name)
                ' The dataset is deserialized before the local table is checked for Nothing. A
                ' payload that cannot be decoded therefore lands in the Catch even when no
                ' matching local table exists.
                incomingDataset = DeserializeCompressedObjectFromBase64(myRequest.QueryString("Dataset"))
                If (Not refreshedTable Is Nothing) Then
                    ' The Table type's own = operator decides whether the two definitions match.
                    ' The rows are applied only on a match, so data built against a different
                    ' definition is refused.
                    If (refreshedTable = requestedTable) Then
                        'ACTUALLY DO THE SYNC HERE
                        Dim ReturnBool = refreshedTable.Database.SyncData(refreshedTable, incomingDataset)
                        ' In a single-line If...Else, every statement after Else that is joined by
                        ' a colon belongs to the Else. A failed sync therefore sets both IsGood
                        ' and the message, and a success keeps the default message.
                        If (ReturnBool) Then IsGood = True Else IsGood = False : outMsg = $"SyncTable '{requestedTable.Name}' Failed, see log for database failure."
                    Else
                        AllBeltadorLog.AddLogItem($"SyncData - supplied SyncTable '{requestedTable.Name}' is not equal to '{refreshedTable.Name}', data cannot be applied.", DataservEvents.RequestHandleFailed, LogLevel.Info)
                        IsGood = False
                        outMsg = $"SyncTable '{requestedTable.Name}' is not equal to '{refreshedTable.Name}', data cannot be applied."
                    End If
                Else
                    AllBeltadorLog.AddLogItem($"SyncData - There is no local table defined for this sync request.", DataservEvents.RequestHandleFailed, LogLevel.Info)
                    IsGood = False
                    outMsg = $"There is no local table defined for this sync request."
                End If
            Catch ex As Exception
                ' The exception text and stack go only to the log. The client gets a generic
                ' message that points to the engine log.
                AllBeltadorLog.AddLogItem("SyncData - Failure", DataservEvents.RequestHandleFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                IsGood = False
                outMsg = "Issue Processing Command, check Engine Log for more information."
            End Try
        Else
            IsGood = False
            outMsg = "Request malformed, check for 'DataservTable' and 'Dataset'."
        End If

        ' Exactly one reply is sent per request, chosen by the final state of IsGood.
        If (IsGood) Then
            RespondPlainXML(myRequest, outMsg)
        Else
            RespondBadCommand(myRequest, outMsg)
        End If
    End Sub

    ''' <summary>
    ''' Writes one row. The query string carries "&lt;field&gt;_OLD" and "&lt;field&gt;_NEW" text
    ''' per field, which is converted into two detached, typed rows: the old row identifies the row
    ''' being replaced and the changes row holds the new values. Pre-change plugins run next, then
    ''' the database SetData, then post-change plugins. After that come the LeakLocations
    ''' replication and the optional recipe revision notes, and finally one reply.
    ''' </summary>
    Private Sub RespondSetData(ByVal myRequest As Request)
        Dim IsGood As Boolean = True
        Dim sErrMsg As String = ""
        ' The table is chosen by the "Table" key. If it is not found, the method replies
        ' immediately, before any parsing.
        Dim sciSetDataDataTable As Table = AllBeltadorTables(myRequest.QueryString("Table"))
        If sciSetDataDataTable Is Nothing Then
            RespondBadCommand(myRequest, "Failed to Write Data: Table not found")
            Return
        End If
        ' The "Insert" text is converted implicitly to Boolean. True means a create: the old row
        ' is then passed to plugins and the database as Nothing, and old values are not parsed.
        Dim bAffectInsert As Boolean = myRequest.QueryString("Insert")
        Dim setDataOld As DataRow, setDataChanges As DataRow
        ' The scratch DataTable mirrors the table's Fields by name and type. Assignments into its
        ' rows are therefore converted or rejected by the DataTable's column types.
        Dim dtTemp As DataTable = New DataTable(sciSetDataDataTable.DatabaseName)
        Dim dataDiff As List(Of String) = New List(Of String)

        '---------------------------------------------------------------------'
        '   Build a new DataTable to house the setData request to formatting.'
        '---------------------------------------------------------------------'
        For i = 0 To sciSetDataDataTable.Fields.Count - 1
            dtTemp.Columns.Add(sciSetDataDataTable.Fields(i).Name, sciSetDataDataTable.Fields(i).DataType)
        Next

        ' NewRow gives rows that are never added to dtTemp. They serve only as typed value holders
        ' handed to plugins and SetData.
        setDataOld = dtTemp.NewRow()
        setDataChanges = dtTemp.NewRow()

        '--------------------------------'
        '   PopulateChanges DataTable.   '
        '--------------------------------'
        For ii = 0 To sciSetDataDataTable.Fields.Count - 1
            'We know the identity column does not come as a parameter'
            If sciSetDataDataTable.Fields(ii).Name = sciSetDataDataTable.IdentityColumn Then
                'We need to put in the identity column later to tell us which row to associate with'
                'Same goes for OldIdentity'
                Dim oldIdVal As String = myRequest.QueryString(sciSetDataDataTable.Fields(ii).Name & "_OLD")

                ' For the identity field only "_OLD" is read, and it goes only into the old row.
                ' The changes row's identity stays at its default. If the column cannot accept the
                ' text, for example "abc" for an integer identity, the Catch stores DBNull instead
                ' of failing the request.
                Try
                    setDataOld(sciSetDataDataTable.IdentityColumn) = oldIdVal
                Catch ex As Exception
                    setDataOld(sciSetDataDataTable.IdentityColumn) = DBNull.Value
                End Try

            ElseIf sciSetDataDataTable.Fields(ii).Name <> sciSetDataDataTable.IdentityColumn Then
                ' Every non-identity field is read in both its new and its old form.
                Dim newFieldVal As String = myRequest.QueryString(sciSetDataDataTable.Fields(ii).Name & "_NEW")
                Dim oldFieldVal As String = myRequest.QueryString(sciSetDataDataTable.Fields(ii).Name & "_OLD")
                Dim converter As System.ComponentModel.TypeConverter = TypeDescriptor.GetConverter(sciSetDataDataTable.Fields(ii).DataType)

                '
                '	Handles all possible cases in modResponse.vb setData section, also found in
                'tcpUserRequests   '

                If newFieldVal = "[NULL]" Then
                    ' The literal text "[NULL]" is the marker for a database NULL. Any other text,
                    ' including a missing key, goes through the type conversion below.
                    setDataChanges(sciSetDataDataTable.Fields(ii).Name) = DBNull.Value
                Else
                    ' Every non-identity field must carry a "_NEW" key. A missing one reaches the
                    ' Select as Nothing, where the String case throws on ToString and each
                    ' TryParse returns False, so the whole request fails.
                    Try

                        '---------------------------------------------------------------------------------'
                        '   Use this field's datatype to convert the string into the proper type. '
                        '	This makes the connection to the database easy...                         '
                        '---------------------------------------------------------------------------------'
                        Select Case sciSetDataDataTable.Fields(ii).DataType.ToString()
                            ' The cases match the full type name of the field's DataType. Each
                            ' parse uses the current culture, and a failed parse throws so that
                            ' the Catch below handles every type the same way.
                            Case "System.String"
                                setDataChanges(sciSetDataDataTable.Fields(ii).Name) = newFieldVal.ToString
                            Case "System.Int16" 'Not generated by BeltadorGUI but gaurded here to prevent issues with manually-made requests'
                                Dim sintTemp As Int16

                                If (Int16.TryParse(newFieldVal, sintTemp)) Then
                                    setDataChanges(sciSetDataDataTable.Fields(ii).Name) = sintTemp
                                Else
                                    Throw New Exception("Parse Failure")
                                End If
                            Case "System.Int64" 'Not generated by BeltadorGUI but gaurded here to prevent issues with manually-made requests'
                                Dim longTemp As Int64

                                If (Int64.TryParse(newFieldVal, longTemp)) Then
                                    setDataChanges(sciSetDataDataTable.Fields(ii).Name) = longTemp
                                Else
                                    Throw New Exception("Parse Failure")
                                End If
                            Case "System.Int32", "System.Integer"
                                Dim intTemp As Int32

                                If (Int32.TryParse(newFieldVal, intTemp)) Then
                                    setDataChanges(sciSetDataDataTable.Fields(ii).Name) = intTemp
                                Else
                                    Throw New Exception("Parse Failure")
                                End If
                            ' Boolean.TryParse accepts "True" or "false" in any letter case, but
                            ' not "1" or "0". Those fail the request.
                            Case "System.Boolean"
                                Dim booleanTemp As Boolean

                                If (Boolean.TryParse(newFieldVal, booleanTemp)) Then
                                    setDataChanges(sciSetDataDataTable.Fields(ii).Name) = booleanTemp
                                Else
                                    Throw New Exception("Parse Failure")
                                End If
                            Case "System.Double"
                                Dim dblTemp As Double

                                If (Double.TryParse(newFieldVal, dblTemp)) Then
                                    setDataChanges(sciSetDataDataTable.Fields(ii).Name) = dblTemp
                                Else
                                    Throw New Exception("Parse Failure")
                                End If
                            Case "System.Decimal"
                                Dim decTemp As Decimal

                                ' Float with AllowThousands lets "1,234.5" parse to 1234.5 and
                                ' "1.5E3" to 1500 under a culture that uses a comma for thousands
                                ' and a period for decimals. The same text may fail under another
                                ' culture.
                                If (Decimal.TryParse(newFieldVal, System.Globalization.NumberStyles.Float Or System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.CurrentCulture, decTemp)) Then
                                    setDataChanges(sciSetDataDataTable.Fields(ii).Name) = decTemp
                                Else
                                    Throw New Exception("Parse Failure")
                                End If
                            Case "System.Single" 'Not generated by BeltadorGUI but gaurded here to prevent issues with manually-made requests'
                                Dim sngTemp As Single

                                If (Single.TryParse(newFieldVal, sngTemp)) Then
                                    setDataChanges(sciSetDataDataTable.Fields(ii).Name) = sngTemp
                                Else
                                    Throw New Exception("Parse Failure")
                                End If
                            Case "System.DateTime"
                                Dim datTemp As DateTime

                                If (DateTime.TryParse(newFieldVal, datTemp)) Then
                                    setDataChanges(sciSetDataDataTable.Fields(ii).Name) = datTemp
                                Else
                                    Throw New Exception("Parse Failure")
                                End If
                            Case "System.Byte"
                                Dim bTemp As Byte

                                ' The Byte range is 0 to 255, so "256" or "-1" fails the parse and
                                ' the request.
                                If (Byte.TryParse(newFieldVal, bTemp)) Then
                                    setDataChanges(sciSetDataDataTable.Fields(ii).Name) = bTemp
                                Else
                                    Throw New Exception("Parse Failure")
                                End If
                            Case Else
                                ' A field whose type is not listed always fails the request,
                                ' unless its new value is "[NULL]".
                                Throw New Exception("Conversion Not Implemented Integer modResponse.vb Respone Set Data")
                        End Select
                    Catch ex As Exception
                        ' The message names the value, target type and field. Exit For stops the
                        ' remaining fields, and this text is appended to the failure reply.
                        sErrMsg = "Could not convert '" & newFieldVal & "' to type " & sciSetDataDataTable.Fields(ii).DataType.ToString & ", '" & sciSetDataDataTable.Fields(ii).Name & "'"
                        AllBeltadorLog.AddLogItem(sErrMsg, DataservEvents.DatabaseWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                        IsGood = False
                        Exit For
                    End Try
                End If

                '-----------------------------------------------------------------------------------'
                '   SPECIAL SITUATION 1: JUST LIKE NEW FIELDS, OMITTING A FIELD FROM [field]_OLD    '
                '   results in DefaultValue being applied on a Create, NULL any other time.         '
                '-----------------------------------------------------------------------------------'
                If oldFieldVal Is Nothing Then
                    ' When the "_OLD" key is absent, the field name is recorded in dataDiff and
                    ' its old value stays unset. The list is handed to the database SetData
                    ' together with the rows.
                    dataDiff.Add(sciSetDataDataTable.Fields(ii).Name)
                    Continue For
                End If

                '-----------------------------------------------------------------------------------'
                '   SPECIAL SITUATION 2: "NULL"   ' 
                '   if a field is allowed to be NULL in the database, "NULL" is a special case    '
                '   because for the old fields it does not matter.                                '
                '-----------------------------------------------------------------------------------'
                If oldFieldVal = "[NULL]" Then
                    ' An old value of "[NULL]" becomes DBNull even on an insert, where the old row
                    ' is not passed on anyway.
                    setDataOld(sciSetDataDataTable.Fields(ii).Name) = DBNull.Value
                Else

                    '-------------------------------------------------------------------------------------------------'
                    '   If the field is not NULL, use the field's datatype to convert the string into the proper    '
                    '   type. This makes the connection to the SQL database easy...								  '
                    '-------------------------------------------------------------------------------------------------'
                    If bAffectInsert = False Then
                        ' Only updates parse old values, with the same per-type rules as the new
                        ' values. On an insert, old text other than "[NULL]" is ignored, so bad
                        ' old text cannot fail a create.
                        Try
                            Select Case sciSetDataDataTable.Fields(ii).DataType.ToString()
                                Case "System.String"
                                    setDataOld(sciSetDataDataTable.Fields(ii).Name) = oldFieldVal.ToString
                                Case "System.Int16" 'Not generated by BeltadorGUI but gaurded here to prevent issues with manually-made requests'
                                    Dim sintTemp As Int16

                                    If (Int16.TryParse(oldFieldVal, sintTemp)) Then
                                        setDataOld(sciSetDataDataTable.Fields(ii).Name) = sintTemp
                                    Else
                                        Throw New Exception("Parse Failure")
                                    End If
                                Case "System.Int64" 'Not generated by BeltadorGUI but gaurded here to prevent issues with manually-made requests'
                                    Dim longTemp As Int64

                                    If (Int64.TryParse(oldFieldVal, longTemp)) Then
                                        setDataOld(sciSetDataDataTable.Fields(ii).Name) = longTemp
                                    Else
                                        Throw New Exception("Parse Failure")
                                    End If
                                Case "System.Int32", "System.Integer"
                                    Dim intTemp As Int32

                                    If (Int32.TryParse(oldFieldVal, intTemp)) Then
                                        setDataOld(sciSetDataDataTable.Fields(ii).Name) = intTemp
                                    Else
                                        Throw New Exception("Parse Failure")
                                    End If
                                Case "System.Boolean"
                                    Dim booleanTemp As Boolean

                                    If (Boolean.TryParse(oldFieldVal, booleanTemp)) Then
                                        setDataOld(sciSetDataDataTable.Fields(ii).Name) = booleanTemp
                                    Else
                                        Throw New Exception("Parse Failure")
                                    End If
                                Case "System.Double"
                                    Dim dblTemp As Double

                                    If (Double.TryParse(oldFieldVal, dblTemp)) Then
                                        setDataOld(sciSetDataDataTable.Fields(ii).Name) = dblTemp
                                    Else
                                        Throw New Exception("Parse Failure")
                                    End If
                                Case "System.Decimal"
                                    Dim decTemp As Decimal

                                    If (Decimal.TryParse(oldFieldVal, System.Globalization.NumberStyles.Float Or System.Globalization.NumberStyles.AllowThousands, System.Globalization.CultureInfo.CurrentCulture, decTemp)) Then
                                        setDataOld(sciSetDataDataTable.Fields(ii).Name) = decTemp
                                    Else
                                        Throw New Exception("Parse Failure")
                                    End If
                                Case "System.Single" 'Not generated by BeltadorGUI but gaurded here to prevent issues with manually-made requests'
                                    Dim sngTemp As Single

                                    If (Single.TryParse(oldFieldVal, sngTemp)) Then
                                        setDataOld(sciSetDataDataTable.Fields(ii).Name) = sngTemp
                                    Else
                                        Throw New Exception("Parse Failure")
                                    End If
                                Case "System.DateTime"
                                    Dim datTemp As DateTime

                                    If (DateTime.TryParse(oldFieldVal, datTemp)) Then
                                        setDataOld(sciSetDataDataTable.Fields(ii).Name) = datTemp
                                    Else
                                        Throw New Exception("Parse Failure")
                                    End If
                                Case "System.Byte"
                                    Dim bTemp As Byte

                                    If (Byte.TryParse(oldFieldVal, bTemp)) Then
                                        setDataOld(sciSetDataDataTable.Fields(ii).Name) = bTemp
                                    Else
                                        Throw New Exception("Parse Failure")
                                    End If
                                Case Else
                                    Throw New Exception("Conversion Not Implemented Integer modResponse.vb Respone Set Data")
                            End Select
                        Catch ex As Exception
                            ' A failed old-value conversion is handled the same way as a new one:
                            ' it is logged, the loop stops, and the message is sent back in the
                            ' reply.
                            sErrMsg = "Could not convert '" & oldFieldVal & "' to type " & sciSetDataDataTable.Fields(ii).DataType.ToString & ", '" & sciSetDataDataTable.Fields(ii).Name & "'"
                            AllBeltadorLog.AddLogItem(sErrMsg, DataservEvents.DatabaseWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
                            IsGood = False
                            Exit For
                        End Try
                    End If
                End If
            End If
        Next

        ' Plugins and the database are reached only when every field converted.
        If IsGood Then
            'Pre-set Data Plugins are allowed to transform the Request'
            If Not PluginManager.Plugins.All(Function(p) p.OnTableChanging(sciSetDataDataTable, If(bAffectInsert, Nothing, setDataOld), setDataChanges)) Then
                ' Reached when any plugin's OnTableChanging returns False. All stops at the first
                ' False, so later plugins are not called and nothing is written. With no plugins
                ' at all, All yields True and the write proceeds.
                RespondBadCommand(myRequest, "Failed to Write Data")
                Return
            End If
            'Actually do the work by handing it to the database'
            IsGood = sciSetDataDataTable.Database.SetData(sciSetDataDataTable, If(bAffectInsert, Nothing, setDataOld), setDataChanges, dataDiff)
            'Post-set Data Plugins'
            If Not PluginManager.Plugins.All(Function(p) p.OnTableChanged(sciSetDataDataTable, If(bAffectInsert, Nothing, setDataOld), setDataChanges)) Then
                ' OnTableChanged runs whatever SetData returned. A False from any plugin yields a
                ' failure reply even after a successful write, and replication and revision notes
                ' are then skipped.
                RespondBadCommand(myRequest, "Failed to Write Data")
                Return
            End If

            'Begin Special Case Handling for REPLICATION only for LeakLocations
            Try
                ' Replication runs only for the "LeakLocations" table, and it runs even when the
                ' main SetData returned False. Each table whose name starts with
                ' "LeakLocations_Remote", ignoring case, gets the same rows with no dataDiff list.
                Select Case sciSetDataDataTable.Name
                    Case "LeakLocations"
                        For Each lT As DataservData.Table In AllBeltadorTables
                            'Replicate Master Data to Remote Databases if Applicable
                            If lT.Name.StartsWith("LeakLocations_Remote", StringComparison.CurrentCultureIgnoreCase) Then
                                Dim ReturnBool = lT.Database.SetData(lT, If(bAffectInsert, Nothing, setDataOld), setDataChanges, Nothing)
                                ' A remote that returns False is only logged. The reply still
                                ' depends on the main write alone.
                                If Not ReturnBool Then AllBeltadorLog.AddLogItem($"Could Not Replicate '{sciSetDataDataTable.Name}' SetData to '{lT.Name}'.", DataservEvents.DatabaseWriteFailed, LogLevel.Info)
                            End If
                        Next
                End Select
            Catch ex As Exception
                ' An exception ends the loop, so any remotes after the failing one are not
                ' attempted. It is logged and the reply still goes out.
                AllBeltadorLog.AddLogItem($"Could Not Replicate '{sciSetDataDataTable.Name}' SetData to one or more designated remotes.", DataservEvents.DatabaseWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
            'End Special Case Handling for REPLICATION only for LeakLocations


            Dim RevisionSuccess As Boolean = True
            ' Revision notes are written only when the request carries "RecipeRevisionRecipeName".
            If myRequest.QueryString("RecipeRevisionRecipeName") IsNot Nothing Then
                RevisionSuccess = SetRecipeRevisionNotesFromSingleWrite(myRequest, sciSetDataDataTable, bAffectInsert)
            End If

            ' The reply reflects the main database SetData result.
            If IsGood Then RespondPlainXML(myRequest, "Data Written Successfully") Else RespondBadCommand(myRequest, "Failed to Write Data")
        Else
            ' Reached only when a field conversion failed, and the reply carries that conversion's
            ' message.
            RespondBadCommand(myRequest, "Failed to Write Data: " & sErrMsg)
        End If
    End Sub

    ''' <summary>
    ''' Records a revision for a recipe row write. It inserts one RecipeRevision row built from the
    ''' "RecipeRevision*" keys, reads back its identity, then adds a RecipeRevisionFieldChange row
    ''' for each tracked field whose old and new text differ. The result is set to True at the start
    ''' and never changed, so failures surface only as exceptions.
    ''' </summary>
    Private Function SetRecipeRevisionNotesFromSingleWrite(ByVal myRequest As Request, ByVal myTable As Table, ByVal bNew As Boolean) As Boolean
        SetRecipeRevisionNotesFromSingleWrite = True

        Dim sRevUser As String = myRequest.QueryString("RecipeRevisionUser")
        Dim sRevDate As String = myRequest.QueryString("RecipeRevisionDate")
        Dim sRecipeName As String = myRequest.QueryString("RecipeRevisionRecipeName")
        Dim sRevNumber As String = myRequest.QueryString("RecipeRevisionNumber")
        ' The recipe is found by name. Its LookupField names the field that holds the part number,
        ' and that field's "_OLD" and "_NEW" texts feed RevModel below.
        Dim revPartNumber As String = AllBeltadorRecipes(sRecipeName).LookupField
        Dim sRevComment As String = myRequest.QueryString("RecipeRevisionComment")

        Dim OldPartNum As String = myRequest.QueryString(revPartNumber & "_OLD")
        Dim NewPartNum As String = myRequest.QueryString(revPartNumber & "_NEW")
        ' Only the presence of "RecipeCopied" matters, not its value.
        Dim bRecipeCopiedRq As Boolean = myRequest.QueryString("RecipeCopied") IsNot Nothing

        Dim enumRevisionActionsType As Recipe.RecipeRevisionActions = Recipe.RecipeRevisionActions.Update
        ' In this nested single-line If, the Else belongs to the inner If. An update stays Update;
        ' an insert with "RecipeCopied" becomes AddByCopy; any other insert becomes Add.
        If bNew Then If bRecipeCopiedRq Then enumRevisionActionsType = Recipe.RecipeRevisionActions.AddByCopy Else enumRevisionActionsType = Recipe.RecipeRevisionActions.Add

        ' The action is stored as the enum's integer value and is placed unquoted in the SQL.
        Dim sRevActions As String = CInt(enumRevisionActionsType).ToString

        Dim sRevModel As String = ""
        ' A copy gives "<RecipeCopiedFrom>--><new>", for example "A100-->B200". An update that
        ' changes the part number from "A100" to "A101" gives "A100-->A101". An unchanged number,
        ' or an old "[NULL]", gives just the new number.
        If bRecipeCopiedRq Then
            sRevModel = myRequest.QueryString("RecipeCopiedFrom") & "-->" & NewPartNum
        Else
            If OldPartNum <> NewPartNum AndAlso OldPartNum <> "[NULL]" Then
                sRevModel = OldPartNum & "-->" & NewPartNum
            Else
                sRevModel = NewPartNum
            End If
        End If

        ' Text values go through SqlText so that single quotes survive inside the literals. The
        ' date is parsed with DateTimeOffset.Parse, which throws if it is missing or invalid. Its
        ' clock time is kept as given, its offset is dropped, and it is written as invariant
        ' "yyyy-MM-ddTHH:mm:ss.fff". The trailing SELECT @@IDENTITY returns the new row's id in
        ' the same batch.
        Dim sStatement As String = "INSERT INTO RecipeRevision (RecipeName, RevModel, RevUser, RevDate, RevNum, RevAction, Comment) " _
                                                & "Values('" & SqlText(sRecipeName) & "', '" & SqlText(sRevModel) & "', '" & SqlText(sRevUser) & "', '" & DateTimeOffset.Parse(sRevDate).DateTime.ToString("yyyy-MM-ddTHH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture) & "', '" & SqlText(sRevNumber) & "', " & sRevActions & ", '" & SqlText(sRevComment) & "') " _
                                                & "Select @@IDENTITY"
        Dim recipeRevisionIdDs As DataSet = BeltadorSystemDatabase.QuickQuery(sStatement)
        ' The first cell of the first result row is the new revision id, which links each
        ' field-change row to this revision.
        Dim revisionID As Long = recipeRevisionIdDs.Tables(0).Rows(0)(0)

        'Now deal with each Column and any specific changes that occured and log them'
        For i = 0 To myTable.Fields.Count - 1
            'The following columns have no Column Change information that applies'
            'Other columns track their changes'
            If myTable.Fields(i).Name <> myTable.IdentityColumn AndAlso myTable.Fields(i).Name <> "RevNum" AndAlso myTable.Fields(i).Name <> "RevUser" AndAlso myTable.Fields(i).Name <> "RevDate" Then

                'Get New/Old parameter values from QueryString'
                Dim newFieldVal As String = myRequest.QueryString(myTable.Fields(i).Name & "_NEW")
                ' The identity column, RevNum, RevUser and RevDate are skipped, and every other
                ' field is compared by its raw query text.
                Dim oldFieldVal As String = myRequest.QueryString(myTable.Fields(i).Name & "_OLD")

                'If The New and Old Value are equal, No Need to record this column information'
                If newFieldVal = oldFieldVal Then Continue For

                'Log any changes'
                Dim logSQLStatement As String = "INSERT INTO RecipeRevisionFieldChange (RecipeRevision_ID, FieldName, OldValue, NewValue) " _
                                                        & "Values(" & revisionID.ToString & ", '" & SqlText(myTable.Fields(i).Name) & "', '" & SqlText(oldFieldVal) & "', '" & SqlText(newFieldVal) & "') " _
                                                        & "SELECT @@IDENTITY"
                ' Fields are compared with VB string equality, where a missing key equals "". A
                ' field with "Qty_OLD=5" and "Qty_NEW=6" yields one change row with FieldName Qty,
                ' OldValue 5 and NewValue 6. A missing side is stored as empty text, and the
                ' returned dataset is not read.
                Dim logResults As DataSet = BeltadorSystemDatabase.QuickQuery(logSQLStatement)
            End If
        Next
    End Function

    'Doubles single quotes so a value can sit inside a SQL string literal'
    Private Function SqlText(ByVal value As String) As String
        ' Nothing becomes "", and each single quote is doubled, so "it's" becomes "it''s".
        Return If(value, "").Replace("'", "''")
    End Function

End Module
