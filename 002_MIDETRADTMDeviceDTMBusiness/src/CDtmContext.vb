' Declares a context type that inherits CRTContext unchanged; its empty parameterless constructor
' only runs the base constructor, so all behaviour comes from CRTContext.
Option Explicit On
Option Strict On
Option Infer On

Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Description
Imports MIDETRA.DTM.FDT.Runtime.Impl
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.Global.Versions
Imports LANTAVIA.Libraries.ProcessModel
Imports LANTAVIA.Libraries.VirtDatabase
Imports MIDETRA.DTM.FDT.Runtime.DE
Imports System.Runtime.InteropServices
Imports MIDETRA.DTM.Communication.Models.Setup.BusTypes
Imports MIDETRA.DTM.Models.Data
Imports MIDETRA.DTM.FDT.RDL
Imports MIDETRA.DTM.Models.Setup


<ComVisible(False)> _
Public Class CDtmContext
    Inherits CRTContext

    Public Sub New()
    End Sub

End Class
