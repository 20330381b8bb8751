' Produces a compact JSON array of tag entries whose formatted value or alias differs from a
' caller-held record of what was last sent. BuildDiffJson copies the groups and each group's tags
' into arrays, formats each value with FormatWireValue, and compares the result against the
' SentTagState dictionary. It writes state back only for the tags it emits. The caller must pass
' the same dictionary on each call so that each call sees what earlier calls recorded.
Imports System.Globalization
Imports Newtonsoft.Json
Imports AlveZa.Components.Tags
Imports AlveZa.Components.Communications

''' <summary>
''' Builds JSON diffs of tag metadata for broadcast. Only tags whose wire value or
''' alias differs from what was last broadcast are included.
''' </summary>
Friend Module TagValueJsonDiff

    Public Const ObjectClassName As String = "BeltadorTagDiffJson"

    ''' <summary>
    ''' Members left as Nothing are omitted from the JSON, and Formatting.None keeps the whole array
    ''' on one line.
    ''' </summary>
    Private ReadOnly JsonSettings As New JsonSerializerSettings() With {
            .NullValueHandling = NullValueHandling.Ignore,
            .Formatting = Formatting.None
        }

    ''' <summary>
    ''' Returns the JSON array body for the tags whose wire value or alias changed since the
    ''' last broadcast. Returns Nothing if no tags changed. Updates <paramref name="previous"/>
    ''' with the current values for every tag included.
    ''' </summary>
    Public Function BuildDiffJson(tagList As TagList, ByRef previous As Dictionary(Of String, SentTagState)) As String
        If tagList Is Nothing Then Return Nothing
        ' A dictionary created here ignores case, so "A.b" and "a.B" share one record. A
        ' dictionary the caller supplies keeps its own comparer.
        If previous Is Nothing Then previous = New Dictionary(Of String, SentTagState)(StringComparer.OrdinalIgnoreCase)

        Dim groups = SnapshotGroups(tagList)
        ' Nothing here means reading the groups threw, so nothing is emitted and previous is left
        ' unchanged.
        If groups Is Nothing Then Return Nothing

        ' An empty dictionary marks every tag as never sent, so on the first call every tag is
        ' emitted with both its value and its alias.
        Dim firstPass = previous.Count = 0
        Dim diffs As New List(Of TagValueDiffEntry)()

        For Each tg In groups
            If tg Is Nothing OrElse tg.Tags Is Nothing Then Continue For
            Dim tgTags = SnapshotTags(tg)
            If tgTags Is Nothing Then Continue For
            For Each tagn In tgTags
                If tagn Is Nothing Then Continue For
                Dim fullName = tagn.FullName
                Dim isColor = TypeOf tagn.Value Is System.Drawing.Color
                Dim wire = FormatWireValue(tagn.Value)
                Dim aliasValue = If(tagn.Alias, "")

                Dim prior As SentTagState = Nothing
                Dim foundPrior = previous.TryGetValue(fullName, prior)
                ' The check that prior is Nothing also guards the prior.Wire and prior.Alias reads
                ' below, because OrElse short-circuits.
                Dim isNeverSent = firstPass OrElse foundPrior = False OrElse prior Is Nothing
                Dim valueChanged = isNeverSent OrElse Not String.Equals(prior.Wire, wire, StringComparison.Ordinal)
                Dim aliasChanged = isNeverSent OrElse Not String.Equals(prior.Alias, aliasValue, StringComparison.Ordinal)

                If Not valueChanged AndAlso Not aliasChanged Then Continue For

                Dim entry As New TagValueDiffEntry() With {
                        .FullName = fullName,
                        .Value = If(wire, ""),
                        .Type = CInt(tagn.Type)
                    }
                ' The alias is set only when it changed, so a change to the value alone carries no
                ' alias.
                If aliasChanged Then entry.Alias = aliasValue
                If isColor Then entry.Kind = "Color"

                diffs.Add(entry)
                ' State is recorded only for emitted tags, so a skipped tag keeps its older record
                ' for the next comparison.
                previous(fullName) = New SentTagState() With {.Wire = If(wire, ""), .Alias = aliasValue}
            Next
        Next

        ' When nothing changed, the result is Nothing rather than an empty JSON array.
        If diffs.Count = 0 Then Return Nothing
        Return JsonConvert.SerializeObject(diffs, JsonSettings)
    End Function

    Private Function SnapshotGroups(tagList As TagList) As TagGroup()
        Try
            Dim groupCollection = tagList.TagGroups
            If groupCollection Is Nothing Then Return Array.Empty(Of TagGroup)()
            Dim n = groupCollection.Count
            ' For a count of 0 the upper bound is -1, which gives an empty array. For a count of 3
            ' it is arr(2), which holds three slots.
            Dim arr(Math.Max(n, 0) - 1) As TagGroup
            For i As Integer = 0 To n - 1
                arr(i) = groupCollection(i)
            Next
            Return arr
        Catch
            Return Nothing
        End Try
    End Function

    Private Function SnapshotTags(tg As TagGroup) As Tag()
        Try
            Dim tagCollection = tg.Tags
            If tagCollection Is Nothing Then Return Array.Empty(Of Tag)()
            Dim n = tagCollection.Count
            Dim arr(Math.Max(n, 0) - 1) As Tag
            For i As Integer = 0 To n - 1
                arr(i) = tagCollection(i)
            Next
            Return arr
        Catch
            ' Nothing here skips only this group, and the other groups are still compared.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the wire-formatted form of a tag's current value. Color values are packed as
    ''' a decimal ARGB integer; floats and doubles use round-trip precision.
    ''' </summary>
    Public Function FormatWireValue(value As Object) As String
        If value Is Nothing Then Return ""
        If TypeOf value Is System.Drawing.Color Then
            ' ToArgb packs the colour into one Int32, so opaque red becomes "-65536".
            Return CType(value, System.Drawing.Color).ToArgb().ToString(CultureInfo.InvariantCulture)
        End If
        If TypeOf value Is Single Then
            ' The "R" format keeps enough digits to parse back to the same value, so a tiny float
            ' change still shows up as a different wire string.
            Return CType(value, Single).ToString("R", CultureInfo.InvariantCulture)
        End If
        If TypeOf value Is Double Then
            Return CType(value, Double).ToString("R", CultureInfo.InvariantCulture)
        End If
        If TypeOf value Is Decimal Then
            ' G29 drops trailing zeros, so 1.50D and 1.5D both become "1.5" and compare as equal.
            Return CType(value, Decimal).ToString("G29", CultureInfo.InvariantCulture)
        End If
        If TypeOf value Is IFormattable AndAlso Not (TypeOf value Is String) Then
            ' Invariant culture keeps numbers and dates independent of the machine's locale.
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End If
        Return value.ToString()
    End Function

    ''' <summary>
    ''' Holds the last emitted wire string and alias for one tag, and both are compared ordinally.
    ''' </summary>
    Friend Class SentTagState
        Public Wire As String
        Public [Alias] As String
    End Class

End Module
