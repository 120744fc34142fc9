' Reads the channel tables: CProfibusChannelTable names a table chosen at construction, keyed by
' the "ID" column. CProfibusIOChannel turns one of its rows into typed fields in Init. Init parses
' the signal type, the DPV1 address bytes, an optional bit length and a comma-separated list of
' module type IDs, which IsActiveFor later searches. Any conversion failure in a row is logged
' against the channel ID and reported as False instead of being thrown.
Imports LANTAVIA.Libraries.VirtDatabase
Imports LANTAVIA.Libraries.EventLog
Imports MIDETRA.DTM.Model.ChannelModel
Imports MIDETRA.DTM.Model.DataModel

Namespace Model.ChannelModel.Profibus

''' <summary>
''' Generic class for the channel tables defined in Channel.mdb.
''' </summary>
Public Class CProfibusChannelTable
    Inherits CZenvitecModuleTable

    ''' <summary>
    ''' Column names read by CProfibusIOChannel.Init.
    ''' </summary>
    Public Const CHANNELNAME As String = "ChannelName" ' Entry in table
    Public Const SIGNALTYPE As String = "SignalType" ' Entry in table
    Public Const API As String = "Api" ' Entry in table
    Public Const SLOT As String = "Slot" ' Entry in table
    Public Const INDEX As String = "Index" ' Entry in table
    Public Const BITLENGTH As String = "bitLength" ' Entry in table
    Public Const DATATYPE As String = "DataType" ' Entry in table
    Public Const ACTIVEFOR As String = "ActiveFor" ' Entry in table

    ''' <summary>
    ''' Set per instance, so one class serves every channel table whose name is passed in.
    ''' </summary>
    Protected m_TableName As String

    Public Sub New(ByVal aChannelbase As CZenvitecChannelBase, ByVal aTableName As String)
        MyBase.New(aChannelbase)
        m_TableName = aTableName
    End Sub

    ''' <summary>The database table name.</summary>
    Public Overrides ReadOnly Property TableName() As String
        Get
            Return m_TableName
        End Get
    End Property

    ''' <summary>The name of the primary ID column in the table.</summary>
    Public Overrides ReadOnly Property PrimaryIDColumnName() As String
        Get
            Return "ID"
        End Get
    End Property
End Class

''' <summary>
''' <para>An entry in one of the channel tables.</para>
''' </summary>
Public Class CProfibusIOChannel
    Inherits CModuleEntry

    Public Enum eSignalType
        Input = 0
        Output = 1
    End Enum

    Private m_ChannelName As String = String.Empty
    Private m_SignalType As eSignalType = eSignalType.Input
    Private m_Api As Byte = 0
    Private m_Slot As Byte = 0
    Private m_Index As Byte = 0
    ''' <summary>
    ''' -1 marks "no bit length given", either before Init or when the column is blank.
    ''' </summary>
    Private m_BitLength As Integer = -1
    Private m_DataType As String = String.Empty
    ''' <summary>
    ''' An empty array lets IsActiveFor and ToString work before Init has run.
    ''' </summary>
    Private m_ActiveFor As String() = New String() {}

    Public Sub New(ByVal aID As String)
        MyBase.New(aID)
    End Sub

    ''' <summary>
    ''' For ID "7", name "T", Input, api 0, slot 2, index 5, bit length 16, type "Float" and
    ''' ActiveFor {"A","B"}, the result is "7=T|Input|0|2|5|16|Float|A,B".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim lBuilder As New System.Text.StringBuilder(80)
        lBuilder.Append(ID)
        lBuilder.Append("="c)
        lBuilder.Append(m_ChannelName)
        lBuilder.Append("|"c)
        lBuilder.Append(m_SignalType.ToString())
        lBuilder.Append("|"c)
        lBuilder.Append(m_Api)
        lBuilder.Append("|"c)
        lBuilder.Append(m_Slot)
        lBuilder.Append("|"c)
        lBuilder.Append(m_Index)
        lBuilder.Append("|"c)
        lBuilder.Append(m_BitLength)
        lBuilder.Append("|"c)
        lBuilder.Append(m_DataType)
        lBuilder.Append("|"c)
        lBuilder.Append(String.Join(",", m_ActiveFor))
        Return lBuilder.ToString()
    End Function

    ''' <summary>
    ''' Fields are assigned in order. If a later column fails, the earlier fields keep their new
    ''' values and the method returns False after logging the channel ID and the exception message.
    ''' </summary>
    Public Overrides Function Init(ByVal aChannelTable As CModuleTable, ByVal anIndex As Integer) As Boolean
        Try
            m_ChannelName = aChannelTable.GetModuleItem(anIndex, CProfibusChannelTable.CHANNELNAME)
            Dim lstrSignalType As String = aChannelTable.GetModuleItem(anIndex, CProfibusChannelTable.SIGNALTYPE)
            ' ignoreCase is True, so "input" and "OUTPUT" both parse. Enum.Parse also accepts
            ' numeric strings such as "1".
            m_SignalType = CType(System.Enum.Parse(GetType(eSignalType), lstrSignalType, True), eSignalType)
            ' CByte throws for values above 255 or below 0, and the surrounding Catch turns that
            ' into a False result.
            m_Api = CByte(aChannelTable.GetModuleItem(anIndex, CProfibusChannelTable.API))
            m_Slot = CByte(aChannelTable.GetModuleItem(anIndex, CProfibusChannelTable.SLOT))
            m_Index = CByte(aChannelTable.GetModuleItem(anIndex, CProfibusChannelTable.INDEX))
            ' The value is trimmed first, so a column holding only spaces counts as blank and
            ' yields -1.
            Dim lstrValue As String = aChannelTable.GetModuleItem(anIndex, CProfibusChannelTable.BITLENGTH).Trim()
            If lstrValue <> "" Then
                m_BitLength = CInt(lstrValue)
            Else
                m_BitLength = -1
            End If
            m_DataType = aChannelTable.GetModuleItem(anIndex, CProfibusChannelTable.DATATYPE)
            lstrValue = aChannelTable.GetModuleItem(anIndex, CProfibusChannelTable.ACTIVEFOR)
            ' "A, B" splits to {"A"," B"}, and the loop trims that to {"A","B"}. An empty column
            ' gives {""}, so IsActiveFor("") is then True.
            m_ActiveFor = lstrValue.Split(","c)
            For i As Integer = 0 To m_ActiveFor.Length - 1
                m_ActiveFor(i) = m_ActiveFor(i).Trim()
            Next
        Catch ex As Exception
            CTraceLog.TraceErrorCC(aChannelTable.ChannelBase.EventLog, "Error reading elements of channel '{0}': {1}", ID, ex.Message)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>The channel name.</summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return m_ChannelName
        End Get
    End Property

    Public ReadOnly Property ChannelName() As String
        Get
            Return m_ChannelName
        End Get
    End Property
    Public ReadOnly Property SignalType() As eSignalType
        Get
            Return m_SignalType
        End Get
    End Property
    Public ReadOnly Property Api() As Byte
        Get
            Return m_Api
        End Get
    End Property
    Public ReadOnly Property Slot() As Byte
        Get
            Return m_Slot
        End Get
    End Property
    Public ReadOnly Property Index() As Byte
        Get
            Return m_Index
        End Get
    End Property
    ''' <summary>-1 indicates that no bit length is given.</summary>
    Public ReadOnly Property BitLength() As Integer
        Get
            Return m_BitLength
        End Get
    End Property
    Public ReadOnly Property DataType() As String
        Get
            Return m_DataType
        End Get
    End Property
    Public ReadOnly Property ActiveFor() As String()
        Get
            Return m_ActiveFor
        End Get
    End Property

    ''' <summary>Checks whether the channel is active for the given module type.</summary>
    Public Function IsActiveFor(ByVal aModuleTypeId As String) As Boolean
        ' Array.IndexOf compares with String equality, which is exact and case-sensitive, so "a"
        ' does not match "A".
        Return Array.IndexOf(m_ActiveFor, aModuleTypeId) >= 0
    End Function
End Class

End Namespace
