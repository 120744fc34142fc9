' Carries the outcome of a PROFIBUS command in one of two forms: a communication failure with
' error number, text and protocol bytes, or a DPV1 response code together with a flag saying
' whether response data exists. A three-byte all-zero code is the default response code.
Imports System
Imports LANTAVIA.Libraries.VirtDatabase
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model

Namespace Model.CommunicationModel.Profibus
Public Class CProfibusCmdStatus
    Inherits CCommandStatus

    ''' <summary>
    ''' Always tells the base class there is no response data; the inherited error fields are
    ''' assigned as given.
    ''' </summary>
    Public Sub New(ByVal aCommError As Integer, ByVal aCommErrorText As String, _
            ByVal aErrorCode() As Byte)

        ' base class constructor call
        MyBase.New(False)

        Try
            m_CommunicationError = aCommError
            m_CommunicationErrorText = aCommErrorText
            m_ProtocolError = aErrorCode

        Catch x As Exception
            ' do nothing
        End Try
    End Sub


    ''' <summary>
    ''' Stores the DPV1 code array as given, which may be Nothing.
    ''' </summary>
    Public Sub New(ByVal aDPV1ErrorCode() As Byte, ByVal aHasResponseData As Boolean)
        MyBase.New(aHasResponseData)

        m_RespCodes = aDPV1ErrorCode

    End Sub

    ''' <summary>
    ''' Returns a new {0,0,0} array on each access, matching the three-byte length that
    ''' ConvertProfibusErrorCode enforces.
    ''' </summary>
    Protected Overrides ReadOnly Property DefaultRespCode() As Byte()
        Get
            Dim lDefaultRespCode(2) As Byte
            lDefaultRespCode(0) = 0
            lDefaultRespCode(1) = 0
            lDefaultRespCode(2) = 0
            Return lDefaultRespCode
        End Get
    End Property

    ''' <summary>
    ''' Exposes the response code exactly as stored by the second constructor.
    ''' </summary>
    Public ReadOnly Property DPV1ErrorCode() As Byte()
        Get
            Return m_RespCodes
        End Get
    End Property
End Class
End Namespace
