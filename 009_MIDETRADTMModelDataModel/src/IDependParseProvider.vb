''' <summary>
''' Hands out a depend parser for parsing on demand and takes it back when the parse is done.
''' </summary>
Public Interface IDependParseProvider
    Function Create() As CZenvitecDependParser
    Sub Completed(ByVal aParser As CZenvitecDependParser)
End Interface
