#Region "imports"

Imports LANTAVIA.Libraries.ProcessModel

#End Region

''' <summary>
''' Ordered list of commands. A pool list holds the commands built from the communication
''' database; utility lists hold references to pool commands; a synchronize list holds its own
''' parameter clones, so values set for one order stay apart from other orders.
''' </summary>
Public Class CCommandList

#Region "types"

    Public Enum eType
        ctPool
        ctUtility
        ctSynchronize
        eOneClass
        eSeparated
    End Enum

    Public Enum eTransResult
        Undefined
        coSucceeded
        coFinishedWithError
        coCanceled
        eComError
        Disturbed
        trSuccess = coSucceeded
        eOK = coSucceeded
        Done = coSucceeded
        [Error] = eComError
    End Enum

#End Region

#Region "declarations"

    Private m_Type As eType = eType.ctUtility
    Protected m_Commands As New ArrayList

#End Region

#Region "constructors"

    Public Sub New(ByVal aType As eType)
        m_Type = aType
    End Sub

    Public Sub New(ByVal aCommandList As CCommandList, ByVal aType As eType)
        m_Type = aType
        Create(aCommandList)
    End Sub

#End Region

#Region "protected"

    ''' <summary>
    ''' Replaces the content with the commands of aCommandList. A synchronize list takes
    ''' parameter clones of them, any other list the commands themselves.
    ''' </summary>
    Protected Function Create(ByVal aCommandList As CCommandList) As Boolean
        m_Commands.Clear()
        If aCommandList Is Nothing Then Return False
        For nCmd As Integer = 0 To aCommandList.Count - 1
            If m_Type = eType.ctSynchronize Then
                m_Commands.Add(aCommandList.Item(nCmd).ParamClone())
            Else
                m_Commands.Add(aCommandList.Item(nCmd))
            End If
        Next nCmd
        Return True
    End Function

#End Region

#Region "list access"

    Public ReadOnly Property ListType() As eType
        Get
            Return m_Type
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Commands.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal anIndex As Integer) As CCommand
        Get
            Return CType(m_Commands(anIndex), CCommand)
        End Get
    End Property

    Public Function [Me](ByVal anIndex As Integer) As CCommand
        Return Item(anIndex)
    End Function

    ''' <summary>
    ''' A command already in the list is not added again.
    ''' </summary>
    Public Overridable Sub Add(ByVal aCommand As CCommand)
        If aCommand Is Nothing Then Return
        If m_Commands.Contains(aCommand) Then Return
        m_Commands.Add(aCommand)
    End Sub

    Public Sub Add(ByVal aCommandList As CCommandList)
        If aCommandList Is Nothing Then Return
        For nCmd As Integer = 0 To aCommandList.Count - 1
            Add(aCommandList.Item(nCmd))
        Next nCmd
    End Sub

    ''' <summary>
    ''' Adds the commands of a list built for one command class; each command keeps its own
    ''' class, which GetCommands(eClass) and IsMixed read.
    ''' </summary>
    Public Sub Add(ByVal aClass As CCommand.eClass, ByVal aCommandList As CCommandList)
        Add(aCommandList)
    End Sub

    Public Function Clone(ByVal aType As eType) As CCommandList
        Return New CCommandList(Me, aType)
    End Function

#End Region

#Region "queries"

    Public Function Find(ByVal astrId As String) As Integer
        For nCmd As Integer = 0 To Count - 1
            If Item(nCmd).ID = astrId Then Return nCmd
        Next nCmd
        Return -1
    End Function

    Public Function Find(ByVal aCommand As CCommand) As Integer
        If aCommand Is Nothing Then Return -1
        Return m_Commands.IndexOf(aCommand)
    End Function

    ''' <summary>
    ''' From anStart on, the first command that carries the trans id: {command index, parameter
    ''' index}, or {-1, -1}.
    ''' </summary>
    Public Function FindNonPrior(ByVal aTransId As IProcessTransId, ByVal anStart As Integer) As Integer()
        For nCmd As Integer = Math.Max(anStart, 0) To Count - 1
            Dim nParam As Integer = Item(nCmd).Find(aTransId)
            If nParam <> -1 Then Return New Integer() {nCmd, nParam}
        Next nCmd
        Return New Integer() {-1, -1}
    End Function

    Public Function GetCommands(ByVal aClass As CCommand.eClass) As CCommandList
        Dim aCommands As New CCommandList(eType.eOneClass)
        For nCmd As Integer = 0 To Count - 1
            If Item(nCmd).IsClassOf(aClass) Then aCommands.Add(Item(nCmd))
        Next nCmd
        Return aCommands
    End Function

    Public Function GetCommands(ByVal aType As CCommand.eType) As CCommandList
        Dim aCommands As New CCommandList(eType.ctUtility)
        For nCmd As Integer = 0 To Count - 1
            If Item(nCmd).IsTypeOf(aType) Then aCommands.Add(Item(nCmd))
        Next nCmd
        Return aCommands
    End Function

    ''' <summary>
    ''' The commands of the given type that carry the trans id; with abOnlyOne only the first.
    ''' </summary>
    Public Function GetCommands(ByVal aTransId As IProcessTransId, ByVal aType As CCommand.eType, _
        ByVal abOnlyOne As Boolean) As CCommandList
        Dim aCommands As New CCommandList(eType.ctUtility)
        For nCmd As Integer = 0 To Count - 1
            Dim aCommand As CCommand = Item(nCmd)
            If aCommand.IsTypeOf(aType) AndAlso aCommand.Find(aTransId) <> -1 Then
                aCommands.Add(aCommand)
                If abOnlyOne Then Exit For
            End If
        Next nCmd
        Return aCommands
    End Function

    Public Function GetCommands(ByVal aTransIdList As CProcessTransIdList, ByVal aType As CCommand.eType, _
        ByVal abOnlyOne As Boolean) As CCommandList
        Dim aCommands As New CCommandList(eType.ctUtility)
        For nTransId As Integer = 0 To aTransIdList.Count - 1
            aCommands.Add(GetCommands(aTransIdList(nTransId), aType, abOnlyOne))
        Next nTransId
        Return aCommands
    End Function

    Public Function GetFirstCommand() As CCommandList
        Dim aCommands As New CCommandList(eType.ctUtility)
        If Count > 0 Then aCommands.Add(Item(0))
        Return aCommands
    End Function

    Public Function GetCountOf(ByVal aClass As CCommand.eClass, ByVal aType As CCommand.eType) As Integer
        Dim nCount As Integer = 0
        For nCmd As Integer = 0 To Count - 1
            If Item(nCmd).IsClassOf(aClass) AndAlso Item(nCmd).IsTypeOf(aType) Then nCount += 1
        Next nCmd
        Return nCount
    End Function

    ''' <summary>
    ''' True when the list holds commands of more than one class.
    ''' </summary>
    Public ReadOnly Property IsMixed() As Boolean
        Get
            For nCmd As Integer = 1 To Count - 1
                If Not Item(nCmd).IsClassOf(Item(0).[Class]) Then Return True
            Next nCmd
            Return False
        End Get
    End Property

    ''' <summary>
    ''' True when every command is of the given type. An empty list is of no type.
    ''' </summary>
    Public Function IsTypeOf(ByVal aType As CCommand.eType) As Boolean
        If Count = 0 Then Return False
        For nCmd As Integer = 0 To Count - 1
            If Not Item(nCmd).IsTypeOf(aType) Then Return False
        Next nCmd
        Return True
    End Function

    Public Function CalcMetric() As Double
        Dim fMetric As Double = 0
        For nCmd As Integer = 0 To Count - 1
            fMetric += Item(nCmd).CalcMetric()
        Next nCmd
        Return fMetric
    End Function

    ''' <summary>
    ''' True when each trans id is carried by a command of the list. With abIgnoreSuspended,
    ''' suspended ids need no command.
    ''' </summary>
    Public Function CoversTransIdList(ByVal aTransIdList As CProcessTransIdList, _
        ByVal abIgnoreSuspended As Boolean) As Boolean
        If aTransIdList Is Nothing Then Return True
        For nTransId As Integer = 0 To aTransIdList.Count - 1
            Dim aTransId As IProcessTransId = aTransIdList(nTransId)
            If Not (abIgnoreSuspended AndAlso aTransId.Suspend) Then
                If FindNonPrior(aTransId, 0)(0) = -1 Then Return False
            End If
        Next nTransId
        Return True
    End Function

    ''' <summary>
    ''' True when the commands of the given type in the list carry every trans id of the order.
    ''' </summary>
    Public Function SatisfyTransIdOrder(ByVal aTransIdList As CProcessTransIdList, _
        ByVal aType As CCommand.eType) As Boolean
        If aTransIdList Is Nothing OrElse aTransIdList.Count = 0 Then Return False
        For nTransId As Integer = 0 To aTransIdList.Count - 1
            If GetCommands(aTransIdList(nTransId), aType, True).Count = 0 Then Return False
        Next nTransId
        Return True
    End Function

#End Region

#Region "values"

    ''' <summary>
    ''' Sets the value in every command that carries the trans id.
    ''' </summary>
    Public Function SetValue(ByVal aTransId As IProcessTransId, ByVal aValue As CProcessValue) As Boolean
        Dim bSet As Boolean = False
        For nCmd As Integer = 0 To Count - 1
            bSet = Item(nCmd).SetValue(aTransId, aValue) OrElse bSet
        Next nCmd
        Return bSet
    End Function

    Public Sub Release()
        For nCmd As Integer = 0 To Count - 1
            Item(nCmd).Release()
        Next nCmd
    End Sub

#End Region

End Class

''' <summary>
''' Working copy of a command list for the optimizer. Include and Exclude change the copy and
''' Restore undoes the last change, so a depth-first search can step back.
''' </summary>
Public Class CCmdOptimizeList
    Inherits CCommandList

    Private m_Undo As New Stack

    Public Sub New(ByVal aCommandList As CCommandList)
        MyBase.New(aCommandList, eType.ctUtility)
    End Sub

    Public Sub Include(ByVal aCommand As CCommand)
        m_Commands.Add(aCommand)
        m_Undo.Push(New Object() {True, m_Commands.Count - 1, aCommand})
    End Sub

    Public Sub Exclude(ByVal aCommand As CCommand)
        Dim nIndex As Integer = Find(aCommand)
        If nIndex <> -1 Then m_Commands.RemoveAt(nIndex)
        m_Undo.Push(New Object() {False, nIndex, aCommand})
    End Sub

    Public Sub Restore()
        If m_Undo.Count = 0 Then Return
        Dim aStep() As Object = CType(m_Undo.Pop(), Object())
        Dim nIndex As Integer = CInt(aStep(1))
        If CBool(aStep(0)) Then
            m_Commands.RemoveAt(nIndex)
        ElseIf nIndex <> -1 Then
            m_Commands.Insert(nIndex, aStep(2))
        End If
    End Sub

End Class
