' A Windows test form with two buttons that exercise the database layer. The first checks one
' operator's rights for a fixed permission and shows Success, Failed or Error. The second loads
' the output mapping configuration from XML under an inline schema and finds the mapping named
' OracleRepository. It builds that mapping's output table, fills one row with fixed test values
' and inserts it through the table's database. The label then shows the returned message or the
' exception text.
Imports System.IO
Imports System.Text
Imports System.Data
Imports Oracle.ManagedDataAccess.Client
Imports AlveZa.BeltadorData

Public Class FendenoOracleTests
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        ' Cleared first so the label never shows the previous run's result while the check is
        ' running.
        Me.lblResult.Text = ""
        Try

            ' The operator id comes straight from the text box, and the other two arguments are
            ' fixed; any exception from the lookup falls to the Catch below.
            Dim bSecurity As Boolean = getEmployeeFullSecurity(Me.txtOperator.Text, "AHRUNTEST", "UVDL Manuf Final Assembly Run Test Certification")
            If bSecurity Then
                Me.lblResult.Text = "Success"
            Else
                Me.lblResult.Text = "Failed"
            End If
        Catch ex As Exception
            ' Errors are shown apart from a plain False result, with the message and stack trace
            ' in a message box.
            Me.lblResult.Text = "Error"
            MsgBox("Error: " & ex.Message & vbNewLine & ex.StackTrace, vbExclamation Or vbOKOnly, "Database Error")
        End Try


    End Sub

    Private Sub cmdTestOutputData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTestOutputData.Click
        Me.lblInsertResult.Text = ""
        Dim ds As DataSet = New DataSet
        ' The schema is read before the data so ReadXml uses its nesting and constraint. Because
        ' Mapping is nested in OUTPUTMAPPING, the DataSet adds an OUTPUTMAPPING_Id column linking
        ' each Mapping row to its parent. The xs:unique on Name makes duplicate mapping names fail
        ' the load. Neither read is inside a Try, so a load failure leaves this handler as an
        ' exception.
        ds.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">  <xs:element name=""OUTPUTMAPPINGS"">    <xs:complexType>      <xs:sequence>        <xs:element name=""OUTPUTMAPPING"">          <xs:complexType>            <xs:sequence>              <xs:element name=""Name"" type=""xs:string"" />              <xs:element name=""Display"" type=""xs:string"" />              <xs:element name=""Table"" type=""xs:string"" />              <xs:element maxOccurs=""unbounded"" name=""Mapping"">                <xs:complexType>                  <xs:sequence>                    <xs:element name=""Source"" type=""xs:string"" />                    <xs:element name=""Destination"" type=""xs:string"" />                  </xs:sequence>                </xs:complexType>              </xs:element>            </xs:sequence>          </xs:complexType>        </xs:element>      </xs:sequence>    </xs:complexType> <xs:unique name=""Constraint2"">" & vbCrLf & "              <xs:selector xpath="".//OUTPUTMAPPING"" />" & vbCrLf & "              <xs:field xpath=""Name"" />" & vbCrLf & "              </xs:unique>  </xs:element></xs:schema>"))
        ' The file name is appended with no separator, so ConfigurationDataPath must already end
        ' with one.
        ds.ReadXml([Global].Configuration.ConfigurationDataPath & "OutputMapping.xml")
        Dim mappingRows() As DataRow = ds.Tables("OUTPUTMAPPING").Select("Name='OracleRepository'")
        ' Zero matches goes to the Else branch, and the unique constraint on Name keeps the count
        ' from exceeding one.
        If mappingRows.Length = 1 Then

            ' The Table value from the mapping row is the key into AllBeltadorTables.
            Dim outputTable As Table = AllBeltadorTables.Item(mappingRows(0).Item("Table"))
            ' Selects only this mapping's child rows through the generated OUTPUTMAPPING_Id, for
            ' example OUTPUTMAPPING_Id=0 for the first mapping in the file.
            Dim mappingDetailRows() As DataRow = ds.Tables("Mapping").Select("OUTPUTMAPPING_Id=" & mappingRows(0).Item("OUTPUTMAPPING_Id").ToString)
            'Create a new ParameterMapping
            Dim ParameterMapping As OutputMapping = New OutputMapping(outputTable, mappingRows(0).Item("Name"), mappingDetailRows)

            'Create the expected output table
            ''Added the (ParameterMapping) to the dim below it
            'needed to add the OutputMapping otherwise it is not in the mapping and the test fails


            Dim dt As DataTable = CreateOutputTable(ParameterMapping)
            Dim dr As DataRow
            ' NewRow gives a row with the table's columns that is not yet part of the table until
            ' Rows.Add below.
            dr = dt.NewRow()


            ' Each column name set here must be one CreateOutputTable produced from the mapping.
            ' An unknown name throws, and since this is outside the inner Try, the handler ends
            ' with an exception.
            dr("dStart_Time") = Now
            dr("vOperator_Id") = "900000001"
            dr("nTotal_Cycle_Time") = 0
            dr("nTest_Complete_Code") = 9003
            dr("vStation") = Environment.MachineName
            dr("vModel") = "TEM4A0C42S41SAA"
            dr("vSerial") = "173525SP3V"
            dr("vLine") = "02"
            dr("nCompleteCodeVal") = 0
            dr("nCompleteCodeSet") = 0
            dr("nRevNbr") = 1
            dr("nDoor_Switch_Result") = 0
            dr("nWiring_Test_Result") = 0
            dr("nWiring_Test_Time") = 0
            dr("nWiring_Test_1") = 0
            dr("nWiring_Test_2") = 0
            dr("nWiring_Test_3") = 0
            dr("nWiring_Test_4") = 0
            dr("nWiring_Test_5") = 0
            dr("nWiring_Test_6") = 0
            dr("nWiring_Test_7") = 0
            dr("nWiring_Test_8") = 0
            dr("nDielectric_Result") = 0
            dr("nDielectric_Time") = 0
            dr("nIdle_Result") = 0
            dr("nIdle_Time") = 0
            dr("nIdle_Voltage") = 0
            dr("nIdle_Current") = 0
            dr("nIdle_Wattage") = 0
            dr("nXfrmr_Test_Result") = 0
            dr("nXfrmr_24Vac_Supply") = 0
            dr("nRT_Low_Result") = 0
            dr("nRT_Start_Time") = 0
            dr("nRT_Start_Volt") = 0
            dr("nRT_Start_Cur") = 0
            dr("nRT_Start_Watt") = 0
            dr("nRT_Low_Time") = 0
            dr("nRT_Low_Volt") = 0
            dr("nRT_Low_Cur") = 0
            dr("nRT_Low_Watt") = 0
            dr("nRT_End_Time") = 0
            dr("nRT_End_Volt") = 0
            dr("nRT_End_Cur") = 0
            dr("nRT_End_Watt") = 0
            dr("nRT_High_Result") = 0
            dr("nRT_High_Time") = 0
            dr("nRT_High_Volt") = 0
            dr("nRT_High_Cur") = 0
            dr("nRT_High_Watt") = 0
            dr("nEvc_Result") = 0
            dr("nEvc_Code") = 0
            dr("nQC_Result") = 0
            dr("nQC_Time") = 0
            dr("nG5_AFC_Board_Type") = 6


            dr("nG5_SW_Ver_Nbr") = 0
            dr("nG5_SW_Bld_Nbr") = 0
            dr("nG5_Gas_Temp") = 0
            dr("nG5_Gas_Press") = 0
            dr("nG5_Press_Alrm") = 0
            dr("nG5_Temp_Alrm") = 0
            dr("nG5_Dip_Sw_1") = 0
            dr("nG5_Dip_Sw_2") = 0
            dr("nG5_Dip_Sw_3") = 0
            dr("nG5_Refrig_Typ") = 0
            dr("nAFC_Out_Dip_Sw_1") = 0
            dr("nAFC_Out_Dip_Sw_2") = 0
            dr("nAFC_Out_Dip_Sw_3") = 0
            dr("nAFC_Out_Dip_Sw_4") = 0
            dr("nAFC_Out_Dip_Sw_5") = 0
            dr("nAFC_In_Dip_Sw_1") = 0
            dr("nAFC_In_Dip_Sw_2") = 0
            dr("nAFC_In_Dip_Sw_3") = 0
            dr("nAFC_In_Dip_Sw_4") = 0
            dr("nAFC_SW_Ver_Nbr") = 0
            dr("nAFC_SW_Bld_Nbr") = 0

            ' The part and serial fields take text values, while the columns around them take
            ' numbers.
            dr("vAFC_Part_Nbr") = "TEST"
            dr("vAFC_Serial_Nbr") = "TEST"

            dr("nAFC_Supply_Air_Temp") = 0


            Dim expectedDS = New DataSet()
            ' The row is added to its table before the table is placed in the DataSet handed to
            ' the insert.
            dt.Rows.Add(dr)
            expectedDS.Tables.Add(dt)

            ' Starts as Nothing, so the label is empty after the insert unless sErrMsg holds a
            ' message when the call returns.
            Dim sErrMsg As String = Nothing

            Try
                outputTable.Database.InsertOutputRow(expectedDS, outputTable, sErrMsg)
                ' On success the label shows whatever sErrMsg holds after the call.
                Me.lblInsertResult.Text = sErrMsg
            Catch ex As Exception
                ' Insert failures are logged and shown in the result label.
                AllBeltadorLog.AddLogItem("DB Write Error: " & sErrMsg, LogItem.BeltadorEvents.GenericLoggedError, ex.Message, ex.StackTrace, LogLevel.Info)
                ' On an exception the label shows its message, and the log entry also records
                ' sErrMsg and the stack trace.
                Me.lblInsertResult.Text = "DB Write Error: " & ex.Message
            End Try

        Else
            ' Reached when no mapping named OracleRepository exists, and nothing is written.
            MsgBox("Output Mapping Not Found", vbExclamation, "Configuration Error")
        End If
    End Sub
End Class
