Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel

''' <summary>
''' A depend that yields the range of a parameter.
''' </summary>
Public Interface IParamRangeDepend
    ReadOnly Property Name() As String
    ReadOnly Property Range() As CProcessRange
    Function SelfClone(ByVal aProvider As ICloneProvider) As IParamRangeDepend
End Interface
