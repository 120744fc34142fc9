Imports LANTAVIA.Libraries.ProcessModel

''' <summary>
''' Receives the values a parameter takes from an edit or from the model.
''' </summary>
Public Interface IParameterNotify
    Function EditValue(ByVal astrClient As String, ByVal aParameter As CParameter, ByVal aValue As CProcessValue) As Boolean
    Function SetValue(ByVal astrClient As String, ByVal aParameter As CParameter, ByVal aValue As CProcessValue, ByVal abNotify As Boolean) As Boolean
End Interface
