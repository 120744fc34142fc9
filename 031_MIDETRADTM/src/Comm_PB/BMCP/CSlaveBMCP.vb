Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text

Namespace Global.RENLENIX.Comm_PB.BMCP
''' <summary>
''' The bus master configuration part (BMCP) of a PROFIBUS DP slave: its parameter set as the
''' hex text the DTM keeps in its BMCP parameter. All numbers are most significant byte first;
''' each length counts its own two bytes.
''' <code>
''' Slave_Para_Len (2)  length of the whole set
''' Sl_Flag, Slave_Type, Max_Diag_Data_Len, Max_Alarm_Len, Max_Channel_Data_Len,
''' Diag_Update_Delay, Alarm_Mode, Add_Sl_Flag (1 each), C1_Timeout (2)
''' Prm_Data_Len (2)    Station_Status, WD_Fact_1, WD_Fact_2, Min_Tsdr (1 each), Ident_Number (2),
'''                     Group_Ident, DPV1_Status_1, DPV1_Status_2, DPV1_Status_3 (1 each),
'''                     User_Prm_Data, Ext_Prm_Data
''' Cfg_Data_Len (2)    the modules' configuration codes one after the other
''' Add_Tab_Len (2)     Add_Tab
''' Slave_User_Data_Len (2) Slave_User_Data
''' </code>
''' The modules (slots from 1) are known by the module types registered with AddModuleType;
''' SetBMCP splits the configuration data into them.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CSlaveBMCP

    Private Const FIXED_PARA_LEN As Integer = 10
    Private Const FIXED_PRM_LEN As Integer = 10

    Private Class TModuleType
        Public ID As String
        Public Code As Byte()
        Public TypeD As String
    End Class

    Private ReadOnly m_bThrowOnError As Boolean
    Private ReadOnly m_ModuleTypes As New List(Of TModuleType)
    Private ReadOnly m_Modules As New List(Of TModuleType)

    Private m_SlFlag As Byte() = {0}
    Private m_SlaveType As Byte() = {0}
    Private m_MaxDiagDataLen As Byte() = {0}
    Private m_MaxAlarmLen As Byte() = {0}
    Private m_MaxChannelDataLen As Byte() = {0}
    Private m_DiagUpdateDelay As Byte() = {0}
    Private m_AlarmMode As Byte() = {0}
    Private m_AddSlFlag As Byte() = {0}
    Private m_C1Timeout As Byte() = {0, 0}
    Private m_StationStatus As Byte() = {0}
    Private m_WDFact1 As Byte() = {0}
    Private m_WDFact2 As Byte() = {0}
    Private m_MinTsdr As Byte() = {0}
    Private m_IdentNumber As Byte() = {0, 0}
    Private m_GroupIdent As Byte() = {0}
    Private m_DPV1Status1 As Byte() = {0}
    Private m_DPV1Status2 As Byte() = {0}
    Private m_DPV1Status3 As Byte() = {0}
    Private m_UserPrmData As Byte() = {}
    Private m_ExtPrmData As Byte() = {}
    Private m_AddTab As Byte() = {}
    Private m_SlaveUserData As Byte() = {}

    ''' <summary>
    ''' abThrowOnError: invalid hex text, values of the wrong size and unknown module types throw
    ''' instead of being refused (False from the methods, no change from the setters).
    ''' </summary>
    Public Sub New(ByVal abThrowOnError As Boolean)
        m_bThrowOnError = abThrowOnError
    End Sub

#Region "Hex text"

    Private Shared Function TryParseHex(ByVal aHex As String, ByRef aBytes As Byte()) As Boolean
        If aHex Is Nothing Then Return False
        Dim Digits As New StringBuilder()
        For Each C As Char In aHex
            If Not Char.IsWhiteSpace(C) Then Digits.Append(C)
        Next
        If Digits.Length Mod 2 <> 0 Then Return False
        Dim Bytes(Digits.Length \ 2 - 1) As Byte
        For i As Integer = 0 To Bytes.Length - 1
            If Not Byte.TryParse(Digits.ToString(i * 2, 2), NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture, Bytes(i)) Then Return False
        Next
        aBytes = Bytes
        Return True
    End Function

    Private Shared Function ToHex(ByVal aBytes As Byte()) As String
        Dim Hex As New StringBuilder(aBytes.Length * 2)
        For Each B As Byte In aBytes
            Hex.Append(B.ToString("X2", CultureInfo.InvariantCulture))
        Next
        Return Hex.ToString()
    End Function

    Private Function Refuse(ByVal aMessage As String) As Boolean
        If m_bThrowOnError Then Throw New ArgumentException(aMessage)
        Return False
    End Function

    ''' <summary>Sets a field of fixed size from hex text; a wrong size is refused.</summary>
    Private Sub SetFixed(ByRef aField As Byte(), ByVal aHex As String, ByVal aName As String)
        Dim Bytes As Byte() = Nothing
        If Not TryParseHex(aHex, Bytes) OrElse Bytes.Length <> aField.Length Then
            Refuse(String.Format("Invalid value '{0}' for {1} ({2} byte(s) in hex).", aHex, aName, aField.Length))
            Return
        End If
        aField = Bytes
    End Sub

    ''' <summary>Sets a field of any size from hex text.</summary>
    Private Sub SetVariable(ByRef aField As Byte(), ByVal aHex As String, ByVal aName As String)
        Dim Bytes As Byte() = Nothing
        If Not TryParseHex(aHex, Bytes) Then
            Refuse(String.Format("Invalid value '{0}' for {1}.", aHex, aName))
            Return
        End If
        aField = Bytes
    End Sub

#End Region

#Region "Parameter set values (hex text)"

    Public Property Std_Sl_Flag() As String
        Get
            Return ToHex(m_SlFlag)
        End Get
        Set(ByVal value As String)
            SetFixed(m_SlFlag, value, "Sl_Flag")
        End Set
    End Property

    Public Property Std_Slave_Type() As String
        Get
            Return ToHex(m_SlaveType)
        End Get
        Set(ByVal value As String)
            SetFixed(m_SlaveType, value, "Slave_Type")
        End Set
    End Property

    Public Property Std_Max_Diag_Data_Len() As String
        Get
            Return ToHex(m_MaxDiagDataLen)
        End Get
        Set(ByVal value As String)
            SetFixed(m_MaxDiagDataLen, value, "Max_Diag_Data_Len")
        End Set
    End Property

    Public Property Std_Max_Alarm_Len() As String
        Get
            Return ToHex(m_MaxAlarmLen)
        End Get
        Set(ByVal value As String)
            SetFixed(m_MaxAlarmLen, value, "Max_Alarm_Len")
        End Set
    End Property

    Public Property Std_Max_Channel_Data_Len() As String
        Get
            Return ToHex(m_MaxChannelDataLen)
        End Get
        Set(ByVal value As String)
            SetFixed(m_MaxChannelDataLen, value, "Max_Channel_Data_Len")
        End Set
    End Property

    Public Property Std_Diag_Update_Delay() As String
        Get
            Return ToHex(m_DiagUpdateDelay)
        End Get
        Set(ByVal value As String)
            SetFixed(m_DiagUpdateDelay, value, "Diag_Update_Delay")
        End Set
    End Property

    Public Property Std_Alarm_Mode() As String
        Get
            Return ToHex(m_AlarmMode)
        End Get
        Set(ByVal value As String)
            SetFixed(m_AlarmMode, value, "Alarm_Mode")
        End Set
    End Property

    Public Property Std_Add_Sl_Flag() As String
        Get
            Return ToHex(m_AddSlFlag)
        End Get
        Set(ByVal value As String)
            SetFixed(m_AddSlFlag, value, "Add_Sl_Flag")
        End Set
    End Property

    Public Property Std_C1_Timeout() As String
        Get
            Return ToHex(m_C1Timeout)
        End Get
        Set(ByVal value As String)
            SetFixed(m_C1Timeout, value, "C1_Timeout")
        End Set
    End Property

    Public Property Prm_Station_Status() As String
        Get
            Return ToHex(m_StationStatus)
        End Get
        Set(ByVal value As String)
            SetFixed(m_StationStatus, value, "Station_Status")
        End Set
    End Property

    Public Property Prm_WD_Fact_1() As String
        Get
            Return ToHex(m_WDFact1)
        End Get
        Set(ByVal value As String)
            SetFixed(m_WDFact1, value, "WD_Fact_1")
        End Set
    End Property

    Public Property Prm_WD_Fact_2() As String
        Get
            Return ToHex(m_WDFact2)
        End Get
        Set(ByVal value As String)
            SetFixed(m_WDFact2, value, "WD_Fact_2")
        End Set
    End Property

    Public Property Prm_Min_Tsdr() As String
        Get
            Return ToHex(m_MinTsdr)
        End Get
        Set(ByVal value As String)
            SetFixed(m_MinTsdr, value, "Min_Tsdr")
        End Set
    End Property

    Public Property Prm_Ident_Number() As String
        Get
            Return ToHex(m_IdentNumber)
        End Get
        Set(ByVal value As String)
            SetFixed(m_IdentNumber, value, "Ident_Number")
        End Set
    End Property

    Public Property Prm_Group_Ident() As String
        Get
            Return ToHex(m_GroupIdent)
        End Get
        Set(ByVal value As String)
            SetFixed(m_GroupIdent, value, "Group_Ident")
        End Set
    End Property

    Public Property Prm_DPV1_Status_1() As String
        Get
            Return ToHex(m_DPV1Status1)
        End Get
        Set(ByVal value As String)
            SetFixed(m_DPV1Status1, value, "DPV1_Status_1")
        End Set
    End Property

    Public Property Prm_DPV1_Status_2() As String
        Get
            Return ToHex(m_DPV1Status2)
        End Get
        Set(ByVal value As String)
            SetFixed(m_DPV1Status2, value, "DPV1_Status_2")
        End Set
    End Property

    Public Property Prm_DPV1_Status_3() As String
        Get
            Return ToHex(m_DPV1Status3)
        End Get
        Set(ByVal value As String)
            SetFixed(m_DPV1Status3, value, "DPV1_Status_3")
        End Set
    End Property

    Public Property Prm_User_Prm_Data() As String
        Get
            Return ToHex(m_UserPrmData)
        End Get
        Set(ByVal value As String)
            SetVariable(m_UserPrmData, value, "User_Prm_Data")
        End Set
    End Property

    Public Property Ext_Prm_Data() As String
        Get
            Return ToHex(m_ExtPrmData)
        End Get
        Set(ByVal value As String)
            SetVariable(m_ExtPrmData, value, "Ext_Prm_Data")
        End Set
    End Property

    Public Property Add_Tab() As String
        Get
            Return ToHex(m_AddTab)
        End Get
        Set(ByVal value As String)
            SetVariable(m_AddTab, value, "Add_Tab")
        End Set
    End Property

    Public Property Slave_User_Data() As String
        Get
            Return ToHex(m_SlaveUserData)
        End Get
        Set(ByVal value As String)
            SetVariable(m_SlaveUserData, value, "Slave_User_Data")
        End Set
    End Property

#End Region

#Region "Module types and modules"

    Private Function FindModuleType(ByVal aID As String) As TModuleType
        For Each ModuleType As TModuleType In m_ModuleTypes
            If String.Compare(ModuleType.ID, aID, StringComparison.OrdinalIgnoreCase) = 0 Then Return ModuleType
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Registers a module type: its id, its configuration code (hex text, one or more bytes) and
    ''' its type description. An id already registered or an invalid code is refused.
    ''' </summary>
    Public Function AddModuleType(ByVal aID As String, ByVal aHexCode As String, ByVal aTypeD As String) As Boolean
        Dim Code As Byte() = Nothing
        If String.IsNullOrEmpty(aID) OrElse FindModuleType(aID) IsNot Nothing Then Return Refuse(String.Format("Module type '{0}' is empty or already known.", aID))
        If Not TryParseHex(aHexCode, Code) OrElse Code.Length = 0 Then Return Refuse(String.Format("Invalid configuration code '{0}' of module type '{1}'.", aHexCode, aID))
        Dim ModuleType As New TModuleType()
        ModuleType.ID = aID
        ModuleType.Code = Code
        ModuleType.TypeD = aTypeD
        m_ModuleTypes.Add(ModuleType)
        Return True
    End Function

    Public Function ModuleTypeExists(ByVal aID As String) As Boolean
        Return FindModuleType(aID) IsNot Nothing
    End Function

    Public Function GetModulesCount() As Integer
        Return m_Modules.Count
    End Function

    ''' <summary>The module type in slot anIndex (from 1); "" for a slot that is not there.</summary>
    Public Function GetModuleTypeID(ByVal anIndex As Integer) As String
        If anIndex < 1 OrElse anIndex > m_Modules.Count Then Return String.Empty
        Return m_Modules(anIndex - 1).ID
    End Function

    ''' <summary>
    ''' Puts a module of a registered type into slot anIndex (from 1); the slot after the last one
    ''' adds a module. Unknown types and slots further on are refused.
    ''' </summary>
    Public Function SetModuleTypeID(ByVal anIndex As Integer, ByVal aID As String) As Boolean
        Dim ModuleType As TModuleType = FindModuleType(aID)
        If ModuleType Is Nothing Then Return Refuse(String.Format("Unknown module type '{0}'.", aID))
        If anIndex < 1 OrElse anIndex > m_Modules.Count + 1 Then Return Refuse(String.Format("No slot {0} for module type '{1}'.", anIndex, aID))
        If anIndex = m_Modules.Count + 1 Then
            m_Modules.Add(ModuleType)
        Else
            m_Modules(anIndex - 1) = ModuleType
        End If
        Return True
    End Function

    ''' <summary>
    ''' Splits configuration data into registered modules, the longest code first where codes
    ''' begin alike. Nothing when the data do not split completely.
    ''' </summary>
    Private Function SplitModules(ByVal aCfgData As Byte()) As List(Of TModuleType)
        Dim Modules As New List(Of TModuleType)
        Dim nPos As Integer = 0
        While nPos < aCfgData.Length
            Dim Found As TModuleType = Nothing
            For Each ModuleType As TModuleType In m_ModuleTypes
                If nPos + ModuleType.Code.Length > aCfgData.Length Then Continue For
                Dim bMatch As Boolean = True
                For i As Integer = 0 To ModuleType.Code.Length - 1
                    If aCfgData(nPos + i) <> ModuleType.Code(i) Then
                        bMatch = False
                        Exit For
                    End If
                Next
                If bMatch AndAlso (Found Is Nothing OrElse ModuleType.Code.Length > Found.Code.Length) Then Found = ModuleType
            Next
            If Found Is Nothing Then Return Nothing
            Modules.Add(Found)
            nPos += Found.Code.Length
        End While
        Return Modules
    End Function

#End Region

#Region "The whole set"

    Private Shared Sub AddWord(ByVal aBytes As List(Of Byte), ByVal anValue As Integer)
        aBytes.Add(CByte((anValue >> 8) And &HFF))
        aBytes.Add(CByte(anValue And &HFF))
    End Sub

    Private Shared Function ReadWord(ByVal aBytes As Byte(), ByVal anPos As Integer) As Integer
        Return (CInt(aBytes(anPos)) << 8) Or aBytes(anPos + 1)
    End Function

    Private Shared Function Slice(ByVal aBytes As Byte(), ByVal anPos As Integer, ByVal anLength As Integer) As Byte()
        Dim Result(anLength - 1) As Byte
        Array.Copy(aBytes, anPos, Result, 0, anLength)
        Return Result
    End Function

    ''' <summary>
    ''' The blocks of a parameter set: False when the lengths do not fit together. aBlocks receives
    ''' the contents of the parameter, configuration, Add_Tab and user data blocks.
    ''' </summary>
    Private Shared Function TrySplit(ByVal aBytes As Byte(), ByRef aBlocks As Byte()()) As Boolean
        If aBytes Is Nothing OrElse aBytes.Length < 2 + FIXED_PARA_LEN + 4 * 2 Then Return False
        If ReadWord(aBytes, 0) <> aBytes.Length Then Return False
        Dim Blocks(3)() As Byte
        Dim nPos As Integer = 2 + FIXED_PARA_LEN
        For i As Integer = 0 To 3
            If nPos + 2 > aBytes.Length Then Return False
            Dim nLen As Integer = ReadWord(aBytes, nPos)
            If nLen < 2 OrElse nPos + nLen > aBytes.Length Then Return False
            Blocks(i) = Slice(aBytes, nPos + 2, nLen - 2)
            nPos += nLen
        Next
        If nPos <> aBytes.Length OrElse Blocks(0).Length < FIXED_PRM_LEN Then Return False
        aBlocks = Blocks
        Return True
    End Function

    ''' <summary>Whether the text is a complete parameter set whose lengths fit together.</summary>
    Public Shared Function IsValidBMCP(ByVal aBMCP As String) As Boolean
        Dim Bytes As Byte() = Nothing
        Dim Blocks As Byte()() = Nothing
        Return TryParseHex(aBMCP, Bytes) AndAlso TrySplit(Bytes, Blocks)
    End Function

    ''' <summary>
    ''' Takes all values and modules from a parameter set. A set that is not valid, or whose
    ''' configuration data are not made of registered module types, is refused and changes nothing.
    ''' </summary>
    Public Function SetBMCP(ByVal aBMCP As String) As Boolean
        Dim Bytes As Byte() = Nothing
        Dim Blocks As Byte()() = Nothing
        If Not TryParseHex(aBMCP, Bytes) OrElse Not TrySplit(Bytes, Blocks) Then Return Refuse(String.Format("Invalid BMCP '{0}'.", aBMCP))
        Dim Modules As List(Of TModuleType) = SplitModules(Blocks(1))
        If Modules Is Nothing Then Return Refuse(String.Format("The configuration data of BMCP '{0}' hold unknown modules.", aBMCP))

        m_SlFlag = Slice(Bytes, 2, 1)
        m_SlaveType = Slice(Bytes, 3, 1)
        m_MaxDiagDataLen = Slice(Bytes, 4, 1)
        m_MaxAlarmLen = Slice(Bytes, 5, 1)
        m_MaxChannelDataLen = Slice(Bytes, 6, 1)
        m_DiagUpdateDelay = Slice(Bytes, 7, 1)
        m_AlarmMode = Slice(Bytes, 8, 1)
        m_AddSlFlag = Slice(Bytes, 9, 1)
        m_C1Timeout = Slice(Bytes, 10, 2)

        Dim Prm As Byte() = Blocks(0)
        m_StationStatus = Slice(Prm, 0, 1)
        m_WDFact1 = Slice(Prm, 1, 1)
        m_WDFact2 = Slice(Prm, 2, 1)
        m_MinTsdr = Slice(Prm, 3, 1)
        m_IdentNumber = Slice(Prm, 4, 2)
        m_GroupIdent = Slice(Prm, 6, 1)
        m_DPV1Status1 = Slice(Prm, 7, 1)
        m_DPV1Status2 = Slice(Prm, 8, 1)
        m_DPV1Status3 = Slice(Prm, 9, 1)
        ' The set does not mark where the user parameters end and the extended ones begin: all
        ' of them are taken as user parameters.
        m_UserPrmData = Slice(Prm, FIXED_PRM_LEN, Prm.Length - FIXED_PRM_LEN)
        m_ExtPrmData = New Byte() {}

        m_Modules.Clear()
        m_Modules.AddRange(Modules)
        m_AddTab = Blocks(2)
        m_SlaveUserData = Blocks(3)
        Return True
    End Function

    ''' <summary>The parameter set as hex text.</summary>
    Public Function GetBMCP() As String
        Dim Bytes As New List(Of Byte)
        AddWord(Bytes, 0)
        For Each Field As Byte() In New Byte()() {m_SlFlag, m_SlaveType, m_MaxDiagDataLen, m_MaxAlarmLen, m_MaxChannelDataLen, m_DiagUpdateDelay, m_AlarmMode, m_AddSlFlag, m_C1Timeout}
            Bytes.AddRange(Field)
        Next

        Dim Prm As New List(Of Byte)
        For Each Field As Byte() In New Byte()() {m_StationStatus, m_WDFact1, m_WDFact2, m_MinTsdr, m_IdentNumber, m_GroupIdent, m_DPV1Status1, m_DPV1Status2, m_DPV1Status3, m_UserPrmData, m_ExtPrmData}
            Prm.AddRange(Field)
        Next
        Dim Cfg As New List(Of Byte)
        For Each ModuleEntry As TModuleType In m_Modules
            Cfg.AddRange(ModuleEntry.Code)
        Next
        For Each Block As Byte() In New Byte()() {Prm.ToArray(), Cfg.ToArray(), m_AddTab, m_SlaveUserData}
            AddWord(Bytes, Block.Length + 2)
            Bytes.AddRange(Block)
        Next

        Dim nLength As Integer = Bytes.Count
        Bytes(0) = CByte((nLength >> 8) And &HFF)
        Bytes(1) = CByte(nLength And &HFF)
        Return ToHex(Bytes.ToArray())
    End Function

#End Region

End Class
End Namespace
