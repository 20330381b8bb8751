' Stand-in for the maker's DataservTranslation library (not available): phrase translation from Translation.xml in the configuration folder.
Imports System.IO

Namespace Global.DataservTranslation

    ''' <summary>
    ''' Translates engine phrases with dataPath\Translation.xml (TRANSLATIONS/TRANSLATION: Text,
    ''' Translated). A phrase without a translation is returned as it is and remembered, so
    ''' TranslationInitializer can add it to the file for translators.
    ''' </summary>
    Public NotInheritable Class TranslationManager
        Public Const FileName As String = "Translation.xml"

        Private Shared ReadOnly _lock As New Object
        Private Shared ReadOnly _cache As New Dictionary(Of String, Tuple(Of Date, Dictionary(Of String, String)))(StringComparer.OrdinalIgnoreCase)
        Friend Shared ReadOnly Untranslated As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)

        Private Sub New()
        End Sub

        Friend Shared Function NewDataSet() As DataSet
            Dim ds As New DataSet("TRANSLATIONS")
            With ds.Tables.Add("TRANSLATION").Columns
                .Add("Text") : .Add("Translated")
            End With
            Return ds
        End Function

        Private Shared Function Table(ByVal dataPath As String) As Dictionary(Of String, String)
            Dim file As String = Path.Combine(If(dataPath, ""), FileName)
            Dim stamp As Date = If(IO.File.Exists(file), IO.File.GetLastWriteTimeUtc(file), Date.MinValue)
            Dim cached As Tuple(Of Date, Dictionary(Of String, String)) = Nothing
            If _cache.TryGetValue(file, cached) AndAlso cached.Item1 = stamp Then Return cached.Item2
            Dim map As New Dictionary(Of String, String)
            If stamp <> Date.MinValue Then
                Try
                    Dim ds = NewDataSet()
                    ds.ReadXml(file)
                    For Each r As DataRow In ds.Tables("TRANSLATION").Rows
                        If Not r.IsNull("Text") AndAlso Not r.IsNull("Translated") AndAlso CStr(r("Translated")) <> "" Then map(CStr(r("Text"))) = CStr(r("Translated"))
                    Next
                Catch
                End Try
            End If
            _cache(file) = Tuple.Create(stamp, map)
            Return map
        End Function

        Public Shared Function Translate(ByVal text As String, ByVal dataPath As String) As String
            If String.IsNullOrEmpty(text) Then Return text
            SyncLock _lock
                Dim translated As String = Nothing
                If Table(dataPath).TryGetValue(text, translated) Then Return translated
                Dim key = If(dataPath, "")
                If Not Untranslated.ContainsKey(key) Then Untranslated(key) = New HashSet(Of String)
                Untranslated(key).Add(text)
                Return text
            End SyncLock
        End Function

        ''' <summary>Adds the phrases asked for without a translation to dataPath\Translation.xml (with no translation yet).</summary>
        Friend Shared Sub WriteUntranslated(ByVal dataPath As String)
            SyncLock _lock
                Dim key = If(dataPath, "")
                Dim pending As HashSet(Of String) = Nothing
                If Not Untranslated.TryGetValue(key, pending) OrElse pending.Count = 0 Then Return
                Dim file As String = Path.Combine(key, FileName)
                Dim ds = NewDataSet()
                If IO.File.Exists(file) Then ds.ReadXml(file)
                Dim known As New HashSet(Of String)(ds.Tables("TRANSLATION").Rows.Cast(Of DataRow).Where(Function(r) Not r.IsNull("Text")).Select(Function(r) CStr(r("Text"))))
                For Each phrase In pending
                    If Not known.Contains(phrase) Then ds.Tables("TRANSLATION").Rows.Add(phrase, "")
                Next
                Directory.CreateDirectory(key)
                ds.WriteXml(file)
                pending.Clear()
            End SyncLock
        End Sub
    End Class

    Public NotInheritable Class TranslationInitializer
        Private Sub New()
        End Sub

        ''' <summary>Makes sure the engine's phrases are listed in the translation file of dataPath.</summary>
        Public Shared Sub Populate_DataservEngine(ByVal dataPath As String)
            TranslationManager.WriteUntranslated(dataPath)
        End Sub
    End Class

End Namespace
