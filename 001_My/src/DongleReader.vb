' Scans for attached dongles through SproApi and turns each unit found into a DongleInfo kept in
' _entries. ReadDongles formats a packet, initializes the API, sets the contact server, then walks
' the units with FindFirstUnit and FindNextUnit and calls AddEntry for each one. AddEntry, ReadId
' and ReadKeyType all use the same _packet, so they only work during that walk. The returned
' ResultItem pairs the last SproApi status with a category naming the step, and GetEntries exposes
' the collected list.
Imports System.Text

Partial Public NotInheritable Class DongleReader
    Implements IDongleSource

    ''' <summary>
    ''' Filled by ReadDongles and never cleared there, so a second scan appends to the entries of
    ''' the first.
    ''' </summary>
    Private _entries As IList(Of IDescribable)
    Private _buffers As Buffers
    ''' <summary>
    ''' Shared API packet: ReadDongles sets it and every SproApi call the helpers make during the
    ''' unit walk reads it.
    ''' </summary>
    Private _packet As Byte()
    Private _contactServer As String

    Public Sub New()
        _buffers._words = New Short(1027) {}
        _entries = New List(Of IDescribable)()
    End Sub

    Public Function GetEntries() As IEnumerable(Of IDescribable) Implements IDongleSource.GetEntries
        Return _entries
    End Function

    ''' <summary>
    ''' Passes SetContactServer the configured server, or a fixed literal when the field is Nothing
    ''' or empty, so the API never receives Nothing.
    ''' </summary>
    Private Function GetContactServer() As String
        Dim server As String
        If String.IsNullOrEmpty(_contactServer) Then
            server = ""
        Else
            server = _contactServer
        End If
        Return server
    End Function

    ''' <summary>
    ''' A failed setup step returns at once with its status and a category for that step; the
    ''' Finally still calls Cleanup on those early returns and on exceptions.
    ''' </summary>
    Public Function ReadDongles() As ResultItem Implements IDongleSource.ReadDongles
        Try
            Dim status As Integer = 0
            ' Byte(1028) allocates 1029 bytes, while FormatPacket is told 1028.
            _packet = New Byte(1028) {}
            Dim unit As UInteger
            status = SproApi.FormatPacket(_packet, 1028)
            If status <> 0 Then
                Return CreateResult(status, InitStatus.PacketError)
            End If
            status = SproApi.Initialize(_packet)
            If status <> 0 Then
                Return CreateResult(status, InitStatus.DongleError)
            End If
            status = SproApi.SetContactServer(_packet, GetContactServer())
            If status <> 0 Then
                Return CreateResult(status, InitStatus.ServerError)
            End If
            status = SproApi.FindFirstUnit(_packet, 18584)
            If status <> 0 Then
                Return CreateResult(status, InitStatus.DongleError)
            End If
            ' Units are numbered from 1 in discovery order. With three dongles, FindFirstUnit
            ' gives unit 1, two successful FindNextUnit calls give 2 and 3, and the nonzero status
            ' of the next call ends the loop.
            unit = 1UI
            AddEntry(unit)
            status = SproApi.FindNextUnit(_packet)
            Do While status = 0
                unit += 1UI
                AddEntry(unit)
                status = SproApi.FindNextUnit(_packet)
            Loop
            ' Success carries the nonzero status that ended the walk, not zero.
            Return CreateResult(status, InitStatus.Success)
        Finally
            SproApi.Cleanup()
        End Try
    End Function

    ''' <summary>
    ''' The buffer length is _size (280), and Byte(280) gives 281 bytes. When GetKeyInfoEx fails,
    ''' the entry gets only its ID but is still added.
    ''' </summary>
    Private Sub AddEntry(ByVal unit As UInteger)
        Dim info As New DongleInfo()
        Dim buffer As New EntryBuffer()
        Dim data As Byte() = New Byte(Convert.ToInt32(buffer._size)) {}
        If SproApi.GetKeyInfoEx(_packet, 18584, unit, 0UI, data, buffer._size) = 0 Then
            buffer.Parse(data)
            With info
                .SetSerialNumber(FormatSerial(buffer))
                .SetFeatures(DescribeFeatures(buffer))
                Dim keyType As Tuple(Of String, Integer) = ReadKeyType()
                .SetDongleType(keyType.Item1)
                .SetMemory(keyType.Item2)
                ' A memory value above 64 also marks the entry extended.
                .SetExtended(.GetDongleType() = "" Or .GetMemory() > 64)
            End With
        End If
        info.SetId(ReadId())
        _entries.Add(info)
    End Sub

    Private Function ReadId() As Integer
        ' The ID is the word at address 0 of the unit selected by the current walk step.
        Return ReadWord(0)
    End Function

    Private Function ReadKeyType() As Tuple(Of String, Integer)
        Dim keyType As Integer = 0
        Dim access As Integer = 0
        Dim memory As Integer = 0
        ' If GetKeyType fails, memory stays 0 and the fallback tuple is returned.
        If SproApi.GetKeyType(_packet, keyType, access, memory) = 0 Then
            Select Case keyType
                Case 0
                    Return New Tuple(Of String, Integer)("", memory)
                Case 1
                    Return New Tuple(Of String, Integer)("", memory)
                Case Else
                    Return New Tuple(Of String, Integer)("", memory)
            End Select
        End If
        Return New Tuple(Of String, Integer)("", memory)
    End Function

    Private Function DescribeFeatures(ByVal buffer As EntryBuffer) As String
        ' Only the low four bits of Capacity are tested, in rising order. For example, 5 (binary
        ' 101) appends the names for bits 1 and 4.
        Dim flags As Integer = Convert.ToInt32(buffer._info.Capacity)
        Dim text As New StringBuilder()
        If (flags And 1) <> 0 Then
            AppendFeature(text, "")
        End If
        If (flags And 2) <> 0 Then
            AppendFeature(text, "")
        End If
        If (flags And 4) <> 0 Then
            AppendFeature(text, "")
        End If
        If (flags And 8) <> 0 Then
            AppendFeature(text, "")
        End If
        Return text.ToString()
    End Function

    Private Sub AppendFeature(ByRef text As StringBuilder, ByVal name As String)
        Dim separator As String = ""
        ' The separator goes only between names, never before the first one.
        If text.Length > 0 Then
            text.Append(separator)
        End If
        text.Append(name)
    End Sub

    Private Function FormatSerial(ByVal buffer As EntryBuffer) As String
        ' Only SerialHigh is used, and Hex prints it in uppercase without leading zeros, so 255
        ' becomes FF.
        Return Hex(buffer._info.SerialHigh)
    End Function

    Private Function ReadWord(ByVal address As Integer) As Integer
        Dim value As Integer
        Try
            ' Any exception gives 0, so an ID of 0 cannot be told apart from a failed read.
            SproApi.Read(_packet, address, value)
            Return value
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Private Function CreateResult(ByVal code As Integer, ByVal status As InitStatus) As ResultItem
        Dim result As New ResultItem()
        result.SetCode(code)
        result.SetStatus(status)
        Return result
    End Function

    Partial Private NotInheritable Class EntryBuffer
        ''' <summary>
        ''' Passed to GetKeyInfoEx as the buffer length and also used to size the data array.
        ''' </summary>
        Public _size As UInteger
        Public _keyBuffer As Byte()
        Public _valueBuffer As Byte()
        Public _hashBuffer As Byte()
        Public _signatureBuffer As Byte()
        Public _counterA As UInteger
        Public _counterB As UInteger
        Public _info As SproApi.KeyInfo

        Public Sub New()
            _size = 280UI
            _keyBuffer = New Byte(64) {}
            _valueBuffer = New Byte(64) {}
            _hashBuffer = New Byte(32) {}
            _signatureBuffer = New Byte(64) {}
            _info = New SproApi.KeyInfo()
        End Sub
    End Class

    Private Structure Buffers
        Public _words As Short()
    End Structure
End Class
