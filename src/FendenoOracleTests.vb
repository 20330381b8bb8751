' A form whose two buttons exercise the data layer by hand. The first checks whether the operator
' typed into a text box passes getEmployeeFullSecurity for two fixed strings, and shows Success,
' Failed or Error. The second loads the output mapping named OracleRepository from
' OutputMapping.xml, builds one output row of fixed values from it and writes the row through that
' mapping's table database. The handlers share nothing beyond the form's controls.
Imports DataservData

Public Class FendenoOracleTests

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        lblResult.Text = ""
        Try

            ' Only a True result gives Success; an exception from the lookup skips the If and
            ' reaches the Catch, so the label then reads Error rather than Failed.
            Dim bPass As Boolean = getEmployeeFullSecurity(txtOperator.Text, "AHRUNTEST", "UVDL Manuf Final Assembly Run Test Certification")
            If bPass = True Then
                lblResult.Text = "Success"
            Else
                lblResult.Text = "Failed"
            End If

        Catch ex As Exception
            lblResult.Text = "Error"
            ' Both the message and the stack trace are shown, so the dialog can run long for deep
            ' failures.
            MsgBox("Error: " & ex.Message & vbNewLine & ex.StackTrace, MsgBoxStyle.Exclamation, "Database Error")
        End Try
    End Sub

    Private Sub cmdTestOutputData_Click(sender As Object, e As EventArgs) Handles cmdTestOutputData.Click
        lblInsertResult.Text = ""
        Dim xmlDoc As New DataSet
        ' The schema is loaded before ReadXml so the DataSet does not infer one from the file. The
        ' unbounded Mapping element nested in OUTPUTMAPPING becomes a child table tied to its
        ' parent by a generated OUTPUTMAPPING_Id column, which the select further down relies on.
        ' The unique constraint on Name makes loading fail when two mappings share a name.
        xmlDoc.ReadXmlSchema(New IO.StringReader("<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" & _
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
            "    </xs:complexType> <xs:unique name=""Constraint2"">" & vbNewLine & _
            "              <xs:selector xpath="".//OUTPUTMAPPING"" />" & vbNewLine & _
            "              <xs:field xpath=""Name"" />" & vbNewLine & _
            "              </xs:unique>  </xs:element></xs:schema>"))
        ' The path and file name are joined by plain concatenation, so ConfigurationDataPath must
        ' already end with a directory separator.
        xmlDoc.ReadXml(Global.AlveZa.Global.Configuration.ConfigurationDataPath & "OutputMapping.xml")
        ' Because Name is unique under the schema, this returns zero or one row; zero leads to the
        ' Else branch.
        Dim selectedData As DataRow() = xmlDoc.Tables("OUTPUTMAPPING").Select("Name='OracleRepository'")
        If selectedData.Length = 1 Then
            ' The mapping's Table element is the key into AllBeltadorTables, and the table found
            ' here is also the one whose Database performs the insert.
            Dim clsTable As Table = AllBeltadorTables.Item(selectedData(0)("Table"))
            ' Gathers this mapping's Source and Destination rows; for example, a mapping row whose
            ' generated id is 0 gives the filter OUTPUTMAPPING_Id=0.
            Dim settingData As DataRow() = xmlDoc.Tables("Mapping").Select("OUTPUTMAPPING_Id=" & selectedData(0)("OUTPUTMAPPING_Id").ToString())
            Dim clsOutputMapping As New OutputMapping(clsTable, selectedData(0)("Name"), settingData)
            ' Every column named in the assignments below must exist in the table built from the
            ' mapping, since indexing a DataRow by a column name it lacks throws.
            Dim tabOutputData As DataTable = CreateOutputTable(clsOutputMapping)
            ' NewRow takes the table's columns but leaves the row detached until Rows.Add further
            ' down.
            Dim rowData As DataRow = tabOutputData.NewRow
            rowData("dStart_Time") = Now
            rowData("vOperator_Id") = "100000001"
            rowData("nTotal_Cycle_Time") = 0
            rowData("nTest_Complete_Code") = 9003
            ' The station is taken from the running machine, while the other identifying fields
            ' are fixed literals.
            rowData("vStation") = Environment.MachineName
            rowData("vModel") = "TEM4A0C42S41SAA"
            rowData("vSerial") = "173525SP3V"
            rowData("vLine") = "02"
            rowData("nCompleteCodeVal") = 0
            rowData("nCompleteCodeSet") = 0
            rowData("nRevNbr") = 1
            rowData("nDoor_Switch_Result") = 0
            rowData("nWiring_Test_Result") = 0
            rowData("nWiring_Test_Time") = 0
            rowData("nWiring_Test_1") = 0
            rowData("nWiring_Test_2") = 0
            rowData("nWiring_Test_3") = 0
            rowData("nWiring_Test_4") = 0
            rowData("nWiring_Test_5") = 0
            rowData("nWiring_Test_6") = 0
            rowData("nWiring_Test_7") = 0
            rowData("nWiring_Test_8") = 0
            rowData("nDielectric_Result") = 0
            rowData("nDielectric_Time") = 0
            rowData("nIdle_Result") = 0
            rowData("nIdle_Time") = 0
            rowData("nIdle_Voltage") = 0
            rowData("nIdle_Current") = 0
            rowData("nIdle_Wattage") = 0
            rowData("nXfrmr_Test_Result") = 0
            rowData("nXfrmr_24Vac_Supply") = 0
            rowData("nRT_Low_Result") = 0
            rowData("nRT_Start_Time") = 0
            rowData("nRT_Start_Volt") = 0
            rowData("nRT_Start_Cur") = 0
            rowData("nRT_Start_Watt") = 0
            rowData("nRT_Low_Time") = 0
            rowData("nRT_Low_Volt") = 0
            rowData("nRT_Low_Cur") = 0
            rowData("nRT_Low_Watt") = 0
            rowData("nRT_End_Time") = 0
            rowData("nRT_End_Volt") = 0
            rowData("nRT_End_Cur") = 0
            rowData("nRT_End_Watt") = 0
            rowData("nRT_High_Result") = 0
            rowData("nRT_High_Time") = 0
            rowData("nRT_High_Volt") = 0
            rowData("nRT_High_Cur") = 0
            rowData("nRT_High_Watt") = 0
            rowData("nEvc_Result") = 0
            rowData("nEvc_Code") = 0
            rowData("nQC_Result") = 0
            rowData("nQC_Time") = 0
            rowData("nG5_AFC_Board_Type") = 6
            rowData("nG5_SW_Ver_Nbr") = 0
            rowData("nG5_SW_Bld_Nbr") = 0
            rowData("nG5_Gas_Temp") = 0
            rowData("nG5_Gas_Press") = 0
            rowData("nG5_Press_Alrm") = 0
            rowData("nG5_Temp_Alrm") = 0
            rowData("nG5_Dip_Sw_1") = 0
            rowData("nG5_Dip_Sw_2") = 0
            rowData("nG5_Dip_Sw_3") = 0
            rowData("nG5_Refrig_Typ") = 0
            rowData("nAFC_Out_Dip_Sw_1") = 0
            rowData("nAFC_Out_Dip_Sw_2") = 0
            rowData("nAFC_Out_Dip_Sw_3") = 0
            rowData("nAFC_Out_Dip_Sw_4") = 0
            rowData("nAFC_Out_Dip_Sw_5") = 0
            rowData("nAFC_In_Dip_Sw_1") = 0
            rowData("nAFC_In_Dip_Sw_2") = 0
            rowData("nAFC_In_Dip_Sw_3") = 0
            rowData("nAFC_In_Dip_Sw_4") = 0
            rowData("nAFC_SW_Ver_Nbr") = 0
            rowData("nAFC_SW_Bld_Nbr") = 0
            rowData("vAFC_Part_Nbr") = "TEST"
            rowData("vAFC_Serial_Nbr") = "TEST"
            rowData("nAFC_Supply_Air_Temp") = 0
            Dim ds As New DataSet
            ' The row is attached only after every field is set, and the table then goes into a
            ' fresh DataSet, the form InsertOutputRow takes. A DataTable can belong to only one
            ' DataSet, so adding it fails if it is already in one.
            tabOutputData.Rows.Add(rowData)
            ds.Tables.Add(tabOutputData)
            Dim bInsertResult As String
            Try
                ' The text left in bInsertResult after the call is what the label displays on
                ' success.
                clsTable.Database.InsertOutputRow(ds, clsTable, bInsertResult)
                lblInsertResult.Text = bInsertResult
            Catch ex As Exception
                ' A failed write is logged and shown in the result label.
                AllBeltadorLog.AddLogItem("DB Write Error: " & bInsertResult, LogItem.DataservEvents.GenericLoggedError, ex.Message, ex.StackTrace, LogLevel.Info)
                ' The log entry carries bInsertResult and the exception details separately, while
                ' the label shows only the exception message.
                lblInsertResult.Text = "DB Write Error: " & ex.Message
            End Try

        Else
            ' Shown when no mapping named OracleRepository was loaded, and nothing is written in
            ' that case.
            MsgBox("Output Mapping Not Found", MsgBoxStyle.Exclamation, "Configuration Error")
        End If
    End Sub
End Class
