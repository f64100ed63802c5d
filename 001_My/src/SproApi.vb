' Declares the native entry points of sx32w.dll and the structures that mirror its data. Every
' import except Cleanup takes a byte array as its first argument. The runtime pins that array and
' passes a pointer to it, so bytes the native code writes stay visible to the caller and can carry
' state between calls. Results come back as Short or Integer status values, with further output
' through ByRef parameters or caller-supplied buffers.
Imports System.Runtime.InteropServices

Module SproApi

    ''' <summary>
    ''' packetSize is passed by reference, so the native side can read the caller's value and write
    ''' a different one back.
    ''' </summary>
    <DllImport("sx32w.dll", EntryPoint:="RNBOsproFormatPacket", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function FormatPacket(ByVal packet As Byte(), ByRef packetSize As Integer) As Short
    End Function

    <DllImport("sx32w.dll", EntryPoint:="RNBOsproInitialize", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function Initialize(ByVal packet As Byte()) As Integer
    End Function

    ''' <summary>
    ''' VBByRefStr lets the native code change the string in place, and the runtime copies the
    ''' changed text back into serverName after the call.
    ''' </summary>
    <DllImport("sx32w.dll", EntryPoint:="RNBOsproSetContactServer", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function SetContactServer(ByVal packet As Byte(), <MarshalAs(UnmanagedType.VBByRefStr)> ByRef serverName As String) As Integer
    End Function

    <DllImport("sx32w.dll", EntryPoint:="RNBOsproCheckTerminalService", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function CheckTerminalService(ByVal packet As Byte(), ByVal serviceType As Integer) As Integer
    End Function

    <DllImport("sx32w.dll", EntryPoint:="RNBOsproFindFirstUnit", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function FindFirstUnit(ByVal packet As Byte(), ByVal developerId As Integer) As Integer
    End Function

    <DllImport("sx32w.dll", EntryPoint:="RNBOsproFindNextUnit", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function FindNextUnit(ByVal packet As Byte()) As Short
    End Function

    <DllImport("sx32w.dll", EntryPoint:="RNBOsproRead", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function Read(ByVal packet As Byte(), ByVal address As Integer, ByRef data As Integer) As Short
    End Function

    ''' <summary>
    ''' keyInfo is a caller-allocated buffer for the native code to fill, and size gives the number
    ''' of bytes that buffer holds.
    ''' </summary>
    <DllImport("sx32w.dll", EntryPoint:="RNBOsproGetKeyInfoEx", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GetKeyInfoEx(ByVal packet As Byte(), ByVal address As UInteger, ByVal code As UInteger, ByVal reserved As UInteger, ByVal keyInfo As Byte(), ByVal size As UInteger) As Short
    End Function

    ''' <summary>
    ''' The three ByRef integers receive values written by the native call, alongside the status
    ''' result.
    ''' </summary>
    <DllImport("sx32w.dll", EntryPoint:="RNBOsproGetKeyType", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Function GetKeyType(ByVal packet As Byte(), ByRef keyFamily As Integer, ByRef formFactor As Integer, ByRef memorySize As Integer) As Short
    End Function

    <DllImport("sx32w.dll", EntryPoint:="RNBOsproCleanup", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Sub Cleanup()
    End Sub

    ''' <summary>
    ''' Fields are laid out sequentially, as VB structures are by default. Nine UInteger and four
    ''' Integer fields take 52 bytes and each KeyDescriptor adds 8, so Marshal.SizeOf returns 68.
    ''' </summary>
    Public Structure KeyInfo
        Dim SerialLow As UInteger
        Dim SerialHigh As UInteger
        Dim Capacity As UInteger
        Dim Flags As UInteger
        Dim Revision As UInteger
        Dim Reserved1 As UInteger
        Dim Reserved2 As UInteger
        Dim Reserved3 As UInteger
        Dim Reserved4 As UInteger
        Dim StatusCode As Integer
        Dim Count As Integer
        Dim FirstOffset As Integer
        Dim LastOffset As Integer
        Dim Primary As KeyDescriptor
        Dim Secondary As KeyDescriptor
    End Structure

    ''' <summary>
    ''' A 4-byte Id plus two single bytes, padded to a 4-byte boundary, gives 8 bytes per
    ''' descriptor.
    ''' </summary>
    Public Structure KeyDescriptor
        Dim Id As Integer
        Dim Kind As Byte
        Dim State As Byte
    End Structure

End Module
