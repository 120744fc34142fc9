' Wraps the VERSION table, where each row describes one device version and its columns map main
' type names to physical table names. Most readers require exactly one row, the current version;
' on a multi-row table they fail or return defaults. SelectVersion narrows the full table to that
' one row by matching all four fields of a CVersionDesc. GetVerRange derives a version range from
' the VER column and a range column.
Option Strict On
Option Explicit On 

Imports LANTAVIA.Libraries
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.VirtDatabase
Imports IXRIRIO

Public Class CZenvitecVersionTable : Inherits CZenvitecTable

  Private Const VER As String = "VER"
  Private Const DEVICEVERSION As String = "version"
  Private Const MANUFACTURERID As String = "manufacturerId"
  Private Const DEVICETYPEID As String = "deviceTypeId"
  Private Const SUBDEVICETYPE As String = "subDeviceType"

  ''' <summary>
  ''' GetMainTypeOfTableName scans these in order, and the first match wins.
  ''' </summary>
  Private Shared m_MainTypes As String() = {"_PARAMETER", "_TREE", "_MAIN", "_FUNCTION", "_LEVEL"}

  Public Sub New()
    MyBase.New()
  End Sub
  Protected Sub New(ByVal aTable As TurboDataSet.CTurboDataTable)
    MyBase.new(aTable)
  End Sub

  ''' <summary>
  ''' With no range text, the range is VER to VER + 9: for example, VER "20" gives 20..29. A VER
  ''' that is not an integer gives an empty range. Otherwise, range text such as "20..35" is parsed
  ''' with ".." as the separator.
  ''' </summary>
  Private Function GetVerRange(ByVal anRow As Integer) As ProcessModel.CProcessRange

    Dim strVer As String
    Dim strRange As String
    Dim cVer As ProcessModel.CProcessValue
    Dim cRange As ProcessModel.CProcessRange

    strVer = GetVer(anRow)

    cVer = New ProcessModel.CProcessValue(strVer, TypeCode.Int32)

    strRange = GetRange(anRow)
    If strRange = String.Empty Then
      Dim nVerValue As Integer

      If Not cVer.GetValue(nVerValue) Then
        Return New ProcessModel.CProcessRange()
      End If

      Return New ProcessModel.CProcessRange( _
        New ProcessModel.CProcessValue(nVerValue, TypeCode.Int32), _
        New ProcessModel.CProcessValue(nVerValue + 9, TypeCode.Int32))
    End If

    cRange = ProcessModel.CProcessRange.Parse(strRange, "..", TypeCode.Int32)

    Return cRange
  End Function

  ''' <summary>
  ''' Selects the row for the description, then reads the column from it. The result is False when
  ''' no unique row matches or the column is missing.
  ''' </summary>
  Protected Function GetVersionString(ByVal astrColumn As String, ByVal aVersionDesc As CVersionDesc, _
      ByRef astrItem As String) As Boolean

    Dim nColIndex As Integer
    Dim cVersionTable As CZenvitecVersionTable = SelectVersion(aVersionDesc)

    If cVersionTable Is Nothing Then
      Return False
    End If

    nColIndex = cVersionTable.GetColIndex(astrColumn)
    If nColIndex = -1 Then
      Return False
    End If

    astrItem = cVersionTable.GetItemString(0, nColIndex)

    Return True
  End Function

  ''' <summary>
  ''' Returns an empty string when the lookup fails.
  ''' </summary>
  Protected Function GetTableTypeName(ByVal astrTableType As String, ByVal aVersionDesc As CVersionDesc) As String

    Dim strTableType As String = String.Empty

    If GetVersionString(astrTableType, aVersionDesc, strTableType) Then
      Return strTableType
    End If

    Return String.Empty
  End Function

  Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean

    Return MyBase.Open(aDatabase, VERSION)
  End Function

  ''' <summary>
  ''' Only works on a table already narrowed to one row. On the full table, RowCount is not 1, so
  ''' the result is False.
  ''' </summary>
  Public Function GetVersionString(ByVal astrColumn As String, ByRef astrItem As String) As Boolean

    Dim nColIndex As Integer

    If RowCount <> 1 Then
      Return False
    End If

    nColIndex = GetColIndex(astrColumn)
    If nColIndex = -1 Then
      Return False
    End If

    astrItem = GetItemString(0, nColIndex)

    Return True
  End Function
  ''' <summary>
  ''' An empty range is returned unless exactly one row is present.
  ''' </summary>
  Public ReadOnly Property VersionRange() As ProcessModel.CProcessRange
    Get
      If RowCount <> 1 Then
        Return New ProcessModel.CProcessRange()
      End If
      Return GetVerRange(0)
    End Get
  End Property

  ''' <summary>
  ''' A missing or empty mapping returns the type itself. For example, an empty "_TREE" cell gives
  ''' "_TREE".
  ''' </summary>
  Public Function GetTableNameOfMainType(ByVal astrTableType As String) As String

    Dim strTableName As String = String.Empty

    If Not GetVersionString(astrTableType, strTableName) OrElse _
        strTableName = String.Empty Then
      Return astrTableType
    End If

    Return strTableName
  End Function

  ''' <summary>
  ''' Reverse lookup. If the table does not have exactly one row, every lookup fails and the result
  ''' is empty.
  ''' </summary>
  Public Function GetMainTypeOfTableName(ByVal astrTableName As String) As String

    Dim strVerTableName As String = String.Empty
    Dim nIndex As Integer

    For nIndex = 0 To m_MainTypes.Length - 1

      If GetVersionString(m_MainTypes(nIndex), strVerTableName) AndAlso _
        astrTableName = strVerTableName Then

        Return m_MainTypes(nIndex)
      End If

    Next

    Return String.Empty
  End Function

  Public Function GetVer(ByVal anRow As Integer) As String

    Return GetItemString(anRow, VER)
  End Function

  ''' <summary>
  ''' All four fields must match. A zero manufacturer or device type id is compared as an empty
  ''' string. Zero matches are traced as an error and more than one as a warning; both cases return
  ''' Nothing.
  ''' </summary>
  Public Function SelectVersion(ByVal aVersionDesc As CVersionDesc) As CZenvitecVersionTable

    Dim cCondition As CSelectCondition
    Dim cVersionTable As CZenvitecTable

    cCondition = New CSelectAnd( _
      New CSelectAnd( _
        New CSelectEqual(DEVICEVERSION, aVersionDesc.Version), _
        New CSelectEqual(MANUFACTURERID, aVersionDesc.Manufacturer) _
      ), _
      New CSelectAnd( _
        New CSelectEqual(DEVICETYPEID, aVersionDesc.DeviceType), _
        New CSelectEqual(SUBDEVICETYPE, aVersionDesc.SubDeviceType) _
      ) _
    )

    cVersionTable = [Select](cCondition, String.Empty)

    ' A single match is rewrapped so the caller gets the version-table readers.
    If cVersionTable.RowCount = 1 Then
      Return New CZenvitecVersionTable(cVersionTable.TurboDataTable)
    End If
    If cVersionTable.RowCount = 0 Then
      TraceErrorCC(m_EventLog, "Version {0}: (manufacture={1}, device type={2}, subdevice type={3}) not found", aVersionDesc.Version, aVersionDesc.Manufacturer, aVersionDesc.DeviceType, aVersionDesc.SubDeviceType)
    ElseIf cVersionTable.RowCount > 1 Then
      TraceWarningCC(m_EventLog, "Version {0}: (manufacture={1}, device type={2}, subdevice type={3}) is ambiguous", aVersionDesc.Version, aVersionDesc.Manufacturer, aVersionDesc.DeviceType, aVersionDesc.SubDeviceType)
    End If

    Return Nothing
  End Function

End Class
