Imports System.IO

Namespace [Global]

    ''' <summary>
    ''' The names of the engine's configuration files (relative to
    ''' Configuration.ConfigurationDataPath), their schemas, and reading them into DataSets.
    ''' </summary>
    Public Module Files

        Public Const TAG As String = "Tag.xml"
        Public Const TAGGROUP As String = "TagGroup.xml"
        Public Const MODBUS As String = "Modbus.xml"
        Public Const GENERICSERIALDEVICES As String = "GenericSerialDevices.xml"
        Public Const FILEUPLOADCONFIGURATION As String = "FileUploadConfig.xml"
        Public Const PERIODICSYSTEMBACKUPS As String = "PeriodicSystemBackups.xml"
        Public Const LEAKPROMPT As String = "LeakPrompt.xml"
        Public Const MODELCROSSREF As String = "ModelCrossRef.xml"
        Public Const TABLEANNOTATIONS As String = "TableAnnotations.xml"

        ' The files that have a schema in Constants, by file name.
        Private ReadOnly _schemas As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {MODBUS, Constants.MODBUS},
            {GENERICSERIALDEVICES, Constants.GENERICSERIALDEVICES},
            {FILEUPLOADCONFIGURATION, Constants.FILEUPLOADCONFIGURATION},
            {PERIODICSYSTEMBACKUPS, Constants.PERIODICSYSTEMBACKUPS}
        }

        ''' <summary>The XSD of a configuration file named by one of the constants above.</summary>
        Public Function GetSchema(fileName As String) As String
            Dim schema As String = Nothing
            If Not _schemas.TryGetValue(Path.GetFileName(fileName), schema) Then
                Throw New ArgumentException($"No schema is known for '{fileName}'.", NameOf(fileName))
            End If
            Return schema
        End Function

        ''' <summary>
        ''' Reads folder\fileName into a DataSet shaped by the schema. A missing file gives the empty
        ''' DataSet and is written so that the next reader (and the user) finds it.
        ''' </summary>
        Public Function ReadDataSet(fileName As String, schema As String, folder As String) As DataSet
            Dim ds As New DataSet()
            ds.ReadXmlSchema(New StringReader(schema))
            If String.IsNullOrEmpty(folder) Then folder = Configuration.ConfigurationDataPath
            Dim fullName As String = Path.Combine(folder, fileName)
            If File.Exists(fullName) Then
                ds.ReadXml(fullName)
            Else
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fullName)))
                ds.WriteXml(fullName)
            End If
            Return ds
        End Function

        ''' <summary>ReadDataSet on the configuration data path.</summary>
        Public Function ReadLocalDataSet(fileName As String, schema As String) As DataSet
            Return ReadDataSet(fileName, schema, Configuration.ConfigurationDataPath)
        End Function

        ''' <summary>
        ''' Creates the configuration folder and every schema-backed file that is missing (empty).
        ''' Returns False if any of them could not be created; existing files are left alone.
        ''' </summary>
        Public Function CreateAll() As Boolean
            Dim allCreated As Boolean = True
            Try
                Directory.CreateDirectory(Configuration.ConfigurationDataPath)
            Catch ex As Exception
                Return False
            End Try
            For Each entry In _schemas
                Try
                    Dim fullName As String = Path.Combine(Configuration.ConfigurationDataPath, entry.Key)
                    If Not File.Exists(fullName) Then
                        Using ds As New DataSet()
                            ds.ReadXmlSchema(New StringReader(entry.Value))
                            ds.WriteXml(fullName)
                        End Using
                    End If
                Catch ex As Exception
                    allCreated = False
                End Try
            Next
            Return allCreated
        End Function

    End Module

End Namespace
