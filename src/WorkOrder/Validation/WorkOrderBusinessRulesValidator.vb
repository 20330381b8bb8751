' Checks a deserialized work order definition against rules beyond the schema: it must have an id
' and at least one page, a trigger value needs a trigger tag, element ids must be unique, and
' select elements need a source of options. Validate walks every element of every page once. It
' feeds each element to RegisterId with one shared id set, then to ValidateSelectElement. The
' first broken rule throws InvalidOperationException.
Imports AlveZa.BeltadorData.WorkOrder.Models

Namespace WorkOrder.Validation
    Public Module WorkOrderBusinessRulesValidator

        Public Sub Validate(definition As WorkOrderDefinition)
            If definition Is Nothing Then Throw New ArgumentNullException(NameOf(definition))
            If String.IsNullOrWhiteSpace(definition.Id) Then
                Throw New InvalidOperationException("Work order must have an id attribute.")
            End If
            If definition.Pages Is Nothing OrElse definition.Pages.Count = 0 Then
                Throw New InvalidOperationException("Work order must contain at least one Page.")
            End If
            Dim trig = If(definition.TriggerTag, "").Trim()
            Dim trigVal = If(definition.TriggerValue, "").Trim()
            ' A trigger tag without a value passes; only a value with a blank tag is rejected, and
            ' both are compared after trimming.
            If String.IsNullOrWhiteSpace(trig) AndAlso Not String.IsNullOrWhiteSpace(trigVal) Then
                Throw New InvalidOperationException("A trigger value requires a trigger tag.")
            End If
            ' The set is shared across pages, so an id reused on another page also throws;
            ' OrdinalIgnoreCase makes "Save" and "save" duplicates.
            Dim ids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each page In definition.Pages
                If page.Elements Is Nothing Then Continue For
                For Each el In page.Elements
                    RegisterId(el, ids)
                    ValidateSelectElement(el)
                Next
            Next
        End Sub

        Private Sub ValidateSelectElement(el As WorkOrderElementBase)
            Dim sel = TryCast(el, SelectElement)
            If sel Is Nothing Then Return
            Dim lookup = If(sel.LookupList, "").Trim()
            ' A non-blank lookup list is enough by itself; inline options are checked only when it
            ' is blank.
            If Not String.IsNullOrWhiteSpace(lookup) Then Return
            If sel.Options Is Nothing OrElse sel.Options.Count = 0 Then
                Throw New InvalidOperationException("Select '" & sel.Id & "' must define a lookupList or at least one Option.")
            End If
        End Sub

        Private Sub RegisterId(el As WorkOrderElementBase, ids As HashSet(Of String))
            Dim idVal As String = Nothing
            ' Only these five element types contribute an id. Any other type, and any blank id, is
            ' skipped, so blank ids never collide.
            If TypeOf el Is TextElement Then
                idVal = DirectCast(el, TextElement).Id
            ElseIf TypeOf el Is InputElement Then
                idVal = DirectCast(el, InputElement).Id
            ElseIf TypeOf el Is CheckboxElement Then
                idVal = DirectCast(el, CheckboxElement).Id
            ElseIf TypeOf el Is SelectElement Then
                idVal = DirectCast(el, SelectElement).Id
            ElseIf TypeOf el Is ButtonElement Then
                idVal = DirectCast(el, ButtonElement).Id
            End If
            If String.IsNullOrWhiteSpace(idVal) Then Return
            If Not ids.Add(idVal) Then
                Throw New InvalidOperationException("Duplicate element id: " & idVal)
            End If
        End Sub

    End Module
End Namespace
