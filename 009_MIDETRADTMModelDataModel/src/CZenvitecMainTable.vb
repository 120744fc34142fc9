''' <summary>
''' Reads the version-dependent MAIN table, whose rows pair a TYPE key with a NAME value, opened
''' from either database kind by its MAIN type. GetNameOfType starts from an empty string, which
''' AddDefaults treats as absent; it then adds OFFLINE_COMPARE_STATES and ONLINE_COMPARE_STATES rows
''' named "W". The row properties return Find's index, and PrepareParse treats -1 as no row.
''' GetColType reports NAME as Boolean and every other column as String. PrepareParse appends
''' "[String]" to the DEVICE_DIAGNOSIS name, e.g. "X" becomes "X[String]". IsFunction checks a fixed
''' GLOBALVALIDATE/ONLINE_DIAGNOSIS list.
''' </summary>
Public Class CZenvitecMainTable
    Inherits CZenvitecVerDependTable

    Public Const HELP As String = "HELP"
    Public Const INVALIDVERSION As String = "INVALIDVERSION"

    Public Const GLOBALVALIDATE As String = "GLOBALVALIDATE"
    Public Const ONLINE_DIAGNOSIS As String = "ONLINE_DIAGNOSIS"
    Public Const DEVICE_DIAGNOSIS As String = "DEVICE_DIAGNOSIS"
    Public Const OFFLINE_COMPARE_STATES As String = "OFFLINE_COMPARE_STATES"
    Public Const ONLINE_COMPARE_STATES As String = "ONLINE_COMPARE_STATES"
    Public Const DLLPRIVATE As String = "DLL_PRIVATE"
    Public Const ICONLIST As String = "ICONLIST"

    Private Const PROTOCOL As String = "PROTOCOL"
    Private Const JITPARSE As String = "JITPARSE"

    Public Sub New()
    End Sub

    Private Shared m_Functions As String() = New String() {CZenvitecMainTable.GLOBALVALIDATE, CZenvitecMainTable.ONLINE_DIAGNOSIS}
    Protected Overrides Sub AddDefaults()
        If GetNameOfType(OFFLINE_COMPARE_STATES) = String.Empty Then
            AddRow(New String() {TYPE, NAME}, New String() {OFFLINE_COMPARE_STATES, "W"})
        End If
        If GetNameOfType(ONLINE_COMPARE_STATES) = String.Empty Then
            AddRow(New String() {TYPE, NAME}, New String() {ONLINE_COMPARE_STATES, "W"})
        End If
    End Sub

    Public Shared Function IsFunction(ByVal astrKey As String) As Boolean
        Return Array.IndexOf(m_Functions, astrKey) <> -1
    End Function

    Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
        Return MyBase.OpenTypeOf(aDatabase, CZenvitecMainTable.MAIN)
    End Function

    Public Overloads Function Open(ByVal aModelDatabase As CModelDatabase) As Boolean
        Return MyBase.OpenTypeOf(aModelDatabase, CZenvitecMainTable.MAIN)
    End Function

    Public Function GetNameOfType(ByVal astrType As String) As String
        Dim strName As String = String.Empty
        GetRefString(TYPE, NAME, astrType, strName)
        Return strName
    End Function

    Public Function GetDllPrivate() As String
        Return Me.GetNameOfType(DLLPRIVATE)
    End Function

    Public ReadOnly Property GlobalValidateRow() As Integer
        Get
            Return Find(TYPE, GLOBALVALIDATE, 0)
        End Get
    End Property

    Public ReadOnly Property OnlineDiagnosisRow() As Integer
        Get
            Return Find(TYPE, ONLINE_DIAGNOSIS, 0)
        End Get
    End Property

    Public ReadOnly Property DeviceDiagnosisRow() As Integer
        Get
            Return Find(TYPE, DEVICE_DIAGNOSIS, 0)
        End Get
    End Property

    Public ReadOnly Property PrimProtocolRow() As Integer
        Get
            Return Find(TYPE, PROTOCOL, 0)
        End Get
    End Property

    Public ReadOnly Property IsJitParse() As Boolean
        Get
            Return CZenvitecTable.IsOn(GetNameOfType(JITPARSE))
        End Get
    End Property

    Public Overrides Function GetColType(ByVal astrColumn As String) As TypeCode
        Return If(astrColumn = NAME, TypeCode.Boolean, TypeCode.String)
    End Function

    Public Overrides Function PrepareParse() As Boolean
        Dim iRowH As Integer = DeviceDiagnosisRow
        If iRowH = -1 Then Return True
        Dim strName As String = GetItemString(iRowH, NAME)
        SetItemString(iRowH, NAME, strName + "[" + TypeCode.String.ToString + "]")
        Return True
    End Function

End Class
