' Stand-in for the maker's DataservData library (not available): the system tables' definitions.
' Each Add...ToTableDataset adds the definition of one table the program itself writes to the
' Table.xml DataSet (modMainProgram.VerifyMainTables_XML) unless a table of that name is already
' defined. The columns are the ones the program's own statements create and write (the CREATE
' TABLE statements of VerifyMainTables_SQL, the watchdog result row, the CachedResult query). The
' new entries use the Cycle table's storage and connection (the system database); the Cycle table
' itself defaults to the local DataServ database. A table whose columns the program does not state
' (analog calibration records, leak locations, table annotations) is only reported as present or
' missing.
Namespace Global.DataservData

    Partial Public Class Table

        Private Const SystemConnection As String = "database=DataServ;server=localhost"

        Public Shared Function AddCycleDefinitionToTableDataset(ds As DataSet) As Boolean
            Return AddDefinition(ds, "Cycle", "Cycle_ID", {"Cycle_ID", "System.Int64"}, {"CycleName", "System.String"}, {"InsertDate", "System.DateTime"},
                                 {"GUID", "System.String"}, {"ScanItems", "System.String"}, {"CloseDate", "System.DateTime"},
                                 {"IsRunThisModel", "System.Boolean"}, {"CompletionStatus", "System.Int32"})
        End Function

        Public Shared Function AddCircuitDefinitionToTableDataset(ds As DataSet) As Boolean
            Return AddDefinition(ds, "Circuit", "Circuit_ID", {"Circuit_ID", "System.Int64"}, {"Cycle_ID", "System.Int64"}, {"CircuitName", "System.String"},
                                 {"InsertDate", "System.DateTime"}, {"Recipe", "System.String"}, {"CloseDate", "System.DateTime"})
        End Function

        Public Shared Function AddPrintedItemDefinitionToTableDataset(ds As DataSet) As Boolean
            Return AddDefinition(ds, "PrintedItem", "PrintedItem_ID", {"PrintedItem_ID", "System.Int64"}, {"PrintedDate", "System.DateTime"}, {"Source", "System.String"},
                                 {"Source_ID", "System.Int64"}, {"SourceData", "System.String"})
        End Function

        Public Shared Function AddRecipeRevisionDefinitionToTableDataset(ds As DataSet) As Boolean
            Return AddDefinition(ds, "RecipeRevision", "RecipeRevision_ID", {"RecipeRevision_ID", "System.Int64"}, {"RecipeName", "System.String"}, {"RevModel", "System.String"},
                                 {"RevUser", "System.String"}, {"RevDate", "System.DateTime"}, {"RevNum", "System.Int32"}, {"RevAction", "System.Int32"}, {"Comment", "System.String"})
        End Function

        Public Shared Function AddRecipeRevisionFieldChangesDefinitionToTableDataset(ds As DataSet) As Boolean
            Return AddDefinition(ds, "RecipeRevisionFieldChange", "RecipeRevisionFieldChange_ID", {"RecipeRevisionFieldChange_ID", "System.Int64"}, {"RecipeRevision_ID", "System.Int64"},
                                 {"FieldName", "System.String"}, {"OldValue", "System.String"}, {"NewValue", "System.String"})
        End Function

        Public Shared Function AddAdvancedFluidCalibrationDefinitionToTableDataset(ds As DataSet) As Boolean
            Return AddDefinition(ds, "AdvancedFluidCalibration", "Id", {"Id", "System.Int64"}, {"ToolNumber", "System.Int32"}, {"Date", "System.DateTime"},
                                 {"Measured", "System.Decimal"}, {"Requested", "System.Decimal"}, {"Displayed", "System.Decimal"}, {"KFactorPrevious", "System.Decimal"},
                                 {"KFactorNew", "System.Decimal"}, {"Operator", "System.String"}, {"Comment", "System.String"})
        End Function

        ''' <summary>The definition, and the table in the system database: the program writes watchdog
        ''' results only to a table that exists there, and creates none itself.</summary>
        Public Shared Function AddWatchdogResultDefinitionToTableDataset(ds As DataSet) As Boolean
            Return AddDefinition(ds, "WatchdogResults", "", {"Cycle_GUID", "System.String"}, {"Cycle_ID", "System.Int64"}, {"Cycle_Name", "System.String"},
                                 {"RunDate", "System.DateTime"}, {"RuleName", "System.String"}, {"RuleResult", "System.String"}, {"RuleMessage", "System.String"},
                                 {"BypassedBy", "System.String"}) AndAlso CreateInDatabase(ds, "WatchdogResults")
        End Function

        Public Shared Function AddFieldMappingDefinitionToTableDataset(ds As DataSet) As Boolean
            Return AddDefinition(ds, "FieldMappingSystemTable", "", {"FieldName", "System.String"}, {"LookupIdentifier", "System.String"},
                                 {"MappingValue", "System.String"}, {"InsertDate", "System.DateTime"})
        End Function

        Public Shared Function AddAnalogCalibrationRecordDefinitionToTableDataset(ds As DataSet) As Boolean
            Return IsDefined(ds, "AnalogCalibrationRecord")
        End Function

        Public Shared Function AddLeakLocationDefinitionToTableDataset(ds As DataSet) As Boolean
            Return IsDefined(ds, "LeakLocations")
        End Function

        Public Shared Function AddBeltadorTableAnnotationToTableDataset(ds As DataSet) As Boolean
            Return IsDefined(ds, "TableAnnotation")
        End Function

        ''' <summary>Creates the defined table in the database its definition names (SQL Server or MySQL,
        ''' as the system database) unless it is there; False when that database cannot take it.</summary>
        Private Shared Function CreateInDatabase(ds As DataSet, sName As String) As Boolean
            Try
                Dim dr As DataRow = ds.Tables("Table").Select("Name = '" & sName & "'")(0)
                Dim t As New Table(dr, ds.Tables("Field").Select("Table_Id = " & dr("Table_Id")), Nothing)
                Dim db As DataservDatabase = If(t.StorageType = DataStoreType.MySQL, New DataservDatabase_MySQL(t.ConnectionString), New DataservSQLInterface(t.ConnectionString))
                Return db.TableExists(t) OrElse db.CreateTable(t)
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Shared Function IsDefined(ds As DataSet, sName As String) As Boolean
            Try
                Return ds.Tables("Table").Select("Name = '" & sName.Replace("'", "''") & "'").Length > 0
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Adds a Table row (and its Field rows) unless the name is defined; False when the
        ''' DataSet cannot take it.</summary>
        Private Shared Function AddDefinition(ds As DataSet, sName As String, sIdentity As String, ParamArray fields()() As String) As Boolean
            Try
                If IsDefined(ds, sName) Then Return True
                Dim tables As DataTable = ds.Tables("Table")
                Dim sysRows() As DataRow = tables.Select("Name = 'Cycle'")
                Dim dr As DataRow = tables.NewRow()
                dr("Name") = sName
                dr("DatabaseName") = sName
                dr("Display") = sName
                dr("StorageType") = If(sysRows.Length > 0, sysRows(0)("StorageType"), CInt(DataStoreType.SQL))
                dr("CommandType") = CInt(System.Data.CommandType.Text)
                dr("IdentityColumn") = sIdentity
                dr("AppendMethod") = CInt(AppendMethods.InsertCreateNew)
                dr("ConnectionString") = If(sysRows.Length > 0, sysRows(0)("ConnectionString"), SystemConnection)
                dr("SchemaStyle") = CInt(SchemaStyle.Inline)
                dr("SchemaLocation") = ""
                dr("ShownInOutputView") = False
                If ds.Tables.Contains("TABLES") AndAlso tables.Columns.Contains("TABLES_Id") Then
                    If ds.Tables("TABLES").Rows.Count = 0 Then ds.Tables("TABLES").Rows.Add(ds.Tables("TABLES").NewRow())
                    dr("TABLES_Id") = ds.Tables("TABLES").Rows(0)("TABLES_Id")
                End If
                tables.Rows.Add(dr)
                For Each f() As String In fields
                    Dim drField As DataRow = ds.Tables("Field").NewRow()
                    drField("Name") = f(0)
                    drField("Display") = f(0)
                    drField("DataType") = f(1)
                    drField("DefaultValue") = ""
                    drField("Table_Id") = dr("Table_Id")
                    ds.Tables("Field").Rows.Add(drField)
                Next
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class

End Namespace
