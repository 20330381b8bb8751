Imports System.Threading
Imports AlveZa.Components.Tags

' Routines StartCycle and ResetAllCycles call and no piece holds.
Partial Module modResponse

    ''' <summary>
    ''' The reset after ResetAllCycles keeps clearing step numbers only while no cycle has
    ''' started again.
    ''' </summary>
    Private ReadOnly Property ShouldRun As Boolean
        Get
            Return AllRunningCycles.Count = 0
        End Get
    End Property

    ''' <summary>
    ''' Carrier model numbers carry a "-SER..." suffix in the recipes: the model itself when a
    ''' recipe has that name, else the first recipe named model-SER*, else the model unchanged.
    ''' </summary>
    Private Function ConvertCarrierModelNumber(model As Object) As String
        Dim sModel As String = CStr(model)
        If AllDataservRecipes(sModel) IsNot Nothing Then Return sModel
        For Each myRecipe As Recipe In AllDataservRecipes
            If myRecipe.Name.StartsWith(sModel & "-SER", StringComparison.OrdinalIgnoreCase) Then Return myRecipe.Name
        Next
        Return sModel
    End Function

    ''' <summary>
    ''' The operator who started the last cycle, kept in the SpecialStreams tag Operator for
    ''' parse statements and the HMIs.
    ''' </summary>
    Private Sub SaveOperatorToSettings(userName As String)
        AllDataservTaglist.AddOrUpdateIfNew(New Tag("Operator", "SpecialStreams", "N/A", Tag.Tag_Type.STR, -1, "", userName))
    End Sub

    ''' <summary>
    ''' Asks the operator, through the cycle's requester, for the runtime scan items named in
    ''' variableSources, waits for the answer and puts the values in the cycle's scan items.
    ''' False when the wait is cancelled or the cycle has no requester to ask.
    ''' </summary>
    Private Async Function VariableIncommingScanItemsAsync(myCycle As Cycle, variableSources As List(Of String), recipes As RecipeCollection, sDisplay As String, token As CancellationToken, machineName As String) As Task(Of Boolean)
        If myCycle.Request Is Nothing Then Return False
        Dim myPrompt As PromptRequest = Await PromptForUserInput_ScanItems(myCycle.Request, myCycle, variableSources, variableSources, "Enter Additional Scan Items")
        Do While myPrompt.Answer Is Nothing
            If token.IsCancellationRequested Then Return False
            Await Task.Delay(250)
        Loop
        For Each myScanItem As ScanItem In myCycle.ScanItems
            Dim myValue As PromptRequestDictionaryValue = Nothing
            If variableSources.Contains(myScanItem.VariableName) AndAlso myPrompt.Values.TryGetValue(myScanItem.VariableName, myValue) Then
                myScanItem.Value = myValue.Value
            End If
        Next
        AllDataservLog.AddLogItem("Runtime scan items entered on " & machineName & " for cycle " & myCycle.Name, LogItem.DataservEvents.Checkpoint, LogLevel.Info)
        myCycle.Machine.FireStreams(myCycle)
        Return True
    End Function

End Module
