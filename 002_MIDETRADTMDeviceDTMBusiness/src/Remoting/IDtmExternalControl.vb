Imports MIDETRA.DTM.Model.DataModel

Namespace Remoting

    ''' <summary>
    ''' The external control of a group as the GUI sees it: the function depend that runs the
    ''' group's private function. CDtmExternalControl holds it in the DTM, CRemoteExternalControl
    ''' hands it across the remoting channel.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Interface IDtmExternalControl
        Inherits MIDETRA.DTM.GUI.Interface.Remoting.IGUIExternalControl
        ReadOnly Property FunctionDepend() As IFunctionDepend
    End Interface

End Namespace
