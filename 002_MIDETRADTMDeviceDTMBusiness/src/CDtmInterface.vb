Imports MIDETRA.DTM.FDT.Runtime

''' <summary>
''' The FDT-facing object of a device DTM: the runtime's DTM interface bound to the device's
''' context. The device layers above it (CDtmBusiness, CDeviceDtm) override its Protected IDtm_
''' members, DtmEvent and ProhibitKeyOperation.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class CDtmInterface
    Inherits CRTDtmInterface

    Public Sub New(ByVal aRtContext As CRTContext)
        MyBase.New(aRtContext)
    End Sub

End Class
