''' <summary>
''' Reads a summary back out of a store's document.
''' </summary>
Public MustInherit Class Deserializer

    Protected _store As XmlDocumentStore

    Public Sub New(ByVal store As XmlDocumentStore)
        _store = store
    End Sub

    Public MustOverride Function GetSummary() As String
End Class
