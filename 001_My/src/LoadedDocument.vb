' Opens an existing XML file rooted at StartupContext; the constructor always loads, so the file
' must exist.
Imports LicenseAdapter.Installer

Public NotInheritable Class LoadedDocument
    Inherits XmlDocumentStore

    Public Sub New(ByVal path As String)
        MyBase.New(path)
        LoadDocument()
    End Sub

    Protected Overrides Function GetRootName() As String
        Return "StartupContext"
    End Function

End Class
