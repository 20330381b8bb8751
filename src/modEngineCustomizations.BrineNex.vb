Imports System.IO
Imports AlveZa.Components.Tags

Partial Module modEngineCustomizations

#Region " BrineNexInficon Results "

    ''' <summary>
    ''' True once the iGuide sniffer test of the running unit has been judged; the circuit's end
    ''' then writes the results file (WriteOutBrinenexXml), and the next cycle start clears it.
    ''' </summary>
    Public BrineNexInficon_TestPerformed As Boolean = False

    ''' <summary>
    ''' The tags that receive the first failing sniff point and its leak rate (both "0" at cycle
    ''' start and after a pass).
    ''' </summary>
    Public Const BrineNexInficonFailurePoint As String = "TAGGROUP::DATASERVTAGS::TAG::FAILUREPOINT"
    Public Const BrineNexInficonFailureRate As String = "TAGGROUP::DATASERVTAGS::TAG::FAILURERATE"
    Private Const BrineNexInficonLeakStatus As String = "TAGGROUP::DATASERVTAGS::TAG::LEAKSTATUS"

    ''' <summary>
    ''' The layout of the sniffer results file (BrinenexSnifferXml): the unit (UUT_INFO: type, TA),
    ''' the station (TEST_STATION: code, Operator, Status) and one LEAK_POINT row per sniffed point
    ''' of every test run on the unit (Test, Point, LeakRate, LowLimit, HighLimit, Status).
    ''' </summary>
    Public ReadOnly SnifferSchema As String =
        "<?xml version=""1.0"" encoding=""utf-8""?>" &
        "<xs:schema id=""SNIFFER_RESULT"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"" xmlns:msdata=""urn:schemas-microsoft-com:xml-msdata"">" &
        "<xs:element name=""SNIFFER_RESULT"" msdata:IsDataSet=""true""><xs:complexType><xs:choice minOccurs=""0"" maxOccurs=""unbounded"">" &
        "<xs:element name=""UUT_INFO""><xs:complexType><xs:sequence>" &
        "<xs:element name=""type"" type=""xs:string"" minOccurs=""0"" />" &
        "<xs:element name=""TA"" type=""xs:string"" minOccurs=""0"" />" &
        "</xs:sequence></xs:complexType></xs:element>" &
        "<xs:element name=""TEST_STATION""><xs:complexType><xs:sequence>" &
        "<xs:element name=""code"" type=""xs:string"" minOccurs=""0"" />" &
        "<xs:element name=""Operator"" type=""xs:string"" minOccurs=""0"" />" &
        "<xs:element name=""Status"" type=""xs:string"" minOccurs=""0"" />" &
        "</xs:sequence></xs:complexType></xs:element>" &
        "<xs:element name=""LEAK_POINT""><xs:complexType><xs:sequence>" &
        "<xs:element name=""Test"" type=""xs:int"" minOccurs=""0"" />" &
        "<xs:element name=""Point"" type=""xs:int"" minOccurs=""0"" />" &
        "<xs:element name=""LeakRate"" type=""xs:double"" minOccurs=""0"" />" &
        "<xs:element name=""LowLimit"" type=""xs:double"" minOccurs=""0"" />" &
        "<xs:element name=""HighLimit"" type=""xs:double"" minOccurs=""0"" />" &
        "<xs:element name=""Status"" type=""xs:string"" minOccurs=""0"" />" &
        "</xs:sequence></xs:complexType></xs:element>" &
        "</xs:choice></xs:complexType></xs:element></xs:schema>"

    Private Class BrineNexSniffPoint
        Public Sub New(point As Integer, leakRate As Double, lowLimit As Double, highLimit As Double)
            Me.Point = point
            Me.LeakRate = leakRate
            Me.LowLimit = lowLimit
            Me.HighLimit = highLimit
        End Sub

        Public ReadOnly Property Point As Integer
        Public ReadOnly Property LeakRate As Double
        Public ReadOnly Property LowLimit As Double
        Public ReadOnly Property HighLimit As Double
        Public ReadOnly Property Passed As Boolean
            Get
                Return LeakRate >= LowLimit AndAlso LeakRate <= HighLimit
            End Get
        End Property
    End Class

    Private ReadOnly _BrineNexLock As New Object
    ''' <summary>
    ''' The points of the last judged test, until AppendTestToSubzeroXml adds them to the results.
    ''' </summary>
    Private _BrineNexPendingPoints As List(Of BrineNexSniffPoint) = Nothing

    ''' <summary>
    ''' Judges the iGuide test just finished on the first Inficon: each sniffed point's leak rate
    ''' (InficonIGuideLeakRate_Point_n_Numeric, for n up to InficonIGuideSniffPoints_Numeric) must lie
    ''' within the running BrineNex circuit's recipe limits LeakRate{n}Low..LeakRate{n}High. Returns 1
    ''' for a pass and 2 for a fail, as the pass/fail tag expects. LEAKSTATUS gets PASS or FAIL, and
    ''' on a fail the failure point and rate tags get the first failing point and its rate. A value
    ''' or limit that cannot be read fails the test.
    ''' </summary>
    Public Function IsSubzeroSnifferPass() As Integer
        Dim result As Integer = 2
        Try
            Dim inficonGroup As String = "Inficon_" & GbipDeviceCollection(0).Name
            Dim sniffPoints As Integer = CInt(AllBeltadorTaglist.Tag(inficonGroup, "InficonIGuideSniffPoints_Numeric").Value)

            Dim points As New List(Of BrineNexSniffPoint)
            Dim firstFailure As BrineNexSniffPoint = Nothing
            For point As Integer = 1 To sniffPoints
                Dim rate As Double = CDbl(AllBeltadorTaglist.Tag(inficonGroup, $"InficonIGuideLeakRate_Point_{point}_Numeric").Value)
                Dim sniffPoint As New BrineNexSniffPoint(point, rate, BrineNexRecipeLimit($"LeakRate{point}Low"), BrineNexRecipeLimit($"LeakRate{point}High"))
                points.Add(sniffPoint)
                If firstFailure Is Nothing AndAlso Not sniffPoint.Passed Then firstFailure = sniffPoint
            Next

            result = If(firstFailure Is Nothing, 1, 2)
            SetBrineNexResultTags(If(firstFailure Is Nothing, "PASS", "FAIL"),
                                  If(firstFailure Is Nothing, "0", firstFailure.Point.ToString),
                                  If(firstFailure Is Nothing, "0", firstFailure.LeakRate.ToString))
            AllBeltadorLog.AddLogItem($"BrineNex Inficon - Sniffer test of {sniffPoints} points: {If(result = 1, "PASS", $"FAIL at point {firstFailure?.Point}")}.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

            SyncLock _BrineNexLock
                _BrineNexPendingPoints = points
            End SyncLock
        Catch ex As Exception
            result = 2
            SetBrineNexResultTags("FAIL", "0", "0")
            AllBeltadorLog.AddLogItem("BrineNex Inficon - Sniffer test could not be judged.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' A limit from the running BrineNex circuit's active recipe; throws when it has none.
    ''' </summary>
    Private Function BrineNexRecipeLimit(fieldName As String) As Double
        Dim value As Object = RegularExpression.Parse("RUNNINGCIRCUIT::" & BrineNexInficon_CircuitName & "::ACTIVERECIPETABLEVALUE::" & fieldName, Nothing)
        If TypeOf value Is Tag Then value = CType(value, Tag).Value
        If value Is Nothing OrElse IsDBNull(value) OrElse Not IsNumeric(value) Then
            Throw New InvalidOperationException($"Circuit '{BrineNexInficon_CircuitName}' has no recipe limit '{fieldName}'.")
        End If
        Return CDbl(value)
    End Function

    ''' <summary>
    ''' Sets the leak status, failure point and failure rate tags; a tag the configuration lacks is
    ''' skipped.
    ''' </summary>
    Private Sub SetBrineNexResultTags(leakStatus As String, failurePoint As String, failureRate As String)
        Dim values As New Dictionary(Of String, String) From {
            {BrineNexInficonLeakStatus, leakStatus}, {BrineNexInficonFailurePoint, failurePoint}, {BrineNexInficonFailureRate, failureRate}}
        For Each tagValue In values
            Dim resultTag As Tag = AllBeltadorTaglist.Tag(tagValue.Key)
            If resultTag IsNot Nothing Then resultTag.Value = tagValue.Value
        Next
    End Sub

    ''' <summary>
    ''' Adds the last judged test to the results (BrinenexSnifferXml): one LEAK_POINT row per point,
    ''' numbered as the unit's next test, and the station's Status becomes that test's PASS or FAIL.
    ''' A test is added once; further calls before the next judgement do nothing.
    ''' </summary>
    Public Sub AppendTestToSubzeroXml()
        SyncLock _BrineNexLock
            If _BrineNexPendingPoints Is Nothing Then Exit Sub
            Try
                Dim leakPoints As DataTable = BrinenexSnifferXml.Tables("LEAK_POINT")
                If leakPoints Is Nothing Then
                    AllBeltadorLog.AddLogItem("BrineNex Inficon - No sniffer results were started for this unit; the test is not recorded.", LogItem.DataservEvents.CustomizationError, LogLevel.Info)
                    Exit Sub
                End If

                Dim testNumber As Integer = 1
                For Each existing As DataRow In leakPoints.Rows
                    If Not IsDBNull(existing("Test")) AndAlso CInt(existing("Test")) >= testNumber Then testNumber = CInt(existing("Test")) + 1
                Next

                Dim passed As Boolean = True
                For Each sniffPoint In _BrineNexPendingPoints
                    Dim pointRow As DataRow = leakPoints.NewRow()
                    pointRow("Test") = testNumber
                    pointRow("Point") = sniffPoint.Point
                    pointRow("LeakRate") = sniffPoint.LeakRate
                    pointRow("LowLimit") = sniffPoint.LowLimit
                    pointRow("HighLimit") = sniffPoint.HighLimit
                    pointRow("Status") = If(sniffPoint.Passed, "PASS", "FAIL")
                    leakPoints.Rows.Add(pointRow)
                    passed = passed AndAlso sniffPoint.Passed
                Next

                If BrinenexSnifferXml.Tables.Contains("TEST_STATION") Then
                    For Each stationRow As DataRow In BrinenexSnifferXml.Tables("TEST_STATION").Rows
                        stationRow("Status") = If(passed, "PASS", "FAIL")
                    Next
                End If
                _BrineNexPendingPoints = Nothing
            Catch ex As Exception
                AllBeltadorLog.AddLogItem("BrineNex Inficon - Failed to add the sniffer test to the results.", LogItem.DataservEvents.CustomizationError, ex.Message, ex.StackTrace, LogLevel.Info)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Writes the unit's sniffer results (BrinenexSnifferXml, with any test not yet added) to
    ''' ConfigurationDataPath\SnifferResults\&lt;TA&gt;_&lt;yyyyMMdd_HHmmss&gt;.xml. With ResetAfterWrite
    ''' the results are cleared and BrineNexInficon_TestPerformed is reset for the next unit. Throws
    ''' when no results were started for the unit.
    ''' </summary>
    Public Sub WriteOutBrinenexXml(ByVal ResetAfterWrite As Boolean)
        AppendTestToSubzeroXml()
        SyncLock _BrineNexLock
            Dim unitTable As DataTable = BrinenexSnifferXml.Tables("UUT_INFO")
            If unitTable Is Nothing OrElse unitTable.Rows.Count = 0 Then
                Throw New InvalidOperationException("No BrineNex sniffer results were started for this unit.")
            End If

            Dim serial As String = If(IsDBNull(unitTable.Rows(0)("TA")), "", CStr(unitTable.Rows(0)("TA")))
            For Each invalid In Path.GetInvalidFileNameChars()
                serial = serial.Replace(invalid, "_"c)
            Next
            Dim folder As String = Path.Combine([Global].Configuration.ConfigurationDataPath, "SnifferResults")
            Directory.CreateDirectory(folder)
            Dim resultFile As String = Path.Combine(folder, $"{serial}_{DateTime.Now:yyyyMMdd_HHmmss}.xml")
            BrinenexSnifferXml.WriteXml(resultFile)
            AllBeltadorLog.AddLogItem($"BrineNex Inficon - Results written to '{resultFile}'.", LogItem.DataservEvents.Checkpoint, LogLevel.Info)

            If ResetAfterWrite Then
                BrinenexSnifferXml.Clear()
                BrineNexInficon_TestPerformed = False
            End If
        End SyncLock
    End Sub

#End Region

End Module
