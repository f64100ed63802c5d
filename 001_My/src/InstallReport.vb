' Builds an initialisation log in XML. The constructor loads the file at path, or creates one
' rooted at InitialisationLogFile, then appends the IDs, log lines and exceptions carried by a
' Results value. Each group lives under its own child of the root, which getChild creates on first
' use. A dongle record is skipped when a record with the same ID already exists, but log and
' exception records are appended on every construction. Nothing is written to disk until SaveTo is
' called.
Imports LicenseAdapter.Installer
Imports System.IO
Imports System.Xml.Linq

Public NotInheritable Class InstallReport
    Inherits XmlDocumentStore

    Private value As Results(Of Integer())

    Public Sub New(ByVal path As String, ByVal value As Results(Of Integer()))
        MyBase.New(path)
        Me.value = value

        ' An existing file must have a root named InitialisationLogFile; otherwise _rootElement is
        ' Nothing and every getChild call fails.
        If File.Exists(path) Then
            LoadDocument()
        Else
            CreateDocument()
        End If
        Serialize()
    End Sub

    Protected Overrides Function GetRootName() As String
        Return "InitialisationLogFile"
    End Function

    Private Sub Serialize()
        AppendDongles()
        AppendLog()
        AppendExceptions()
    End Sub

    Private Sub AppendDongles()
        Dim dongles As XElement = getDonglesElement()
        Dim dongIDs As Integer() = value.AdditionalInfo
        ' IDs are compared as decimal strings, so 7 in the data matches an attribute value of "7".
        For Each dongID As Integer In dongIDs
            Dim id As String = dongID.ToString
            If Not existsDongleRecordWithID(id) Then
                dongles.Add(newDongleInitRecord(id))
            End If
        Next
    End Sub

    Private Sub AppendLog()
        Dim donglesLogE As XElement
        ' A Nothing Log skips the section, so no log element is created.
        If Not value.Log Is Nothing Then
            donglesLogE = getLogElement()
            For Each log As String In value.Log
                donglesLogE.Add(newLogRecord(log))
            Next
        End If
    End Sub

    Private Sub AppendExceptions()
        Dim errE As XElement
        ' Same rule as the log: with no exceptions, no exceptions element is added.
        If Not value.Exceptions Is Nothing Then
            errE = getExceptionsElement()
            For Each exception As Exception In value.Exceptions
                errE.Add(newExceptionRecord(exception))
            Next
        End If
    End Sub

#Region "tools"

    Private Function existsDongleRecordWithID(ByVal id As String) As Boolean
        ' A child without the ID attribute throws on .Value, and the Catch turns that into a
        ' non-match.
        Return getDonglesElement().Elements().Any(Function(ByVal e As XElement) As Boolean
                                                      Try
                                                          Return (e.Attribute(xname_recordDonglIDAttr).Value = id)
                                                      Catch
                                                          Return False
                                                      End Try
                                                  End Function)
    End Function

    Private Function newDongleInitRecord(ByVal id As String) As XElement
        Dim dongleInitE As New XElement(xname_recordDongle)
        dongleInitE.Add(New XAttribute(xname_recordDonglIDAttr, id))
        dongleInitE.Add(New XAttribute(xname_recordTimestamp, GetTimestamp))
        Return dongleInitE
    End Function

    Private Function getDonglesElement() As XElement
        Return getChild(xname_donglesE)
    End Function

    ''' <summary>
    ''' Returns the named child of the root and adds an empty one when it is absent, so even a
    ''' lookup can change the document.
    ''' </summary>
    Private Function getChild(ByVal name As String) As XElement
        Dim dongles As XElement = _rootElement.Element(XName.Get(name))
        If dongles Is Nothing Then
            dongles = New XElement(XName.Get(name))
            _rootElement.Add(dongles)
        End If
        Return dongles
    End Function

    Private Function getLogElement() As XElement
        Return getChild(xname_logE)
    End Function

    Private Function newLogRecord(ByVal txt As String) As XElement
        Dim event_record As New XElement(XName.Get(xname_recordEvent))
        event_record.Add(New XAttribute(xname_recordTimestamp, GetTimestamp))
        event_record.Add(New XElement(XName.Get(xname_recordDescrE), txt))
        Return event_record
    End Function

    Private Function getExceptionsElement() As XElement
        Return getChild(xname_exceptionsE)
    End Function

    Private Function newExceptionRecord(ByVal ex As Exception) As XElement
        Dim exceptionRecord As New XElement(XName.Get(xname_recordException))
        exceptionRecord.Add(New XAttribute(xname_recordTimestamp, GetTimestamp))
        exceptionRecord.Add(New XElement(XName.Get(xname_recordDescrE), ex.ToString))
        Return exceptionRecord
    End Function

#End Region

End Class
