' Reads rows from a DataservData table into a DataTable, which can be paged, filtered and sorted,
' and then adds derived columns to it. GetAssociatedDataFromTable first creates a missing table
' when its append method is InsertCreateNew. It then picks one of four GetData overloads,
' depending on whether paging and criteria are given. Next it adds one string column for each
' annotation registered for the source table. Last, depending on the IncludeLookups value, it
' passes the result to AppendIDLookups. That function loads lookup lists from IDLookups.xml and
' adds a text column for each numeric column that a list services, either beside that column or in
' its place.
Option Explicit On
Imports System.Data.SqlTypes
Imports AlveZa.Global
Imports DataservData
Imports AlveZa.Components
Imports System.IO
Imports System.Linq
Imports System.Data

Module modDataAccess

    ''' <summary>
    ''' Selects what AppendIDLookups does. No skips it. Replace swaps each lookup column for its
    ''' text column. Include keeps the numeric column and puts the text column right after it.
    ''' </summary>
    Enum IncludeLookups
        No = 0
        Replace = 1
        Include = 2
    End Enum

    ''' <summary>
    '''     Returns raw data from a table
    ''' </summary>
    ''' <param name="myTable">The table to retrieve data from.</param>
    ''' <param name="colCriteria">A criteria collection used to specify which records to return.</param>
    ''' <param name="sSortField">The field to sort by.</param>
    ''' <param name="sSortDirection">The sort direction.</param>
    ''' <param name="iRowsPerPage">The maximum number of rows to return. If set to -1, this function returns all matching rows.</param>
    ''' <param name="iPageNumber">The page number to return.</param>
    ''' <param name="IncludeLookup">Specify whether the Lookup and/or LookupID fields should be included in the table, replacing the non-lookup fields.</param>
    Public Function GetAssociatedDataFromTable(ByVal myTable As DataservData.Table,
                                               ByVal colCriteria As DataservData.CriterionCollection,
                                               ByVal sSortField As String,
                                               ByVal sSortDirection As String,
                                               Optional ByVal iRowsPerPage As Integer = -1,
                                               Optional ByVal iPageNumber As Integer = -1,
                                               Optional ByVal IncludeLookup As modDataAccess.IncludeLookups = IncludeLookups.No) As System.Data.DataTable

        ' A Nothing direction defaults to ascending. Every value whose upper-case form is not
        ' "ASC" later maps to Descending, so "asc" sorts ascending but "", "DESC" or any other
        ' text sorts descending.
        If sSortDirection Is Nothing Then sSortDirection = "ASC"

        ' Only a table whose append method is InsertCreateNew is created on demand. For any other
        ' append method, no table is created before the read.
        If myTable.Database.TableExists(myTable) = False AndAlso
           myTable.AppendMethod = DataservData.Table.AppendMethods.InsertCreateNew Then
            myTable.Database.CreateTable(myTable)
        End If

        Dim dtData As System.Data.DataTable
        ' Paging applies only when iRowsPerPage is positive. The default of -1, or 0, selects the
        ' unpaged overloads, and iPageNumber is then ignored. Criteria that are Nothing or empty
        ' select the overloads that take no criteria.
        If iRowsPerPage > 0 Then
            If colCriteria Is Nothing OrElse colCriteria.Count = 0 Then
                dtData = myTable.Database.GetData(myTable,
                                                  iRowsPerPage,
                                                  iPageNumber,
                                                  sSortField,
                                                  If(sSortDirection.ToUpper = "ASC", System.ComponentModel.ListSortDirection.Ascending,
                                                      System.ComponentModel.ListSortDirection.Descending))
            Else
                dtData = myTable.Database.GetData(myTable,
                                                  colCriteria,
                                                  iRowsPerPage,
                                                  iPageNumber,
                                                  sSortField,
                                                  If(sSortDirection.ToUpper = "ASC", System.ComponentModel.ListSortDirection.Ascending,
                                                      System.ComponentModel.ListSortDirection.Descending))
            End If
        Else
            If colCriteria Is Nothing OrElse colCriteria.Count = 0 Then
                dtData = myTable.Database.GetData(myTable,
                                                  sSortField,
                                                  If(sSortDirection.ToUpper = "ASC", System.ComponentModel.ListSortDirection.Ascending,
                                                      System.ComponentModel.ListSortDirection.Descending))
            Else
                dtData = myTable.Database.GetData(myTable,
                                                  colCriteria,
                                                  sSortField,
                                                  If(sSortDirection.ToUpper = "ASC", System.ComponentModel.ListSortDirection.Ascending,
                                                      System.ComponentModel.ListSortDirection.Descending))
            End If
        End If

        ' Each annotation registered for this source table appends one string column, named by
        ' Annotation.Display, after the existing columns. Each annotation has its own Try, so a
        ' failure is logged and the columns added by earlier annotations are kept.
        If dtData IsNot Nothing Then
            Dim lstAnnotations As List(Of TableAnnotation) = AllBeltadorTableAnnotations.GetBySourceTable(myTable.Name)
            If lstAnnotations IsNot Nothing Then
                For Each Annotation In lstAnnotations
                    Try
                        ' Clone copies only the schema. The LoadDataRow calls in the query below
                        ' fill the rows. The result then replaces dtData, so each later annotation
                        ' builds on the columns added before it.
                        Using dtDataWithAnnotation As System.Data.DataTable = dtData.Clone
                            dtDataWithAnnotation.Columns.Add(Annotation.Display, GetType(String))

                            Dim AnnotationTable As Table = AllBeltadorTables.Item(Annotation.AnnotationTable)
                            If AnnotationTable IsNot Nothing Then
                                Dim AnnotationCriteria As New DataservData.CriterionCollection
                                ' Only annotation rows whose name field equals this annotation's
                                ' Name are fetched.
                                AnnotationCriteria.Add(New Criterion(AnnotationTable.Fields.Item(Annotation.AnnotationNameField),
                                                                     Criterion.CompareType.Equal,
                                                                     Annotation.Name,
                                                                     Nothing))

                                Using dtAnnotations As DataTable = AnnotationTable.Database.GetData(AnnotationTable,
                                                                                                    AnnotationCriteria,
                                                                                                    Annotation.AnnotationSortField,
                                                                                                    ComponentModel.ListSortDirection.Descending)
                                    If dtAnnotations IsNot Nothing Then
                                        ' Annotation rows are grouped by their lookup field, and
                                        ' only the row with the highest sort-field value is kept
                                        ' from each group. Source rows are then left-joined to
                                        ' these rows on the string form of both lookup fields.
                                        ' Each source row gets its own values plus that row's
                                        ' annotation field, or an empty string when there is no
                                        ' match. For example, annotation rows for key 7 with sort
                                        ' values 1 and 3 give the value from the sort-3 row.
                                        ' Calling ToArray is what runs the query, and the rows
                                        ' land in dtDataWithAnnotation as they are loaded.
                                        Dim drAnnotatedRows As DataRow() =
                                                (From dataRowsSource In dtData
                                                 Group Join dataRowsAnnotation In (From ar In dtAnnotations
                                                                                   Group By VarSort = ar.Field(Of Object)(Annotation.AnnotationLookupField) Into GroupResults = Group
                                                                                   Select (From r In GroupResults
                                                                                           Order By r.Field(Of Object)(Annotation.AnnotationSortField) Descending).FirstOrDefault)
                                                 On Convert.ToString(dataRowsSource.Field(Of Object)(Annotation.SourceLookupField)) Equals Convert.ToString(dataRowsAnnotation.Field(Of Object)(Annotation.AnnotationLookupField)) Into lj = Group
                                                 From r In lj.DefaultIfEmpty
                                                 Select dtDataWithAnnotation.LoadDataRow(dataRowsSource.ItemArray.Concat(If(r Is Nothing, New Object() {String.Empty}, New Object() {r(Annotation.AnnotationField)})).ToArray, True)).ToArray

                                        ' Copy gives dtData its own table before the Using block
                                        ' disposes the clone.
                                        dtData = dtDataWithAnnotation.Copy
                                    End If
                                End Using
                            Else
                                ' A missing annotation table is logged at Info level only, and
                                ' dtData stays as it was for this annotation.
                                AllBeltadorLog.AddLogItem(String.Format("Annotation Table '{0}' for Source Table '{1}' does not exist. Annotation Import Skipped.", Annotation.AnnotationTable, myTable.Name), LogItem.DataservEvents.GenericLoggedError, LogLevel.Info)
                            End If
                        End Using
                    Catch ex As Exception
                        ' The message and stack trace are logged, and the loop goes on with the
                        ' next annotation.
                        AllBeltadorLog.AddLogItem(String.Format("Could not append table annotation for table '{0}'.", myTable.Name), LogItem.DataservEvents.DatabaseReadFailed, ex.Message, ex.StackTrace, LogLevel.Error)
                    End Try
                Next
            End If
        End If


        If dtData IsNot Nothing Then
            ' Lookups run after annotations, so the annotation columns also pass through
            ' AppendIDLookups and are copied into its result.
            Select Case IncludeLookup
                Case IncludeLookups.No
                    'Do nothing
                Case IncludeLookups.Replace
                    dtData = AppendIDLookups(myTable, dtData, False)
                Case IncludeLookups.Include
                    dtData = AppendIDLookups(myTable, dtData, True)
            End Select
        End If

        ' When GetData returned Nothing, both the annotation and lookup steps are skipped and
        ' Nothing is returned.
        Return dtData

    End Function

    ''' <summary>
    ''' Builds a new table with the columns of dtData plus an _IDLookupText string column for each
    ''' column that some lookup list services under the key
    ''' TABLE::&lt;table&gt;::FIELD::&lt;column&gt;. Lookup text is filled in for every row. With
    ''' bPreserveNumbers, the numeric column stays and its text column follows it. Without it, the
    ''' numeric column is dropped and its text column stays at the end.
    ''' </summary>
    Private Function AppendIDLookups(ByVal myTable As DataservData.Table,
                                    ByVal dtData As System.Data.DataTable,
                                    ByVal bPreserveNumbers As Boolean) As System.Data.DataTable
        Dim dsLookupSchema As New DataSet()
        ' The inline schema sets the shape of IDLookups.xml. It has a ROOT with LOOKUPLIST entries
        ' that carry a description, an UNKNOWNSTATE, a SOURCE and any number of ITEM elements with
        ' a decimal value, display text and colours. Loading the schema before the data makes
        ' ReadXml fill these typed tables.
        dsLookupSchema.ReadXmlSchema(New StringReader("<?xml version=""1.0"" encoding=""utf-16""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" &
                                                      "  <xs:element name=""ROOT"">" &
                                                      "    <xs:complexType>" &
                                                      "      <xs:sequence>" &
                                                      "        <xs:element name=""LOOKUPLIST"">" &
                                                      "          <xs:complexType>" &
                                                      "            <xs:sequence>" &
                                                      "              <xs:element name=""UNKNOWNSTATE"">" &
                                                      "                <xs:complexType>" &
                                                      "                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />" &
                                                      "                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />" &
                                                      "                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />" &
                                                      "                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />" &
                                                      "                </xs:complexType>" &
                                                      "              </xs:element>" &
                                                      "              <xs:element name=""SOURCE"">" &
                                                      "                <xs:complexType>" &
                                                      "                  <xs:attribute name=""path"" type=""xs:string"" use=""required"" />" &
                                                      "                  <xs:attribute name=""parameter1"" type=""xs:string"" use=""required"" />" &
                                                      "                  <xs:attribute name=""parameter2"" type=""xs:string"" use=""required"" />" &
                                                      "                </xs:complexType>" &
                                                      "              </xs:element>" &
                                                      "              <xs:element maxOccurs=""unbounded"" name=""ITEM"">" &
                                                      "                <xs:complexType>" &
                                                      "                  <xs:attribute name=""value"" type=""xs:decimal"" use=""required"" />" &
                                                      "                  <xs:attribute name=""display"" type=""xs:string"" use=""required"" />" &
                                                      "                  <xs:attribute name=""spanish"" type=""xs:string"" use=""required"" />" &
                                                      "                  <xs:attribute name=""forecolor"" type=""xs:int"" use=""required"" />" &
                                                      "                  <xs:attribute name=""backcolor"" type=""xs:int"" use=""required"" />" &
                                                      "                  <xs:attribute name=""isDefault"" type=""xs:boolean"" default=""false"" />" &
                                                      "                  <xs:attribute name=""isSubmitable"" type=""xs:boolean"" default=""true"" />" &
                                                      "                </xs:complexType>" &
                                                      "              </xs:element>" &
                                                      "            </xs:sequence>" &
                                                      "            <xs:attribute name=""description"" type=""xs:string"" use=""required"" />" &
                                                      "          </xs:complexType>" &
                                                      "        </xs:element>" &
                                                      "      </xs:sequence>" &
                                                      "    </xs:complexType>" &
                                                      "  </xs:element></xs:schema>"))
        ' The file is read again on every call, so a change to it shows in the next result. The
        ' path is joined by plain concatenation, so ConfigurationDataPath must already end with a
        ' separator.
        dsLookupSchema.ReadXml(AlveZa.Global.Configuration.ConfigurationDataPath & "IDLookups.xml")

        Dim colLists As LookupListCollection = AlveZa.Global.Functions.CompileLookupListCollectionFromDataset(dsLookupSchema, New String() {"TABLE"})

        Dim dtDataCloned As System.Data.DataTable = dtData.Clone
        Dim colLookups As New List(Of String)
        Dim drCurrent As DataRow
        Dim sLookupText As String

        ' A column that several lists service is recorded only once, and the Contains checks keep
        ' colLookups and the new columns free of duplicates.
        For Each myColumn As DataColumn In dtData.Columns
            For Each list As LookupList In colLists
                If list.ServicesField("TABLE::" & myTable.Name & "::FIELD::" & myColumn.ColumnName) Then
                    Dim sNewColumnName As String = myColumn.ColumnName & "_IDLookupText"
                    If colLookups.Contains(myColumn.ColumnName) = False Then colLookups.Add(myColumn.ColumnName)
                    If dtDataCloned.Columns.Contains(sNewColumnName) = False Then
                        dtDataCloned.Columns.Add(sNewColumnName, GetType(String))
                    End If
                    ' The text column takes its source column's ColumnMapping, so it is written to
                    ' XML in the same way as that source column.
                    dtDataCloned.Columns.Item(sNewColumnName).ColumnMapping = myColumn.ColumnMapping
                End If
            Next
        Next

        If bPreserveNumbers = True Then
            For Each sColumnName In colLookups
                ' For example, with columns A, Status and B, where Status is a lookup column,
                ' Status_IDLookupText moves from the end to ordinal 2, which gives A, Status,
                ' Status_IDLookupText, B.
                dtDataCloned.Columns(sColumnName & "_IDLookupText").SetOrdinal(dtDataCloned.Columns.IndexOf(sColumnName) + 1)
                dtDataCloned.AcceptChanges()
            Next
        Else
            For Each sColumnName In colLookups
                ' Removing the numeric column leaves its text column at the end of the table.
                dtDataCloned.Columns.Remove(sColumnName)
            Next
        End If

        drCurrent = Nothing
        sLookupText = ""

        ' Rows are rebuilt column by column, not imported, because the set of columns in the clone
        ' differs from the one in dtData.
        For Each row As DataRow In dtData.Rows
            drCurrent = dtDataCloned.NewRow
            For Each myColumn As DataColumn In dtData.Columns
                If colLookups.Contains(myColumn.ColumnName) Then
                    ' DBNull becomes the literal text [NULL]. Any other value goes through CDec,
                    ' so a value that cannot convert to Decimal throws here.
                    If row(myColumn.ColumnName) Is System.DBNull.Value Then
                        sLookupText = "[NULL]"
                    Else
                        sLookupText = colLists.LookupValue("TABLE::" & myTable.Name & "::FIELD::" & myColumn.ColumnName, CDec(row(myColumn.ColumnName))).BaseText
                    End If

                    drCurrent.Item(myColumn.ColumnName & "_IDLookupText") = sLookupText

                End If
                ' The original value is copied for every non-lookup column. For a lookup column it
                ' is copied only when numbers are preserved, because in Replace mode that column
                ' no longer exists in the clone.
                If colLookups.Contains(myColumn.ColumnName) = False OrElse bPreserveNumbers = True Then
                    drCurrent.Item(myColumn.ColumnName) = row(myColumn.ColumnName)
                End If
            Next
            ' Rows added here are in the Added state, unlike the annotation rows, which
            ' LoadDataRow loads as Unchanged.
            dtDataCloned.Rows.Add(drCurrent)
        Next

        Return dtDataCloned

    End Function

End Module
