Imports LANTAVIA.Libraries.ProcessModel

Namespace DataModel

    ''' <summary>
    ''' The description of a block of the device database: the block type is the name of its
    ''' parameter table, each row one tag described by CZenvitecParamDesc (with its row of the
    ''' semantic table, when the database has one). Each group of the tree (joined tree table)
    ''' whose items come from the table is an aspect of the block, named by the group's ID, with
    ''' those items as its tags; the groups' load lists take their parameters from it. Blocks have
    ''' no events.
    ''' </summary>
    Public Class CZenvitecModelBlockDesc
        Inherits CProcessBlockDesc

        Private m_ModelDatabase As CZenvitecModelDatabase = Nothing
        Private m_ParamTable As CZenvitecParameterTable = Nothing
        Private m_SemanticTable As CZenvitecSemanticTable = Nothing
        Private m_Aspects As New ArrayList
        Private m_AspectTags As New Hashtable

        Public Sub New(ByVal aModelDatabase As CZenvitecModelDatabase)
            MyBase.New()
            m_ModelDatabase = aModelDatabase
        End Sub

        Public Overrides Function Open(ByVal astrBlockType As String) As Boolean
            Dim aParamTable As New CZenvitecParameterTable
            If Not aParamTable.Open(m_ModelDatabase.Database, astrBlockType) Then Return False
            m_ParamTable = aParamTable
            m_SemanticTable = New CZenvitecSemanticTable
            m_SemanticTable.Open(m_ModelDatabase.Database)
            m_Aspects.Clear()
            m_AspectTags.Clear()
            Dim aTree As New CZenvitecJoinedTreeTable
            If Not aTree.Open(m_ModelDatabase.Database) Then Return True
            For nRow As Integer = 0 To aTree.RowCount - 1
                If aTree.GetFromTable(nRow) <> astrBlockType Then Continue For
                Dim strGroupId As String = aTree.GetParentID(nRow)
                If Not m_AspectTags.ContainsKey(strGroupId) Then
                    m_Aspects.Add(strGroupId)
                    m_AspectTags.Add(strGroupId, New ArrayList)
                End If
                CType(m_AspectTags(strGroupId), ArrayList).Add(aTree.GetItemString(nRow, CZenvitecTreeTable.ITEMID))
            Next nRow
            Return True
        End Function

        Public Overrides Sub Close()
            If m_ParamTable IsNot Nothing Then m_ParamTable.Close() : m_ParamTable = Nothing
            If m_SemanticTable IsNot Nothing Then m_SemanticTable.Close() : m_SemanticTable = Nothing
            MyBase.Close()
        End Sub

        Public Overrides ReadOnly Property TagCount() As Integer
            Get
                If m_ParamTable Is Nothing Then Return 0
                Return m_ParamTable.RowCount
            End Get
        End Property

        Public Overrides Function GetTagName(ByVal anIndex As Integer) As String
            Return m_ParamTable.GetID(anIndex)
        End Function

        Public Overrides Function GetTagDesc(ByVal anIndex As Integer) As CProcessTagDesc
            If anIndex < 0 OrElse anIndex >= TagCount Then Return Nothing
            Return New CZenvitecParamDesc(m_ParamTable.Select(New Integer() {anIndex}), m_SemanticTable)
        End Function

        Public Overrides Function GetTagDesc(ByVal astrName As String) As CProcessTagDesc
            If m_ParamTable Is Nothing Then Return Nothing
            Return GetTagDesc(m_ParamTable.Find(CZenvitecTable.ID, astrName, 0))
        End Function

        Public Overrides ReadOnly Property AspectCount() As Integer
            Get
                Return m_Aspects.Count
            End Get
        End Property

        Public Overrides Function GetAspectName(ByVal anIndex As Integer) As String
            Return CStr(m_Aspects(anIndex))
        End Function

        Public Overrides Function GetAspectDesc(ByVal anIndex As Integer) As CProcessAspectDesc
            Return New CZenvitecAspectDesc(CType(m_AspectTags(m_Aspects(anIndex)), ArrayList))
        End Function

        Public Overrides ReadOnly Property EventCount() As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides Function GetEventName(ByVal anIndex As Integer) As String
            Return String.Empty
        End Function

        Public Overrides Function GetEventDesc(ByVal anIndex As Integer) As CProcessAspectDesc
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' The tags of a block that one group of the tree shows, by name.
    ''' </summary>
    Public Class CZenvitecAspectDesc
        Inherits CProcessAspectDesc

        Private m_TagNames As ArrayList

        Public Sub New(ByVal aTagNames As ArrayList)
            MyBase.New()
            m_TagNames = aTagNames
        End Sub

        Public Overrides ReadOnly Property TagCount() As Integer
            Get
                Return m_TagNames.Count
            End Get
        End Property

        Public Overrides Function GetTagName(ByVal anIndex As Integer) As String
            Return CStr(m_TagNames(anIndex))
        End Function

    End Class

    ''' <summary>
    ''' The data of a block's tags (text, unit, start value, range) read from the block's parsed
    ''' dependence table, which the model base holds under the block key.
    ''' </summary>
    Public Class CZenvitecModelBlockData
        Inherits CProcessBlockData

        Private m_DependTables As Hashtable = Nothing
        Private m_DependTable As CZenvitecDependTable = Nothing
        Private m_strText As String = String.Empty

        Public Sub New(ByVal aDependTables As Hashtable)
            MyBase.New()
            m_DependTables = aDependTables
        End Sub

        Public Overrides Function [Select](ByVal aBlockKey As CProcessKey) As Boolean
            m_DependTable = Nothing
            m_strText = aBlockKey.Name
            If m_DependTables Is Nothing OrElse Not m_DependTables.ContainsKey(aBlockKey.Key) Then Return False
            m_DependTable = TryCast(m_DependTables(aBlockKey.Key), CZenvitecDependTable)
            Return m_DependTable IsNot Nothing
        End Function

        Public Overrides ReadOnly Property Text() As String
            Get
                Return m_strText
            End Get
        End Property

        Public Overrides Function CreateTagData() As CProcessTagData
            If m_DependTable Is Nothing Then Return Nothing
            Dim aTagData As New CZenvitecParamData
            aTagData.SetDependTable(m_DependTable)
            Return aTagData
        End Function

    End Class

End Namespace
