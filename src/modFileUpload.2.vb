Imports AlveZa.Global.Models

Partial Module modFileUpload

    ''' <summary>The loaded file upload configurations (a snapshot, safe to enumerate while they reload).</summary>
    Public ReadOnly Property AllFileUploadConfigs As List(Of FileUploadConfiguration)
        Get
            SyncLock _configLock
                Return _AllFileUploadConfigs.ToList()
            End SyncLock
        End Get
    End Property

End Module
