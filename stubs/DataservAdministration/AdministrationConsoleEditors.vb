' Stand-in for the maker's DataservAdministration library (not available): the auto start and customization editors the console's menus open, as plain windows over their configuration files.
Namespace Global.DataservAdministration

    ''' <summary>The auto starts of AutoStart.xml in DataPath.</summary>
    Public Class AdministrationAutoStart
        Inherits AdministrationDataForm

        Public Sub New()
            MyBase.New("Auto Starts", "AutoStart.xml")
        End Sub
    End Class

    ''' <summary>The customizations of Customizations.xml in DataPath.</summary>
    Public Class AdministrationCustomization
        Inherits AdministrationDataForm

        Public Sub New()
            MyBase.New("Customizations", "Customizations.xml")
        End Sub
    End Class

End Namespace
