' Stand-in for the maker's DataservCustomizations library (not available): the site's optional features, read from Customizations.xml.
Imports System.IO

Namespace Global.DataservCustomizations

    ''' <summary>One CUSTOMIZATION of Customizations.xml: Name, Enabled, CustomData (often '|'-separated) and License.</summary>
    <Serializable>
    Public Class CustomizationItem
        Public Property Name As String = ""
        Public Property Enabled As Boolean
        Public Property CustomData As String = ""
        Public Property License As String = ""
    End Class

    ''' <summary>
    ''' The customizations of this system. FilePath names Customizations.xml; the file is read when
    ''' set and read again whenever it changes on disk. A missing file is created empty.
    ''' </summary>
    Public NotInheritable Class CustomizationHandler

        Private Const Schema As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" &
            "<xs:element name=""CUSTOMIZATIONS""><xs:complexType><xs:sequence><xs:element minOccurs=""0"" maxOccurs=""unbounded"" name=""CUSTOMIZATION""><xs:complexType><xs:sequence>" &
            "<xs:element name=""Name"" type=""xs:string"" />" &
            "<xs:element name=""Enabled"" type=""xs:boolean"" default=""false"" />" &
            "<xs:element minOccurs=""0"" name=""CustomData"" type=""xs:string"" default="""" />" &
            "<xs:element minOccurs=""0"" name=""License"" type=""xs:string"" default="""" />" &
            "<xs:element minOccurs=""0"" name=""Description"" type=""xs:string"" default="""" />" &
            "</xs:sequence></xs:complexType></xs:element></xs:sequence></xs:complexType></xs:element></xs:schema>"

        Private Shared ReadOnly _instance As New CustomizationHandler
        Private ReadOnly _lock As New Object
        Private _filePath As String
        Private _loadedStamp As Date = Date.MinValue
        Private _items As New Dictionary(Of String, CustomizationItem)(StringComparer.OrdinalIgnoreCase)

        Private Sub New()
        End Sub

        Public Shared Function GetInstance() As CustomizationHandler
            Return _instance
        End Function

        Public Property FilePath As String
            Get
                Return _filePath
            End Get
            Set(value As String)
                SyncLock _lock
                    _filePath = value
                    _loadedStamp = Date.MinValue
                    Load()
                End SyncLock
            End Set
        End Property

        Public Function IsEnabled(ByVal name As String) As Boolean
            Dim item = GetCustomization(name)
            Return item IsNot Nothing AndAlso item.Enabled
        End Function

        ''' <summary>The named customization, or Nothing when the file has none of that name.</summary>
        Public Function GetCustomization(ByVal name As String) As CustomizationItem
            If name Is Nothing Then Return Nothing
            SyncLock _lock
                Load()
                Dim item As CustomizationItem = Nothing
                _items.TryGetValue(name, item)
                Return item
            End SyncLock
        End Function


        Private Sub Load()
            If String.IsNullOrEmpty(_filePath) Then Return
            Dim ds As New DataSet
            ds.ReadXmlSchema(New StringReader(Schema))
            Try
                If Not File.Exists(_filePath) Then
                    Dim dir = Path.GetDirectoryName(_filePath)
                    If Not String.IsNullOrEmpty(dir) Then Directory.CreateDirectory(dir)
                    ds.WriteXml(_filePath)
                End If
                Dim stamp = File.GetLastWriteTimeUtc(_filePath)
                If stamp = _loadedStamp Then Return
                ds.ReadXml(_filePath)
                Dim items As New Dictionary(Of String, CustomizationItem)(StringComparer.OrdinalIgnoreCase)
                For Each r As DataRow In ds.Tables("CUSTOMIZATION").Rows
                    If r.IsNull("Name") Then Continue For
                    items(CStr(r("Name")).Trim) = New CustomizationItem With {
                        .Name = CStr(r("Name")).Trim,
                        .Enabled = Not r.IsNull("Enabled") AndAlso CBool(r("Enabled")),
                        .CustomData = If(r.IsNull("CustomData"), "", CStr(r("CustomData"))),
                        .License = If(r.IsNull("License"), "", CStr(r("License")))}
                Next
                _items = items
                _loadedStamp = stamp
            Catch ex As Exception
                ' An unreadable file leaves the customizations last read in place.
            End Try
        End Sub
    End Class

    ''' <summary>A command a client can run through PerformCustomization (the class name is the COMMAND).</summary>
    Public Interface ICustomizationCommand
        Function PerformCommand(ByVal originalRequest As String, ByVal host As String, ByVal port As Integer) As CustomizationCommandResponse
    End Interface

    Public Class CustomizationCommandResponse
        Public Enum ResponseStatuses
            Success = 0
            Fail = 1
        End Enum

        Public Property ResponseStatus As ResponseStatuses
        Public Property ResponseMessage As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal status As ResponseStatuses, ByVal message As String)
            ResponseStatus = status
            ResponseMessage = message
        End Sub
    End Class

End Namespace
