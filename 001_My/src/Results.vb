''' <summary>
''' What one initialisation run hands to InstallReport.
''' </summary>
Public NotInheritable Class Results(Of T)
    Public Property AdditionalInfo As T
    Public Property Log As List(Of String)
    Public Property Exceptions As List(Of Exception)
End Class
