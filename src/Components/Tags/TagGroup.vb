Imports System.Threading

Namespace Components.Tags

    ''' <summary>
    ''' A named set of tags read from one source. GroupSource names the source ("PLC::Line1",
    ''' "FLOWMETER::F1", "MODBUS::M1", "N/A" for the engine's own tags) and PollFrequency the
    ''' milliseconds between reads (0 or less: not polled).
    ''' While reading (BeginRead .. StopReading) the group raises PollRequested every
    ''' PollFrequency milliseconds on its own thread; the source's reader handles it by reading
    ''' the tags' values, and LastPollTime records the end of each read that did not fail.
    ''' </summary>
    <Serializable>
    Public Class TagGroup

        ''' <summary>
        ''' Raised on the group's reading thread when its tags are due to be read.
        ''' </summary>
        <NonSerialized>
        Public Event PollRequested(group As TagGroup)

        <NonSerialized>
        Private _readGeneration As Integer = 0
        <NonSerialized>
        Private _reading As Boolean = False

        Public Property GroupName As String
        Public Property GroupSource As String
        Public Property PollFrequency As Long
        Public Property DesignatorPrefix As String
        Public Property Tags As New TagCollection
        Public ReadOnly Property TagGroupSettings As New TagGroupSettingCollection
        ''' <summary>End of the last successful read; Nothing (Date.MinValue) if never read.</summary>
        Public Property LastPollTime As Date = Nothing

        Public Sub New(groupName As String, groupSource As String, Optional pollFrequency As Long = -1, Optional designatorPrefix As String = "")
            Me.GroupName = groupName
            Me.GroupSource = groupSource
            Me.PollFrequency = pollFrequency
            Me.DesignatorPrefix = If(designatorPrefix, "")
        End Sub

        ''' <summary>
        ''' A group from a TAGGROUP row of TagGroup.xml (GroupName, GroupSource, PollFrequency,
        ''' Designator) with the tags of its TAG rows.
        ''' </summary>
        Public Sub New(row As DataRow, tagRows As DataRow())
            Me.New(row("GroupName").ToString, row("GroupSource").ToString, CLng(row("PollFrequency")),
                   If(row.Table.Columns.Contains("Designator") AndAlso Not row.IsNull("Designator"), row("Designator").ToString, ""))
            For Each tagRow As DataRow In tagRows
                Tags.Add(New Tag(tagRow))
            Next
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return GroupName
            End Get
        End Property

        ''' <summary>
        ''' Starts reading the group every PollFrequency milliseconds (when it is above 0). A read
        ''' thread that is still stuck in an earlier read is left behind and ends when that read
        ''' returns.
        ''' </summary>
        Public Sub BeginRead()
            If PollFrequency <= 0 Then Exit Sub
            Dim generation As Integer
            SyncLock Me
                If _reading Then Exit Sub
                _reading = True
                _readGeneration += 1
                generation = _readGeneration
            End SyncLock
            Dim reader As New Thread(Sub() ReadLoop(generation)) With {.IsBackground = True, .Name = "TagGroup " & GroupName}
            reader.Start()
        End Sub

        Public Sub StopReading()
            SyncLock Me
                _reading = False
                _readGeneration += 1
            End SyncLock
        End Sub

        Private Function IsCurrent(generation As Integer) As Boolean
            SyncLock Me
                Return _reading AndAlso generation = _readGeneration
            End SyncLock
        End Function

        Private Sub ReadLoop(generation As Integer)
            While IsCurrent(generation)
                Try
                    ' With no reader attached nothing is read, and LastPollTime stays as it was.
                    If PollRequestedEvent IsNot Nothing Then
                        RaiseEvent PollRequested(Me)
                        If IsCurrent(generation) Then LastPollTime = Now
                    End If
                Catch ex As Exception
                    ' A failed read leaves LastPollTime as it was, which shows the group as stale.
                End Try
                Thread.Sleep(CInt(Math.Min(Math.Max(PollFrequency, 1), Integer.MaxValue)))
            End While
        End Sub

        Public Overrides Function ToString() As String
            Return GroupName
        End Function

    End Class

    ''' <summary>
    ''' A named setting of a tag group (for example ENABLE_CHANNEL_LOOKUP).
    ''' </summary>
    <Serializable>
    Public Class TagGroupSetting
        Public Property Name As String
        Public Property Value As Object

        Public Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    ''' <summary>
    ''' The settings of a tag group by name (names compare case-insensitively); a missing name
    ''' gives Nothing.
    ''' </summary>
    <Serializable>
    Public Class TagGroupSettingCollection
        Private ReadOnly _settings As New Dictionary(Of String, TagGroupSetting)(StringComparer.OrdinalIgnoreCase)

        Public Function HasSetting(name As String) As Boolean
            SyncLock _settings
                Return _settings.ContainsKey(name)
            End SyncLock
        End Function

        Default Public ReadOnly Property Item(name As String) As TagGroupSetting
            Get
                SyncLock _settings
                    Dim setting As TagGroupSetting = Nothing
                    _settings.TryGetValue(name, setting)
                    Return setting
                End SyncLock
            End Get
        End Property
    End Class

End Namespace
