Namespace [Global]

    ''' <summary>
    ''' The schemas of the configuration files that are read through Files.ReadDataSet /
    ''' Files.ReadLocalDataSet. Each field is named after its Files key, and the /Schema request
    ''' serves a field by that name (SCHEMA=MODBUS).
    ''' </summary>
    Public NotInheritable Class Constants

        ''' <summary>
        ''' The empty private constructor stops any outside code from creating a Constants instance,
        ''' so the schemas are reached only through the type name. Files.GetSchema and
        ''' Files.CreateAll look schemas up through the _schemas dictionary in Files, keyed by file
        ''' name. A schema added here is therefore used by them only once Files also maps its file
        ''' name to it in that dictionary. Each schema must still load through
        ''' DataSet.ReadXmlSchema, because both ReadDataSet and CreateAll shape their DataSet with
        ''' it.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>Modbus.xml: devices, each with one Registers block of Register rows.</summary>
        Public Const MODBUS As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" &
            "<xs:element name=""MODBUS""><xs:complexType><xs:sequence>" &
            "<xs:element minOccurs=""0"" maxOccurs=""unbounded"" name=""Device""><xs:complexType><xs:sequence>" &
            "<xs:element name=""Name"" type=""xs:string"" />" &
            "<xs:element name=""Prefix"" type=""xs:string"" default="""" />" &
            "<xs:element name=""Port"" type=""xs:string"" />" &
            "<xs:element name=""PortType"" type=""xs:int"" default=""0"" />" &
            "<xs:element name=""SlaveId"" type=""xs:int"" default=""1"" />" &
            "<xs:element name=""BaudRate"" type=""xs:int"" default=""9600"" />" &
            "<xs:element name=""Parity"" type=""xs:int"" default=""0"" />" &
            "<xs:element name=""StopBits"" type=""xs:int"" default=""1"" />" &
            "<xs:element name=""DataBits"" type=""xs:int"" default=""8"" />" &
            "<xs:element name=""Registers""><xs:complexType><xs:sequence>" &
            "<xs:element minOccurs=""0"" maxOccurs=""unbounded"" name=""Register""><xs:complexType><xs:sequence>" &
            "<xs:element name=""Name"" type=""xs:string"" />" &
            "<xs:element name=""Address"" type=""xs:int"" />" &
            "<xs:element name=""Length"" type=""xs:int"" default=""1"" />" &
            "<xs:element name=""Type"" type=""xs:string"" default=""System.Int16"" />" &
            "<xs:element name=""ReadInterval"" type=""xs:int"" default=""1000"" />" &
            "</xs:sequence></xs:complexType></xs:element>" &
            "</xs:sequence></xs:complexType></xs:element>" &
            "</xs:sequence></xs:complexType></xs:element>" &
            "</xs:sequence></xs:complexType></xs:element></xs:schema>"

        ''' <summary>GenericSerialDevices.xml: generic and ASCII serial devices.</summary>
        Public Const GENERICSERIALDEVICES As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" &
            "<xs:element name=""GENERICSERIALDEVICES""><xs:complexType><xs:sequence>" &
            "<xs:element minOccurs=""0"" maxOccurs=""unbounded"" name=""GenericSerialDevice""><xs:complexType><xs:sequence>" &
            "<xs:element name=""DeviceName"" type=""xs:string"" />" &
            "<xs:element name=""PortName"" type=""xs:string"" />" &
            "<xs:element name=""BaudRate"" type=""xs:int"" default=""9600"" />" &
            "<xs:element name=""Parity"" type=""xs:int"" default=""0"" />" &
            "<xs:element name=""DataBits"" type=""xs:int"" default=""8"" />" &
            "<xs:element name=""StopBits"" type=""xs:int"" default=""1"" />" &
            "<xs:element minOccurs=""0"" name=""WipeTag"" type=""xs:string"" />" &
            "<xs:element minOccurs=""0"" name=""WipeValue"" type=""xs:string"" />" &
            "</xs:sequence></xs:complexType></xs:element>" &
            "<xs:element minOccurs=""0"" maxOccurs=""unbounded"" name=""ASCIISerialDevice""><xs:complexType><xs:sequence>" &
            "<xs:element name=""DeviceName"" type=""xs:string"" />" &
            "<xs:element name=""PortName"" type=""xs:string"" />" &
            "<xs:element name=""BaudRate"" type=""xs:int"" default=""9600"" />" &
            "<xs:element name=""Parity"" type=""xs:int"" default=""0"" />" &
            "<xs:element name=""DataBits"" type=""xs:int"" default=""8"" />" &
            "<xs:element name=""StopBits"" type=""xs:int"" default=""1"" />" &
            "<xs:element minOccurs=""0"" name=""WipeTag"" type=""xs:string"" />" &
            "<xs:element minOccurs=""0"" name=""WipeValue"" type=""xs:string"" />" &
            "<xs:element minOccurs=""0"" maxOccurs=""unbounded"" name=""RegexValidator""><xs:complexType><xs:sequence>" &
            "<xs:element name=""TagName"" type=""xs:string"" /><xs:element name=""Regex"" type=""xs:string"" />" &
            "</xs:sequence></xs:complexType></xs:element>" &
            "<xs:element minOccurs=""0"" maxOccurs=""unbounded"" name=""AcceptedValues""><xs:complexType><xs:sequence>" &
            "<xs:element name=""Value"" type=""xs:string"" />" &
            "</xs:sequence></xs:complexType></xs:element>" &
            "</xs:sequence></xs:complexType></xs:element>" &
            "</xs:sequence></xs:complexType></xs:element></xs:schema>"

        ''' <summary>FileUploadConfig.xml: the file upload monitors.</summary>
        Public Const FILEUPLOADCONFIGURATION As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" &
            "<xs:element name=""FILEUPLOADCONFIGURATIONS""><xs:complexType><xs:sequence>" &
            "<xs:element minOccurs=""0"" maxOccurs=""unbounded"" name=""FileUploadConfig""><xs:complexType><xs:sequence>" &
            "<xs:element name=""Name"" type=""xs:string"" />" &
            "<xs:element name=""TriggerTag"" type=""xs:string"" />" &
            "<xs:element name=""TriggerValue"" type=""xs:string"" />" &
            "<xs:element name=""TriggerKeyStatement"" type=""xs:string"" />" &
            "<xs:element name=""RootPath"" type=""xs:string"" />" &
            "<xs:element name=""DefaultBrowsePath"" type=""xs:string"" default="""" />" &
            "<xs:element name=""AcknowledgeTag"" type=""xs:string"" default="""" />" &
            "<xs:element name=""IncludeInBackup"" type=""xs:boolean"" default=""false"" />" &
            "</xs:sequence></xs:complexType></xs:element>" &
            "</xs:sequence></xs:complexType></xs:element></xs:schema>"

        ''' <summary>PeriodicSystemBackups.xml: the periodic configuration backups.</summary>
        Public Const PERIODICSYSTEMBACKUPS As String = "<?xml version=""1.0"" encoding=""utf-8""?><xs:schema attributeFormDefault=""unqualified"" elementFormDefault=""qualified"" xmlns:xs=""http://www.w3.org/2001/XMLSchema"">" &
            "<xs:element name=""PERIODICSYSTEMBACKUPS""><xs:complexType><xs:sequence>" &
            "<xs:element minOccurs=""0"" maxOccurs=""unbounded"" name=""Backup""><xs:complexType><xs:sequence>" &
            "<xs:element name=""BACKUP_GUID"" type=""xs:string"" />" &
            "<xs:element name=""BACKUP_NAME"" type=""xs:string"" />" &
            "<xs:element name=""BACKUP_STORAGE_PATH"" type=""xs:string"" default="""" />" &
            "<xs:element name=""PERIOD_DAYS"" type=""xs:int"" default=""7"" />" &
            "<xs:element name=""NUMBER_TO_KEEP"" type=""xs:int"" default=""4"" />" &
            "</xs:sequence></xs:complexType></xs:element>" &
            "</xs:sequence></xs:complexType></xs:element></xs:schema>"

    End Class

End Namespace
