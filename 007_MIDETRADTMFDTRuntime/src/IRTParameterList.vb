''' <summary>
''' Access to a list of Parameter objects. This interface is available
''' for complex parameters (structures) and parameter arrays.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Interface IRTParameterList
  Function First() As MIDETRA.DTM.FDT.Runtime.IRTParameter
  ''' <summary>
  ''' FirstChildOf steps into the members of a structure or array. NextOf then moves among members
  ''' of the same level.
  ''' </summary>
  Function FirstChildOf(ByVal aCurrent As IRTParameter) As IRTParameter
  Function NextOf(ByVal aCurrent As IRTParameter) As IRTParameter
  ''' <summary>
  ''' aFullName is the fully qualified name in the form that FullName gives.
  ''' </summary>
  Function Lookup(ByVal aFullName As String) As IRTParameter
End Interface
