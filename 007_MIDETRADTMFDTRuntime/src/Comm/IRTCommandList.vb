' Iterates commands through First and then NextElement, returning each command with its download
' flag.
Namespace Comm
<System.Runtime.InteropServices.ComVisible(False)> _
Public Interface IRTCommandList
  Sub First(ByRef aCommand As IRTCommand, ByRef aDownLoad As Boolean)
  Sub NextElement(ByRef aCommand As IRTCommand, ByRef aDownLoad As Boolean)
End Interface
End Namespace
