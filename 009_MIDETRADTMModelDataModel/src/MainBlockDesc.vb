' Describes the fixed set of parameters of the MAIN block. A shared table of TItem entries holds
' each parameter's qualified name, type string and referable flag. CMainBlockDesc looks entries up
' by name or index and wraps them in CMainParameterDesc objects when asked.
' CMainParameterTable.Create walks ParamCount and ParamDesc and writes one row per entry, using
' the array index as the row ID. GetID returns that same index, so the order of m_gParamTable
' fixes every parameter's ID.
Option Explicit On 

Imports LANTAVIA.Libraries.ProcessModel

Public Class CMainParameterDesc

#Region "Types"
    ' Name and data type description of a MAIN block parameter.
    Public Structure TItem
        Public strName As String       ' Parameter name.
        Public strType As String       ' Parameter type.
        Public bIsReferable As Boolean ' A parameter can be referred to.

        Public Sub New(ByVal astrName As String, ByVal astrType As String, _
                       ByVal abIsReferable As Boolean)
            strName = astrName
            strType = astrType
            bIsReferable = abIsReferable
        End Sub
    End Structure
#End Region

#Region "Private data members"
    ''' <summary>
    ''' TItem is a structure, so the constructor stores a copy, and later changes to the caller's
    ''' item are not seen here.
    ''' </summary>
    Private m_Item As New TItem
#End Region

#Region "Constructors"
    ' Protected constructors avoid to create an instance of this
    ' class without initializing parameters.
    Protected Sub New()
        ' Does nothing.
    End Sub

    Public Sub New(ByVal aItem As TItem)
        m_Item = aItem
    End Sub
#End Region

#Region "Public properties"
    Public ReadOnly Property IDName() As String
        Get
            Return m_Item.strName
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            ' For "_MAIN.PRECISION" the split gives two parts and Name returns "PRECISION". A name
            ' without a dot is returned whole. A name with two or more dots, such as "A.B.C",
            ' returns only its first part, "A".
            Dim lsSplit() As String = Me.IDName.Split(".")

            If lsSplit.Length = 2 Then
                Return lsSplit(1)
            End If
            Return lsSplit(0)
        End Get
    End Property

    Public ReadOnly Property DataTypeStr() As String
        Get
            Return m_Item.strType
        End Get
    End Property

    ''' <summary>
    ''' Returns the empty string for every parameter, whatever its item holds.
    ''' </summary>
    Public ReadOnly Property DefaultValue() As String
        Get
            Return String.Empty
        End Get
    End Property

#End Region
End Class

Public Class CMainBlockDesc

#Region "Block constants"
    ''' <summary>
    ''' These values are the qualified names stored in m_gParamTable and matched by Find.
    ''' </summary>
    Public Const CSTATETRIGGER As String = "_MAIN.STATE_TRIGGER"
    Public Const CSUPRESSFRAMEMESSAGES As String = "_MAIN.SUPRESS_FRAME_MESSAGES"
    Public Const CPRECISION As String = "_MAIN.PRECISION"
    Public Const CDEVICE_TAG As String = "_MAIN.DEVICE_TAG"
    Public Const CDEVICE_ADDRESS As String = "_MAIN.DEVICE_ADDRESS"
    Public Const CBMCP As String = "_MAIN.BMCP"
    Public Const CAPI As String = "_MAIN.API"
    Public Const CFDT_DEVICE_STATUS As String = "_MAIN.FDT_DEVICE_STATUS"
    Public Const CUDB_INFO As String = "_MAIN.UDB_INFO"
    Public Const CADDITIONAL_INFO_LINE As String = "_MAIN.ADDITIONAL_INFO_LINE"

    ' Only used internally for dictionary
    Public Const CDTM_DEFAULT_FUNCTION As String = "_MAIN.DTM_DEFAULT_FUNCTION"
#End Region

#Region "Parameter table"
    ''' <summary>
    ''' The array index becomes the ID, so CSTATETRIGGER is 0, CDEVICE_ADDRESS is 3 and CDEVICE_TAG
    ''' is 5. This differs from the order in which the constants are declared. CSTATETRIGGER is the
    ''' only entry not marked referable.
    ''' </summary>
    Private Shared m_gParamTable() As CMainParameterDesc.TItem = _
    { _
        New CMainParameterDesc.TItem(CSTATETRIGGER, "VALUE", False), _
        New CMainParameterDesc.TItem(CSUPRESSFRAMEMESSAGES, "VALUE", True), _
        New CMainParameterDesc.TItem(CPRECISION, "VALUE", True), _
        New CMainParameterDesc.TItem(CDEVICE_ADDRESS, "VALUE", True), _
        New CMainParameterDesc.TItem(CAPI, "VALUE", True), _
        New CMainParameterDesc.TItem(CDEVICE_TAG, "STRING", True), _
        New CMainParameterDesc.TItem(CBMCP, "STRING", True), _
        New CMainParameterDesc.TItem(CFDT_DEVICE_STATUS, "STRING", True), _
        New CMainParameterDesc.TItem(CUDB_INFO, "STRING", True), _
        New CMainParameterDesc.TItem(CADDITIONAL_INFO_LINE, "STRING", True), _
        New CMainParameterDesc.TItem(CDTM_DEFAULT_FUNCTION, "STRING", True) _
    }
#End Region

#Region "Constructors"
    Public Sub New()
        ' Does nothing.
    End Sub
#End Region

#Region "Public functions"
    ''' <summary>
    ''' This is a case-sensitive prefix test only, so a name such as "_MAINX" also passes.
    ''' </summary>
    Public Shared Function IsDefined(ByVal astrName As String) As Boolean
        Return astrName.StartsWith("_MAIN")
    End Function

    Public Function Find(ByVal astrName As String) As Integer
        If Not IsDefined("_MAIN") Then
            Return -1
        End If

        Dim nIndex As Integer

        ' Linear search with an exact, case-sensitive comparison. It returns the first matching
        ' index, or -1 when no entry matches.
        For nIndex = 0 To m_gParamTable.Length - 1
            If m_gParamTable(nIndex).strName = astrName Then
                Return nIndex
            End If
        Next

        Return -1

    End Function

    ''' <summary>
    ''' Example: CPRECISION gives "2"; a name not in the table gives the empty string.
    ''' </summary>
    Public Function GetID(ByVal astrName As String) As String
        Dim nIndex As Integer = Find(astrName)
        If nIndex = -1 Then
            Return String.Empty
        End If
        Return nIndex.ToString()
    End Function

#End Region

#Region "Public properties"
    ''' <summary>
    ''' Equals the length of the shared table, currently 11 entries.
    ''' </summary>
    Public Overridable ReadOnly Property ParamCount() As Integer
        Get
            Return m_gParamTable.Length
        End Get
    End Property

    ''' <summary>
    ''' Because this is the default property, callers can write desc(i). An out-of-range index
    ''' returns Nothing, which CMainParameterTable.AddParameter turns into False. Each call builds a
    ''' new CMainParameterDesc.
    ''' </summary>
    Default Public Overridable ReadOnly Property ParamDesc(ByVal anIndex As Integer) _
                       As CMainParameterDesc
        Get
            If anIndex < 0 OrElse anIndex >= m_gParamTable.Length Then Return Nothing
            Return New CMainParameterDesc(m_gParamTable(anIndex))
        End Get
    End Property
#End Region
End Class 'CMainBlockDesc
