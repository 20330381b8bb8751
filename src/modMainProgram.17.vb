' Mirrors each GPIB leak-detector device in GbipDeviceCollection into the global tag list so its
' readings can be addressed as "TAGGROUP::Inficon_<name>::TAG::<tag>" paths. On a pass where the
' shared bCreate flag is set, it builds one tag group per device along with its tags, and then
' clears the flag. On every pass it copies the raw field values into tags and records the age of
' the last read. For iGuide devices it also turns selected text readings into numeric, unit and
' progress tags.
#Region "Imports"

Imports System.Security.Cryptography
Imports System.Xml.Serialization

Imports DataservData
Imports BeltadorData.PlcData
Imports BeltadorData.DataHelper.Note
Imports DataservLog
Imports DataservLookup
Imports BeltadorManualOperations
Imports System.ServiceProcess
Imports System.Text.RegularExpressions
Imports AlveZa.BeltadorEngineGModuleMisc
Imports BeltadorData.XML_Helper
Imports BeltadorData.FileTemplate
Imports DataservSecurity
Imports DataservCommandLine
Imports DataservTranslation
Imports DataservSampling
Imports DataservNotification
Imports DataservScheduledTasks
Imports BeltadorLookup.Renderer
Imports BeltadorData.XML_Helper.Configuration
Imports DataservGraphics
Imports DataservNeighborhood
Imports DataservKeyComponent
Imports AlveZa.Components.DataList
Imports AlveZa.Components.Tags
Imports AlveZa.Components.NoteList
Imports AlveZa.Components.Graphics
Imports AlveZa.Components.HardwareModules

Imports BeltadorDesktopStream
Imports DataservCommunications
Imports DataservPLC.Device
Imports DataservPLC.PLC
Imports AlveZa.Components.HardwareModules.Listeners

#End Region

Partial Public Module modMainProgram

#Region "Global Variables"

#End Region

#Region "Support for Inficon devices"

    ''' <summary>
    ''' Runs once per refresh. Tags are created only on a pass where bCreate is True, and values are
    ''' written on every pass by resolving full tag paths through RegularExpression.Parse rather
    ''' than by holding tag references.
    ''' </summary>
    Private Sub AddInficonTags()
        Dim sCurrentTagName As String = ""
        ' Assigned only on a creation pass, so every use of it below sits inside a bCreate check.
        Dim oTagGroup As Components.Tags.TagGroup = Nothing
        Dim oTag As Components.Tags.Tag

        ' Each device gets its own group named "Inficon_" plus the device name, so two devices
        ' that share a name would resolve to the same tag paths.
        For Each oInficon As AbstractGbipDevice In GbipDeviceCollection
            Monitor_ParseBeltadorTags_Status(201)
            If (bCreate = True) Then
                Monitor_ParseBeltadorTags_Status(202)
                'create a tagname group, one per Inficon
                AllBeltadorTaglist.TagGroups.Add(New Components.Tags.TagGroup("Inficon_" & oInficon.Name, "INFICON::" & oInficon.Name, -1, ""))
                ' The group is fetched back by key after the Add so the new tags below go into the
                ' group instance that is stored in the list.
                oTagGroup = AllBeltadorTaglist.TagGroups.Item("Inficon_" & oInficon.Name)
                oTagGroup.Tags.Add(New Components.Tags.Tag("LastRead", oTagGroup.GroupName, "", Components.Tags.Tag.Tag_Type.Real, -1, "", Nothing))
            End If
            For Each oField As GbipDeviceField In oInficon.Fields
                Monitor_ParseBeltadorTags_Status(203)
                ' The full path is rebuilt for each field, and the same string is used to resolve
                ' the tag that receives the field value.
                sCurrentTagName = "TAGGROUP::Inficon_" & oInficon.Name & "::TAG::" & oField.TagName
                If (bCreate = True) Then
                    ' The Contains check stops a second field with the same TagName from adding a
                    ' duplicate tag.
                    If oTagGroup.Tags.Contains(oField.TagName) = False Then
                        oTagGroup.Tags.Add(New Components.Tags.Tag(oField.TagName, oTagGroup.GroupName, "", Components.Tags.Tag.Tag_Type.STR, -1, "", Nothing))
                    End If
                End If
                ' If the path does not resolve, which can happen on a later pass for a field that
                ' appeared after creation, the value is skipped without an error.
                Dim oTT As Object = RegularExpression.Parse(sCurrentTagName, Nothing)
                If oTT IsNot Nothing Then
                    Dim oT As Components.Tags.Tag = CType(oTT, Components.Tags.Tag)
                    If oT IsNot Nothing AndAlso oField IsNot Nothing Then
                        oT.Value = oField.Value
                    End If
                End If
                Monitor_ParseBeltadorTags_Status(204)
            Next
            Monitor_ParseBeltadorTags_Status(205)
            sCurrentTagName = "TAGGROUP::Inficon_" & oInficon.Name & "::TAG::LastRead"
            ' The cast is direct here, so a path that resolves to a non-Tag object would throw,
            ' unlike the field loop above.
            oTag = CType(RegularExpression.Parse(sCurrentTagName, Nothing), Components.Tags.Tag)
            If oTag IsNot Nothing Then
                ' Absolute elapsed milliseconds since the device's LastRead, so a LastRead
                ' slightly in the future still gives a positive age.
                oTag.Value = Math.Abs(DateTime.Now.Subtract(oInficon.LastRead).TotalMilliseconds)
            End If
            Monitor_ParseBeltadorTags_Status(206)
            ' Only the iGuide device type gets the derived numeric tags; other device types keep
            ' just their raw field tags and LastRead.
            Select Case oInficon.DeviceType
                Case BeltadorPLC.Device.Gbip_Devices.iGuide
                    Monitor_ParseBeltadorTags_Status(207)
                    If (bCreate = True) Then
                        Monitor_ParseBeltadorTags_Status(208)
                        oTagGroup.Tags.Add(New Components.Tags.Tag("InficonLiveReading_Numeric", oTagGroup.GroupName, "", Components.Tags.Tag.Tag_Type.Real, -1, "", Nothing))
                        ' Creates numeric tags for leak points 1 to 99, matching the fixed 1 To 99
                        ' loop that fills them below.
                        For cy As Integer = 1 To 99
                            oTagGroup.Tags.Add(New Components.Tags.Tag("InficonIGuideLeakRate_Point_" & cy.ToString & "_Numeric", oTagGroup.GroupName, "", Components.Tags.Tag.Tag_Type.Real, -1, "", Nothing))
                        Next
                        oTagGroup.Tags.Add(New Components.Tags.Tag("InficonIGuideCurrentPoint_Numeric", oTagGroup.GroupName, "", Components.Tags.Tag.Tag_Type.Real, -1, "", Nothing))
                        oTagGroup.Tags.Add(New Components.Tags.Tag("InficonIGuideCurrentPoint_Progress", oTagGroup.GroupName, "", Components.Tags.Tag.Tag_Type.Real, -1, "", Nothing))
                        oTagGroup.Tags.Add(New Components.Tags.Tag("InficonIGuideSniffPoints_Numeric", oTagGroup.GroupName, "", Components.Tags.Tag.Tag_Type.Real, -1, "", Nothing))
                        oTagGroup.Tags.Add(New Components.Tags.Tag("InficonIGuideGlobalLevel_Numeric", oTagGroup.GroupName, "", Components.Tags.Tag.Tag_Type.Real, -1, "", Nothing))
                        oTagGroup.Tags.Add(New Components.Tags.Tag("InficonIGuideGlobalTrigger_Numeric", oTagGroup.GroupName, "", Components.Tags.Tag.Tag_Type.Real, -1, "", Nothing))
                        oTagGroup.Tags.Add(New Components.Tags.Tag("InficonIGuideGlobalLevel_Units", oTagGroup.GroupName, "", Components.Tags.Tag.Tag_Type.STR, -1, "", Nothing))
                        oTagGroup.Tags.Add(New Components.Tags.Tag("InficonIGuideLeakRate_Point_Units", oTagGroup.GroupName, "", Components.Tags.Tag.Tag_Type.STR, -1, "", Nothing))
                        Monitor_ParseBeltadorTags_Status(209)
                    End If
                    ' The names without a suffix (InficonLiveReading,
                    ' InficonIGuideLeakRate_Point_N, and so on) are expected to be raw text field
                    ' tags from the device; the "_Numeric", "_Units" and "_Progress" names are the
                    ' derived tags created above.
                    Dim sTagNamePrefix As String = "TAGGROUP::Inficon_" & oInficon.Name & "::TAG::"
                    Monitor_ParseBeltadorTags_Status(210)
                    Dim tgTAG As Components.Tags.Tag = CType(RegularExpression.Parse(sTagNamePrefix & "InficonLiveReading", Nothing), Components.Tags.Tag)
                    Dim tgNumTAG As Components.Tags.Tag = CType(RegularExpression.Parse(sTagNamePrefix & "InficonLiveReading_Numeric", Nothing), Components.Tags.Tag)
                    If (Not tgTAG Is Nothing AndAlso Not tgTAG.Value Is Nothing) Then
                        ' Converts only when the first character is numeric. Empty text gives ""
                        ' from Mid, which is not numeric, so the result is -1. Val reads the
                        ' leading number, so "3.1E-06 mbar" gives 3.1E-06.
                        If IsNumeric(Mid(tgTAG.Value.ToString, 1, 1)) Then
                            tgNumTAG.Value = Val(tgTAG.Value)
                        Else
                            tgNumTAG.Value = -1
                        End If
                    Else
                        tgNumTAG.Value = -1
                    End If
                    'sets the leak points: InficonIGuideLeakRate_Point_1_Numeric to InficonIGuideLeakRate_Point_99_Numeric
                    Dim iIguidePoint As Integer = 0
                    ' A point whose text tag is missing or empty-valued gets -1, so unused points
                    ' up to 99 read as -1.
                    For iIguidePoint = 1 To 99
                        Monitor_ParseBeltadorTags_Status(211)
                        tgTAG = CType(RegularExpression.Parse(sTagNamePrefix & "InficonIGuideLeakRate_Point_" & iIguidePoint.ToString, Nothing), Components.Tags.Tag)
                        tgNumTAG = CType(RegularExpression.Parse(sTagNamePrefix & "InficonIGuideLeakRate_Point_" & iIguidePoint.ToString & "_Numeric", Nothing), Components.Tags.Tag)
                        If (Not tgTAG Is Nothing AndAlso Not tgTAG.Value Is Nothing) Then
                            ' Text beginning with "E" is stored as -1 instead of being passed to
                            ' Val.
                            If (tgTAG.Value Is Nothing OrElse tgTAG.Value.ToString.StartsWith("E")) Then
                                tgNumTAG.Value = -1
                            Else
                                tgNumTAG.Value = Val(tgTAG.Value)
                                ' Units are taken from point 1 only and shared by all points, so
                                ' they update only while point 1 holds a non-"E" reading.
                                If iIguidePoint = 1 Then
                                    Dim oUnits As Object = RegularExpression.Parse(sTagNamePrefix & "InficonIGuideLeakRate_Point_Units", Nothing)
                                    If Not oUnits Is Nothing AndAlso TypeOf oUnits Is Components.Tags.Tag Then
                                        Dim sTemp As String = tgTAG.Value.ToString
                                        If sTemp.Contains(" ") Then
                                            ' Takes the second space-separated token. For example,
                                            ' "2.5E-07 mbar l/s" gives "mbar", and text with no
                                            ' space leaves the previous units unchanged.
                                            CType(oUnits, Components.Tags.Tag).Value = Split(sTemp, " ")(1)
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            tgNumTAG.Value = -1
                        End If
                        Monitor_ParseBeltadorTags_Status(212)
                    Next
                    Monitor_ParseBeltadorTags_Status(213)
                    tgTAG = CType(RegularExpression.Parse(sTagNamePrefix & "InficonIGuideGlobalLevel", Nothing), Components.Tags.Tag)
                    tgNumTAG = CType(RegularExpression.Parse(sTagNamePrefix & "InficonIGuideGlobalLevel_Numeric", Nothing), Components.Tags.Tag)

                    ' Same rule as the leak points: a missing value or text starting with "E"
                    ' gives -1. Otherwise Val is stored and the units come from the second token.
                    If (Not tgTAG Is Nothing AndAlso Not tgTAG.Value Is Nothing) Then
                        If (tgTAG.Value Is Nothing OrElse tgTAG.Value.ToString.StartsWith("E")) Then
                            tgNumTAG.Value = -1
                        Else
                            tgNumTAG.Value = Val(tgTAG.Value)
                            Dim tUnits As Components.Tags.Tag = CType(RegularExpression.Parse(sTagNamePrefix & "InficonIGuideGlobalLevel_Units", Nothing), Components.Tags.Tag)
                            Dim sTemp As String = tgTAG.Value.ToString
                            If sTemp.Contains(" ") Then
                                tUnits.Value = Split(sTemp, " ")(1)
                            End If
                        End If
                    Else
                        tgNumTAG.Value = -1
                    End If

                    Monitor_ParseBeltadorTags_Status(213)
                    Monitor_ParseBeltadorTags_Status(214)
                    ' Global trigger follows the same conversion rules but has no units tag.
                    tgTAG = CType(RegularExpression.Parse(sTagNamePrefix & "InficonIGuideGlobalTrigger", Nothing), Components.Tags.Tag)
                    tgNumTAG = CType(RegularExpression.Parse(sTagNamePrefix & "InficonIGuideGlobalTrigger_Numeric", Nothing), Components.Tags.Tag)
                    If (Not tgTAG Is Nothing AndAlso Not tgTAG.Value Is Nothing) Then
                        If (tgTAG.Value Is Nothing OrElse tgTAG.Value.ToString.StartsWith("E")) Then
                            tgNumTAG.Value = -1
                        Else
                            tgNumTAG.Value = Val(tgTAG.Value)
                        End If
                    Else
                        tgNumTAG.Value = -1
                    End If
                    Monitor_ParseBeltadorTags_Status(215)
                    Monitor_ParseBeltadorTags_Status(216)

                    tgTAG = CType(RegularExpression.Parse(sTagNamePrefix & "InficonIGuideSniffPoints", Nothing), Components.Tags.Tag)
                    tgNumTAG = CType(RegularExpression.Parse(sTagNamePrefix & "InficonIGuideSniffPoints_Numeric", Nothing), Components.Tags.Tag)
                    ' Unlike the other values, sniff points default to 1 rather than -1 when
                    ' missing or when the text starts with "E".
                    If (Not tgTAG Is Nothing AndAlso Not tgTAG.Value Is Nothing) Then
                        If (tgTAG.Value Is Nothing OrElse tgTAG.Value.ToString.StartsWith("E")) Then
                            tgNumTAG.Value = 1
                        Else
                            tgNumTAG.Value = Val(tgTAG.Value)
                        End If
                    Else
                        tgNumTAG.Value = 1
                    End If
                    Monitor_ParseBeltadorTags_Status(217)
                    Monitor_ParseBeltadorTags_Status(218)

                    ' This block must run after the sniff-points block, because it reads
                    ' InficonIGuideSniffPoints_Numeric as set on this same pass.
                    tgTAG = CType(RegularExpression.Parse(sTagNamePrefix & "InficonIGuideCurrentPoint", Nothing), Components.Tags.Tag)
                    tgNumTAG = CType(RegularExpression.Parse(sTagNamePrefix & "InficonIGuideCurrentPoint_Numeric", Nothing), Components.Tags.Tag)
                    Dim tgProgress As Components.Tags.Tag = CType(RegularExpression.Parse(sTagNamePrefix & "InficonIGuideCurrentPoint_Progress", Nothing), Components.Tags.Tag)
                    ' A missing reading or text starting with "E" gives current point 1 and
                    ' progress 0.
                    If (Not tgTAG Is Nothing AndAlso Not tgTAG.Value Is Nothing) Then
                        If (tgTAG.Value Is Nothing OrElse tgTAG.Value.ToString.StartsWith("E")) Then
                            tgNumTAG.Value = 1
                            tgProgress.Value = 0
                        Else
                            Dim number As Double = Val(tgTAG.Value)
                            tgNumTAG.Value = number
                            ' A current point of 0 sets progress to the full sniff-point count.
                            ' For example, with 12 sniff points, "0" gives a progress of 12.
                            If (number = 0) Then
                                tgProgress.Value = CType(RegularExpression.Parse(sTagNamePrefix & "InficonIGuideSniffPoints_Numeric", Nothing), Components.Tags.Tag).Value
                            Else
                                ' Progress counts completed points, so current point "3" gives a
                                ' progress of 2.
                                tgProgress.Value = number - 1
                            End If
                        End If
                    Else
                        tgNumTAG.Value = 1
                        tgProgress.Value = 0
                    End If
                    Monitor_ParseBeltadorTags_Status(219)
            End Select
        Next

        ' Cleared only after every device has been processed, so all groups and tags are created
        ' in a single pass and later calls only update values.
        bCreate = False
        Monitor_ParseBeltadorTags_Status(220)
    End Sub

#End Region


End Module
