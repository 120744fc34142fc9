Option Strict On

Imports LANTAVIA.Libraries
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.ProcessModel
Imports LANTAVIA.Libraries.VirtDatabase
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.DataModel
Namespace Model.CommunicationModel.Hart

    ''' <summary>
    ''' This class extends the CZenvitecMainTable/CCommMainTable
    ''' class that provides a common access to the "Main" table
    ''' of the specific Communication Module schema (cm file).
    ''' </summary>
    Public Class CHartMainTable
        Inherits CZenvitecComMainTable

#Region "Private Constants"
        ''' <summary>
        ''' Key looked up in the main table; its name is both the parameter of the pseudo command
        ''' and the server key of its trans id.
        ''' </summary>
        Private Const DEVICESTATUS As String = "DEVICE_STATUS"
        ''' <summary>
        ''' Key looked up in the main table; its name is the id of the default command that must
        ''' already be in the command list.
        ''' </summary>
        Private Const DEVICESTATUSCOMMAND As String = "DEVICE_STATUS_COMMAND"

#End Region

#Region "Constructor"

        Public Sub New()
            MyBase.New()
        End Sub

#End Region

#Region "Public Properties"

        ''' <summary>
        ''' An empty result means no device status is configured, and Create then adds no pseudo
        ''' command.
        ''' </summary>
        Public Function GetDeviceStatus() As String
            Return GetNameOfType(DEVICESTATUS)
        End Function

        Public Function GetDeviceStatusCommandId() As String
            Return GetNameOfType(DEVICESTATUSCOMMAND)
        End Function

#End Region

    End Class


    ''' <summary>
    ''' This class represents the class which will control the device status
    ''' It will query the status using a command to the device (reading DD communication item
    ''' tagged with StatusMonitoring).
    ''' </summary>
    ''' <remarks>Implementation details :
    ''' by default
    ''' 	  -- the connected pseudo command MUST be included in the default command list
    '''      -- the result of the MULTI commands execution (must be of type (CCommand.etMULTI, etREAD)) will be mentionned with the CCommandList.IsMixed() property
    '''         by the command which makes the execution of the commands in the Communication Module (see CCommunicationModule.GetMultiCommands function)
    '''      -- the transId for the pseudo commands MUST be recognized as a pseudo transid
    '''      ==> when a read command is executed, the CCommandList.IsMixed() return True --> stopcomunicate behaviour has to be defined (see below) ; the devicestatuscommand is not substituted.
    '''      ==> when a write command is executed, no connected pseudo command id executed.
    '''     CCommmunicationModule.StopCommunicate() function is called with the multi commands.
    '''      By default == .StopCommunicate() is NOT implemented
    '''      STOPCOMMUNICATE is implemented (see CZenvitec-specific comm plugins) so that it fills the pseudo command datas with the "synchronized" data
    '''      This stopcommunicate will then be called depending on the DevStatus cyclic CPC profile try.</remarks>
    Public Class CHartDeviceStatusCommand
        Inherits CZenvitecCommand


#Region "Constructor"
        Sub New()
            MyBase.New()
        End Sub
        Protected Sub New(ByVal aCommand As CHartDeviceStatusCommand)
            MyBase.New(aCommand)
        End Sub
#End Region

#Region "Public Function"

        ''' <summary>
        ''' This class lets GetMultiCommands and StopCommunicate pick the pseudo command out of a
        ''' mixed list.
        ''' </summary>
        Public Overrides ReadOnly Property [Class]() As CCommand.eClass
            Get
                Return CCommand.eClass.eDeviceStatus
            End Get
        End Property

        ''' <summary>
        ''' Success is reported only when Status is the shared Exemplar instance, which
        ''' StopCommunicate assigns. Any other status object gives Empty, even one that also means
        ''' success.
        ''' </summary>
        Public Overrides ReadOnly Property ResponseCode() As CResponseCode
            Get
                If MyBase.Status Is CSucceededCommandStatus.Exemplar Then
                    Return New CResponseCode(CProcessTagErrorCode.SuccessCode)
                End If
                Return CResponseCode.Empty
            End Get
        End Property

        ''' <summary>
        ''' Clones through the protected copy constructor so the copy keeps this type and its
        ''' eDeviceStatus class.
        ''' </summary>
        Public Overrides Function ParamClone() As CCommand
            Return New CHartDeviceStatusCommand(Me)
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Class for Hart Communication Module
    ''' </summary>
    ''' <remarks></remarks>
    Public Class CHartCommunicationModule
        Inherits CZenvitecCommunicationModule

#Region "Private Constants"

        Private Const CMDHARTDEVICESTATUS As String = "CMD_HART_DEVICE_STATUS"

#End Region

#Region "Private variables"
        Private m_DevStatusTransId As IProcessTransId = Nothing
        Private m_DevStatusDefaultCmd As CCommand = Nothing
        Private m_PseudoCommands As CCommandList = Nothing
#End Region

#Region "Constructor"

        Protected Sub New(ByVal aEventLog As IEventLog)
            MyBase.New(aEventLog)
        End Sub

#End Region

#Region "Overridden Methods"

        ''' <summary>
        ''' Only ServerKey is compared. While Create has not set the device status trans id, nothing
        ''' is pseudo.
        ''' </summary>
        Protected Overrides Function IsPseudo(ByVal aTransId As IProcessTransId) As Boolean
            Dim bIsPseudo As Boolean = (Not ((m_DevStatusTransId Is Nothing)) AndAlso m_DevStatusTransId.ServerKey = aTransId.ServerKey)
            Return bIsPseudo
        End Function

        ''' <summary>
        ''' aType is not used. The stored pseudo list comes back only when every trans id is pseudo.
        ''' An empty list, or any ordinary trans id, gives a new empty eOneClass list. The stored
        ''' list is the same instance on every call.
        ''' </summary>
        Protected Overrides Function GetPseudoCommands(ByVal aTransIdList As CProcessTransIdList, ByVal aType As CCommand.eType) As CCommandList
            Dim defaultList As New CCommandList(CCommandList.eType.eOneClass)
            'Parametres null ?

            If m_PseudoCommands Is Nothing OrElse aTransIdList.Count = 0 Then
                Return defaultList
            End If

            Dim i As Integer = 0
            For i = 0 To aTransIdList.Count - 1
                If Not Me.IsPseudo(aTransIdList.Item(i)) Then
                    Return defaultList
                End If
            Next
            Return m_PseudoCommands

        End Function

#End Region

#Region "Public Class Method - extension of IBase"

        Public Overloads Shared Function Create(ByVal aEventLog As LANTAVIA.Libraries.EventLog.IEventLog) As CZenvitecCommunicationModule
            Return New CHartCommunicationModule(aEventLog)
        End Function 'Create

#End Region

#Region "Public Method - extension of IBase"

        ''' <summary>
        ''' The base Create must succeed first, because the device status setup reads
        ''' MyBase.CommandList.
        ''' </summary>
        Public Overloads Overrides Function Create(ByVal aComBase As CCommunicationBase) As Boolean
            'Arguments already tested by the CZenvitecCommunicationModule.Create function
            If MyBase.Create(aComBase) = False Then
                Return False
            End If

            Dim comBase As CZenvitecCommunicationBase = CType(aComBase, CZenvitecCommunicationBase)
            Dim mainTable As New CHartMainTable
            ' If main table open fails, then always return true.
            If mainTable.Open(comBase.ModelDatabase) = False Then
                ' A model without a readable main table still counts as created, only without
                ' device status monitoring.
                Return True
            End If
            If mainTable.GetDeviceStatus() <> String.Empty Then 'It is mandated that the command to be synchronized is a single command (CIO)
                Dim cmdList As CCommandList = MyBase.CommandList
                Dim idx As Integer = cmdList.Find(mainTable.GetDeviceStatusCommandId())
                ' The connected default command must already be in the command list. Otherwise the
                ' whole Create fails.
                If idx = -1 Then 'According to actual specification; the connected pseudo command MUST be in the default commands list
                    Return False
                End If
                Dim cmdDesc As New CHartCommandDesc(comBase.ModelDatabase)
                ' Registers a new pull command with one UI8 byte-array parameter named after the
                ' device status. An empty id means the row could not be added.
                Dim cmdId As String = cmdDesc.[New](CMDHARTDEVICESTATUS, CCommand.eType.ePull)
                If cmdId = String.Empty Then Return False
                If Not cmdDesc.AddCmdParameter(mainTable.GetDeviceStatus, CCommandDataType.eDataType.eByteArrayUI8) Then Return False

                Dim aCommand As New CHartDeviceStatusCommand()
                If aCommand.Create(aComBase, cmdId) = False Then Return False
                'Assignment of new fields
                m_PseudoCommands = New CCommandList(CCommandList.eType.eSeparated)
                m_PseudoCommands.Add(aCommand)

                ' The trans id's server key is the device status name, which is what IsPseudo
                ' compares against.
                m_DevStatusTransId = CSDCTransId.CreateFromServerKey(mainTable.GetDeviceStatus)
                ' Kept so GetMultiCommands can add a real device read when only pseudo commands
                ' were asked for.
                m_DevStatusDefaultCmd = cmdList.Me(idx)
            End If
            Return True
        End Function 'Create

        ''' <summary>
        ''' Creates the command list for resulting in MULTI READ commands
        ''' </summary>
        ''' <param name="aTransIdList">list of transids to create the commands of</param>
        ''' <param name="aType">type ALL or READ of the commands</param>
        '''<returns>with the default method, the number ofMULTI commands are created :
        ''' if those MULTI commands allow to perform the READ commands for all the
        ''' transids (so their previous values are refreshed) then these MULTI commands
        ''' are returned.
        ''' Otherwise, each transid is associated to its own READ command, which does
        ''' not support the reading of previous values
        ''' In case of CPC profile reliing on previous values refreshed (like DevStatusCommand)
        ''' then a specific CommunicationModule (as this one) can overload this method
        ''' in order to create at least one MULTI READ command.
        ''' By default if number of commands is == 1 ; no next step/approach is evaluated.
        ''' It means that the other commands (Me.GetCommands([]) will have to be returned NULL.
        ''' Otherwise the algorithm evaluates the best supported command.
        ''' </returns>
        ''' <remarks></remarks>
        Public Overloads Overrides Function GetMultiCommands(ByVal aTransIdList As CProcessTransIdList, ByVal aType As CCommand.eType) As CCommandList
            ' If the base result holds device status commands of aType but no ordinary command,
            ' the stored default command is added as its own eCommand group. This gives
            ' StopCommunicate a real reply to take the status byte from. With no device status
            ' command, or with at least one ordinary command, the base result is returned
            ' unchanged.
            Dim cmdList As CCommandList = MyBase.GetMultiCommands(aTransIdList, aType)

            Dim cmdListOfOneClass As CCommandList
            Dim nCount As Integer = cmdList.GetCountOf(CCommand.eClass.eDeviceStatus, aType)
            If nCount = 0 Then Return cmdList
            nCount = cmdList.GetCountOf(CCommand.eClass.eCommand, aType)
            If nCount > 0 Then Return cmdList
            cmdListOfOneClass = New CCommandList(CCommandList.eType.eOneClass)
            cmdListOfOneClass.Add(m_DevStatusDefaultCmd)
            cmdList.Add(CCommand.eClass.eCommand, cmdListOfOneClass)
            Return cmdList
        End Function

        ''' <summary>
        ''' Does nothing and reports True when no device status is configured or the list is not
        ''' mixed. Otherwise it needs at least one ordinary command and exactly one device status
        ''' command, else False. The DeviceStatus byte of the last ordinary command's status becomes
        ''' the pseudo command's value under the device status trans id. The pseudo command is then
        ''' marked with the succeeded Exemplar, which its ResponseCode checks for.
        ''' </summary>
        Public Overrides Function StopCommunicate(ByVal aCommandList As CCommandList) As Boolean
            If (m_DevStatusTransId Is Nothing) OrElse Not aCommandList.IsMixed Then
                Return True
            End If

            If aCommandList.Count < 2 Then
                Return False
            End If
            Dim cmdListOfOneClass As CCommandList = aCommandList.GetCommands(CCommand.eClass.eCommand)
            Dim cmdListOfOneClass2 As CCommandList = aCommandList.GetCommands(CCommand.eClass.eDeviceStatus)

            If cmdListOfOneClass Is Nothing OrElse cmdListOfOneClass2 Is Nothing Then
                Return False
            End If
            If cmdListOfOneClass.Count = 0 OrElse cmdListOfOneClass2.Count <> 1 Then
                Return False
            End If

            Dim aCmd As CCommand = CType(cmdListOfOneClass.Me(cmdListOfOneClass.Count - 1), CCommand)
            Dim aStatus As CCommandStatus = aCmd.Status
            aCmd = CType(cmdListOfOneClass2.Me(0), CCommand)
            aCmd.SetValue(m_DevStatusTransId, New CProcessValue(aStatus.DeviceStatus, TypeCode.Byte))
            aCmd.Status = CSucceededCommandStatus.Exemplar

            Return True
        End Function

#End Region

    End Class


    ''' <summary>
    ''' Class for Hart Communication Base
    ''' </summary>
    ''' <remarks></remarks>
    Public Class CHartCommunicationBase
        Inherits CZenvitecCommunicationBase

#Region "Constructor"

        Protected Sub New(ByVal aDatabase As CZenvitecModelDatabase, ByVal astrFileName As String, ByVal astrProtocol As String)
            MyBase.New(aDatabase, astrFileName, astrProtocol)
        End Sub

#End Region

#Region "Public Class Method - extension of IBase"

        Public Overloads Shared Function Create(ByVal aDatabase As CZenvitecModelDatabase, ByVal astrFileName As String, ByVal astrProtocol As String) As CZenvitecCommunicationBase
            Return New CHartCommunicationBase(aDatabase, astrFileName, astrProtocol)
        End Function 'Create

#End Region

#Region "Public Method - extension of IBase"

        ''' <summary>
        ''' Tables and descriptors built here use the HART-specific subclasses, which know the
        ''' "Pseudo" command number and the HART date type.
        ''' </summary>
        Public Overrides Function CreateCommandTable() As CCommandTable
            CreateCommandTable = New CHartCommandTable(m_ModelDatabase)
        End Function

        Public Overrides Function CreateCommandDesc() As CCommandDesc
            CreateCommandDesc = New CHartCommandDesc(m_ModelDatabase)
        End Function

#End Region

#Region "Properties"
        ''' <summary>
        ''' Fixed to False for HART.
        ''' </summary>
        Public Overrides ReadOnly Property IsSupportReadWrite() As Boolean
            Get
                Return False
            End Get
        End Property
#End Region

    End Class


    Public Class CHartCommandTable
        Inherits CZenvitecCommandTable

#Region "Local Constants"

        Private Const CMDNR As String = "CmdNr"
        Private Const PSEUDO As String = "Pseudo"

#End Region

#Region "Constructors"

        Protected Sub New(ByVal aDatabase As CZenvitecDatabase, ByVal aTable As CZenvitecTable)
            MyBase.New(aDatabase, aTable)
        End Sub

        Public Sub New(ByVal aDatabase As CZenvitecDatabase)
            MyBase.New(aDatabase)
        End Sub

        Public Sub New(ByVal aDatabase As CZenvitecModelDatabase)
            MyBase.New(aDatabase.Database)
        End Sub

#End Region

#Region "Methods"

        Protected Overrides Function Create(ByVal aDatabase As CZenvitecDatabase, ByVal aTable As CZenvitecTable) As CZenvitecCommandTable
            Return New CHartCommandTable(aDatabase, aTable)
        End Function

        ''' <summary>
        ''' A pseudo command has no real HART command number, so CmdNr is filled with the marker
        ''' "Pseudo". Returns an empty string when the row could not be added.
        ''' </summary>
        Public Overrides Function Add(ByVal astrName As String, ByVal aType As CCommand.eType) As String

            Dim strId As String = CZenvitecTable.GetUniqueID(m_CommandsTable)
            Dim astrColumn() As String = {"ID", CMDNR, "Details", "CmdType"}
            Dim astrValue() As String = {strId, PSEUDO, astrName, TypeToString(aType)}

            If m_CommandsTable.AddRow(astrColumn, astrValue) Then
                Return strId
            End If
            Return String.Empty
        End Function
#End Region

#Region "Properties"

        ''' <summary>
        ''' Only row 0 is read. "Pseudo" is mapped to "0", so a pseudo command still yields a valid
        ''' address. Any other non-numeric text yields an invalid address.
        ''' </summary>
        Public Overrides ReadOnly Property Address() As CCommandAddress
            Get
                Dim strAddress As String = m_CommandsTable.GetItemString(0, CMDNR)
                If strAddress = PSEUDO Then
                    strAddress = "0"
                End If

                Return (New CHartAddress(strAddress))
            End Get
        End Property

#End Region

    End Class


    Public Class CHartCmdStatus
        Inherits CCommandStatus

#Region "Private velues"

        Private m_nCommunicationStatus As Byte = 0
        Private m_nCommandResponse As Byte = 0
        Private m_nDeviceStatus As Byte = 0

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Constructor for a failed exchange. No response data is flagged, and the device and
        ''' response bytes stay 0.
        ''' </summary>
        Public Sub New(ByVal aCommError As Integer, ByVal aCommErrorText As String, ByVal aErrorCode() As Byte)
            MyBase.New(False)
            Try
                MyBase.m_CommunicationError = aCommError
                MyBase.m_CommunicationErrorText = aCommErrorText
                MyBase.m_ProtocolError = aErrorCode
            Catch ex As Exception
            End Try
        End Sub


        ''' <summary>
        ''' The command response byte also becomes the only response code. For example,
        ''' commandResponse 5 gives response codes {5}.
        ''' </summary>
        Public Sub New(ByVal aCommunicationStatus As Byte, ByVal aCommandResponse As Byte, ByVal aDeviceStatus As Byte, ByVal aHasResponseData As Boolean)
            MyBase.New(aHasResponseData)

            Me.m_nCommunicationStatus = aCommunicationStatus
            Me.m_nCommandResponse = aCommandResponse
            Dim byteArr() As Byte = {CType(Me.m_nCommandResponse, Byte)}
            MyBase.m_RespCodes = byteArr
            Me.m_nDeviceStatus = aDeviceStatus
        End Sub

#End Region

#Region "Overridable Function"

        ''' <summary>
        ''' A new one-byte array {0} on each call, so callers may change it.
        ''' </summary>
        Protected Overrides ReadOnly Property DefaultRespCode() As Byte()
            Get
                Return (New Byte() {0})
            End Get
        End Property

#End Region

#Region "Properties"

        Public ReadOnly Property CommunicationStatus() As Byte
            Get
                Return Me.m_nCommunicationStatus
            End Get
        End Property

        Public ReadOnly Property CommandResponse() As Byte
            Get
                Return Me.m_nCommandResponse
            End Get
        End Property

        Public Overrides ReadOnly Property DeviceStatus() As Byte
            Get
                Return Me.m_nDeviceStatus
            End Get
        End Property

#End Region

    End Class


    ''' <summary>
    ''' Class for Hart Command Desc
    ''' </summary>
    ''' <remarks></remarks>
    Public Class CHartCommandDesc
        Inherits CZenvitecCommandDesc

#Region "local constants"

        Protected Const HART_DATE As String = "HART_DATE"

        ''' <summary>
        ''' A HART_DATE value takes three bytes.
        ''' </summary>
        Private Const SIZEOF_DATE As Integer = 3

#End Region

#Region "local table for the data types used in the file"
        ''' <summary>
        ''' Maps the HART_DATE type name onto the generic eTimeOfDay data type.
        ''' </summary>
        Private Shared m_SpecificTypeTable() As TTypeTableItem = _
            {New TTypeTableItem(HART_DATE, CCommandDataType.eDataType.eTimeOfDay)}

#End Region

#Region "local table for all data types"

        ''' <summary>
        ''' Shared by all instances and built on the first TypeTable access. Base entries come
        ''' first, then the HART-specific ones. For example, 10 base entries give 11, with HART_DATE
        ''' at index 10.
        ''' </summary>
        Private Shared m_TypeTable() As TTypeTableItem = Nothing

#End Region

#Region "Constructors"

        Sub New(ByVal aDatabase As CZenvitecModelDatabase)
            MyBase.New(aDatabase.Database)
        End Sub 'New
        Sub New()
        End Sub

#End Region

#Region "Methods"

        Protected Overloads Overrides Function IsDate(ByVal astrDataType As String) As Boolean
            IsDate = (astrDataType = HART_DATE)
        End Function 'IsDate


        ''' <summary>
        ''' Only HART_DATE has a fixed size here. Every other type name gives -1.
        ''' </summary>
        Protected Overrides Function GetSizeOf(ByVal astrDataType As String) As Integer
            If IsDate(astrDataType) Then
                Return SIZEOF_DATE
            End If
            Return -1
        End Function 'GetSizeOf

#End Region

#Region "Command table reference"

        Public Overrides Function GetCommandTable() As CZenvitecCommandTable
            Return New CHartCommandTable(m_Database)
        End Function

#End Region

#Region "SupportedCommands"

        Protected Overloads Overrides ReadOnly Property TypeTable() As TTypeTableItem()
            Get
                If Not m_TypeTable Is Nothing Then
                    Return m_TypeTable
                End If

                Dim astrTypeTable() As TTypeTableItem = MyBase.TypeTable
                ReDim m_TypeTable(astrTypeTable.Length + m_SpecificTypeTable.Length - 1)
                astrTypeTable.CopyTo(m_TypeTable, 0)
                m_SpecificTypeTable.CopyTo(m_TypeTable, astrTypeTable.Length)
                Return m_TypeTable
            End Get
        End Property

#End Region

    End Class


    ''' <summary>
    ''' Holds a HART command number as a Short, so unparsable and out-of-range text can be told
    ''' apart from 0 to 255.
    ''' </summary>
    Public Class CHartAddress
        Inherits CCommandAddress

#Region "Local Constants"

        Public Const INVALID As Short = -1

#End Region

#Region "Local Values"

        Private m_nCmdNr As Short = INVALID

#End Region

#Region "Constructors"

        ''' <summary>
        ''' If the text does not parse as a Short, the number stays INVALID (-1). For example,
        ''' "70000" gives -1, while "300" parses but is not valid.
        ''' </summary>
        Public Sub New(ByVal astrCmdNr As String)
            MyBase.New()

            Try
                m_nCmdNr = Short.Parse(astrCmdNr)
            Catch ex As Exception
            End Try
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Check IsValid first. CType from Short to Byte raises an overflow for -1 or anything
        ''' above 255, unless integer overflow checks are turned off.
        ''' </summary>
        Public ReadOnly Property CommandNumber() As Byte
            Get
                Return CType(m_nCmdNr, Byte)
            End Get
        End Property

#End Region

#Region "Overridable Properties"

        Public Overrides ReadOnly Property IsValid() As Boolean
            Get
                ' Valid only from 0 to 255, the range of one command byte.
                If (m_nCmdNr < 0) OrElse (m_nCmdNr > Byte.MaxValue) Then
                    Return False
                End If
                Return True
            End Get
        End Property

#End Region

#Region "Overridable Methods"

        ''' <summary>
        ''' An invalid address prints as "-1".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return m_nCmdNr.ToString()
        End Function

#End Region

    End Class

End Namespace
