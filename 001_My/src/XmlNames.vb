Namespace LicenseAdapter.Installer

    ''' <summary>
    ''' Element and attribute names of the dongle list and the initialisation log.
    ''' </summary>
    Public Module XmlNames
        Public Const xname_donglesE As String = "Dongles"
        Public Const xname_recordDongle As String = "Dongle"
        Public Const xname_recordDonglIDAttr As String = "ID"
        Public Const xname_recordTimestamp As String = "Timestamp"
        Public Const xname_node As String = "Node"
        Public Const xname_TypeAttrName As String = "Type"
        Public Const xname_logE As String = "Log"
        Public Const xname_recordEvent As String = "Event"
        Public Const xname_recordDescrE As String = "Description"
        Public Const xname_exceptionsE As String = "Exceptions"
        Public Const xname_recordException As String = "Exception"
    End Module
End Namespace
