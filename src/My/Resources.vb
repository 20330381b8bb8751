Imports System.IO
Imports System.Reflection

Namespace My.Resources

    ''' <summary>
    ''' The program's resources, read from files embedded in the assembly under the manifest names
    ''' AlveZa.Resources.&lt;file&gt;. Callers name them My.Resources.X or My.Resources.Resources.X.
    ''' </summary>
    Friend Module Resources

        Private Const Prefix As String = "AlveZa.Resources."

        ''' <summary>The DataServ_Response schema (one Response row) that wraps objects sent to clients.</summary>
        Friend ReadOnly Property Schema_DataservResponse_v3_2 As String
            Get
                Return ReadText("Schema_DataservResponse_v3_2.xsd")
            End Get
        End Property

        ''' <summary>The IDLookups.xml schema (ROOT/LOOKUPLIST with UNKNOWNSTATE, SOURCE and ITEM).</summary>
        Friend ReadOnly Property Schema_IDLookup_v4 As String
            Get
                Return ReadText("Schema_IDLookup_v4.xsd")
            End Get
        End Property

        ''' <summary>
        ''' The local update server program, when the build embeds one (AlveZa.Resources.LocalUpdateServer.exe);
        ''' Nothing otherwise.
        ''' </summary>
        Friend ReadOnly Property LocalUpdateServer As Byte()
            Get
                Return ReadBytes("LocalUpdateServer.exe")
            End Get
        End Property

        ''' <summary>The picture shown while a recipe loads: a blank (transparent) 64x64 placeholder.</summary>
        Friend ReadOnly Property recipe_loading As Global.System.Drawing.Bitmap
            Get
                Return New Global.System.Drawing.Bitmap(64, 64)
            End Get
        End Property

        Private Function ReadText(fileName As String) As String
            Using stream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(Prefix & fileName)
                If stream Is Nothing Then Throw New Global.System.Resources.MissingManifestResourceException(Prefix & fileName)
                Using reader As New StreamReader(stream)
                    Return reader.ReadToEnd()
                End Using
            End Using
        End Function

        Private Function ReadBytes(fileName As String) As Byte()
            Using stream As Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(Prefix & fileName)
                If stream Is Nothing Then Return Nothing
                Using ms As New MemoryStream()
                    stream.CopyTo(ms)
                    Return ms.ToArray()
                End Using
            End Using
        End Function

    End Module

End Namespace
