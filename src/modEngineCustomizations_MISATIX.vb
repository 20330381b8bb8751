Imports DataservCustomizations
Imports DataservCycle
Imports DataservImport.Data.Model
Imports AlveZa.Components.Tags
Imports DataservData

Public Module modEngineCustomizations_MISATIX
    'Requires "MISATIX - UseMISATIXInterfaceDLL" Customization.

#Region "Module Wide Infrastructure Vars"

    'MISATIX Interface DLL vars
    Dim MISATIXInterfaceDLL As System.Reflection.Assembly
    ''' <summary>
    ''' Holds the entity types (ProductionResponse, SegmentResponse, ProcessSegment, ProductionData,
    ''' EquipmentActual), each looked up by a full name built from MISATIXNameSpace_S95 when a
    ''' production response is assembled.
    ''' </summary>
    Dim MISATIXInterfaceS95EntitiesDLL As System.Reflection.Assembly
    ''' <summary>
    ''' Prefix of the full type name of MESProcessInterface, whose methods MISATIX_ValidateConfig
    ''' resolves and whose instance every interface call is invoked on.
    ''' </summary>
    Private Const MISATIXNameSpace_Interface As String = "ITD.Manufacturing.MESProcessApp.Interface"
    Private Const MISATIXNameSpace_S95 As String = "ITD.Manufacturing.MESProcessApp.S95Entities"
    ''' <summary>
    ''' All of these are set by MISATIX_ValidateConfig, which every public entry point calls before
    ''' using them. A method whose signature does not match the library is left Nothing, and
    ''' invoking it throws.
    ''' </summary>
    Dim MISATIXInterfaceInstance_Type As Type
    ''' <summary>
    ''' Replaced by a new instance from Activator.CreateInstance on every successful validation; the
    ''' reflected methods are invoked on whichever instance is current at the time of the call.
    ''' </summary>
    Dim MISATIXInterfaceInstance_Handle As Object
    Dim MISATIXInterface_GetSegmentRequirements As System.Reflection.MethodInfo
    Dim MISATIXInterface_TaskDefect As System.Reflection.MethodInfo
    Dim MISATIXInterface_TaskClose As System.Reflection.MethodInfo
    Dim MISATIXInterface_ProcessProductionResponse As System.Reflection.MethodInfo

    ''' <summary>
    ''' Loaded from the definition XML on the first successful validation and cleared only when a
    ''' read fails, so a changed XML file is not reread while this DataSet exists. Rows of its
    ''' tables are linked by the SegmentRequirement_ID, ProductionResponse_Id and SegmentResponse_Id
    ''' columns, which the Select filters below match as quoted text.
    ''' </summary>
    Dim MISATIX_DefinitionDS As DataSet   'Used to hold Segment and Production Response Definitions
    ''' <summary>
    ''' Third field of the customization data. It is assigned only when that field is present, so a
    ''' value from an earlier configuration stays when a later one omits the field.
    ''' </summary>
    Dim MISATIX_ByPassTag As String

#End Region

#Region "MISATIX - Custom MISATIX Interface"

    ''' <summary>
    ''' Returns DONE when the customization is disabled, when the bypass tag is set, or when
    ''' processing finishes, including when no SegmentRequirement row matches the recipe name.
    ''' Failures return a code with Response set: 0 for a missing recipe or an unexpected exception,
    ''' 101 when validation throws, the validation code itself, 58 when the interface call throws,
    ''' 59 when it returns Nothing, 71 when a value cannot be converted and 60 when a source
    ''' resolves to Nothing. Codes 71 and 60 also set CurrentRecipe to Nothing through the ByRef
    ''' argument.
    ''' </summary>
    Public Function GetMISATIXRecipe(ByVal Serial As String, Model As String, ByRef CurrentRecipe As Recipe, ByRef Response As String) As Integer
        Dim iReturn As Integer = Intellisense.DONE

        Try
            If CustomizationHandler.GetInstance.IsEnabled("MISATIX - UseMISATIXInterfaceDLL") Then
                ' Checked before validation, so a missing recipe returns 0 without loading the
                ' configuration or touching the interface.
                If CurrentRecipe Is Nothing Then 'Because we reload the recipe when we have inserts, or beginning with next circuit.
                    iReturn = 0
                    Response = "There is no Recipe for '" & Model & "'."
                    Log.GetInstance().AddLogItem(Response, LogItem.DataservEvents.CircuitProcessError, "", "", LogLevel.Info)
                    Return iReturn
                End If
                Dim MISATIXConfig_FileLoaded As Boolean = False
                Dim MISATIXConfig As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("MISATIX - UseMISATIXInterfaceDLL")
                Try
                    ' Validation can throw, for instance when the customization data is Nothing
                    ' and cannot be split; this catch turns that into code 101 instead of the
                    ' outer handler's 0.
                    iReturn = MISATIX_ValidateConfig(MISATIXConfig, Response)
                Catch ex As Exception
                    iReturn = 101
                    Response = String.Format("Customization - MISATIX - Failure Validating Config with message '{0}'.", ex.Message)
                    Log.GetInstance().AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                    Return iReturn
                End Try
                ' A non-DONE validation code is returned as is, with Response already set by
                ' MISATIX_ValidateConfig.
                If iReturn <> Intellisense.DONE Then
                    Return iReturn
                End If

                'Test for Bypass
                If Not String.IsNullOrEmpty(MISATIX_ByPassTag) AndAlso AllBeltadorTaglist.Tag(MISATIX_ByPassTag) IsNot Nothing AndAlso
                    RegularExpression.Parse(String.Format("EQUAL({0},LITERAL::1)", MISATIX_ByPassTag), Nothing) Then
                    ' The bypass applies only when a tag name is configured, that tag exists and
                    ' EQUAL(tag, LITERAL::1) evaluates true; the method then returns DONE without
                    ' calling the interface or changing the recipe.
                    AllBeltadorLog.AddLogItem(String.Format("Customization - MISATIX - By Passing MES Interface '{0}' = '1'", MISATIX_ByPassTag), LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                    Return iReturn
                End If

                'Get Segment Requirement from MISATIX
                'a match here means there is a segment requirment defined in the configuration for that recipe
                For Each row As DataRow In MISATIX_DefinitionDS.Tables("SegmentRequirement").Rows
                    ' Every row whose Name equals the recipe name is processed in turn, so two
                    ' rows with the same name cause two interface calls and the later row can
                    ' overwrite the earlier row's tags and recipe values. The comparison is
                    ' Object.Equals on the row value, so text must match exactly, including case.
                    If row("Name").Equals(CurrentRecipe.Name) Then
                        Dim SegmentRequirementID As Integer = 0
                        If row.Table.Columns.Contains("SegmentRequirement_ID") Then
                            ' Without this column the ID stays 0, and the parameter and
                            ' close-on-scan lookups below then select rows whose
                            ' SegmentRequirement_ID is '0'.
                            SegmentRequirementID = CInt(row("SegmentRequirement_ID"))
                        End If
                        Dim result As Object = Nothing
                        Try
                            ' Invoked by reflection with the serial and the row's ProcessSegmentID
                            ' as the two string arguments. Exceptions thrown inside the library
                            ' arrive wrapped by MethodInfo.Invoke, which is why the message
                            ' prefers the inner exception's text and stack trace.
                            result = MISATIX_ExecuteGetSegmentRequirements(Serial, row("ProcessSegmentID"))
                        Catch ex As Exception
                            iReturn = 58
                            Response = String.Format("Customization - MISATIX - Failure Getting Segment Requirements for '{0}' with message: '{1}'.", SegmentRequirementID, IIf(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message))
                            Log.GetInstance().AddLogItem(Response, LogItem.DataservEvents.CustomizationError, IIf(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message), IIf(ex.InnerException IsNot Nothing, ex.InnerException.StackTrace, ex.StackTrace))
                            Return iReturn
                        End Try
                        ' A Nothing result is reported as code 59, and the message asks for a unit
                        ' definition for the supplied serial.
                        If result Is Nothing Then
                            iReturn = 59
                            Response = String.Format("Customization - MISATIX - Failure Getting Segment Requirements from '{0}' for Serial: '{1}'. Make sure there is a Unit Definition for the Supplied Serial and System Type.", SegmentRequirementID, Serial)
                            Log.GetInstance().AddLogItem(Response, LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                            Return iReturn
                        End If

                        Dim SegmentInfo As MISATIX_SegmentRequirement = Nothing
                        ' Converts the reflected result into a dictionary keyed by parameter name
                        ' and, through the ByRef argument, a MISATIX_SegmentRequirement whose Id
                        ' is used for the response ID tag, the recipe value and the chassis key
                        ' below.
                        Dim Params As Dictionary(Of String, MISATIX_ProductionParameter) = MISATIX_ProcessSegmentRequirementResult(result, SegmentInfo)

                        'Move the Params to a TagGroup Tag
                        Dim MISATIXTaggroup As TagGroup = AllBeltadorTaglist.TagGroups("Customization_MISATIX")
                        ' The tag group is created the first time any recipe is processed and
                        ' reused for every later recipe.
                        If MISATIXTaggroup Is Nothing Then
                            MISATIXTaggroup = New TagGroup("Customization_MISATIX", "Customization_MISATIX", -1, "")
                            AllBeltadorTaglist.TagGroups.Add(MISATIXTaggroup)
                        End If
                        For Each ParamKey As String In Params.Keys
                            'Create Tag
                            Dim paramTag As Tag = AllBeltadorTaglist.Tag("Customization_MISATIX", String.Format("{0}.{1}", CurrentRecipe.Name, ParamKey))
                            If paramTag Is Nothing Then
                                paramTag = New Tag(String.Format("{0}.{1}", CurrentRecipe.Name, ParamKey), "Customization_MISATIX", "N/A", Tag.Tag_Type.Special, -1, "", Nothing)
                                MISATIXTaggroup.Tags.Add(paramTag)
                            End If
                            paramTag.Value = Params(ParamKey).Value
                        Next

                        'Create Response ID Tag
                        Dim ProductResponseTag As Tag = AllBeltadorTaglist.Tag("Customization_MISATIX", String.Format("{0}.{1}", CurrentRecipe.Name, row("SegmentResponseIDTagToCreateInConfig")))
                        If ProductResponseTag Is Nothing Then
                            ProductResponseTag = New Tag(String.Format("{0}.{1}", CurrentRecipe.Name, row("SegmentResponseIDTagToCreateInConfig")), "Customization_MISATIX", "N/A", Tag.Tag_Type.STR, -1, "", Nothing)
                            MISATIXTaggroup.Tags.Add(ProductResponseTag)
                        End If
                        ' The requirement ID is published next to the parameter tags as a string
                        ' tag named '<recipe name>.<value of
                        ' SegmentResponseIDTagToCreateInConfig>'.
                        ProductResponseTag.Value = SegmentInfo.Id

                        ' Parameter mapping runs only when the definition has a
                        ' SegmentRequirementParameter table; each selected row copies one resolved
                        ' value into the recipe field named by its DestinationTag.
                        If MISATIX_DefinitionDS.Tables.Contains("SegmentRequirementParameter") Then
                            For Each prodParam As DataRow In MISATIX_DefinitionDS.Tables("SegmentRequirementParameter").Select(String.Format("SegmentRequirement_ID='{0}'", SegmentRequirementID))
                                'Apply values to recipe
                                Dim DestTag As String = prodParam("DestinationTag")
                                Dim SourceTag As String = prodParam("SourceTag")
                                Dim SourceTagValue As Object = Nothing
                                ' A source is resolved in this order: an exact parameter name,
                                ' then text containing %% expanded by
                                ' MISATIX_ParseMetaParameterInserts and evaluated, then the text
                                ' evaluated as an expression. With parameter Mode = '2', 'Mode'
                                ' yields '2' directly, while 'EQUAL(%%THIS.Mode%%,LITERAL::1)'
                                ' becomes 'EQUAL(LITERAL::2,LITERAL::1)' before evaluation.
                                If Params.ContainsKey(SourceTag) Then
                                    SourceTagValue = Params(SourceTag).Value
                                Else
                                    If SourceTag.Contains("%%") Then
                                        'Meta Insert
                                        SourceTagValue = RegularExpression.Parse(MISATIX_ParseMetaParameterInserts(SourceTag, Params, CurrentRecipe), Nothing)
                                    Else
                                        SourceTagValue = RegularExpression.Parse(SourceTag, Nothing)
                                    End If
                                End If
                                ' A source that resolves to Nothing stops the whole method with
                                ' code 60 and clears the recipe, so no later parameter row is
                                ' applied.
                                If SourceTagValue IsNot Nothing Then
                                    Dim sVal As Object = SourceTagValue
                                    Try
                                        ' Conversion to the field's DataType happens only when the
                                        ' recipe's source table defines DestTag; otherwise the
                                        ' value is stored as resolved. sVal keeps the unconverted
                                        ' value so the error text can show it if ChangeType
                                        ' throws.
                                        If AllBeltadorTables(CurrentRecipe.SourceTable).Fields(DestTag) IsNot Nothing Then
                                            SourceTagValue = Convert.ChangeType(SourceTagValue, AllBeltadorTables(CurrentRecipe.SourceTable).Fields(DestTag).DataType)
                                        End If
                                    Catch ex As Exception
                                        'Conversion Failed
                                        iReturn = 71
                                        Response = String.Format("Customization - MISATIX - Failure Applying Segment Requirement of '{0}' to Recipe. '{1}' could not be converted to '{2}'.", SegmentRequirementID, sVal.ToString(), AllBeltadorTables(CurrentRecipe.SourceTable).Fields(DestTag).DataType.ToString())
                                        Log.GetInstance().AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                                        CurrentRecipe = Nothing
                                        Return iReturn
                                    End Try
                                    ' The value goes into RecipeFields only when that field
                                    ' exists, but it is always added to or replaced in
                                    ' RecipeTableValues, which MISATIX_ParseMetaParameterInserts
                                    ' reads for THIS.RECIPE inserts.
                                    If CurrentRecipe.RecipeFields(DestTag) IsNot Nothing Then
                                        CurrentRecipe.RecipeFields(DestTag).Value = SourceTagValue
                                    End If
                                    If CurrentRecipe.RecipeTableValues.Keys.Contains(DestTag) Then
                                        CurrentRecipe.RecipeTableValues(DestTag) = SourceTagValue
                                    Else
                                        CurrentRecipe.RecipeTableValues.Add(DestTag, SourceTagValue)
                                    End If
                                    Log.GetInstance().AddLogItem(String.Format("Customization - MISATIX - Setting field '{0}' to '{1}'.", DestTag, SourceTagValue), LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                                Else
                                    iReturn = 60
                                    Response = String.Format("Customization - MISATIX - Failure Applying Segment Requirement of '{0}' to Recipe. '{1}' returned nothing for '{2}'.", SegmentRequirementID, SourceTag, Serial)
                                    Log.GetInstance().AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                                    CurrentRecipe = Nothing
                                    Return iReturn
                                End If

                                'Check close on scan
                                Try
                                    ' This block sits inside the loop over parameter rows, so it
                                    ' runs once for each selected SegmentRequirementParameter row
                                    ' and not at all when none are selected.
                                    Log.GetInstance().AddLogItem("Customization - MISATIX - Checking if we need to Close on Scan.", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                                    If MISATIX_DefinitionDS.Tables.Contains("CloseOnScan") Then
                                        'Closes Early on Scan
                                        For Each taskClose As DataRow In MISATIX_DefinitionDS.Tables("CloseOnScan").Select(String.Format("SegmentRequirement_ID='{0}'", SegmentRequirementID))
                                            ' Rows are selected by the same SegmentRequirement_ID
                                            ' as the parameter rows, and each one is evaluated and
                                            ' closed on its own.
                                            Log.GetInstance().AddLogItem(String.Format("Customization - MISATIX - Running Close on Scan for '{0}'.", SegmentRequirementID), LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                                            Dim condition As String = CType(taskClose("Condition"), String)
                                            Dim employeeSource As String = CType(taskClose("EmployeeNumberSource"), String)

                                            ' The chassis key is the first nine characters of the
                                            ' requirement ID, so 'ABC123456XYZ' gives 'ABC123456'.
                                            ' A shorter ID throws here, which the enclosing catch
                                            ' logs before the next parameter row.
                                            Dim chassisKey As String = SegmentInfo.Id.Substring(0, 9)
                                            Dim segmentid As String = row("ProcessSegmentID")

                                            Dim conditionValue As String = ""
                                            ' The Condition column is resolved the same way as
                                            ' SourceTag above, and close-on-scan proceeds only
                                            ' when the result is the text 'True', compared without
                                            ' regard to case.
                                            If Params.ContainsKey(condition) Then
                                                conditionValue = Params(condition).Value
                                            Else
                                                If condition.Contains("%%") Then
                                                    'Meta Insert
                                                    conditionValue = RegularExpression.Parse(MISATIX_ParseMetaParameterInserts(condition, Params, CurrentRecipe), Nothing)
                                                Else
                                                    conditionValue = RegularExpression.Parse(condition, Nothing)
                                                End If
                                            End If

                                            If conditionValue.Equals("True", StringComparison.CurrentCultureIgnoreCase) Then
                                                Try
                                                    ' Entries older than 60 minutes are pruned before
                                                    ' the lookup; a failure while pruning is swallowed
                                                    ' so the close can still proceed.
                                                    Dim expiredItems = MISATIX_CloseOnScan_SerialCache.Where(Function(x) (DateTime.Now - x.Item3).TotalMinutes > 60).Select(Function(x) x).ToArray()
                                                    For Each item In expiredItems
                                                        MISATIX_CloseOnScan_SerialCache.Remove(item)
                                                    Next
                                                Catch ex As Exception

                                                End Try
                                                ' The cache key pairs the chassis key with the row's
                                                ' ProcessSegmentID, for example ('ABC123456',
                                                ' 'EVT'), stamped with the current time.
                                                Dim cacheItem As (Serial As String, SegId As String, timestamp As Date) = (chassisKey, segmentid, DateTime.Now)
                                                Dim matchingItem = MISATIX_CloseOnScan_SerialCache.Where(Function(x) x.Item1 = cacheItem.Item1 AndAlso x.Item2 = cacheItem.Item2).Select(Function(x) x).ToArray()
                                                Dim alreadySentTaskClose As Boolean = False
                                                ' alreadySentTaskClose becomes True only when no
                                                ' cache entry matches; only then is the TaskClose
                                                ' sent and the pair recorded. A second scan of the
                                                ' same chassis and segment within 60 minutes
                                                ' therefore sends nothing, and once the entry is
                                                ' pruned a scan sends again.
                                                If matchingItem.Count > 0 Then
                                                Else
                                                    alreadySentTaskClose = True
                                                End If

                                                If alreadySentTaskClose Then
                                                    ' The CloseOnScan row carries Condition rather than
                                                    ' Conditional, so MISATIX_CheckTaskClose sends
                                                    ' without its own check unless that table also has a
                                                    ' Conditional column.
                                                    Dim taskCloseResult As Integer = MISATIX_CheckTaskClose(taskClose, chassisKey, segmentid, Response)
                                                    Log.GetInstance().AddLogItem(String.Format("Customization - MISATIX - Close on Scan TaskClose Call Finished for '{0}'.", SegmentRequirementID), LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                                                    MISATIX_CloseOnScan_SerialCache.Add(cacheItem)
                                                End If
                                            End If

                                        Next taskClose
                                    End If
                                Catch ex As Exception
                                    'Don't hold up the system.  Will have to manually correct.
                                    Response = String.Format("Customization - MISATIX - Failure doing CloseOnScan Config with message '{0}'.", ex.Message)
                                    Log.GetInstance().AddLogItem(Response, LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
                                    ' The code becomes 0 but the loop continues, so later
                                    ' parameter rows are still applied and the recipe is still
                                    ' returned to the caller.
                                    iReturn = 0
                                End Try
                            Next prodParam
                        End If

                        'Always return the Requirement ID for the response.
                        If SegmentInfo IsNot Nothing Then
                            ' The requirement ID is always stored here, even when there are no
                            ' parameter rows. SendMISATIXResult finds it when the
                            ' ProductionResponse row's IdTag names this same key.
                            If CurrentRecipe.RecipeTableValues.Keys.Contains(row("SegmentResponseIDTagToCreateInConfig")) Then
                                CurrentRecipe.RecipeTableValues(row("SegmentResponseIDTagToCreateInConfig")) = SegmentInfo.Id
                            Else
                                CurrentRecipe.RecipeTableValues.Add(row("SegmentResponseIDTagToCreateInConfig"), SegmentInfo.Id)
                            End If
                        End If
                    End If
                Next row

            Else
                ' A disabled customization is not an error: the recipe is used unchanged.
                Return Intellisense.DONE
            End If
        Catch ex As Exception
            Response = String.Format("Customization - MISATIX - Failure doing GetMISATIXRecipe Config with message '{0}'.", ex.Message)
            Log.GetInstance().AddLogItem(Response, LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            ' Unexpected failures return 0 with the message in Response; CurrentRecipe keeps
            ' whatever values were already applied before the failure.
            iReturn = 0
        End Try

        Return iReturn
    End Function

    'Send MISATIX Result
    Public Function SendMISATIXResult(ByVal FinishedCircuit As Circuit, ByRef Response As String) As Integer
        ' Returns DONE when the customization is disabled, when bypassed and when all matching
        ' rows were handled; validation codes pass through, and an unexpected exception returns 0
        ' with the stack trace in Response. Production response, defect and close failures only
        ' update Response. Unlike GetMISATIXRecipe, a throw from validation goes to the outer
        ' catch here.
        Dim iReturn As Integer = Intellisense.DONE
        Try
            If CustomizationHandler.GetInstance.IsEnabled("MISATIX - UseMISATIXInterfaceDLL") Then
                Dim MISATIXConfig_FileLoaded As Boolean = False
                Dim MISATIXConfig As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("MISATIX - UseMISATIXInterfaceDLL")
                iReturn = MISATIX_ValidateConfig(MISATIXConfig, Response)
                If iReturn <> Intellisense.DONE Then
                    Return iReturn
                End If

                'Test for Bypass
                If Not String.IsNullOrEmpty(MISATIX_ByPassTag) AndAlso AllBeltadorTaglist.Tag(MISATIX_ByPassTag) IsNot Nothing AndAlso
                    RegularExpression.Parse(String.Format("EQUAL({0},LITERAL::1)", MISATIX_ByPassTag), Nothing) Then
                    AllBeltadorLog.AddLogItem(String.Format("Customization - MISATIX - By Passing MES Interface '{0}' = '1'", MISATIX_ByPassTag), LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                    Return iReturn
                End If

                ' Rows are matched by the finished circuit's Name; every matching row sends its
                ' own production response and runs its own defect and close rows.
                For Each row As DataRow In MISATIX_DefinitionDS.Tables("ProductionResponse").Rows
                    If row("Name").Equals(FinishedCircuit.Name) Then
                        'Gather Production Response
                        Dim SendProductionResponse As Boolean = True
                        Try
                            ' GenerateRecord is optional. When present and not DBNull it is
                            ' evaluated with True as Parse's second argument, and only a False
                            ' result skips the row's response, defects and closes. If the
                            ' evaluation throws, the failure is logged and the row is still sent.
                            If row.Table.Columns.Contains("GenerateRecord") AndAlso Not IsDBNull(row("GenerateRecord")) AndAlso RegularExpression.Parse(row("GenerateRecord"), True) = False Then
                                SendProductionResponse = False
                                AllBeltadorLog.AddLogItem(String.Format("Skipping generating record for '{0}' because the GenerateRecord condition returned 'False'.", row("Name")), LogItem.DataservEvents.CustomizationNotice, LogLevel.Info)
                            End If
                        Catch ex As Exception
                            AllBeltadorLog.AddLogItem(String.Format("Something went wrong checking if we should generate a record for {0}.", row("Name")), LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                        End Try

                        If Not SendProductionResponse Then
                            Continue For
                        End If

                        ' This ID links the row to its SegmentResponse, TaskDefect and TaskClose
                        ' rows in the definition DataSet.
                        Dim ProductionResponseID As Integer = row("ProductionResponse_Id")

                        Dim SendProdResponse_Result As Integer = MISATIX_SendProductionResponse(FinishedCircuit, Response, row)

                        Dim responseid As String = ""
                        Dim chassiskey As String = ""
                        Dim segmentid As String = row("ProcessSegmentID")

                        ' The chassis key comes from the recipe value stored under the row's
                        ' IdTag, cut to nine characters; MISATIX_SendProductionResponse derives
                        ' its ID the same way. Without that value the running cycle's Serial scan
                        ' item is used, or 'No ID' if that evaluation throws, and the response ID
                        ' becomes '<key>_<ProcessSegmentID>'.
                        If (FinishedCircuit.ActiveRecipe.RecipeTableValues.ContainsKey(row("IdTag"))) Then
                            responseid = CStr(FinishedCircuit.ActiveRecipe.RecipeTableValues(row("IdTag")))
                            chassiskey = responseid.Substring(0, 9)
                        Else
                            Try
                                chassiskey = RegularExpression.Parse($"TAGGROUP::SpecialStreams::TAG::RunningCycle.{FinishedCircuit.Cycle}.SCANITEM.Serial", Nothing)
                            Catch ex As Exception
                                chassiskey = "No ID"
                            End Try
                            responseid = $"{chassiskey}_{segmentid}"
                        End If

                        'Closes on Task Complete (Have to wait for all circuits to finish (assuming all circuits can finish)) 
                        Dim taskdefects As DataRow()
                        ' Defect rows for this response run before close rows, each guarded by its
                        ' own Conditional expression inside MISATIX_CheckTaskDefect and
                        ' MISATIX_CheckTaskClose. They run after the production response whatever
                        ' that send returned.
                        taskdefects = MISATIX_DefinitionDS.Tables("TaskDefect").Select(String.Format("ProductionResponse_Id='{0}'", ProductionResponseID))
                        For Each taskDefect As DataRow In taskdefects
                            Dim taskDefectResult As Integer = MISATIX_CheckTaskDefect(taskDefect, chassiskey, segmentid, Response)
                        Next taskDefect

                        Dim taskCloses As DataRow()
                        taskCloses = MISATIX_DefinitionDS.Tables("TaskClose").Select(String.Format("ProductionResponse_Id='{0}'", ProductionResponseID))
                        For Each taskClose As DataRow In taskCloses
                            Dim taskCloseResult As Integer = MISATIX_CheckTaskClose(taskClose, chassiskey, segmentid, Response)
                        Next taskClose

                    End If
                Next row


            Else
                Return Intellisense.DONE
            End If
        Catch ex As Exception
            iReturn = 0
            Response = $"MISATIX SendFinal Failed: {ex.Message} at {ex.StackTrace}."
            Log.GetInstance().AddLogItem(Response, LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

        Return iReturn
    End Function
    ''' <summary>
    ''' Builds the production response for one definition row, writes it to the XML cache and sends
    ''' it. Codes 62, 66 and 67 report a definition with the wrong number of process segment,
    ''' equipment actual or production data rows and return before the cache file is written or
    ''' anything is sent; 61 reports an exception reaching the outer catch. Otherwise DONE is
    ''' returned once the send has been attempted.
    ''' </summary>
    Private Function MISATIX_SendProductionResponse(ByVal FinishedCircuit As Circuit, ByRef sResponse As String, drProdResponse As DataRow) As Integer
        Dim iReturn As Integer = Intellisense.DONE
        Try
            Dim MISATIXProdResponse As New MISATIX_ProductionResponse
            Dim responseid As String = ""
            If (FinishedCircuit.ActiveRecipe.RecipeTableValues.ContainsKey(drProdResponse("IdTag"))) Then
                responseid = CStr(FinishedCircuit.ActiveRecipe.RecipeTableValues(drProdResponse("IdTag")))
                ' Uses the same nine-character chassis key as SendMISATIXResult. The full recipe
                ' value names the cache file; in the fallback the name is
                ' "<ID>_<ProcessSegmentID>", for example "ABC123456_EVT.xml".
                MISATIXProdResponse.ID = responseid.Substring(0, 9)
            Else
                Try
                    MISATIXProdResponse.ID = RegularExpression.Parse($"TAGGROUP::SpecialStreams::TAG::RunningCycle.{FinishedCircuit.Cycle}.SCANITEM.Serial", Nothing)
                Catch ex As Exception
                    MISATIXProdResponse.ID = "No ID"
                End Try
                responseid = $"{MISATIXProdResponse.ID}_{drProdResponse("ProcessSegmentID")}"
            End If

            ' The definition's ProductionRequest column is kept in the field named
            ' ProductionResponse and later set on the library's ProductionRequest property.
            MISATIXProdResponse.ProductionResponse = drProdResponse("ProductionRequest")
            MISATIXProdResponse.ProductProductionRule = drProdResponse("ProductProductionRule")

            'Eval these Parameters 
            MISATIXProdResponse.StartTime = RegularExpression.Parse(drProdResponse("StartTimeTag"), Nothing)
            ' Both time expressions are evaluated now and assigned to DateTime fields; a result
            ' that cannot convert throws into the outer catch, giving code 61. Every segment
            ' response below copies these two times.
            MISATIXProdResponse.EndTime = RegularExpression.Parse(drProdResponse("EndTimeTag"), Nothing)

            'For each segment response
            Dim ProductionResponseID As Integer = drProdResponse("ProductionResponse_Id")
            Dim SegmentResponses As DataRow() = MISATIX_DefinitionDS.Tables("SegmentResponse").Select(String.Format("ProductionResponse_Id='{0}'", ProductionResponseID))

            Dim iSegResponseCount As Integer = 0
            Dim SegmentrespList As New List(Of MISATIX_SegmentResponse)

            ' The cache DataSet holds the same content in three related tables and is written to
            ' '<responseid>.xml' after all segments are built. A failure while building it only
            ' turns caching off; the response is still sent.
            Dim cacheProdResponse As Boolean = True
            Dim ProdResponseCacheDS As New DataSet("ProductionResponse_Cache")
            Dim CacheFilePath As String = ""
            Try
                CacheFilePath = IO.Path.Combine([Global].Configuration.ConfigurationDataPath, "MISATIX_OutputCache", "ProductionResponse")
                If Not IO.Directory.Exists(IO.Path.Combine([Global].Configuration.ConfigurationDataPath, "MISATIX_OutputCache")) Then
                    IO.Directory.CreateDirectory(IO.Path.Combine([Global].Configuration.ConfigurationDataPath, "MISATIX_OutputCache"))
                End If
                If Not IO.Directory.Exists(CacheFilePath) Then
                    IO.Directory.CreateDirectory(CacheFilePath)
                End If
                Dim ProdResponseTable As DataTable = ProdResponseCacheDS.Tables.Add("ProductionResponse")
                ProdResponseTable.Columns.Add("ProductionResponse_Id")
                ProdResponseTable.Columns("ProductionResponse_Id").DataType = GetType(Integer)
                ' AutoIncrement with the default seed gives the first production response row ID
                ' 0; segment response rows are numbered the same way.
                ProdResponseTable.Columns("ProductionResponse_Id").AutoIncrement = True
                ProdResponseTable.Columns.Add("ID")
                ProdResponseTable.Columns.Add("Request")
                ProdResponseTable.Columns.Add("ProductionRule")
                ProdResponseTable.Columns.Add("StartTime")
                ProdResponseTable.Columns.Add("EndTime")

                Dim SegmentResponseTable As DataTable = ProdResponseCacheDS.Tables.Add("SegmentResponse")
                SegmentResponseTable.Columns.Add("ProductionResponse_Id")
                SegmentResponseTable.Columns("ProductionResponse_Id").DataType = GetType(Integer)
                SegmentResponseTable.Columns.Add("SegmentResponse_Id")
                SegmentResponseTable.Columns("SegmentResponse_Id").DataType = GetType(Integer)
                SegmentResponseTable.Columns("SegmentResponse_Id").AutoIncrement = True
                SegmentResponseTable.Columns.Add("ID")
                SegmentResponseTable.Columns.Add("Description")
                SegmentResponseTable.Columns.Add("ActualStartTime")
                SegmentResponseTable.Columns.Add("ActualEndTime")
                SegmentResponseTable.Columns.Add("ProcessSegment")
                SegmentResponseTable.Columns.Add("EquipmentActual")

                Dim ParameterTable As DataTable = ProdResponseCacheDS.Tables.Add("SegmentParameter")
                ParameterTable.Columns.Add("SegmentResponse_Id")
                ParameterTable.Columns("SegmentResponse_Id").DataType = GetType(Integer)
                ParameterTable.Columns.Add("Name")
                ParameterTable.Columns.Add("Description")
                ParameterTable.Columns.Add("ValueSource")
                ParameterTable.Columns.Add("UnitOfMeasure")
                ' Each relation also adds a unique constraint on the parent column and a foreign
                ' key on the child column, so a child row whose parent ID is missing throws on
                ' Rows.Add; those throws land in the small cache catches and affect only caching.
                ProdResponseCacheDS.Relations.Add(New DataRelation("ParameterToSegment", SegmentResponseTable.Columns("SegmentResponse_Id"), ParameterTable.Columns("SegmentResponse_Id")))
                ProdResponseCacheDS.Relations.Add(New DataRelation("SegmentToProduction", ProdResponseTable.Columns("ProductionResponse_Id"), SegmentResponseTable.Columns("ProductionResponse_Id")))
            Catch ex As Exception
                cacheProdResponse = False
                AllBeltadorLog.AddLogItem("MISATIX - Could not Cache Output of Production Response.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try

            Dim prodResponseDr As DataRow = Nothing
            Dim ProdResponseID As String = ""
            Try
                If cacheProdResponse Then
                    prodResponseDr = ProdResponseCacheDS.Tables("ProductionResponse").NewRow()
                    prodResponseDr.SetField("ID", MISATIXProdResponse.ID)
                    prodResponseDr.SetField("Request", MISATIXProdResponse.ProductionResponse)
                    prodResponseDr.SetField("ProductionRule", MISATIXProdResponse.ProductProductionRule)
                    prodResponseDr.SetField("StartTime", MISATIXProdResponse.StartTime)
                    prodResponseDr.SetField("EndTime", MISATIXProdResponse.EndTime)

                    ProdResponseCacheDS.Tables("ProductionResponse").Rows.Add(prodResponseDr)

                    ' The generated ID is read back as text and used as the parent key for the
                    ' cached segment rows below.
                    ProdResponseID = prodResponseDr("ProductionResponse_Id")
                End If
            Catch ex As Exception
                AllBeltadorLog.AddLogItem("MISATIX - Could not Cache Segment Response.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try

            ' Each segment response row becomes one MISATIX_SegmentResponse carrying the
            ' production response's start and end times.
            For Each SegResp As DataRow In SegmentResponses
                'Gather Segment Parameters
                Dim SegmentRes As New MISATIX_SegmentResponse

                SegmentRes.Description = "" 'We don't use this in BeltaDor Interface.
                SegmentRes.ActualStartTime = MISATIXProdResponse.StartTime
                SegmentRes.ActualEndTime = MISATIXProdResponse.EndTime

                Dim SegResponseID As Integer = SegResp("SegmentResponse_Id")
                Dim procSegments As DataRow() = MISATIX_DefinitionDS.Tables("SegmentResponseProcessSegment").Select(String.Format("SegmentResponse_Id='{0}'", SegResponseID))

                ' Exactly one process segment row is required per segment response; zero or
                ' several stop the whole response with code 62.
                If procSegments.Count <> 1 Then
                    iReturn = 62
                    sResponse = String.Format("Customization - MISATIX - Failure Sending Production Response. Incorrect number of SegmentResponseProcessSegments defined for '{0}'.", FinishedCircuit.Name)
                    Log.GetInstance().AddLogItem(sResponse, LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                    Return iReturn
                End If

                ' The IdTag is appended to the response ID as written, while the process segment
                ' drops one leading underscore. With ID 'ABC123456' and IdTag '_EVT', the segment
                ' ID is 'ABC123456_EVT' and the process segment is 'EVT'.
                Dim segID As String = procSegments(0)("IdTag")
                If segID.StartsWith("_") Then
                    segID = segID.Substring(1, segID.Length - 1)
                End If

                SegmentRes.ID = $"{MISATIXProdResponse.ID}{procSegments(0)("IdTag")}"
                SegmentRes.ProcessSegment = $"{segID}"

                Dim EquipmentActuals As DataRow() = MISATIX_DefinitionDS.Tables("SegmentResponseEquipmentActual").Select(String.Format("SegmentResponse_Id='{0}'", SegResponseID))
                ' Exactly one equipment actual row is required per segment response, otherwise the
                ' whole response stops with code 66.
                If EquipmentActuals.Count <> 1 Then
                    iReturn = 66
                    sResponse = String.Format("Customization - MISATIX - Failure Sending Production Response. Incorrect number of SegmentResponseEquipmentActual defined for '{0}'.", FinishedCircuit.Name)
                    Log.GetInstance().AddLogItem(sResponse, LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                    Return iReturn
                End If
                ' The library type is looked up by full name for each segment; a Nothing type
                ' makes CreateInstance throw, which the outer catch reports as code 61.
                Dim tEquipmentActual As Type = MISATIXInterfaceS95EntitiesDLL.GetType($"{MISATIXNameSpace_S95}.EquipmentActual")
                ' The library EquipmentActual is built through a constructor taking five strings
                ' in this order: class name, equipment, description, quantity and quantity unit.
                Dim EquipActualValues(5) As String
                EquipActualValues(0) = EquipmentActuals(0)("ClassName").ToString()
                EquipActualValues(1) = EquipmentActuals(0)("Equipment").ToString()
                EquipActualValues(2) = EquipmentActuals(0)("Description").ToString()
                ' The quantity expression is evaluated with '-1' as Parse's second argument; a Tag
                ' result contributes its value rather than the Tag itself.
                Dim qVal As Object = RegularExpression.Parse(EquipmentActuals(0)("QuantitySource"), "-1")
                If TypeOf qVal Is Tag Then
                    EquipActualValues(3) = CType(qVal, Tag).Value.ToString()
                Else
                    EquipActualValues(3) = qVal.ToString()
                End If
                EquipActualValues(4) = EquipmentActuals(0)("QuantityUnitOfMeasure").ToString()

                SegmentRes.EquipmentActual = Activator.CreateInstance(tEquipmentActual, New String() {EquipActualValues(0), EquipActualValues(1), EquipActualValues(2), EquipActualValues(3), EquipActualValues(4)})

                Dim productionDatas As DataRow() = MISATIX_DefinitionDS.Tables("SegmentResponseProductionData").Select(String.Format("SegmentResponse_Id='{0}'", SegResponseID))
                ' At least one production data row is required per segment response, otherwise the
                ' whole response stops with code 67.
                If productionDatas.Count <= 0 Then
                    iReturn = 67
                    sResponse = String.Format("Customization - MISATIX - Failure Sending Production Response. Incorrect number of SegmentResponseProductionData defined for '{0}'.", FinishedCircuit.Name)
                    Log.GetInstance().AddLogItem(sResponse, LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                    Return iReturn
                End If

                Dim segResponseDr As DataRow = Nothing
                Dim SegResponseID_Cached As String = ""
                Try
                    If cacheProdResponse Then
                        segResponseDr = ProdResponseCacheDS.Tables("SegmentResponse").NewRow()
                        segResponseDr.SetField("ProductionResponse_Id", ProdResponseID)
                        segResponseDr.SetField("ID", SegmentRes.ID)
                        segResponseDr.SetField("Description", SegmentRes.Description)
                        segResponseDr.SetField("ActualStartTime", SegmentRes.ActualStartTime)
                        segResponseDr.SetField("ActualEndTime", SegmentRes.ActualEndTime)
                        segResponseDr.SetField("ProcessSegment", SegmentRes.ProcessSegment.ToString())
                        segResponseDr.SetField("EquipmentActual", SegmentRes.EquipmentActual.ToString())

                        ProdResponseCacheDS.Tables("SegmentResponse").Rows.Add(segResponseDr)

                        ' The generated segment ID links the parameter rows cached below to this
                        ' segment row.
                        SegResponseID_Cached = segResponseDr("SegmentResponse_Id")

                    End If
                Catch ex As Exception
                    AllBeltadorLog.AddLogItem("MISATIX - Could not Cache Segment Response.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
                End Try

                Dim ProdParamList As New List(Of MISATIX_ProductionParameter)
                ' A parameter that fails to resolve is logged under its name, or 'unknown' if
                ' reading the name failed, and left out; the other parameters and the send
                ' continue.
                For Each prodData As DataRow In productionDatas
                    Dim sParamName As String = "unknown"
                    Try
                        sParamName = prodData("Name")
                        Dim sParamdesc As String = prodData("description")

                        Dim paramvalue As String = ""
                        ' ValueSource is evaluated with '-1' as Parse's second argument; a Tag
                        ' contributes its value, and a Nothing result is also sent as '-1'.
                        Dim qValVal As Object = RegularExpression.Parse(prodData("ValueSource"), "-1")
                        If TypeOf qValVal Is Tag Then
                            paramvalue = CType(qValVal, Tag).Value.ToString()
                        Else
                            If qValVal Is Nothing Then
                                paramvalue = "-1"
                            Else
                                paramvalue = qValVal.ToString()
                            End If
                        End If

                        Dim paramuom As String = prodData("UnitOfMeasure")
                        Dim producitonparam As New MISATIX_ProductionParameter(sParamName, sParamdesc, paramvalue, paramuom)
                        ProdParamList.Add(producitonparam)

                        Dim paramDr As DataRow = Nothing
                        Try
                            If cacheProdResponse Then
                                paramDr = ProdResponseCacheDS.Tables("SegmentParameter").NewRow()
                                paramDr.SetField("SegmentResponse_Id", SegResponseID_Cached)
                                paramDr.SetField("Name", sParamName)
                                paramDr.SetField("Description", sParamdesc)
                                paramDr.SetField("ValueSource", paramvalue)
                                paramDr.SetField("UnitOfMeasure", paramuom)

                                ProdResponseCacheDS.Tables("SegmentParameter").Rows.Add(paramDr)
                            End If
                        Catch ex As Exception
                            AllBeltadorLog.AddLogItem("MISATIX - Could not Cache Segment Parameter.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
                        End Try
                    Catch ex As Exception
                        AllBeltadorLog.AddLogItem($"MISATIX - Issue Processing Parameter '{sParamName}'.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
                    End Try
                Next

                SegmentRes.ProductionData = ProdParamList.ToArray()

                SegmentrespList.Add(SegmentRes)

            Next SegResp

            MISATIXProdResponse.segmentResponses = SegmentrespList.ToArray()

            If cacheProdResponse Then
                Try
                    ' The cache file is named after the recipe value under IdTag, or
                    ' '<ID>_<ProcessSegmentID>' in the fallback, and replaces an existing file of
                    ' that name. It is written before the send, so it exists even when the send
                    ' fails; write errors are swallowed.
                    ProdResponseCacheDS.WriteXml(IO.Path.Combine(CacheFilePath, $"{responseid}.xml"))
                Catch ex As Exception

                End Try
            End If

            ' The send's own code is not passed on; MISATIX_ExecuteSendProductionResult logs its
            ' failures itself.
            Dim sendResult As Integer = MISATIX_ExecuteSendProductionResult(MISATIXProdResponse)

        Catch ex As Exception
            iReturn = 61
            Dim fcName As String = "Not defined"
            If FinishedCircuit IsNot Nothing Then
                fcName = FinishedCircuit.Name
            End If
            sResponse = String.Format("Customization - MISATIX - Failure Sending Production Response. From Circuit '{0}'.", fcName)
            Log.GetInstance().AddLogItem(sResponse, LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            Return iReturn
        End Try
        Return iReturn
    End Function

    ''' <summary>
    ''' Interactive check: validates the configuration, requests segment requirements for the given
    ''' serial and the 'EVT' segment, then sends a result for the first circuit of the first loaded
    ''' cycle, showing the message text in a message box. Returns DONE on success, otherwise the
    ''' failing code, or 0 after an exception.
    ''' </summary>
    Public Function TestMISATIX(Optional Serial As String = "123456") As Integer
        Dim sMessage As String = ""
        Dim iReturn As Integer = Intellisense.DONE
        Try
            If CustomizationHandler.GetInstance.IsEnabled("MISATIX - UseMISATIXInterfaceDLL") Then
                Dim MISATIXConfig As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("MISATIX - UseMISATIXInterfaceDLL")
                ' The validation code is examined only after the segment requirement call and its
                ' processing below.
                iReturn = MISATIX_ValidateConfig(MISATIXConfig, sMessage)

                'Test for Bypass
                If Not String.IsNullOrEmpty(MISATIX_ByPassTag) AndAlso AllBeltadorTaglist.Tag(MISATIX_ByPassTag) IsNot Nothing AndAlso
                    RegularExpression.Parse(String.Format("EQUAL({0},LITERAL::1)", MISATIX_ByPassTag), Nothing) Then
                    AllBeltadorLog.AddLogItem(String.Format("Customization - MISATIX - By Passing MES Interface '{0}' = '1'", MISATIX_ByPassTag), LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                    Return iReturn
                End If

                ' The requirement result is only converted, not applied to any recipe or tag.
                Dim tSR As Object = MISATIX_ExecuteGetSegmentRequirements(Serial, "EVT")
                Dim SegmentInfo As MISATIX_SegmentRequirement = Nothing
                Dim prodParameters As Dictionary(Of String, MISATIX_ProductionParameter) = MISATIX_ProcessSegmentRequirementResult(tSR, SegmentInfo)

                If Not iReturn = Intellisense.DONE Then
                    System.Windows.Forms.MessageBox.Show(sMessage)
                    Return iReturn
                End If

                'NOTE - THIS IS TESTING ONLY
                Try
                    ' SendMISATIXResult runs its own validation and bypass check again, and sends
                    ' nothing unless a ProductionResponse definition row carries that circuit's
                    ' name.
                    iReturn = SendMISATIXResult(AllBeltadorCycles(0).Circuits(0), sMessage)
                Catch ex As Exception
                    AllBeltadorLog.AddLogItem("Failure in MISATIX Test.", LogItem.DataservEvents.CustomizationError, $"Message: {ex.Message}{vbCrLf}Inner: {IIf(ex.InnerException IsNot Nothing, ex.InnerException.Message, "N/A")}", $"Stack: {ex.Message}{vbCrLf}{vbCrLf}Inner: {IIf(ex.InnerException IsNot Nothing, ex.InnerException.Message, "N/A")}", LogLevel.Info)
                End Try

                If Not iReturn = Intellisense.DONE Then
                    System.Windows.Forms.MessageBox.Show(sMessage)
                    Return iReturn
                End If

            Else
                ' When the customization is disabled the box shows the message as initialized and
                ' DONE is returned.
                System.Windows.Forms.MessageBox.Show(sMessage)
                Return iReturn
            End If
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Failure in MISATIX Test.", LogItem.DataservEvents.CustomizationError, $"Message: {ex.Message}{vbCrLf}Inner: {IIf(ex.InnerException IsNot Nothing, ex.InnerException.Message, "N/A")}", $"Stack: {ex.Message}{vbCrLf}{vbCrLf}Inner: {IIf(ex.InnerException IsNot Nothing, ex.InnerException.Message, "N/A")}", LogLevel.Info)
            iReturn = 0
        End Try

        ' Reached on success or after the outer catch; the box shows the last message set, which
        ' may come from validation or from SendMISATIXResult.
        System.Windows.Forms.MessageBox.Show(sMessage)
        Return iReturn

    End Function

#Region "Interface Utils"
    ''' <summary>
    ''' The customization data is split on '|' into the folder holding the two interface assemblies,
    ''' the definition XML path and an optional bypass tag name, for example
    ''' 'libs|defs.xml|BypassTag'. Codes: 100 for fewer than two fields, 55 or 54 for a missing or
    ''' unreadable XML, 51 or 50 for the interface assembly, 53 or 52 for the entities assembly,
    ''' DONE otherwise. Each successful call resolves the methods again and creates a new interface
    ''' instance; only the DataSet is kept between calls.
    ''' </summary>
    Private Function MISATIX_ValidateConfig(customItem As CustomizationItem, ByRef Response As String) As Integer
        Dim iReturn As Integer = Intellisense.DONE

        ' StringSplitOptions.None keeps empty fields, so field positions stay fixed even when one
        ' is left blank.
        Dim config As String() = customItem.CustomData.Split({"|"c}, StringSplitOptions.None)

        If Not config.Length >= 2 Then
            iReturn = 100
            Response = "Customization Data for 'MISATIX - UseMISATIXInterfaceDLL' is Malformed."
            Log.GetInstance().AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
            Return iReturn
        End If

        Dim DLLPath As String = config(0)

        Dim DefinitionXMLPath As String = config(1)
        If Not config.Length < 3 Then
            MISATIX_ByPassTag = config(2)
        End If
        ' The file is checked on every call, even when the DataSet is already cached.
        If Not IO.File.Exists(DefinitionXMLPath) Then
            iReturn = 55
            Response = String.Format("Customization - MISATIX - Interface Definition XML Could Not be Loaded. '{0}' does not exist.", DefinitionXMLPath)
            Log.GetInstance().AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
            Return iReturn
        Else
            Try
                ' The DataSet is assigned before ReadXml. A read that throws clears it again,
                ' so the next call reads the file again.
                If MISATIX_DefinitionDS Is Nothing Then
                    MISATIX_DefinitionDS = New DataSet
                    MISATIX_DefinitionDS.ReadXml(DefinitionXMLPath)
                Else
                    'Cached, don't need to reload.
                End If
            Catch ex As Exception
                MISATIX_DefinitionDS = Nothing
                iReturn = 54
                Response = String.Format("Customization - MISATIX - Interface Definition XML Could Not be Loaded. '{0}' with message '{1}'.", DefinitionXMLPath, ex.Message)
                Log.GetInstance().AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                Return iReturn
            End Try
        End If

        ' The assembly file names are fixed; only their folder comes from the configuration.
        ' Assembly.LoadFrom returns the already loaded assembly when the same path is loaded
        ' again, so repeated validations reuse it.
        Dim MISATIXInterfaceDLLPath As String = IO.Path.Combine(DLLPath, "ITD.Manufacturing.MESProcessApp.Interface.dll")
        Dim MISATIXInterfaceS95EntitiesDLLPath As String = IO.Path.Combine(DLLPath, "ITD.Manufacturing.MESProcessApp.S95Entities.dll")
        If IO.File.Exists(MISATIXInterfaceDLLPath) Then
            Try
                MISATIXInterfaceDLL = Reflection.Assembly.LoadFrom(MISATIXInterfaceDLLPath)
            Catch ex As Exception
                iReturn = 50
                Response = String.Format("Customization - MISATIX - Interface DLL Could Not Load. {0}", ex.Message)
                Log.GetInstance().AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                Return iReturn
            End Try
        Else
            iReturn = 51
            Response = String.Format("Customization - MISATIX - Interface DLL Could Not Load. '{0}' does not exist.", MISATIXInterfaceDLLPath)
            Log.GetInstance().AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
            Return iReturn
        End If
        ' The entities assembly must load before the methods are resolved, because
        ' ProcessProductionResponse is looked up by its ProductionResponse parameter type from
        ' that assembly.
        If IO.File.Exists(MISATIXInterfaceS95EntitiesDLLPath) Then
            Try
                MISATIXInterfaceS95EntitiesDLL = Reflection.Assembly.LoadFrom(MISATIXInterfaceS95EntitiesDLLPath)
            Catch ex As Exception
                iReturn = 52
                Response = String.Format("Customization - MISATIX - Interface DLL Could Not Load. {0}", ex.Message)
                Log.GetInstance().AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
                Return iReturn
            End Try
        Else
            iReturn = 53
            Response = String.Format("Customization - MISATIX - Interface DLL Could Not Load. '{0}' does not exist.", MISATIXInterfaceS95EntitiesDLLPath)
            Log.GetInstance().AddLogItem(Response, LogItem.DataservEvents.RecipeConfigurationInvalid, LogLevel.Info)
            Return iReturn
        End If

        'Instance Interface
        MISATIXInterfaceInstance_Type = MISATIXInterfaceDLL.GetType($"{MISATIXNameSpace_Interface}.MESProcessInterface")
        MISATIXInterface_GetSegmentRequirements = MISATIXInterfaceInstance_Type.GetMethod("GetSegmentRequirement", {GetType(String), GetType(String)})

        ' Only this method is tested for Nothing before use, in
        ' MISATIX_ExecuteSendProductionResult, which reports code 73 instead of throwing.
        MISATIXInterface_ProcessProductionResponse = MISATIXInterfaceInstance_Type.GetMethod("ProcessProductionResponse", {MISATIXInterfaceS95EntitiesDLL.GetType($"{MISATIXNameSpace_S95}.ProductionResponse")})

        ' Parameter order is chassis, badge number, segment for TaskClose, and chassis, badge
        ' number, defect text, segment for TaskDefect. The argument arrays in
        ' MISATIX_ExecuteTaskClose and MISATIX_ExecuteTaskDefect follow these orders.
        MISATIXInterface_TaskClose = MISATIXInterfaceInstance_Type.GetMethod("TaskClose", {GetType(String), GetType(Integer), GetType(String)})
        MISATIXInterface_TaskDefect = MISATIXInterfaceInstance_Type.GetMethod("TaskDefect", {GetType(String), GetType(Integer), GetType(String), GetType(String)})

        MISATIXInterface_GetSegmentRequirements = MISATIXInterfaceInstance_Type.GetMethod("GetSegmentRequirement", {GetType(String), GetType(String)})
        MISATIXInterface_GetSegmentRequirements = MISATIXInterfaceInstance_Type.GetMethod("GetSegmentRequirement", {GetType(String), GetType(String)})

        ' Needs a public parameterless constructor on MESProcessInterface; a failure here throws
        ' out of this method, which GetMISATIXRecipe reports as 101 and SendMISATIXResult as 0.
        MISATIXInterfaceInstance_Handle = Activator.CreateInstance(MISATIXInterfaceInstance_Type)

        Return iReturn
    End Function

    ''' <summary>
    '''    Executes the Call to Get SegmentRequirement
    ''' </summary>
    ''' <param name="ChassisID"></param>
    ''' <param name="ProcessSegmentID"></param>
    ''' <returns></returns>
    Private Function MISATIX_ExecuteGetSegmentRequirements(ChassisID As String, ProcessSegmentID As String) As Object

        ' Argument order is chassis ID then process segment ID, matching the two-string
        ' GetSegmentRequirement signature; the library's result is returned unchanged as Object.
        Dim x_Args(1) As Object
        x_Args(0) = ChassisID
        x_Args(1) = ProcessSegmentID

        Return MISATIXInterface_GetSegmentRequirements.Invoke(MISATIXInterfaceInstance_Handle, x_Args)

    End Function

    ''' <summary>
    ''' Reads the library result purely through reflection: the ProductionParameters array with each
    ''' element's Name, Description, Value and ValueUnitOfMeasure, then ID, Segment, Description,
    ''' EarliestStartTime, LatestEndTime, Duration and DurationUnitOfMeasure for SegmentInfo. A
    ''' Nothing result or parameter array throws to the caller.
    ''' </summary>
    Private Function MISATIX_ProcessSegmentRequirementResult(SegmentRequirement As Object, ByRef SegmentInfo As MISATIX_SegmentRequirement) As Dictionary(Of String, MISATIX_ProductionParameter)
        Dim Params As New Dictionary(Of String, MISATIX_ProductionParameter)
        'By Definition requires an Array()
        Dim pValues As Array = SegmentRequirement.GetType().GetProperty("ProductionParameters").GetValue(SegmentRequirement)
        For iVal As Integer = 0 To pValues.Length - 1
            Dim prodParam As Object = pValues.GetValue(iVal)
            Dim producitonparam As New MISATIX_ProductionParameter(prodParam.GetType().GetProperty("Name").GetValue(prodParam),
                                                                  prodParam.GetType().GetProperty("Description").GetValue(prodParam),
                                                                  prodParam.GetType().GetProperty("Value").GetValue(prodParam),
                                                                  prodParam.GetType().GetProperty("ValueUnitOfMeasure").GetValue(prodParam))
            ' For a repeated parameter name the later Value wins while the first entry's
            ' description and unit are kept; SegmentInfo receives the merged list.
            If Params.ContainsKey(producitonparam.Name) Then
                Params(producitonparam.Name).Value = producitonparam.Value
            Else
                Params.Add(producitonparam.Name, producitonparam)
            End If
        Next

        SegmentInfo = New MISATIX_SegmentRequirement(SegmentRequirement.GetType().GetProperty("ID").GetValue(SegmentRequirement),
                                                          SegmentRequirement.GetType().GetProperty("Segment").GetValue(SegmentRequirement),
                                                          SegmentRequirement.GetType().GetProperty("Description").GetValue(SegmentRequirement),
                                                          SegmentRequirement.GetType().GetProperty("EarliestStartTime").GetValue(SegmentRequirement),
                                                          SegmentRequirement.GetType().GetProperty("LatestEndTime").GetValue(SegmentRequirement),
                                                          SegmentRequirement.GetType().GetProperty("Duration").GetValue(SegmentRequirement),
                                                          SegmentRequirement.GetType().GetProperty("DurationUnitOfMeasure").GetValue(SegmentRequirement),
                                                          Params.Values.ToArray)
        Return Params
    End Function

    Private Function MISATIX_ParseMetaParameterInserts(sBaseText As String, parameters As Dictionary(Of String, MISATIX_ProductionParameter), currentRecipe As Recipe) As String
        'Expects %% and %% Delimeters
        Dim outputText As New Text.StringBuilder("")
        Dim SearchIndex As Integer = 1

        While sBaseText.Length <> 0
            Dim StartIdx As Integer = sBaseText.IndexOf("%%")
            If StartIdx = -1 Then
                'We are Done
                outputText.Append(sBaseText)
                sBaseText = ""
            Else
                ' Mid is one-based while IndexOf is zero-based. Tracing
                ' 'EQUAL(%%THIS.Mode%%,LITERAL::1)': StartIdx is 6, so Mid(...,1,6) appends
                ' 'EQUAL(' and the text after the opening %% starts at position 9, giving
                ' 'THIS.Mode%%,LITERAL::1)'.
                outputText.Append(Mid(sBaseText, SearchIndex, (StartIdx - SearchIndex + 1)))
                sBaseText = Mid(sBaseText, StartIdx + 3, sBaseText.Length - StartIdx - 2)
                ' EndIdx is 9 in that trace, so ParseText is 'THIS.Mode' and the remainder after
                ' the closing %% is ',LITERAL::1)'. An opening %% without a closing one gives
                ' EndIdx -1, and Mid throws on the negative length.
                Dim EndIdx As Integer = sBaseText.IndexOf("%%")
                Dim ParseText As String = Mid(sBaseText, 1, EndIdx)
                sBaseText = Mid(sBaseText, EndIdx + 3, sBaseText.Length - EndIdx - 2)
                Dim ReplaceText As String = ""
                ' With Mode = '2' this insert becomes 'LITERAL::2', and the finished text is
                ' 'EQUAL(LITERAL::2,LITERAL::1)'.
                Dim TagSplit() As String = Split(ParseText, ".")

                Select Case TagSplit(0).ToUpper
                    Case "THIS"
                        Select Case TagSplit(1).ToUpper
                            Case "GUID"
                            Case "RECIPE"
                                If currentRecipe.RecipeTableValues.ContainsKey(TagSplit(2)) Then
                                    ReplaceText = "LITERAL::" & currentRecipe.RecipeTableValues(TagSplit(2)).ToString()
                                End If
                            Case Else
                                If parameters.ContainsKey(TagSplit(1)) AndAlso parameters(TagSplit(1)) IsNot Nothing Then
                                    ReplaceText = "LITERAL::" & parameters(TagSplit(1)).Value
                                Else
                                    Throw New InvalidOperationException($"The PARSE PHRASE '{ParseText}' could not be evaluated.")
                                End If
                        End Select
                    Case Else
                        Throw New NotImplementedException("Only the 'THIS' insert keyword is currently supported.")
                End Select

                outputText.Append(ReplaceText)
            End If
        End While


        Return outputText.ToString

    End Function

#End Region

#Region "Task Close"
    ''' <summary>
    ''' Decides whether to close, resolves the operator number and segment, caches the request as
    ''' XML and calls TaskClose. Returns DONE when nothing needs sending or the call succeeds, 65
    ''' when MISATIX_ExecuteTaskClose reports failure and 66 on an exception.
    ''' </summary>
    Private Function MISATIX_CheckTaskClose(drTaskClose As DataRow, ChassisKey As String, SegmentID As String, ByRef sResponse As String) As Integer
        Dim iReturn As Integer = Intellisense.DONE
        Try
            Dim SendTaskClose As String = "False"
            ' A Conditional column is evaluated with 'False' as Parse's second argument; a row
            ' from the CloseOnScan table without one closes unconditionally, because
            ' GetMISATIXRecipe already checked its Condition; any other row is logged as
            ' misconfigured and nothing is sent.
            If drTaskClose.Table.Columns.Contains("Conditional") Then
                SendTaskClose = RegularExpression.Parse(drTaskClose("Conditional"), "False")
            ElseIf drTaskClose.Table.TableName.Equals("CloseOnScan") Then
                SendTaskClose = "True"
            Else
                AllBeltadorLog.AddLogItem("MISATIX - TaskClose misconfigured, no Conditional and not EarlyClose", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
            End If
            If SendTaskClose.Equals("True", StringComparison.CurrentCultureIgnoreCase) Then

                Dim employeeNo As String = ""
                ' The employee expression is evaluated with '0' as Parse's second argument; a Tag
                ' contributes its value. MISATIX_ExecuteTaskClose later turns non-numeric text
                ' into badge 0.
                Dim empVal As Object = RegularExpression.Parse(drTaskClose("EmployeeNumberSource"), "0")
                If TypeOf empVal Is Tag Then
                    employeeNo = CType(empVal, Tag).Value.ToString()
                Else
                    employeeNo = empVal.ToString()
                End If
                Dim empSegmentID As String = ""
                ' A non-empty ProcessSegment column on the row overrides the segment passed by the
                ' caller.
                If drTaskClose.Table.Columns.Contains("ProcessSegment") AndAlso Not IsDBNull(drTaskClose("ProcessSegment")) Then
                    empSegmentID = drTaskClose("ProcessSegment")
                End If
                If String.IsNullOrEmpty(empSegmentID) Then
                    empSegmentID = SegmentID
                End If

                'Commit is Closed Status
                Dim cacheTaskClose As Boolean = True
                Dim TaskCloseCacheDS As New DataSet("TaskClose_Cache")
                Dim CacheFilePath As String = ""
                Try
                    CacheFilePath = IO.Path.Combine([Global].Configuration.ConfigurationDataPath, "MISATIX_OutputCache", "TaskClose")
                    If Not IO.Directory.Exists(IO.Path.Combine([Global].Configuration.ConfigurationDataPath, "MISATIX_OutputCache")) Then
                        IO.Directory.CreateDirectory(IO.Path.Combine([Global].Configuration.ConfigurationDataPath, "MISATIX_OutputCache"))
                    End If
                    If Not IO.Directory.Exists(CacheFilePath) Then
                        IO.Directory.CreateDirectory(CacheFilePath)
                    End If
                    Dim TaskCloseTable As DataTable = TaskCloseCacheDS.Tables.Add("TaskClose")
                    TaskCloseTable.Columns.Add("ChassisKey")
                    TaskCloseTable.Columns.Add("OPID")
                    TaskCloseTable.Columns.Add("SegmentID")

                    Dim newTaskClose As DataRow = TaskCloseTable.NewRow()
                    newTaskClose.SetField("ChassisKey", ChassisKey)
                    newTaskClose.SetField("OPID", employeeNo)
                    newTaskClose.SetField("SegmentID", empSegmentID)
                    TaskCloseTable.Rows.Add(newTaskClose)

                    ' The file is named after the chassis key alone, so a later close for the same
                    ' chassis replaces it. A caching failure is logged and the close is still
                    ' sent.
                    TaskCloseCacheDS.WriteXml(IO.Path.Combine(CacheFilePath, $"{ChassisKey}.xml"))
                Catch ex As Exception
                    cacheTaskClose = False
                    AllBeltadorLog.AddLogItem("MISATIX - Could not Cache Output of Task Close Response.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
                End Try

                Dim taskCloseResult As Integer = MISATIX_ExecuteTaskClose(ChassisKey, employeeNo, empSegmentID)

                If taskCloseResult <> Intellisense.DONE Then
                    iReturn = 65
                    sResponse = String.Format("Customization - MISATIX - Task Close for '{0}' Failed.", ChassisKey)
                    Log.GetInstance().AddLogItem(sResponse, LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                    Return iReturn
                End If

            End If
        Catch ex As Exception
            iReturn = 66
            sResponse = String.Format("Customization - MISATIX - Task Close for '{0}' threw an Execption: {1}", ChassisKey, ex.Message)
            Log.GetInstance().AddLogItem(sResponse, LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            Return iReturn
        End Try
        Return iReturn
    End Function

    ''' <summary>
    ''' Returns 68 when the reflected TaskClose call throws, including when the method was not
    ''' resolved; otherwise DONE, with the library's result only logged.
    ''' </summary>
    Private Function MISATIX_ExecuteTaskClose(ChassisID As String, OperatorBadgeNo As String, ProcessSegmentID As String) As Integer
        Dim iReturn As Integer = Intellisense.DONE
        Try

            Dim badgeNo As Integer = 0
            ' TryParse already leaves 0 on failure; the badge number is sent as Integer to match
            ' the resolved signature.
            If Not Integer.TryParse(OperatorBadgeNo, badgeNo) Then badgeNo = 0

            Dim x_Args(2) As Object
            x_Args(0) = ChassisID
            x_Args(1) = badgeNo
            x_Args(2) = ProcessSegmentID
            Dim tSR As Object = MISATIXInterface_TaskClose.Invoke(MISATIXInterfaceInstance_Handle, x_Args)

            Try
                AllBeltadorLog.AddLogItem($"MISATIX - Result of Task Close Was '{tSR}'", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
            Catch ex As Exception
                AllBeltadorLog.AddLogItem($"Customization MISATIX - Task Close - Result malformed.", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
            End Try

        Catch ex As Exception
            iReturn = 68
            Log.GetInstance().AddLogItem("MISATIX - Could not Execute Send Task Close", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            Return iReturn
        End Try
        Return iReturn
    End Function

#End Region

#Region "Task Defect"
    ''' <summary>
    ''' Same rules as MISATIX_CheckTaskClose, except the row's table must have a Conditional column
    ''' and the defect text comes from DefectValue, defaulting to "Unknown".
    ''' </summary>
    Private Function MISATIX_CheckTaskDefect(drTaskDefect As DataRow, ChassisKey As String, SegmentID As String, ByRef sResponse As String) As Integer
        Dim iReturn As Integer = Intellisense.DONE
        Try
            Dim SendTaskDefect As String = RegularExpression.Parse(drTaskDefect("Conditional"), "False")
            If SendTaskDefect.Equals("True", StringComparison.CurrentCultureIgnoreCase) Then
                Dim employeeNo As String = ""
                Dim empVal As Object = RegularExpression.Parse(drTaskDefect("EmployeeNumberSource"), "0")
                If TypeOf empVal Is Tag Then
                    employeeNo = CType(empVal, Tag).Value.ToString()
                Else
                    employeeNo = empVal.ToString()
                End If

                ' The defect text is evaluated like the employee number, with 'Unknown' as Parse's
                ' second argument; a Tag contributes its value.
                Dim locVal As Object = RegularExpression.Parse(drTaskDefect("DefectValue"), "Unknown")
                Dim locText As String = ""
                If TypeOf locVal Is Tag Then
                    locText = CType(locVal, Tag).Value.ToString()
                Else
                    locText = locVal.ToString()
                End If

                Dim empSegmentID As String = ""
                If drTaskDefect.Table.Columns.Contains("ProcessSegment") AndAlso Not IsDBNull(drTaskDefect("ProcessSegment")) Then
                    empSegmentID = drTaskDefect("ProcessSegment")
                End If
                If String.IsNullOrEmpty(empSegmentID) Then
                    empSegmentID = SegmentID
                End If

                'Commit is Closed Status
                Dim cacheTaskDefect As Boolean = True
                Dim TaskDefectCacheDS As New DataSet("TaskDefect_Cache")
                Dim CacheFilePath As String = ""
                Try
                    CacheFilePath = IO.Path.Combine([Global].Configuration.ConfigurationDataPath, "MISATIX_OutputCache", "TaskDefect")
                    If Not IO.Directory.Exists(IO.Path.Combine([Global].Configuration.ConfigurationDataPath, "MISATIX_OutputCache")) Then
                        IO.Directory.CreateDirectory(IO.Path.Combine([Global].Configuration.ConfigurationDataPath, "MISATIX_OutputCache"))
                    End If
                    If Not IO.Directory.Exists(CacheFilePath) Then
                        IO.Directory.CreateDirectory(CacheFilePath)
                    End If
                    Dim TaskDefectTable As DataTable = TaskDefectCacheDS.Tables.Add("TaskDefect")
                    TaskDefectTable.Columns.Add("ChassisKey")
                    TaskDefectTable.Columns.Add("OPID")
                    TaskDefectTable.Columns.Add("SegmentID")
                    TaskDefectTable.Columns.Add("LocText")

                    Dim newTaskDefect As DataRow = TaskDefectTable.NewRow()
                    newTaskDefect.SetField("ChassisKey", ChassisKey)
                    newTaskDefect.SetField("OPID", employeeNo)
                    newTaskDefect.SetField("SegmentID", empSegmentID)
                    newTaskDefect.SetField("LocText", locText)
                    TaskDefectTable.Rows.Add(newTaskDefect)

                    ' Cached under TaskDefect with the same per-chassis file name, so a later
                    ' defect for that chassis replaces the earlier file.
                    TaskDefectCacheDS.WriteXml(IO.Path.Combine(CacheFilePath, $"{ChassisKey}.xml"))
                Catch ex As Exception
                    cacheTaskDefect = False
                    AllBeltadorLog.AddLogItem("MISATIX - Could not Cache Output of Task Close Response.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
                End Try

                ' The result is checked like a task close: a failing call gives code 65 with a
                ' Task Defect message.
                Dim taskCloseResult As Integer = MISATIX_ExecuteTaskDefect(ChassisKey, employeeNo, empSegmentID, locText)

                If taskCloseResult <> Intellisense.DONE Then
                    iReturn = 65
                    sResponse = String.Format("Customization - MISATIX - Task Defect for '{0}' Failed.", ChassisKey)
                    Log.GetInstance().AddLogItem(sResponse, LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                    Return iReturn
                End If
            End If
        Catch ex As Exception
            iReturn = 66
            sResponse = String.Format("Customization - MISATIX - Task Defect for '{0}' threw an Execption: {1}", ChassisKey, ex.Message)
            Log.GetInstance().AddLogItem(sResponse, LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            Return iReturn
        End Try
        Return iReturn
    End Function

    'Execute Task Defect
    Private Function MISATIX_ExecuteTaskDefect(ChassisID As String, OperatorBadgeNo As String, ProcessSegmentID As String, locText As String) As Integer
        ' Non-numeric operator numbers become badge 0. Returns 68 when the reflected call throws,
        ' including when TaskDefect was not resolved; otherwise DONE, with the library's result
        ' only logged.
        Dim iReturn As Integer = Intellisense.DONE
        Try
            Dim badgeNo As Integer = 0
            If Not Integer.TryParse(OperatorBadgeNo, badgeNo) Then badgeNo = 0

            Dim x_Args(3) As Object
            x_Args(0) = ChassisID
            x_Args(1) = badgeNo
            x_Args(2) = locText
            x_Args(3) = ProcessSegmentID
            Dim tSR As Object = MISATIXInterface_TaskDefect.Invoke(MISATIXInterfaceInstance_Handle, x_Args)

            Try
                AllBeltadorLog.AddLogItem($"MISATIX - Result of Task Defect Was '{tSR}'", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
            Catch ex As Exception
                AllBeltadorLog.AddLogItem($"Customization MISATIX - Task Defect - Result Malformed.", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
            End Try

        Catch ex As Exception
            iReturn = 68
            Log.GetInstance().AddLogItem("MISATIX - Could not Execute Send Task Defect", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            Return iReturn
        End Try
        Return iReturn
    End Function
#End Region

#Region "Production Response"

    ''' <summary>
    ''' Copies the module's holder objects into the library's S95 entity types by reflection and
    ''' passes the result to ProcessProductionResponse. Returns 73 when that method was not
    ''' resolved, 72 when building or invoking throws, including when a type is missing from the
    ''' entities assembly, and DONE otherwise.
    ''' </summary>
    Private Function MISATIX_ExecuteSendProductionResult(ProductionResponse As MISATIX_ProductionResponse) As Integer
        Dim iReturn As Integer = Intellisense.DONE

        Try
            Dim PR_Type As Type = MISATIXInterfaceS95EntitiesDLL.GetType($"{MISATIXNameSpace_S95}.ProductionResponse")
            Dim SR_Type As Type = MISATIXInterfaceS95EntitiesDLL.GetType($"{MISATIXNameSpace_S95}.SegmentResponse")

            Dim PS_Type As Type = MISATIXInterfaceS95EntitiesDLL.GetType($"{MISATIXNameSpace_S95}.ProcessSegment")
            Dim PD_Type As Type = MISATIXInterfaceS95EntitiesDLL.GetType($"{MISATIXNameSpace_S95}.ProductionData")
            Dim EP_Type As Type = MISATIXInterfaceS95EntitiesDLL.GetType($"{MISATIXNameSpace_S95}.EquipmentActual")

            'Create Production Response
            Dim MS_PR As Object = Activator.CreateInstance(PR_Type)
            Dim MS_PR_ID As Reflection.PropertyInfo = PR_Type.GetProperty("ID")
            Dim MS_PR_Request As Reflection.PropertyInfo = PR_Type.GetProperty("ProductionRequest")
            Dim MS_PR_Rule As Reflection.PropertyInfo = PR_Type.GetProperty("ProductProductionRule")
            Dim MS_PR_Start As Reflection.PropertyInfo = PR_Type.GetProperty("StartTime")
            Dim MS_PR_End As Reflection.PropertyInfo = PR_Type.GetProperty("EndTime")
            Dim MS_PR_SR As Reflection.PropertyInfo = PR_Type.GetProperty("SegmentResponses")

            ' The ID set here is the nine-character chassis key or the fallback serial chosen in
            ' MISATIX_SendProductionResponse.
            MS_PR_ID.SetValue(MS_PR, ProductionResponse.ID)
            MS_PR_Request.SetValue(MS_PR, ProductionResponse.ProductionResponse)
            MS_PR_Rule.SetValue(MS_PR, ProductionResponse.ProductProductionRule)
            MS_PR_Start.SetValue(MS_PR, ProductionResponse.StartTime)
            MS_PR_End.SetValue(MS_PR, ProductionResponse.EndTime)

            ' Array.CreateInstance gives the array the library's SegmentResponse element type
            ' rather than Object before it is set on the production response.
            Dim SRlist As Array = Array.CreateInstance(SR_Type, ProductionResponse.segmentResponses.Length)

            For i As Integer = 0 To ProductionResponse.segmentResponses.Length - 1
                Dim SegResp As MISATIX_SegmentResponse = ProductionResponse.segmentResponses(i)
                Dim MS_SR As Object = Activator.CreateInstance(SR_Type)
                Dim ID As Reflection.PropertyInfo = SR_Type.GetProperty("ID")
                Dim Description As Reflection.PropertyInfo = SR_Type.GetProperty("Description")
                Dim ActualStartTime As Reflection.PropertyInfo = SR_Type.GetProperty("ActualStartTime")
                Dim ActualEndTime As Reflection.PropertyInfo = SR_Type.GetProperty("ActualEndTime")
                Dim ProcessSegment As Reflection.PropertyInfo = SR_Type.GetProperty("ProcessSegment")
                Dim ProductionDatas As Reflection.PropertyInfo = SR_Type.GetProperty("ProductionDatas")
                Dim EquipmentActual As Reflection.PropertyInfo = SR_Type.GetProperty("EquipmentActual")

                ID.SetValue(MS_SR, SegResp.ID)
                Description.SetValue(MS_SR, SegResp.Description)
                ActualStartTime.SetValue(MS_SR, SegResp.ActualStartTime)
                ActualEndTime.SetValue(MS_SR, SegResp.ActualEndTime)

                ' ProcessSegment is stored as text in the holder and becomes a library object here
                ' through a constructor taking that single value.
                Dim PS_Value As Object() = New Object(0) {}
                PS_Value(0) = SegResp.ProcessSegment
                Dim CreatedPS As Object = Activator.CreateInstance(PS_Type, PS_Value)
                ProcessSegment.SetValue(MS_SR, CreatedPS)

                ' ProductionData is copied element by element into an array typed with the
                ' library's ProductionData, mapping ValueUnitofmeasure onto ValueUnitOfMeasure.
                Dim PList As Array = Array.CreateInstance(PD_Type, SegResp.ProductionData.Count())

                For i2 As Integer = 0 To SegResp.ProductionData.Count() - 1
                    Dim ProdParamSR As MISATIX_ProductionParameter = SegResp.ProductionData(i2)
                    Dim CreatedPD As Object = Activator.CreateInstance(PD_Type)
                    Dim Prod_Name As Reflection.PropertyInfo = PD_Type.GetProperty("Name")
                    Dim Prod_Desc As Reflection.PropertyInfo = PD_Type.GetProperty("Description")
                    Dim Prod_Value As Reflection.PropertyInfo = PD_Type.GetProperty("Value")
                    Dim Prod_UOM As Reflection.PropertyInfo = PD_Type.GetProperty("ValueUnitOfMeasure")
                    Prod_Name.SetValue(CreatedPD, SegResp.ProductionData(i2).Name)
                    Prod_Desc.SetValue(CreatedPD, SegResp.ProductionData(i2).Description)
                    Prod_Value.SetValue(CreatedPD, SegResp.ProductionData(i2).Value)
                    Prod_UOM.SetValue(CreatedPD, SegResp.ProductionData(i2).ValueUnitofmeasure)
                    PList(i2) = CreatedPD
                Next

                ProductionDatas.SetValue(MS_SR, PList)

                ' EquipmentActual was already created as a library object in
                ' MISATIX_SendProductionResponse and is assigned as is.
                EquipmentActual.SetValue(MS_SR, SegResp.EquipmentActual)

                SRlist(i) = MS_SR

            Next

            MS_PR_SR.SetValue(MS_PR, SRlist)

            Dim Args_SendProductionResult(0) As Object
            Args_SendProductionResult(0) = MS_PR

            ' GetMethod leaves this Nothing when the library has no matching
            ' ProcessProductionResponse signature; that case is reported as 73 without throwing.
            If MISATIXInterface_ProcessProductionResponse Is Nothing Then
                iReturn = 73
                AllBeltadorLog.AddLogItem($"MISATIX - Could not execute production response, method was not found.", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
            Else
                'Execute send Production Result
                Dim x As Integer = MISATIXInterface_ProcessProductionResponse.Invoke(MISATIXInterfaceInstance_Handle, Args_SendProductionResult)
            End If

        Catch ex As Exception
            iReturn = 72
            Log.GetInstance().AddLogItem("MISATIX - Could not Execute Send Production Result", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            Return iReturn
        End Try

        Return iReturn
    End Function


#End Region

#Region "Interface Data Holders"
    ''' <summary>
    ''' Carries one parameter in both directions: read from a segment requirement, and written into
    ''' a segment response's production data.
    ''' </summary>
    Private Class MISATIX_ProductionParameter
        Public Name As String
        Public Description As String
        Public Value As String
        Public ValueUnitofmeasure As String

        Public Sub New(n As String, desc As String, v As String, unit As String)
            Name = n
            Description = desc
            Value = v
            ValueUnitofmeasure = unit
        End Sub

    End Class

    ''' <summary>
    ''' Snapshot of a library segment requirement; GetMISATIXRecipe uses Id as the response ID tag
    ''' and recipe value, and its first nine characters as the chassis key.
    ''' </summary>
    Private Class MISATIX_SegmentRequirement
        Public Id As String
        Public Segment As Object
        Public Description As String
        Public EarliestStartTime As Date
        Public LatestEndTime As Date
        Public Duration As Double
        Public DurationUnitOfMeasure As String
        Public Productionparameters As MISATIX_ProductionParameter()
        Public Sub New(i As String, s As Object, desc As String, est As Date, et As Date, dur As Double, durunit As String, parameters As MISATIX_ProductionParameter())
            Id = i
            Segment = s
            Description = desc
            EarliestStartTime = est
            LatestEndTime = et
            Duration = dur
            DurationUnitOfMeasure = durunit
            Productionparameters = parameters
        End Sub
    End Class

    ''' <summary>
    ''' Module-side production response before conversion; ProductionResponse holds the definition's
    ''' ProductionRequest value.
    ''' </summary>
    Private Class MISATIX_ProductionResponse
        Public ID As String
        Public ProductionResponse As String
        Public ProductProductionRule As String
        Public StartTime As DateTime
        Public EndTime As DateTime
        Public segmentResponses As MISATIX_SegmentResponse()
    End Class

    ''' <summary>
    ''' ProcessSegment holds text here and becomes a library ProcessSegment only in
    ''' MISATIX_ExecuteSendProductionResult, while EquipmentActual already holds the library
    ''' object.
    ''' </summary>
    Private Class MISATIX_SegmentResponse
        Public ID As String
        Public ProcessSegment As Object
        Public Description As String
        Public ActualStartTime As DateTime
        Public ActualEndTime As DateTime
        Public ProductionData As MISATIX_ProductionParameter()
        Public EquipmentActual As Object
    End Class

    ''' <summary>
    ''' Close-on-scan memory of (chassis key, segment, time sent) entries shared across calls;
    ''' entries older than 60 minutes are pruned each time a close-on-scan condition evaluates True.
    ''' </summary>
    Private MISATIX_CloseOnScan_SerialCache As New List(Of (Serial As String, SegId As String, timestamp As DateTime))

#End Region

#End Region

#Region "MISATIX FIFO Process"
    ''' <summary>
    ''' Set from the second FIFO config field, true only for the exact lowercase text 'true'; the
    ''' third field sets _senddefectonskipped by the same rule.
    ''' </summary>
    Private _copyfilebeforeprocessing As Boolean = False
    Private _senddefectonskipped As Boolean = False

    Private _FIFO_CustomItem As CustomizationItem
    ''' <summary>
    ''' Path of the CSV line file; its folder and file name also configure the watcher.
    ''' </summary>
    Private _originalfilepath As String
    Private _FIFO_LineName As String
    Private _FIFO_LocationName As String

    ''' <summary>
    ''' Latest imported line file. MISATIX_FIFO_ProcessLineFile replaces it and
    ''' MISATIX_FIFO_ProcessDataModel reads it, both under _datamodelLock.
    ''' </summary>
    Private _datamodel As DataModel = Nothing
    ''' <summary>
    ''' Created in MISATIX_FIFO_Setup; it guards replacing _datamodel against reading it.
    ''' </summary>
    Private _datamodelLock As Object = Nothing

    ''' <summary>
    ''' Loads the "MISATIX - FIFO" customization, sets up the line file watcher and starts the
    ''' 5-second monitor loop. An exception is logged, and nothing after the failing step runs.
    ''' </summary>
    Public Sub MISATIX_FIFO_CheckForConfig()
        Try
            If CustomizationHandler.GetInstance.IsEnabled("MISATIX - FIFO") Then

                'Return the Startup Cycle provided in the Customization
                Dim cItem As CustomizationItem = CustomizationHandler.GetInstance.GetCustomization("MISATIX - FIFO")
                ' RemoveEmptyEntries drops blank fields, so one left blank shifts every later
                ' field. The fields are: line file path, copy flag, defect-on-skip flag, line
                ' number, location number, comma-separated history tables, comma-separated pass
                ' codes, history table and an optional station name, e.g.
                ' 'line.csv|true|false|3|12|H1,H2|1,1|H1|Retain'.
                Dim config As String() = cItem.CustomData.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries)

                If config.Length < 8 Then
                    AllBeltadorLog.AddLogItem("Customization MISATIX - FIFO is Not fully defined", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                    Exit Sub
                End If

                _originalfilepath = config(0)
                _copyfilebeforeprocessing = config(1).Equals("true")
                _senddefectonskipped = config(2).Equals("true")
                ' Convert.ToInt32 throws on non-numeric text; the catch logs it and no watcher or
                ' monitor is started.
                _FIFO_LineNo = Convert.ToInt32(config(3))
                _FIFO_LocationNo = Convert.ToInt32(config(4))
                _FIFO_ChassisHistoryTables = New List(Of String)(config(5).Split({","c}, StringSplitOptions.RemoveEmptyEntries).ToArray)
                _FIFO_ChassisHistoryPassCodes = New List(Of Integer)
                ' Pass codes pair with history tables by position. Text that is not an integer is
                ' stored as Integer.MinValue, so later codes keep their positions and that value
                ' serves as the table's pass code.
                Dim temp_FIFOHistoryPassCodes As String() = config(6).Split({","c}, StringSplitOptions.RemoveEmptyEntries).ToArray
                For Each temp_FIFOPassCode In temp_FIFOHistoryPassCodes
                    Dim FIFOPassCode As Integer
                    If Integer.TryParse(temp_FIFOPassCode, FIFOPassCode) Then
                        _FIFO_ChassisHistoryPassCodes.Add(FIFOPassCode)
                    Else
                        'Add an Invalid CODE
                        _FIFO_ChassisHistoryPassCodes.Add(Integer.MinValue)
                    End If
                Next temp_FIFOPassCode

                _FIFO_HistoryTable = config(7)
                If config.Length > 8 Then _FIFO_StationNameForDefect = config(8)

                _FIFO_CustomItem = cItem
                ' Setup must run before the monitor starts, because the monitor loop uses the
                ' cancellation source, lock and queue it creates.
                MISATIX_FIFO_Setup()
                MISATIX_FIFO_StartMonitor()
            End If
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Customization MISATIX - FIFO - Failed to Load Configuration.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
    End Sub

    ''' <summary>
    ''' Its token ends the monitor loop and cancels the loop's five-second delay.
    ''' </summary>
    Private _FIFO_CancelSource As Threading.CancellationTokenSource
    Private _FIFO_FileWatch As IO.FileSystemWatcher
    Private Sub MISATIX_FIFO_Setup()
        ' The lock object and queue are created before the watcher is enabled, since watcher
        ' events and the monitor both use them.
        _FIFO_CancelSource = New Threading.CancellationTokenSource()
        _datamodelLock = New Object()
        _FIFO_Queue = New Concurrent.ConcurrentDictionary(Of String, FIFO_Chassis_State)
        _FIFO_LastProcessTime = DateTime.MinValue

        'Setup a Watcher to get line file updates
        _FIFO_FileWatch = New IO.FileSystemWatcher
        ' The watcher covers only the configured file name inside its folder.
        _FIFO_FileWatch.Path = IO.Path.GetDirectoryName(_originalfilepath)
        _FIFO_FileWatch.Filter = IO.Path.GetFileName(_originalfilepath)
        ' Size and LastWrite changes each raise Changed, and one write can raise several events.
        ' Each event starts its own delayed load, and the 5-second throttle in
        ' MISATIX_FIFO_ProcessLineFile thins these out.
        _FIFO_FileWatch.NotifyFilter = IO.NotifyFilters.Size Or IO.NotifyFilters.LastWrite
        AddHandler _FIFO_FileWatch.Changed, Sub() MISATIX_FIFO_ProcessLineFileChanged()
        _FIFO_FileWatch.EnableRaisingEvents = True

        MISATIX_FIFO_InitializeTags()
    End Sub

    ''' <summary>
    ''' Tag group for the FIFO display tags written by MISATIX_FIFO_UpdateDisplayTags.
    ''' </summary>
    Private _FIFO_InfoTaggroup As String = "MISATIX_FIFO_INFO"
    ''' <summary>
    ''' Station name used in the skipped-station defect text; replaced by the optional ninth config
    ''' field.
    ''' </summary>
    Private _FIFO_StationNameForDefect As String = "UNKOWN"

    Private Sub MISATIX_FIFO_InitializeTags()
        If AllBeltadorTaglist.TagGroups($"{_FIFO_InfoTaggroup}") Is Nothing Then
            AllBeltadorTaglist.TagGroups.Add(New TagGroup($"{_FIFO_InfoTaggroup}", "", 1000, $"{_FIFO_InfoTaggroup}"))
        End If
    End Sub

    Private Sub MISATIX_FIFO_StartMonitor()
        ' Loads the line file once, then every five seconds syncs the queue from the last loaded
        ' model, classifies each chassis and refreshes the display tags. The loop never rereads
        ' the file itself; only watcher events do.
        Task.Run(Async Function()
                     Try
                         Await MISATIX_FIFO_ProcessLineFile()
                     Catch ex As Exception
                         AllBeltadorLog.AddLogItem("Customization MISATIX - FIFO - Failed to process line file.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
                     End Try
                     Do Until _FIFO_CancelSource.Token.IsCancellationRequested
                         MISATIX_FIFO_ProcessDataModel()
                         MISATIX_FIFO_CheckChassisStates()
                         MISATIX_FIFO_UpdateDisplayTags()
                         ' Cancelling the token makes this delay throw, which ends the task.
                         Await Task.Delay(5000, _FIFO_CancelSource.Token)
                     Loop
                 End Function, _FIFO_CancelSource.Token)
    End Sub

    ''' <summary>
    ''' Each change event waits 1.5 seconds before each of up to 101 attempts, retrying only on
    ''' IOException such as a file still held by its writer. Any other exception ends the retries,
    ''' and a load skipped by the five-second throttle returns normally, so it also counts as
    ''' processed.
    ''' </summary>
    Private Sub MISATIX_FIFO_ProcessLineFileChanged()
        Task.Run(Async Function()
                     'Wait for the write lock to be released, retrying if needed
                     For i As Integer = 0 To 100
                         Try
                             Await Task.Delay(1500)
                             Await MISATIX_FIFO_ProcessLineFile()
                             AllBeltadorLog.AddLogItem($"Customization MISATIX - FIFO - Processed updated line file.", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                             Exit For
                         Catch ex As IO.IOException
                             AllBeltadorLog.AddLogItem($"Customization MISATIX - FIFO - Failed to process line file.  Probably a read lock, trying again..", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
                         Catch ex As Exception
                             AllBeltadorLog.AddLogItem($"Customization MISATIX - FIFO - Failed to process line file.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
                             Exit For
                         End Try
                     Next
                 End Function)
    End Sub

    ''' <summary>
    ''' Set only when a load replaces _datamodel; starts at MinValue so the first load is never
    ''' throttled.
    ''' </summary>
    Private _FIFO_LastProcessTime As DateTime
    ''' <summary>
    ''' When configured, the file is first copied to a temporary file so the import does not read
    ''' the line file directly. The copy is deleted in Finally even when the import throws. The CSV
    ''' is read with headers and must provide the LineNo, LocationNo and ChassisNo columns used by
    ''' MISATIX_FIFO_ProcessDataModel.
    ''' </summary>
    Private Async Function MISATIX_FIFO_ProcessLineFile() As Threading.Tasks.Task
        Dim tstWatch As New Stopwatch
        tstWatch.Start()
        ' A load within five seconds of the last accepted one returns at once without reading the
        ' file.
        If (DateTime.Now - _FIFO_LastProcessTime).TotalSeconds < 5 Then
            'Do nothing
            Return
        End If
        Dim FIFO_FilePath As String = IO.Path.GetFullPath(_originalfilepath)
        Dim CleanupTempFile As Boolean = False
        If IO.File.Exists(FIFO_FilePath) Then
            If _copyfilebeforeprocessing Then
                ' The copy gets a unique GUID name in the temp folder and keeps the original
                ' extension.
                Dim TempFileName As String = $"MISATIX_FIFO_{Guid.NewGuid().ToString()}{IO.Path.GetExtension(FIFO_FilePath)}"
                Dim TempFilePath As String = IO.Path.Combine(IO.Path.GetTempPath(), TempFileName)
                IO.File.Copy(FIFO_FilePath, TempFilePath)
                FIFO_FilePath = TempFilePath

                CleanupTempFile = True
            End If
            Try

                'Load into a DataModel
                Dim importdata As New BeltadorImport.ImportData
                importdata.SourceString = FIFO_FilePath 'The name and type of the source
                importdata.SourceTableName = "" 'The name of the source table
                importdata.HasHeaders = True 'True for a file with dataset column headers, false otherwise
                importdata.IncludedColumns = New List(Of String) From {""} 'List of column names from the source to import
                importdata.MappedColumns = New Dictionary(Of String, String) From {{"", ""}} 'Source column name, desired column name
                importdata.ShouldSort = False 'Whether or not the file will be sorted before processing
                importdata.SortColumn = "" 'Column to sort by
                importdata.SortIsNumeric = False 'Whether the data in the column to sort by is numeric
                importdata.DestinationString = "" 'The name and type of the destination
                importdata.DestinationTableName = "" 'The name of the destination table
                importdata.ShouldMerge = False 'Whether the data will be merged with the existing data
                importdata.UpdateExisting = False 'Whether the existing data will be updated or new data will be appended
                importdata.SourceMergeColumn = "" 'The name of the column searched for merge matches from the imported source
                importdata.OutputMergeColumn = "" 'The name of the column searched for merge matches from the data being processed

                ' The import runs before the lock is taken, so readers are blocked only while the
                ' model reference is swapped.
                Dim dmResult = Await BeltadorImport.ImportDataAdapter.ProcessData(importdata, "csv")
                SyncLock _datamodelLock
                    ' An empty read never replaces a model that has rows, and then the throttle
                    ' time is not updated, so the next change event tries again.
                    If Not _datamodel Is Nothing AndAlso _datamodel.GetRows.Count > 0 AndAlso dmResult.GetRows.Count = 0 Then
                        'Do nothing
                    Else
                        _datamodel = dmResult
                        _FIFO_LastProcessTime = DateTime.Now
                    End If
                End SyncLock

                Console.WriteLine($"MISATIX - FIFO - Read into DataModel Time: {tstWatch.ElapsedMilliseconds}")
            Finally
                If CleanupTempFile Then
                    IO.File.Delete(FIFO_FilePath)
                    AllBeltadorLog.AddLogItem("Customization MISATIX - FIFO - Deleted temp file", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
                End If
            End Try

        Else
            AllBeltadorLog.AddLogItem($"Customization MISATIX - FIFO - Line Status Source File '{_originalfilepath}' does not exist.", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
        End If

        Console.WriteLine($"MISATIX - FIFO - Total File Process Time: {tstWatch.ElapsedMilliseconds}")
        tstWatch.Stop()
    End Function

    ''' <summary>
    ''' Mirrors the model into _FIFO_Queue. Returns -1 without changes when the lock is held by a
    ''' load in progress, otherwise 0; exceptions are logged and also return 0.
    ''' </summary>
    Private Function MISATIX_FIFO_ProcessDataModel() As Integer
        Dim iReturn As Integer = 0
        Dim lockTaken As Boolean = False
        Dim lineNo As Integer
        Dim locationNo As Integer
        Try
            ' TryEnter without a timeout skips this pass rather than waiting for a load to finish.
            Threading.Monitor.TryEnter(_datamodelLock, lockTaken)
            If lockTaken Then
                If _datamodel IsNot Nothing Then
                    'Mark everything as not seen before reading the line status
                    For Each queuedState As FIFO_Chassis_State In _FIFO_Queue.Values
                        queuedState.Seen = False
                    Next

                    For Each modelRow As DataElementRow In _datamodel.GetRows()
                        Dim chassisNo As String = String.Empty
                        ' lineNo and locationNo are declared outside the row loop, so a row
                        ' without those columns keeps the previous row's values.
                        For Each element As DataElement In modelRow.Elements
                            Select Case element.ColumnName
                                Case "LineNo"
                                    ' CInt throws on non-numeric text. The catch then ends the
                                    ' pass with the seen flags already cleared, so those entries
                                    ' are skipped by MISATIX_FIFO_CheckChassisStates and are not
                                    ' removed until a later complete pass.
                                    lineNo = CInt(element.Value)
                                Case "LocationNo"
                                    locationNo = CInt(element.Value)
                                Case "ChassisNo"
                                    chassisNo = element.Value
                            End Select
                        Next

                        ' Rows for other lines are ignored, so their chassis stay unseen and are
                        ' removed below.
                        If lineNo = _FIFO_LineNo Then
                            Dim rowState As FIFO_Chassis_State = Nothing
                            Dim matchingStates = _FIFO_Queue.Values.Where(Function(findstate) findstate.ChassisNo = chassisNo)
                            If matchingStates.Count() > 0 Then
                                rowState = matchingStates.ElementAtOrDefault(0)
                                rowState.LocationNo = locationNo
                            Else
                                rowState = New FIFO_Chassis_State(True, chassisNo, locationNo)
                                Dim added As Boolean = _FIFO_Queue.TryAdd(rowState.ChassisNo, rowState)
                            End If
                            rowState.Seen = True
                        End If
                    Next

                    'Remove chassis that are no longer on the line
                    For Each staleState As FIFO_Chassis_State In _FIFO_Queue.Values
                        ' Removal happens only after a full pass, so a chassis absent from the
                        ' latest file leaves the queue.
                        If Not staleState.Seen Then
                            Dim removed As Boolean = _FIFO_Queue.TryRemove(staleState.ChassisNo, staleState)
                        End If
                    Next
                End If
            Else
                iReturn = -1
            End If
        Catch ex As Exception
            AllBeltadorLog.AddLogItem("Customization MISATIX - FIFO - Error Processing Data Model", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
        Finally
            If lockTaken Then Threading.Monitor.Exit(_datamodelLock)
        End Try
        Return iReturn
    End Function

    ''' <summary>
    ''' Parallel lists: the pass code at index i belongs to the history table at index i.
    ''' </summary>
    Private _FIFO_ChassisHistoryTables As List(Of String)
    Private _FIFO_ChassisHistoryPassCodes As List(Of Integer)
    ''' <summary>
    ''' Result of a history lookup: HadRecord when any configured table has a row for the chassis in
    ''' the last 30 days, HadFailure when any table's newest such row has a code other than that
    ''' table's pass code.
    ''' </summary>
    Private Class MISATIX_FIFO_ChassisHistoryResult
        Private _hadRecord As Boolean = False
        Private _hadFailure As Boolean = False
        Public Sub New(hadRecord As Boolean, hadFailure As Boolean)
            _hadRecord = hadRecord
            _hadFailure = hadFailure
        End Sub
        ReadOnly Property HadRecord
            Get
                Return _hadRecord
            End Get
        End Property
        ReadOnly Property HadFailure
            Get
                Return _hadFailure
            End Get
        End Property
    End Class
    Private _FIFO_HistoryTable As String
    ''' <summary>
    ''' Keyed by chassis number; read and changed by the monitor loop and read by the display tag
    ''' update.
    ''' </summary>
    Private _FIFO_Queue As Concurrent.ConcurrentDictionary(Of String, FIFO_Chassis_State) 'chassis, AtTool, Sent Start, Sent End
    ''' <summary>
    ''' Advances each seen chassis through _FIFO_Statuses by its location relative to
    ''' _FIFO_LocationNo. Before the station it is Before; at the station it is AtTool until history
    ''' shows a record, then Passed or Failed; past the station an unresolved chassis becomes Passed
    ''' or Failed from history, Exempt if every circuit would skip it, and otherwise Failed, with a
    ''' defect sent when configured. Each chassis has its own catch, so one failure does not stop
    ''' the rest.
    ''' </summary>
    Private Sub MISATIX_FIFO_CheckChassisStates()
        For Each chassisEntry In _FIFO_Queue.Values
            Try
                If Not chassisEntry.Seen Then
                    Continue For
                End If
                ' Exemption is checked on every pass while the status is NotSet, which is how each
                ' new chassis starts.
                If chassisEntry.Status = _FIFO_Statuses.NotSet Then
                    Dim exempt As Boolean = MISATIX_FIFO_CheckChassisExempt(chassisEntry.ChassisNo)
                    If exempt Then chassisEntry.UpdateStatus(_FIFO_Statuses.Exempt)
                End If

                ' An exempt chassis past the station is checked again; if it no longer qualifies
                ' it returns to NotSet, and the branch below then treats it as an unresolved
                ' chassis past the station.
                If chassisEntry.Status = _FIFO_Statuses.Exempt AndAlso chassisEntry.LocationNo > _FIFO_LocationNo Then
                    'Need to recheck if they should be exempted
                    Dim exempt As Boolean = MISATIX_FIFO_CheckChassisExempt(chassisEntry.ChassisNo)
                    If Not exempt Then chassisEntry.UpdateStatus(_FIFO_Statuses.NotSet)
                End If


                'Set Before 
                If chassisEntry.Status <> _FIFO_Statuses.Exempt Then
                    ' With _FIFO_LocationNo 12: a chassis at 11 is Before; at 12 with no history
                    ' it is AtTool; if it reaches 13 still without history and is not exempt it
                    ' becomes Failed.
                    If chassisEntry.LocationNo < _FIFO_LocationNo Then
                        chassisEntry.UpdateStatus(_FIFO_Statuses.Before)
                    ElseIf chassisEntry.LocationNo = _FIFO_LocationNo Then
                        Dim history As MISATIX_FIFO_ChassisHistoryResult = MISATIX_FIFO_GetChassisHistory(chassisEntry.ChassisNo) 'Check the History table
                        If history.HadRecord Then
                            If history.HadFailure Then
                                chassisEntry.UpdateStatus(_FIFO_Statuses.Failed)
                            Else
                                chassisEntry.UpdateStatus(_FIFO_Statuses.Passed)
                            End If
                        Else
                            chassisEntry.UpdateStatus(_FIFO_Statuses.AtTool)
                        End If
                    ElseIf chassisEntry.LocationNo > _FIFO_LocationNo AndAlso
                        (chassisEntry.Status = _FIFO_Statuses.Before OrElse
                         chassisEntry.Status = _FIFO_Statuses.NotSet OrElse
                         chassisEntry.Status = _FIFO_Statuses.AtTool) Then
                        Dim history As MISATIX_FIFO_ChassisHistoryResult = MISATIX_FIFO_GetChassisHistory(chassisEntry.ChassisNo) 'Check the History table
                        If history.HadRecord Then
                            If history.HadFailure Then
                                chassisEntry.UpdateStatus(_FIFO_Statuses.Failed)
                            Else
                                'Chassis has a Good Record at the history table and the Location has moved past
                                chassisEntry.UpdateStatus(_FIFO_Statuses.Passed)
                            End If
                        Else
                            Dim exempt As Boolean = MISATIX_FIFO_CheckChassisExempt(chassisEntry.ChassisNo)
                            If exempt Then
                                chassisEntry.UpdateStatus(_FIFO_Statuses.Exempt)
                            Else
                                ' Once set to Failed here, a chassis past the station is not
                                ' reevaluated, so later passes do not repeat the defect.
                                If _senddefectonskipped Then MISATIX_FIFO_SendTaskDefect(chassisEntry.ChassisNo)
                                chassisEntry.UpdateStatus(_FIFO_Statuses.Failed)
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                AllBeltadorLog.AddLogItem("Customization MISATIX - FIFO - Error checking Chassis States", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Queries each configured history table for rows of this chassis dated within the last 30
    ''' days, newest first, and judges only the newest row against the table's pass code. Tables
    ''' missing from AllBeltadorTables are skipped. The pass code list must have at least as many
    ''' entries as the table list, or the index lookup throws to the caller.
    ''' </summary>
    Private Function MISATIX_FIFO_GetChassisHistory(chassis As String) As MISATIX_FIFO_ChassisHistoryResult
        Dim hadRecord As Boolean = False
        Dim hadFailure As Boolean = False

        Dim RemoveTasks As New List(Of DataTable)
        'History Tables
        For tableIndex As Integer = 0 To _FIFO_ChassisHistoryTables.Count - 1
            Dim _FIFO_History_Table As String = _FIFO_ChassisHistoryTables(tableIndex)
            'Check Chassis
            Dim fifoPassCode As Integer = _FIFO_ChassisHistoryPassCodes(tableIndex)
            If AllBeltadorTables(_FIFO_History_Table) Is Nothing Then Continue For

            Dim hadPass As Boolean = False
            Dim hadFail As Boolean = False
            Dim historyTable As Table = AllBeltadorTables(_FIFO_History_Table)
            Dim Criteria As New CriterionCollection
            Criteria.Add(New Criterion(historyTable.Fields(historyTable.DateField), Criterion.CompareType.GreaterThan, Date.Now.Subtract(TimeSpan.FromDays(30)), Nothing))
            Criteria.Add(New Criterion(historyTable.Fields(historyTable.SerialField), Criterion.CompareType.Equal, chassis, Nothing))
            If String.IsNullOrWhiteSpace(historyTable.SerialField) Then
                'Log Error (Expecting a Serial Field to search on)
                AllBeltadorLog.AddLogItem($"Customization MISATIX - FIFO - Table {_FIFO_History_Table} - Verify Specific Table Column Parameters (Code, Serial, Date, etc.).", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                Continue For
            End If
            Dim dt As DataTable = historyTable.Database.GetData(historyTable, Criteria, historyTable.DateField, System.ComponentModel.ListSortDirection.Descending)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                hadRecord = True
                For Each row As DataRow In dt.Rows
                    Dim Value As Object = row(historyTable.CodeField)
                    ' Only the first row in date-descending order counts, so an older failing row
                    ' does not matter once a newer row carries the pass code.
                    If Value = fifoPassCode Then
                        hadPass = True
                    Else
                        hadFail = True
                    End If
                    Exit For
                Next
            End If
            hadFailure = hadFailure OrElse hadFail
            RemoveTasks.Add(dt)
        Next
        Return New MISATIX_FIFO_ChassisHistoryResult(hadRecord, hadFailure)
    End Function

#Region "Class Creation - New File Watch Process"

    ''' <summary>
    ''' Per-chassis entry in _FIFO_Queue. The status starts as NotSet and changes only through
    ''' UpdateStatus; InitialLocationNo keeps the location at creation while LocationNo follows the
    ''' line file.
    ''' </summary>
    Private Class FIFO_Chassis_State
        Public Sub New(seen As Boolean, chassisNo As String, LocationNo As Integer)
            Me.Seen = seen
            Me.ChassisNo = chassisNo
            Me._initialLocationNo = LocationNo
            Me.LocationNo = LocationNo
        End Sub

        Private _seen As Boolean
        Public Property Seen As Boolean
            Get
                Return _seen
            End Get
            Set(value As Boolean)
                _seen = value
            End Set
        End Property

        Private _status As _FIFO_Statuses = _FIFO_Statuses.NotSet
        Public ReadOnly Property Status As _FIFO_Statuses
            Get
                Return _status
            End Get
        End Property

        Private _chassisno As String
        Public Property ChassisNo As String
            Get
                Return _chassisno
            End Get
            Set(value As String)
                _chassisno = value
            End Set
        End Property

        Private _locationno As Integer
        Public Property LocationNo As Integer
            Get
                Return _locationno
            End Get
            Set(value As Integer)
                _locationno = value
            End Set
        End Property

        Private _initialLocationNo As Integer
        Public ReadOnly Property InitialLocationNo As Integer
            Get
                Return _initialLocationNo
            End Get
        End Property

        Public Sub UpdateStatus(newStatus As _FIFO_Statuses)
            _status = newStatus
        End Sub

    End Class

    ''' <summary>
    ''' The State display tags receive these statuses, whose underlying values run from NotSet 0
    ''' through Before 1, AtTool 2, Passed 3 and Failed 4 to Exempt 5; an empty slot gets -1.
    ''' </summary>
    Private Enum _FIFO_Statuses
        NotSet
        Before
        AtTool
        Passed
        Failed
        Exempt
    End Enum

#End Region

    'Exempt chassis who are not going to Retaining tool
    Private Function MISATIX_FIFO_CheckChassisExempt(chassis As String) As Boolean
        ' Returns True only when no circuit in any cycle produced a False skip result and every
        ' circuit reached had a recipe. A False result stops the scan, a Nothing recipe marks an
        ' error, and a circuit whose check throws is only logged and counts neither way.
        Dim toReturn As Boolean = False
        Dim hadFail As Boolean = False
        Dim hadErr As Boolean = False


        '   1. Get A List of Recipes
        Dim FIFORecipes As Dictionary(Of String, Recipe) = MISATIX_FIFO_GetChassisRecipes(chassis)

        '   2. Test Each Skip Condition
        Dim currentCycle As Cycle
        'Note - These are cycles that are compiled, so when I loop them all together as if they were the same cycle I should get the right response
        For Each currentCycle In AllBeltadorCycles
            'If every circuit's skip condition evaluates to true the chassis is exempt
            For Each cycleCircuit As Circuit In currentCycle.Circuits
                Try
                    ' Each circuit is evaluated through Functions.Clone with fresh scan items
                    ' whose Serial is the chassis, so the skip expression is judged for that
                    ' chassis.
                    Dim FIFOCircuit As Circuit = [Global].Functions.Clone(cycleCircuit)
                    'Circuit, Challenge, Path, Etc (Remember these can Be SCANITEMS or attached to a CIRCUIT or CYCLE
                    Dim sim As ScanItemCollection = LoadScanItems()
                    sim("Serial").Value = chassis
                    sim("Model").Value = "FILLIN"

                    Dim RecipeName As String = ""
                    ' The dictionary indexer throws when MISATIX_FIFO_GetChassisRecipes recorded
                    ' nothing for this circuit name. That lands in the catch below rather than
                    ' setting hadErr.
                    Dim circuitRecipe As Recipe = FIFORecipes(FIFOCircuit.Name)
                    If circuitRecipe IsNot Nothing Then
                        FIFOCircuit.ActiveRecipe = circuitRecipe
                        ' The skip conditional's meta inserts are expanded against these scan
                        ' items and the circuit, then evaluated; a True result means the circuit
                        ' would be skipped.
                        Dim SkipString As String = ParseSkipConditionalMetaInserts(sim, FIFOCircuit, Nothing)
                        Dim result As Object = RegularExpression.Parse(SkipString, Nothing)
                        If result Then
                            'This circuit would be skipped for the chassis.
                            Continue For
                        Else
                            'This chassis is not exempt.
                            hadFail = True
                            Exit For
                        End If
                    Else
                        hadErr = True
                    End If

                Catch ex As Exception
                    AllBeltadorLog.AddLogItem($"Customization MISATIX - FIFO - Error checking Exempt, Circuit Skip Could Not Be Processed - Likely checking for Scan Items We Do Not Have Available", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                End Try
            Next cycleCircuit
            If hadFail Then Exit For
        Next currentCycle
        If Not hadErr AndAlso Not hadFail Then
            toReturn = True
        End If
        Return toReturn
    End Function

    'Get the recipe of each circuit for the chassis
    Private Function MISATIX_FIFO_GetChassisRecipes(chassis As String) As Dictionary(Of String, Recipe)
        ' Runs Startcycle_GetRecipe for every circuit of every cycle with a Serial scan item set
        ' to the chassis. Results are keyed by circuit name, so a later cycle's circuit with the
        ' same name replaces an earlier one; a lookup that throws is logged and leaves no entry.
        Dim FIFORecipes As New Dictionary(Of String, Recipe)
        Dim currentCycle As Cycle
        For Each currentCycle In AllBeltadorCycles
            For Each cycleCircuit As Circuit In currentCycle.Circuits
                Try
                    Dim FIFOCircuit As Circuit = [Global].Functions.Clone(cycleCircuit)
                    Dim sim As ScanItemCollection = LoadScanItems()
                    sim("Serial").Value = chassis
                    sim("Model").Value = "FILLIN"
                    Dim RecipeName As String = ""

                    Dim request As Components.Communications.Request = Nothing
                    Dim circuitRecipe As Recipe = Startcycle_GetRecipe(FIFOCircuit, sim, RecipeName, request, True)
                    If FIFORecipes.ContainsKey(cycleCircuit.Name) Then
                        FIFORecipes(cycleCircuit.Name) = circuitRecipe
                    Else
                        FIFORecipes.Add(cycleCircuit.Name, circuitRecipe)
                    End If
                Catch ex As Exception
                    AllBeltadorLog.AddLogItem($"Customization MISATIX - FIFO - Error checking Exempt, Circuit Skip Could Not Be Processed - Likely checking for Scan Items We Do Not Have Available", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                End Try
            Next cycleCircuit
        Next currentCycle
        Return FIFORecipes
    End Function

    Private Function MISATIX_FIFO_SendTaskDefect(chassis As String) As Boolean
        ' Sends a skipped-station defect for every TaskDefect row of every ProductionResponse
        ' definition row, without evaluating their Conditional expressions and without the XML
        ' cache. It needs the definition DataSet and the TaskDefect method from an earlier
        ' MISATIX_ValidateConfig, and returns True whatever the calls return.
        Dim toReturn As Boolean = True
        'If this process is on a PC online and comes across a chassis (most likely late because of an offline condtion) and it got skiped past the 
        '   retaining tool then we should send the defect on comence so the operator takes care of the defect at the Pacceptance
        AllBeltadorLog.AddLogItem("MISATIX_FIFO_SendTaskDefect", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Info)
        Dim FIFORecipes As Dictionary(Of String, Recipe) = MISATIX_FIFO_GetChassisRecipes(chassis)

        For Each taskDefRow As DataRow In MISATIX_DefinitionDS.Tables("ProductionResponse").Rows
            Dim responseID As Object = taskDefRow("ProductionResponse_Id")
            Dim chassiskey As String = chassis
            For Each chassisRecipe In FIFORecipes.Values
                ' The chassis key starts as the chassis number and is replaced by the first nine
                ' characters of any recipe value under the row's IdTag; when several recipes have
                ' one, the last recipe enumerated wins.
                If chassisRecipe IsNot Nothing AndAlso chassisRecipe.RecipeTableValues.ContainsKey(taskDefRow("IdTag")) Then
                    Dim recipeValue As Object = chassisRecipe.RecipeTableValues(taskDefRow("IdTag"))
                    If recipeValue IsNot Nothing AndAlso Not IsDBNull(recipeValue) Then
                        chassiskey = recipeValue.Substring(0, 9)
                    End If
                End If
            Next
            Dim taskdefects As DataRow()
            taskdefects = MISATIX_DefinitionDS.Tables("TaskDefect").Select(String.Format("ProductionResponse_Id='{0}'", responseID))
            For Each taskDefRecord As DataRow In taskdefects
                Dim employeeNo As String
                Dim empVal As Object = RegularExpression.Parse(taskDefRecord("EmployeeNumberSource"), "0")
                If TypeOf empVal Is Tag Then
                    employeeNo = CType(empVal, Tag).Value.ToString()
                Else
                    employeeNo = empVal.ToString()
                End If

                Dim empSegmentID As String = String.Empty
                If taskDefRecord.Table.Columns.Contains("ProcessSegment") AndAlso Not IsDBNull(taskDefRecord("ProcessSegment")) Then
                    empSegmentID = taskDefRecord("ProcessSegment")
                End If
                If String.IsNullOrEmpty(empSegmentID) Then
                    ' Without a ProcessSegment value the definition row's ProcessSegmentID is
                    ' used, as in MISATIX_CheckTaskDefect.
                    empSegmentID = taskDefRow("ProcessSegmentID")
                End If

                ' With the default station name the reason reads 'Chassis Skipped Station UNKOWN'.
                Dim defaultReason As String = $"Chassis Skipped Station {_FIFO_StationNameForDefect}"
                MISATIX_ExecuteTaskDefect(chassiskey, employeeNo, empSegmentID, defaultReason)
            Next
        Next
        Return toReturn
    End Function

    ''' <summary>
    ''' Both stay -1 until MISATIX_FIFO_CheckForConfig reads the line and location numbers.
    ''' </summary>
    Private _FIFO_LineNo As Integer = -1
    Private _FIFO_LocationNo As Integer = -1

    ''' <summary>
    '''     Updates the display Tags in the FIFO info Taggroup
    ''' </summary>
    Private Sub MISATIX_FIFO_UpdateDisplayTags()
        'Check the Time Since Last File Process
        Dim FIFODisplaySize = 10

        ' Seconds since the last accepted line file load; before any load it is measured from
        ' DateTime.MinValue and is very large.
        Dim timeDiffTagName As String = "TimeSinceLastFileProcess"
        If AllBeltadorTaglist.Tag(_FIFO_InfoTaggroup, timeDiffTagName) Is Nothing Then
            Dim timeTag As New Tag(timeDiffTagName, _FIFO_InfoTaggroup, "", Tag.Tag_Type.Real, 0, "N/A", Nothing)
            timeTag.Value = (DateTime.Now - _FIFO_LastProcessTime).TotalSeconds
            AllBeltadorTaglist.AddOrUpdateIfNew(timeTag)
        Else
            AllBeltadorTaglist.Tag(_FIFO_InfoTaggroup, timeDiffTagName).Value = (DateTime.Now - _FIFO_LastProcessTime).TotalSeconds
        End If

        ' Each band has 11 slots, indexes 0 to 10. Chassis before the station are ordered by
        ' descending location, so slot 0 is the nearest to the station; slots beyond the list show
        ' an empty chassis and state -1.
        Dim BeforeCars As FIFO_Chassis_State() = _FIFO_Queue.Values.Where(Function(chassis) chassis.LocationNo < _FIFO_LocationNo).OrderByDescending(Function(chassis) chassis.LocationNo).ToArray()
        For index As Integer = 0 To FIFODisplaySize
            Dim BeforeChassisTagName = $"TAGGROUP::{_FIFO_InfoTaggroup}::TAG::BeforeLocation_{index}_Chassis"
            Dim BeforeChassisStateTag = $"TAGGROUP::{_FIFO_InfoTaggroup}::TAG::BeforeLocation_{index}_State"
            ' The chassis and state tags are created together whenever the chassis tag is missing,
            ' so the state tag lookup below relies on that pairing.
            If AllBeltadorTaglist.Tag(BeforeChassisTagName) Is Nothing Then
                Dim bctag As Tag = New Tag($"BeforeLocation_{index}_Chassis", $"{_FIFO_InfoTaggroup}", "", Tag.Tag_Type.STR, 0, "N/A", Nothing)
                AllBeltadorTaglist.AddOrUpdateIfNew(bctag)
                Dim stag As New Tag($"BeforeLocation_{index}_State", $"{_FIFO_InfoTaggroup}", "", Tag.Tag_Type.Real, 0, "N/A", Nothing)
                AllBeltadorTaglist.AddOrUpdateIfNew(stag)
            End If
            If BeforeCars.Length > index Then
                AllBeltadorTaglist.Tag(BeforeChassisTagName).Value = BeforeCars(index).ChassisNo
                AllBeltadorTaglist.Tag(BeforeChassisStateTag).Value = BeforeCars(index).Status
            Else
                AllBeltadorTaglist.Tag(BeforeChassisTagName).Value = ""
                AllBeltadorTaglist.Tag(BeforeChassisStateTag).Value = -1
            End If
        Next

        ' Chassis at the station share one location, so their order here follows the queue's
        ' enumeration.
        Dim AtStationCars As FIFO_Chassis_State() = _FIFO_Queue.Values.Where(Function(chassis) chassis.LocationNo = _FIFO_LocationNo).OrderByDescending(Function(chassis) chassis.LocationNo).ToArray()
        For index As Integer = 0 To FIFODisplaySize
            Dim BeforeChassisTagName = $"TAGGROUP::{_FIFO_InfoTaggroup}::TAG::AtLocation_{index}_Chassis"
            Dim BeforeChassisStateTag = $"TAGGROUP::{_FIFO_InfoTaggroup}::TAG::AtLocation_{index}_State"
            If AllBeltadorTaglist.Tag(BeforeChassisTagName) Is Nothing Then
                Dim bctag As Tag = New Tag($"AtLocation_{index}_Chassis", $"{_FIFO_InfoTaggroup}", "", Tag.Tag_Type.STR, 0, "N/A", Nothing)
                AllBeltadorTaglist.AddOrUpdateIfNew(bctag)
                Dim stag As New Tag($"AtLocation_{index}_State", $"{_FIFO_InfoTaggroup}", "", Tag.Tag_Type.Real, 0, "N/A", Nothing)
                AllBeltadorTaglist.AddOrUpdateIfNew(stag)
            End If
            If AtStationCars.Length > index Then
                AllBeltadorTaglist.Tag(BeforeChassisTagName).Value = AtStationCars(index).ChassisNo
                AllBeltadorTaglist.Tag(BeforeChassisStateTag).Value = AtStationCars(index).Status
            Else
                AllBeltadorTaglist.Tag(BeforeChassisTagName).Value = ""
                AllBeltadorTaglist.Tag(BeforeChassisStateTag).Value = -1
            End If
        Next

        ' Chassis past the station are ordered by ascending location, so slot 0 is the one nearest
        ' past the station.
        Dim AfterCars As FIFO_Chassis_State() = _FIFO_Queue.Values.Where(Function(chassis) chassis.LocationNo > _FIFO_LocationNo).OrderBy(Function(chassis) chassis.LocationNo).ToArray()
        For index As Integer = 0 To FIFODisplaySize
            Dim BeforeChassisTagName = $"TAGGROUP::{_FIFO_InfoTaggroup}::TAG::PastLocation_{index}_Chassis"
            Dim BeforeChassisStateTag = $"TAGGROUP::{_FIFO_InfoTaggroup}::TAG::PastLocation_{index}_State"
            If AllBeltadorTaglist.Tag(BeforeChassisTagName) Is Nothing Then
                Dim bctag As Tag = New Tag($"PastLocation_{index}_Chassis", $"{_FIFO_InfoTaggroup}", "", Tag.Tag_Type.STR, 0, "N/A", Nothing)
                AllBeltadorTaglist.AddOrUpdateIfNew(bctag)
                Dim stag As New Tag($"PastLocation_{index}_State", $"{_FIFO_InfoTaggroup}", "", Tag.Tag_Type.Real, 0, "N/A", Nothing)
                AllBeltadorTaglist.AddOrUpdateIfNew(stag)
            End If
            If AfterCars.Length > index Then
                AllBeltadorTaglist.Tag(BeforeChassisTagName).Value = AfterCars(index).ChassisNo
                AllBeltadorTaglist.Tag(BeforeChassisStateTag).Value = AfterCars(index).Status
            Else
                AllBeltadorTaglist.Tag(BeforeChassisTagName).Value = ""
                AllBeltadorTaglist.Tag(BeforeChassisStateTag).Value = -1
            End If
        Next
    End Sub

    Private Sub MISATIX_FIFO_CheckNewScan()

    End Sub

#End Region
End Module
