Imports System.IO

Namespace [Global]

    ''' <summary>
    ''' Where the engine keeps its configuration (Environment.xml, Tag.xml, Table.xml...).
    ''' The folder comes from the command-line mapping CONFIGURATIONDATAPATH
    ''' (/CONFIGURATIONDATAPATH:path); without it, it is the Config folder beside the executable.
    ''' The path always ends with a directory separator, because callers join file names to it by
    ''' plain concatenation.
    ''' </summary>
    Public NotInheritable Class Configuration

        Public Const ConfigurationDataPathArgument As String = "CONFIGURATIONDATAPATH"
        Private Const DefaultFolderName As String = "Config"

        Private Shared _configurationDataPath As String
        Private Shared ReadOnly _lock As New Object

        Private Sub New()
        End Sub

        Public Shared Property ConfigurationDataPath As String
            Get
                SyncLock _lock
                    If _configurationDataPath Is Nothing Then
                        Dim requested As String = Nothing
                        Args.Mappings.TryGetValue(ConfigurationDataPathArgument, requested)
                        If String.IsNullOrWhiteSpace(requested) Then
                            requested = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, DefaultFolderName)
                        End If
                        _configurationDataPath = WithTrailingSeparator(requested)
                    End If
                    Return _configurationDataPath
                End SyncLock
            End Get
            Set(value As String)
                SyncLock _lock
                    _configurationDataPath = If(String.IsNullOrWhiteSpace(value), Nothing, WithTrailingSeparator(value))
                End SyncLock
            End Set
        End Property

        Private Shared Function WithTrailingSeparator(folder As String) As String
            Dim full As String = Path.GetFullPath(folder.Trim())
            If Not full.EndsWith(Path.DirectorySeparatorChar.ToString()) AndAlso
               Not full.EndsWith(Path.AltDirectorySeparatorChar.ToString()) Then
                full &= Path.DirectorySeparatorChar
            End If
            Return full
        End Function

    End Class

End Namespace
