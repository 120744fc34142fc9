' Builds and looks up protocol commands for process transaction ids on top of a communication
' database. Create must run first: it opens the base's command table and fills the command pool
' using the subclass factory CreateCommand. Init then initializes every command and builds a
' CCommandTransTable that maps each transaction id to its commands. Callers pass a transaction id
' list to GetCommands or GetMultiCommands. The list is split into device and pseudo ids, and each
' part is resolved through the pool, the translation table or the optimizer.
#Region "imports"

Imports LANTAVIA.Libraries.ProcessModel
Imports LANTAVIA.Libraries.EventLog

#End Region

Public MustInherit Class CCommunicationModule
#Region "declarations"

    ''' <summary>
    ''' Set from the base's Protocol by Create and returned by the Protocol property.
    ''' </summary>
    Private m_strProtocol As String = String.Empty
    ''' <summary>
    ''' Pool of every command built by Create. Init initializes these commands, and the lookups read
    ''' from this pool.
    ''' </summary>
    Private m_Commands As _
        New CCommandList(CCommandList.eType.ctPool)

    Protected m_EventLog As IEventLog = Nothing

    ''' <summary>
    ''' Stays Nothing until Init runs. While it is Nothing, GetCommands takes the pool path and
    ''' CompleteTransIdList returns False.
    ''' </summary>
    Private m_TransTable As CCommandTransTable = Nothing

    ''' <summary>
    ''' Default optimize flag for the overloads that take no flag of their own; derived classes may
    ''' set it.
    ''' </summary>
    Protected m_bOptimize As Boolean = False

#End Region

#Region "private methods"

    '-----------------------------------------------------------------------------------
    '   Create commands
    '-----------------------------------------------------------------------------------
    Private Function CreateCommandList(ByVal aComBase As CCommunicationBase, _
        ByVal aCommandTable As CCommandTable, _
        ByVal aCommands As CCommandList) As Boolean

        ' Stops with False before any command is built if the table cannot be opened.
        If Not aCommandTable.Open() Then
            CTraceLog.TraceErrorCC(m_EventLog, "Error opening command table")
            Return False
        End If

        '-- create commands

        Dim nCommands As Integer = aCommandTable.CommandCount
        CTraceLog.TraceCC(m_EventLog, "Creating {0} commands", nCommands)

        Dim nCreated As Integer = 0
        Dim strId As String
        Dim cmd As CCommand

        For nCmd As Integer = 0 To nCommands - 1

            strId = aCommandTable.GetCommandId(nCmd)

            ' Each command comes from the derived class's factory. A Nothing result or a failed
            ' Create is logged and skipped rather than aborting the loop.
            cmd = CreateCommand()

            If cmd Is Nothing OrElse Not cmd.Create(aComBase, strId) Then

                CTraceLog.TraceErrorCC(m_EventLog, "Error creating command {0}", _
                    strId)

            Else

                nCreated += 1
                aCommands.Add(cmd)

            End If

        Next nCmd


        '-- check valid commands

        For nCmd As Integer = 0 To aCommands.Count - 1

            ' CheckValid runs on every entry of aCommands, not only the ones added in this call.
            aCommands(nCmd).CheckValid()

        Next nCmd

        CTraceLog.TraceCC(m_EventLog, "{0} commands created", _
            nCreated)

        aCommandTable.Close()

        ' True only when every table entry produced a command; for example, 10 ids with 9 created
        ' gives False, although the 9 stay in the list.
        Return (nCommands = nCreated)

    End Function

    '-----------------------------------------------------------------------------------
    '   Complete TransIdList
    '-----------------------------------------------------------------------------------
    Private Function CompleteTransIdList(ByVal aTransIdList As CProcessTransIdList) As Boolean

        ' Without a translation table, undefined ids cannot be resolved.
        If m_TransTable Is Nothing Then Return False

        Return m_TransTable.CompleteTransIdList(aTransIdList)

    End Function

    ''' <summary>
    ''' Returns two lists indexed by CCommand.eClass, one for pseudo ids and one for device ids.
    ''' When abReleased is True, ids flagged Suspend are left out of both lists.
    ''' </summary>
    Private Function SplitTransIdList(ByVal aTransIdList As CProcessTransIdList, _
        ByVal abReleased As Boolean) As CProcessTransIdList()

        Dim aTransIdListArr() As CProcessTransIdList = { _
            New CProcessTransIdList, _
            New CProcessTransIdList}

        Dim aCurrentList As CProcessTransIdList = Nothing
        Dim transId As IProcessTransId

        For nTransId As Integer = 0 To aTransIdList.Count - 1

            transId = aTransIdList.Item(nTransId)

            If Not (abReleased AndAlso transId.Suspend) Then

                ' IsPseudo is False in this class, so everything lands in the device list unless a
                ' subclass overrides it.
                If IsPseudo(transId) Then
                    aCurrentList = aTransIdListArr(CCommand.eClass.ccPseudo)
                Else
                    aCurrentList = aTransIdListArr(CCommand.eClass.ccDevice)
                End If

                aCurrentList.Add(transId, True)

            End If

        Next nTransId

        Return aTransIdListArr

    End Function

    ''' <summary>
    ''' Chooses one of three lookups. An empty input gives an empty utility list. With no table or
    ''' an undefined list, the pool is searched and the result can be optimized. With a table, the
    ''' optimizer is used only if optimizing and some id maps to more than one command; otherwise
    ''' the table lookup is used.
    ''' </summary>
    Private Function GetCommands(ByVal aTransIdList As CProcessTransIdList, _
        ByVal aType As CCommand.eType, ByVal abOptimize As Boolean) As CCommandList

        If aTransIdList.Count = 0 Then Return New CCommandList(CCommandList.eType.ctUtility)

        Dim aCommands As CCommandList = Nothing

        If m_TransTable Is Nothing OrElse Not aTransIdList.IsDefined Then

            aCommands = m_Commands.GetCommands(aTransIdList, aType, True)

            If abOptimize Then

                Dim aOptimizer As New CCmdOptimizer

                Dim aCmd As CCommandList = aOptimizer.GetCommands(aCommands, _
                    aTransIdList, aType)

                ' If the optimizer yields Nothing, the unoptimized pool result is kept.
                If Not aCmd Is Nothing Then aCommands = aCmd

            End If

        ElseIf abOptimize AndAlso Not m_TransTable.IsUnique Then

            Dim aOptimizer As New CCmdOptimizer

            aCommands = aOptimizer.GetCommands(m_Commands, aTransIdList, _
                 m_TransTable, aType)

        Else

            aCommands = m_TransTable.GetCommands(aTransIdList, aType, True)

        End If

        Return aCommands

    End Function

    ''' <summary>
    ''' Asks the command which ids of the list it does not request, resolves undefined ones against
    ''' the table, then returns read commands for them. The resolved list is handed back through
    ''' aNotRequested.
    ''' </summary>
    Private Function GetNotRequested(ByVal aCommand As CCommand, _
        ByVal aTransIdList As CProcessTransIdList, _
        ByVal anFilter As CCommand.eCmdParamFilter, _
        ByRef aNotRequested As CProcessTransIdList) As CCommandList

        aNotRequested = aCommand.GetNotRequested(aTransIdList, anFilter)

        Dim bCompleted As Boolean = CompleteTransIdList(aNotRequested)

        Return GetCommands(aNotRequested, CCommand.eType.ctRead, m_bOptimize)

    End Function

#End Region

#Region "protected methods"

    ''' <summary>
    ''' Factory supplied by each protocol; CreateCommandList calls it once per command id.
    ''' </summary>
    Protected MustOverride Function CreateCommand() As CCommand

    Protected Sub New()

    End Sub

    Protected Sub New(ByVal aEventLog As IEventLog)

        m_EventLog = aEventLog

    End Sub

    Protected ReadOnly Property CommandList() As CCommandList
        Get
            Return m_Commands
        End Get
    End Property


    '-----------------------------------------------------------------------------------
    '   No Pseudo Ids
    '-----------------------------------------------------------------------------------
    Protected Overridable Function IsPseudo(ByVal aTransId As IProcessTransId) As Boolean

        Return False

    End Function

    Protected Overridable Function GetPseudoCommands(ByVal aTransIdList As CProcessTransIdList, _
                                                     ByVal aType As CCommand.eType) As CCommandList

        Return New CCommandList(CCommandList.eType.ctUtility)

    End Function

#End Region

#Region "public methods"

    ''' <summary>
    ''' Only the part of the list that matches aClass is resolved: device ids go through the lookup,
    ''' and pseudo ids go to GetPseudoCommands. Suspended ids are always dropped first.
    ''' </summary>
    Public Function GetCommands(ByVal aTransIdList As CProcessTransIdList, _
        ByVal aType As CCommand.eType, ByVal aClass As CCommand.eClass, _
        ByVal abOptimize As Boolean) As CCommandList

        Dim aTransIdListArr() As CProcessTransIdList = SplitTransIdList(aTransIdList, True)

        If aClass = CCommand.eClass.ccDevice Then

            Return GetCommands(aTransIdListArr(aClass), aType, abOptimize)

        Else

            Return GetPseudoCommands(aTransIdListArr(aClass), aType)

        End If

    End Function

    Public Function GetCommands(ByVal aTransIdList As CProcessTransIdList, _
        ByVal aType As CCommand.eType) As CCommandList

        Return GetCommands(aTransIdList, aType, CCommand.eClass.ccDevice, m_bOptimize)

    End Function

    Public Function GetNotRequested(ByVal aCommand As CCommand, _
        ByVal aTransIdList As CProcessTransIdList) As CCommandList

        Return GetNotRequested(aCommand, aTransIdList, CCommand.eCmdParamFilter.cmAll, Nothing)

    End Function

    Public Function GetSuspendCommands(ByVal aCommand As CCommand, _
        ByVal aTransIdList As CProcessTransIdList) As CCommandList

        Return GetNotRequested(aCommand, aTransIdList, _
            CCommand.eCmdParamFilter.cmSuspended, Nothing)

    End Function


    ''' <summary>
    ''' Rules: a list that is Nothing or empty, or that holds the wrong command type, is not
    ''' executable. A read list must cover all ids.
    ''' </summary>
    Public Function IsExecutable(ByVal aCommandList As CCommandList, _
                          ByVal aTransIdList As CProcessTransIdList, _
                          ByVal aType As CCommand.eType) As Boolean

        'Andere Möglichkeiten?
        If aCommandList Is Nothing OrElse aCommandList.Count = 0 Then Return False

        '--Falscher Kommandotyp
        If Not aCommandList.IsTypeOf(aType) Then Return False

        If aType = CCommand.eType.ctRead Then

            If Not aCommandList.CoversTransIdList(aTransIdList, False) Then Return False

        Else '--ctWrite, Suspend


            Dim aCommand As CCommand
            ' This walks every command of aCommandList. A write or
            ' suspend is executable only if, for each listed command that does not fully cover the
            ' ids, the read commands for its remaining parameters cover them.
            For nCmd As Integer = 0 To aCommandList.Count - 1

                aCommand = aCommandList(nCmd)

                'Wenn das Kommando den TransIdLst nicht ganz abdeckt
                ' wird geprüft, ob das Kommando der CommandList den TransIdLst bis zu dem Kommando abdeckt

                If Not aCommand.IsCompletely(aTransIdList) Then


                    Dim aNotRequested As CProcessTransIdList = Nothing

                    Dim aNotYetRequesteCommandList As CCommandList = GetNotRequested(aCommand, aTransIdList, CCommand.eCmdParamFilter.cmAll, aNotRequested)

                    If Not aNotYetRequesteCommandList.CoversTransIdList(aNotRequested, False) Then Return False

                End If

            Next nCmd


        End If

        Return True

    End Function

#End Region

#Region "public interface"

    ''' <summary>
    ''' Needs an open base. A Nothing or closed base returns False before anything is stored.
    ''' </summary>
    Public Overridable Function Create(ByVal aComBase As CCommunicationBase) As Boolean

        If aComBase Is Nothing Then Return False

        '-- create commands

        If Not aComBase.IsOpen Then

            CTraceLog.TraceErrorCC( _
                m_EventLog, "communication database {0} is not opened", _
                aComBase.Name)

            Return False

        End If

        m_strProtocol = aComBase.Protocol

        Dim aTable As CCommandTable

        ' The table returned here is opened and closed inside CreateCommandList.
        aTable = aComBase.CreateCommandTable()

        If Not CreateCommandList(aComBase, aTable, m_Commands) Then

            CTraceLog.TraceErrorCC(m_EventLog, "Error creating command list")

            Return False

        End If

        Return True

    End Function

    ''' <summary>
    ''' Must follow Create, because it works on the pool Create filled. Uses And rather than AndAlso
    ''' so that every command is still initialized after one fails.
    ''' </summary>
    Public Overridable Function Init(ByVal aComBase As CCommunicationBase, _
        ByVal aTransIdList As CProcessTransIdArray) As Boolean

        If aComBase Is Nothing Then Return False

        If Not aComBase.IsOpen Then

            CTraceLog.TraceErrorCC( _
                m_EventLog, "communication database {0} is not opened", _
                aComBase.Name)

            Return False

        End If

        Dim nCommands As Integer = 0
        Dim bSuccess As Boolean = True

        Dim cmd As CCommand

        For nCmd As Integer = 0 To m_Commands.Count - 1

            cmd = m_Commands(nCmd)

            bSuccess = bSuccess And cmd.Init(aComBase)

            If cmd.CheckClientSide(aTransIdList) Then nCommands += 1

        Next nCmd

        ' Replaces any earlier table on each call. The result of Create is not checked, so an
        ' incomplete mapping still takes effect.
        m_TransTable = New CCommandTransTable
        m_TransTable.Create(m_Commands, aTransIdList)

        Return bSuccess

    End Function

    Public Overridable ReadOnly Property Protocol() As String
        Get
            Return m_strProtocol
        End Get
    End Property

    ''' <summary>
    ''' Resolves device and pseudo ids together. The result is one utility list holding both
    ''' sublists, added under their class keys.
    ''' </summary>
    Public Overridable Function GetMultiCommands(ByVal aTransIdList As CProcessTransIdList, _
        ByVal aType As CCommand.eType) As CCommandList

        Dim aTransIdListArr() As CProcessTransIdList = SplitTransIdList(aTransIdList, True)
        Dim aDeviceCommandList As CCommandList = GetCommands(aTransIdListArr(0), aType, m_bOptimize)
        Dim aPseudoCommandList As CCommandList = GetPseudoCommands(aTransIdListArr(1), aType)

        GetMultiCommands = New CCommandList(CCommandList.eType.ctUtility)

        GetMultiCommands.Add(CCommand.eClass.ccDevice, aDeviceCommandList)
        GetMultiCommands.Add(CCommand.eClass.ccPseudo, aPseudoCommandList)

    End Function

    ''' <summary>
    ''' Hook for derived classes; the base accepts every list.
    ''' </summary>
    Public Overridable Function StartCommunicate(ByVal aCommandList As CCommandList) As Boolean

        Return True

    End Function

    Public Overridable Function StopCommunicate(ByVal aCommandList As CCommandList) As Boolean

        Return True

    End Function

#End Region

End Class
