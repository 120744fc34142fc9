' Contract for a communication channel, exposing its id, bus category and active state. Its Fdt100
' calls read the channel path and get or set channel parameters as XML document strings, keyed by
' parameter path and protocol id.
Imports System.Xml

<System.Runtime.InteropServices.ComVisible(False)> _
Public Interface IRTChannel
  Property Active() As Boolean
  ReadOnly Property ChannelId() As String
  ReadOnly Property BusCategory() As String

  Function Fdt100GetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String) As String

  Function Fdt100GetChannelPath() As String

  Function Fdt100SetChannelParameters(ByVal parameterPath As String, ByVal protocolId As String, ByVal XmlDocument As String) As Boolean

End Interface
