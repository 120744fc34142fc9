''' <summary>
''' Iterates channels: First returns one, and NextOf gives the following one.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Interface IRTChannelList
  Function First() As MIDETRA.DTM.FDT.Runtime.IRTChannel
  Function NextOf(ByVal aCurrent As IRTChannel) As IRTChannel
End Interface
