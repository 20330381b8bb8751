' Stand-in for the maker's DataservImport library (not available): delimited files read into a row/element data model.
Imports System.IO
Imports System.Text
Imports DataservImport.Data.Model

Namespace Global.DataservImport.Data.Model

    Public Class DataElement
        Public Property ColumnName As String
        Public Property Value As String

        Public Sub New(ByVal columnName As String, ByVal value As String)
            Me.ColumnName = columnName
            Me.Value = value
        End Sub
    End Class

    Public Class DataElementRow
        Public Property Elements As New List(Of DataElement)
    End Class

    ''' <summary>Imported rows, each a list of column/value elements.</summary>
    Public Class DataModel
        Private ReadOnly _rows As New List(Of DataElementRow)

        Public Function GetRows() As List(Of DataElementRow)
            Return _rows
        End Function
    End Class

End Namespace

Namespace Global.DataservImport

    ''' <summary>What to import and how (empty names mean "all" / "none").</summary>
    Public Class ImportData
        Public Property SourceString As String = ""
        Public Property SourceTableName As String = ""
        Public Property HasHeaders As Boolean = True
        Public Property IncludedColumns As New List(Of String)
        Public Property MappedColumns As New Dictionary(Of String, String)
        Public Property ShouldSort As Boolean
        Public Property SortColumn As String = ""
        Public Property SortIsNumeric As Boolean
        Public Property DestinationString As String = ""
        Public Property DestinationTableName As String = ""
        Public Property ShouldMerge As Boolean
        Public Property UpdateExisting As Boolean
        Public Property SourceMergeColumn As String = ""
        Public Property OutputMergeColumn As String = ""
    End Class

    Public NotInheritable Class ImportDataAdapter
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Reads SourceString as a delimited file ("csv": commas, "tsv": tabs; quotes allowed), keeps
        ''' the IncludedColumns, renames by MappedColumns and sorts by SortColumn when asked.
        ''' </summary>
        Public Shared Function ProcessData(ByVal import As ImportData, ByVal sourceType As String) As Task(Of DataModel)
            Return Task.Run(Function() Read(import, sourceType))
        End Function

        Private Shared Function Read(ByVal import As ImportData, ByVal sourceType As String) As DataModel
            If Not String.IsNullOrEmpty(import.DestinationString) OrElse import.ShouldMerge Then Throw New NotSupportedException("Importing into a destination or merging is not available; only reading into a data model is.")
            Dim delimiter As Char = If(String.Equals(sourceType, "tsv", StringComparison.OrdinalIgnoreCase), ControlChars.Tab, ","c)
            Dim lines As New List(Of String())
            Using fs As New FileStream(import.SourceString, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), r As New StreamReader(fs)
                While Not r.EndOfStream
                    Dim line = r.ReadLine
                    If line.Trim = "" Then Continue While
                    lines.Add(SplitLine(line, delimiter))
                End While
            End Using
            Dim headers As String()
            If import.HasHeaders AndAlso lines.Count > 0 Then
                headers = lines(0).Select(Function(h) h.Trim).ToArray
                lines.RemoveAt(0)
            Else
                headers = Enumerable.Range(1, If(lines.Count = 0, 0, lines.Max(Function(l) l.Length))).Select(Function(i) "Column" & i).ToArray
            End If
            Dim included = If(import.IncludedColumns, New List(Of String)).Where(Function(c) Not String.IsNullOrEmpty(c)).ToList
            If import.ShouldSort AndAlso Not String.IsNullOrEmpty(import.SortColumn) Then
                Dim idx = Array.FindIndex(headers, Function(h) String.Equals(h, import.SortColumn, StringComparison.OrdinalIgnoreCase))
                If idx >= 0 Then
                    Dim key = Function(l As String()) If(idx < l.Length, l(idx), "")
                    If import.SortIsNumeric Then
                        lines = lines.OrderBy(Function(l)
                                                  Dim d As Double
                                                  Return If(Double.TryParse(key(l), d), d, Double.MaxValue)
                                              End Function).ToList
                    Else
                        lines = lines.OrderBy(key, StringComparer.OrdinalIgnoreCase).ToList
                    End If
                End If
            End If
            Dim model As New DataModel
            For Each l In lines
                Dim row As New DataElementRow
                For i As Integer = 0 To headers.Length - 1
                    Dim name = headers(i)
                    If included.Count > 0 AndAlso Not included.Contains(name, StringComparer.OrdinalIgnoreCase) Then Continue For
                    Dim mapped As String = Nothing
                    If import.MappedColumns IsNot Nothing AndAlso import.MappedColumns.TryGetValue(name, mapped) AndAlso Not String.IsNullOrEmpty(mapped) Then name = mapped
                    row.Elements.Add(New DataElement(name, If(i < l.Length, l(i), "")))
                Next
                model.GetRows.Add(row)
            Next
            Return model
        End Function

        Private Shared Function SplitLine(ByVal line As String, ByVal delimiter As Char) As String()
            Dim fields As New List(Of String)
            Dim sb As New StringBuilder
            Dim quoted As Boolean = False
            Dim i As Integer = 0
            While i < line.Length
                Dim c = line(i)
                If quoted Then
                    If c = """"c Then
                        If i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                            sb.Append(""""c) : i += 1
                        Else
                            quoted = False
                        End If
                    Else
                        sb.Append(c)
                    End If
                ElseIf c = """"c Then
                    quoted = True
                ElseIf c = delimiter Then
                    fields.Add(sb.ToString) : sb.Clear()
                Else
                    sb.Append(c)
                End If
                i += 1
            End While
            fields.Add(sb.ToString)
            Return fields.ToArray
        End Function
    End Class

End Namespace
