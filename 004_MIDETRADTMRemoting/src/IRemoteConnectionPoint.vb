''' <summary>
''' Implementations hand out a CRemoteStub through GetConnectionPoint.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Interface IRemoteConnectionPoint
    Function GetConnectionPoint() As CRemoteStub
End Interface
