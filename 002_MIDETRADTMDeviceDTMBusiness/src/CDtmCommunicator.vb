' Adapts the FDT runtime communicator to the GUI remoting communicator interface. Connection and
' busy states are translated into the GUI enumerations, open and close calls go straight through,
' and finished transaction groups become a command-list result. A boolean disturbed flag is kept
' beside the runtime state in a CVariantValue holder. SetDisturbed raises the flag, and reading
' CommState or Disturbed clears it once the runtime reports Disconnected.
Imports LANTAVIA.Libraries
Imports MIDETRA.DTM.GUI.Interface.Remoting

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmCommunicator
    Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUICommunicator

#Region "Members"
    ''' <summary>
    ''' Runtime communicator to which every state query, connection call and transaction lookup is
    ''' delegated; only the constructors set it.
    ''' </summary>
    Private m_Communicator As MIDETRA.DTM.FDT.Runtime.CRTCommunicator
    ' indicates the disturbed state change
    Private m_SharedDisturbed As LANTAVIA.Libraries.Core.CVariantValue = Nothing ' communicator is acutally diturbed (FDT related)
    ''' <summary>
    ''' Reads and writes the boolean inside m_SharedDisturbed, so a constructor must have created
    ''' the holder or taken it over first.
    ''' </summary>
    Private Property SharedDisturbed() As Boolean
        Get
            Dim lbisDisturbed As Boolean
            m_SharedDisturbed.GetValue(lbisDisturbed)
            Return lbisDisturbed
        End Get
        Set(ByVal Value As Boolean)
            m_SharedDisturbed.SetValue(CType(Value, Boolean))
        End Set
    End Property
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Creates a fresh boolean holder for the disturbed flag alongside the given runtime
    ''' communicator.
    ''' </summary>
    Public Sub New(ByVal aCommunicator As FDT.Runtime.CRTCommunicator)
        ' set the DTM communicator
        m_Communicator = aCommunicator
        m_SharedDisturbed = New LANTAVIA.Libraries.Core.CVariantValue(TypeCode.Boolean)
    End Sub
    Public Sub New(ByVal aOriginalCommunicator As CDtmCommunicator)
        ' just copy the original reference
        m_Communicator = aOriginalCommunicator.m_Communicator
        ' The flag holder is taken over from the original rather than created anew, unlike in the
        ' other constructor.
        m_SharedDisturbed = aOriginalCommunicator.m_SharedDisturbed
    End Sub
#End Region

#Region "Communicator functions"
    ''' <summary>
    ''' Translates a runtime connection state into the GUI state; Undefined is the only case that
    ''' also consults the disturbed flag.
    ''' </summary>
    Private Function FDTConnectionToGUIConnection(ByVal aCommState As MIDETRA.DTM.FDT.Runtime.CRTCommunicator.RTCommunicatorCommState) As MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates
        Select Case aCommState
            Case FDT.Runtime.CRTCommunicator.RTCommunicatorCommState.Undefined
                ' Example: with the flag True and an FDT communication object present, Undefined
                ' becomes Kommunikation_Disturbed; with no FDT object the same state stays
                ' Undefined.
                If SharedDisturbed AndAlso IsFdtCommunication Then
                    Return MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates.Kommunikation_Disturbed
                Else
                    Return MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates.Undefined
                End If
            Case FDT.Runtime.CRTCommunicator.RTCommunicatorCommState.Connected
                Return MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates.Online
            Case FDT.Runtime.CRTCommunicator.RTCommunicatorCommState.Disturbed
                Return MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates.Kommunikation_Disturbed
            Case FDT.Runtime.CRTCommunicator.RTCommunicatorCommState.Disconnected
                Return MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates.Offline
            Case FDT.Runtime.CRTCommunicator.RTCommunicatorCommState.Connecting
                Return MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates.Connecting
            Case FDT.Runtime.CRTCommunicator.RTCommunicatorCommState.Disconnecting
                Return MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates.Disconnecting
            Case Else
                ' Nothing here is the zero value of ConnectionStates, so an unknown runtime state
                ' comes back as whichever member has the value 0.
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Maps the runtime busy flag to the GUI progress enumeration: True gives
    ''' DataExchange_InProgress and False gives NONE_InProgress.
    ''' </summary>
    Private Shared Function FDTCommInProgressToGUICommInProgress( _
            ByVal aCommunicationIsActive As Boolean _
            ) As MIDETRA.DTM.GUI.Interface.Remoting.CommunicationInProgressStates
        If (aCommunicationIsActive) Then
            Return GUI.Interface.Remoting.CommunicationInProgressStates.DataExchange_InProgress
        Else
            Return GUI.Interface.Remoting.CommunicationInProgressStates.NONE_InProgress
        End If
    End Function
#End Region

#Region "Interface functions"

    Public ReadOnly Property CommState() As MIDETRA.DTM.GUI.Interface.Remoting.ConnectionStates Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUICommunicator.CommState
        Get
            'command hostory: disturbed is set if a error occurs during send/receive; undisturbed is recognized with next command execution
            If SharedDisturbed AndAlso m_Communicator.CommState = FDT.Runtime.CRTCommunicator.RTCommunicatorCommState.Disconnected Then _
                        SharedDisturbed = False
            ' The flag reset above runs first, so a disconnected communicator is reported as
            ' Offline and the stale flag no longer turns later Undefined states into disturbed
            ' ones.
            Return FDTConnectionToGUIConnection(m_Communicator.CommState)
        End Get
    End Property

    Public ReadOnly Property CommunicationInProgressState() As MIDETRA.DTM.GUI.Interface.Remoting.CommunicationInProgressStates Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUICommunicator.CommunicationInProgressState
        Get
            Return FDTCommInProgressToGUICommInProgress(m_Communicator.CommunicationIsBusy)
        End Get
    End Property

    Public ReadOnly Property IsFdtCommunication() As Boolean Implements GUI.Interface.Remoting.IGUICommunicator.IsFdtCommunication
        Get
            ' return true if there is a FDT communication object present
            Return Not m_Communicator.FdtCommunication Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Applies the same clear-on-Disconnected rule as CommState, so whichever of the two is read
    ''' first after a disconnect resets the flag.
    ''' </summary>
    Public ReadOnly Property Disturbed() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUICommunicator.Disturbed
        Get
            'just return the value. if disconnected, the flag will be reset
            If SharedDisturbed AndAlso m_Communicator.CommState = FDT.Runtime.CRTCommunicator.RTCommunicatorCommState.Disconnected Then _
                SharedDisturbed = False
            Return SharedDisturbed
        End Get
    End Property
    ''' <summary>
    ''' Sets the flag without checking the connection state; it stays set until CommState or
    ''' Disturbed sees Disconnected, or until it is set False here.
    ''' </summary>
    Public Sub SetDisturbed(ByVal abValue As Boolean) Implements IGUICommunicator.SetDisturbed
        SharedDisturbed = abValue
    End Sub

    ''' <summary>
    ''' Returns the runtime communicator's result unchanged; neither opening nor closing touches the
    ''' disturbed flag.
    ''' </summary>
    Public Function OpenConnection() As Boolean Implements GUI.Interface.Remoting.IGUICommunicator.OpenConnection
        Return m_Communicator.OpenConnection()
    End Function

    Public Sub CloseConnection() Implements GUI.Interface.Remoting.IGUICommunicator.CloseConnection
        Call m_Communicator.ReleaseConnection()
    End Sub

    ''' <summary>
    ''' First passes the status code of each transaction in the group to its command, then maps the
    ''' group's last result status onto the command-list result.
    ''' </summary>
    Public Function EvaluateTransactionResults(ByVal aTransGroup As MIDETRA.DTM.FDT.Runtime.CRTTransactionGroup) As MIDETRA.DTM.Model.CommunicationModel.CCommandList.eTransResult
        Dim lDtmCommand As CDtmCommand
        For Each Transaction As FDT.Runtime.CRTTransaction In m_Communicator.GetDataExchangeRequests(aTransGroup.GroupId)
            ' CType throws InvalidCastException if a transaction's command is not a CDtmCommand,
            ' and that stops evaluation of the remaining transactions.
            lDtmCommand = CType(Transaction.Command, Global.MIDETRA.DTM.DeviceDTM.Business.CDtmCommand)
            lDtmCommand.EvaluateTransactionStatusCode(Transaction.StatusCode)
        Next
        Dim lTransResult As Model.CommunicationModel.CCommandList.eTransResult
        ' Stays Undefined for any group status other than Done, Error or Disturbed.
        lTransResult = Model.CommunicationModel.CCommandList.eTransResult.Undefined
        Select Case aTransGroup.LastResultStatus
            Case MIDETRA.DTM.FDT.Runtime.CRTTransactionGroup.RTTransactionGroupStatus.Done
                lTransResult = Model.CommunicationModel.CCommandList.eTransResult.Done
            Case MIDETRA.DTM.FDT.Runtime.CRTTransactionGroup.RTTransactionGroupStatus.Error
                lTransResult = Model.CommunicationModel.CCommandList.eTransResult.Error
            Case MIDETRA.DTM.FDT.Runtime.CRTTransactionGroup.RTTransactionGroupStatus.Disturbed
                lTransResult = Model.CommunicationModel.CCommandList.eTransResult.Disturbed
        End Select
        Return lTransResult
    End Function

#End Region

End Class
