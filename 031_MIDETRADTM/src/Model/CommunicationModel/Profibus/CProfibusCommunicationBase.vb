' Serves as the PROFIBUS entry point of the communication model. Instances come only from the
' Shared Create, because the constructor is protected. The factory methods return the PROFIBUS
' command table and command description, both built on the stored model database.
Imports System
Imports LANTAVIA.Libraries.VirtDatabase
Imports MIDETRA.DTM.Model.DataModel


Namespace Model.CommunicationModel.Profibus
Public Class CProfibusCommunicationBase
    Inherits CZenvitecCommunicationBase

    ' --------------------------------------------------------------------------
    ' constructor methods
    ' --------------------------------------------------------------------------
    Protected Sub New(ByVal aDatabase As CZenvitecModelDatabase, _
                      ByVal astrFileName As String, _
                      ByVal astrProtocol As String)

        ' call base
        MyBase.New(aDatabase, astrFileName, astrProtocol)
    End Sub

    ' --------------------------------------------------------------------------
    ' public class methods
    ' --------------------------------------------------------------------------
    Public Shared Function Create(ByVal aDatabase As CZenvitecModelDatabase, _
                                    ByVal astrFileName As String, _
                                    ByVal astrProtocol As String) As CZenvitecCommunicationBase

        ' Returns the result typed as the base class, so callers work against
        ' CZenvitecCommunicationBase.
        Return New CProfibusCommunicationBase(aDatabase, astrFileName, astrProtocol)
    End Function

    Public Overrides Function CreateCommandTable() As MIDETRA.DTM.Model.CommunicationModel.CCommandTable
        ' Each call creates a new table over m_ModelDatabase; nothing is cached.
        Return New CProfibusCommandTable(m_ModelDatabase)
    End Function

    Public Overrides Function CreateCommandDesc() As MIDETRA.DTM.Model.CommunicationModel.CCommandDesc
        ' Each call creates a new description, which in turn produces CProfibusCommandTable
        ' objects.
        Return New CProfibusCommandDesc(m_ModelDatabase)
    End Function

    Public Overrides ReadOnly Property IsSupportReadWrite() As Boolean
        Get
            ' Reports read and write support unconditionally for every PROFIBUS instance.
            Return True
        End Get
    End Property

End Class

End Namespace
