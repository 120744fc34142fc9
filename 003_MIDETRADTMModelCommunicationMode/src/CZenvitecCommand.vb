''' <summary>
''' Fills in CCommand's creation hooks for Zenvitec commands: new parameters are plain
''' CCommandParameter objects, and transaction ids are rebuilt from a server key by
''' CSDCTransId.CreateFromServerKey. ResponseCodes returns the m_ResponseCodes field typed as
''' CZenvitecCommandRespCodes, and copies are made through the protected constructor, which hands
''' the source to CCommand.
''' </summary>
Public Class CZenvitecCommand
    Inherits CCommand

    Public Sub New()
    End Sub

    Protected Sub New(ByVal aCommand As CZenvitecCommand)
        MyBase.New(aCommand)
    End Sub

    Protected Overrides Function CreateParameter() As CCommandParameter
        Return New CCommandParameter
    End Function

    Protected Overrides Function CreateTransIdFromServerKey(ByVal astrServerKey As String) As LANTAVIA.Libraries.ProcessModel.IProcessTransId
        Return DataModel.CSDCTransId.CreateFromServerKey(astrServerKey)
    End Function

    Public ReadOnly Property ResponseCodes() As CZenvitecCommandRespCodes
        Get
            Return m_ResponseCodes
        End Get
    End Property

    ''' <summary>
    ''' The protected copy constructor keeps the clone a CZenvitecCommand rather than a plain
    ''' CCommand.
    ''' </summary>
    Public Overrides Function ParamClone() As CCommand
        Return New CZenvitecCommand(Me)
    End Function

End Class
