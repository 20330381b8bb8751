' Stand-in for the maker's DataservHybridUI library (not available): the file upload configuration editor, as a plain window that shows FileUploadConfig.xml of its data path.
Namespace Global.DataservHybridUI

    Public Class AdminFileUpload
        Inherits DataservAdministration.AdministrationDataForm

        Public Sub New()
            MyBase.New("File Upload Configuration", "FileUploadConfig.xml")
        End Sub
    End Class

End Namespace
