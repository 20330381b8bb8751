' Makes sure the main system database is reachable and has the tables the program needs, creating
' any that are missing. VerifyMainTables_SQL first opens the shared DataservSystemDatabase
' connection if none exists yet. It picks the engine from the storage type of the "Cycle" table
' and falls back to a local SQL Server connection if that fails. It then checks each required
' table in turn and creates it when absent, and adds late columns to Cycle. Each step has its own
' Try block, so one failing table is logged and does not stop the checks that follow.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports DataservAdministration
Imports DataservAnalytics
Imports DataservAutoDiscovery
Imports AlveZa.DataservCommandLine.CommandLineHandler
Imports DataservCommunications
Imports DataservComponents
Imports DataservCustomizations
Imports DataservCycle
Imports DataservData
Imports AlveZa.DataservDesktopStream
Imports AlveZa.DataservEnvironment.Environment
Imports DataservFileTemplate
Imports DataservGraphics
Imports DataservImport
Imports DataservKeyComponent
Imports DataservLog
Imports DataservLookup
Imports AlveZa.DataservManualOperations
Imports DataservMessaging
Imports DataservNeighborhood
Imports DataservNotification
Imports DataservPlugin
Imports DataservPLC
Imports DataservSampling
Imports AlveZa.DataservScanning
Imports DataservScheduledTasks
Imports DataservSecurity
Imports AlveZa.DataservTag
Imports DataservTranslation
Imports AlveZa.DataservWatchDogManager
Imports AlveZa.EngineerTools.EngineerTools
Imports AlveZa.GlobalStaticClass
Imports AlveZa.Test
Imports AlveZa.Validate

Partial Public Module modMainProgram


	''' <summary>
	''' Runs a fixed sequence: connection setup, the optional sniffer tables, then Cycle and its
	''' column upgrades, followed by Circuit, PrintedItem, RecipeRevision, RecipeRevisionFieldChange
	''' and AdvancedFluidCalibration. Failures are logged at Info level and never rethrown, so
	''' callers get no signal beyond the log.
	''' </summary>
	Private Sub VerifyMainTables_SQL()
		' Despite its name, this flag records whether the Cycle table exists or was just created.
		' It stays False only if the existence check or the CREATE threw, and it gates the column
		' upgrades further down.
		Dim RecipeTableExists As Boolean = False
		Dim CircuitTableExists As Boolean = False
		Dim ListTablesExist As Boolean = False

		' An already assigned DataservSystemDatabase is reused, so the engine is chosen only on
		' the first call.
		If DataservSystemDatabase Is Nothing Then
			Try
				' The engine type and connection string both come from the "Cycle" entry of
				' AllDataservTables. If that entry is missing or its type is neither SQL nor
				' MySQL, the exception lands in the Catch and the local fallback is tried.
				Select Case AllDataservTables("Cycle").StorageType
					Case DataservData.Table.DataStoreType.SQL
						DataservSystemDatabase = New DataservData.DataservSQLInterface(AllDataservTables("Cycle").ConnectionString)
					Case DataservData.Table.DataStoreType.MySQL
						DataservSystemDatabase = New DataservData.DataservDatabase_MySQL(AllDataservTables("Cycle").ConnectionString)
					Case Else
						Throw New NotImplementedException(String.Format("System Database for Type {0} has not been implemented yet.", AllDataservTables("Cycle").StorageType))
				End Select
			Catch ex As Exception
				'Try to connect locally
				Try
					' The fallback always targets a SQL Server on localhost, even when MySQL was
					' configured, and a failure here is swallowed silently.
					DataservSystemDatabase = New DataservData.DataservSQLInterface("database=DataServ;server=localhost;Application Name=DataServ.Net 3.0;Pwd=YOUR_PASSWORD;User ID=dbuser")
				Catch ex2 As Exception
				End Try
			End Try
		End If

		Dim Message As String = ""
		' CanConnect reports the failure reason through Message, which is passed ByRef-style. A
		' failed test is only logged, and the table checks below still run against the same
		' object.
		Dim ret = DataservSystemDatabase.CanConnect(Message)

		If Not ret Then
			AllDataservLog.AddLogItem("Failed to connect to main system database: " & Message, LogItem.DataservEvents.DatabaseConnectionFailed, LogLevel.Info)
		End If

		Try
			' The sniffer tables are handled only when the environment item exists and its Value
			' is True. A missing item skips this block without error.
			If AllDataservEnvironmentItems("SnifferTestEnabled") IsNot Nothing Then
				If AllDataservEnvironmentItems("SnifferTestEnabled").Value = True Then
					' The view and table are created together only when the table is absent. If
					' the table exists but the view does not, the view is not created here.
					If DataservSystemDatabase.TableExists("SnifferResult") = False Then
						Select Case AllDataservTables("Cycle").StorageType
							Case DataservData.Table.DataStoreType.SQL
								AllDataservLog.AddLogItem("Table 'SnifferResult' does not exist in system database.", LogItem.DataservEvents.DatabaseRequiredTableMissing, LogLevel.Info)
								' The SQL Server schema uses an IDENTITY(1,1) key, so ResultId
								' values run 1, 2, 3 and so on.
								DataservSystemDatabase.QuickNonQuery("CREATE TABLE [dbo].[SnifferResult](" &
															"[ResultId] [bigint] IDENTITY(1,1) NOT NULL," &
															"[CircuitId] [bigint] NOT NULL," &
															"[Name] [varchar](255) NULL," &
															"[ActualRate] [float] NOT NULL," &
															"[AllowedTime] [float] NOT NULL," &
															"[ActualTime] [float] NOT NULL," &
															"[MinRate] [float] NOT NULL," &
															"[MaxRate] [float] NOT NULL," &
															"[Units] [varchar](255) NOT NULL," &
															"[Index] [int] NOT NULL," &
															"[PointName] [varchar](255) NOT NULL," &
															"[PointX] [float] NOT NULL," &
															"[PointY] [float] NOT NULL," &
															") ON [PRIMARY]")
								AllDataservLog.AddLogItem("Table 'SnifferResult' created.", LogItem.DataservEvents.DatabaseTableCreateCompleted, LogLevel.Info)

								AllDataservLog.AddLogItem("View 'SnifferResultFlat' does not exist in system database.", LogItem.DataservEvents.DatabaseRequiredTableMissing, LogLevel.Info)
								' This statement runs immediately after the table is created, so
								' the view's query can rely on SnifferResult being present.
								DataservSystemDatabase.QuickNonQuery(System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String("Q1JFQVRFIFZJRVcgW2Riby5TbmlmZmVyUmVzdWx0RmxhdF0gQVMgU0VMRUNUIFNyLlJlc3VsdElkLENyLkNpcmN1aXROYW1lLENyLkN5Y2xlTmFtZSxTci5DaXJjdWl0SWQsU3IuTmFtZSxTci5BY3R1YWxSYXRlLFNyLkFsbG93ZWRUaW1lLFNyLkFjdHVhbFRpbWUsU3IuTWluUmF0ZSxTci5NYXhSYXRlLFNyLlVuaXRzLFNyLkluZGV4LFNyLlBvaW50TmFtZSxTci5Qb2ludFgsU3IuUG9pbnRZIEZST00gU25pZmZlclJlc3VsdCBTcglT" &
														  "ZWxlY3QgQ0MuQ2lyY3VpdE5hbWUsIEMuQ3ljbGVOYW1lLCBDLkNpcmN1aXRfSUQgQVMgQ2lyY3VpdElkIEZST00gQ2lyY3VpdCBDQyIpKQ==")))	' Base64String is necessary due to the special characters causing error
								AllDataservLog.AddLogItem("View 'SnifferResultFlat' created.", LogItem.DataservEvents.DatabaseTableCreateCompleted, LogLevel.Info)

							Case DataservData.Table.DataStoreType.MySQL
								AllDataservLog.AddLogItem("Table 'SnifferResult' does not exist in system database.", LogItem.DataservEvents.DatabaseRequiredTableMissing, LogLevel.Info)
								' The MySQL variant maps the columns to BIGINT, TEXT and double
								' with an Auto_Increment primary key. No SnifferResultFlat view is
								' created for this engine.
								DataservSystemDatabase.QuickNonQuery("CREATE TABLE `SnifferResult`(`ResultId` BIGINT  NOT NULL Auto_Increment," &
															 "`CircuitId` BIGINT NOT NULL," &
															 "`Name` TEXT NULL," &
															 "`ActualRate` double NOT NULL," &
															 "`AllowedTime` double NOT NULL," &
															 "`ActualTime` double NOT NULL," &
															 "`MinRate` double NOT NULL," &
															 "`MaxRate` double NOT NULL," &
															 "`Units` TEXT NOT NULL," &
															 "`Index` INT NOT NULL," &
															 "`PointName` TEXT NOT NULL," &
															 "`PointX` double NOT NULL," &
															 "`PointY` double NOT NULL," &
															 "PRIMARY KEY (`ResultId`))")
								AllDataservLog.AddLogItem("Table 'SnifferResult' created.", LogItem.DataservEvents.DatabaseTableCreateCompleted, LogLevel.Info)
							Case Else
								Throw New NotImplementedException(String.Format("System Database for Type {0} has not been implemented yet.", AllDataservTables("Cycle").StorageType))
						End Select
					End If
				End If
			End If

		Catch fex As Exception
			' This handler also catches the NotImplementedException thrown for unsupported engine
			' types, so an unsupported engine is logged rather than raised.
			AllDataservLog.AddLogItem("Table 'SnifferResult' creation failed.", LogItem.DataservEvents.DatabaseTableCreateCompleted, fex.Message, fex.StackTrace, LogLevel.Info)
		End Try

		Try
			' Unlike the sniffer table, Cycle and the tables after it are always created with SQL
			' Server syntax, whatever storage type is configured.
			If DataservSystemDatabase.TableExists("Cycle") = False Then
				AllDataservLog.AddLogItem("Table 'Cycle' does not exist in system database.", LogItem.DataservEvents.DatabaseRequiredTableMissing, LogLevel.Info)
				' The two statements are sent in one batch. The added DEFAULT (getdate())
				' constraint fills InsertDate when an insert omits it, which lets the column stay
				' NOT NULL.
				DataservSystemDatabase.QuickNonQuery("CREATE TABLE [dbo].[Cycle](" &
													 "[Cycle_ID] [bigint] IDENTITY(1,1) NOT NULL," &
													 "[CycleName] [varchar](50) NOT NULL," &
													 "[InsertDate] [datetime] NOT NULL," &
													 "[GUID] [uniqueidentifier] NOT NULL," &
													 "[ScanItems] [varchar](max) NOT NULL," &
													 "[CloseDate] [datetime] NULL," &
													 "[IsRunThisModel] [bit] NULL," &
													 "[CompletionStatus] [int] NULL) " &
													 "ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]" &
													 "ALTER TABLE [dbo].[Cycle] ADD  CONSTRAINT [DF_Cycle_InsertDate]  DEFAULT (getdate()) FOR [InsertDate]")
				AllDataservLog.AddLogItem("Table 'Cycle' created.", LogItem.DataservEvents.DatabaseTableCreateCompleted, LogLevel.Info)
				RecipeTableExists = True
			Else
				RecipeTableExists = True
			End If
		Catch ex As Exception
			AllDataservLog.AddLogItem("Table 'Cycle' creation failed.", LogItem.DataservEvents.DatabaseTableCreateCompleted, ex.Message, ex.StackTrace, LogLevel.Info)
		End Try

		' Checks if the newly added "IsRunThisModel" column is present in the "Cycle" Table of the DataServDatabase. If not, it is created.
		If RecipeTableExists Then

			Try
				' These upgrades run on every call and each checks before altering, so repeated
				' runs leave an up-to-date table unchanged.
				Select Case AllDataservTables("Cycle").StorageType
					Case DataservData.Table.DataStoreType.SQL
						' sys.columns is queried for IsRunThisModel on the Cycle object, and the
						' ALTER runs only when no row is found.
						DataservSystemDatabase.QuickNonQuery("IF NOT EXISTS(SELECT * FROM sys.columns WHERE Name = 'IsRunThisModel' AND Object_ID = Object_ID('Cycle'))" & vbCrLf &
															"BEGIN " &
															"  ALTER TABLE [Cycle] " &
															"  ADD IsRunThisModel bit " &
															"END")

						' Rows that existed before the column was added hold NULL, so this
						' backfill gives them 0. A row with NULL becomes 0, while rows already
						' holding 0 or 1 are untouched.
						DataservSystemDatabase.QuickNonQuery("UPDATE [Cycle] SET IsRunThisModel = 0 WHERE IsRunThisModel IS NULL")

						' COL_LENGTH returns NULL when the column is absent. The ALTER names the
						' DataServ database explicitly rather than relying on the connection's
						' default database.
						DataservSystemDatabase.QuickNonQuery("IF COL_LENGTH('Cycle','CompletionStatus') IS NULL BEGIN " &
															"ALTER TABLE [DataServ].dbo.Cycle " &
															"ADD CompletionStatus INT NULL " &
															"END")
					Case DataservData.Table.DataStoreType.MySQL
						' The column check is wrapped in a temporary procedure that is dropped
						' before creation and again after the call, so no procedure is left behind
						' and a rerun starts clean. Only IsRunThisModel is added here;
						' CompletionStatus is not handled for MySQL.
						DataservSystemDatabase.QuickNonQuery("
            DROP PROCEDURE IF EXISTS FIXCOLUMNISRUNTHISMODEL%%%

            CREATE PROCEDURE FIXCOLUMNISRUNTHISMODEL()
                BEGIN
                        SELECT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'Cycle' AND COLUMN_NAME = 'IsRunThisModel') into @exists;
                        SELECT @exists;
                
                        if @exists = 0 then
                               ALTER TABLE Cycle
                                ADD IsRunThisModel bit;
                        end if;
                END%%%
            
            CALL FIXCOLUMNISRUNTHISMODEL()%%%

            DROP PROCEDURE IF EXISTS FIXCOLUMNISRUNTHISMODEL%%%
        
        ")
						' This is the same backfill as the SQL Server branch, so older rows read 0
						' instead of NULL.
						DataservSystemDatabase.QuickNonQuery("UPDATE Cycle SET IsRunThisModel = 0 WHERE IsRunThisModel IS NULL;")

				End Select

			Catch ex As Exception

			End Try

		End If

		Try
			If DataservSystemDatabase.TableExists("Circuit") = False Then
				AllDataservLog.AddLogItem("Table 'Circuit' does not exist in system database.", LogItem.DataservEvents.DatabaseRequiredTableMissing, LogLevel.Info)
				' Cycle_ID links each circuit row to a Cycle row, but no foreign key constraint is
				' declared. InsertDate receives the same getdate() default as in Cycle.
				DataservSystemDatabase.QuickNonQuery("CREATE TABLE [dbo].[Circuit](" &
													 "[Circuit_ID] [bigint] IDENTITY(1,1) NOT NULL," &
													 "[Cycle_ID] [bigint] NOT NULL," &
													 "[CircuitName] [varchar](50) NOT NULL," &
													 "[InsertDate] [datetime] NOT NULL," &
													 "[Recipe] [varchar](max) NOT NULL," &
													 "[CloseDate] [datetime] NULL) " &
													 "ON [PRIMARY]" &
													 "ALTER TABLE [dbo].[Circuit] ADD  CONSTRAINT [DF_Circuit_InsertDate]  DEFAULT (getdate()) FOR [InsertDate]")
				AllDataservLog.AddLogItem("Table 'Circuit' created.", LogItem.DataservEvents.DatabaseTableCreateCompleted, LogLevel.Info)
				CircuitTableExists = True
			Else
				CircuitTableExists = True
			End If
		Catch ex As Exception
			AllDataservLog.AddLogItem("Table 'Circuit' creation failed.", LogItem.DataservEvents.DatabaseTableCreateCompleted, ex.Message, ex.StackTrace, LogLevel.Info)
		End Try

		Try
			If DataservSystemDatabase.TableExists("PrintedItem") = False Then
				AllDataservLog.AddLogItem("Table 'PrintedItem' does not exist in system database.", LogItem.DataservEvents.DatabaseRequiredTableMissing, LogLevel.Info)
				' Source is limited to 25 characters, while SourceData is varchar(max). Source_ID
				' is NOT NULL, so every printed item must carry an id alongside its source name.
				DataservSystemDatabase.QuickNonQuery("CREATE TABLE [dbo].[PrintedItem](" &
														vbTab & "[PrintedItem_ID] [bigint] IDENTITY(1,1) NOT NULL," &
														vbTab & "[PrintedDate] [datetime] NOT NULL," &
														vbTab & "[Source] [varchar](25) NOT NULL," &
														vbTab & "[Source_ID] [bigint] NOT NULL," &
														vbTab & "[SourceData] [varchar](max) NOT NULL) " &
														"ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]")
				AllDataservLog.AddLogItem("Table 'PrintedItem' created.", LogItem.DataservEvents.DatabaseTableCreateCompleted, LogLevel.Info)
				ListTablesExist = True
			Else
				ListTablesExist = True
			End If
		Catch ex As Exception
			AllDataservLog.AddLogItem("Table 'PrintedItem' creation failed.", LogItem.DataservEvents.DatabaseTableCreateCompleted, ex.Message, ex.StackTrace, LogLevel.Info)
		End Try

		Try
			If DataservSystemDatabase.TableExists("RecipeRevision") = False Then
				AllDataservLog.AddLogItem("Table 'RecipeRevision' does not exist in system database.", LogItem.DataservEvents.DatabaseRequiredTableMissing, LogLevel.Info)
				' Every column except the identity key accepts NULL, so a revision row can be
				' inserted with only some fields known.
				DataservSystemDatabase.QuickNonQuery("CREATE TABLE [dbo].[RecipeRevision](" &
														vbTab & "[RecipeRevision_ID] [bigint] IDENTITY(1,1) NOT NULL, " &
														"  [RecipeName] [varchar](100) NULL, " &
														"  [RevModel] [varchar](100) NULL," &
														vbTab & "[RevUser] [varchar](50) NULL," &
														vbTab & "[RevDate] [datetime] NULL," &
														vbTab & "[RevNum] [int] NULL," &
														vbTab & "[RevAction] [int] NULL," &
														vbTab & "[Comment] [varchar](500) NULL) " &
														"ON [PRIMARY]")
				AllDataservLog.AddLogItem("Table 'RecipeRevision' created.", LogItem.DataservEvents.DatabaseTableCreateCompleted, LogLevel.Info)
				ListTablesExist = True
			Else
				ListTablesExist = True
			End If
		Catch ex As Exception
			AllDataservLog.AddLogItem("Table 'RecipeRevision' creation failed.", LogItem.DataservEvents.DatabaseTableCreateCompleted, ex.Message, ex.StackTrace, LogLevel.Info)
		End Try

		Try
			If DataservSystemDatabase.TableExists("RecipeRevisionFieldChange") = False Then
				AllDataservLog.AddLogItem("Table 'RecipeRevisionFieldChange' does not exist in system database.", LogItem.DataservEvents.DatabaseRequiredTableMissing, LogLevel.Info)
				' RecipeRevision_ID ties each field change to its revision row, with no declared
				' constraint. OldValue and NewValue are capped at 50 characters, and longer values
				' will not fit.
				DataservSystemDatabase.QuickNonQuery("CREATE TABLE [dbo].[RecipeRevisionFieldChange](" &
														vbTab & "[RecipeRevisionFieldChange_ID] [bigint] IDENTITY(1,1) NOT NULL," &
														vbTab & "[RecipeRevision_ID] [bigint] NOT NULL," &
														vbTab & "[FieldName] [varchar](50) NULL," &
														vbTab & "[OldValue] [varchar](50) NULL," &
														vbTab & "[NewValue] [varchar](50) NULL) " &
														"ON [PRIMARY]")
				AllDataservLog.AddLogItem("Table 'RecipeRevisionFieldChange' created.", LogItem.DataservEvents.DatabaseTableCreateCompleted, LogLevel.Info)
				ListTablesExist = True
			Else
				ListTablesExist = True
			End If
		Catch ex As Exception
			AllDataservLog.AddLogItem("Table 'RecipeRevisionFieldChange' creation failed.", LogItem.DataservEvents.DatabaseTableCreateCompleted, ex.Message, ex.StackTrace, LogLevel.Info)
		End Try

		Try
			If DataservSystemDatabase.TableExists("AdvancedFluidCalibration") = False Then
				AllDataservLog.AddLogItem("Table 'AdvancedFluidCalibration' does not exist in system database.", LogItem.DataservEvents.DatabaseRequiredTableMissing, LogLevel.Info)
				' The decimal(19, 9) columns hold up to 10 digits before the point and 9 after it;
				' for example, 1234567890.123456789 fits exactly. The vbCrLf and vbTab characters
				' only lay out the statement text.
				DataservSystemDatabase.QuickNonQuery("CREATE TABLE [dbo].[AdvancedFluidCalibration](" & vbCrLf &
														vbTab & "[Id] [bigint] IDENTITY(1,1) NOT NULL," & vbCrLf &
														vbTab & "[ToolNumber] [int] NULL," & vbCrLf &
														vbTab & "[Date] [datetime] NULL," & vbCrLf &
														vbTab & "[Measured] [decimal](19, 9) NULL," & vbCrLf &
														vbTab & "[Requested] [decimal](19, 9) NULL," & vbCrLf &
														vbTab & "[Displayed] [decimal](19, 9) NULL," & vbCrLf &
														vbTab & "[KFactorPrevious] [decimal](19, 9) NULL," & vbCrLf &
														vbTab & "[KFactorNew] [decimal](19, 9) NULL," & vbCrLf &
														vbTab & "[Operator] [varchar](max) NULL," & vbCrLf &
														vbTab & "[Comment] [varchar](max) NULL)" & vbCrLf &
														" ON [PRIMARY]")
				AllDataservLog.AddLogItem("Table 'AdvancedFluidCalibration' created.", LogItem.DataservEvents.DatabaseTableCreateCompleted, LogLevel.Info)
				ListTablesExist = True
			Else
				ListTablesExist = True
			End If
		Catch ex As Exception
			' Like every handler in this method, this logs the message and stack trace and then
			' returns normally, so the last failure is not reported to the caller.
			AllDataservLog.AddLogItem("Table 'AdvancedFluidCalibration' creation failed.", LogItem.DataservEvents.DatabaseTableCreateCompleted, ex.Message, ex.StackTrace, LogLevel.Info)
		End Try

	End Sub

End Module
