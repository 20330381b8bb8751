' Stand-in for the maker's DataservCycle library (not available): cycles and the cycle list.
Imports System.Runtime.Serialization

Namespace Global.DataservCycle

    ''' <summary>
    ''' A test cycle: one CYCLE entry of Cycle.xml (Name, StringModeTag, NumericModeTag,
    ''' BarcodePermissionTag, StartCycleIdentity, WATCHDOGRULE rows, the AUTOSTART name and the
    ''' Inficon sniffers of its BELTADORINFICON / DATASERVINFICON rows) with its circuits, the
    ''' CIRCUIT entries of Circuit.xml whose Cycle column names it.
    ''' A started cycle is a copy of the configured one; its circuit list (Circuits, also reached
    ''' as RunningCircuits) then holds the circuits still running, and it carries the request, the
    ''' scan items and the Cycle table's row id. A cycle is saved to CycleState.bin with
    ''' BinaryFormatter, so everything it holds is serializable; the request is kept only when its
    ''' type is.
    ''' </summary>
    <Serializable>
    Public Class Cycle

        Private Const CircuitSchema As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""CIRCUITS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""CIRCUIT"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""Cycle"" type=""xs:string"" />              <xs:element name=""StartOn"" type=""xs:string"" />              <xs:element name=""FinalDataTrigger"" type=""xs:string"" />              <xs:element name=""FinalDataWriteback"" type=""xs:string"" />              <xs:element name=""StepNumberTag"" type=""xs:string"" />              <xs:element name=""ErrorStepNumberTag"" type=""xs:string"" default="""" />              <xs:element name=""CaptureManualCircuits"" type=""xs:boolean"" default=""false"" />              <xs:element name=""SkipConditional"" type=""xs:string"" minOccurs=""0"" />              <xs:element name=""Recipe"" type=""xs:string"" />              <xs:element name=""SerialScanItem"" minOccurs=""0"" type=""xs:string"" />              <xs:element name=""CircuitIDTag"" type=""xs:string"" default="""" />              <xs:element name=""FailedToWriteHistoryPromptTag"" type=""xs:string"" default="""" />              <xs:element name=""FailedToWriteHistoryPromptValue"" type=""xs:string"" default="""" />              <xs:element name=""FailedToWriteHistoryPromptFunction"" type=""xs:string"" default="""" />              <xs:element maxOccurs=""unbounded"" name=""OUTPUTMAPPING"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Name"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""PRINTLINK"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""name"" type=""xs:string"" />                    <xs:element name=""PRINTCONDITION"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""condition"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element name=""FILETEMPLATE"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""name"" type=""xs:string"" />                    <xs:element name=""FILESAVECONDITION"">                      <xs:complexType>                        <xs:sequence>                          <xs:element name=""condition"" type=""xs:string"" />                        </xs:sequence>                      </xs:complexType>                    </xs:element>                  </xs:sequence>                </xs:complexType>              </xs:element>              <xs:element maxOccurs=""unbounded"" name=""SPAWNEDCIRCUIT"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Name"" type=""xs:string"" />                    <xs:element name=""SpawnStyle"" type=""xs:int"" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType> <xs:unique name=""Constraint2"">" & vbCrLf & "              <xs:selector xpath="".//CIRCUIT"" />" & vbCrLf & "              <xs:field xpath=""Name"" />" & vbCrLf & "              </xs:unique> </xs:element></xs:schema>"

        Private Const OutputMappingSchema As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""OUTPUTMAPPINGS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""OUTPUTMAPPING"" maxOccurs=""unbounded"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""Table"" type=""xs:string"" />              <xs:element maxOccurs=""unbounded"" name=""Mapping"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Source"" type=""xs:string"" />                    <xs:element name=""Destination"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"

        Public Property Name As String = ""
        Public Property StringModeTag As String = ""
        Public Property NumericModeTag As String = ""
        Public Property BarcodePermissionTag As String = ""
        ''' <summary>The parse statement whose value a scan's CYCLE item must equal to start this cycle.</summary>
        Public Property StartCycleIdentity As String = ""
        Public Property WatchdogRules As New List(Of DataservWatchdog.Rule)
        ''' <summary>Names of the Inficon sniffer devices the cycle uses.</summary>
        Public Property Sniffers As New List(Of String)

        Private _Circuits As New CircuitCollection

        ' Run state of a started cycle.
        Public Property CycleID As Long
        Public Property ScanItems As New ScanItemCollection
        Public Property IsRunThisModel As Boolean
        Public Property RunThisModelRecipes As New RecipeCollection
        Public Property KeyComponentsVerified As Boolean = True
        ''' <summary>The circuits this cycle skips on a condition when it starts.</summary>
        Public Property ConditionalCircuitSkips As New List(Of Circuit)
        Public Property WatchdogStatus As DataservWatchdog.Rule.RuleCheckStatus = DataservWatchdog.Rule.RuleCheckStatus.Unevaluated
        ''' <summary>Set when the next read of the cycle's result is to be reported first.</summary>
        Public Property AlertReadResult As Boolean

        Private _GUID As String = System.Guid.NewGuid.ToString
        <NonSerialized> Private _Request As Global.AlveZa.Components.Communications.Request
        Private _SavedRequest As Object
        <NonSerialized> Private _Machine As MachineInfo

        Public Sub New()
        End Sub

        ''' <summary>Builds the cycle from its Cycle.xml row; its circuits are read from Circuit.xml and
        ''' their output mappings from OutputMapping.xml (destination tables from tables).</summary>
        Public Sub New(row As DataRow, tables As DataservData.TableCollection)
            Name = ConfigRow.Text(row, "Name")
            StringModeTag = ConfigRow.Text(row, "StringModeTag")
            NumericModeTag = ConfigRow.Text(row, "NumericModeTag")
            BarcodePermissionTag = ConfigRow.Text(row, "BarcodePermissionTag")
            StartCycleIdentity = ConfigRow.Text(row, "StartCycleIdentity")
            For Each ruleRow As DataRow In ConfigRow.Children(row, "WATCHDOGRULE")
                WatchdogRules.Add(New DataservWatchdog.Rule(ruleRow))
            Next
            For Each sniffer As String In {"BELTADORINFICON", "DATASERVINFICON"}
                For Each snifferRow As DataRow In ConfigRow.Children(row, sniffer)
                    If ConfigRow.Text(snifferRow, "Name") <> "" Then Sniffers.Add(ConfigRow.Text(snifferRow, "Name"))
                Next
            Next

            Dim circuitData As DataSet = ConfigRow.ReadConfiguration("Circuit.xml", CircuitSchema)
            Dim mappingData As DataSet = ConfigRow.ReadConfiguration("OutputMapping.xml", OutputMappingSchema)
            For Each circuitRow As DataRow In circuitData.Tables("CIRCUIT").Rows
                If String.Equals(ConfigRow.Text(circuitRow, "Cycle").Trim, Name.Trim, StringComparison.OrdinalIgnoreCase) Then
                    _Circuits.Add(New Circuit(circuitRow, mappingData, tables))
                End If
            Next
        End Sub

        ''' <summary>The cycle's circuits: the configured ones, or for a started cycle those still running.</summary>
        Public Property Circuits As CircuitCollection
            Get
                Return _Circuits
            End Get
            Set(value As CircuitCollection)
                _Circuits = If(value, New CircuitCollection)
            End Set
        End Property

        ''' <summary>The circuits of a started cycle that have not completed (the same list as Circuits).</summary>
        Public Property RunningCircuits As CircuitCollection
            Get
                Return Circuits
            End Get
            Set(value As CircuitCollection)
                Circuits = value
            End Set
        End Property

        ''' <summary>The request that started the cycle; setting it takes over the request's GUID.</summary>
        Public Property Request As Global.AlveZa.Components.Communications.Request
            Get
                Return _Request
            End Get
            Set(value As Global.AlveZa.Components.Communications.Request)
                _Request = value
                If value IsNot Nothing Then _GUID = value.GUID.ToString
            End Set
        End Property

        ''' <summary>Identifies this run of the cycle (the starting request's GUID).</summary>
        Public Property GUID As String
            Get
                Return _GUID
            End Get
            Set(value As String)
                _GUID = value
            End Set
        End Property

        ''' <summary>The station the cycle runs on.</summary>
        Public ReadOnly Property Machine As MachineInfo
            Get
                If _Machine Is Nothing Then _Machine = New MachineInfo
                Return _Machine
            End Get
        End Property

        <OnSerializing>
        Private Sub KeepSerializableRequest(context As StreamingContext)
            _SavedRequest = If(_Request IsNot Nothing AndAlso _Request.GetType.IsSerializable, _Request, Nothing)
        End Sub

        <OnSerialized>
        Private Sub ReleaseSavedRequest(context As StreamingContext)
            _SavedRequest = Nothing
        End Sub

        <OnDeserialized>
        Private Sub RestoreRequest(context As StreamingContext)
            _Request = TryCast(_SavedRequest, Global.AlveZa.Components.Communications.Request)
            _SavedRequest = Nothing
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function

        ''' <summary>
        ''' The station a cycle runs on. FireStreams raises StreamsFired for the cycle, so whoever
        ''' pushes stream values to the clients can do it then.
        ''' </summary>
        Public Class MachineInfo
            Public Event StreamsFired(sender As Object, cycle As Cycle)

            Public ReadOnly Property Name As String
                Get
                    Return Environment.MachineName
                End Get
            End Property

            Public Sub FireStreams(cycle As Cycle)
                RaiseEvent StreamsFired(Me, cycle)
            End Sub
        End Class
    End Class

    ''' <summary>The Cycle table's CompletionStatus column: a run closed normally, or closed by ResetAllCycles.</summary>
    Public Enum CompletionStatus
        Open = 0
        Closed = 1
        Closed_Updating = 2
    End Enum

    ''' <summary>The configured cycles, or the running ones; found by index or by cycle name.</summary>
    <Serializable>
    Public Class CycleCollection
        Inherits NamedItemCollection(Of Cycle)

        Protected Overrides Function KeyOf(item As Cycle) As String
            Return item.Name
        End Function
    End Class

End Namespace
