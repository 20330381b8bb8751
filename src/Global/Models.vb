Namespace [Global].Models

    ''' <summary>
    ''' Asks an HMI to let its user upload files: they go under RootPath\Key (the browser opens at
    ''' DefaultBrowsePath), and AcknowledgeTag, when set, is written once the upload is done.
    ''' Sent to the HMI serialized (SendDirect, ObjectClass "Global.Models.FileUploadRequest").
    ''' </summary>
    <Serializable()>
    Public Class FileUploadRequest

        Public Property RequestGUID As String = Guid.NewGuid().ToString()
        Public Property Key As String = ""
        Public Property RootPath As String = ""
        Public Property DefaultBrowsePath As String = ""
        Public Property AcknowledgeTag As String = ""

        Public Sub New()
        End Sub

        ''' <summary>key is the evaluated TriggerKeyStatement: a value, or a tag whose value is used.</summary>
        Public Sub New(key As Object, rootPath As String, defaultBrowsePath As String, acknowledgeTag As String)
            If TypeOf key Is AlveZa.Components.Tags.Tag Then key = DirectCast(key, AlveZa.Components.Tags.Tag).Value
            Me.Key = If(key Is Nothing, "", key.ToString())
            Me.RootPath = If(rootPath, "")
            Me.DefaultBrowsePath = If(defaultBrowsePath, "")
            Me.AcknowledgeTag = If(acknowledgeTag, "")
        End Sub

        Public Overrides Function ToString() As String
            Return $"File upload '{Key}' to '{RootPath}'"
        End Function

    End Class

    ''' <summary>
    ''' One monitor of FileUploadConfig.xml: when TriggerTag changes to TriggerValue, a
    ''' FileUploadRequest keyed by TriggerKeyStatement is issued to the HMIs.
    ''' </summary>
    <Serializable()>
    Public Class FileUploadConfiguration

        Public Property Name As String = ""
        Public Property TriggerTag As String = ""
        Public Property TriggerValue As String = ""
        Public Property TriggerKeyStatement As String = ""
        Public Property RootPath As String = ""
        Public Property DefaultBrowsePath As String = ""
        Public Property AcknowledgeTag As String = ""
        Public Property IncludeInBackup As Boolean

        Public Sub New()
        End Sub

        ''' <summary>From a FileUploadConfig row (schema Constants.FILEUPLOADCONFIGURATION).</summary>
        Public Sub New(row As DataRow)
            Name = Text(row, "Name")
            TriggerTag = Text(row, "TriggerTag")
            TriggerValue = Text(row, "TriggerValue")
            TriggerKeyStatement = Text(row, "TriggerKeyStatement")
            RootPath = Text(row, "RootPath")
            DefaultBrowsePath = Text(row, "DefaultBrowsePath")
            AcknowledgeTag = Text(row, "AcknowledgeTag")
            If row.Table.Columns.Contains("IncludeInBackup") AndAlso Not row.IsNull("IncludeInBackup") Then IncludeInBackup = CBool(row("IncludeInBackup"))
        End Sub

        Private Shared Function Text(row As DataRow, column As String) As String
            If Not row.Table.Columns.Contains(column) OrElse row.IsNull(column) Then Return ""
            Return CStr(row(column))
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function

    End Class

End Namespace
