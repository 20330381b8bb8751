' A Windows form that, when its run button is pressed, goes through every table relation whose
' child table is "Circuit", pages through the parent table's key values, and rewrites the parent
' row's mapped columns from the ScanItems stored on each linked Cycle row wherever they differ.
' The work runs on a background task. It reports progress through three properties that raise
' PropertyChanged, and Load binds a label, a label and the run button to them. Column mappings
' come from the field mappings of every cycle's circuit output mappings that target the parent
' table.
Imports AlveZa.[Global].Functions
Public Class frmFixHistoryFromScanItems
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises the event on whatever thread calls it, so callers off the UI thread must go through
    ''' InvokePropertyChanged instead.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal prop As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(prop))
    End Sub

    ''' <summary>
    ''' Bound controls must be updated on the UI thread, so the event is marshalled through the
    ''' parent, or through the form itself when it has none, when called from the worker task.
    ''' </summary>
    Private Sub InvokePropertyChanged(ByVal prop As String)
        ' The parent is checked before the form itself; when the form has no parent, the form's
        ' own handle decides whether marshalling is needed.
        If Not Me.Parent Is Nothing Then
            If Me.Parent.InvokeRequired Then
                Me.Parent.Invoke(New Action(Sub() NotifyPropertyChanged(prop)))
            Else
                NotifyPropertyChanged(prop)
            End If
        ElseIf Me.InvokeRequired Then
            Me.Invoke(New Action(Sub() NotifyPropertyChanged(prop)))
        Else
            NotifyPropertyChanged(prop)
        End If
    End Sub

    ''' <summary>
    ''' Set to 1 at the start of each relation and incremented after each page, so once a relation
    ''' finishes it shows one past the last page that had rows.
    ''' </summary>
    Dim _currentPage As Long = 0
    Public Property CurrentPage As Long
        Get
            Return _currentPage
        End Get
        Set(ByVal value As Long)
            _currentPage = value
            InvokePropertyChanged("CurrentPage")
        End Set
    End Property

    Dim _message As String = ""
    Public Property Message As String
        Get
            Return _message
        End Get
        Set(ByVal value As String)
            _message = value
            InvokePropertyChanged("Message")
        End Set
    End Property

    Dim _runbuttonenable As Boolean = True
    Public Property RunButtonEnable As Boolean
        Get
            Return _runbuttonenable
        End Get
        Set(ByVal value As Boolean)
            _runbuttonenable = value
            InvokePropertyChanged("RunButtonEnable")
        End Set
    End Property

    ''' <summary>
    ''' Task.Run returns at once. Exceptions from PerformUpdate are caught inside the task and shown
    ''' through Message, so the outer Catch only sees failures that happen while starting the task.
    ''' </summary>
    Private Sub RunButton_Click(sender As Object, e As EventArgs) Handles RunButton.Click
        Try
            Task.Run(
                Sub()
                    Try

                        RunButtonEnable = False
                        PerformUpdate()
                    Catch ex As Exception
                        Message = String.Format("Failure: {0} - {1}", ex.Message, ex.StackTrace)
                    End Try


                    ' Reached after both success and failure, so the button is always re-enabled
                    ' when the task ends.
                    RunButtonEnable = True

                End Sub)
        Catch ex As Exception
            Message = String.Format("Failure: {0} - {1}", ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Totals the counts returned by UpdateScanItemFields across all relations and pages, and
    ''' reports the sum when every relation is done.
    ''' </summary>
    Private Sub PerformUpdate()
        Message = "Performing Update"

        Dim rowsUpdated As Integer = 0
        'Go through each table that loads ScanItems and was mapped to a Custom Table, and then go back into the old custom table
        'Copy the ScanItems into the existing Join Tables
        For Each rel In GetCheckParentTables()

            ' Pages are 1-based, so OFFSET is (page - 1) * pageSize; for example, page 3 skips 200
            ' rows and fetches the next 100.
            Dim page As Integer = 1
            CurrentPage = page
            Dim pageSize As Integer = 100
            'store temp data
            Dim cyclesDT As DataSet = Nothing
            ' The loop body always runs at least once and stops only after a page comes back
            ' empty, so each relation ends with one query that returns no rows.
            Do
                ' Only the first relation field is used as the key, and ordering by it keeps the
                ' OFFSET/FETCH pages stable between queries.
                cyclesDT = AllBeltadorTables(rel.ParentTable).Database.QuickQuery($"SELECT {rel.RelationFields(0).ParentField} FROM {rel.ParentTable} ORDER BY {rel.RelationFields(0).ParentField} OFFSET {(page - 1) * pageSize} ROWS FETCH NEXT {pageSize} ROWS ONLY")
                For Each cycRow As DataRow In cyclesDT.Tables(0).Rows
                    ' The key value must convert to Integer, because it is spliced into the WHERE
                    ' clauses as a number.
                    rowsUpdated += UpdateScanItemFields(rel, CInt(cycRow(rel.RelationFields(0).ParentField)))
                Next

                page += 1
                CurrentPage = page

            Loop While Not cyclesDT Is Nothing AndAlso cyclesDT.Tables.Count > 0 AndAlso cyclesDT.Tables(0).Rows.Count > 0
        Next

        Message = $"Done. Rows Updated: {rowsUpdated}"
    End Sub


    ''' <summary>
    ''' Returns one count for each child row that needed an update, so a parent row linked to
    ''' several child rows may be updated and counted more than once.
    ''' </summary>
    Private Function UpdateScanItemFields(rel As BeltadorData.Relation, cid As Integer) As Integer
        Dim rowsUpdated As Integer = 0

        ' The child table must have a Cycle_ID column, since each matching row is used to look up
        ' a Cycle.
        Dim cyclemapsDS As DataSet = AllBeltadorTables(rel.ChildTable).Database.QuickQuery($"SELECT Cycle_ID FROM {rel.ChildTable} WHERE {rel.RelationFields(0).ChildField} = {cid}")
        For Each cyclemapRow As DataRow In cyclemapsDS.Tables(0).Rows

            Dim cycleDs As DataSet = AllBeltadorTables("Cycle").Database.QuickQuery($"SELECT ScanItems FROM [Cycle] WHERE [Cycle_ID] = {cyclemapRow("Cycle_ID")}")
            ' Takes the first row unconditionally; if the Cycle row is missing, the exception ends
            ' the whole run and is reported through Message.
            Dim scanItems As ScanItemCollection = DeserializeFromBase64(cycleDs.Tables(0).Rows(0)("ScanItems"))

            Dim odic As List(Of KeyValuePair(Of String, String)) = GetScanItemColumnMappings(rel)
            Dim sel As String = "SELECT"
            ' For example, mappings [("Weight","NetWeight"),("Lot","LotNo")] build "SELECT
            ' NetWeight,LotNo FROM [T] WHERE [ID] = 42".
            sel = String.Format("{0} {1}", sel, String.Join(",", (From kvp In odic Select kvp.Value).ToArray))
            sel = String.Format("{0} FROM [{1}] WHERE [{2}] = {3}", sel, rel.ParentTable, rel.RelationFields(0).ParentField, cid)
            Dim ds As DataSet = AllBeltadorTables(rel.ParentTable).Database.QuickQuery(sel)

            'Make sure the db is matching scan
            Dim needUpdate As Boolean = False
            ' Assumes the parent row for cid exists.
            Dim row = ds.Tables(0).Rows(0)
            For Each kvp In odic
                ' Scan items missing from the collection are ignored; a present item triggers an
                ' update when its column is DBNull or holds a different value.
                If Not scanItems.Item(kvp.Key) Is Nothing AndAlso (IsDBNull(row(kvp.Value)) OrElse Not row(kvp.Value) = scanItems.Item(kvp.Key).Value) Then
                    needUpdate = True
                End If
            Next

            'Update the row if anything doesn't match
            If needUpdate Then
                Dim upd As String = String.Format("UPDATE [{0}] SET", rel.ParentTable)
                Dim setCount As Integer = 0
                ' Case-insensitive, so when several scan items map to the same column, only the
                ' first mapping in the list is written.
                Dim setColumns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 0 To odic.Count - 1
                    If Not scanItems.Item(odic(i).Key) Is Nothing AndAlso setColumns.Add(odic(i).Value) Then
                        ' A comma goes before every column-value pair except the first.
                        If setCount > 0 Then
                            upd = String.Format("{0},", upd)
                        End If
                        setCount += 1
                        'add column-value pair to update statement
                        upd = String.Format("{0} [{1}] = '{2}'", upd, odic(i).Value, Replace(Convert.ToString(scanItems.Item(odic(i).Key).Value), "'", "''"))
                    End If
                Next
                ' Every mapped column whose scan item is present is written, not only the ones
                ' that differed.
                upd = String.Format("{0} WHERE [{1}] = {2}", upd, rel.RelationFields(0).ParentField, cid)
                AllBeltadorTables(rel.ParentTable).Database.QuickNonQuery(upd)

                rowsUpdated += 1
            End If
        Next

        Return rowsUpdated
    End Function

    'Returns the different mapping between the ScanItem Name and the database column name where they are mapped
    Private Function GetScanItemColumnMappings(rel As BeltadorData.Relation) As List(Of KeyValuePair(Of String, String))
        ' The key is the scan item name and the value is the destination column. The same pair can
        ' appear more than once when several cycles map it.
        Dim returnList As New List(Of KeyValuePair(Of String, String))
        Dim scanItemFields = (From cyc As BeltadorCycle.Cycle In AllBeltadorCycles
                      From cir As BeltadorCycle.Circuit In cyc.Circuits
                      From om As BeltadorData.OutputMapping In cir.OutputMappings
                      Where om.DestinationTable.Name = rel.ParentTable
                      Select om
                      From mf As BeltadorData.FieldMapping In om.FieldMappings
                      Where mf.Source.ToUpper.Contains("SCANITEM")
                      Select mf).ToArray
        For Each mapp In scanItemFields


            'extract scanitem name
            Dim scanItem As String = ""
            ' For example, Source "Cycle.ScanItem.Weight.Value" leaves "Weight.Value", and
            ' "x::ScanItem::Lot::Text" leaves "Lot::Text". Splitting on "::" and "." then takes
            ' "Weight" or "Lot". Sources holding SCANITEM in any other form leave the name empty
            ' and are skipped.
            If mapp.Source.ToUpper.Contains(".SCANITEM.") Then
                Dim idx As Integer = mapp.Source.ToUpper.IndexOf(".SCANITEM.")
                Dim valarr As String() = mapp.Source.Substring(idx + ".SCANITEM.".Length).Split(New String() {"::", "."}, StringSplitOptions.RemoveEmptyEntries)
                scanItem = valarr(0)
            ElseIf mapp.Source.ToUpper.Contains("::SCANITEM::") Then
                Dim idx As Integer = mapp.Source.ToUpper.IndexOf("::SCANITEM::")
                Dim valarr As String() = mapp.Source.Substring(idx + "::SCANITEM::".Length).Split(New String() {"::", "."}, StringSplitOptions.RemoveEmptyEntries)
                scanItem = valarr(0)
            End If
            If Not String.IsNullOrEmpty(scanItem) Then

                returnList.Add(New KeyValuePair(Of String, String)(scanItem, mapp.Destination.Name))
            End If
        Next

        Return returnList
    End Function
    ''' <summary>
    ''' Only relations whose child table is "Circuit" are processed; each returned relation's parent
    ''' table is scanned by PerformUpdate.
    ''' </summary>
    Private Function GetCheckParentTables() As BeltadorData.Relation()
        Dim rels = (From relobj As BeltadorData.Relation In AllBeltadorTableRelations Where relobj.ChildTable = "Circuit" Select relobj).ToArray
        Return rels


    End Function


    ''' <summary>
    ''' Binding to the form's own properties makes the controls refresh whenever PropertyChanged is
    ''' raised. Any exception while binding is swallowed, so the form still opens.
    ''' </summary>
    Private Sub frmFixHistoryFromScanItems_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            lblCurrentPage.DataBindings.Add("Text", Me, "CurrentPage")
            lblMessage.DataBindings.Add("Text", Me, "Message")
            RunButton.DataBindings.Add("Enabled", Me, "RunButtonEnable")
        Catch ex As Exception

        End Try
    End Sub
End Class
