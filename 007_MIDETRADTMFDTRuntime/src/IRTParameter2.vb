''' <summary>
''' Extends IRTParameter with calls that compare against, read from or write to a DTM XML element.
''' Some of these calls take a flag for device access.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Interface IRTParameter2
  Inherits IRTParameter

  Function CompareDtmVariable(ByVal aDOMNode As System.Xml.XmlElement) As Boolean

  Function ReadFromDtmItem(ByVal aDOMNode As System.Xml.XmlElement, ByVal bDeviceAccess As Boolean) As Boolean

  Function WriteToDtmItem(ByVal aDOMNode As System.Xml.XmlElement, ByVal bDeviceAccess As Boolean) As Boolean

  Function WriteToDtmItemInfo(ByVal aDOMNode As System.Xml.XmlElement) As Boolean
End Interface
