' Picks, for a list of transaction ids, a set of commands that covers them, with the smallest
' metric that can be found. GetCommands gathers candidate commands per transaction id, either from
' the given command list or from a translation table. It returns early when the choice is trivial.
' Otherwise the FindOptimize overloads build a CCommandNode tree from the candidates and search it
' depth first. The search prefers a list that satisfies the transaction id order over one that
' does not. Among lists of equal standing, it keeps the one with the lowest metric.
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.ProcessModel
Public Class CCmdOptimizer
    ''' <summary>
    ''' Running best result of the search; passed ByRef through every recursive FindOptimize call so
    ''' all branches update the same instance.
    ''' </summary>
    Protected Structure TBestCommand
        Public fMetric As Double
        Public bSatisfyOrder As Boolean
        Public commands As CCommandList
        Public Sub New(ByVal fMaxValue As Double)
            ' The argument is ignored; the metric always starts at Double.MaxValue, so any finite
            ' candidate metric compares lower.
            fMetric = Double.MaxValue
            bSatisfyOrder = False
            commands = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Depth-first search over the command tree, where aCommandList holds the commands chosen along
    ''' the current path from the root.
    ''' </summary>
    Protected Sub FindOptimize(ByVal aCmdNode As CCommandNode, ByVal aTransIdList As CProcessTransIdList, _
            ByVal aCommandList As CCommandList, ByVal aType As CCommand.eType, ByRef aBestCommand As TBestCommand)
        Dim aChilds() As CCommandNode = aCmdNode.Childs
        Dim bIsSatisfyOrder As Boolean = aCommandList.SatisfyTransIdOrder(aTransIdList, aType)
        ' A path is evaluated when it already satisfies the order or when it reaches a leaf. A
        ' satisfying path is not extended further.
        If bIsSatisfyOrder OrElse aChilds Is Nothing Then
            Dim fThisMetric As Double = CalcMetric(aCommandList, Nothing)
            Dim bIsBetter As Boolean = False
            ' Once a satisfying list is stored, only another satisfying list with a lower metric
            ' replaces it. Before that, a satisfying list always wins, and a non-satisfying one
            ' wins only by a lower metric.
            If aBestCommand.bSatisfyOrder Then
                bIsBetter = (bIsSatisfyOrder AndAlso fThisMetric < aBestCommand.fMetric)
            Else
                bIsBetter = (bIsSatisfyOrder OrElse fThisMetric < aBestCommand.fMetric)
            End If
            If bIsBetter Then
                aBestCommand.fMetric = fThisMetric
                aBestCommand.bSatisfyOrder = bIsSatisfyOrder
                ' The working list is changed again during backtracking, so a pool-type clone is
                ' stored instead of the live list.
                aBestCommand.commands = aCommandList.Clone(CCommandList.eType.ctPool)
            End If
        Else
            Dim aCmdOptimizeList As New CCmdOptimizeList(aCommandList)
            Dim i As Integer
            For i = 0 To aChilds.Length - 1
                Dim fThisMetric As Double = CalcMetric(aCommandList, aChilds(i).Command)
                ' Pruning applies only after a satisfying result exists: a child whose metric
                ' (path plus child command) is not below the best is skipped.
                If Not aBestCommand.bSatisfyOrder OrElse fThisMetric < aBestCommand.fMetric Then
                    aCmdOptimizeList.Include(aChilds(i).Command)
                    FindOptimize(aChilds(i), aTransIdList, aCmdOptimizeList, aType, aBestCommand)
                    ' Include and Restore are paired around the recursive call, so each sibling is
                    ' tried starting from the same path list.
                    aCmdOptimizeList.Restore()
                End If
            Next
        End If
    End Sub

    Protected Function FindOptimize(ByVal aCommandsList() As CCommandList, _
            ByVal aTransIdList As CProcessTransIdList, ByVal aType As CCommand.eType) As CCommandList
        Dim aCmdRoot As New CCommandNode
        Dim i As Integer
        For i = 0 To aCommandsList.Length - 1
            ' Transaction ids with no candidate commands add no level to the tree. Position i in
            ' the array must match position i in aTransIdList.
            If aCommandsList(i).Count > 0 Then
                aCmdRoot.Add(aTransIdList(i), aCommandsList(i))
            End If
        Next

        Dim aBestCommand As New TBestCommand(Double.MaxValue)
        FindOptimize(aCmdRoot, aTransIdList, New CCommandList(CCommandList.eType.ctUtility), aType, aBestCommand)
        ' Nothing if no candidate ever beat the initial metric.
        Return aBestCommand.commands
    End Function

    ''' <summary>
    ''' Returns one candidate list per transaction id, in the same order as aTransIdList. abIsUnique
    ''' reports whether every id has exactly one candidate.
    ''' </summary>
    Protected Function CreateCommandList(ByVal aCommandList As CCommandList, _
           ByVal aTransIdList As CProcessTransIdList, ByVal aType As CCommand.eType, _
           ByRef abIsUnique As Boolean) As CCommandList()
        Dim aCommandsList(aTransIdList.Count - 1) As CCommandList
        abIsUnique = True
        Dim i As Integer
        For i = 0 To aTransIdList.Count - 1
            aCommandsList(i) = New CCommandList(CCommandList.eType.ctPool)
            Dim aTransId As IProcessTransId = aTransIdList(i)
            aCommandsList(i) = aCommandList.GetCommands(aTransId, aType, False)
            ' A transaction id with no command makes the whole set uncoverable, so Nothing is
            ' returned. abIsUnique may already be partly updated at that point.
            If aCommandsList(i).Count = 0 Then
                Return Nothing
            End If
            abIsUnique = abIsUnique And (aCommandsList(i).Count = 1)
        Next
        Return aCommandsList
    End Function

    ''' <summary>
    ''' A missing list or command contributes 0. For example, a list metric of 12 plus a command
    ''' metric of 4 gives 16.
    ''' </summary>
    Protected Function CalcMetric(ByVal aCommandList As CCommandList, ByVal aCommand As CCommand) As Double
        Dim fMetric As Double = 0
        If Not aCommandList Is Nothing Then
            fMetric += aCommandList.CalcMetric
        End If
        If Not aCommand Is Nothing Then
            fMetric += aCommand.CalcMetric
        End If
        Return fMetric
    End Function

    Public Function GetCommands(ByVal aCommandList As CCommandList, ByVal aTransIdList As CProcessTransIdList, _
            ByVal aTransTable As CCommandTransTable, ByVal aType As CCommand.eType) As CCommandList
        If aTransIdList.Count = 0 Then
            Return Nothing
        End If

        Dim alCommandsList() As CCommandList = Nothing
        Dim bIsUnique As Boolean = True
        If aTransTable Is Nothing Then
            alCommandsList = CreateCommandList(aCommandList, aTransIdList, aType, bIsUnique)
        Else
            alCommandsList = aTransTable.GetCommandsList(aTransIdList, aType, bIsUnique)
        End If
        If alCommandsList Is Nothing Then
            Return Nothing
        End If

        ' A single transaction id with a single candidate needs no search.
        If alCommandsList.Length = 1 AndAlso alCommandsList(0).Count = 1 Then
            Return alCommandsList(0)
        End If
        ' When every id has exactly one candidate there is nothing to choose, so all candidates
        ' are concatenated in order.
        If bIsUnique Then
            Dim aBestCommand As New CCommandList(CCommandList.eType.ctUtility)
            Dim i As Integer
            For i = 0 To alCommandsList.Length - 1
                aBestCommand.Add(alCommandsList(i))
            Next
            Return aBestCommand
        End If
        Return FindOptimize(alCommandsList, aTransIdList, aType)
    End Function

    Public Function GetCommands(ByVal aCommandList As CCommandList, _
            ByVal aTransIdList As CProcessTransIdList, ByVal aType As CCommand.eType) As CCommandList
        Return GetCommands(aCommandList, aTransIdList, Nothing, aType)
    End Function
End Class
