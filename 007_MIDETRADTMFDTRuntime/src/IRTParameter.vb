Imports System.Xml
Imports System.Runtime.InteropServices

<System.Runtime.InteropServices.ComVisible(False)> _
Public Interface IRTParameter
#Region "interface IRTParameter"

  ''' <summary>
  ''' Each exchange method reads or fills the XmlElement that the caller passes in. The element
  ''' belongs to the caller, and the Boolean gives the outcome.
  ''' </summary>
  Function ReadFromDtmVariable(ByVal aDOMNode As System.Xml.XmlElement) As Boolean

  ''' <summary>
  ''' gets the full qualified name of the parameter
  ''' </summary>
  ReadOnly Property FullName() As String

  ''' <summary>
  ''' The Doc and Dtm variants write different forms of the same parameter to the given element.
  ''' </summary>
  Function WriteToDocVariable(ByVal aDOMNode As System.Xml.XmlElement) As Boolean

  Function WriteToDtmVariable(ByVal aDOMNode As System.Xml.XmlElement) As Boolean

  ''' <summary>
  ''' gets the label of the parameter
  ''' </summary>
  ReadOnly Property Label() As String

  ''' <summary>
  ''' gets or sets the value of the parameter
  ''' </summary>
  Property Value() As Object

  ''' <summary>
  ''' indicates that the parameter is a directory
  ''' </summary>
  ReadOnly Property [IsDirectory]() As Boolean

#End Region
End Interface
