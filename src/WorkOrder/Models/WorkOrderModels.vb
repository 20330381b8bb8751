Imports System.Xml.Serialization

Namespace BeltadorData.WorkOrder.Models

    ''' <summary>
    ''' Root of a work order file. The shape must stay in step with Schemas/WorkOrderDefinition.xsd.
    ''' </summary>
    <XmlRoot("WorkOrder")>
    Public Class WorkOrderDefinition

        <XmlAttribute("id")>
        Public Property Id As String

        <XmlAttribute("title")>
        Public Property Title As String

        <XmlAttribute("triggerTag")>
        Public Property TriggerTag As String

        <XmlAttribute("triggerValue")>
        Public Property TriggerValue As String

        <XmlElement("Page")>
        Public Property Pages As New List(Of WorkOrderPage)

    End Class

    Public Class WorkOrderPage

        <XmlAttribute("number")>
        Public Property Number As Integer

        <XmlAttribute("title")>
        Public Property Title As String

        ' One XML element name per kind, in page order.
        <XmlElement("Text", GetType(TextElement))>
        <XmlElement("Image", GetType(ImageElement))>
        <XmlElement("Input", GetType(InputElement))>
        <XmlElement("Checkbox", GetType(CheckboxElement))>
        <XmlElement("Select", GetType(SelectElement))>
        <XmlElement("Button", GetType(ButtonElement))>
        Public Property Elements As New List(Of WorkOrderElementBase)

    End Class

    <XmlInclude(GetType(TextElement))>
    <XmlInclude(GetType(ImageElement))>
    <XmlInclude(GetType(InputElement))>
    <XmlInclude(GetType(CheckboxElement))>
    <XmlInclude(GetType(SelectElement))>
    <XmlInclude(GetType(ButtonElement))>
    Public MustInherit Class WorkOrderElementBase
    End Class

    ''' <summary>
    ''' Content is the element's text, not an attribute, so line breaks survive the round trip.
    ''' </summary>
    Public Class TextElement
        Inherits WorkOrderElementBase

        <XmlAttribute("id")>
        Public Property Id As String

        <XmlText()>
        Public Property Content As String

    End Class

    ' Images have no id; Src holds a data: URL, an http(s) URL or a file name.
    Public Class ImageElement
        Inherits WorkOrderElementBase

        <XmlAttribute("src")>
        Public Property Src As String

    End Class

    ' Required and the other flags are kept as text ("true", or absent) as the designer writes them.
    Public Class InputElement
        Inherits WorkOrderElementBase

        <XmlAttribute("id")>
        Public Property Id As String

        <XmlAttribute("label")>
        Public Property Label As String

        <XmlAttribute("inputType")>
        Public Property InputType As String

        <XmlAttribute("min")>
        Public Property Min As String

        <XmlAttribute("max")>
        Public Property Max As String

        <XmlAttribute("required")>
        Public Property Required As String

    End Class

    Public Class CheckboxElement
        Inherits WorkOrderElementBase

        <XmlAttribute("id")>
        Public Property Id As String

        <XmlAttribute("label")>
        Public Property Label As String

        <XmlAttribute("requireAckToProceed")>
        Public Property RequireAckToProceed As String

    End Class

    ''' <summary>
    ''' A non-blank LookupList names a list in IdLookups.xml; otherwise the inline Options are used.
    ''' </summary>
    Public Class SelectElement
        Inherits WorkOrderElementBase

        <XmlAttribute("id")>
        Public Property Id As String

        <XmlAttribute("label")>
        Public Property Label As String

        <XmlAttribute("required")>
        Public Property Required As String

        <XmlAttribute("lookupList")>
        Public Property LookupList As String

        <XmlElement("Option")>
        Public Property Options As New List(Of SelectOption)

    End Class

    Public Class SelectOption

        <XmlAttribute("value")>
        Public Property Value As String

    End Class

    Public Class ButtonElement
        Inherits WorkOrderElementBase

        <XmlAttribute("id")>
        Public Property Id As String

        <XmlAttribute("label")>
        Public Property Label As String

        <XmlAttribute("action")>
        Public Property Action As String

    End Class

End Namespace
