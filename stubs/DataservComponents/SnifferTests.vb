' Stand-in for the maker's DataservComponents library (not available): sniffer (leak detector) tests kept in SnifferTests.xml, iGuide models and station settings.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization
Imports AlveZa.Components.Tags
Imports Newtonsoft.Json

Namespace Global.DataservComponents.SnifferTests

    ''' <summary>A preset written to the PLC before a sniffer test: the tag (full name) and its value.</summary>
    <Serializable>
    Public Class SnifferPreset
        <XmlAttribute> Public Property Tag As String = ""
        <XmlAttribute> Public Property Value As String = ""
    End Class

    ''' <summary>One sniff point: its limits, the tag that reports the measured rate, and the result.</summary>
    <Serializable>
    Public Class SnifferTestPoint
        <XmlAttribute> Public Property Index As Integer
        <XmlAttribute> Public Property Name As String = ""
        <XmlAttribute> Public Property LowLimit As Double
        <XmlAttribute> Public Property HighLimit As Double
        <XmlAttribute> Public Property ActualTag As String = ""
        <XmlIgnore> Public Property ActualValue As Double?
        <XmlIgnore> Public ReadOnly Property Passed As Boolean
            Get
                Return ActualValue.HasValue AndAlso ActualValue.Value >= LowLimit AndAlso ActualValue.Value <= HighLimit
            End Get
        End Property
    End Class

    ''' <summary>A sniffer test of a recipe: presets for the PLC and the points to sniff.</summary>
    <Serializable>
    Public Class SnifferTest
        <XmlAttribute> Public Property Id As Long
        <XmlAttribute> Public Property Recipe As String = ""
        <XmlAttribute> Public Property Name As String = ""
        ''' <summary>The tag (full name) in which the PLC reports the point being sniffed.</summary>
        <XmlAttribute> Public Property CurrentIndexTag As String = ""
        <XmlIgnore> Public Property CurrentIndex As Integer = -1
        <XmlElement("Preset")> Public Property Presets As New List(Of SnifferPreset)
        <XmlElement("Point")> Public Property Points As New List(Of SnifferTestPoint)
    End Class

    Public Module SnifferTestHelpers

        ''' <summary>Reads each point's measured rate from its ActualTag.</summary>
        <Extension>
        Public Sub SetActualValues(ByVal test As SnifferTest, ByVal taglist As TagList)
            For Each p In test.Points
                If String.IsNullOrEmpty(p.ActualTag) Then Continue For
                Dim t = taglist.Tag(p.ActualTag)
                Dim v As Double
                If t IsNot Nothing AndAlso t.Value IsNot Nothing AndAlso Double.TryParse(t.Value.ToString, v) Then p.ActualValue = v Else p.ActualValue = Nothing
            Next
        End Sub

        ''' <summary>Reads the point the PLC is sniffing from CurrentIndexTag.</summary>
        <Extension>
        Public Sub SetCurrentIndex(ByVal test As SnifferTest, ByVal taglist As TagList)
            If String.IsNullOrEmpty(test.CurrentIndexTag) Then Return
            Dim t = taglist.Tag(test.CurrentIndexTag)
            Dim i As Integer
            If t IsNot Nothing AndAlso t.Value IsNot Nothing AndAlso Integer.TryParse(t.Value.ToString, i) Then test.CurrentIndex = i
        End Sub

        ''' <summary>Writes the test's presets through the engine's PLC writer (copies of the tags carrying the preset values).</summary>
        Public Function WritePresets(ByVal test As SnifferTest, ByVal taglist As TagList, ByVal writer As Func(Of List(Of Tag), Integer)) As Integer
            Dim tags As New List(Of Tag)
            For Each p In test.Presets
                Dim t = taglist.Tag(p.Tag)
                If t Is Nothing Then Throw New InvalidOperationException("Sniffer test " & test.Id & " preset tag '" & p.Tag & "' does not exist.")
                Dim copy = DirectCast(AlveZa.Global.Functions.Clone(t), Tag)
                copy.Value = p.Value
                tags.Add(copy)
            Next
            Return writer(tags)
        End Function

        ''' <summary>
        ''' Writes the test's point results for a circuit as a file of the output cache of that table
        ''' (dataPath\OutputCache\TableName\*.xml), one row per point.
        ''' </summary>
        Public Sub WriteToOutputCacheByTable(ByVal test As SnifferTest, ByVal circuitId As Long, ByVal dataPath As String, ByVal table As Object)
            Dim tableName As String = CStr(table.Name)
            Dim dt As New DataTable(tableName)
            For Each c In {"CircuitID", "SnifferTestID", "PointIndex", "PointName", "LowLimit", "HighLimit", "ActualValue", "Result"}
                dt.Columns.Add(c)
            Next
            For Each p In test.Points
                dt.Rows.Add(circuitId, test.Id, p.Index, p.Name, p.LowLimit, p.HighLimit, If(p.ActualValue.HasValue, CObj(p.ActualValue.Value), DBNull.Value), If(p.Passed, "PASS", "FAIL"))
            Next
            Dim folder = Path.Combine(dataPath, "OutputCache", tableName)
            Directory.CreateDirectory(folder)
            Dim ds As New DataSet("OutputCache")
            ds.Tables.Add(dt)
            ds.WriteXml(Path.Combine(folder, String.Format("{0:yyyyMMddHHmmssfff}_{1}_{2}.xml", Now, circuitId, Guid.NewGuid.ToString("N"))), XmlWriteMode.WriteSchema)
        End Sub
    End Module

    ''' <summary>Station settings of the sniffer customization (a JSON file).</summary>
    Public Class SnifferSettings
        Public Property StationCode As String = ""
        Public Property DisableZero As Boolean
        Public Property MoMappings As New Dictionary(Of String, String)
        Public Property SkuMappings As New Dictionary(Of String, String)

        Public Shared Function GetSettings(ByVal jsonFile As String) As SnifferSettings
            Return JsonConvert.DeserializeObject(Of SnifferSettings)(File.ReadAllText(jsonFile))
        End Function
    End Class

    ''' <summary>A leak detector test program (iGuide).</summary>
    Public Interface IGuide
        ReadOnly Property Name As String
        ReadOnly Property ProgramNumber As Integer
        ReadOnly Property NumberOfJoints As Integer
        ReadOnly Property MeasureTime As Double
        ReadOnly Property WaitTime As Double
        ReadOnly Property GasA As String
        ReadOnly Property GasNumber As Integer
        ReadOnly Property GlobalLow As Double
        ReadOnly Property GlobalHigh As Double
        ReadOnly Property LowLimits As Double()
        ReadOnly Property HighLimits As Double()
    End Interface

    ''' <summary>A unit model (its type codes) and the iGuide that tests it.</summary>
    Public Class Model
        Public Property Types As String() = {}
        Public Property Guide As IGuide
    End Class

    ''' <summary>Reads the models file: MODELS/MODEL(TYPE*, GUIDE(@Name, @ProgramNumber, @MeasureTime, @WaitTime, @GasA, @GasNumber, @GlobalLow, @GlobalHigh, JOINT(@Low, @High)*)).</summary>
    Public NotInheritable Class Sniffer
        Private Sub New()
        End Sub

        Private Class Guide
            Implements IGuide
            Public Property Name As String Implements IGuide.Name
            Public Property ProgramNumber As Integer Implements IGuide.ProgramNumber
            Public Property NumberOfJoints As Integer Implements IGuide.NumberOfJoints
            Public Property MeasureTime As Double Implements IGuide.MeasureTime
            Public Property WaitTime As Double Implements IGuide.WaitTime
            Public Property GasA As String Implements IGuide.GasA
            Public Property GasNumber As Integer Implements IGuide.GasNumber
            Public Property GlobalLow As Double Implements IGuide.GlobalLow
            Public Property GlobalHigh As Double Implements IGuide.GlobalHigh
            Public Property LowLimits As Double() Implements IGuide.LowLimits
            Public Property HighLimits As Double() Implements IGuide.HighLimits
        End Class

        Private Shared Function Attr(ByVal e As XElement, ByVal name As String, ByVal defaultValue As String) As String
            Dim a = e.Attribute(name)
            Return If(a Is Nothing, defaultValue, a.Value)
        End Function

        Public Shared Function GetModels(ByVal xmlFile As String) As List(Of Model)
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Dim result As New List(Of Model)
            For Each m In XDocument.Load(xmlFile).Root.Elements("MODEL")
                Dim g = m.Element("GUIDE")
                If g Is Nothing Then Continue For
                Dim joints = g.Elements("JOINT").ToList
                ' The limits hold one entry more than the joints, the last unused (999), as the recipe fills one row past the last joint.
                Dim lows = joints.Select(Function(j) Double.Parse(Attr(j, "Low", "999"), inv)).Concat({999.0}).ToArray
                Dim highs = joints.Select(Function(j) Double.Parse(Attr(j, "High", "999"), inv)).Concat({999.0}).ToArray
                result.Add(New Model With {
                    .Types = m.Elements("TYPE").Select(Function(t) t.Value.Trim).ToArray,
                    .Guide = New Guide With {
                        .Name = Attr(g, "Name", ""), .ProgramNumber = Integer.Parse(Attr(g, "ProgramNumber", "0"), inv),
                        .NumberOfJoints = joints.Count,
                        .MeasureTime = Double.Parse(Attr(g, "MeasureTime", "0"), inv), .WaitTime = Double.Parse(Attr(g, "WaitTime", "0"), inv),
                        .GasA = Attr(g, "GasA", ""), .GasNumber = Integer.Parse(Attr(g, "GasNumber", "0"), inv),
                        .GlobalLow = Double.Parse(Attr(g, "GlobalLow", "0"), inv), .GlobalHigh = Double.Parse(Attr(g, "GlobalHigh", "0"), inv),
                        .LowLimits = lows, .HighLimits = highs}})
            Next
            Return result
        End Function
    End Class

End Namespace

Namespace Global.DataservComponents.SnifferTests.Data

    ''' <summary>The sniffer tests of an XML file (SNIFFERTESTS/SnifferTest), by Id.</summary>
    Public Class SnifferTestDiskRepo
        Private ReadOnly _path As String
        Private _tests As New Dictionary(Of Long, SnifferTest)

        Public Sub New(ByVal path As String)
            _path = path
        End Sub

        Public ReadOnly Property Values As IEnumerable(Of SnifferTest)
            Get
                Return _tests.Values.ToList
            End Get
        End Property

        ''' <summary>Reads the file again; a missing file is created empty.</summary>
        Public Sub Load()
            Dim serializer As New XmlSerializer(GetType(List(Of SnifferTest)), New XmlRootAttribute("SNIFFERTESTS"))
            If Not File.Exists(_path) Then
                Dim dir = Path.GetDirectoryName(_path)
                If Not String.IsNullOrEmpty(dir) Then Directory.CreateDirectory(dir)
                Using w As New StreamWriter(_path)
                    serializer.Serialize(w, New List(Of SnifferTest))
                End Using
            End If
            Using r As New StreamReader(_path)
                Dim list = DirectCast(serializer.Deserialize(r), List(Of SnifferTest))
                _tests = list.GroupBy(Function(t) t.Id).ToDictionary(Function(g) g.Key, Function(g) g.First)
            End Using
        End Sub
    End Class

End Namespace
