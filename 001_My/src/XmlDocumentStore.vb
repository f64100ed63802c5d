' Base class for XML-backed sinks. A subclass constructor must call LoadDocument or
' CreateDocument, which name the root through GetRootName, before SaveTo, ToText or any use of
' _rootElement.
Imports System.Globalization
Imports System.IO

Public MustInherit Class XmlDocumentStore
    Inherits OutputSink

    Protected _document As System.Xml.Linq.XDocument
    Protected _rootElement As System.Xml.Linq.XElement

    Public Sub New(ByVal path As String)
        MyBase.New(path)
    End Sub

    Protected MustOverride Function GetRootName() As String

    Public Overrides Sub SaveTo()
        _document.Save(cmn_path)
    End Sub

    Protected Sub LoadDocument()
        _document = System.Xml.Linq.XDocument.Load(cmn_path)
        ' If the loaded root has a different name, _rootElement is Nothing.
        _rootElement = _document.Element(GetRootName())
    End Sub

    Protected Sub CreateDocument()
        _document = New System.Xml.Linq.XDocument(New System.Xml.Linq.XDeclaration("1.0", "utf-8", "yes"))
        _rootElement = New System.Xml.Linq.XElement(System.Xml.Linq.XName.Get(GetRootName))
        _document.Add(_rootElement)
    End Sub

    Public Overrides Function ToText() As String
        Dim built As New Text.StringBuilder
        Using writer As IO.TextWriter = New IO.StringWriter(built)
            ' StringWriter is UTF-16, so the declaration in this text reports utf-16.
            _document.Save(writer)
        End Using
        Return built.ToString
    End Function

    Protected Function GetTimestamp() As String
        ' The fixed en-US culture keeps the month/day/year and AM/PM form whatever the culture of
        ' the machine.
        Return Now.ToString(CultureInfo.GetCultureInfo("en-US"))
    End Function
End Class
