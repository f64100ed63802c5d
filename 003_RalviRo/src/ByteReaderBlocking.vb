' A concrete reader that uses the base ReadBasic unchanged.
Imports System.IO
Imports RalviRo.Contracts

Public Class ByteReaderBlocking : Inherits ByteReaderBase

    Public Sub New(stream As BaseprotocolStream)
        MyBase.New(stream)
    End Sub
End Class
