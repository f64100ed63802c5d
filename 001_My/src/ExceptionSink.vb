' Wraps one exception for output. ToText returns its full ToString text, stack trace included, and
' SaveTo overwrites the file at the base path with that same text.
Imports System.IO

Public NotInheritable Class ExceptionSink
    Inherits OutputSink

    Private _exception As Exception

    Public Sub New(ByVal path As String, ByVal ex As Exception)
        MyBase.New(path)
        _exception = ex
    End Sub

    Public Overrides Sub SaveTo()
        File.WriteAllText(cmn_path, _exception.ToString())
    End Sub

    Public Overrides Function ToText() As String
        Return _exception.ToString()
    End Function
End Class
