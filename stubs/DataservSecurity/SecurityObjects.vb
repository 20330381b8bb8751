' Stand-in for the maker's DataservSecurity library (not available): users, permission sets and remote sessions.
Imports System.Collections.ObjectModel

Namespace Global.DataservSecurity

    ''' <summary>A user of the security store with its groups and effective permissions (no password data).</summary>
    <Serializable>
    Public Class DataservUser
        Public Property Name As String = ""
        Public Property Descriptor As String = ""
        Public Property IsAdmin As Boolean
        Public Property Groups As New List(Of String)
        Public Property Permissions As New PermissionLevels

        ''' <summary>True when userName is this user and the password matches the stored one.</summary>
        Public Function IsValidLogin(ByVal userName As String, ByVal password As String) As Boolean
            Return String.Equals(userName, Name, StringComparison.OrdinalIgnoreCase) AndAlso SecurityManager.getInstance.CheckPassword(Name, password)
        End Function

        ''' <summary>Administrators hold every permission; others hold those granted to them or their groups.</summary>
        Public Function ChallengePermissions(ByVal permission As String) As Boolean
            If IsAdmin Then Return True
            If Permissions Is Nothing OrElse Not Permissions.Permissions.ContainsKey(permission) Then
                SecurityManager.getInstance.PermissionWasNotPresent(permission)
                Return False
            End If
            Return Permissions.Permissions(permission)
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>Every known permission of a user or group and whether it is allowed.</summary>
    <Serializable>
    Public Class PermissionLevels
        Public Property Owner As String = ""
        Public Property Permissions As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    End Class

    ''' <summary>A remote client's session; the key is handed to the client and checked on each secured request.</summary>
    <Serializable>
    Public Class SecuritySession
        Public Property SessionKey As String = Guid.NewGuid.ToString("N")
        Public Property UserName As String
        Public Property RemoteEndPoint As String
        Public Property Started As Date = Now
        Public Property LastUsed As Date = Now

        Public Sub New(ByVal userName As String, ByVal remoteEndPoint As String)
            Me.UserName = userName
            Me.RemoteEndPoint = remoteEndPoint
        End Sub

        ''' <summary>Marks the session as used now, which keeps it from expiring.</summary>
        Public Sub InUse()
            LastUsed = Now
        End Sub
    End Class

    ''' <summary>The open sessions, looked up by key. A session unused for SessionTimeout is dropped.</summary>
    <Serializable>
    Public Class SecuritySessionCollection
        Inherits Collection(Of SecuritySession)

        Private Shared ReadOnly SessionTimeout As TimeSpan = TimeSpan.FromHours(8)

        Default Public Overloads ReadOnly Property Item(ByVal sessionKey As String) As SecuritySession
            Get
                SyncLock Me
                    For Each expired In Me.Where(Function(s) Now - s.LastUsed > SessionTimeout).ToList
                        Remove(expired)
                    Next
                    Return Me.FirstOrDefault(Function(s) s.SessionKey = sessionKey)
                End SyncLock
            End Get
        End Property

        Protected Overrides Sub InsertItem(index As Integer, item As SecuritySession)
            SyncLock Me
                MyBase.InsertItem(index, item)
            End SyncLock
        End Sub
    End Class

End Namespace
