''' <summary>
''' Where the value of a parameter last came from. 002 maps it onto the GUI's own
''' ParameterSource (CDtmParameter.IParamSourceToGUIParamSource).
''' </summary>
Public Enum ParameterSource
    Initial = 0
    Dataset = 1
    Device = 2
    Undefined = 3
    ''' <summary>
    ''' Loaded from or saved to the persisted data set.
    ''' </summary>
    File = Dataset
End Enum
