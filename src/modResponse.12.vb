' Decides whether a cycle passes its watchdog rules before it starts, and returns the outcome with
' the start flags the caller needs. A plugin may decide the rules first. Otherwise the built-in
' PerformWatchdogCheck evaluates them. Every plugin is then told the final status. A failed result
' marks the cycle as not started, may notify clients, and sends an error response through the
' Ellazo interface.
Imports DataservCycle
Imports DataservData
Imports DataservNeighborhood
Imports DataservPlugin
Imports DataservWatchdog
Imports AlveZa.DataServSystemVariables
Imports AlveZa.Components.Tags
Imports AlveZa.Components.Communications
Imports DataservLog
Imports DataservPLC
Imports AlveZa.ExceptionManager

Partial Module modResponse

#Region "PerformWatchDogCheck"
    ''' <summary>
    '''   This Function Performs the Watchdog Check for a particular cycle
    ''' </summary>
    ''' <param name="shouldRunWatchdog"></param>
    ''' <param name="CurrentCycle"></param>
    ''' <param name="bPassedWatchdogRules"></param>
    ''' <param name="sResponse"></param>
    ''' <param name="myRequest"></param>
    ''' <param name="myScanItems"></param>
    ''' <returns></returns>
    Private Async Function PerformWatchdogCycleCheck(ByVal shouldRunWatchdog As Boolean, ByVal CurrentCycle As DataservCycle.Cycle, ByVal bPassedWatchdogRules As SpecialResult, ByVal sResponse As String,
myRequest As Components.Communications.Request, ByVal myScanItems As ScanItemCollection) As Task(Of Tuple(Of SpecialResult, Boolean, String, Boolean, Boolean))
        ' These defaults are returned unchanged when the rules pass, are unevaluated, or are
        ' skipped.
        Dim didNotStartBecauseFailedWatchdogConditions As Boolean = False
        Dim didNotStartBecauseFailedWatchdogConditionsMessage As String = ""
        Dim bMayExecutePreStart As Boolean = True
        Dim bStartNow As Boolean = False

        Try
            If shouldRunWatchdog = True Then
                Dim watchdogCheckStatus As Rule.RuleCheckStatus = Rule.RuleCheckStatus.Unevaluated
                Dim prompt As Boolean = False
                Dim aResult As Object = Nothing

                ' The filter calls OnWatchdogProcessed on each plugin until one returns something
                ' other than Unevaluated; aResult and prompt are shared ByRef targets filled by
                ' that call.
                Dim pluginFilter = Function(p) Not p.OnWatchdogProcessed(CurrentCycle.WatchdogRules, aResult, prompt) = Rule.RuleCheckStatus.Unevaluated
                Dim pi As AbstractPlugin = PluginManager.Plugins.FirstOrDefault(pluginFilter)
                If pi IsNot Nothing Then
                    ' The chosen plugin is called a second time, wrapped in HandlePluginErrors,
                    ' and only this second answer is kept.
                    watchdogCheckStatus = HandlePluginErrors(pi, Function() pi.OnWatchdogProcessed(CurrentCycle.WatchdogRules, aResult, prompt))
                    If watchdogCheckStatus <> Rule.RuleCheckStatus.Unevaluated Then
                        bPassedWatchdogRules = New SpecialResult(watchdogCheckStatus, aResult, prompt)
                    End If
                End If

                ' Falls back to the built-in check when no plugin decided or the passed-in result
                ' is still Unevaluated.
                If bPassedWatchdogRules Is Nothing OrElse bPassedWatchdogRules.Result = Rule.RuleCheckStatus.Unevaluated Then
                    bPassedWatchdogRules = Await PerformWatchdogCheck(myScanItems, CurrentCycle, sResponse, myRequest)
                End If
                ' Runs after either path, so every plugin sees the final status even if another
                ' plugin decided it.
                PluginManager.Plugins.ForEach(Sub(p) HandlePluginErrors(p, Sub() p.OnWatchdogFinished(bPassedWatchdogRules.Result)))
            Else
                ' A skipped watchdog yields Unevaluated, so the Fail branch below is not taken.
                bPassedWatchdogRules = New SpecialResult(Rule.RuleCheckStatus.Unevaluated, "", False)
            End If
        Catch ex As Exception
            AllDataservLog.AddLogItem("Watchdog Error", LogItem.DataservEvents.WatchdogRuleEvaluationFailed, ex.Message, ex.StackTrace, LogLevel.Info)
            ' Prompt is True here, so a rule-evaluation exception also notifies all clients below.
            bPassedWatchdogRules = New SpecialResult(Rule.RuleCheckStatus.Fail, "Error Processing Rules", True)
        End Try

        sResponse = bPassedWatchdogRules.Message
        CurrentCycle.WatchdogStatus = bPassedWatchdogRules.Result
        If bPassedWatchdogRules.Result = Rule.RuleCheckStatus.Fail Then
            didNotStartBecauseFailedWatchdogConditionsMessage = String.Format("Did Not Start {0} - Because it failed watchdog conditions.", CurrentCycle.Name)
            bMayExecutePreStart = False
            ' Both start flags are set this way on failure.
            bStartNow = True
            If bPassedWatchdogRules.Prompt Then NotifyAllClients("Could not start cycle '" & CurrentCycle.Name & "' because it failed watchdog conditions." & vbNewLine & bPassedWatchdogRules.Message)
            Try
                ' A recipe such as "RECIPE::Wash" becomes "Wash". An empty Circuits collection
                ' throws, which the Catch below logs.
                Dim recipeName As String = Replace(CurrentCycle.Circuits(0).Recipe, "RECIPE::", "")
                Ellazo_ECS_AAS_RespondError(myRequest, recipeName)
            Catch ex As Exception
                AllDataservLog.AddLogItem("Error responding error to ellazo interface.", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
            End Try
            didNotStartBecauseFailedWatchdogConditions = True
        End If

        ' The tuple order is result, not-started flag, message, may-pre-start, start-now; callers
        ' rely on this order.
        Return New Tuple(Of SpecialResult, Boolean, String, Boolean, Boolean)(bPassedWatchdogRules, didNotStartBecauseFailedWatchdogConditions, didNotStartBecauseFailedWatchdogConditionsMessage, bMayExecutePreStart, bStartNow)
    End Function

#End Region

End Module
