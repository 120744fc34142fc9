' Reuses the runtime FDT container interface unchanged, constructed with this DTM's runtime
' context.
Imports MIDETRA.DTM.FDT.Runtime

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmFdtContainerInterface
    Inherits CRTFdtContainerInterface

    Public Sub New(ByVal aRTContext As CRTContext)
        MyBase.New(aRTContext)
    End Sub
End Class
