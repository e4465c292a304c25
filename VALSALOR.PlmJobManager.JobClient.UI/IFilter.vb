''' <summary>
''' Contract for a text filter that is configured from a string, can be cleared, and tests text
''' against itself.
''' </summary>
Public Interface IFilter
    Sub [Set](ByVal filterString As String)
    Sub Clear()
    Function Matches(ByVal text As String) As Boolean
End Interface
