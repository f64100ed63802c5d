''' <summary>
''' Packs a Boolean array into flagLength bytes. The flags are ORed into an all-false array of
''' flagLength*8 bits, so extra flags are dropped and missing ones stay zero, and CopyTo puts flag 0
''' in the lowest bit of byte 0. Example: {True, False, True} with flagLength 1 gives byte 5.
''' </summary>
Public Module FlagConverter
    Public Function GetBytes(ByVal flags() As Boolean, ByVal flagLength As Integer) As Byte()
        Dim bResult(0 To flagLength - 1) As Byte
        Dim bArValues As New Collections.BitArray(flags)

        Dim bArResult As New Collections.BitArray(flagLength * 8, False)
        Fill(bArResult, bArValues)
        bArResult.CopyTo(bResult, 0)

        Return bResult
    End Function

    Private Sub Fill(ByRef bArResult As Collections.BitArray, ByVal bArValues As Collections.BitArray)
        For i = 0 To Math.Min(bArResult.Length, bArValues.Length) - 1
            bArResult.Set(i, bArResult.Get(i) Or bArValues.Get(i))
        Next i
    End Sub

    Private Sub KeepBits(ByRef bArResult As Collections.BitArray, ByVal bArValues As Collections.BitArray)
        For i = 0 To Math.Min(bArResult.Length, bArValues.Length) - 1
            bArResult.Set(i, bArResult.Get(i) And bArValues.Get(i))
        Next i
    End Sub
End Module
