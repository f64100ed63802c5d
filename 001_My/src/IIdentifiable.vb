''' <summary>
''' Contract for objects that expose one string identifier.
''' </summary>
Public Interface IIdentifiable
    Function GetIdentifier() As String
End Interface
