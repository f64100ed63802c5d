' Keeps an XML list of dongles rooted at xname_donglesE. The constructor loads the file at path or
' creates a new document, then adds one element for each IDescribable whose ID is not yet present.
' Nothing is saved until SaveTo is called.
Imports LicenseAdapter.Installer
Imports System.Xml.Linq
Imports System.IO

Public NotInheritable Class ItemStore
    Inherits XmlDocumentStore

    Private ReadOnly value As IEnumerable(Of IDescribable)

    Public Sub New(ByVal path As String, ByVal value As IEnumerable(Of IDescribable))
        MyBase.New(path)
        Me.value = value

        If File.Exists(path) Then
            LoadDocument()
        Else
            CreateDocument()
        End If
        AppendDongles()
    End Sub

    Protected Overrides Function GetRootName() As String
        Return xname_donglesE
    End Function

#Region "tools"

    Private Sub AppendDongles()
        For Each d As IDescribable In value
            ' Duplicates are found through the xname_node attribute, which newDongle fills with
            ' the same ID string as xname_recordDonglIDAttr.
            If Not existsDongleWithID(d.GetId().ToString) Then
                _rootElement.Add(newDongle(d))
            End If
        Next
    End Sub

    Private Function existsDongleWithID(ByVal id As String) As Boolean
        Return _rootElement.Elements().Any(Function(e As XElement) As Boolean
                                               Try
                                                   ' An element without that attribute throws here, and
                                                   ' the empty Catch makes it count as non-matching.
                                                   Return (e.Attribute(xname_node).Value = id)
                                               Catch
                                               End Try
                                               Return False
                                           End Function)
    End Function

    Private Function newDongle(ByVal d As IDescribable) As XElement
        Dim dongleE As New XElement(XName.Get(xname_recordDongle))
        dongleE.Add(New XAttribute(XName.Get(xname_recordDonglIDAttr), d.GetId().ToString))
        dongleE.Add(New XAttribute(XName.Get(xname_node), d.GetId().ToString))
        dongleE.Add(New XAttribute(XName.Get(xname_TypeAttrName), d.GetDongleType()))
        dongleE.Add(New XAttribute(XName.Get(xname_recordTimestamp), GetTimestamp))
        Return dongleE
    End Function

#End Region

End Class
