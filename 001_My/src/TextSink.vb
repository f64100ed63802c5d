' Holds a fixed string, returns it from ToText and overwrites the file at the base path with it on
' SaveTo.
Imports System.IO

Public NotInheritable Class TextSink
    Inherits OutputSink

    Private _text As String

    Public Sub New(ByVal path As String, ByVal text As String)
        MyBase.New(path)
        _text = text
    End Sub

    Public Overrides Sub SaveTo()
        File.WriteAllText(cmn_path, _text)
    End Sub

    Public Overrides Function ToText() As String
        Return _text
    End Function
End Class
