Imports System.Runtime.InteropServices

Partial Public NotInheritable Class DongleReader

    Partial Private NotInheritable Class EntryBuffer
        ''' <summary>
        ''' Reads _info from the start of data, in KeyInfo's layout.
        ''' </summary>
        Public Sub Parse(ByVal data As Byte())
            Dim handle As GCHandle = GCHandle.Alloc(data, GCHandleType.Pinned)
            Try
                _info = CType(Marshal.PtrToStructure(handle.AddrOfPinnedObject(), GetType(SproApi.KeyInfo)), SproApi.KeyInfo)
            Finally
                handle.Free()
            End Try
        End Sub
    End Class
End Class
