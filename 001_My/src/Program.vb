''' <summary>
''' Reports whether the exact, case-sensitive /debug switch appears among the process command-line
''' arguments.
''' </summary>
Module CommandLineHelper

    Private Const fOptDebug As String = "/debug"

    Public Function HasFlag() As Boolean
        For Each s As String In Environment.GetCommandLineArgs
            If s = fOptDebug Then
                Return True
            End If
        Next
        Return False
    End Function

End Module
