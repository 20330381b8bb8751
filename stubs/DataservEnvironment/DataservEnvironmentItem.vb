' Stand-in for the maker's DataservEnvironment library (not available): environment items read from Environment.xml.
Imports System.Collections.ObjectModel

Namespace Global.DataservEnvironment

    ''' <summary>
    ''' One row of Environment.xml (ENVIRONMENTITEM: Name, Value, Display, DataType, Location,
    ''' RangeValidationMin, RangeValidationMax). Value holds the text converted to DataType.
    ''' </summary>
    <Serializable>
    Public Class DataservEnvironmentItem

        Public Const EnvironmentNamespace As String = "http://tempuri.org/DataEngineEnvironment.xsd"

        Public Property Name As String
        Public Property Display As String
        Public Property DataType As Type = GetType(String)
        Public Property Location As String
        Public Property RangeValidationMin As String
        Public Property RangeValidationMax As String
        Public Property Value As Object

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Builds the item from an ENVIRONMENTITEM row. A value that cannot be converted to the row's
        ''' DataType raises InvalidCastException, which the loader logs before skipping the row.
        ''' </summary>
        Public Sub New(ByVal row As DataRow)
            Name = CStr(ColumnValue(row, "Name"))
            Display = CStr(ColumnValue(row, "Display"))
            Location = CStr(ColumnValue(row, "Location"))
            RangeValidationMin = CStr(ColumnValue(row, "RangeValidationMin"))
            RangeValidationMax = CStr(ColumnValue(row, "RangeValidationMax"))
            Dim typeName As String = CStr(ColumnValue(row, "DataType"))
            If Not String.IsNullOrEmpty(typeName) Then
                Dim t As Type = Type.GetType(typeName, False, True)
                If t Is Nothing Then Throw New InvalidCastException("Environment item '" & Name & "' has an unknown data type '" & typeName & "'.")
                DataType = t
            End If
            Value = ConvertValue(ColumnValue(row, "Value"), DataType, Name)
        End Sub

        Private Shared Function ColumnValue(ByVal row As DataRow, ByVal column As String) As Object
            If Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return Nothing
            Return row(column)
        End Function

        ''' <summary>Converts the stored text to the item's type (True/False/-1 for Boolean, names or numbers for enums).</summary>
        Public Shared Function ConvertValue(ByVal raw As Object, ByVal targetType As Type, ByVal itemName As String) As Object
            If targetType Is Nothing OrElse targetType Is GetType(String) Then Return If(raw Is Nothing, "", raw.ToString)
            If targetType Is GetType(Object) Then Return raw
            Try
                If targetType.IsEnum Then
                    Return [Enum].Parse(targetType, raw.ToString.Trim, True)
                End If
                Return CTypeDynamic(If(raw Is Nothing, "", raw.ToString.Trim), targetType)
            Catch ex As InvalidCastException
                Throw
            Catch ex As Exception
                Throw New InvalidCastException("Environment item '" & itemName & "' value '" & If(raw, "").ToString & "' is not a valid " & targetType.Name & ".", ex)
            End Try
        End Function

        ''' <summary>
        ''' The dataset written when Environment.xml is missing or unreadable: the ENVIRONMENT schema
        ''' with the items a new system needs before it is configured.
        ''' </summary>
        Public Shared Function GetDefaultEnvironment() As DataSet
            Dim ds As New DataSet("ENVIRONMENT")
            ds.Namespace = EnvironmentNamespace
            Dim t As DataTable = ds.Tables.Add("ENVIRONMENTITEM")
            t.Namespace = EnvironmentNamespace
            For Each c As String In {"Name", "Value", "Display", "DataType", "Location", "RangeValidationMin", "RangeValidationMax"}
                t.Columns.Add(c, GetType(String)).Namespace = EnvironmentNamespace
            Next
            ' The serial below is the placeholder the engine reports as "not configured".
            t.Rows.Add("RENSANORSerial", "S1015XXX", "RENSANOR Serial Number", "System.String", "Generic")
            t.Rows.Add("ControlHMI", "False", "Launch and Monitor the HMI", "System.Boolean", "Generic")
            t.Rows.Add("CurrentLanguage", "0", "Current Language Index", "System.Int32", "Generic")
            Return ds
        End Function

        Public Overrides Function ToString() As String
            Return If(Value Is Nothing, "", Value.ToString)
        End Function
    End Class

    ''' <summary>All environment items, looked up by name (case-insensitive); a missing name gives Nothing.</summary>
    <Serializable>
    Public Class DataservEnvironmentItemCollection
        Inherits Collection(Of DataservEnvironmentItem)

        Default Public Overloads ReadOnly Property Item(ByVal name As String) As DataservEnvironmentItem
            Get
                If name Is Nothing Then Return Nothing
                For Each i As DataservEnvironmentItem In Me
                    If String.Equals(i.Name, name, StringComparison.OrdinalIgnoreCase) Then Return i
                Next
                Return Nothing
            End Get
        End Property

        ''' <summary>Adding an item whose name exists replaces the old one, so names stay unique.</summary>
        Protected Overrides Sub InsertItem(index As Integer, item As DataservEnvironmentItem)
            Dim existing = Me.Item(item.Name)
            If existing IsNot Nothing Then
                Dim at As Integer = IndexOf(existing)
                MyBase.SetItem(at, item)
            Else
                MyBase.InsertItem(index, item)
            End If
        End Sub
    End Class

End Namespace
