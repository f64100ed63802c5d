' Contract for documents that can be saved to a path and rendered as text.
Imports LicenseAdapter.Installer

Public Interface IDocumentStore
    Sub SaveTo(ByVal path As String)
    Function ToText() As String
End Interface
