Imports LANTAVIA.Libraries.ProcessModel
Imports LANTAVIA.Libraries.VirtDatabase

''' <summary>
''' The description of one group of the tree (a row of _DIRECTORY or _MAINDIRECTORY) read from
''' the joined tree table: its sub-groups, its items (the child rows that are no groups:
''' parameters and separators, in SortID order), the blocks its parameters come from and the
''' access classes of its view properties (the cells of the LOCKED, WRITE, READ, VISIBLE,
''' PRINTABLE and EXPANDED columns).
''' </summary>
Public Class CZenvitecGroupDesc
    Inherits CProcessGroupDesc

    Private m_Database As CZenvitecDatabase = Nothing
    Private m_Tree As CZenvitecJoinedTreeTable = Nothing
    Private m_nRow As Integer = -1
    Private m_strGroupID As String = String.Empty
    Private m_Groups As CZenvitecTable = Nothing
    Private m_Items As CZenvitecTable = Nothing
    Private m_Blocks As New ArrayList

    Public Sub New(ByVal aDatabase As CZenvitecDatabase)
        MyBase.New()
        m_Database = aDatabase
    End Sub

    ''' <summary>
    ''' A group row comes from one of these tables; every other child row is an item.
    ''' </summary>
    Public Shared Function IsGroupTable(ByVal astrFromTable As String) As Boolean
        Return astrFromTable = CZenvitecTable.DIRECTORY OrElse astrFromTable = "_MAINDIRECTORY"
    End Function

    ''' <summary>
    ''' Parameters of the device table and of the generated main table are both "_PARAMETER"
    ''' items.
    ''' </summary>
    Private Shared Function ToItemType(ByVal astrFromTable As String) As String
        If astrFromTable = CZenvitecTable.PARAMETER OrElse astrFromTable = "_MAINPARAMETER" Then Return CZenvitecTable.PARAMETER
        Return astrFromTable
    End Function

    ''' <summary>
    ''' False when the joined tree table cannot be opened or has no group row with this ID.
    ''' </summary>
    Public Overrides Function Open(ByVal groupId As String) As Boolean
        Close()
        m_Tree = New CZenvitecJoinedTreeTable
        If Not m_Tree.Open(m_Database) Then Return False
        m_nRow = m_Tree.Find(CZenvitecTable.ID, groupId, 0)
        If m_nRow = -1 OrElse Not IsGroupTable(m_Tree.GetFromTable(m_nRow)) Then
            m_nRow = -1
            Return False
        End If
        m_strGroupID = groupId

        Dim lChildren As CZenvitecTable = m_Tree.Select(New CSelectEqual(CZenvitecTreeTable.PARENTID, groupId), String.Empty)
        If lChildren.ColExists(CZenvitecTable.SORTID) Then lChildren.Sort(CZenvitecTable.SORTID)
        m_Groups = lChildren.Select(New CSelectOr(New CSelectEqual(CZenvitecTreeTable.FROMTABLE, CZenvitecTable.DIRECTORY), _
                                                  New CSelectEqual(CZenvitecTreeTable.FROMTABLE, "_MAINDIRECTORY")), String.Empty)
        ' Items keep the SortID order of the children.
        m_Items = lChildren.Select(New CSelectOr(New CSelectEqual(CZenvitecTreeTable.FROMTABLE, CZenvitecTable.SEPARATOR), _
                                   New CSelectOr(New CSelectEqual(CZenvitecTreeTable.FROMTABLE, CZenvitecTable.PARAMETER), _
                                                 New CSelectEqual(CZenvitecTreeTable.FROMTABLE, "_MAINPARAMETER"))), String.Empty)
        For i As Integer = 0 To m_Items.RowCount - 1
            Dim lstrFrom As String = m_Items.GetItemString(i, CZenvitecTreeTable.FROMTABLE)
            If ToItemType(lstrFrom) = CZenvitecTable.PARAMETER AndAlso Not m_Blocks.Contains(lstrFrom) Then m_Blocks.Add(lstrFrom)
        Next
        Return True
    End Function

    Public Overrides Sub Close()
        m_nRow = -1
        m_Groups = Nothing
        m_Items = Nothing
        m_Blocks.Clear()
    End Sub

#Region "Group"
    Public Overrides ReadOnly Property GroupType() As String
        Get
            Return m_Tree.GetFromTable(m_nRow)
        End Get
    End Property

    ''' <summary>
    ''' A group without a parent row is a root.
    ''' </summary>
    Public Overrides ReadOnly Property IsRoot() As Boolean
        Get
            Dim lstrParent As String = m_Tree.GetParentID(m_nRow)
            Return lstrParent = String.Empty OrElse m_Tree.Find(CZenvitecTable.ID, lstrParent, 0) = -1
        End Get
    End Property

    Public Overrides ReadOnly Property GroupID() As String
        Get
            Return m_strGroupID
        End Get
    End Property

    Public Overrides ReadOnly Property GroupName() As String
        Get
            Return m_Tree.GetName(m_nRow)
        End Get
    End Property

    Public Overrides ReadOnly Property GroupCount() As Integer
        Get
            Return m_Groups.RowCount
        End Get
    End Property

    Public Overrides Function GetGroupID(ByVal index As Integer) As String
        Return m_Groups.GetID(index)
    End Function

    Public Overrides Function GetGroupName(ByVal index As Integer) As String
        Return m_Groups.GetName(index)
    End Function

    ''' <summary>
    ''' The access class of a view property of the group: its cell in the group's row, empty
    ''' when the column is missing.
    ''' </summary>
    Public Function GetAccessClass(ByVal astrProperty As String) As String
        If Not m_Tree.ColExists(astrProperty) Then Return String.Empty
        Return m_Tree.GetItemString(m_nRow, astrProperty)
    End Function
#End Region

#Region "Blocks"
    ''' <summary>
    ''' One block per parameter table that items of the group come from; name, ID and type are
    ''' the table name.
    ''' </summary>
    Public Overrides ReadOnly Property BlockCount() As Integer
        Get
            Return m_Blocks.Count
        End Get
    End Property

    Public Overrides Function GetBlockId(ByVal index As Integer) As String
        Return CStr(m_Blocks(index))
    End Function

    Public Overrides Function GetBlockName(ByVal index As Integer) As String
        Return CStr(m_Blocks(index))
    End Function

    Public Overrides Function GetBlockType(ByVal index As Integer) As String
        Return CStr(m_Blocks(index))
    End Function
#End Region

#Region "Items"
    Public ReadOnly Property ItemCount() As Integer
        Get
            Return m_Items.RowCount
        End Get
    End Property

    ''' <summary>
    ''' The ID of the item's tree row; it is the item's key in the group.
    ''' </summary>
    Public Function ItemID(ByVal anIndex As Integer) As String
        Return m_Items.GetID(anIndex)
    End Function

    ''' <summary>
    ''' The ID of the parameter or separator the item shows.
    ''' </summary>
    Public Function ItemName(ByVal anIndex As Integer) As String
        Return m_Items.GetItemString(anIndex, CZenvitecTreeTable.ITEMID)
    End Function

    Public Function ItemType(ByVal anIndex As Integer) As String
        Return ToItemType(m_Items.GetItemString(anIndex, CZenvitecTreeTable.FROMTABLE))
    End Function

    Public Function GetItemAccessClass(ByVal anIndex As Integer, ByVal astrProperty As String) As String
        If Not m_Items.ColExists(astrProperty) Then Return String.Empty
        Return m_Items.GetItemString(anIndex, astrProperty)
    End Function

    Private Function FindParameterItem(ByVal astrName As String) As Integer
        For i As Integer = 0 To m_Items.RowCount - 1
            If ItemType(i) = CZenvitecTable.PARAMETER AndAlso ItemName(i) = astrName Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' The key that orders the parameter's upload, unique over the tree: the group's row in the
    ''' tree, the parameter's position among the items and 0 (the parameters it pulls in follow it
    ''' with 1, 2, ...); Nothing when the parameter is no item of this group.
    ''' </summary>
    Public Function UploadOrder(ByVal astrName As String) As Integer()
        Dim lnIndex As Integer = FindParameterItem(astrName)
        If lnIndex = -1 Then Return Nothing
        Return New Integer() {m_nRow, lnIndex, 0}
    End Function

    ''' <summary>
    ''' Download runs in the same order as upload.
    ''' </summary>
    Public Function DownloadOrder(ByVal astrName As String) As Integer()
        Return UploadOrder(astrName)
    End Function
#End Region
End Class
