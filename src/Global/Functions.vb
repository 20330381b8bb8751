Imports System.IO
Imports System.IO.Compression
Imports System.Net.NetworkInformation
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.Text.RegularExpressions

Namespace [Global]

    ''' <summary>
    ''' The engine's shared helpers: binary serialization for the wire and for state files,
    ''' compression, configuration writes with backups, zip and file helpers, and network details.
    ''' </summary>
    Public Module Functions

        ''' <summary>The folder, under the configuration data path, that receives backups.</summary>
        Private Const BackupFolderName As String = "Backup"

#Region "Serialization"

        ''' <summary>A deep copy of a serializable object (Nothing stays Nothing).</summary>
        Public Function Clone(source As Object) As Object
            If source Is Nothing Then Return Nothing
            Using ms As MemoryStream = SerializeToMemoryStream(source)
                Return New BinaryFormatter().Deserialize(ms)
            End Using
        End Function

        ''' <summary>The object in binary form, the stream rewound to its start.</summary>
        Public Function SerializeToMemoryStream(source As Object) As MemoryStream
            Dim ms As New MemoryStream()
            Dim formatter As New BinaryFormatter()
            formatter.Serialize(ms, source)
            ms.Position = 0
            Return ms
        End Function

        Public Function SerializeToBase64(source As Object) As String
            Using ms As MemoryStream = SerializeToMemoryStream(source)
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        End Function

        ''' <summary>The object the base64 holds; with onlyType, the data may name no other type.</summary>
        Public Function DeserializeFromBase64(base64 As String, Optional onlyType As Type = Nothing) As Object
            Using ms As New MemoryStream(Base64ToBytes(base64))
                Dim formatter As New BinaryFormatter()
                If onlyType IsNot Nothing Then formatter.Binder = New OnlyTypeBinder(onlyType)
                Return formatter.Deserialize(ms)
            End Using
        End Function

        ''' <summary>Refuses, before it is built, every type but the one expected.</summary>
        Private Class OnlyTypeBinder
            Inherits SerializationBinder

            Private ReadOnly _expected As Type

            Public Sub New(expected As Type)
                _expected = expected
            End Sub

            Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
                If typeName <> _expected.FullName Then Throw New SerializationException($"Type '{typeName}' is not expected here.")
                Return _expected
            End Function
        End Class

        ''' <summary>
        ''' Reverses Convert.ToBase64String(SerializeToMemoryStream(x).Compress(...)): the data may be
        ''' GZip (Compress(True)) or raw Deflate (Compress(False)); the GZip header tells them apart.
        ''' </summary>
        Public Function DeserializeCompressedObjectFromBase64(base64 As String) As Object
            Dim bytes As Byte() = Base64ToBytes(base64)
            Using compressed As New MemoryStream(bytes)
                Dim isGZip As Boolean = bytes.Length >= 2 AndAlso bytes(0) = &H1F AndAlso bytes(1) = &H8B
                Using unzip As Stream = If(isGZip,
                                           CType(New GZipStream(compressed, CompressionMode.Decompress), Stream),
                                           New DeflateStream(compressed, CompressionMode.Decompress))
                    Using plain As New MemoryStream()
                        unzip.CopyTo(plain)
                        plain.Position = 0
                        Return New BinaryFormatter().Deserialize(plain)
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>
        ''' The whole stream, compressed: GZip when useGZip is True (newer clients), otherwise raw
        ''' Deflate.
        ''' </summary>
        <Extension()>
        Public Function Compress(source As MemoryStream, useGZip As Boolean) As Byte()
            Using result As New MemoryStream()
                Using zip As Stream = If(useGZip,
                                         CType(New GZipStream(result, CompressionMode.Compress, True), Stream),
                                         New DeflateStream(result, CompressionMode.Compress, True))
                    Dim data As Byte() = source.ToArray()
                    zip.Write(data, 0, data.Length)
                End Using
                Return result.ToArray()
            End Using
        End Function

        Public Sub SerializeToFile(source As Object, fileName As String)
            Dim folder As String = Path.GetDirectoryName(Path.GetFullPath(fileName))
            Directory.CreateDirectory(folder)
            ' Written beside the target first, so a failed write leaves the previous file whole.
            Dim tempName As String = fileName & ".tmp"
            Using fs As New FileStream(tempName, FileMode.Create, FileAccess.Write)
                Dim formatter As New BinaryFormatter()
                formatter.Serialize(fs, source)
            End Using
            If File.Exists(fileName) Then File.Delete(fileName)
            File.Move(tempName, fileName)
        End Sub

        Public Function DeserializeFromFile(fileName As String) As Object
            Using fs As New FileStream(fileName, FileMode.Open, FileAccess.Read)
                Return New BinaryFormatter().Deserialize(fs)
            End Using
        End Function

        Private Function Base64ToBytes(base64 As String) As Byte()
            ' A '+' that went through URL decoding arrives as a space; base64 never holds spaces.
            Return Convert.FromBase64String(base64.Trim().Replace(" ", "+"))
        End Function

#End Region

#Region "Files and backups"

        ''' <summary>
        ''' Saves backupData (the content before the change) into the Backup folder, then writes
        ''' newData to folder\fileName.
        ''' </summary>
        Public Sub WriteDatasetWithBackup(folder As String, fileName As String, newData As DataSet, backupData As DataSet)
            If backupData IsNot Nothing Then
                backupData.WriteXml(BackupFileName(fileName))
            End If
            Directory.CreateDirectory(folder)
            newData.WriteXml(Path.Combine(folder, fileName))
        End Sub

        ''' <summary>
        ''' Writes bytes to folder\fileName, creating the folder; an existing file is first copied to
        ''' the Backup folder.
        ''' </summary>
        Public Sub WriteFileWithBackup(folder As String, fileName As String, bytes As Byte())
            Dim target As String = Path.Combine(folder, fileName)
            ' The file's own folder: the name may hold folders ("WorkOrders\WO-1.xml").
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(target)))
            If File.Exists(target) Then File.Copy(target, BackupFileName(fileName), True)
            File.WriteAllBytes(target, bytes)
        End Sub

        ''' <summary>Deletes folder\fileName; with keepBackup, it is moved to the Backup folder instead.</summary>
        Public Sub RemoveFile(folder As String, fileName As String, keepBackup As Boolean)
            Dim target As String = Path.Combine(folder, fileName)
            If Not File.Exists(target) Then Throw New FileNotFoundException($"File '{target}' does not exist.", target)
            If keepBackup Then
                File.Move(target, BackupFileName(fileName))
            Else
                File.Delete(target)
            End If
        End Sub

        ''' <summary>Backup\name_stamp.ext under the configuration data path (the folder is created).</summary>
        Private Function BackupFileName(fileName As String) As String
            Dim folder As String = Path.Combine(Configuration.ConfigurationDataPath, BackupFolderName)
            Directory.CreateDirectory(folder)
            Dim name As String = Path.GetFileName(fileName)
            Dim stem As String = Path.Combine(folder, Path.GetFileNameWithoutExtension(name) & "_" & SortDate())
            Dim candidate As String = stem & Path.GetExtension(name)
            ' Two backups of one file within the same second get _2, _3...
            Dim n As Integer = 1
            While File.Exists(candidate)
                n += 1
                candidate = stem & "_" & n.ToString() & Path.GetExtension(name)
            End While
            Return candidate
        End Function

        ''' <summary>
        ''' Adds the files of folder (and its subfolders when recursive) to the archive, each under
        ''' entryPrefix plus its path relative to folder. Files that cannot be read are skipped.
        ''' </summary>
        Public Sub AddFilesToZipArchive(archive As ZipArchive, folder As String, entryPrefix As String, recursive As Boolean)
            If Not Directory.Exists(folder) Then Exit Sub
            Dim root As String = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            Dim prefix As String = If(entryPrefix, "").Replace("\"c, "/"c).Trim("/"c)
            Dim searchOption As SearchOption = If(recursive, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)
            For Each fileName As String In Directory.GetFiles(root, "*", searchOption)
                Dim relative As String = fileName.Substring(root.Length).TrimStart(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
                relative = relative.Replace(Path.DirectorySeparatorChar, "/"c)
                Dim entryName As String = If(prefix.Length = 0, relative, prefix & "/" & relative)
                Try
                    ' Opened for shared reading, so files other processes keep open are still taken.
                    Using source As New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                        Dim entry As ZipArchiveEntry = archive.CreateEntry(entryName, CompressionLevel.Optimal)
                        entry.LastWriteTime = File.GetLastWriteTime(fileName)
                        Using target As Stream = entry.Open()
                            source.CopyTo(target)
                        End Using
                    End Using
                Catch ex As IOException
                Catch ex As UnauthorizedAccessException
                End Try
            Next
        End Sub

        ''' <summary>A copy of the file under the temp folder (same extension); returns its path.</summary>
        Public Function CreateTempFile(sourceFile As String) As String
            Dim tempName As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & Path.GetExtension(sourceFile))
            File.Copy(sourceFile, tempName, True)
            Return tempName
        End Function

        ''' <summary>The folder the engine works in: its configuration data path.</summary>
        Public Function GetWorkingDataDirectory() As String
            Return Configuration.ConfigurationDataPath
        End Function

        ''' <summary>The Content-Type for a file name or extension (".xsd", "index.html").</summary>
        Public Function GetMimeType(fileNameOrExtension As String) As String
            Dim extension As String = Path.GetExtension(If(fileNameOrExtension, "")).ToLowerInvariant()
            If extension = "" AndAlso fileNameOrExtension IsNot Nothing AndAlso fileNameOrExtension.StartsWith(".") Then extension = fileNameOrExtension.ToLowerInvariant()
            Select Case extension
                Case ".htm", ".html" : Return "text/html"
                Case ".xml", ".xsd", ".xsl", ".xslt" : Return "text/xml"
                Case ".txt", ".log", ".csv" : Return "text/plain"
                Case ".css" : Return "text/css"
                Case ".js" : Return "application/javascript"
                Case ".json" : Return "application/json"
                Case ".png" : Return "image/png"
                Case ".jpg", ".jpeg" : Return "image/jpeg"
                Case ".gif" : Return "image/gif"
                Case ".bmp" : Return "image/bmp"
                Case ".ico" : Return "image/x-icon"
                Case ".svg" : Return "image/svg+xml"
                Case ".pdf" : Return "application/pdf"
                Case ".zip" : Return "application/zip"
                Case ".wav" : Return "audio/wav"
                Case ".mp4" : Return "video/mp4"
                Case Else : Return "application/octet-stream"
            End Select
        End Function

#End Region

#Region "Text and bytes"

        ''' <summary>The local time as yyyy_MM_dd_HH_mm_ss_tt, for file names.</summary>
        Public Function SortDate() As String
            Return DateTime.Now.ToString("yyyy_MM_dd_HH_mm_ss_tt", Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Puts value in place of the %n placeholder (%1, %2...) of a legacy lookup text.</summary>
        Public Function ReplacePercent(text As String, value As String, parameterNumber As Integer) As String
            If text Is Nothing Then Return Nothing
            ' %1 must not take the first two characters of %10.
            Return Regex.Replace(text, "%" & parameterNumber.ToString() & "(?!\d)", If(value, "").Replace("$", "$$"))
        End Function

        ''' <summary>The bytes as upper-case hex pairs separated by spaces ("0A 1F").</summary>
        Public Function BytesToHexString(bytes As Byte()) As String
            If bytes Is Nothing Then Return ""
            Return String.Join(" ", bytes.Select(Function(b) b.ToString("X2")))
        End Function

        ''' <summary>The bits packed eight to a byte, bit 0 in the low bit of byte 0.</summary>
        Public Function BitArrayToByteArray(bits As BitArray) As Byte()
            Dim bytes((bits.Length + 7) \ 8 - 1) As Byte
            bits.CopyTo(bytes, 0)
            Return bytes
        End Function

        ''' <summary>The index of the first occurrence of pattern in buffer at or after startIndex, or -1.</summary>
        Public Function ByteIndexOf(buffer As Byte(), pattern As Byte(), startIndex As Integer) As Integer
            If buffer Is Nothing OrElse pattern Is Nothing OrElse pattern.Length = 0 Then Return -1
            For i As Integer = Math.Max(0, startIndex) To buffer.Length - pattern.Length
                Dim j As Integer = 0
                While j < pattern.Length AndAlso buffer(i + j) = pattern(j)
                    j += 1
                End While
                If j = pattern.Length Then Return i
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Escapes a request line ("Name?A=1&amp;B=2") for a GET: every character outside the URI
        ''' unreserved and reserved sets is percent-encoded as UTF-8; '?', '&amp;', '=' and '/' stay.
        ''' Unlike Uri.EscapeUriString, there is no length limit.
        ''' </summary>
        Public Function DataservEscapeUriString(text As String) As String
            If String.IsNullOrEmpty(text) Then Return text
            Const kept As String = "-._~:/?#[]@!$&'()*+,;="
            Dim sb As New StringBuilder(text.Length)
            For Each b As Byte In Encoding.UTF8.GetBytes(text)
                Dim c As Char = ChrW(b)
                If b < 128 AndAlso (Char.IsLetterOrDigit(c) OrElse kept.IndexOf(c) >= 0) Then
                    sb.Append(c)
                Else
                    sb.Append("%"c).Append(b.ToString("X2"))
                End If
            Next
            Return sb.ToString()
        End Function

        ''' <summary>Reverses DataservEscapeUriString (percent-decoding as UTF-8).</summary>
        Public Function DataservUnescapeUriString(text As String) As String
            If String.IsNullOrEmpty(text) Then Return text
            Return Uri.UnescapeDataString(text)
        End Function

        ''' <summary>
        ''' The KEY=value pairs of a connection string, keys upper-cased. The usual synonyms are added
        ''' under SERVER (Data Source, Address...) and DATABASE (Initial Catalog) when those are absent.
        ''' </summary>
        Public Function SplitSQLConnectionString(connectionString As String) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If String.IsNullOrEmpty(connectionString) Then Return result
            For Each part As String In connectionString.Split(";"c)
                Dim separator As Integer = part.IndexOf("="c)
                If separator <= 0 Then Continue For
                Dim key As String = part.Substring(0, separator).Trim().ToUpperInvariant()
                result(key) = part.Substring(separator + 1).Trim()
            Next
            For Each synonym In {"DATA SOURCE", "ADDRESS", "ADDR", "NETWORK ADDRESS", "HOST"}
                If Not result.ContainsKey("SERVER") AndAlso result.ContainsKey(synonym) Then result("SERVER") = result(synonym)
            Next
            If Not result.ContainsKey("DATABASE") AndAlso result.ContainsKey("INITIAL CATALOG") Then result("DATABASE") = result("INITIAL CATALOG")
            Return result
        End Function

#End Region

#Region "Lookups"

        ''' <summary>
        ''' Builds the lookup lists of an IDLookups DataSet (ROOT/LOOKUPLIST with UNKNOWNSTATE, SOURCE
        ''' and ITEM rows), keeping only the sources of the given kinds ("" for all): "TABLE" for
        ''' TABLE::t::FIELD::f paths, "ENV" for ENV::/ENVIRONMENT:: paths, "TAG" for tag paths
        ''' (TAGGROUP::g::TAG::t and the rest). A list without such a source is left out.
        ''' </summary>
        Public Function CompileLookupListCollectionFromDataset(lookups As DataSet, ParamArray sourceKinds As String()) As DataservData.LookupListCollection
            Dim result As New DataservData.LookupListCollection
            If lookups Is Nothing OrElse Not lookups.Tables.Contains("LOOKUPLIST") Then Return result
            Dim kinds As New HashSet(Of String)(sourceKinds, StringComparer.OrdinalIgnoreCase)
            ' An empty kind ("") keeps the sources of every kind.
            Dim allKinds As Boolean = kinds.Contains("")
            For Each listRow As DataRow In lookups.Tables("LOOKUPLIST").Rows
                If listRow.RowState = DataRowState.Deleted Then Continue For
                Dim list As New DataservData.LookupList(listRow)
                ' A list with no source (items only) is of no kind and is kept for every kind.
                Dim hasSources As Boolean = list.LookupSources.Count > 0
                list.LookupSources.RemoveAll(Function(source) Not allKinds AndAlso Not kinds.Contains(LookupSourceKind(source.Source)))
                If Not hasSources OrElse list.LookupSources.Count > 0 Then result.Add(list)
            Next
            Return result
        End Function

        Private Function LookupSourceKind(sourcePath As String) As String
            If sourcePath Is Nothing Then Return ""
            Dim head As String = sourcePath.Split({"::"}, StringSplitOptions.None)(0).Trim().ToUpperInvariant()
            Select Case head
                Case "TABLE" : Return "TABLE"
                Case "ENV", "ENVIRONMENT" : Return "ENV"
                Case Else : Return "TAG"
            End Select
        End Function

#End Region

#Region "Network"

        ''' <summary>Host name and, for each network interface that is up, its type, MAC and addresses.</summary>
        Public Function GetNetworkInfo() As String
            Dim sb As New StringBuilder()
            sb.AppendLine("Host: " & Net.Dns.GetHostName())
            For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                If nic.OperationalStatus <> OperationalStatus.Up Then Continue For
                Dim addresses = nic.GetIPProperties().UnicastAddresses.Select(Function(a) a.Address.ToString())
                sb.AppendLine(String.Format("{0} ({1}) MAC {2}: {3}", nic.Name, nic.NetworkInterfaceType, FormatMac(nic.GetPhysicalAddress().GetAddressBytes()), String.Join(", ", addresses)))
            Next
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' The MAC address of a host on the local network, from this machine's own interfaces or the
        ''' ARP cache (after a ping fills it); "" when it cannot be found.
        ''' </summary>
        Public Function GetMAC(ipAddress As String) As String
            If String.IsNullOrWhiteSpace(ipAddress) Then Return ""
            Dim ip As String = ipAddress.Trim()
            For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                For Each address In nic.GetIPProperties().UnicastAddresses
                    If address.Address.ToString() = ip Then Return FormatMac(nic.GetPhysicalAddress().GetAddressBytes())
                Next
            Next
            Try
                Using p As New Ping()
                    p.Send(ip, 500)
                End Using
            Catch ex As Exception
            End Try
            Const arpTable As String = "/proc/net/arp"
            If File.Exists(arpTable) Then
                ' IP address  HW type  Flags  HW address  Mask  Device
                For Each line As String In File.ReadAllLines(arpTable).Skip(1)
                    Dim columns As String() = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                    If columns.Length >= 4 AndAlso columns(0) = ip AndAlso columns(3) <> "00:00:00:00:00:00" Then Return columns(3).ToUpperInvariant().Replace(":", "-")
                Next
                Return ""
            End If
            Try
                Dim psi As New ProcessStartInfo("arp", "-a " & ip) With {.UseShellExecute = False, .RedirectStandardOutput = True, .CreateNoWindow = True}
                Using p As Process = Process.Start(psi)
                    Dim output As String = p.StandardOutput.ReadToEnd()
                    p.WaitForExit(2000)
                    Dim m As Match = Regex.Match(output, "([0-9A-Fa-f]{2}[-:]){5}[0-9A-Fa-f]{2}")
                    If m.Success Then Return m.Value.ToUpperInvariant().Replace(":", "-")
                End Using
            Catch ex As Exception
            End Try
            Return ""
        End Function

        Private Function FormatMac(bytes As Byte()) As String
            Return String.Join("-", bytes.Select(Function(b) b.ToString("X2")))
        End Function

#End Region

    End Module

End Namespace
