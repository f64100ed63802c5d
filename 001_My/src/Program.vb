Module CommandLineHelper

    Private Const fOptDebug As String = "/debug"

    ''' <summary>
    ''' True if any argument, the executable path included, equals fOptDebug.
    ''' </summary>
    Public Function HasFlag() As Boolean
        Dim st As String() = Environment.GetCommandLineArgs
        For Each s As String In st
            If s = fOptDebug Then
                Return True
            End If
        Next
        Return False
    End Function

End Module
