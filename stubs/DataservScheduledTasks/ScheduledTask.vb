' Stand-in for the maker's DataservScheduledTasks library (not available): tasks read from ScheduledTask.xml and fired on their schedule.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Threading

Namespace Global.DataservScheduledTasks

    ''' <summary>
    ''' One Task row of ScheduledTask.xml. Start arms a timer from Mode, RepeatingMode and DayOfWeek;
    ''' each time the task is due it raises ScheduledTaskFired (the engine performs the Action).
    ''' </summary>
    Public Class ScheduledTask

        ''' <summary>Disabled never fires, Repeating fires on RepeatingMode, AtStart fires once when started.</summary>
        Public Enum ScheduleMode
            Disabled = 0
            Repeating = 1
            AtStart = 2
        End Enum

        Public Enum RepeatMode
            EveryMinute = 0
            Hourly = 1
            Daily = 2
            Weekly = 3
        End Enum

        Public Enum ActionType
            PLCWrite = 0
            ManualFunction = 1
            FileCopy = 2
            TableCopy = 3
            ExecuteCommandLine = 4
        End Enum

        ''' <summary>Internal tasks are only timed; RaisedEvent tasks are handed to the engine when they fire.</summary>
        Public Enum TriggerType
            Internal = 0
            RaisedEvent = 1
        End Enum

        Public Event ScheduledTaskFired(ByVal sender As Object, ByVal e As EventArgs)

        Public Property Display As String = ""
        Public Property Mode As ScheduleMode
        Public Property RepeatingMode As RepeatMode
        Public Property DayOfWeek As DayOfWeek
        Public Property Action As ActionType
        Public Property TriggerMode As TriggerType
        Public Property WriteTags As New List(Of WriteTag)
        Public Property CommandLines As New List(Of String)
        Public Property TableMapping As TableMapping
        Public Property FileSource As FileLocation
        Public Property FileDestination As FileLocation

        Private _timer As Timer
        Private ReadOnly _lock As New Object

        Public Sub New(ByVal row As DataRow)
            Display = CStr(Field(row, "Display", ""))
            Mode = CType(CInt(Field(row, "Mode", 0)), ScheduleMode)
            RepeatingMode = CType(CInt(Field(row, "RepeatingMode", 0)), RepeatMode)
            DayOfWeek = CType(CInt(Field(row, "DayOfWeek", 0)) Mod 7, DayOfWeek)
            Action = CType(CInt(Field(row, "Action", 0)), ActionType)
            TriggerMode = CType(CInt(Field(row, "TriggerType", 0)), TriggerType)
            For Each rel As DataRelation In row.Table.ChildRelations
                If rel.ChildTable.TableName = "FileCopy" Then
                    For Each fc As DataRow In row.GetChildRows(rel)
                        FileSource = New FileLocation(CType(CInt(Field(fc, "SourceType", 0)), FileLocation.LocationType), CStr(Field(fc, "SourcePath", "")))
                        FileDestination = New FileLocation(CType(CInt(Field(fc, "DestinationType", 0)), FileLocation.LocationType), CStr(Field(fc, "DestinationPath", "")))
                    Next
                End If
            Next
        End Sub

        Private Shared Function Field(ByVal row As DataRow, ByVal column As String, ByVal defaultValue As Object) As Object
            If Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return defaultValue
            Return row(column)
        End Function

        Public Sub Start()
            SyncLock _lock
                StopTask()
                Select Case Mode
                    Case ScheduleMode.Disabled
                    Case ScheduleMode.AtStart
                        _timer = New Timer(AddressOf Fire, Nothing, 0, Timeout.Infinite)
                    Case Else
                        Arm()
                End Select
            End SyncLock
        End Sub

        Private Sub StopTask()
            SyncLock _lock
                If _timer IsNot Nothing Then _timer.Dispose()
                _timer = Nothing
            End SyncLock
        End Sub

        ''' <summary>The next moment after 'from' at which the task is due.</summary>
        Private Function NextDue(ByVal from As Date) As Date
            Select Case RepeatingMode
                Case RepeatMode.EveryMinute
                    Return from.Date.AddHours(from.Hour).AddMinutes(from.Minute + 1)
                Case RepeatMode.Hourly
                    Return from.Date.AddHours(from.Hour + 1)
                Case RepeatMode.Daily
                    Return from.Date.AddDays(1)
                Case Else
                    Dim days As Integer = (CInt(DayOfWeek) - CInt(from.DayOfWeek) + 7) Mod 7
                    If days = 0 Then days = 7
                    Return from.Date.AddDays(days)
            End Select
        End Function

        Private Sub Arm()
            Dim wait As TimeSpan = NextDue(Now) - Now
            If wait < TimeSpan.Zero Then wait = TimeSpan.Zero
            _timer = New Timer(AddressOf Fire, Nothing, CLng(wait.TotalMilliseconds), Timeout.Infinite)
        End Sub

        Private Sub Fire(ByVal state As Object)
            Try
                RaiseEvent ScheduledTaskFired(Me, EventArgs.Empty)
            Catch
                ' A failing handler must not stop the schedule.
            End Try
            SyncLock _lock
                If _timer IsNot Nothing AndAlso Mode = ScheduleMode.Repeating Then
                    _timer.Dispose()
                    Arm()
                End If
            End SyncLock
        End Sub

        Public Overrides Function ToString() As String
            Return Display
        End Function
    End Class

    ''' <summary>A tag to write when a PLCWrite task fires; ValueSource is parsed at each firing.</summary>
    Public Class WriteTag
        Public Property ValueSource As String
        Public Property Tag As Object

        Public Sub New(ByVal valueSource As Object, ByVal tag As Object)
            Me.ValueSource = If(valueSource Is Nothing OrElse IsDBNull(valueSource), "", valueSource.ToString)
            Me.Tag = tag
        End Sub
    End Class

    ''' <summary>The tables and TableMappingCriterion rows of a TableCopy task.</summary>
    Public Class TableMapping
        Public Property SourceTable As String
        Public Property DestinationTable As String
        Public Property TableMappingCriteria As DataRow()

        Public Sub New(ByVal sourceTable As String, ByVal destinationTable As String, ByVal criteria As DataRow())
            Me.SourceTable = sourceTable
            Me.DestinationTable = destinationTable
            Me.TableMappingCriteria = If(criteria, New DataRow() {})
        End Sub
    End Class

    ''' <summary>A file or a folder used by FileCopy tasks.</summary>
    Public Class FileLocation
        Public Enum LocationType
            File = 0
            Directory = 1
        End Enum

        Public Property Type As LocationType
        Public Property Path As String

        Public Sub New(ByVal type As LocationType, ByVal path As String)
            Me.Type = type
            Me.Path = path
        End Sub

        ''' <summary>Copies the source file, or every file of the source folder, here. False when nothing could be copied.</summary>
        Public Function Push(ByVal source As FileLocation) As Boolean
            If source Is Nothing OrElse String.IsNullOrEmpty(source.Path) OrElse String.IsNullOrEmpty(Path) Then Return False
            Try
                Dim files As String()
                If source.Type = LocationType.Directory Then
                    If Not IO.Directory.Exists(source.Path) Then Return False
                    files = IO.Directory.GetFiles(source.Path)
                Else
                    If Not IO.File.Exists(source.Path) Then Return False
                    files = {source.Path}
                End If
                For Each f As String In files
                    Dim target As String
                    If Type = LocationType.Directory Then
                        IO.Directory.CreateDirectory(Path)
                        target = IO.Path.Combine(Path, IO.Path.GetFileName(f))
                    Else
                        Dim dir = IO.Path.GetDirectoryName(Path)
                        If Not String.IsNullOrEmpty(dir) Then IO.Directory.CreateDirectory(dir)
                        target = Path
                    End If
                    IO.File.Copy(f, target, True)
                Next
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class

    Public Class ScheduledTaskCollection
        Inherits Collection(Of ScheduledTask)

        Default Public Overloads ReadOnly Property Item(ByVal display As String) As ScheduledTask
            Get
                Return Me.FirstOrDefault(Function(t) String.Equals(t.Display, display, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

End Namespace
