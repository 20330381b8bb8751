Imports System.IO
Imports AlveZa.Components.Tags

''' <summary>
''' Tag rewrites: when a source tag's value changes, the value is written to its destination tag.
''' They are read from TagRewrites.xml in the configuration folder (TAGREWRITES, with one
''' TAGREWRITE row per rewrite: SourceTag and DestinationTag, as full tag names).
''' </summary>
Public Module TagRewriteManager

    Private ReadOnly _rewrites As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private _listening As Boolean = False

    Public Sub Load()
        Dim filePath As String = Path.Combine([Global].Configuration.ConfigurationDataPath, "TagRewrites.xml")
        SyncLock _rewrites
            _rewrites.Clear()
            If File.Exists(filePath) Then
                Dim ds As New DataSet
                ds.ReadXml(filePath)
                If ds.Tables.Contains("TAGREWRITE") Then
                    For Each row As DataRow In ds.Tables("TAGREWRITE").Rows
                        ' A row left blank in the editor names no rewrite.
                        If row.IsNull("SourceTag") OrElse row.IsNull("DestinationTag") Then Continue For
                        _rewrites(CStr(row("SourceTag"))) = CStr(row("DestinationTag"))
                    Next
                End If
            End If
            If Not _listening Then
                AddHandler Tag.ValueChanged, AddressOf Rewrite
                _listening = True
            End If
        End SyncLock
    End Sub

    ''' <summary>Reads the rewrites again after the editor saved them.</summary>
    Public Sub Reload(sender As Object, e As EventArgs)
        Load()
    End Sub

    Public Sub Cleanup()
        SyncLock _rewrites
            If _listening Then
                RemoveHandler Tag.ValueChanged, AddressOf Rewrite
                _listening = False
            End If
            _rewrites.Clear()
        End SyncLock
    End Sub

    Private Sub Rewrite(sender As Object, e As EventArgs)
        Dim changed As Tag = CType(e, TagEventArgs).Tag
        Dim destinationName As String = Nothing
        SyncLock _rewrites
            If Not _rewrites.TryGetValue(changed.FullName, destinationName) Then Exit Sub
        End SyncLock
        Dim destination As Tag = AllDataservTaglist.Tag(destinationName)
        If destination IsNot Nothing AndAlso destination IsNot changed Then destination.Value = changed.Value
    End Sub

End Module
