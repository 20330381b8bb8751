' Rewrites columns of parent-table records with the values held in the serialized scan items
' stored on Cycle rows. A click on the run button starts PerformUpdate on a background task, which
' pages through the key column of every table whose relation has Circuit as its child table. For
' each key, UpdateScanItemFields finds the linked cycles, decodes their ScanItemCollection and
' rewrites the mapped columns that differ. GetScanItemColumnMappings works out which scan item
' feeds which column from the loaded cycle output mappings. Progress and results reach the form
' through three properties whose setters raise PropertyChanged on the UI thread, so the bindings
' made at load can refresh the controls.
#Region "Imports"
Imports System.ComponentModel
#End Region

Public Class frmFixHistoryFromScanItems
    Implements INotifyPropertyChanged
#Region "Properties"
    ''' <summary>
    ''' Backing field for CurrentPage, which is bound to the page label and holds the number of the
    ''' next page to be read.
    ''' </summary>
    Private _currentPage As Int64 = 0
    Private _message As String = ""
    Private _runbuttonenable As Boolean = True
#End Region

#Region "Events"
    Private Sub RunButton_Click(sender As Object, e As EventArgs) Handles RunButton.Click
        Try
            ' The update runs on a thread-pool thread so the form stays responsive. The property
            ' setters it calls marshal their notifications back to the UI thread.
            Task.Run(Sub()
                         Try
                             RunButtonEnable = False
                             PerformUpdate()
                         Catch ex As Exception
                             Message = String.Format("Failure: {0} - {1}", ex.Message, ex.StackTrace)
                         End Try

                         ' Reached after success or after a caught failure, so the button is
                         ' always re-enabled once the work ends.
                         RunButtonEnable = True
                     End Sub)
        Catch ex As Exception
            ' Only catches failures that occur while starting the task. Errors raised inside the
            ' task are handled by the inner Try.
            Message = String.Format("Failure: {0} - {1}", ex.Message, ex.StackTrace)
        End Try
    End Sub
#End Region

#Region "Private Methods"
    Private Sub PerformUpdate()
        Message = "Performing Update"
        Dim count As Integer = 0

        ' Only the first relation field of each relation is used as the key, both here and in
        ' UpdateScanItemFields.
        For Each r In GetCheckParentTables()
            Dim pageCount As Integer = 1
            CurrentPage = pageCount
            Dim recordsPerPage As Integer = 100
            Dim ds As DataSet = Nothing

            Do
                ' The keys are read in pages of 100 ordered by the key column. For example,
                ' pageCount 3 gives OFFSET 200 ROWS FETCH NEXT 100 ROWS ONLY.
                ds = modMainProgram.AllBeltadorTables(r.ParentTable).Database.QuickQuery($"SELECT {r.RelationFields(0).ParentField} FROM {r.ParentTable} ORDER BY {r.RelationFields(0).ParentField} OFFSET {(pageCount - 1) * recordsPerPage} ROWS FETCH NEXT {recordsPerPage} ROWS ONLY")

                For Each dr As DataRow In ds.Tables(0).Rows
                    ' The key value is passed to an Integer parameter, so it must convert to a
                    ' whole number.
                    count += UpdateScanItemFields(r, dr(r.RelationFields(0).ParentField))
                Next

                pageCount += 1
                CurrentPage = pageCount
            Loop While ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0
        Next

        Message = $"Done. Rows Updated: {count}"
    End Sub

    Private Function UpdateScanItemFields(rel As DataservData.Relation, cid As Integer) As Integer
        Dim countUpdated As Integer = 0

        ' Finds every child row linked to this parent key and takes its Cycle_ID. Each child row
        ' is handled on its own, so one parent row can be updated and counted more than once.
        Dim ds1 As DataSet = modMainProgram.AllBeltadorTables(rel.ChildTable).Database.QuickQuery($"SELECT Cycle_ID FROM {rel.ChildTable} WHERE {rel.RelationFields(0).ChildField} = {cid}")

        For Each drChild As DataRow In ds1.Tables(0).Rows
            'Query Cycles ScanItems for given Cycle_ID
            Dim dsCycle As DataSet = modMainProgram.AllBeltadorTables("Cycle").Database.QuickQuery($"SELECT ScanItems FROM [Cycle] WHERE [Cycle_ID] = {drChild("Cycle_ID")}")
            Dim drCycle As DataRow = dsCycle.Tables(0).AsEnumerable().ElementAtOrDefault(0)
            ' Cycles that are missing or have no stored scan items are skipped and leave the
            ' parent row unchanged.
            If drCycle Is Nothing OrElse IsDBNull(drCycle("ScanItems")) Then Continue For
            Dim siColl As ScanItemCollection = DirectCast([Global].Functions.DeserializeFromBase64(CStr(drCycle("ScanItems"))), ScanItemCollection)

            'Loop thru mapping to create a query with all the values
            Dim mappings As List(Of KeyValuePair(Of String, String)) = GetScanItemColumnMappings(rel)
            ' With no mappings there are no columns to compare, so no query is built.
            If mappings.Count = 0 Then Continue For
            Dim scanItemField As String = "SELECT"
            scanItemField = $"{scanItemField} {String.Join(",", mappings.Select(Function(kvp) kvp.Value).ToArray)}"
            scanItemField = $"{scanItemField} FROM [{rel.ParentTable}] WHERE [{rel.RelationFields(0).ParentField}] = {cid}"

            Dim ds2 As DataSet = modMainProgram.AllBeltadorTables(rel.ParentTable).Database.QuickQuery(scanItemField)

            'Check against existing record
            Dim IsUpdated As Boolean = False
            ' Expects the parent row for cid to exist. If it does not, Rows(0) throws, the run
            ' stops, and the error is shown through Message.
            Dim dr1 As DataRow = ds2.Tables(0).Rows(0)

            For Each mp As KeyValuePair(Of String, String) In mappings
                If siColl(mp.Key) IsNot Nothing Then
                    ' A column is marked for update when its value is null or differs from the
                    ' scan item value. Scan items missing from the collection are not compared.
                    If ((IsDBNull(dr1(mp.Value))) OrElse (Not dr1(mp.Value) = siColl(mp.Key).Value)) Then IsUpdated = True
                End If
            Next

            'Update Values if they are not the same
            If IsUpdated Then
                Dim updateStatement As String = $"UPDATE [{rel.ParentTable}] SET"
                Dim hasField As Boolean = False
                ' Two scan items can map to the same column. The set keeps the first mapping for
                ' each column, so no column is assigned twice in the SET list.
                Dim setColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For idx As Integer = 0 To mappings.Count - 1
                    If siColl(mappings(idx).Key) IsNot Nothing AndAlso setColumns.Add(mappings(idx).Value) Then
                        If hasField Then
                            updateStatement = $"{updateStatement},"
                        End If

                        ' Each value is written as a quoted string with any single quotes doubled.
                        ' For example, O'Neil becomes 'O''Neil'.
                        updateStatement = $"{updateStatement} [{mappings(idx).Value}] = '{$"{siColl(mappings(idx).Key).Value}".Replace("'", "''")}'"
                        hasField = True
                    Else
                        'we will not update the record with null values
                    End If
                Next

                updateStatement = $"{updateStatement} WHERE [{rel.RelationFields(0).ParentField}] = {cid}"

                modMainProgram.AllBeltadorTables(rel.ParentTable).Database.QuickNonQuery(updateStatement)

                ' Counts one update per cycle, not per column changed.
                countUpdated += 1
            End If
        Next

        Return countUpdated
    End Function

    ''' <summary>
    ''' Returns pairs of scan item name (the key) and destination column (the value). The same pair
    ''' can appear more than once when several cycles map the same field.
    ''' </summary>
    Private Function GetScanItemColumnMappings(rel As DataservData.Relation) As List(Of KeyValuePair(Of String, String))
        Dim returnList As New List(Of KeyValuePair(Of String, String))
        'Get All Cycles Entities that equate to the table we care about

        Dim scanItemField As DataservData.FieldMapping() = (From cyc As BeltadorCycle.Cycle In modMainProgram.AllBeltadorCycles
                                                            From cir As BeltadorCycle.Circuit In cyc.Circuits
                                                            From om As DataservData.OutputMapping In cir.OutputMappings
                                                            Where om.DestinationTable.Name = rel.ParentTable
                                                            Select om
                                                            From mf As DataservData.FieldMapping In om.FieldMappings
                                                            Where mf.Source.ToUpper.Contains("SCANITEM")
                                                            Select mf).ToArray()

        'Map them to ScanItems
        For Each mapping In scanItemField
            'Find it's contained ScanItem Name
            Dim scanItem As String = ""
            If mapping.Source.ToUpper.Contains(".SCANITEM.") Then
                'mapping.Source contains .ScanItem.
                Dim index As Integer = mapping.Source.ToUpper.IndexOf(".SCANITEM.")
                ' Takes the text after the marker and keeps only its first segment. For example, a
                ' source of Cycle.ScanItem.Weight::Value yields Weight.
                Dim subField As String = mapping.Source.Substring(index + ".SCANITEM.".Length)
                Dim ss As String() = subField.Split(New String() {"::", "."}, StringSplitOptions.RemoveEmptyEntries)
                scanItem = ss(0)
            ElseIf mapping.Source.ToUpper.Contains("::SCANITEM::") Then
                'mapping.Source contains ::ScanItem::
                Dim index As Integer = mapping.Source.ToUpper.IndexOf("::SCANITEM::")
                Dim subField As String = mapping.Source.Substring(index + "::SCANITEM::".Length)
                Dim ss As String() = subField.Split(New String() {"::", "."}, StringSplitOptions.RemoveEmptyEntries)
                scanItem = ss(0)
            End If

            'Map ScanItem to Column Name
            If Not String.IsNullOrEmpty(scanItem) Then
                ' Sources that contain SCANITEM without either delimited marker leave scanItem
                ' empty and are dropped.
                returnList.Add(New KeyValuePair(Of String, String)(scanItem, mapping.Destination.Name))
            End If
        Next

        Return returnList
    End Function

    Private Function GetCheckParentTables() As DataservData.Relation()
        ' Selects the relations whose child table is Circuit. Their parent tables are the tables
        ' that PerformUpdate repairs.
        Return (From r As DataservData.Relation In modMainProgram.AllBeltadorTableRelations
                Where r.ChildTable = "Circuit"
                Select r).ToArray()
    End Function

#End Region

#Region "INotifyPropertyChanged implementation"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(prop As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
    End Sub

    ''' <summary>
    ''' Bound controls must be updated on the thread that owns them. Invoke blocks the worker until
    ''' the notification has run there.
    ''' </summary>
    Private Sub InvokePropertyChanged(prop As String)
        ' With no Parent, PropertyChanged is raised on the form's own thread.
        If Parent IsNot Nothing Then
            If Parent.InvokeRequired Then
                Parent.Invoke(Sub() NotifyPropertyChanged(prop))
            Else
                NotifyPropertyChanged(prop)
            End If
        ElseIf Me.InvokeRequired Then
            Me.Invoke(Sub() NotifyPropertyChanged(prop))
        Else
            NotifyPropertyChanged(prop)
        End If
    End Sub

    Public Property CurrentPage As Int64
        Get
            Return Me._currentPage
        End Get
        Set(value As Int64)
            Me._currentPage = value
            InvokePropertyChanged("CurrentPage")
        End Set
    End Property

    Public Property Message As String
        Get
            Return Me._message
        End Get
        Set(value As String)
            Me._message = value
            InvokePropertyChanged("Message")
        End Set
    End Property

    Public Property RunButtonEnable As Boolean
        Get
            Return Me._runbuttonenable
        End Get
        Set(value As Boolean)
            Me._runbuttonenable = value
            InvokePropertyChanged("RunButtonEnable")
        End Set
    End Property

#End Region

#Region "Windows Events"

    Private Sub frmFixHistoryFromScanItems_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            ' Each binding listens for PropertyChanged on this form, so setting a property from
            ' the worker updates the label or the button state.
            Me.lblCurrentPage.DataBindings.Add("Text", Me, "CurrentPage")
            Me.lblMessage.DataBindings.Add("Text", Me, "Message")
            Me.RunButton.DataBindings.Add("Enabled", Me, "RunButtonEnable")
        Catch ex As Exception

        End Try
    End Sub
#End Region
End Class
