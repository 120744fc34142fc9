''' <summary>
''' This interface can be implemented by the framework and the DTM Component to 
''' offer remote access of the objects.
''' It's not intended to be used on other way.
''' </summary>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual), _
 System.Runtime.InteropServices.ComVisible(True), _
 System.Runtime.InteropServices.GuidAttribute("8A3837E4-F411-4578-BB0A-C7E5B832CCC7")> _
Public Interface IRTRemotingProvider
  ''' <summary>
  ''' Returns the Root of the object which provides remoting
  ''' </summary>
  Function GetRemotingRoot() As MarshalByRefObject
End Interface
