' Stand-in for the maker's DataservCycle library (not available): recipes, their fields and the recipe list.
Namespace Global.DataservCycle

    ''' <summary>
    ''' A recipe: one RECIPE entry of Recipe.xml (Name, Display, ShowToUser, SourceTable,
    ''' KeyComponentMaster, LookupField, XAMLFile, TriggerField, RequiresRevisionLogs) with its
    ''' RecipeField rows (Source column of the recipe table or parse statement, Destination tag,
    ''' Display). The row of SourceTable whose LookupField matches the scanned model fills
    ''' RecipeTableValues and the fields' values; the field whose Destination is TriggerField is
    ''' written last to start the PLC.
    ''' </summary>
    <Serializable>
    Public Class Recipe

        ''' <summary>The RevAction numbers written to the RecipeRevision table.</summary>
        Public Enum RecipeRevisionActions
            Add = 0
            Update = 1
            Delete = 2
            AddByCopy = 3
            MultiUpdate = 4
            GlobalUpdate = 5
        End Enum

        Public Property Name As String = ""
        Public Property Display As String = ""
        Public Property ShowToUser As Boolean
        Public Property SourceTable As String = ""
        Public Property LookupField As String = ""
        ''' <summary>The recipe screen file (XAMLFile column), relative to the configuration folder.</summary>
        Public Property RecipeXAMLFile As String = ""
        Public Property TriggerField As String = ""
        Public Property RequiresRevisionLogs As Boolean
        ''' <summary>The recipe whose key component models this recipe shares ("" for its own).</summary>
        Public Property KeyComponentMaster As String = ""
        Public Property RecipeFields As New RecipeFieldCollection
        ''' <summary>The columns of the recipe table row the recipe was read from, by column name.</summary>
        Public Property RecipeTableValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>For a recipe sent with RunThisModel: the circuit it is for.</summary>
        Public Property RunThisModelCircuit As String = ""

        Public Sub New()
        End Sub

        Public Sub New(row As DataRow, fieldRows() As DataRow)
            Name = ConfigRow.Text(row, "Name")
            Display = ConfigRow.Text(row, "Display")
            ShowToUser = ConfigRow.Bool(row, "ShowToUser")
            SourceTable = ConfigRow.Text(row, "SourceTable")
            LookupField = ConfigRow.Text(row, "LookupField")
            RecipeXAMLFile = ConfigRow.Text(row, "XAMLFile")
            TriggerField = ConfigRow.Text(row, "TriggerField")
            RequiresRevisionLogs = ConfigRow.Bool(row, "RequiresRevisionLogs")
            KeyComponentMaster = ConfigRow.Text(row, "KeyComponentMaster")
            If fieldRows IsNot Nothing Then
                For Each fieldRow As DataRow In fieldRows
                    RecipeFields.Add(New RecipeField(ConfigRow.Text(fieldRow, "Source"), ConfigRow.Text(fieldRow, "Destination"), ConfigRow.Text(fieldRow, "Display")))
                Next
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>One value a recipe writes: from Source (a recipe table column or a parse statement) to the Destination tag.</summary>
    <Serializable>
    Public Class RecipeField
        Public Property Source As String = ""
        Public Property Destination As String = ""
        Public Property Display As String = ""
        Public Property Value As Object

        Public Sub New(source As String, destination As String, display As String)
            Me.Source = If(source, "")
            Me.Destination = If(destination, "")
            Me.Display = If(String.IsNullOrEmpty(display), Me.Source, display)
        End Sub

        Public Overrides Function ToString() As String
            Return If(Value, "").ToString
        End Function
    End Class

    ''' <summary>A recipe's fields; found by index or by Source.</summary>
    <Serializable>
    Public Class RecipeFieldCollection
        Inherits NamedItemCollection(Of RecipeField)

        Protected Overrides Function KeyOf(item As RecipeField) As String
            Return item.Source
        End Function
    End Class

    ''' <summary>Recipes; found by index or by recipe name.</summary>
    <Serializable>
    Public Class RecipeCollection
        Inherits NamedItemCollection(Of Recipe)

        Protected Overrides Function KeyOf(item As Recipe) As String
            Return item.Name
        End Function
    End Class

End Namespace
