' Loads the program's print, sampling, environment and test-device settings from XML files under
' ConfigurationDataPath and turns them into runtime objects held in shared module-level
' collections. Each loader first gives a DataSet a fixed inline schema, then reads the file if
' there is one, and builds one object per row. The print-layout, environment and Inficon loaders
' also repair the stored data: they fill in defaults, convert images, or create a missing or
' unreadable file. Ad-hoc stream samplings get a timer whose ticks run SampleStreamAdHoc, which
' checks a trigger tag and calls ProcessOutgoingData. Device events are routed to logging handlers
' and to a health-test processor that runs on a background task.
Imports DataservParseEngine.TagParsing
Imports AlveZa.Components.Tags
Imports DataservPLC.Device
Imports DataservPLC.Comm
Imports AlveZa.DataservClient
Imports System.IO
Imports System.ServiceProcess
Imports DataservLog
Imports AlveZa.DataservCore
Imports DataservData
Imports AlveZa.DataservNotifications
Imports DataservCore.Operations.Admin
Imports System.Data
Imports System.Data.OleDb
Imports AlveZa.Communications
Imports AlveZa.Communications.Rs232
Imports System.Runtime.CompilerServices
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml
Imports ParallelExtensionsExtras
Imports DataservOPCClient.OPCInterfaceItem

Imports System.Data.SqlClient
Imports DataservHybridUI
Imports DataservHybridUI.Implementation
Imports DataservEngineerTools
Imports DataservOptionCodes
Imports DataservCommunications
Imports DataservScheduledTasks
Imports DataservGraphics
Imports DataservNotification
Imports DataservCustomizations
Imports DataservCustomizations.VELVELOR
Imports DataservCustomizations.Galradex
Imports DataservSampling
Imports DataservPlugin
Imports DataservCommandLine
Imports System.Xml
Imports DataservCore
Imports System.IO.Compression
Imports Newtonsoft.Json
Imports NModbus
Imports NModbus.Data
Imports NModbus.Utility
Imports NModbus.IO
Imports DataservAutoDiscovery
Imports DataservAnalytics
Imports System.Net.Http
Imports Oracle.ManagedDataAccess.Client
Imports DataservCycle
Imports DataservTranslation
Imports AlveZa.DataservOperations
Imports DataservWatchdog
Imports DataservManualOperations
Imports DataservKeyComponent
Imports DataservDesktopStream
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.Timers

Partial Public Module modMainProgram


#Region "Declares"

#End Region

#Region "Load"
    ''' <summary>
    ''' Builds AllDataservPrintLinks from PrintLink.xml, one DataservPrintLink per PRINTLINK row.
    ''' The list is not cleared here, so calling this again appends a second copy of every link.
    ''' </summary>
    Private Sub LoadPrintLinks()
        Dim temp As New DataSet
        Dim schema As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" & _
                               "  <xs:element name=""PRINTLINKS"">" & _
                               "    <xs:complexType>" & _
                               "      <xs:sequence>" & _
                               "        <xs:element name=""PRINTLINK"">" & _
                               "          <xs:complexType>" & _
                               "            <xs:sequence>" & _
                               "              <xs:element name=""NAME"" type=""xs:string"" />" & _
                               "              <xs:element name=""LAYOUT"" type=""xs:string"" />" & _
                               "              <xs:element name=""MAPPING"" type=""xs:string"" />" & _
                               "              <xs:element name=""PRINTER"" type=""xs:string"" />" & _
                               "              <xs:element name=""COLOR"" type=""xs:boolean"" />" & _
                               "              <xs:element name=""COPIES"" type=""xs:int"" />" & _
                               "              <xs:element name=""PAPERNAME"" type=""xs:string"" />" & _
                               "              <xs:element name=""MARGINS"" type=""xs:string"" />" & _
                               "              <xs:element name=""RESOLUTION"" type=""xs:string"" />" & _
                               "              <xs:element name=""PAPERHEIGHT"" type=""xs:decimal"" />" & _
                               "              <xs:element name=""PAPERWIDTH"" type=""xs:decimal"" />" & _
                               "              <xs:element name=""ROTATION"" type=""xs:int"" />" & _
                               "              <xs:element name=""LANDSCAPE"" type=""xs:boolean"" />" & _
                               "              <xs:element name=""PAPERFIT"" type=""xs:int"" />" & _
                                "              <xs:element name=""XPOS"" type=""xs:decimal"" />" & _
                               "              <xs:element name=""YPOS"" type=""xs:decimal"" />" & _
                              "              <xs:element name=""SCALEHORIZONTAL"" type=""xs:boolean"" minOccurs=""0"" />" & _
                               "              <xs:element name=""SCALEVERTICAL"" type=""xs:boolean"" minOccurs=""0"" />" & _
                               "            </xs:sequence>" & _
                               "          </xs:complexType>" & _
                               "        </xs:element>" & _
                               "      </xs:sequence>" & _
                               "    </xs:complexType>" & _
                               "  </xs:element>" & _
                               "</xs:schema>"
        ' The schema must be read before the data. It creates the PRINTLINK table and its typed
        ' columns even when no file exists, so Tables("PRINTLINK") below is never Nothing and the
        ' loop simply runs zero times. It also makes ReadXml convert COLOR, COPIES, PAPERHEIGHT
        ' and the other columns to their declared types rather than leaving them as strings.
        temp.ReadXmlSchema(New StringReader(schema))

        ' A missing file is not an error. It leaves the table empty, so no links are added.
        If File.Exists(Global.AlveZa.Global.Configuration.ConfigurationDataPath & "PrintLink.xml") Then
            Try
                temp.ReadXml(Global.AlveZa.Global.Configuration.ConfigurationDataPath & "PrintLink.xml")
            Catch ex As Exception
                ' A file that fails to read is kept as it is, and the caller logs the failure.
                Throw
            End Try
        End If
        Dim count As Integer
        ' The bounds run from 0 to Rows.Count - 1. An empty table gives the range 0 to -1, so the
        ' body never runs.
        For count = 0 To temp.Tables("PRINTLINK").Rows.Count - 1
            Dim link As New DataservGraphics.DataservPrintLink(temp.Tables("PRINTLINK").Rows(count))
            AllDataservPrintLinks.Add(link)
        Next
    End Sub
    ''' <summary>
    ''' Builds AllDataservPrintMappings from PrintMapping.xml, one DataservPrintMapping per
    ''' PRINTMAPPING row, and appends without clearing. Each PRINTMAPPING element can hold any
    ''' number of FIELD children. The schema makes the DataSet store these in a separate FIELD table
    ''' linked to the parent through a nested relation, so the constructor is handed only the parent
    ''' row.
    ''' </summary>
    Private Sub LoadPrintMappings()
        Dim temp As New DataSet
        Dim schema As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" & _
                               "  <xs:element name=""PRINTMAPPINGS"">" & _
                               "    <xs:complexType>" & _
                               "      <xs:sequence>" & _
                               "        <xs:element name=""PRINTMAPPING"">" & _
                               "          <xs:complexType>" & _
                               "            <xs:sequence>" & _
                               "              <xs:element maxOccurs=""unbounded"" name=""FIELD"">" & _
                               "                <xs:complexType>" & _
                               "                  <xs:attribute name=""source"" type=""xs:string"" use=""required"" />" & _
                               "                  <xs:attribute name=""variable"" type=""xs:string"" use=""required"" />" & _
                               "                </xs:complexType>" & _
                               "              </xs:element>" & _
                               "            </xs:sequence>" & _
                               "            <xs:attribute name=""name"" type=""xs:string"" use=""required"" />" & _
                               "          </xs:complexType>" & _
                               "        </xs:element>" & _
                               "      </xs:sequence>" & _
                               "    </xs:complexType>" & _
                               "  </xs:element>" & _
                               "</xs:schema>"
        ' Reading the schema first guarantees a PRINTMAPPING table, which stays empty when
        ' PrintMapping.xml does not exist.
        temp.ReadXmlSchema(New StringReader(schema))

        If File.Exists(Global.AlveZa.Global.Configuration.ConfigurationDataPath & "PrintMapping.xml") Then
            Try
                temp.ReadXml(Global.AlveZa.Global.Configuration.ConfigurationDataPath & "PrintMapping.xml")
            Catch ex As Exception
                ' A file that fails to read is kept as it is, and the caller logs the failure.
                Throw
            End Try
        End If
        Dim count As Integer
        ' Only the top-level mapping rows are walked here. FIELD rows are reached through their
        ' parent row, not by a separate loop.
        For count = 0 To temp.Tables("PRINTMAPPING").Rows.Count - 1
            Dim mapping As New DataservGraphics.DataservPrintMapping(temp.Tables("PRINTMAPPING").Rows(count))
            AllDataservPrintMappings.Add(mapping)
        Next
    End Sub
    ''' <summary>
    ''' Builds AllDataservPrintLayouts from PrintLayout.xml. Before building, it upgrades the stored
    ''' data in place: it fills missing forcedheight values and converts image sources to
    ''' compressed-bitmap strings, then saves the file back if anything changed. Each layout's TEXT,
    ''' BARCODE, IMAGE, SHAPE and VARIABLE children land in their own tables, related to LAYOUT rows
    ''' through the nesting.
    ''' </summary>
    Private Sub LoadPrintLayouts()
        Dim temp As New DataSet
        Dim schema As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" & _
                               "  <xs:element name=""LAYOUTS"">" & _
                               "    <xs:complexType>" & _
                               "      <xs:sequence>" & _
                               "        <xs:element name=""LAYOUT"">" & _
                               "          <xs:complexType>" & _
                               "            <xs:sequence>" & _
                               "              <xs:element name=""TEXT"">" & _
                               "                <xs:complexType>" & _
                               "                  <xs:attribute name=""x"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""y"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""basetext"" type=""xs:string"" use=""required"" />" & _
                               "                  <xs:attribute name=""fontsize"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""fontfamily"" type=""xs:string"" use=""required"" />" & _
                               "                  <xs:attribute name=""fontstyle"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""rotation"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""forcedheight"" type=""xs:int"" />" & _
                               "                </xs:complexType>" & _
                               "              </xs:element>" & _
                               "              <xs:element maxOccurs=""unbounded"" name=""BARCODE"">" & _
                               "                <xs:complexType>" & _
                               "                  <xs:attribute name=""x"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""y"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""basetext"" type=""xs:string"" use=""required"" />" & _
                               "                  <xs:attribute name=""labeltext"" type=""xs:string"" use=""required"" />" & _
                               "                  <xs:attribute name=""symbology"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""textforecolor"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""textbackcolor"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""textlocation"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""barheight"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""unitsize"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""fontsize"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""fontfamily"" type=""xs:string"" use=""required"" />" & _
                               "                  <xs:attribute name=""fontstyle"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""rotation"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""checkdigit"" type=""xs:boolean"" use=""required"" />" & _
                               "                </xs:complexType>" & _
                               "              </xs:element>" & _
                               "              <xs:element maxOccurs=""unbounded"" name=""IMAGE"">" & _
                               "                <xs:complexType>" & _
                               "                  <xs:attribute name=""x"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""y"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""height"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""width"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""sourcetype"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""source"" type=""xs:string"" use=""required"" />" & _
                               "                  <xs:attribute name=""rotation"" type=""xs:int"" use=""required"" />" & _
                               "                </xs:complexType>" & _
                               "              </xs:element>" & _
                               "              <xs:element maxOccurs=""unbounded"" name=""SHAPE"">" & _
                               "                <xs:complexType>" & _
                               "                  <xs:attribute name=""x"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""y"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""height"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""width"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""shapetype"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""lineweight"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""bordercolor"" type=""xs:int"" use=""required"" />" & _
                               "                  <xs:attribute name=""color"" type=""xs:int"" use=""required"" />" & _
                               "                </xs:complexType>" & _
                               "              </xs:element>" & _
                               "              <xs:element maxOccurs=""unbounded"" name=""VARIABLE"">" & _
                               "                <xs:complexType>" & _
                               "                  <xs:attribute name=""name"" type=""xs:string"" use=""required"" />" & _
                               "                  <xs:attribute name=""sampletext"" type=""xs:string"" use=""required"" />" & _
                               "                  <xs:attribute name=""type"" type=""xs:string"" default=""Normal"" />" & _
                               "                </xs:complexType>" & _
                               "              </xs:element>" & _
                               "            </xs:sequence>" & _
                               "            <xs:attribute name=""name"" type=""xs:string"" use=""required"" />" & _
                               "            <xs:attribute name=""height"" type=""xs:decimal"" use=""required"" />" & _
                               "            <xs:attribute name=""width"" type=""xs:decimal"" use=""required"" />" & _
                               "            <xs:attribute name=""dpi"" type=""xs:int"" use=""required"" />" & _
                               "            <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />" & _
                               "            <xs:attribute name=""revision"" type=""xs:string"" use=""optional"" default=""1"" />" & _
                               "          </xs:complexType>" & _
                               "        </xs:element>" & _
                               "      </xs:sequence>" & _
                               "    </xs:complexType>" & _
                               "  </xs:element>" & _
                               "</xs:schema>"
        ' The schema also supplies attribute defaults: VARIABLE type becomes "Normal" and layout
        ' revision becomes "1" when the file omits them. It also guarantees that the TEXT and
        ' IMAGE tables used below exist.
        temp.ReadXmlSchema(New StringReader(schema))

        ' The upgrade pass runs only when the file exists. Without a file there is nothing to
        ' convert and the LAYOUT table stays empty.
        If File.Exists(Global.AlveZa.Global.Configuration.ConfigurationDataPath & "PrintLayout.xml") Then
            Try
                temp.ReadXml(Global.AlveZa.Global.Configuration.ConfigurationDataPath & "PrintLayout.xml")
            Catch ex As Exception
                ' A file that fails to read is kept as it is, and the caller logs the failure.
                Throw
            End Try
            ' Tracks whether any row was changed, so the file is rewritten only when the upgrade
            ' actually did something.
            Dim saveFile As Boolean = False
            ' forcedheight is the only TEXT attribute not marked required, so a file written
            ' without it reads back as DBNull. For example, a TEXT element with no forcedheight
            ' attribute gets 0, and the file is marked for saving.
            For Each row As DataRow In temp.Tables("TEXT").Rows
                If row("forcedheight") Is DBNull.Value Then
                    row("forcedheight") = 0
                    saveFile = True
                End If
            Next
            ' Each IMAGE row's source is brought into the compressed-bitmap string form before
            ' layouts are built.
            For Each imagerow As DataRow In temp.Tables("IMAGE").Rows
                ' A source that already starts with this prefix is left untouched. Any other value
                ' is treated as unconverted and re-rendered.
                If Not imagerow("source").ToString.StartsWith("H4sI") Then
                    ' Renders the image as described by the row: its source type (cast to
                    ' ImageSourceTypes), the source text, its width and height, and its rotation.
                    Dim tempimage As Image = GraphicsGlobal.GetBitmapFromSource(CType(imagerow("sourcetype"), GraphicsGlobal.ImageSourceTypes), CStr(imagerow("source")), CInt(imagerow("width")), CInt(imagerow("height")), CInt(imagerow("rotation")))
                    Dim bitmapstring As String = GraphicsGlobal.GetCompressedBitmap(tempimage, False)
                    ' The bitmap is disposed once its string form exists, because only the string
                    ' is kept in the row.
                    tempimage.Dispose()
                    ' Replaces the original source in the DataSet, so the new string is what the
                    ' save below writes out.
                    imagerow("source") = bitmapstring
                    saveFile = True
                End If
            Next
            ' Writes the whole DataSet back over PrintLayout.xml, so the filled-in forcedheight
            ' values and converted image sources persist for later loads.
            If saveFile Then
                temp.WriteXml(Global.AlveZa.Global.Configuration.ConfigurationDataPath & "PrintLayout.xml")
            End If
        End If
        Dim count As Integer
        ' Layouts are built only after the upgrade pass, so each DataservPrintLayout sees the
        ' normalised TEXT and IMAGE rows.
        For count = 0 To temp.Tables("LAYOUT").Rows.Count - 1
            Dim lay As New DataservGraphics.DataservPrintLayout(temp.Tables("LAYOUT").Rows(count))
            AllDataservPrintLayouts.Add(lay)
        Next
    End Sub

    ''' <summary>
    ''' Loads stream samplings from StreamSampling.xml together with the output-mapping definitions
    ''' in OutputMapping.xml, and adds one DataservSample per SAMPLING row to
    ''' AllDataservStreamSamplings. Samples of type AdHoc also get a started SampleTimer that drives
    ''' SampleStreamAdHoc. StreamSampling.xml is optional. OutputMapping.xml has no existence check,
    ''' so a missing or unreadable file makes ReadXml throw out of this method before any sample is
    ''' added.
    ''' </summary>
    Private Sub LoadStreamSamplings()
        Dim temp As New DataSet
        Dim schema As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" & _
            "  <xs:element name=""STREAMSAMPLINGS"">" & _
            "    <xs:complexType>" & _
            "      <xs:sequence>" & _
            "        <xs:element name=""SAMPLING"">" & _
            "          <xs:complexType>" & _
            "            <xs:sequence>" & _
            "              <xs:element name=""Name"" type=""xs:string"" />" & _
            "              <xs:element name=""TriggerTag"" type=""xs:string"" />" & _
            "              <xs:element name=""TriggerValue"" type=""xs:string"" />" & _
            "              <xs:element name=""IndexingTag"" type=""xs:string"" />" & _
            "              <xs:element name=""SampleType"" type=""xs:int"" />" & _
            "              <xs:element name=""SampleInterval"" type=""xs:int"" />" & _
            "              <xs:element name=""OUTPUTMAPPING"">" & _
            "                <xs:complexType>" & _
            "                  <xs:sequence>" & _
            "                    <xs:element name=""Name"" type=""xs:string"" />" & _
            "                  </xs:sequence>" & _
            "                </xs:complexType>" & _
            "              </xs:element>" & _
            "            </xs:sequence>" & _
            "          </xs:complexType>" & _
            "        </xs:element>" & _
            "      </xs:sequence>" & _
            "    </xs:complexType>" & _
            "  </xs:element>" & _
            "</xs:schema>"
        ' The nested OUTPUTMAPPING element inside SAMPLING makes the DataSet add a SAMPLING_Id key
        ' to SAMPLING rows and a matching SAMPLING_Id column to OUTPUTMAPPING rows. The Select
        ' below depends on those columns.
        temp.ReadXmlSchema(New StringReader(schema))
        If File.Exists(Global.AlveZa.Global.Configuration.ConfigurationDataPath & "StreamSampling.xml") Then
            temp.ReadXml(Global.AlveZa.Global.Configuration.ConfigurationDataPath & "StreamSampling.xml")
        End If

        ' A second DataSet holds the full output-mapping definitions: Name, Display, Table and the
        ' Source/Destination pairs. It is passed whole to each sample, which references entries by
        ' name.
        Dim temp2 As New DataSet
        Dim schema2 As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" & _
            "  <xs:element name=""OUTPUTMAPPINGS"">" & _
            "    <xs:complexType>" & _
            "      <xs:sequence>" & _
            "        <xs:element name=""OUTPUTMAPPING"">" & _
            "          <xs:complexType>" & _
            "            <xs:sequence>" & _
            "              <xs:element name=""Name"" type=""xs:string"" />" & _
            "              <xs:element name=""Display"" type=""xs:string"" />" & _
            "              <xs:element name=""Table"" type=""xs:string"" />" & _
            "              <xs:element maxOccurs=""unbounded"" name=""Mapping"">" & _
            "                <xs:complexType>" & _
            "                  <xs:sequence>" & _
            "                    <xs:element name=""Source"" type=""xs:string"" />" & _
            "                    <xs:element name=""Destination"" type=""xs:string"" />" & _
            "                  </xs:sequence>" & _
            "                </xs:complexType>" & _
            "              </xs:element>" & _
            "            </xs:sequence>" & _
            "          </xs:complexType>" & _
            "        </xs:element>" & _
            "      </xs:sequence>" & _
            "    </xs:complexType> <xs:unique name=""Constraint2"">" & vbCrLf & "              <xs:selector xpath="".//OUTPUTMAPPING"" />" & vbCrLf & "              <xs:field xpath=""Name"" />" & vbCrLf & "              </xs:unique>" & _
            "  </xs:element>" & _
            "</xs:schema>"
        ' The xs:unique on OUTPUTMAPPING Name becomes a unique constraint on the table, so a file
        ' with two mappings of the same Name fails to load instead of giving ambiguous lookups.
        temp2.ReadXmlSchema(New StringReader(schema2))
        temp2.ReadXml(Global.AlveZa.Global.Configuration.ConfigurationDataPath & "OutputMapping.xml")
        Dim count As Integer
        ' Walks the SAMPLING rows by position. Each pass also looks up that sampling's
        ' output-mapping references.
        For count = 0 To temp.Tables("SAMPLING").Rows.Count - 1
            ' The loop position is used as the SAMPLING_Id value, which matches because the ids
            ' are generated fresh for rows read into this new DataSet. For example, the third
            ' SAMPLING element (count = 2) gets the OUTPUTMAPPING rows whose SAMPLING_Id is 2.
            Dim mp() As DataRow = temp.Tables("OUTPUTMAPPING").Select("SAMPLING_Id=" & count.ToString)
            ' Add returns the new sample's position, which is used to reach the sample for the
            ' type check and the timer.
            Dim pos As Integer = AllDataservStreamSamplings.Add(New DataservSampling.DataservSample(temp.Tables("SAMPLING").Rows(count), mp, temp2, AllDataservTables))
            ' Only AdHoc samplings are polled by a timer here. Samplings of any other type are
            ' added to the collection with no timer.
            If AllDataservStreamSamplings(pos).SamplingType = DataservSampling.DataservSample.SamplingTypes.AdHoc Then
                ' The timer carries its sample, so the Elapsed handler can get it back from the
                ' sender without a separate lookup. The handler is attached before Start, so no
                ' tick can be missed.
                Dim timerIndex As Integer = AllDataservSampleTimers.Add(New SampleTimer(AllDataservStreamSamplings(pos)))
                AddHandler AllDataservSampleTimers(timerIndex).Elapsed, AddressOf SampleStreamAdHoc
                AllDataservSampleTimers(timerIndex).Start()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs on each tick of an ad-hoc sample's timer. It reads the trigger tag's current value, and
    ''' only when it equals TriggerValue does it advance SampleIndex and call ProcessOutgoingData
    ''' with the timer as sender. When LastValue differs from TriggerValue, the index is reset to 0
    ''' before the increment, so that sample is numbered 1. Example: with TriggerValue "1" and
    ''' LastValue not "1", a tick reading "1" sets LastValue to "1" and SampleIndex to 1. The next
    ''' tick reading "1" makes it 2. A tick reading "0" changes nothing.
    ''' </summary>
    Private Sub SampleStreamAdHoc(sender As Object, e As ElapsedEventArgs)
        Try
            Dim sample As DataservSampling.DataservSample = CType(sender, SampleTimer).Sample
            ' The tag path is resolved through RegularExpression.Parse. If the result is not a Tag
            ' with a value, the cast or the Value access throws, and the Catch below logs it.
            Dim triggervalue As String = CType(CType(RegularExpression.Parse(sample.TriggerTag, Nothing), Components.Tags.Tag).Value, String)
            If triggervalue = sample.TriggerValue Then
                If sample.LastValue <> sample.TriggerValue Then
                    sample.SampleIndex = 0
                    sample.LastValue = triggervalue
                End If
                sample.SampleIndex += 1
                ProcessOutgoingData(sender)
            End If
        Catch ex As Exception
            ' Every failure in a tick is logged at Info level and swallowed, so the timer keeps
            ' firing and later ticks try again.
            AllDataservLog.AddLogItem("Exception when trying to process Stream Sampling.", LogItem.DataservEvents.OutputDataWriteFailed, ex.Message, ex.StackTrace, LogLevel.Info)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces AllDataservEnvironmentItems with the contents of Environment.xml and mirrors the
    ''' items into the tag list. If the file is missing or fails to read for any reason, the
    ''' built-in default environment is used and written over the file, so an unreadable file is
    ''' replaced by the defaults.
    ''' </summary>
    Sub LoadEnvironment()
        Dim MyDataset As New DataSet
        MyDataset.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" targetNamespace=""http://tempuri.org/DataEngineEnvironment.xsd"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""ENVIRONMENT"">    <xs:complexType>      <xs:sequence>        <xs:element maxOccurs=""unbounded"" name=""ENVIRONMENTITEM"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""Value"" type=""xs:string"" />              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""DataType"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""Location"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""RangeValidationMin"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""RangeValidationMax"" type=""xs:string"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        Try
            ' The schema declares a target namespace, so the file's elements must match it for the
            ' ENVIRONMENTITEM table to be filled.
            MyDataset.ReadXml(Global.AlveZa.Global.Configuration.ConfigurationDataPath & "Environment.xml")
        Catch ex As Exception
            ' The defaults are written straight away, so the next load finds a readable file and
            ' does not fall back again.
            MyDataset = DataservEnvironmentItem.GetDefaultEnvironment
            MyDataset.WriteXml(Global.AlveZa.Global.Configuration.ConfigurationDataPath & "Environment.xml")
        End Try


        ' The collection is cleared first, so calling this method again reloads the items instead
        ' of duplicating them, unlike the print loaders above.
        AllDataservEnvironmentItems.Clear()
        Dim count As Integer
        For count = 0 To MyDataset.Tables("ENVIRONMENTITEM").Rows.Count - 1
            ' A row that fails conversion with InvalidCastException is logged and skipped, and the
            ' rest still load. Any other exception from the constructor leaves this method.
            Try
                AllDataservEnvironmentItems.Add(New DataservEnvironmentItem(MyDataset.Tables("ENVIRONMENTITEM").Rows(count)))
            Catch ex As System.InvalidCastException
                AllDataservLog.AddLogItem(ex.Message, LogItem.DataservEvents.EnvironmentVariableLoadFailed, LogLevel.Info)
            End Try
        Next
        ' Must run after the collection is rebuilt, because it pushes each item's current Value
        ' into the matching tag.
        AddEnvironmentItemsToTagList()

    End Sub

    ''' <summary>
    ''' Makes every environment item available as a Raw tag in the "Dataserv Environment Items"
    ''' group. It creates the group the first time it is needed, adds a tag for an item that has
    ''' none, and otherwise only updates the existing tag's Value. Because existing tags are reused,
    ''' this can be called again to refresh values without creating duplicates. A failure on one
    ''' item is swallowed, so the remaining items are still processed.
    ''' </summary>
    Sub AddEnvironmentItemsToTagList()
        For Each Item As DataservEnvironmentItem In AllDataservEnvironmentItems
            Try
                ' Looks the tag up by group and name. Nothing means this item has no tag yet.
                If AllDataservTaglist.Tag("Dataserv Environment Items", Item.Name) Is Nothing Then
                    ' The group is added lazily, when the first missing tag is found, and later
                    ' items reuse it.
                    If AllDataservTaglist.TagGroups("Dataserv Environment Items") Is Nothing Then
                        AllDataservTaglist.TagGroups.Add(New Components.Tags.TagGroup("Dataserv Environment Items", "Environment", 10000, ""))
                    End If
                    Dim newtag As New Components.Tags.Tag(Item.Name, "Dataserv Environment Items", "N/A", Components.Tags.Tag.Tag_Type.Raw, 0, "", Nothing)
                    newtag.Value = Item.Value
                    AllDataservTaglist.TagGroups("Dataserv Environment Items").Tags.Add(newtag)
                Else
                    ' An existing tag keeps its identity and only takes the item's latest value.
                    Dim temp As Components.Tags.Tag = AllDataservTaglist.Tag("Dataserv Environment Items", Item.Name)
                    temp.Value = Item.Value
                End If
            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' Adds the NOTIFICATION tag group with its message, active and acknowledged tags, then sets
    ''' their starting values by looking each tag up by path. The group is added to
    ''' AllDataservTaglist before the lookups, so the paths can resolve to the tags just created.
    ''' </summary>
    Private Sub AddNotificationTagGroup()
        Dim tg As New Components.Tags.TagGroup("NOTIFICATION", "NOTIFICATION", -1, "")
        tg.Tags.Add(New Components.Tags.Tag("Notification Message", "NOTIFICATION", "N/A", Components.Tags.Tag.Tag_Type.STR, -1, "", Nothing))
        tg.Tags.Add(New Components.Tags.Tag("Notification Active", "NOTIFICATION", "N/A", Components.Tags.Tag.Tag_Type.Int, -1, "", Nothing))
        tg.Tags.Add(New Components.Tags.Tag("Notification Acknowledged", "NOTIFICATION", "N/A", Components.Tags.Tag.Tag_Type.Int, -1, "", Nothing))
        AllDataservTaglist.TagGroups.Add(tg)
        Dim TempTag As AlveZa.Components.Tags.Tag

        ' Paths follow the form "TAGGROUP::<group>::TAG::<tag>", naming the same group and tag
        ' names used when the tags were created above.
        TempTag = CType(RegularExpression.Parse("TAGGROUP::NOTIFICATION::TAG::Notification Acknowledged", Nothing), AlveZa.Components.Tags.Tag)
        ' Starting state: nothing acknowledged, an empty message and no active notification, so
        ' these tags do not hold unset values.
        TempTag.Value = 0

        TempTag = CType(RegularExpression.Parse("TAGGROUP::NOTIFICATION::TAG::Notification Message", Nothing), AlveZa.Components.Tags.Tag)
        TempTag.Value = ""

        TempTag = CType(RegularExpression.Parse("TAGGROUP::NOTIFICATION::TAG::Notification Active", Nothing), AlveZa.Components.Tags.Tag)
        TempTag.Value = 0
    End Sub

    ''' <summary>
    ''' Creates one device object per INFICON row of Inficon.xml and adds it to
    ''' GbipDeviceCollection, with its error, timeout and data events wired up. The DeviceName
    ''' column picks the device class, and rows naming any other type are skipped. If the file does
    ''' not exist, the empty DataSet is written out to create it, and no devices are made.
    ''' </summary>
    Private Sub LoadInficons()
        Dim MyDataset As New DataSet
        MyDataset.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""DATASERVINFICONINTERFACE"">    <xs:complexType>      <xs:sequence>        <xs:element name=""INFICON"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""PortType"" type=""xs:int"" />              <xs:element name=""PortNumber"" type=""xs:int"" />              <xs:element name=""BaudRate"" type=""xs:int"" />              <xs:element name=""StopBits"" type=""xs:int"" />              <xs:element name=""DataBits"" type=""xs:int"" />              <xs:element name=""Parity"" type=""xs:int"" />              <xs:element name=""Handshake"" type=""xs:int"" />              <xs:element name=""Terminator"" type=""xs:string"" />              <xs:element minOccurs=""0"" name=""Optional"" type=""xs:boolean"" />              <xs:element minOccurs=""0"" name=""DeviceName"" type=""xs:int"" />            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType>  </xs:element></xs:schema>"))
        If File.Exists(Global.AlveZa.Global.Configuration.ConfigurationDataPath & "Inficon.xml") Then
            MyDataset.ReadXml(Global.AlveZa.Global.Configuration.ConfigurationDataPath & "Inficon.xml")
        Else
            ' With no file there are no rows, so writing here only creates the file. The loop
            ' below then runs zero times.
            MyDataset.WriteXml(Global.AlveZa.Global.Configuration.ConfigurationDataPath & "Inficon.xml")
        End If

        Dim count As Integer
        For count = 0 To MyDataset.Tables("INFICON").Rows.Count - 1
            Dim temprow As DataRow = MyDataset.Tables("INFICON").Rows(count)

            ' Optional and DeviceName are marked minOccurs 0, so older rows can read back as
            ' DBNull. They get defaults in memory only, because this method never writes the file
            ' back.
            If temprow("Optional") Is DBNull.Value Then
                temprow("Optional") = False
            End If

            ' A row with no device type is treated as a P3000, so it builds an InficonP3000 below.
            If temprow("DeviceName") Is DBNull.Value Then
                temprow("DeviceName") = DataservPLC.Device.DeviceType.P3000
            End If


            ' The stored integer is converted to DeviceType, which the chain below compares
            ' against the HYPOT, HLD6000, P3000 and E3000 members.
            Dim infDevice As DeviceType = CInt(temprow("DeviceName"))
            Dim sn As AbstractGbipDevice

            If infDevice = DeviceType.HYPOT Then
                sn = New DataservPLC.Device.Hypot.HypotDevice(temprow)
            ElseIf infDevice = DeviceType.HLD6000 Then
                sn = New InficonHLD6000(temprow)
            ElseIf infDevice = DeviceType.P3000 Then
                sn = New InficonP3000(temprow)
            ElseIf infDevice = DeviceType.E3000 Then
                sn = New InficonE3000(temprow)
            Else
                ' A type outside the four handled here skips event wiring and the collection, so
                ' that row produces no device and no log entry.
                Continue For
            End If

            ' Each handler identifies the device by casting sender to AbstractGbipDevice and using
            ' its Name in the log message.
            AddHandler sn.OpenPortFailed, AddressOf LogInficonPortOpenError
            AddHandler sn.ReadFromInficonFailed, AddressOf LogInficonReadError
            AddHandler sn.WriteToInficonFailed, AddressOf LogInficonWriteError
            AddHandler sn.GeneralInficonError, AddressOf LogInficonGeneralError
            AddHandler sn.GbipDeviceTimeoutElapsed, AddressOf NotifyGbipDeviceTimeout
            ' Health-test processing is handed to Task.Run, so the code raising InficonDataRead
            ' returns at once instead of waiting for ProcessGbipHealthTestResults.
            AddHandler sn.InficonDataRead, Sub(sender As Object, args As EventArgs)
                                               Task.Run(Sub() ProcessGbipHealthTestResults(sender))
                                           End Sub

            GbipDeviceCollection.Add(sn)
        Next
    End Sub

    ''' <summary>
    ''' Logs a port-open failure with the device's name. The cast requires sender to be an
    ''' AbstractGbipDevice, and any other sender would make the handler throw InvalidCastException.
    ''' </summary>
    Private Sub LogInficonPortOpenError(sender As Object, ex As Exception)
        AllDataservLog.AddLogItem("Failed to open port for sniffer '" & CType(sender, AbstractGbipDevice).Name & "'", LogItem.DataservEvents.InficonPortOpenFailed, 30000, LogLevel.Info)
    End Sub

    ''' <summary>
    ''' Same pattern as the port-open handler, for write failures, with its own event code so
    ''' entries can be told apart.
    ''' </summary>
    Private Sub LogInficonWriteError(sender As Object, ex As Exception)
        AllDataservLog.AddLogItem("Failed to write to port for sniffer '" & CType(sender, AbstractGbipDevice).Name & "'", LogItem.DataservEvents.InficonWriteToPortFailed, 30000, LogLevel.Info)
    End Sub

    ''' <summary>
    ''' Same pattern, for read failures from the device's port.
    ''' </summary>
    Private Sub LogInficonReadError(sender As Object, ex As Exception)
        AllDataservLog.AddLogItem("Failed to read from port for sniffer '" & CType(sender, AbstractGbipDevice).Name & "'", LogItem.DataservEvents.InficonReadFromPortFailed, 30000, LogLevel.Info)
    End Sub

    ''' <summary>
    ''' Same pattern, for any other error the device reports through GeneralInficonError.
    ''' </summary>
    Private Sub LogInficonGeneralError(sender As Object, ex As Exception)
        AllDataservLog.AddLogItem("General error from sniffer '" & CType(sender, AbstractGbipDevice).Name & "'", LogItem.DataservEvents.InficonGeneralError, 30000, LogLevel.Info)
    End Sub


#End Region

End Module
