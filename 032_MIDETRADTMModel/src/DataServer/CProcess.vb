' Thin subclass of the IpcNet transaction thread class that adds nothing beyond calling the base
' constructor.
#If Not IKSVERSION Then
Imports LANTAVIA.Libraries.Core
Imports MIDETRA.DTM.Model.DataModel
#Else
Imports LANTAVIALibrariesCore.LANTAVIA.Libraries.Core
Imports MidetraDtmModelDataModel.MIDETRA.DTM.Model.DataModel
#End If

Namespace DataServer

    Public Class CProcess
        Inherits LANTAVIA.Libraries.IpcNet.CTransASRThread

        Public Sub New()
            MyBase.New()
        End Sub
    End Class

End Namespace
