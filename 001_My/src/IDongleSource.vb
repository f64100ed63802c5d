Public Interface IDongleSource
    Function GetEntries() As IEnumerable(Of IDescribable)
    Function ReadDongles() As ResultItem
End Interface

''' <summary>
''' Which step ReadDongles ended on.
''' </summary>
Public Enum InitStatus
    Success
    PacketError
    DongleError
    ServerError
End Enum
