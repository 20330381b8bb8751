' Stand-in for the maker's DataservGraphics library (not available): the file template, print, manual operation and stream sampling editors, as plain windows that show the configuration they are given.
Namespace Global.DataservGraphics

    Public Class AdministrationFileTemplate
        Inherits DataservAdministration.AdministrationDataForm

        Public Sub New()
            MyBase.New("File Templates", "FileTemplate.xml")
        End Sub

        Public WriteOnly Property FileTemplates As DataSet
            Set(value As DataSet)
                ShowData(value)
            End Set
        End Property
    End Class

    Public Class AdministrationPrintLayout
        Inherits DataservAdministration.AdministrationDataForm

        Public Sub New()
            MyBase.New("Print Layouts", "PrintLayout.xml")
        End Sub

        Public WriteOnly Property LayoutDataset As DataSet
            Set(value As DataSet)
                ShowData(value)
            End Set
        End Property
    End Class

    Public Class AdministrationPrintMapping
        Inherits DataservAdministration.AdministrationDataForm

        Public Sub New()
            MyBase.New("Print Mappings", "PrintMapping.xml")
        End Sub

        Public WriteOnly Property PrintMappingDataset As DataSet
            Set(value As DataSet)
                ShowData(value)
            End Set
        End Property
    End Class

    Public Class AdministrationPrintLink
        Inherits DataservAdministration.AdministrationDataForm

        Public Sub New()
            MyBase.New("Print Links", "PrintLink.xml")
        End Sub

        Public WriteOnly Property PrintLinkDataset As DataSet
            Set(value As DataSet)
                ShowData(value)
            End Set
        End Property
    End Class

    Public Class AdministrationManualOperation
        Inherits DataservAdministration.AdministrationDataForm

        Public Sub New()
            MyBase.New("Manual Operations", "ManualOperation.xml")
        End Sub

        Public WriteOnly Property ManualOperationDataset As DataSet
            Set(value As DataSet)
                ShowData(value)
            End Set
        End Property
    End Class

    Public Class AdministrationStreamSample
        Inherits DataservAdministration.AdministrationDataForm

        Public Sub New()
            MyBase.New("Stream Samplings", "StreamSampling.xml")
        End Sub

        Public WriteOnly Property StreamSampleDataset As DataSet
            Set(value As DataSet)
                ShowData(value)
            End Set
        End Property
    End Class

End Namespace
