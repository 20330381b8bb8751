' Stand-in for the PM_Builder personality-module library (not available): it reads the .pmx/.opm files, but the entry layout is the library's own and not available here, so converting them fails and the caller's failure path runs.
Namespace Global.PM_Builder

    ''' <summary>
    ''' One entry of a personality-module file.
    ''' </summary>
    Public Class PmxEntry
    End Class

    Public NotInheritable Class PmxConverter

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The raw contents of a .pmx or .opm file.
        ''' </summary>
        Public Shared Function ReadData(path As String) As Byte()
            Return IO.File.ReadAllBytes(path)
        End Function

        Public Shared Function GetEntries(data As Byte()) As List(Of PmxEntry)
            Throw New NotSupportedException($"The personality-module entry format is not available; {data.Length} bytes could not be converted.")
        End Function

        Public Shared Function WritePaddedBinary(entries As List(Of PmxEntry)) As Byte()
            Throw New NotSupportedException($"The personality-module binary layout is not available; {entries.Count} entries could not be written.")
        End Function
    End Class

End Namespace
