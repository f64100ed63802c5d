''' <summary>
''' Holds the outcome of a dongle scan: an InitStatus category naming the step that ended it, and
''' the raw status code from that step.
''' </summary>
Public NotInheritable Class ResultItem
    Private _status As InitStatus
    Private _code As Integer

    Public Function GetStatus() As InitStatus
        Return _status
    End Function

    Public Sub SetStatus(ByVal value As InitStatus)
        _status = value
    End Sub

    Public Function GetCode() As Integer
        Return _code
    End Function

    Public Sub SetCode(ByVal value As Integer)
        _code = value
    End Sub
End Class
