Public Interface IDescribable
    ''' <summary>
    ''' Nothing here forbids null or empty results, so callers handle both.
    ''' </summary>
    Function GetDescription() As String
End Interface
