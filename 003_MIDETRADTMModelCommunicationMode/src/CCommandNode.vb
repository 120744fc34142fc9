' Builds a tree of commands in which each node holds one command and the transaction ids that
' reached it. Add pushes a transaction id down the tree: it is recorded at a node whose command is
' in the given list, and otherwise the tree branches into the list's other commands.
Imports System
Imports LANTAVIA.Libraries.ProcessModel

Public Class CCommandNode


#Region "Constructors"

  Public Sub New()
  End Sub


  ''' <summary>
  ''' A node made here starts with one transaction id. The parameterless constructor leaves both the
  ''' id list and the command unset.
  ''' </summary>
  Public Sub New(ByVal aTransId As IProcessTransId, _
                 ByVal aCommand As CCommand)
    m_TransIdList = New CProcessTransIdList
    m_TransIdList.Add(aTransId, True)
    m_Command = aCommand
  End Sub

#End Region


  Public Sub Add(ByVal aTransId As IProcessTransId, _
                 ByVal aCommandList As CCommandList)
    Dim c As CCmdOptimizeList
    Dim loc_lcv As Integer

    If aCommandList.Find(m_Command) <> -1 Then
      m_TransIdList.Add(aTransId, True)
    Else
      ' The remaining commands, without m_Command, become new child nodes on the first visit, or
      ' are passed to every existing child afterwards.
      c = New CCmdOptimizeList(aCommandList)
      c.Exclude(m_Command)

      If m_Childs Is Nothing Then
        ReDim m_Childs(c.Count - 1)
        For loc_lcv = 0 To c.Count - 1
          m_Childs(loc_lcv) = New CCommandNode(aTransId, c(loc_lcv))
        Next
      Else
        For loc_lcv = 0 To m_Childs.Length - 1
          m_Childs(loc_lcv).Add(aTransId, c)
        Next
      End If
      ' Restore runs after every use of c and pairs with the Exclude above.
      c.Restore()
    End If

  End Sub


  Public ReadOnly Property Command() As CCommand
    Get
      Return m_Command
    End Get
  End Property
  Private m_Command As CCommand = Nothing

  Public ReadOnly Property Childs() As CCommandNode()
    Get
      Return m_Childs
    End Get
  End Property 'Childs
  Private m_Childs As CCommandNode() = Nothing

#Region "Overrides ToString"

  Public Overrides Function ToString() As String
    Dim tmpResult As String
    Dim loc_lcv As Integer
    Dim tmpTransId As IProcessTransId
    If (Me.m_TransIdList Is Nothing) OrElse (Me.m_Command Is Nothing) Then
      Return "-,-,-"
    End If
    tmpResult = String.Empty
    For loc_lcv = 0 To m_TransIdList.Count - 1
      tmpTransId = m_TransIdList(loc_lcv)
      tmpResult = tmpResult & tmpTransId.ToString & ","
    Next
    ' Drops the trailing comma, so ids t1 and t2 appear as "t1,t2" inside the parentheses.
    tmpResult = tmpResult.TrimEnd(CType(",", Char))
    Return String.Format("{0}:{1} - ({2})", m_Command.ID, m_Command.Address.ToString, tmpResult)
  End Function

#End Region


  Private m_TransIdList As CProcessTransIdList = Nothing

End Class 'CCommandNode
