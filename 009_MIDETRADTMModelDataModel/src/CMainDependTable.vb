' Wraps a dependency table and remembers where the main entries sit. Create records the "Name"
' column as the value column and takes the rows of the primary protocol, global validate, online
' diagnosis and device diagnosis entries from the main table. The properties read those cells
' through GetDepend. GetItem and GetAllItems map "Type" keys to values while leaving out function
' keys.
Imports System.Collections
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel

' Main table zenvitec dependence table class
Public Class CMainDependTable
  Inherits CZenvitecDependTable

  ' Columns ids
  Private m_nValueCol As Integer = -1

  ''' <summary>
  ''' Row indices; -1 means no row, either because Create has not run or because the main table gave
  ''' -1, and the matching property then falls back instead of reading the table.
  ''' </summary>
  Private m_nPrimProtocol As Integer = -1
  Private m_nGlobalValidate As Integer = -1
  Private m_nOnlineDiagnosis As Integer = -1
  Private m_nDeviceDiagnosis As Integer = -1

  Protected Sub New(ByVal aDependTable As CZenvitecDependTable)
    ' Passes Nothing as the clone provider; the indices keep -1 until Create sets them.
    MyBase.New(aDependTable, Nothing)
  End Sub

  ''' <summary>
  ''' The indices are copied as plain numbers, so the copy addresses the same rows and column as
  ''' aDependTable.
  ''' </summary>
  Public Sub New(ByVal aDependTable As CMainDependTable, ByVal aProvider As ICloneProvider)
    MyBase.New(aDependTable, aProvider)
    m_nValueCol = aDependTable.m_nValueCol
    m_nPrimProtocol = aDependTable.m_nPrimProtocol
    m_nGlobalValidate = aDependTable.m_nGlobalValidate
    m_nOnlineDiagnosis = aDependTable.m_nOnlineDiagnosis
    m_nDeviceDiagnosis = aDependTable.m_nDeviceDiagnosis
  End Sub

  ''' <summary>
  ''' Only this factory sets the value column and row indices; an object from the protected
  ''' constructor alone answers every property with its fallback.
  ''' </summary>
  Public Shared Function Create(ByVal aDependTable As CZenvitecDependTable, ByVal aMainTable As CZenvitecMainTable) As CMainDependTable
    Dim MainDependTable As New CMainDependTable(aDependTable)
    Dim Column As Integer = aDependTable.GetColIndex("Name")
    MainDependTable.m_nValueCol = Column
    MainDependTable.m_nPrimProtocol = aMainTable.PrimProtocolRow
    MainDependTable.m_nGlobalValidate = aMainTable.GlobalValidateRow
    MainDependTable.m_nOnlineDiagnosis = aMainTable.OnlineDiagnosisRow
    MainDependTable.m_nDeviceDiagnosis = aMainTable.DeviceDiagnosisRow
    Return (MainDependTable)
  End Function

  Public ReadOnly Property GlobalValidate() As CProcessDepend
    Get
      ' A missing row yields the shared invalid depend rather than Nothing.
      If (m_nGlobalValidate = -1) Then
        Return (CInvalidDepend.Exemplar)
      End If
      Return (GetDepend(m_nGlobalValidate, m_nValueCol))
    End Get
  End Property

  Public ReadOnly Property OnlineDiagnosis() As CProcessDepend
    Get
      If (m_nOnlineDiagnosis = -1) Then
        Return (CInvalidDepend.Exemplar)
      End If
      Return (GetDepend(m_nOnlineDiagnosis, m_nValueCol))
    End Get
  End Property

  Public ReadOnly Property DeviceDiagnosis() As CProcessDepend
    Get
      If (m_nDeviceDiagnosis = -1) Then
        Return (CInvalidDepend.Exemplar)
      End If
      Return (GetDepend(m_nDeviceDiagnosis, m_nValueCol))
    End Get
  End Property

  Public ReadOnly Property PrimProtocol() As String
    Get
      If (m_nPrimProtocol = -1) Then
        Return (String.Empty)
      End If
      ' The protocol is the text form of the depend's value in the recorded row.
      Dim pdepend As CProcessDepend = GetDepend(m_nPrimProtocol, m_nValueCol)
      Return (pdepend.Value.ToString())
    End Get
  End Property

  Public Overloads Function GetItem(ByVal astrKey As String) As String
    ' Keys the main table treats as functions never resolve and give an empty string.
    If (CZenvitecMainTable.IsFunction(astrKey)) Then
      Return (String.Empty)
    End If
    Return (GetRefItem("Type", "Name", astrKey))
  End Function

  ' Return a table of Key value relation for all depends 
  Public Function GetAllItems(ByVal abIgnoreEmptyKeys As Boolean) As Hashtable
    Dim AllItems As New Hashtable()
    Dim nKeyCol As Integer = GetColIndex("Type")
    For nRowIndex As Integer = 0 To RowCount - 1
      Dim bIgnore As Boolean = False
      Dim strKey As String = GetItem(nRowIndex, nKeyCol)
      ' AndAlso binds before OrElse, so function keys are always dropped, while empty keys are
      ' dropped only when abIgnoreEmptyKeys is True.
      bIgnore = ((strKey = String.Empty) AndAlso (abIgnoreEmptyKeys) OrElse (CZenvitecMainTable.IsFunction(strKey)))
      If (Not bIgnore) Then
        Dim strValue As String = GetItem(nRowIndex, m_nValueCol)
        ' A repeated "Type" keeps its first row, as GetItem does.
        If (Not AllItems.ContainsKey(strKey)) Then
          AllItems.Add(strKey, strValue)
        End If
      End If
    Next
    Return (AllItems)
  End Function

End Class
