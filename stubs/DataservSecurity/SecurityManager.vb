' Stand-in for the maker's DataservSecurity library (not available): users, groups, permissions and sessions; encryption of the program's own configuration files. It validates no licence and grants no grace.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Global.DataservSecurity

    ''' <summary>
    ''' Keeps users, groups and permissions in Security.encrypted beside the program, encrypts and
    ''' decrypts configuration files and transported passwords. Licence queries always describe an
    ''' unlicensed system that is not in grace.
    ''' </summary>
    Public NotInheritable Class SecurityManager

        Public Enum LicenseTypes
            Unlicensed = 0
            LimitedFunctionality = 1
            DataservEngine = 2
            SuperLicense = 3
        End Enum

        Public Enum Location_Mode
            Local = 0
            Remote = 1
        End Enum

        Private Shared ReadOnly _instanceLock As New Object
        Private Shared _instance As SecurityManager
        ' Key material of this stand-in's own file and transport encryption (AES-256, random IV in front).
        Private Shared ReadOnly CipherKey As Byte() = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("DataservSecurity stand-in configuration cipher"))

        Private ReadOnly _lock As New Object
        Private _store As DataSet

        Public Property Mode As Location_Mode = Location_Mode.Local
        ''' <summary>The user signed in with BlockingAttemptStaticLogin, or Nothing.</summary>
        Public Property CurrentUser As DataservUser

        Private Sub New()
            Load()
        End Sub

        Public Shared Function getInstance() As SecurityManager
            SyncLock _instanceLock
                If _instance Is Nothing Then _instance = New SecurityManager
                Return _instance
            End SyncLock
        End Function

#Region " Storage "

        Private Shared ReadOnly Property StorePath As String
            Get
                Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Security.encrypted")
            End Get
        End Property

        Private Shared Function NewStore() As DataSet
            Dim ds As New DataSet("SECURITY")
            With ds.Tables.Add("USER").Columns
                .Add("Name") : .Add("Descriptor") : .Add("IsAdmin", GetType(Boolean)) : .Add("Salt") : .Add("Hash")
            End With
            ds.Tables.Add("GROUP").Columns.Add("Name")
            With ds.Tables.Add("USERGROUP").Columns
                .Add("User") : .Add("Group")
            End With
            ds.Tables.Add("PERMISSION").Columns.Add("Name")
            With ds.Tables.Add("USERPERMISSION").Columns
                .Add("User") : .Add("Permission") : .Add("Allowed", GetType(Boolean))
            End With
            With ds.Tables.Add("GROUPPERMISSION").Columns
                .Add("Group") : .Add("Permission") : .Add("Allowed", GetType(Boolean))
            End With
            Return ds
        End Function

        Private Sub Load()
            SyncLock _lock
                Dim ds = NewStore()
                If File.Exists(StorePath) Then
                    Using fs As New FileStream(StorePath, FileMode.Open, FileAccess.Read)
                        Using ms = Decrypt(fs, True)
                            ms.Position = 0
                            ds.ReadXml(ms, XmlReadMode.IgnoreSchema)
                        End Using
                    End Using
                End If
                _store = ds
            End SyncLock
        End Sub

        Private Sub Save()
            SyncLock _lock
                Using plain As New MemoryStream
                    _store.WriteXml(plain)
                    plain.Position = 0
                    Dim tmp = StorePath & ".tmp"
                    Using fs As New FileStream(tmp, FileMode.Create, FileAccess.Write)
                        Encrypt(plain, fs)
                    End Using
                    If File.Exists(StorePath) Then File.Delete(StorePath)
                    File.Move(tmp, StorePath)
                End Using
            End SyncLock
        End Sub

        ''' <summary>Writes the security store to disk so a backup of the program folder holds it.</summary>
        Public Sub PrepForBackupSecurityDB()
            Save()
        End Sub

        ''' <summary>Reads the security store again after the backup.</summary>
        Public Sub ResetForRemote()
            Load()
        End Sub

        ''' <summary>True while a remote security source is configured but the local copy is in use; never so in Local mode.</summary>
        Public Function GetIsUsingCached() As Boolean
            Return Mode = Location_Mode.Remote
        End Function

        Private Function Rows(ByVal table As String, ByVal column As String, ByVal value As String) As DataRow()
            Return _store.Tables(table).Rows.Cast(Of DataRow).Where(Function(r) String.Equals(CStr(r(column)), value, StringComparison.OrdinalIgnoreCase)).ToArray
        End Function

        Private Function UserRow(ByVal name As String) As DataRow
            Return Rows("USER", "Name", name).FirstOrDefault
        End Function
#End Region

#Region " Users and groups "

        Private Shared Function HashPassword(ByVal password As String, ByVal salt As Byte()) As String
            Using kdf As New Rfc2898DeriveBytes(If(password, ""), salt, 10000)
                Return Convert.ToBase64String(kdf.GetBytes(32))
            End Using
        End Function

        Friend Function CheckPassword(ByVal userName As String, ByVal password As String) As Boolean
            SyncLock _lock
                Dim r = UserRow(userName)
                If r Is Nothing Then Return False
                Return HashPassword(password, Convert.FromBase64String(CStr(r("Salt")))) = CStr(r("Hash"))
            End SyncLock
        End Function

        ''' <summary>The user with its groups and effective permissions, or Nothing when there is no such user.</summary>
        Public Function GetUser(ByVal userName As String, ByVal domain As String) As DataservUser
            SyncLock _lock
                Dim r = UserRow(userName)
                If r Is Nothing Then Return Nothing
                Dim u As New DataservUser With {.Name = CStr(r("Name")), .Descriptor = If(r.IsNull("Descriptor"), "", CStr(r("Descriptor"))),
                                               .IsAdmin = Not r.IsNull("IsAdmin") AndAlso CBool(r("IsAdmin"))}
                u.Groups.AddRange(GetUsersGroups(u.Name))
                u.Permissions = GetUserPermissionsCore(u.Name)
                Return u
            End SyncLock
        End Function

        Public Function GetUserList() As List(Of DataservUser)
            SyncLock _lock
                Return _store.Tables("USER").Rows.Cast(Of DataRow).Select(Function(r) GetUser(CStr(r("Name")), "")).ToList
            End SyncLock
        End Function

        Public Function GetGroupList() As List(Of String)
            SyncLock _lock
                Return _store.Tables("GROUP").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToList
            End SyncLock
        End Function

        Public Function GetUsersGroups(ByVal userName As String) As List(Of String)
            SyncLock _lock
                Return Rows("USERGROUP", "User", userName).Select(Function(r) CStr(r("Group"))).ToList
            End SyncLock
        End Function

        ''' <summary>Signs the user in when name and password match. Blocks until the check is done.</summary>
        Public Function BlockingAttemptStaticLogin(ByVal userName As String, ByVal password As String) As Boolean
            If CheckPassword(userName, password) Then
                CurrentUser = GetUser(userName, "")
                Return True
            End If
            Return False
        End Function

        Public Function CreateNewUser(ByVal userName As String, ByVal password As String, ByVal isAdmin As Boolean, ByVal descriptor As String) As String
            If String.IsNullOrWhiteSpace(userName) Then Return "Failed: a user name is required."
            SyncLock _lock
                If UserRow(userName) IsNot Nothing Then Return "Failed: user '" & userName & "' already exists."
                Dim salt(15) As Byte
                Using rng = RandomNumberGenerator.Create()
                    rng.GetBytes(salt)
                End Using
                _store.Tables("USER").Rows.Add(userName.Trim, If(descriptor, ""), isAdmin, Convert.ToBase64String(salt), HashPassword(password, salt))
                Save()
            End SyncLock
            Return "Success"
        End Function

        Public Function RemoveUser(ByVal userName As String) As String
            SyncLock _lock
                Dim r = UserRow(userName)
                If r Is Nothing Then Return "Failed: user '" & userName & "' does not exist."
                r.Delete()
                For Each x In Rows("USERGROUP", "User", userName).Concat(Rows("USERPERMISSION", "User", userName))
                    x.Delete()
                Next
                _store.AcceptChanges()
                Save()
            End SyncLock
            Return "Success"
        End Function

        Public Function UpdateUsername(ByVal oldName As String, ByVal newName As String) As String
            If String.IsNullOrWhiteSpace(newName) Then Return "Failed: a user name is required."
            SyncLock _lock
                Dim r = UserRow(oldName)
                If r Is Nothing Then Return "Failed: user '" & oldName & "' does not exist."
                If Not String.Equals(oldName, newName, StringComparison.OrdinalIgnoreCase) AndAlso UserRow(newName) IsNot Nothing Then Return "Failed: user '" & newName & "' already exists."
                r("Name") = newName.Trim
                For Each x In Rows("USERGROUP", "User", oldName).Concat(Rows("USERPERMISSION", "User", oldName))
                    x("User") = newName.Trim
                Next
                Save()
            End SyncLock
            Return "Success"
        End Function

        Public Function UpdateUserDescriptor(ByVal userName As String, ByVal descriptor As String) As String
            Return UpdateUser(userName, Sub(r) r("Descriptor") = If(descriptor, ""))
        End Function

        Public Function UpdateUserAdmin(ByVal userName As String, ByVal isAdmin As Boolean) As String
            Return UpdateUser(userName, Sub(r) r("IsAdmin") = isAdmin)
        End Function

        Public Function UpdateUserPassword(ByVal userName As String, ByVal password As String) As String
            Return UpdateUser(userName, Sub(r) r("Hash") = HashPassword(password, Convert.FromBase64String(CStr(r("Salt")))))
        End Function

        Private Function UpdateUser(ByVal userName As String, ByVal change As Action(Of DataRow)) As String
            SyncLock _lock
                Dim r = UserRow(userName)
                If r Is Nothing Then Return "Failed: user '" & userName & "' does not exist."
                change(r)
                Save()
            End SyncLock
            Return "Success"
        End Function

        Public Function CreateNewGroup(ByVal groupName As String) As String
            If String.IsNullOrWhiteSpace(groupName) Then Return "Failed: a group name is required."
            SyncLock _lock
                If Rows("GROUP", "Name", groupName).Any Then Return "Failed: group '" & groupName & "' already exists."
                _store.Tables("GROUP").Rows.Add(groupName.Trim)
                Save()
            End SyncLock
            Return "Success"
        End Function

        Public Function RemoveGroup(ByVal groupName As String) As String
            SyncLock _lock
                Dim g = Rows("GROUP", "Name", groupName)
                If g.Length = 0 Then Return "Failed: group '" & groupName & "' does not exist."
                For Each x In g.Concat(Rows("USERGROUP", "Group", groupName)).Concat(Rows("GROUPPERMISSION", "Group", groupName))
                    x.Delete()
                Next
                _store.AcceptChanges()
                Save()
            End SyncLock
            Return "Success"
        End Function

        Public Function AddUserToGroup(ByVal userName As String, ByVal groupName As String) As String
            SyncLock _lock
                If UserRow(userName) Is Nothing Then Return "Failed: user '" & userName & "' does not exist."
                If Not Rows("GROUP", "Name", groupName).Any Then Return "Failed: group '" & groupName & "' does not exist."
                If Not Rows("USERGROUP", "User", userName).Any(Function(r) String.Equals(CStr(r("Group")), groupName, StringComparison.OrdinalIgnoreCase)) Then
                    _store.Tables("USERGROUP").Rows.Add(userName, groupName)
                    Save()
                End If
            End SyncLock
            Return "Success"
        End Function

        Public Function RemoveUserFromGroup(ByVal userName As String, ByVal groupName As String) As String
            SyncLock _lock
                Dim link = Rows("USERGROUP", "User", userName).Where(Function(r) String.Equals(CStr(r("Group")), groupName, StringComparison.OrdinalIgnoreCase)).ToArray
                If link.Length = 0 Then Return "Failed: user '" & userName & "' is not in group '" & groupName & "'."
                For Each x In link
                    x.Delete()
                Next
                _store.AcceptChanges()
                Save()
            End SyncLock
            Return "Success"
        End Function
#End Region

#Region " Permissions "

        ''' <summary>Adds a permission name a client asked about to the known permissions (denied until granted).</summary>
        Public Sub PermissionWasNotPresent(ByVal permission As String)
            If String.IsNullOrWhiteSpace(permission) Then Return
            SyncLock _lock
                If Not Rows("PERMISSION", "Name", permission).Any Then
                    _store.Tables("PERMISSION").Rows.Add(permission.Trim)
                    Save()
                End If
            End SyncLock
        End Sub

        Public Function ChangeUserPermission(ByVal userName As String, ByVal permission As String, ByVal allowed As Boolean) As String
            SyncLock _lock
                If UserRow(userName) Is Nothing Then Return "Failed: user '" & userName & "' does not exist."
                SetPermission("USERPERMISSION", "User", userName, permission, allowed)
            End SyncLock
            Return "Success"
        End Function

        Public Function ChangeGroupPermission(ByVal groupName As String, ByVal permission As String, ByVal allowed As Boolean) As String
            SyncLock _lock
                If Not Rows("GROUP", "Name", groupName).Any Then Return "Failed: group '" & groupName & "' does not exist."
                SetPermission("GROUPPERMISSION", "Group", groupName, permission, allowed)
            End SyncLock
            Return "Success"
        End Function

        Private Sub SetPermission(ByVal table As String, ByVal ownerColumn As String, ByVal owner As String, ByVal permission As String, ByVal allowed As Boolean)
            If Not Rows("PERMISSION", "Name", permission).Any Then _store.Tables("PERMISSION").Rows.Add(permission)
            Dim r = Rows(table, ownerColumn, owner).FirstOrDefault(Function(x) String.Equals(CStr(x("Permission")), permission, StringComparison.OrdinalIgnoreCase))
            If r Is Nothing Then _store.Tables(table).Rows.Add(owner, permission, allowed) Else r("Allowed") = allowed
            Save()
        End Sub

        ''' <summary>Every known permission with whether this user holds it (its own setting first, else any of its groups).</summary>
        Private Function GetUserPermissionsCore(ByVal userName As String) As PermissionLevels
            Dim levels As New PermissionLevels With {.Owner = userName}
            Dim groups = GetUsersGroups(userName)
            For Each p As DataRow In _store.Tables("PERMISSION").Rows
                levels.Permissions(CStr(p("Name"))) = False
            Next
            For Each g In groups
                For Each gp In Rows("GROUPPERMISSION", "Group", g)
                    If CBool(gp("Allowed")) Then levels.Permissions(CStr(gp("Permission"))) = True
                Next
            Next
            For Each up In Rows("USERPERMISSION", "User", userName)
                levels.Permissions(CStr(up("Permission"))) = CBool(up("Allowed"))
            Next
            Return levels
        End Function

        Public Function GetUserPermissions(ByVal userName As String) As Task(Of PermissionLevels)
            Return Task.Run(Function()
                                SyncLock _lock
                                    Return GetUserPermissionsCore(userName)
                                End SyncLock
                            End Function)
        End Function

        Public Function GetGroupPermissions(ByVal groupName As String) As Task(Of PermissionLevels)
            Return Task.Run(Function()
                                SyncLock _lock
                                    Dim levels As New PermissionLevels With {.Owner = groupName}
                                    For Each p As DataRow In _store.Tables("PERMISSION").Rows
                                        levels.Permissions(CStr(p("Name"))) = False
                                    Next
                                    For Each gp In Rows("GROUPPERMISSION", "Group", groupName)
                                        levels.Permissions(CStr(gp("Permission"))) = CBool(gp("Allowed"))
                                    Next
                                    Return levels
                                End SyncLock
                            End Function)
        End Function
#End Region

#Region " Encryption of the program's own files "

        Private Shared Sub Encrypt(ByVal plain As Stream, ByVal target As Stream)
            Using aes As Aes = Aes.Create()
                aes.Key = CipherKey
                aes.GenerateIV()
                target.Write(aes.IV, 0, aes.IV.Length)
                Using cs As New CryptoStream(target, aes.CreateEncryptor(), CryptoStreamMode.Write)
                    plain.CopyTo(cs)
                    cs.FlushFinalBlock()
                End Using
            End Using
        End Sub

        ''' <summary>Decrypts an encrypted configuration file into memory (positioned at its end; callers rewind).</summary>
        Public Shared Function Decrypt(ByVal encrypted As Stream, ByVal leaveOpen As Boolean) As MemoryStream
            Dim iv(15) As Byte
            Dim read As Integer = 0
            While read < iv.Length
                Dim n = encrypted.Read(iv, read, iv.Length - read)
                If n = 0 Then Throw New CryptographicException("The encrypted stream is too short.")
                read += n
            End While
            Dim result As New MemoryStream
            Using aes As Aes = Aes.Create()
                aes.Key = CipherKey
                aes.IV = iv
                Dim cs As New CryptoStream(encrypted, aes.CreateDecryptor(), CryptoStreamMode.Read)
                cs.CopyTo(result)
                If Not leaveOpen Then cs.Dispose()
            End Using
            Return result
        End Function

        ''' <summary>Decrypts a Base64 text produced by this library's cipher (passwords sent by clients).</summary>
        Public Shared Function Decrypt(ByVal encrypted As String) As String
            If String.IsNullOrEmpty(encrypted) Then Return ""
            Using source As New MemoryStream(Convert.FromBase64String(encrypted))
                Using plain = Decrypt(source, False)
                    Return Encoding.UTF8.GetString(plain.ToArray)
                End Using
            End Using
        End Function

        ''' <summary>Reads dataPath\fileName, decrypted, into ds.</summary>
        Public Shared Sub ReadEncryptedXML(ByVal ds As DataSet, ByVal fileName As String, ByVal dataPath As String)
            Using fs As New FileStream(Path.Combine(dataPath, fileName), FileMode.Open, FileAccess.Read)
                Using ms = Decrypt(fs, True)
                    ms.Position = 0
                    ds.ReadXml(ms)
                End Using
            End Using
        End Sub

        ''' <summary>Writes ds, encrypted, to dataPath\fileName.</summary>
        Public Shared Sub WriteEncryptedXML(ByVal ds As DataSet, ByVal fileName As String, ByVal dataPath As String)
            Using plain As New MemoryStream
                ds.WriteXml(plain)
                plain.Position = 0
                Directory.CreateDirectory(dataPath)
                Using fs As New FileStream(Path.Combine(dataPath, fileName), FileMode.Create, FileAccess.Write)
                    Encrypt(plain, fs)
                End Using
            End Using
        End Sub
#End Region

#Region " Licence (never valid here) "

        ''' <summary>
        ''' Describes the licence file at path. This stand-in reads no licence: the result is always an
        ''' unlicensed system with no serial, no PLC address and no grace period.
        ''' </summary>
        Public Shared Function GetLicenseInfo(ByVal path As String) As LicenseInfo
            Return New LicenseInfo With {.FilePath = path, .FileExists = File.Exists(path)}
        End Function

        ''' <summary>
        ''' The identity of this computer: localSNId receives the machine name and first network
        ''' address, the result is a digest of it.
        ''' </summary>
        Private Shared ReadOnly RunSalt As String = Guid.NewGuid.ToString("N")

        Public Shared Function GenerateLocalSerial(ByRef localSNId As String) As String
            Dim mac As String = ""
            Try
                mac = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().
                    Where(Function(n) n.NetworkInterfaceType <> Net.NetworkInformation.NetworkInterfaceType.Loopback).
                    Select(Function(n) n.GetPhysicalAddress.ToString).FirstOrDefault(Function(a) Not String.IsNullOrEmpty(a))
            Catch
            End Try
            localSNId = Environment.MachineName & "-" & If(mac, "")
            Using sha = SHA256.Create()
                ' The licensing service that issues keys for serials is not here: the digest is
                ' salted per run, so no licence or customization key can ever match it.
                Dim digest = sha.ComputeHash(Encoding.UTF8.GetBytes(localSNId & RunSalt))
                Return String.Join("-", Enumerable.Range(0, 4).Select(Function(i) BitConverter.ToString(digest, i * 2, 2).Replace("-", "")))
            End Using
        End Function

        Public Shared Function GetBackupLicensePath(ByVal path As String) As String
            Dim folder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Dataserv")
            Return IO.Path.Combine(folder, IO.Path.GetFileName(path))
        End Function

        ''' <summary>Copies the licence file to its backup place.</summary>
        Public Shared Sub BackupLicenseFile(ByVal path As String)
            If Not File.Exists(path) Then Return
            Dim target = GetBackupLicensePath(path)
            Directory.CreateDirectory(IO.Path.GetDirectoryName(target))
            File.Copy(path, target, True)
        End Sub

        ''' <summary>Copies the backup licence file back to path.</summary>
        Public Shared Sub RestoreLicenseFile(ByVal path As String)
            Dim source = GetBackupLicensePath(path)
            If File.Exists(source) Then File.Copy(source, path, True)
        End Sub

        ''' <summary>This stand-in keeps no grace period, so there is nothing to reset.</summary>
        Public Shared Sub ResetGracePeriod(ByVal path As String)
        End Sub

        ''' <summary>The MAC address the system's ARP table holds for the address, or "-1" when it holds none.</summary>
        Public Shared Function FastGetPLCMACAddress(ByVal ipAddress As String) As String
            Try
                If File.Exists("/proc/net/arp") Then
                    For Each line In File.ReadAllLines("/proc/net/arp").Skip(1)
                        Dim parts = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                        If parts.Length >= 4 AndAlso parts(0) = ipAddress AndAlso parts(3) <> "00:00:00:00:00:00" Then Return parts(3).Replace(":", "-").ToUpperInvariant
                    Next
                End If
            Catch
            End Try
            Return "-1"
        End Function
#End Region

    End Class

    ''' <summary>What GetLicenseInfo reports about a licence file.</summary>
    Public Class LicenseInfo
        Public Property FilePath As String
        Public Property FileExists As Boolean
        Public Property Type As SecurityManager.LicenseTypes = SecurityManager.LicenseTypes.Unlicensed
        Public Property SerialID As String
        Public Property PLC_MAC As String = ""
        Public ReadOnly Property InGrace As Boolean
            Get
                Return False
            End Get
        End Property
        Public Property GraceInfo As New GraceInfo
    End Class

    ''' <summary>Grace period bookkeeping; there is none in this stand-in.</summary>
    Public Class GraceInfo
        ''' <summary>The end of the backup grace period: none has been granted, so it lies in the past.</summary>
        Public Function GetBackupGraceEnd() As Date
            Return Date.MinValue
        End Function
    End Class

End Namespace
