' Checks a cycle's watchdog rules before the cycle starts and decides whether the start may go
' ahead. An active rule passes as soon as one of its locations passes. For each location, its
' table is queried, filtered by outgoing scan item values, and the returned rows are tested
' against the location's criteria. A failed rule is handled by its action: it can block the start,
' ask the user through PromptForUserInput, or be ignored. Each rule visited is recorded in the
' WatchdogResults table when that table exists, and the loop stops at the first rule that leaves
' the start blocked.
Imports DataservCycle

Partial Module modResponse

    ''' <summary>
    ''' sMessage is passed ByVal and is used as the working failure text, so the caller's copy never
    ''' changes. If no rule sets or clears it, the incoming value is what ends up in the returned
    ''' SpecialResult.
    ''' </summary>
    Private Async Function PerformWatchdogCheck(ByVal myScanItems As ScanItemCollection, ByVal myCycle As Cycle, ByVal sMessage As String, ByVal myRequest As Components.Communications.Request) As Threading.Tasks.Task(Of SpecialResult)
        ' Only the Fail and Fail_Notice actions, or a prompt that is not answered Yes, set this to
        ' False, and that ends the rule loop.
        Dim bCanStart As Boolean = True
        ' Keeps the most recent failure text. It is cleared at the start of each rule, not between locations.
        Dim sMessageForPrompt As String = ""
        ' This is shared by all rules and only assigned on pass, fail or bypass. An inactive rule,
        ' or a failed rule set to Ignore, keeps the status left by the rule before it. For
        ' example, if rule A passes and rule B is inactive, B's result row records Pass.
        Dim bResult As BeltadorWatchdog.Rule.RuleCheckStatus = BeltadorWatchdog.Rule.RuleCheckStatus.Unevaluated
        ' This becomes True only through the Fail action, which then ends the loop.
        Dim bPromptVisible As Boolean = False
        For Each myWatchdogRule As BeltadorWatchdog.Rule In myCycle.WatchdogRules
            Dim bPass As Boolean = False
            sMessageForPrompt = ""
            If myWatchdogRule.Active Then
                For Each myLocation As BeltadorWatchdog.Location In myWatchdogRule.Locations
                    ' Each location starts out able to pass, and any later step may turn this off.
                    Dim bContinue = True
                    Dim myTable As DataservData.Table = AllBeltadorTables(myLocation.DataservTable)
                    Dim myCriterionCollection As New DataservData.CriterionCollection
                    If myTable IsNot Nothing Then
                        For Each myParameter As BeltadorWatchdog.Parameter In myLocation.Parameters
                            'default to true for each parameter, if we encounter scan item that doesn't exist, set to false and set error message
                            If myParameter.UsedInQuery Then
                                Dim bUsed As Boolean = False
                                For Each si As ScanItem In myScanItems
                                    ' The first outgoing scan item whose name matches is used. The
                                    ' type is uppercased before comparing, so "Outgoing" also
                                    ' matches.
                                    If si.Name = myParameter.ScanItem AndAlso si.Type.ToUpper = "OUTGOING" Then
                                        ' Each parameter adds an equality test on the table field
                                        ' of the same name, and all of them go into a single
                                        ' query.
                                        myCriterionCollection.Add(New DataservData.Criterion(myTable.Fields(myParameter.Name), DataservData.Criterion.CompareType.Equal, si.Value, Nothing))
                                        bUsed = True
                                        Exit For
                                    End If
                                Next
                                If bUsed = False Then
                                    'I don't think this parameter is able to be evaluated so trigger failure
                                    bContinue = False
                                    sMessage = "Outgoing Scan Item '" & myParameter.ScanItem & "' not found for Parameter '" & myParameter.Name & "'."
                                    AllBeltadorLog.AddLogItem(sMessage, LogItem.DataservEvents.WatchdogRuleEvaluationFailed, LogLevel.Info)
                                    sMessageForPrompt = String.Format("Watchdog check failed with message: '{0}', continue start anyway?", sMessage)
                                    ' The remaining parameters are not checked, and the partly
                                    ' built criteria are dropped because this location can no
                                    ' longer pass.
                                    Exit For
                                End If
                            End If
                        Next
                    Else
                        ' This branch handles a table name that the lookup returns as Nothing.
                        bContinue = False
                        sMessage = String.Format("Beltador Table in Watchdog Is Miss Configured. Check {0}.", myLocation.DataservTable)
                        AllBeltadorLog.AddLogItem(sMessage, LogItem.DataservEvents.WatchdogRuleEvaluationFailed, LogLevel.Info)
                        sMessageForPrompt = String.Format("Watchdog check failed with message: '{0}', continue start anyway?", sMessage)
                    End If

                    If bContinue Then
                        Dim myData As DataTable = Nothing

                        'execute query
                        AllBeltadorLog.AddLogItem(String.Format("Watchdog - Executing Query: Table Name '{0}', Criteria '{1}'", myTable.Name, myCriterionCollection.ToString), LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                        ' With no query parameters the whole table is read. Any SortDirection
                        ' other than exactly "ASC" sorts descending.
                        If myCriterionCollection.Count > 0 Then
                            myData = myTable.Database.GetData(myTable, myCriterionCollection, myLocation.SortField, If(myLocation.SortDirection = "ASC", ComponentModel.ListSortDirection.Ascending, ComponentModel.ListSortDirection.Descending))
                        Else
                            myData = myTable.Database.GetData(myTable, myLocation.SortField, If(myLocation.SortDirection = "ASC", ComponentModel.ListSortDirection.Ascending, ComponentModel.ListSortDirection.Descending))
                        End If
                        If myData Is Nothing Then
                            sMessage = "Failed to get data from table '" & myTable.Display & "' for Location '" & myLocation.Name & "' in Watchdog Rule '" & myWatchdogRule.RuleName & "'."
                            bContinue = False
                            ' With Ignore, no prompt text is stored, but bContinue is still False,
                            ' so this location does not pass. The rule-level failure handling
                            ' skips Ignore rules, so the start is not blocked.
                            If myWatchdogRule.Action <> BeltadorWatchdog.Rule.RuleActions.Ignore Then
                                AllBeltadorLog.AddLogItem(sMessage, LogItem.DataservEvents.WatchdogRuleEvaluationFailed, LogLevel.Info)
                                sMessageForPrompt = String.Format("Watchdog check failed with message: '{0}', continue start anyway?", sMessage)
                            Else
                                'The rule action is set to ignore, so ignore it.
                                AllBeltadorLog.AddLogItem(sMessage & "  Rule Action configured as 'Ignore', Rule will pass.", LogItem.DataservEvents.WatchdogRuleEvaluationFailed, LogLevel.Info)
                            End If
                        Else
                            'Lets dump the data set out into a file so we can use it in case of faulure debugging
                            Dim myDs As New DataSet
                            ' Copy gives a table that belongs to no DataSet, so adding it here
                            ' cannot conflict with a DataSet that myData may already belong to.
                            myDs.Tables.Add(myData.Copy)
                            ' The file name depends only on the rule, so each location of the same
                            ' rule overwrites the previous dump.
                            myDs.WriteXml([Global].Configuration.ConfigurationDataPath & "LastWatchdogQuery" & myWatchdogRule.RuleName & ".xml", XmlWriteMode.WriteSchema)

                            'now that we've retrieved the data, step through to see how many records match the criteria
                            For Each myCriterion As BeltadorWatchdog.WatchdogCriterion In myLocation.WatchdogCriteria
                                ' The order of the tests matters: NOTEXISTS first, then exact
                                ' EXISTS (a row count only), then anything else starting with
                                ' EXISTS. A NOTEXISTS criterion with zero rows leaves bContinue
                                ' unchanged. Text that matches none of the three is skipped.
                                If myCriterion.Criterion.ToUpper.StartsWith("NOTEXISTS") Then
                                    'criterion is not matching
                                    If myData.Rows.Count > 0 Then
                                        bContinue = Not ParseExistsCriterion(myData, myCriterion, myLocation, myScanItems)
                                    End If
                                ElseIf Trim(myCriterion.Criterion.ToUpper) = "EXISTS" Then
                                    'Confirm data returned 1 or more rows
                                    If myData.Rows.Count = 0 Then
                                        bContinue = False
                                        AllBeltadorLog.AddLogItem("Watchdog Check returned NO ROWS", LogItem.DataservEvents.WatchdogRuleEvaluationFailed, LogLevel.Info)
                                    End If
                                ElseIf myCriterion.Criterion.ToUpper.StartsWith("EXISTS") Then
                                    'criterion is matching.  Does the existing field matching the criterion?
                                    If myData.Rows.Count = 0 Then
                                        bContinue = False
                                        AllBeltadorLog.AddLogItem("Watchdog Check returned NO ROWS", LogItem.DataservEvents.WatchdogRuleEvaluationFailed, LogLevel.Info)
                                    Else
                                        bContinue = ParseExistsCriterion(myData, myCriterion, myLocation, myScanItems)
                                    End If
                                End If
                            Next

                        End If
                    End If

                    ' The locations are alternatives. For example, if the first location is
                    ' missing a scan item but the second returns rows for a plain "EXISTS"
                    ' criterion, the rule passes and the first failure is discarded.
                    If bContinue Then
                        'the location passed
                        bPass = True
                        Exit For
                    End If
                Next

            Else
                'the rule is inactive, do not evaluate anymore
            End If
            ' A pass clears any failure text left by earlier locations, so it is not recorded or
            ' returned.
            If bPass Then
                bResult = BeltadorWatchdog.Rule.RuleCheckStatus.Pass
                sMessage = ""
            End If
            ' myPrompt stays Nothing unless a prompt action runs, and this decides the BypassedBy
            ' value below.
            Dim myPrompt As PromptRequest = Nothing
            'Do we need to prompt to cancel startup? This is for FAIL and PROMPT actions.
            If bPass = False AndAlso myWatchdogRule.Active AndAlso myWatchdogRule.Action <> BeltadorWatchdog.Rule.RuleActions.Ignore Then
                bResult = BeltadorWatchdog.Rule.RuleCheckStatus.Fail
                If myWatchdogRule.Action = BeltadorWatchdog.Rule.RuleActions.Fail Then
                    bCanStart = False
                    ' The Fail action keeps the failure text from the last failed location. If
                    ' there is none, it uses the rule's configured prompt.
                    If sMessage = "" Then
                        sMessage = myWatchdogRule.Prompt
                    End If
                    'The fail action causes a prompt to display notifying user watchdog check failed and the send cancel needs to be fired.
                    bPromptVisible = True
                ElseIf myWatchdogRule.Action = BeltadorWatchdog.Rule.RuleActions.Prompt Then
                    bCanStart = False 'could be overwritten to True based on prompt response
                    AllBeltadorLog.AddLogItem(String.Format("Prompting for user input because of watchdog failure '{0}'", myWatchdogRule.RuleName), LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    ' The text from the failed location is preferred over the rule's prompt. Only
                    ' a Yes answer lifts the block and records Bypassed. Any other answer leaves
                    ' the status as Fail and ends the loop.
                    myPrompt = Await PromptForUserInput(myRequest, myCycle, If(Not String.IsNullOrEmpty(sMessageForPrompt), sMessageForPrompt, myWatchdogRule.Prompt), Prompt.PromptTypes.YesNo)
                    If myPrompt.Answer = Windows.Forms.DialogResult.Yes Then
                        'allow start of cycle, must be done in code so the outer loop
                        bCanStart = True
                        bResult = BeltadorWatchdog.Rule.RuleCheckStatus.Bypassed
                    End If
                ElseIf myWatchdogRule.Action = BeltadorWatchdog.Rule.RuleActions.PasswordPrompt Then
                    bCanStart = False 'could be overwritten to True based on prompt response
                    AllBeltadorLog.AddLogItem(String.Format("Prompting for user input because of watchdog failure '{0}'", myWatchdogRule.RuleName), LogItem.DataservEvents.Checkpoint, LogLevel.Info)
                    ' Same as the Prompt action, but it uses the password prompt type. The
                    ' prompt's User is recorded as BypassedBy.
                    myPrompt = Await PromptForUserInput(myRequest, myCycle, If(Not String.IsNullOrEmpty(sMessageForPrompt), sMessageForPrompt, myWatchdogRule.Prompt), Prompt.PromptTypes.PasswordYes_No)
                    If myPrompt.Answer = Windows.Forms.DialogResult.Yes Then
                        'allow start of cycle, must be done in code so the outer loop
                        bCanStart = True
                        bResult = BeltadorWatchdog.Rule.RuleCheckStatus.Bypassed
                    End If
                ElseIf myWatchdogRule.Action = BeltadorWatchdog.Rule.RuleActions.Fail_Notice Then
                    ' Same as Fail but without asking for a visible prompt.
                    bCanStart = False
                    If sMessage = "" Then
                        sMessage = myWatchdogRule.Prompt
                    End If
                    bPromptVisible = False
                End If
            End If
            'add log of event
            Try
                Dim myTableWatchDogResult As DataservData.Table
                myTableWatchDogResult = AllBeltadorTables("WatchdogResults")
                Dim sBy As String = "Not Required"
                If myPrompt IsNot Nothing Then
                    sBy = myPrompt.User
                End If
                If myTableWatchDogResult IsNot Nothing Then
                    ' A row is written only when the table is configured and also exists in the
                    ' system database. Otherwise the result goes unrecorded and nothing is
                    ' reported.
                    If BeltadorSystemDatabase.TableExists(myTableWatchDogResult.DatabaseName) Then
                        Dim myRow As DataRow = myTableWatchDogResult.ToDataTable.NewRow
                        ' The request GUID links each rule's row to this particular start attempt.
                        myRow("Cycle_GUID") = myRequest.GUID.ToString
                        myRow("RunDate") = Date.Now
                        myRow("RuleName") = myWatchdogRule.RuleName
                        myRow("RuleResult") = bResult.ToString
                        myRow("RuleMessage") = sMessage
                        myRow("BypassedBy") = sBy
                        myRow("Cycle_Name") = myCycle.Name
                        myTableWatchDogResult.Database.SetData(myTableWatchDogResult, Nothing, myRow, Nothing)
                    End If
                End If
            Catch ex As Exception
                ' A failure to record the result is only logged, so it never changes the outcome
                ' of the check.
                AllBeltadorLog.AddLogItem("Failure Adding Watchdog Record to WatchdogResult Table.", LogItem.DataservEvents.DatabaseWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
            ' Rules after a blocking one are neither evaluated nor recorded.
            If bCanStart = False Then
                'something failed, don't bother to process rules any further
                Exit For
            End If
        Next


        ' The status, message and prompt flag are those left by the last rule visited, which is
        ' the blocking rule when the loop ended early.
        Dim myresult As New SpecialResult(bResult, sMessage, bPromptVisible)
        Return myresult
    End Function

End Module
