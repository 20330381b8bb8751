' Carries out manual operations against PLC tag groups and devices, and answers a request for
' critical configuration issues. For a write, CompileTaggroupCollection turns the operation's
' group and tag identifiers into parsed objects. RunManualOperation_PLCWrite then copies each
' input field's value onto the matching tag or prompt request, writes whole groups through their
' PLC, and finally regroups the individually listed tags by group name and writes them by source
' type. The module-wide objSyncLock makes parsing and cloning happen one call at a time. The
' differential helpers build groups or lists holding only tags whose values changed since an
' earlier snapshot.
Imports DataservCommandLine
Imports DataservData
Imports DataservNotification
Imports DataservComponents.SnifferTests
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.ServiceProcess
Imports AlveZa.Components.Communications
Imports AlveZa.Global
Imports AlveZa.Components.Tags
Imports AlveZa.Components.Engine
Imports DataservKeyComponent
Imports DataservAdministration
Imports DataservPLC
Imports DataservWatchdog
Imports DataservLog
Imports DataservComponents
Imports DataservImport
Imports DataservCustomizations
Imports DataservCommunications
Imports System.Collections.ObjectModel
Imports System.Reflection
Imports DataservFileTemplate
Imports DataservLookup
Imports DataservAnalytics
Imports System.Data.SqlClient
Imports DataservSampling
Imports DataservCycle
Imports BeltadorTag
Imports System.Data.Common
Imports DataservScheduledTasks
Imports DataservSecurity
Imports DataservOptionCodes
Imports DataservPlugin
Imports DataservEngineerTools
Imports DataservEnvironment
Imports DataservHybridUI
Imports DataservMessaging
Imports DataservParseEngine
Imports DataservNeighborhood
Imports DataservTetraCOMM
Imports DataservAutoDiscovery
Imports BeltadorManualOperations
Imports System.Net.NetworkInformation
Imports BeltadorDesktopStream
Imports System.Security.Cryptography
Imports DataservTranslation
Imports System.ComponentModel

Partial Module modResponse

	''' <summary>
	''' Lock shared by every CompileTaggroupCollection call, so that RegularExpression.Parse and
	''' Clone on identifiers run one at a time even when operations run on several threads.
	''' </summary>
	Dim objSyncLock As New Object

#Region "Command Response"

	''' <summary>
	''' Holds a rule check status, a message and a prompt flag. All three are set once in the
	''' constructor and exposed read-only.
	''' </summary>
	Private Class SpecialResult
		Private bResult As BeltadorWatchdog.Rule.RuleCheckStatus
		Private sResult As String
		Private bPrompt As Boolean
		ReadOnly Property Prompt As Boolean
			Get
				Return bPrompt
			End Get
		End Property
		Public Sub New(res As BeltadorWatchdog.Rule.RuleCheckStatus, message As String, prompt As Boolean)
			bResult = res : sResult = message : bPrompt = prompt
		End Sub
		ReadOnly Property Result As BeltadorWatchdog.Rule.RuleCheckStatus
			Get
				Return bResult
			End Get
		End Property
		ReadOnly Property Message As String
			Get
				Return sResult
			End Get
		End Property
	End Class

#End Region

#Region "ManualOperations"

	''' <summary>
	''' Walks the text, copying literal text up to each "%%" and treating everything up to the next
	''' "%%" as an insert of the form THIS.name. Example: "ab%%THIS.GUID%%cd" becomes "ab" plus the
	''' operation's CommandGUID plus "cd". Any other leading keyword, an unknown field or a
	''' non-input field throws, so the whole expansion fails.
	''' </summary>
	Private Function ParseManualOperationMetaInserts(sBaseText As String, myOperation As Operation) As String
		Dim sNewText As New Text.StringBuilder("")
		Dim iBeginPosition As Integer = 1
		Do Until sBaseText.Length = 0
			Dim nInsertBegin As Integer = sBaseText.IndexOf("%%")
			If nInsertBegin = -1 Then
				sNewText.Append(sBaseText)
				sBaseText = ""
			Else
				' IndexOf is zero-based and Mid is one-based, and iBeginPosition stays 1. In
				' "ab%%…", IndexOf gives 2 and Mid(s,1,2) copies exactly "ab". Mid(s,5,len-4) then
				' drops the two marker characters.
				sNewText.Append(Mid(sBaseText, iBeginPosition, nInsertBegin - iBeginPosition + 1))
				sBaseText = Mid(sBaseText, nInsertBegin + 3, sBaseText.Length - nInsertBegin - 2)
				Dim nInsertEnd As Integer = sBaseText.IndexOf("%%")
				Dim sInsertText As String = Mid(sBaseText, 1, nInsertEnd)
				sBaseText = Mid(sBaseText, nInsertEnd + 3, sBaseText.Length - nInsertEnd - 2)
				Dim sParts() As String = Split(sInsertText, ".")
				Dim sValue As String = ""
				If sParts(0).ToUpper = "THIS" Then
					Select Case sParts(1).ToUpper
						Case "GUID"
							sValue = myOperation.CommandGUID
						Case Else
							If Not myOperation.OperationFields(sParts(1)) Is Nothing Then
								If myOperation.OperationFields(sParts(1)).Direction = OperationField.OperationFieldDirection.Input Then
									' An input field contributes its value with a "LITERAL::"
									' prefix. Output fields are rejected.
									sValue = "LITERAL::" & myOperation.OperationFields(sParts(1)).Value.ToString
								Else
									Throw New InvalidOperationException("Ony INPUT parameters can be used as PARSE PHRASE inserts.")
								End If
							Else
								Throw New InvalidOperationException("The PARSE PHRASE '" & sInsertText & "' could not be evaluated.")
							End If
					End Select
				Else
					Throw New NotImplementedException("Only the 'THIS' insert keyword is currently supported.")
				End If
				sNewText.Append(sValue)
			End If
		Loop
		Return sNewText.ToString
	End Function

	''' <summary>
	''' Returns True when every step succeeds. Otherwise it puts a reason in sMessage and returns
	''' False, stopping at the first failure. Field values are all resolved before any device write,
	''' so an unresolved destination writes nothing at all.
	''' </summary>
	Public Function RunManualOperation_PLCWrite(ByRef sMessage As String, myOperation As Operation) As Boolean
		Dim bSuccess As Boolean = True
		Dim tgWrite As TagGroupCollection = Nothing
		Dim tWrite As TagCollection = Nothing
		CompileTaggroupCollection(myOperation, tgWrite, tWrite)
		AllBeltadorLog.AddLogItem("Write Tag Group Collection Compiled for Manual Operation, Length = " & tgWrite.Count & " There are " & tWrite.Count & " individual tags.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
		Dim sDesignator As String = ""
		' Only input fields with a non-empty Destination are applied. Whole groups are searched
		' first, matching Destination against "TAGGROUP::<group>::TAG::<name>", and the first
		' match takes the value.
		For Each OF1 As OperationField In myOperation.OperationFields
			If OF1.Direction = OperationField.OperationFieldDirection.Input Then
				If OF1.Destination <> "" Then
					Dim tPresent As Tag = Nothing
					For Each tgCheck As TagGroup In tgWrite
						sDesignator = "TAGGROUP::" & tgCheck.GroupName & "::TAG::"
						tPresent = TagInCollection(tgCheck.Tags, OF1.Destination, sDesignator)
						If Not tPresent Is Nothing Then
							tPresent.Value = OF1.Value
							Exit For
						End If
					Next
					If tPresent Is Nothing Then
						' Fallback to the individually listed tags. Each pass searches all of
						' tWrite using the prefix built from the current tag's group name. The
						' outer loop therefore supplies the candidate group names to try.
						For Each tg As Tag In tWrite.Values
							sDesignator = "TAGGROUP::" & tg.GroupName & "::TAG::"
							tPresent = TagInCollection(tWrite, OF1.Destination, sDesignator)
							If Not tPresent Is Nothing Then
								tPresent.Value = OF1.Value
								AllBeltadorLog.AddLogItem("Setting value of tag '" & tPresent.ToString & "' to '" & tPresent.Value.ToString & "' for writing.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
								Exit For
							End If
						Next
					End If
					If tPresent Is Nothing Then
						Dim bProcessed As Boolean = False
						' A destination that matches no tag may still name a prompt request. The
						' field value becomes the prompt's User when the field Source is "User"
						' (case-insensitive), and its Answer otherwise. Dictionary-value prompts
						' receive it as Value.
						If OF1.Destination.StartsWith("PROMPTREQUEST") Then
							Dim oPrompt As Object = RegularExpression.Parse(OF1.Destination, Nothing)
							If TypeOf (oPrompt) Is PromptRequest Then
								If OF1.Source.Equals("User", StringComparison.CurrentCultureIgnoreCase) Then
									CType(oPrompt, PromptRequest).User = OF1.Value
								Else
									CType(oPrompt, PromptRequest).Answer = OF1.Value
								End If
								bProcessed = True
							ElseIf TypeOf (oPrompt) Is PromptRequestDictionaryValue Then
								CType(oPrompt, PromptRequestDictionaryValue).Value = OF1.Value
								bProcessed = True
							End If
						ElseIf OF1.Destination.StartsWith("TAGGROUP::FLOWMETER") Then
						End If
						' Any destination left unresolved ends the field loop with an error. That
						' includes FLOWMETER destinations, whose branch sets nothing.
						If Not bProcessed Then
							bSuccess = False
							sMessage = "No Tag Found for Identifier '" & OF1.Destination & "', Command Aborted"
							Exit For
						End If
					End If
				End If
			End If
		Next
		If bSuccess Then
			For Each tg As TagGroup In tgWrite
				' Each whole group goes to the PLC its GroupSource parses to. A nonzero result is
				' treated as an error number and stops further group writes.
				Dim plcTarget As PLC = RegularExpression.Parse(tg.GroupSource, Nothing)
				Dim result As Integer = plcTarget.SetTagGroup(tg)
				AllBeltadorLog.AddLogItem("Group '" & tg.GroupName & "' written, contains " & tg.Tags.Count.ToString & " tags, result = '" & result.ToString & "'", LogItem.DataservEvents.Checkpoint, LogLevel.Info)
				If result <> 0 Then
					bSuccess = False
					sMessage = "Error Number '" & result.ToString & "' Writing Tag Group '" & tg.GroupName & "'"
					Exit For
				End If
			Next
		End If
		If bSuccess Then
			' Individual tags are regrouped by group name into fresh TagGroups built with poll
			' frequency 0. This lets each source receive one write per group rather than one per
			' tag where it supports it.
			Dim dicTg As New Dictionary(Of String, TagGroup)
			For Each tgInfo As Tag In tWrite.Values
				Dim tgSource As TagGroup = AllBeltadorTaglist.TagGroups(tgInfo.GroupName)
				Dim oMe As Object = RegularExpression.Parse(tgSource.GroupSource, Nothing)
				' Groups named DATASERVTAGS, or groups whose source does not parse to an object,
				' are updated in the in-memory tag list. They still pass through the write loop
				' below, where result stays 0.
				If tgInfo.GroupName.StartsWith("DATASERVTAGS") OrElse oMe Is Nothing Then
					AllBeltadorTaglist.TagGroups(tgInfo.GroupName).Tags(tgInfo.Name).Value = tgInfo.Value
				End If
				If Not dicTg.ContainsKey(tgInfo.GroupName) Then
					Dim tgNew As New TagGroup(tgInfo.GroupName, AllBeltadorTaglist.TagGroups(tgInfo.GroupName).GroupSource, 0, "")
					dicTg.Add(tgNew.GroupName, tgNew)
				End If
				dicTg(tgInfo.GroupName).Tags.Add(tgInfo)
			Next
			For Each tgw As TagGroup In dicTg.Values
				Dim oEntity As Object = RegularExpression.Parse(tgw.GroupSource, Nothing)
				Dim result As Integer
				' PLC sources take the regrouped set in a single call. AbstractGbipDevice sources
				' are written tag by tag until the first nonzero result. Any other parsed type
				' leaves result at 0 and counts as success.
				If TypeOf (oEntity) Is PLC Then
					result = CType(oEntity, PLC).SetTagGroup(tgw)
				ElseIf TypeOf (oEntity) Is BeltadorPLC.Device.AbstractGbipDevice Then
					For Each t As Tag In tgw.Tags.Values
						result = CType(oEntity, BeltadorPLC.Device.AbstractGbipDevice).WriteTag(t)
						If result <> 0 Then Exit For
					Next
				End If
				If result <> 0 Then
					bSuccess = False
					sMessage = "Error Number '" & result.ToString & "' Writing Tag Group '" & tgw.GroupName & "'"
					Exit For
				End If
			Next
		End If
		Return bSuccess
	End Function

	''' <summary>
	''' Blocks the calling thread for a fixed 2.5 seconds. It always returns True and leaves
	''' sMessage unchanged.
	''' </summary>
	Public Function RunManualOperation_Delay(ByRef sMessage As String, myOperation As Operation) As Boolean
		Dim bSuccess As Boolean = True
		Thread.Sleep(2500)
		Return bSuccess
	End Function

	''' <summary>
	''' Linear search returning the first tag whose prefix plus Name equals sIdentifier, or Nothing
	''' when none does.
	''' </summary>
	Private Function TagInCollection(ByVal tcTags As TagCollection, ByVal sIdentifier As String, ByVal sPrefix As String) As Tag
		Dim tFound As Tag = Nothing
		For Each tTag As Tag In tcTags.Values
			If sPrefix & tTag.Name = sIdentifier Then
				tFound = tTag
				Exit For
			End If
		Next
		Return tFound
	End Function

	''' <summary>
	''' Selects the read lists for PLCRead operations and the write lists for PLCWrite operations.
	''' Any other type yields empty collections. Both ByRef outputs are replaced with new
	''' collections on every call, so callers can rely on them being non-null.
	''' </summary>
	Private Sub CompileTaggroupCollection(ByVal myOperation As Operation, ByRef tgTagGroup As TagGroupCollection, ByRef tTag As TagCollection)
		Dim sTagGroupList() As String = Nothing
		Dim sTagList() As String = Nothing
		If myOperation.Type = Operation.OperationType.PLCRead Then
			If Not myOperation.ReadTagGroups Is Nothing Then sTagGroupList = myOperation.ReadTagGroups
			If Not myOperation.ReadTags Is Nothing Then sTagList = myOperation.ReadTags
		ElseIf myOperation.Type = Operation.OperationType.PLCWrite Then
			If Not myOperation.WriteTagGroups Is Nothing Then sTagGroupList = myOperation.WriteTagGroups
			If Not myOperation.WriteTags Is Nothing Then sTagList = myOperation.WriteTags
		End If
		tgTagGroup = New TagGroupCollection
		tTag = New TagCollection
		If Not sTagGroupList Is Nothing Then
			For i = 0 To sTagGroupList.Length - 1
				SyncLock objSyncLock
					tgTagGroup.Add(Clone(RegularExpression.Parse(sTagGroupList(i), Nothing)))
				End SyncLock
			Next
		End If
		If Not sTagList Is Nothing Then
			For i = 0 To sTagList.Length - 1
				' PROMPTREQUEST identifiers are skipped here. RunManualOperation_PLCWrite resolves
				' them through the field Destination instead.
				If Not sTagList(i).StartsWith("PROMPTREQUEST") Then
					SyncLock objSyncLock
						Dim oNew As Object = Clone(RegularExpression.Parse(sTagList(i), Nothing))
						' Tag identifiers that parse to Nothing are dropped, whereas group
						' identifiers above are added without that check.
						If Not oNew Is Nothing Then tTag.Add(oNew)
					End SyncLock
				End If
			Next
		End If
	End Sub

	''' <summary>
	''' With no previous group, the same tg instance is returned. Otherwise a new group holds new
	''' Tag objects only for tags missing from the previous group or whose value changed. Example:
	''' current {A=1, B=2} against previous {A=1, B=3} gives a group containing only B=2.
	''' </summary>
	Private Function GetDifferentialTaggroup(ByRef tg As TagGroup, tgPrevious As TagGroup) As TagGroup
		Dim tgNew As New TagGroup(tg.GroupName, tg.GroupSource, tg.PollFrequency, tg.DesignatorPrefix)
		If ReferenceEquals(tgPrevious, Nothing) Then
			Return tg
		Else
			For Each tCurrent As Tag In tg.Tags.Values
				Dim tLastRead As Tag = tgPrevious.Tags.Get(tCurrent.Name)
				If tLastRead Is Nothing Then
					Dim tNew As New Tag(tCurrent.Name, tCurrent.GroupName, tCurrent.Source, tCurrent.Type, tCurrent.BitPosition, "", Nothing)
					tNew.Value = tCurrent.Value
					tgNew.Tags.Add(tNew)
				Else
					' Colors are compared by ARGB value because Color equality also compares the
					' color's name. A named Red and an ARGB-built red would otherwise count as a
					' change.
					If TypeOf (tCurrent.Value) Is Drawing.Color Then
						If CType(tCurrent.Value, Drawing.Color).ToArgb <> CType(tLastRead.Value, Drawing.Color).ToArgb Then
							Dim tNew As New Tag(tCurrent.Name, tCurrent.GroupName, tCurrent.Source, tCurrent.Type, tCurrent.BitPosition, "", Nothing)
							tNew.Value = tCurrent.Value
							tgNew.Tags.Add(tNew)
						End If
					Else
						Dim tCheck As Tag = tLastRead
						' Other values use late-bound <>, so the comparison follows the runtime
						' types of the two values.
						If ReferenceEquals(tCheck, Nothing) OrElse tCurrent.Value <> tCheck.Value Then
							Dim tNew As New Tag(tCurrent.Name, tCurrent.GroupName, tCurrent.Source, tCurrent.Type, tCurrent.BitPosition, "", Nothing)
							tNew.Value = tCurrent.Value
							tgNew.Tags.Add(tNew)
						End If
					End If
				End If
			Next
			Return tgNew
		End If
	End Function

	''' <summary>
	''' The body has no statements, so the function returns Nothing for every input.
	''' </summary>
	Private Function GetDifferentialTagGroupByOrderedList(ByRef tg As TagGroup, tgPrevious As TagGroup) As TagGroup

	End Function

	''' <summary>
	''' With no previous list, the same tl instance is returned. Otherwise each group is diffed in
	''' parallel against the previous group of the same name. Every group is added, even one with no
	''' changed tags.
	''' </summary>
	Private Function GetDifferentialTaglist(ByRef tl As TagList, tlPrevious As TagList) As TagList
		Dim tlWriteFilter As New TagList
		If ReferenceEquals(tlPrevious, Nothing) Then
			Return tl
		Else
			Parallel.ForEach(tl.TagGroups.Cast(Of TagGroup)(),
				Sub(tg As TagGroup)
					Dim tgTempWrite As TagGroup = GetDifferentialTaggroup(tg, tlPrevious(tg.GroupName))
					' The lock is needed because several parallel iterations add to the same
					' TagList. The order of groups in the result follows completion order, not
					' input order.
					SyncLock tlWriteFilter
						tlWriteFilter.Add(tgTempWrite)
					End SyncLock
				End Sub)
		End If
		Return tlWriteFilter
	End Function

#End Region

	''' <summary>
	''' Replies with the configuration issues serialized to Base64, labelled with their runtime type
	''' name and version "1.0". On any exception it sends a bad-command reply instead and logs the
	''' exception message and stack trace.
	''' </summary>
	Private Sub RespondCriticalConfigurationIssues(myRequest As Object)
		Try
			RespondSerializedObject(myRequest, SerializeToBase64(AllBeltadorConfigurationIssues), AllBeltadorConfigurationIssues.GetType.ToString, "1.0", False)
		Catch ex As Exception
			RespondBadCommand(myRequest, "Error Processing Critical Configurations, See Log for Details.")
			AllBeltadorLog.AddLogItem("Error Processing Critical Configurations.", LogItem.DataservEvents.ResponseFailed, ex.Message, ex.StackTrace, LogLevel.Info)
		End Try
	End Sub

End Module
