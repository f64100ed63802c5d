' Builds a one-line summary from an ItemStore. It re-parses the store's XML text and joins the
' xname_node attribute of each dongle element with commas, so nodes 5 and 7 give "Last dongle
' initialization took place at: 5, 7".
Imports LicenseAdapter.Installer
Imports System.Xml.Linq

Public NotInheritable Class SummaryReader
    Inherits Deserializer

    Public Sub New(ByVal store As ItemStore)
        MyBase.New(store)
    End Sub

    Public Overrides Function GetSummary() As String
        Try
            Dim parseDoc As XDocument = XDocument.Parse(_store.ToText)
            Dim donglesE As XElement = parseDoc.Element(XName.Get(xname_donglesE))
            Dim dongle As XElement

            Dim listAsStr As String = String.Empty
            ' A root not named xname_donglesE leaves donglesE Nothing, and the loop's failure
            ' lands in the Catch.
            For Each dongle In From e As XElement In donglesE.Elements Where e.Name = XName.Get(xname_recordDongle)
                If String.IsNullOrEmpty(listAsStr) Then
                    ' A dongle element without this attribute throws, and the Catch then returns
                    ' String.Empty for the whole summary.
                    listAsStr = dongle.Attribute(XName.Get(xname_node)).Value
                Else
                    listAsStr = String.Format("{0}, {1}", listAsStr, dongle.Attribute(XName.Get(xname_node)).Value)
                End If
            Next
            Return String.Format("Last dongle initialization took place at: {0}", listAsStr)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
End Class
