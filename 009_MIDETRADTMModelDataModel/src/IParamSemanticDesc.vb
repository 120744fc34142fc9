''' <summary>
''' The semantic of a parameter as the _SEMANTIC table describes it.
''' </summary>
Public Interface IParamSemanticDesc
    ReadOnly Property Type() As String
    ReadOnly Property Kind() As String
    ReadOnly Property Domains() As String()
    ReadOnly Property DomainValues() As String()
End Interface
