Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

''' <summary>
''' Writes rows of data to spreadsheet (.xlsx) files.
''' </summary>
Public Module OpenXMLFileGeneration

    ''' <summary>
    ''' Writes one worksheet per list of rows to a new file named after baseName (with the time) in
    ''' the temporary folder and returns its path. Each sheet's first row holds the column names of
    ''' the rows' table; every value is written as text ("" for a null).
    ''' </summary>
    Public Function OutputSheetDocument(baseName As String, worksheets As List(Of List(Of DataRow))) As String
        Dim target As String = Path.Combine(Path.GetTempPath(), baseName & "_" & Now.ToString("yyyyMMdd_HHmmss") & ".xlsx")

        Using document As SpreadsheetDocument = SpreadsheetDocument.Create(target, SpreadsheetDocumentType.Workbook)
            Dim workbookPart As WorkbookPart = document.AddWorkbookPart()
            workbookPart.Workbook = New Workbook()
            Dim sheets As Sheets = workbookPart.Workbook.AppendChild(New Sheets())

            ' A workbook needs at least one sheet.
            Dim lists As List(Of List(Of DataRow)) = If(worksheets IsNot Nothing AndAlso worksheets.Count > 0, worksheets, New List(Of List(Of DataRow)) From {New List(Of DataRow)})
            Dim sheetNumber As UInteger = 1
            For Each rows As List(Of DataRow) In lists
                Dim sheetData As New SheetData()
                If rows IsNot Nothing AndAlso rows.Count > 0 Then
                    Dim columns As DataColumnCollection = rows(0).Table.Columns
                    sheetData.AppendChild(TextRow(columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
                    For Each row As DataRow In rows
                        sheetData.AppendChild(TextRow(columns.Cast(Of DataColumn).Select(Function(c) If(row.IsNull(c), "", row(c).ToString()))))
                    Next
                End If

                Dim worksheetPart As WorksheetPart = workbookPart.AddNewPart(Of WorksheetPart)()
                worksheetPart.Worksheet = New Worksheet(sheetData)
                sheets.AppendChild(New Sheet() With {.Id = workbookPart.GetIdOfPart(worksheetPart), .SheetId = sheetNumber, .Name = "Sheet" & sheetNumber})
                sheetNumber += 1UI
            Next

            workbookPart.Workbook.Save()
        End Using

        Return target
    End Function

    Private Function TextRow(values As IEnumerable(Of String)) As Row
        Dim row As New Row()
        For Each value As String In values
            row.AppendChild(New Cell() With {.DataType = CellValues.InlineString, .InlineString = New InlineString(New Text(value))})
        Next
        Return row
    End Function

End Module
