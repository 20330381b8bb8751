' Stand-in for the maker's DataservData library (not available): query criteria.
' A Criterion compares one field with one or two operands; a CriterionCollection is the AND of its
' criteria. The database objects turn them into parameterized WHERE clauses (or, for XML stores,
' test rows in memory with Matches).
Namespace Global.DataservData

    <Serializable>
    Public Class Criterion

        ''' <summary>The comparison; the integer values are the CriterionType column of the
        ''' scheduled tasks' TableMappingCriterion rows.</summary>
        Public Enum CompareType
            Equal = 0
            NotEqual = 1
            GreaterThan = 2
            GreaterThanOrEqual = 3
            LessThan = 4
            LessThanOrEqual = 5
            [Like] = 6
            [In] = 7
            Between = 8
        End Enum

        Public Property Field As Field
        Public Property Comparison As CompareType
        Public Property Operand1 As Object
        Public Property Operand2 As Object

        Public Sub New(oField As Field, eCompare As CompareType, oOperand1 As Object, Optional oOperand2 As Object = Nothing)
            If oField Is Nothing Then Throw New ArgumentNullException(NameOf(oField), "The criterion's field is not defined in the table.")
            Field = oField
            Comparison = eCompare
            Operand1 = oOperand1
            Operand2 = oOperand2
        End Sub

        ''' <summary>The operands of an In comparison: the items of a list, or the parts of a
        ''' comma separated text (surrounding blanks and single quotes removed).</summary>
        Friend Function InValues() As List(Of Object)
            Dim values As New List(Of Object)
            If TypeOf Operand1 Is String Then
                Dim s As String = CStr(Operand1)
                If s.Contains("%") Then
                    Try
                        s = Uri.UnescapeDataString(s)
                    Catch ex As Exception
                    End Try
                End If
                For Each part As String In s.Split(","c)
                    values.Add(part.Trim.Trim("'"c))
                Next
            ElseIf TypeOf Operand1 Is IEnumerable Then
                For Each o As Object In CType(Operand1, IEnumerable)
                    values.Add(o)
                Next
            ElseIf Operand1 IsNot Nothing Then
                values.Add(Operand1)
            End If
            Return values
        End Function

        ''' <summary>The operand converted to the field's type where it can be (a text operand
        ''' against a number column, for example).</summary>
        Friend Function Typed(o As Object) As Object
            If o Is Nothing OrElse IsDBNull(o) Then Return DBNull.Value
            If Field.DataType Is Nothing OrElse o.GetType Is Field.DataType Then Return o
            Try
                Return Convert.ChangeType(o, Field.DataType, Globalization.CultureInfo.CurrentCulture)
            Catch ex As Exception
                Return o
            End Try
        End Function

        ''' <summary>True when a stored value meets this criterion (used on in-memory rows).</summary>
        Friend Function Matches(value As Object) As Boolean
            If Comparison = CompareType.In Then
                Return InValues().Any(Function(v) Compare(value, Typed(v)) = 0)
            End If
            Dim o1 As Object = Typed(Operand1)
            If IsDBNull(o1) Then
                Select Case Comparison
                    Case CompareType.Equal : Return value Is Nothing OrElse IsDBNull(value)
                    Case CompareType.NotEqual : Return Not (value Is Nothing OrElse IsDBNull(value))
                    Case Else : Return False
                End Select
            End If
            If value Is Nothing OrElse IsDBNull(value) Then Return False
            Select Case Comparison
                Case CompareType.Equal : Return Compare(value, o1) = 0
                Case CompareType.NotEqual : Return Compare(value, o1) <> 0
                Case CompareType.GreaterThan : Return Compare(value, o1) > 0
                Case CompareType.GreaterThanOrEqual : Return Compare(value, o1) >= 0
                Case CompareType.LessThan : Return Compare(value, o1) < 0
                Case CompareType.LessThanOrEqual : Return Compare(value, o1) <= 0
                Case CompareType.Like : Return CStr(value) Like CStr(o1).Replace("%", "*").Replace("_", "?")
                Case CompareType.Between : Return Compare(value, o1) >= 0 AndAlso Compare(value, Typed(Operand2)) <= 0
            End Select
            Return False
        End Function

        Private Shared Function Compare(a As Object, b As Object) As Integer
            If (a Is Nothing OrElse IsDBNull(a)) AndAlso (b Is Nothing OrElse IsDBNull(b)) Then Return 0
            If a Is Nothing OrElse IsDBNull(a) Then Return -1
            If b Is Nothing OrElse IsDBNull(b) Then Return 1
            If TypeOf a Is IComparable AndAlso a.GetType Is b.GetType Then Return CType(a, IComparable).CompareTo(b)
            Dim da, db As Double
            If Double.TryParse(a.ToString, da) AndAlso Double.TryParse(b.ToString, db) Then Return da.CompareTo(db)
            Return String.Compare(a.ToString, b.ToString, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Overrides Function ToString() As String
            Select Case Comparison
                Case CompareType.Between : Return String.Format("{0} BETWEEN '{1}' AND '{2}'", Field.Name, Operand1, Operand2)
                Case CompareType.In : Return String.Format("{0} IN ({1})", Field.Name, String.Join(",", InValues()))
                Case Else : Return String.Format("{0} {1} '{2}'", Field.Name, Comparison, Operand1)
            End Select
        End Function
    End Class

    ''' <summary>Criteria that must all hold.</summary>
    <Serializable>
    Public Class CriterionCollection
        Inherits List(Of Criterion)

        Public Overrides Function ToString() As String
            Return String.Join(" AND ", Me.Select(Function(c) c.ToString))
        End Function
    End Class

End Namespace
