Imports System.Runtime.InteropServices

Namespace Comm
    ''' ------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Communication protocol class: base class for all communication protocol that share common
    ''' properties and messages.
    ''' </summary>
    ''' ------------------------------------------------------------------------------------------------
<ComVisible(False)> _
    Public MustInherit Class CRTCommProtocol
        Protected m_SystemTag As String = Nothing
        Protected m_CommunicationReference As String = String.Empty
        Protected m_bValidateDevice As Boolean = False 'Issue DEE00037). ValidateDevice may be set as sequencestep or a parameter of the method CommChannelStart
        ''' <summary>
        ''' The handler reports its answer through the ByRef aValid argument.
        ''' </summary>
        Public Delegate Sub DConnectionIsValidated(ByVal aProtocolObj As CRTCommProtocol, ByRef aValid As Boolean)
        Protected m_ConnectionIsValidatedDelegate As DConnectionIsValidated = Nothing
        Public MustOverride Function CreateRequestXML(ByVal aRTContext As CRTContext, ByVal aCst As CRTCommPacket.RTCommSchemaType, ByVal aCommand As IRTCommand) As String
        Public MustOverride Function ReadResponseXML(ByVal aRTContext As CRTContext, ByVal aCstExpected As CRTCommPacket.RTCommSchemaType, ByVal aXml As String, ByVal aCommand As IRTCommand) As Boolean
        Public MustOverride ReadOnly Property ValidationNotFinished() As Boolean
        Protected m_CustomValidationCommands As New ArrayList
        ''' <summary>
        ''' Index of the next custom validation command. ClearComm and ClearCustomCommands reset it
        ''' to 0.
        ''' </summary>
        Protected m_nCurrentCustomCommand As Integer = 0
        Public MustOverride ReadOnly Property CommError() As CRTCommPacket.RTCommErrorCode
        Public MustOverride ReadOnly Property CommErrorInfo() As CRTCommPacket.RTFdtCommErrorInfo
        Public MustOverride ReadOnly Property ProtocolGUID() As String
        Protected Sub New()
        End Sub
        ''' ------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Reset the comm reference, to clear the protocol.
        ''' </summary>
        ''' ------------------------------------------------------------------------------------------------
        Public Overridable Sub ClearComm()
            ' Only rewinds the custom commands. The list itself is kept, so validation after a
            ' reconnect replays it from the start.
            m_CommunicationReference = String.Empty
            m_nCurrentCustomCommand = 0
        End Sub
        ''' ------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Clears all pending custom commands(commands during adding instances).
        ''' </summary>
        ''' ------------------------------------------------------------------------------------------------
        Public Overridable Sub ClearCustomCommands()
            m_CustomValidationCommands.Clear()
            m_nCurrentCustomCommand = 0
        End Sub
        ''' ------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Adds a command to the validation sequence, used when adding instances etc.
        ''' </summary>
        ''' <param name="aCommand">The command to add.</param>
        ''' ------------------------------------------------------------------------------------------------
        Public Overridable Sub AddCustomCommand(ByVal aCommand As IRTCommand)
            m_CustomValidationCommands.Add(aCommand)
        End Sub
        ''' ------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Gets a list of pending commands.
        ''' </summary>
        ''' ------------------------------------------------------------------------------------------------
        Public Overridable Function GetCustomCommands() As System.Collections.IEnumerable
            ' Returns the live list, not a copy. Commands added later appear to the caller, and
            ' adding while the caller enumerates makes the enumeration throw
            ' InvalidOperationException.
            Return m_CustomValidationCommands
        End Function
        ''' ------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Reading of the CommunicationReference property.
        ''' </summary>
        ''' ------------------------------------------------------------------------------------------------
        Public Property CommunicationReference() As String
            Get
                Return m_CommunicationReference
            End Get
            Set(ByVal value As String)
                ' Accepts Nothing, although ClearComm resets the value to empty text.
                m_CommunicationReference = value
            End Set
        End Property
        ''' ------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Set to True, if device should be validated. This should be set when the CommChannelStart is
        ''' recorded by the CRTContext or a sequencestep
        ''' </summary>
        ''' ------------------------------------------------------------------------------------------------
        Public Property ValidateDevice() As Boolean
            Get
                Return m_bValidateDevice
            End Get
            Set(ByVal value As Boolean)
                m_bValidateDevice = value
            End Set
        End Property
        Public Property ConnectionIsValidatedDelegate() As DConnectionIsValidated
            Get
                Return m_ConnectionIsValidatedDelegate
            End Get
            Set(ByVal value As DConnectionIsValidated)
                m_ConnectionIsValidatedDelegate = value
            End Set
        End Property
        ''' <summary>
        ''' Starts as Nothing and is never reset by ClearComm.
        ''' </summary>
        Public Property SystemTag() As String
            Get
                Return m_SystemTag
            End Get
            Set(ByVal value As String)
                m_SystemTag = value
            End Set
        End Property
    End Class
End Namespace
