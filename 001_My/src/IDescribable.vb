''' <summary>
''' Contract for objects reporting a description, an integer id and a dongle type.
''' </summary>
Public Interface IDescribable
    Function GetDescription() As String
    Function GetId() As Integer
    Function GetDongleType() As String
End Interface
