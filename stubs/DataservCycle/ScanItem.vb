' Stand-in for the maker's DataservCycle library (not available): scan items, their validation and the scan item list.
Imports System.Text.RegularExpressions

Namespace Global.DataservCycle

    ''' <summary>
    ''' An item of a start-cycle scan: one ScanItem entry of ScannerConfig.xml (Name, Display,
    ''' Type Incoming / Branch / Outgoing / Conditional_Incoming, SubstringType,
    ''' BranchConditional, Source, Start, Stop, Length, ShowManual, EarlyScan) and its Validation
    ''' rules. An Incoming item takes the value scanned under its name; an Outgoing or Branch item
    ''' whose Source names another item takes a part of that item's value (GetSubItemValue).
    ''' </summary>
    <Serializable>
    Public Class ScanItem

        ''' <summary>How a sub item's part of its source value is found (the SubstringType column).</summary>
        Public Enum SubstringTypes
            ''' <summary>Start is the 1-based first character; Length the count, or Stop the 1-based last character; both empty: to the end.</summary>
            Position = 0
            ''' <summary>The text after the Start text (empty: from the beginning) up to the Stop text (empty: to the end).</summary>
            Delimited = 1
        End Enum

        Public Property Name As String = ""
        Public Property Display As String = ""
        Public Property Type As String = ""
        Public Property SubstringType As Integer
        Public Property BranchConditional As String = ""
        Public Property Source As String = ""
        Public Property Start As String = ""
        Public Property [Stop] As String = ""
        Public Property Length As String = ""
        Public Property ShowManual As Boolean
        Public Property EarlyScan As Boolean
        Public Property ValidationRules As New List(Of ScanItemValidation)

        Public Property Value As Object = ""
        ''' <summary>For a Branch item: the name of the outgoing item its conditional chose ("" for none).</summary>
        Public Property BranchResult As String = ""
        ''' <summary>What to do with a value that failed validation (set by Validate).</summary>
        Public Property ActionToPerform As ScanItemValidation.ValidationAction = ScanItemValidation.ValidationAction.Ignore
        ''' <summary>The control stream command that asks for this item's value at run time.</summary>
        Public Property ScanCommand As String = ""

        Public Sub New()
        End Sub

        Public Sub New(row As DataRow, validationRows() As DataRow)
            Name = ConfigRow.Text(row, "Name")
            Display = ConfigRow.Text(row, "Display")
            If Display = "" Then Display = Name
            Type = ConfigRow.Text(row, "Type")
            SubstringType = ConfigRow.Int(row, "SubstringType")
            BranchConditional = ConfigRow.Text(row, "BranchConditional")
            Source = ConfigRow.Text(row, "Source")
            Start = ConfigRow.Text(row, "Start")
            [Stop] = ConfigRow.Text(row, "Stop")
            Length = ConfigRow.Text(row, "Length")
            ShowManual = ConfigRow.Bool(row, "ShowManual")
            EarlyScan = ConfigRow.Bool(row, "EarlyScan")
            If validationRows IsNot Nothing Then
                For Each rule As DataRow In validationRows
                    ValidationRules.Add(New ScanItemValidation(ConfigRow.Text(rule, "Rule"), CType(ConfigRow.Int(rule, "Action"), ScanItemValidation.ValidationAction)))
                Next
            End If
        End Sub

        ''' <summary>The name a runtime (VAR) value for this item is asked and answered under.</summary>
        Public ReadOnly Property VariableName As String
            Get
                Return Name
            End Get
        End Property

        Public Sub SetScanItemOrScanCommand(command As String)
            ScanCommand = If(command, "")
        End Sub

        ''' <summary>
        ''' True when the value matches every validation rule (a regular expression). On the first
        ''' rule it fails, ActionToPerform takes that rule's action.
        ''' </summary>
        Public Function Validate(candidate As String) As Boolean
            Dim text As String = If(candidate, "")
            For Each rule As ScanItemValidation In ValidationRules
                If rule.Rule <> "" AndAlso Not Regex.IsMatch(text, rule.Rule) Then
                    ActionToPerform = rule.Action
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>Validates the item's current value.</summary>
        Public Function Validate() As Boolean
            Return Validate(If(Value, "").ToString)
        End Function

        ''' <summary>
        ''' The part of this item's value that subItem takes, by subItem's Start, Stop and Length
        ''' (substringType, or subItem's own SubstringType when omitted). A part that lies beyond
        ''' the value is cut at its end.
        ''' </summary>
        Public Function GetSubItemValue(subItem As ScanItem, Optional substringType As Integer = -1) As String
            Dim text As String = If(Value, "").ToString
            If subItem Is Nothing Then Return text
            Dim kind As Integer = If(substringType < 0, subItem.SubstringType, substringType)

            If kind = SubstringTypes.Delimited Then
                Dim first As Integer = 0
                If subItem.Start <> "" Then
                    Dim at As Integer = text.IndexOf(subItem.Start, StringComparison.Ordinal)
                    If at < 0 Then Return ""
                    first = at + subItem.Start.Length
                End If
                Dim last As Integer = text.Length
                If subItem.Stop <> "" Then
                    Dim at As Integer = text.IndexOf(subItem.Stop, first, StringComparison.Ordinal)
                    If at >= 0 Then last = at
                End If
                Return text.Substring(first, last - first)
            End If

            Dim startPosition As Integer
            If Not Integer.TryParse(subItem.Start, startPosition) OrElse startPosition < 1 Then startPosition = 1
            If startPosition > text.Length Then Return ""
            Dim count As Integer = text.Length - startPosition + 1
            Dim lengthValue, stopPosition As Integer
            If Integer.TryParse(subItem.Length, lengthValue) AndAlso lengthValue > 0 Then
                count = Math.Min(lengthValue, count)
            ElseIf Integer.TryParse(subItem.Stop, stopPosition) AndAlso stopPosition >= startPosition Then
                count = Math.Min(stopPosition - startPosition + 1, count)
            End If
            Return text.Substring(startPosition - 1, count)
        End Function

        Public Overrides Function ToString() As String
            Return Name & "=" & If(Value, "").ToString
        End Function
    End Class

    ''' <summary>A validation rule of a scan item: a regular expression its value must match, and
    ''' the action (the Action column) when it does not.</summary>
    <Serializable>
    Public Class ScanItemValidation

        Public Enum ValidationAction
            Ignore = 0
            Discard = 1
            Prompt = 2
            Correct = 3
        End Enum

        Public Property Rule As String = ""
        Public Property Action As ValidationAction

        Public Sub New(rule As String, action As ValidationAction)
            Me.Rule = If(rule, "")
            Me.Action = action
        End Sub
    End Class

    ''' <summary>The scan items of a scan; found by index or by name.</summary>
    <Serializable>
    Public Class ScanItemCollection
        Inherits NamedItemCollection(Of ScanItem)

        Protected Overrides Function KeyOf(item As ScanItem) As String
            Return item.Name
        End Function

        ''' <summary>The Outgoing item of the name, or Nothing.</summary>
        Public Function OutgoingItem(name As String) As ScanItem
            For Each candidate As ScanItem In Me
                If String.Equals(candidate.Type, "OUTGOING", StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(candidate.Name, name, StringComparison.OrdinalIgnoreCase) Then Return candidate
            Next
            Return Nothing
        End Function

        ''' <summary>The Branch item whose conditional chose the outgoing item of the name, or Nothing.</summary>
        Public Function BranchItemFor(name As String) As ScanItem
            For Each candidate As ScanItem In Me
                If String.Equals(candidate.Type, "BRANCH", StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(candidate.BranchResult, name, StringComparison.OrdinalIgnoreCase) Then Return candidate
            Next
            Return Nothing
        End Function

        Public Overrides Function ToString() As String
            Return String.Join("; ", Me.Select(Function(item) item.ToString))
        End Function
    End Class

End Namespace
