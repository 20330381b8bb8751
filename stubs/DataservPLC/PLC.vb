' Stand-in for the maker's DataservPLC library (not available): PLC configuration and the tag-group bridge. No PLC is reachable here: each controller is simulated in memory, keeping what is written to its tags.
Imports System.Threading.Tasks

Namespace Global.DataservPLC

    ''' <summary>
    ''' One controller from PLC.xml (PLCName, PLCType, DriverType, IP) and the tag groups it serves
    ''' (those whose GroupSource is "PLC::" plus its name), simulated in memory: there is no driver,
    ''' network or protocol. Open succeeds, a write stores each tag's value in the same tag of the
    ''' group the controller serves, and a read returns that group with the values last written.
    ''' </summary>
    Public Class PLC

        Public Enum PLC_Type
            LOGIX = 1
            DevComLogix = 2
        End Enum

        Public Enum PLC_DriverType
            Native = 0
        End Enum

        ''' <summary>Result of SetTagGroup when a tag is not served by this controller (0 is success).</summary>
        Private Const UnknownTagResult As Integer = -1

        Public Event ReadComplete(sender As Object, tg As Global.AlveZa.Components.Tags.TagGroup)

        Public Property Name As String
        Public Property IPAddress As String
        Public Property PLCType As PLC_Type
        Public Property DriverType As PLC_DriverType
        Public Property TagList As New Global.AlveZa.Components.Tags.TagList
        Public Property LastReadTimeExceeded As Boolean
        Private _connected As Boolean

        Public Sub New(row As DataRow)
            Name = CStr(row("PLCName"))
            PLCType = CType(CInt(row("PLCType")), PLC_Type)
            DriverType = CType(CInt(row("DriverType")), PLC_DriverType)
            IPAddress = If(row.IsNull("IP"), "", CStr(row("IP")).Trim())
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return _connected
            End Get
        End Property

        ''' <summary>Connects to the simulated controller, which always answers.</summary>
        Public Function Open() As Task(Of Boolean)
            _connected = True
            Return Task.FromResult(True)
        End Function

        Public Sub Close()
            _connected = False
        End Sub

        ''' <summary>Starts polling the served tag groups; the simulated controller's values change only when written.</summary>
        Public Sub BeginReading()
        End Sub

        ''' <summary>Firmware/feature update for LOGIX controllers; needs a connection, so it ends at once.</summary>
        Public Sub FoxUpdateRunnable()
        End Sub

        ''' <summary>A tag group this controller serves, or Nothing.</summary>
        Public Function GetTagGroup(groupName As String) As Global.AlveZa.Components.Tags.TagGroup
            For i As Integer = 0 To TagList.TagGroups.Count - 1
                Dim tg As Global.AlveZa.Components.Tags.TagGroup = TagList.TagGroups(i)
                If String.Equals(tg.GroupName, groupName, StringComparison.OrdinalIgnoreCase) Then Return tg
            Next
            Return Nothing
        End Function

        ''' <summary>Reads a served group: its tags hold the values last written (a tag never written keeps its configured default).</summary>
        Public Function ReadTagGroup(groupName As String, forceRead As Boolean) As Global.AlveZa.Components.Tags.TagGroup
            Return GetTagGroup(groupName)
        End Function

        ''' <summary>Writes each tag's value to the same tag of a served group. Returns 0 on success, a nonzero code when a tag is not served.</summary>
        Public Function SetTagGroup(tg As Global.AlveZa.Components.Tags.TagGroup) As Integer
            For Each written As Global.AlveZa.Components.Tags.Tag In tg.Tags.Values
                Dim served = TagList.Tag(written.GroupName, written.Name)
                If served Is Nothing Then Return UnknownTagResult
                served.Value = written.Value
            Next
            Return 0
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class

    ''' <summary>The configured controllers, looked up by position or by name (case-insensitive).</summary>
    Public Class PLCCollection
        Implements IEnumerable(Of PLC)

        Private ReadOnly _items As New List(Of PLC)

        Public Function Add(item As PLC) As Integer
            SyncLock _items
                _items.Add(item)
                Return _items.Count - 1
            End SyncLock
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As PLC
            Get
                Return _items(index)
            End Get
        End Property

        Default Public ReadOnly Property Item(name As String) As PLC
            Get
                Return _items.FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of PLC) Implements IEnumerable(Of PLC).GetEnumerator
            Return _items.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
