' Stand-in for the maker's DataservOptionCodes library (not available): the engine's option codes and the option-code recipe lookup.
Imports DataservLog

Namespace Global.DataservOptionCodes

    ''' <summary>An option code of the engine and the customization that switches it on.</summary>
    Public Class OptionCode
        Public Property Code As String
        Public Property OptionName As String

        Public Sub New(ByVal code As String, ByVal optionName As String)
            Me.Code = code
            Me.OptionName = optionName
        End Sub
    End Class

    ''' <summary>The option codes of the engine's custom actions; an unknown code raises KeyNotFoundException.</summary>
    Public NotInheritable Class OptionCodes
        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Options As IReadOnlyDictionary(Of String, OptionCode) =
            New Dictionary(Of String, OptionCode)(StringComparer.OrdinalIgnoreCase) From {
                {"OPEN IPC3 COMMS", New OptionCode("OPEN IPC3 COMMS", "OPEN IPC3 COMMS")},
                {"CLOSE IPC3 COMMS", New OptionCode("CLOSE IPC3 COMMS", "CLOSE IPC3 COMMS")},
                {"EVALUATE IPC3 ITEMS", New OptionCode("EVALUATE IPC3 ITEMS", "EVALUATE IPC3 ITEMS")},
                {"SET IPC3 FAN SPEED 1", New OptionCode("SET IPC3 FAN SPEED 1", "SET IPC3 FAN SPEED 1")},
                {"SET IPC3 FAN SPEED 2", New OptionCode("SET IPC3 FAN SPEED 2", "SET IPC3 FAN SPEED 2")},
                {"OPEN LITEPORT COMMS", New OptionCode("OPEN LITEPORT COMMS", "OPEN LITEPORT COMMS")},
                {"EVALUATE LITEPORT ITEMS", New OptionCode("EVALUATE LITEPORT ITEMS", "EVALUATE LITEPORT ITEMS")},
                {"DOWNLOAD PM FILE", New OptionCode("DOWNLOAD PM FILE", "DOWNLOAD PM FILE")}}
    End Class

End Namespace

Namespace Global.DataservOptionCodes.DataservOptionCodes

    Public Module modOptionCodes

        ''' <summary>The last vehicle data read for the OptionCodes customization (table rows PrimaryValue, SecondaryValue, Value).</summary>
        Public CachedJDAATQueryResult As DataSet

        ''' <summary>
        ''' Fills the recipe's table values from the cached vehicle data: a row whose SecondaryValue
        ''' names a recipe table field gives that field its Value. Returns 1 when done, 0 with a
        ''' Response when there is no vehicle data for this serial.
        ''' </summary>
        Public Function CheckOptionCodes(ByVal serial As String, ByVal model As String, ByRef recipe As Object, ByRef circuit As Object, ByRef response As String, ByRef request As Object) As Integer
            Dim data = CachedJDAATQueryResult
            If data Is Nothing OrElse data.Tables.Count = 0 Then
                response = "No option code data is available for '" & serial & "'."
                Return 0
            End If
            Dim rows = data.Tables(0).Rows.Cast(Of DataRow).Where(Function(r) r.Table.Columns.Contains("SecondaryValue") AndAlso r.Table.Columns.Contains("Value") AndAlso Not r.IsNull("SecondaryValue")).ToList
            Dim values = recipe.RecipeTableValues
            Dim applied As Integer = 0
            For Each r In rows
                Dim field As String = CStr(r("SecondaryValue"))
                If values.ContainsKey(field) Then
                    values(field) = r("Value")
                    applied += 1
                End If
            Next
            Log.GetInstance.AddLogItem("Option codes for '" & serial & "' (model '" & model & "') set " & applied & " recipe value(s).", LogItem.DataservEvents.CustomizationCheckpoint, LogLevel.Trace)
            Return 1
        End Function

        ''' <summary>Starts the option code import. No option code source exists here, so it only records that.</summary>
        Public Sub BeginImport()
            Log.GetInstance.AddLogItem("Option code import: no option code source is available on this system.", LogItem.DataservEvents.CustomizationNotice, LogLevel.Info)
        End Sub
    End Module

End Namespace
