''' <summary>
''' Something that is written to the file at cmn_path, or shown as text.
''' </summary>
Public MustInherit Class OutputSink

    Protected cmn_path As String

    Public Sub New(ByVal path As String)
        cmn_path = path
    End Sub

    Public MustOverride Sub SaveTo()

    Public MustOverride Function ToText() As String
End Class
