''' <summary>
''' What DongleReader learned about one attached dongle.
''' </summary>
Public NotInheritable Class DongleInfo
    Implements IDescribable

    Private _id As Integer
    Private _serialNumber As String
    Private _features As String
    Private _dongleType As String = String.Empty
    Private _memory As Integer
    Private _extended As Boolean

    Public Sub SetId(ByVal value As Integer)
        _id = value
    End Sub

    Public Function GetId() As Integer Implements IDescribable.GetId
        Return _id
    End Function

    Public Sub SetSerialNumber(ByVal value As String)
        _serialNumber = value
    End Sub

    Public Sub SetFeatures(ByVal value As String)
        _features = value
    End Sub

    Public Sub SetDongleType(ByVal value As String)
        _dongleType = value
    End Sub

    Public Function GetDongleType() As String Implements IDescribable.GetDongleType
        Return _dongleType
    End Function

    Public Sub SetMemory(ByVal value As Integer)
        _memory = value
    End Sub

    Public Function GetMemory() As Integer
        Return _memory
    End Function

    Public Sub SetExtended(ByVal value As Boolean)
        _extended = value
    End Sub

    Public Function GetDescription() As String Implements IDescribable.GetDescription
        Return String.Join(" ", _id, _serialNumber, _dongleType, _memory, _features, _extended)
    End Function
End Class
