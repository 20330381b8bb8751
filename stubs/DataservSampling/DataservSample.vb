' Stand-in for the maker's DataservSampling library (not available): stream-sampling definitions from StreamSampling.xml and their output mappings.

Namespace Global.DataservSampling

    ''' <summary>
    ''' One SAMPLING row of StreamSampling.xml (Name, TriggerTag, TriggerValue, IndexingTag,
    ''' SampleType, SampleInterval) with the output mappings it names, built from OutputMapping.xml.
    ''' SampleIndex and LastValue carry the sampling state between ticks.
    ''' </summary>
    <Serializable()>
    Public Class DataservSample

        Public Enum SamplingTypes
            ''' <summary>Sampled while TriggerTag equals TriggerValue, once per new IndexingTag value.</summary>
            PLC = 0
            ''' <summary>Sampled every SampleInterval milliseconds while TriggerTag equals TriggerValue.</summary>
            AdHoc = 1
        End Enum

        Public Property Name As String
        Public Property TriggerTag As String
        Public Property TriggerValue As String
        Public Property IndexingTag As String
        Public Property SamplingType As SamplingTypes
        ''' <summary>Milliseconds between AdHoc samples.</summary>
        Public Property SampleInterval As Integer
        Public Property SampleIndex As Integer
        Public Property LastValue As String = ""
        Public Property OutputMappings As New List(Of DataservData.OutputMapping)

        ''' <param name="row">The SAMPLING row.</param>
        ''' <param name="mappingNames">Its OUTPUTMAPPING rows (Name).</param>
        ''' <param name="mappingDefinitions">OutputMapping.xml: OUTPUTMAPPING (Name, Display, Table) with Mapping rows (Source, Destination).</param>
        ''' <param name="tables">The configured tables the mappings write to.</param>
        Public Sub New(row As DataRow, mappingNames As DataRow(), mappingDefinitions As DataSet, tables As DataservData.TableCollection)
            Name = CStr(row("Name"))
            TriggerTag = TextOf(row, "TriggerTag")
            TriggerValue = TextOf(row, "TriggerValue")
            IndexingTag = TextOf(row, "IndexingTag")
            SamplingType = CType(If(row.IsNull("SampleType"), 0, CInt(row("SampleType"))), SamplingTypes)
            SampleInterval = If(row.IsNull("SampleInterval"), 0, CInt(row("SampleInterval")))

            For Each nameRow As DataRow In mappingNames
                Dim mappingName As String = CStr(nameRow("Name"))
                Dim definitions() As DataRow = mappingDefinitions.Tables("OUTPUTMAPPING").Select("Name='" & mappingName.Replace("'", "''") & "'")
                If definitions.Length = 0 Then
                    Throw New ArgumentException($"Stream sampling '{Name}' names output mapping '{mappingName}', which OutputMapping.xml does not define.")
                End If
                Dim definition As DataRow = definitions(0)
                Dim mappingRows() As DataRow = mappingDefinitions.Tables("Mapping").Select("OUTPUTMAPPING_Id=" & definition("OUTPUTMAPPING_Id").ToString())
                OutputMappings.Add(New DataservData.OutputMapping(tables(CStr(definition("Table"))), mappingName, mappingRows))
            Next
        End Sub

        Private Shared Function TextOf(row As DataRow, column As String) As String
            If row.IsNull(column) Then Return ""
            Return CStr(row(column))
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>The loaded samplings, by position or by name (case-insensitive).</summary>
    <Serializable()>
    Public Class DataservSampleCollection
        Implements IEnumerable(Of DataservSample)

        Private ReadOnly _items As New List(Of DataservSample)

        Public Function Add(sample As DataservSample) As Integer
            SyncLock _items
                _items.Add(sample)
                Return _items.Count - 1
            End SyncLock
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As DataservSample
            Get
                Return _items(index)
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As DataservSample
            Get
                Return _items.FirstOrDefault(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of DataservSample) Implements IEnumerable(Of DataservSample).GetEnumerator
            Return _items.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace

Namespace Global.DataservData

    ''' <summary>The timer of an AdHoc sampling: it elapses every SampleInterval milliseconds with itself as sender.</summary>
    Public Class SampleTimer
        Inherits System.Timers.Timer

        Public ReadOnly Property Sample As DataservSampling.DataservSample

        Public Sub New(sample As DataservSampling.DataservSample)
            MyBase.New(If(sample.SampleInterval > 0, sample.SampleInterval, 1000))
            Me.Sample = sample
            AutoReset = True
        End Sub
    End Class

    Public Class SampleTimerCollection
        Implements IEnumerable(Of SampleTimer)

        Private ReadOnly _items As New List(Of SampleTimer)

        Public Function Add(timer As SampleTimer) As Integer
            SyncLock _items
                _items.Add(timer)
                Return _items.Count - 1
            End SyncLock
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As SampleTimer
            Get
                Return _items(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of SampleTimer) Implements IEnumerable(Of SampleTimer).GetEnumerator
            Return _items.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
