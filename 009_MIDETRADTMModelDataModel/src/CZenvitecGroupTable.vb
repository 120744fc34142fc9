' Exposes the directory entries of a model database as process groups. Open loads the joined tree
' table and keeps only rows whose From Table column is _DIRECTORY or _MAINDIRECTORY; group count,
' IDs, names and types are then read by row index from that selection. Open must succeed before
' any accessor is used, because the selection stays Nothing until then.
Imports LANTAVIA.Libraries.ProcessModel
Imports LANTAVIA.Libraries.VirtDatabase
Imports LANTAVIA.Libraries.EventLog

Public Class CZenvitecGroupTable
   Inherits CProcessGroupTable

   Private m_Database As CZenvitecDatabase = Nothing
   Private m_TreeTable As CZenvitecTreeTable = Nothing

#Region "Life cycle"
   Protected Sub New()
      MyBase.New("grouptable")
   End Sub

   Protected Sub New(ByVal astrName As String)
      MyBase.New(astrName)
   End Sub

   Public Sub New(ByVal aModelDatabase As CZenvitecModelDatabase)
      Me.New()
      m_Database = aModelDatabase.Database
   End Sub
#End Region

#Region "IProcessGroupTable implementation"
   ''' <summary>
   ''' Nothing is released, so the loaded selection stays readable after Close.
   ''' </summary>
   Public Overrides Sub Close()
      'Do nothing
   End Sub

   Public Overrides Function Open() As Boolean
      Try
         Dim m_JnTrS As New CZenvitecJoinedTreeTable
         If m_JnTrS.Open(m_Database) = False Then Return False
         Dim lcondDir As CSelectCondition = New CSelectOr( _
            New CSelectEqual("From Table", "_DIRECTORY"), _
            New CSelectEqual("From Table", "_MAINDIRECTORY"))
         m_TreeTable = m_JnTrS.Select(lcondDir, String.Empty)
         Return True
      Catch e As System.Exception
         Call CTraceLog.TraceErrorException(e)
      End Try
      Return False
   End Function
   Public Overrides ReadOnly Property GroupCount() As Integer
      Get
         Return m_TreeTable.RowCount
      End Get
   End Property

   Public Overrides Function GetGroupId(ByVal anIndex As Integer) As String
      Return m_TreeTable.GetID(anIndex)
   End Function
   Public Overrides Function GetGroupName(ByVal anIndex As Integer) As String
      Return m_TreeTable.GetName(anIndex)
   End Function
   Public Overrides Function GetGroupType(ByVal anIndex As Integer) As String
      ' Indexes at or past the group count give an empty type; negatives are not checked here.
      If anIndex < GroupCount Then
         Return m_TreeTable.GetFromTable(anIndex)
      End If
      Return String.Empty
   End Function
#End Region
End Class
