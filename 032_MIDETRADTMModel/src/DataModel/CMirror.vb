Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.ChannelModel
Imports MIDETRA.DTM.Model.DataServer

Namespace DataModel

    ''' <summary>
    ''' The process mirror of the device model inside a transaction server: the data that every
    ''' block, group and parameter shares (IMirrorGlobalData), the dictionary of the current
    ''' language, the dependences that the parser built, and the communication module that maps
    ''' the mirror's trans ids to device commands. The DTM's mirror derives from it and creates the
    ''' concrete blocks and groups.
    ''' </summary>
    Partial Public MustInherit Class CMirror
        Inherits CProcessMirror
        Implements IMirrorGlobalData, IParameterNotify

#Region "declarations"

        Private m_CallContext As New CCallContext
        Private m_LanguageTable As CLanguageTable = Nothing
        Private m_Dependences As CParserCollection = Nothing
        Private m_ComModule As CZenvitecCommunicationModule = Nothing
        Private m_MainDependTable As CMainDependTable = Nothing
        Private m_SDCDependTable As CSDCDependTable = Nothing
        ''' <summary>The provider of just-in-time parses (the transaction server).</summary>
        Protected m_DependParseProvider As IDependParseProvider = Nothing

#End Region

#Region "constructors"

        Protected Sub New(ByVal aServer As DataServer.CTransServer)
            MyBase.New(aServer)
        End Sub

        Protected Sub New(ByVal aMirror As CMirror, ByVal aServer As DataServer.CTransServer, ByVal aCloneProvider As ICloneProvider)
            MyBase.New(aMirror, aServer, aCloneProvider)
            m_LanguageTable = aMirror.m_LanguageTable
            m_Dependences = aMirror.m_Dependences
            If aMirror.m_MainDependTable IsNot Nothing Then m_MainDependTable = New CMainDependTable(aMirror.m_MainDependTable, aCloneProvider)
            If aMirror.m_SDCDependTable IsNot Nothing Then m_SDCDependTable = New CSDCDependTable(aMirror.m_SDCDependTable, aCloneProvider)
        End Sub

#End Region

#Region "IMirrorGlobalData"

        Public ReadOnly Property CallContext() As CCallContext Implements IMirrorGlobalData.CallContext
            Get
                Return m_CallContext
            End Get
        End Property

        ''' <summary>
        ''' The environment of the transaction server that holds this mirror.
        ''' </summary>
        Public ReadOnly Property Environment() As CAppEnvironment Implements IMirrorGlobalData.Environment
            Get
                Dim aServer As DataServer.CTransServer = TryCast(m_Provider, DataServer.CTransServer)
                If aServer Is Nothing Then Return Nothing
                Return aServer.Environment
            End Get
        End Property

        Public Overridable ReadOnly Property ParamHistory() As IProcessHistory Implements IMirrorGlobalData.ParamHistory
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property ParameterNotify() As IParameterNotify Implements IMirrorGlobalData.ParameterNotify
            Get
                Return Me
            End Get
        End Property

#End Region

#Region "IParameterNotify"

        ''' <summary>
        ''' An edit out of the parameter's range is refused; one in range is stored as a change.
        ''' </summary>
        Public Function EditValue(ByVal astrClient As String, ByVal aParameter As CParameter, ByVal aValue As CProcessValue) As Boolean Implements IParameterNotify.EditValue
            If aValue Is Nothing OrElse Not aParameter.CheckRange(aValue) Then Return False
            Return SetValue(astrClient, aParameter, aValue, False)
        End Function

        ''' <summary>
        ''' Stores the value as a change, recorded for the client (restorable until its recording
        ''' stops); forced, the device is read back at once.
        ''' </summary>
        Public Function SetValue(ByVal astrClient As String, ByVal aParameter As CParameter, ByVal aValue As CProcessValue, ByVal abForced As Boolean) As Boolean Implements IParameterNotify.SetValue
            Return SetValueWait(aParameter, aValue, abForced, New CProcessHistoryClient(astrClient))
        End Function

#End Region

#Region "databases"

        ''' <summary>
        ''' The opened communication database of the model's protocol, or Nothing.
        ''' </summary>
        Public Function CreateCommunicationBase(ByVal aModelBase As CModelBase) As CCommunicationBase
            Dim aZenvitecModelBase As CZenvitecModelBase = TryCast(aModelBase, CZenvitecModelBase)
            If aZenvitecModelBase Is Nothing Then Return Nothing
            Return aZenvitecModelBase.CreateCommunicationBase()
        End Function

        ''' <summary>
        ''' The channel database of the model's protocol (not yet opened), or Nothing.
        ''' </summary>
        Public Function CreateChannelBase(ByVal aModelBase As CModelBase) As CChannelBase
            Dim aZenvitecModelBase As CZenvitecModelBase = TryCast(aModelBase, CZenvitecModelBase)
            If aZenvitecModelBase Is Nothing Then Return Nothing
            Return aZenvitecModelBase.CreateChannelBase()
        End Function

#End Region

#Region "communication"

        ''' <summary>
        ''' Gives the parameters the server keys of the protocol's column (the trans ids), maps the
        ''' mirror's trans ids to the commands of the module and gives the response codes the texts
        ''' of the communication database's language.
        ''' </summary>
        Public Function InitCommunication(ByVal aModelBase As CModelBase, ByVal aComBase As CCommunicationBase, _
                                          ByVal aComModule As CZenvitecCommunicationModule) As Boolean
            If aComModule Is Nothing OrElse aComBase Is Nothing Then Return False
            Dim aZenvitecModelBase As CZenvitecModelBase = TryCast(aModelBase, CZenvitecModelBase)
            If aZenvitecModelBase IsNot Nothing Then ReadServerTransId(New Object() {aComBase, New CSDCParameterTable(aZenvitecModelBase, aZenvitecModelBase.Protocol)})
            If Not aComModule.Init(aComBase, TransIdArray) Then Return False
            If aModelBase IsNot Nothing AndAlso aModelBase.ComLanguageTable IsNot Nothing Then
                aComModule.SetLanguage(aModelBase.ComLanguageTable)
            End If
            m_ComModule = aComModule
            Return True
        End Function

        Public Sub ClearCommunication()
            m_ComModule = Nothing
        End Sub

        Public ReadOnly Property CommunicationModule() As CZenvitecCommunicationModule
            Get
                Return m_ComModule
            End Get
        End Property

#End Region

#Region "dependences"

        ''' <summary>
        ''' Takes over the dependences of a finished parse; SetLanguage re-labels them.
        ''' </summary>
        Public Overridable Sub ParseCompleted(ByVal aParser As CZenvitecDependParser)
            If aParser Is Nothing Then Return
            m_Dependences = aParser.Dependences
            ParseMainTables(aParser)
            If m_LanguageTable IsNot Nothing Then SetLanguageDependences(m_LanguageTable)
        End Sub

        ''' <summary>
        ''' The settings of the model (_MAIN) and of its primary protocol (_SDC_ table) as parsed
        ''' dependences of their Name column.
        ''' </summary>
        Private Sub ParseMainTables(ByVal aParser As CZenvitecDependParser)
            Dim aMainTable As New CZenvitecMainTable
            If Not aMainTable.Open(aParser.Database) Then Return
            Dim aMainDepend As CZenvitecDependTable = aParser.ParseTable(aMainTable, String.Empty, False)
            If aMainDepend Is Nothing Then Return
            m_MainDependTable = CMainDependTable.Create(aMainDepend, aMainTable)
            m_Dependences.AddDepend(CZenvitecTable.MAIN, m_MainDependTable)

            If aMainTable.PrimProtocolRow = -1 Then Return
            Dim aSDCTable As New CZenvitecSDCTable
            If Not aSDCTable.Open(aParser.Database, m_MainDependTable.PrimProtocol) Then Return
            Dim aSDCDepend As CZenvitecDependTable = aParser.ParseTable(aSDCTable, String.Empty, False)
            If aSDCDepend Is Nothing Then Return
            m_SDCDependTable = CSDCDependTable.Create(aSDCDepend)
            m_Dependences.AddDepend(m_MainDependTable.PrimProtocol, m_SDCDependTable)
        End Sub

        Public ReadOnly Property MainDependTable() As CMainDependTable
            Get
                Return m_MainDependTable
            End Get
        End Property

        Public ReadOnly Property SDCDependTable() As CSDCDependTable
            Get
                Return m_SDCDependTable
            End Get
        End Property

        Public ReadOnly Property Dependences() As CParserCollection
            Get
                Return m_Dependences
            End Get
        End Property

        ''' <summary>
        ''' Runs the model's global validation (the dependence of the _MAIN row GLOBALVALIDATE) for
        ''' the action, as the global action of the call context.
        ''' </summary>
        Public Sub DoGlobalValidate(ByVal aAction As CCallContext.eAction)
            If m_MainDependTable Is Nothing OrElse m_MainDependTable.GlobalValidate Is Nothing Then Return
            m_CallContext.EnterGlobalAction(aAction)
            Dim aGlobalValidate As New CGlobalValidate(m_MainDependTable.GlobalValidate)
            aGlobalValidate.Execute(aAction)
        End Sub

        Private Function SetLanguageDependences(ByVal aLanguageTable As CLanguageTable) As Boolean
            If m_Dependences Is Nothing Then Return False
            Dim bOK As Boolean = True
            For Each aLangDepend As CLangDepend In m_Dependences.LangDependences.Values
                bOK = bOK And aLangDepend.SetLanguage(aLanguageTable)
            Next
            Return bOK
        End Function

#End Region

#Region "orders"

        ''' <summary>
        ''' Ends an order that cannot be executed: the order gets the response code as its error
        ''' code, with the text of the code's dictionary key, and is cancelled.
        ''' </summary>
        Public Function CancelCommandOrder(ByVal aOrder As CProcessOrder, ByVal anErrorCode As CCommandOrder.eResponseCode) As CProcessOrder.eState
            Dim strError As String = GetDictonaryText(CCommandOrder.GetResponseCodeKey(anErrorCode))
            aOrder.ErrorCode = New CProcessTagErrorCode(anErrorCode, CProcessTagErrorCode.eTier.ctCommunication, strError)
            Return CancelOrder(aOrder)
        End Function

        ''' <summary>
        ''' Records the parameters that a parameter's server key refers to (the reference entries
        ''' of its protocol column) in the block of the parameter.
        ''' </summary>
        Public Function AddComRefParams(ByVal aTransId As IProcessTransId, ByVal astrBlockName As String, ByVal astrServerKeys() As String) As Integer
            Dim aBlock As CBlock = TryCast(GetBlock(New CProcessKey(astrBlockName)), CBlock)
            Dim aParameter As CParameter = TryCast(Blocks.GetTag(aTransId), CParameter)
            If aBlock Is Nothing OrElse aParameter Is Nothing Then Return 0
            Return aBlock.AddComRefParams(aParameter, astrServerKeys)
        End Function

#End Region

#Region "group orders"

        ''' <summary>
        ''' The parameters to load for a group path: the group whose ID is the path's last segment,
        ''' or, for an empty path, every root group with all its children.
        ''' </summary>
        Private Function BuildLoadList(ByVal astrGroupPath As String, ByVal anDirection As CGroup.eTransDirection, _
                                       ByVal abChilds As Boolean) As CProcessTagList
            Dim strGroupId As String = astrGroupPath
            Dim nPos As Integer = strGroupId.LastIndexOfAny(New Char() {"\"c, "/"c})
            If nPos <> -1 Then strGroupId = strGroupId.Substring(nPos + 1)

            Dim aGroups As CProcessGroupList = GetGroups(String.Empty)
            Dim aObjects As New CProcessObjectList
            For nGroup As Integer = 0 To aGroups.Count - 1
                Dim aGroup As CGroup = TryCast(aGroups(nGroup), CGroup)
                If aGroup Is Nothing Then Continue For
                If strGroupId = String.Empty Then
                    If aGroup.IsRoot Then aObjects.Add(aGroup.BuildLoadList(anDirection, True))
                ElseIf aGroup.Id = strGroupId Then
                    aObjects.Add(aGroup.BuildLoadList(anDirection, abChilds))
                End If
            Next nGroup

            Dim aTags As New CProcessTagList
            aTags.Create(aObjects, True)
            Return aTags
        End Function

        ''' <summary>
        ''' A read (upload) or write (download) order over the parameters of a group path, with the
        ''' validation of its direction and the progress reported under the invoke id; a frame's
        ''' up- or download (abUpDownload) is complete and without validation. Nothing when the path
        ''' gives no parameters.
        ''' </summary>
        Private Function CreateGroupOrder(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abChilds As Boolean, _
                                         ByVal abWrite As Boolean, ByVal aProgress As IWorkProgress, Optional ByVal abUpDownload As Boolean = False) As COrder
            Dim aTags As CProcessTagList
            If abWrite Then
                aTags = BuildLoadList(astrGroupPath, CGroup.eTransDirection.otDownload, abChilds)
            Else
                aTags = BuildLoadList(astrGroupPath, CGroup.eTransDirection.otUpload, abChilds)
            End If
            If aTags.Count = 0 Then Return Nothing

            Dim aOrder As COrder = TryCast(m_Provider.CreateProcessOrder(), COrder)
            If aOrder Is Nothing Then Return Nothing
            aOrder.Init()
            aOrder.Read = Not abWrite
            aOrder.Write = abWrite
            aTags.BuildOrder(aOrder)

            If aProgress Is Nothing Then aProgress = New CCommunicationProgress(astrInvokeId)
            Dim nValidate As COrder.eValidateType = COrder.eValidateType.voRead
            If abWrite Then nValidate = COrder.eValidateType.voWrite
            If ValidationSuppressed OrElse abUpDownload Then nValidate = COrder.eValidateType.voNone
            aOrder.TransArguments = COrder.PackTransArgs(nValidate, abUpDownload OrElse astrGroupPath = String.Empty, False, aProgress)
            Return aOrder
        End Function

        ''' <summary>
        ''' Group up- and downloads without validation; a DTM's mirror sets it from its configuration.
        ''' </summary>
        Protected Overridable ReadOnly Property ValidationSuppressed() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The order of a frame's upload or download of a group path, which the data server runs
        ''' itself as the frame's transaction (the online parameters, for complete orders). It has
        ''' no validation phase, so that the frame's transaction ends with it. Done, it comes back
        ''' to the mirror as an asynchronous order does, which takes over its values, and then ends
        ''' the data server's pending transaction.
        ''' </summary>
        Private Function CreateUpDownloadOrder(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abChilds As Boolean, _
                                               ByVal abWrite As Boolean) As COrder
            Dim aOrder As COrder = CreateGroupOrder(astrInvokeId, astrGroupPath, abChilds, abWrite, Nothing, True)
            If aOrder Is Nothing Then Return Nothing
            aOrder.ServerCallback = AddressOf AsyncCallbackProcessOrder
            Dim aDeviceProvider As IDeviceProvider = TryCast(m_Provider, IDeviceProvider)
            aOrder.Client = New CProcessOrderClient(Nothing, _
                Sub(aDone As CProcessOrder, aClient As IProcessObject)
                    If aDeviceProvider IsNot Nothing Then aDeviceProvider.CancelPendingTransaction(CType(aDone, COrder))
                End Sub)
            Return aOrder
        End Function

        Public Function GetReadGroupValidatedOrder(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abReadChilds As Boolean) As COrder
            Return CreateUpDownloadOrder(astrInvokeId, astrGroupPath, abReadChilds, False)
        End Function

        Public Function GetWriteGroupValidatedOrder(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abWriteChilds As Boolean) As COrder
            Return CreateUpDownloadOrder(astrInvokeId, astrGroupPath, abWriteChilds, True)
        End Function

        ''' <summary>
        ''' Reads the parameters of a group path from the device.
        ''' </summary>
        Public Function ReadGroup(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abReadChilds As Boolean, _
                                  ByVal aProgress As IWorkProgress) As Boolean
            Dim aOrder As COrder = CreateGroupOrder(astrInvokeId, astrGroupPath, abReadChilds, False, aProgress)
            If aOrder Is Nothing Then Return False
            Return ReadOrder(aOrder) >= 0
        End Function

        ''' <summary>
        ''' Writes the parameters of a group path to the device.
        ''' </summary>
        Public Function WriteGroup(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abWriteChilds As Boolean, _
                                   ByVal aProgress As IWorkProgress) As Boolean
            Dim aOrder As COrder = CreateGroupOrder(astrInvokeId, astrGroupPath, abWriteChilds, True, aProgress)
            If aOrder Is Nothing Then Return False
            Return WriteOrder(aOrder) >= 0
        End Function

        Public Function WriteGroup(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abWriteChilds As Boolean) As Boolean
            Return WriteGroup(astrInvokeId, astrGroupPath, abWriteChilds, Nothing)
        End Function

        ''' <summary>
        ''' The parameters of an order whose values are invalid, so that the order must not go to
        ''' the device. A transfer that the device refused before does not make a value invalid.
        ''' </summary>
        Public Function GetValidateFailedParams(ByVal aOrder As CProcessOrder) As CProcessTagList
            Dim aFailed As New CProcessTagList
            For nIndex As Integer = 0 To aOrder.Count - 1
                Dim aParameter As CParameter = TryCast(Blocks.GetTag(aOrder.GetTransId(nIndex)), CParameter)
                If aParameter IsNot Nothing AndAlso aParameter.IsInvalidModified Then aFailed.Add(aParameter)
            Next nIndex
            Return aFailed
        End Function

#End Region

#Region "command flow"

        ''' <summary>
        ''' Runs the statements of a private function's command flow one after the other as one
        ''' order over the parameters that the statement's server keys name: each done statement is
        ''' handed to the callback, then the next one is sent with its values.
        ''' </summary>
        Private Function ExecuteCommandFlowClass(ByVal astrInvokeId As String, ByVal aFlowClass As CCommandFlowClass, _
                                                 ByVal abValidate As Boolean, ByVal abWrite As Boolean, _
                                                 ByVal apCallback As CTransClient.DispatchDelegate) As CCommandOrder.eResponseCode
            If aFlowClass Is Nothing OrElse Not aFlowClass.IsExecutable Then Return CCommandOrder.eResponseCode.coInvNumOfValues
            Dim aStatement As ICommandStatement = aFlowClass.CurrentStatement
            If aStatement Is Nothing OrElse aStatement.ServerKeys.Length = 0 Then Return CCommandOrder.eResponseCode.coNoParameters

            Dim aTags As New CProcessTagList
            For Each strKey As String In aStatement.ServerKeys
                Dim nIndex As Integer = TransIdArray.FindServerKey(strKey)
                If nIndex = -1 Then Return CCommandOrder.eResponseCode.coSDCEmpty
                Dim aTag As CProcessTag = Blocks.GetTag(TransIdArray(nIndex))
                If aTag Is Nothing Then Return CCommandOrder.eResponseCode.coSDCEmpty
                aTags.Add(aTag)
            Next

            Dim aOrder As CCommandOrder = TryCast(m_Provider.CreateProcessOrder(), CCommandOrder)
            If aOrder Is Nothing Then Return CCommandOrder.eResponseCode.coNoCommand
            aOrder.Init()
            aOrder.Read = Not abWrite
            aOrder.Write = abWrite
            aTags.BuildOrder(aOrder)

            Dim nValidate As COrder.eValidateType = COrder.eValidateType.voNone
            If abValidate Then
                nValidate = COrder.eValidateType.voRead
                If abWrite Then nValidate = COrder.eValidateType.voWrite
            End If
            aOrder.TransArguments = COrder.PackTransArgs(nValidate, False, True, New CCommunicationProgress(astrInvokeId))
            If Not aOrder.FirstCommand(aFlowClass) Then Return CCommandOrder.eResponseCode.coInvNumOfValues

            aOrder.Client = New CProcessOrderClient(Nothing, _
                Sub(aDone As CProcessOrder, aClient As IProcessObject)
                    If apCallback IsNot Nothing Then apCallback.Invoke(Nothing, aDone)
                    ' the done order goes out again, ready, with the next statement's values
                    If aOrder.NextCommand() Then
                        aOrder.SetReady()
                        SubmitOrder(aOrder, abWrite)
                    End If
                End Sub)

            If Not SubmitOrder(aOrder, abWrite) Then Return CCommandOrder.eResponseCode.coCommError
            Return CCommandOrder.eResponseCode.coSuccess
        End Function

        Private Function SubmitOrder(ByVal aOrder As CProcessOrder, ByVal abWrite As Boolean) As Boolean
            If abWrite Then Return WriteOrder(aOrder) >= 0
            Return ReadOrder(aOrder) >= 0
        End Function

        Public Function ReadCommandFlowClass(ByVal astrInvokeId As String, ByVal aFlowClass As CCommandFlowClass, _
                                             ByVal abValidate As Boolean, ByVal apCallback As CTransClient.DispatchDelegate) As CCommandOrder.eResponseCode
            Return ExecuteCommandFlowClass(astrInvokeId, aFlowClass, abValidate, False, apCallback)
        End Function

        Public Function WriteCommandFlowClass(ByVal astrInvokeId As String, ByVal aFlowClass As CCommandFlowClass, _
                                              ByVal abValidate As Boolean, ByVal apCallback As CTransClient.DispatchDelegate) As CCommandOrder.eResponseCode
            Return ExecuteCommandFlowClass(astrInvokeId, aFlowClass, abValidate, True, apCallback)
        End Function

#End Region

#Region "global update"

        ''' <summary>
        ''' Registers (or deregisters) the trigger at every parameter that controls a parameter in
        ''' the context, so that the trigger hears of each change that re-validates another
        ''' parameter.
        ''' </summary>
        Private Function RegisterControlingParams(ByVal anContext As CParameter.eControlingContext, _
                                                  ByVal aTrigger As CProcessTrigger, ByVal abRegister As Boolean) As Boolean
            Dim aParamList As New CControlingParamList
            For nBlock As Integer = 0 To Blocks.Count - 1
                Dim aBlock As CBlock = TryCast(Blocks(nBlock), CBlock)
                If aBlock IsNot Nothing Then aBlock.BuildControlingParams(String.Empty, aParamList, anContext)
            Next nBlock

            Dim bOK As Boolean = True
            For nParam As Integer = 0 To aParamList.Count - 1
                Dim aParameter As CParameter = aParamList(nParam)
                For nBlock As Integer = 0 To Blocks.Count - 1
                    Dim aBlock As CProcessBlock = Blocks(nBlock)
                    If aBlock IsNot Nothing AndAlso aBlock.Tags.IndexOf(aParameter) <> -1 Then
                        If abRegister Then
                            bOK = Register(aBlock.Key, aParameter.Name, aTrigger, True) AndAlso bOK
                        Else
                            bOK = Deregister(aBlock.Key, aParameter.Name, aTrigger, True) AndAlso bOK
                        End If
                        Exit For
                    End If
                Next nBlock
            Next nParam
            Return bOK
        End Function

        Public Function RegisterGlobalUpdate(ByVal anContext As CParameter.eControlingContext, ByVal aTrigger As CProcessTrigger) As Boolean
            Return RegisterControlingParams(anContext, aTrigger, True)
        End Function

        Public Function DeregisterGlobalUpdate(ByVal anContext As CParameter.eControlingContext, ByVal aTrigger As CProcessTrigger) As Boolean
            Return RegisterControlingParams(anContext, aTrigger, False)
        End Function

#End Region

#Region "parser"

        ''' <summary>
        ''' A parser of the model's dependences over the mirror's groups and blocks. Without
        ''' just-in-time parsing the groups, blocks and separators are parsed at once.
        ''' </summary>
        Public Function CreateParser(ByVal aModelBase As CProcessModelBase, ByVal abJitParse As Boolean) As CZenvitecDependParser
            Dim aBase As CModelBase = TryCast(aModelBase, CModelBase)
            If aBase Is Nothing Then Return Nothing
            Dim aModelDatabase As CZenvitecModelDatabase = TryCast(aBase.ModelDatabase, CZenvitecModelDatabase)
            If aModelDatabase Is Nothing Then Return Nothing

            m_DependParseProvider = TryCast(m_Provider, IDependParseProvider)
            Dim aParser As CZenvitecDependParser = CreateDependParser(aModelDatabase)
            If Not aParser.Create(GetGroups(String.Empty), Blocks, New CProcessKey(aModelDatabase.SingletonBlockName), Me) Then Return Nothing
            If Not abJitParse Then
                aParser.ParseGroups()
                For nBlock As Integer = 0 To Blocks.Count - 1
                    Dim aBlock As CBlock = TryCast(Blocks(nBlock), CBlock)
                    If aBlock IsNot Nothing Then aParser.ParseBlock(aBlock)
                Next nBlock
                aParser.ParseSeparators()
            End If
            Return aParser
        End Function

        ''' <summary>
        ''' The parser of the model's dependences; a DTM may parse with its own depends.
        ''' </summary>
        Protected Overridable Function CreateDependParser(ByVal aModelDatabase As CZenvitecModelDatabase) As CZenvitecDependParser
            Return New CZenvitecDependParser(aModelDatabase, m_DependParseProvider, EventLog)
        End Function

        ''' <summary>
        ''' Prepares the data before CProcessMirror initialises the blocks: each block's parameter
        ''' table is parsed, linked to the block's tags and handed to the model base, whose block
        ''' data the tags are read from; each group takes its row, its items' rows (of the joined
        ''' tree) and its separators; the parser's dependences become the mirror's.
        ''' </summary>
        Protected Overrides Function ConfirmInit(ByVal aModelBase As CProcessModelBase) As Boolean
            Dim aParser As CZenvitecDependParser = CreateParser(aModelBase, True)
            If aParser Is Nothing Then Return False
            Dim aSemanticTable As New CZenvitecSemanticTable
            aSemanticTable.Open(aParser.Database)
            For nBlock As Integer = 0 To Blocks.Count - 1
                Dim aBlock As CBlock = TryCast(Blocks(nBlock), CBlock)
                If aBlock Is Nothing Then Continue For
                Dim aBlockDepend As CZenvitecDependTable = aParser.ParseBlock(aBlock)
                If aBlockDepend Is Nothing OrElse Not aBlock.PrepareInit(aBlockDepend, aSemanticTable) Then Return False
                CType(aModelBase, CModelBase).AddBlockDependTable(aBlock.Key, aBlockDepend)
            Next nBlock
            Dim aGroupDepend As CZenvitecDependTable = aParser.ParseGroups()
            Dim aSeparatorDepend As CZenvitecDependTable = aParser.ParseSeparators()
            Dim aViewProperties As New Hashtable
            Dim aGroups As CProcessGroupList = GetGroups(String.Empty)
            For nGroup As Integer = 0 To aGroups.Count - 1
                Dim aGroup As CGroup = TryCast(aGroups(nGroup), CGroup)
                If aGroup IsNot Nothing Then aGroup.PrepareInit(aGroupDepend, aGroupDepend, aGroupDepend, aSeparatorDepend, aViewProperties)
            Next nGroup
            ParseCompleted(aParser)
            Return MyBase.ConfirmInit(aModelBase)
        End Function

        Protected Overrides ReadOnly Property EventLog() As IEventLog
            Get
                Dim aEnvironment As CAppEnvironment = Environment
                If aEnvironment Is Nothing Then Return Nothing
                Return aEnvironment.EventLog
            End Get
        End Property

#End Region

#Region "language"

        ''' <summary>
        ''' Makes the table the mirror's dictionary and gives every language dependence (the labels
        ''' of groups, parameters and values) its texts. A sub-server's mirror shares the
        ''' dependences of its main mirror and takes only the dictionary.
        ''' </summary>
        Public Function SetLanguage(ByVal aLanguageTable As CLanguageTable, ByVal abIsSubserver As Boolean) As Boolean
            If aLanguageTable Is Nothing Then Return False
            m_LanguageTable = aLanguageTable
            If abIsSubserver Then Return True
            Return SetLanguageDependences(aLanguageTable)
        End Function

        Public ReadOnly Property LanguageTable() As CLanguageTable
            Get
                Return m_LanguageTable
            End Get
        End Property

        ''' <summary>
        ''' The text of the key in the device's dictionary; "?key" without a dictionary.
        ''' </summary>
        Public Shared Function GetDictonaryText(ByVal aLanguageTable As CLanguageTable, ByVal astrKey As String) As String
            If aLanguageTable Is Nothing Then Return "?" & astrKey
            Return aLanguageTable.GetText(astrKey)
        End Function

        ''' <summary>
        ''' The text of the key in the first dictionary that holds it (the device's, then the
        ''' application's).
        ''' </summary>
        Public Shared Function GetAllDictonaryText(ByVal aLanguageTable As CLanguageTable, ByVal astrKey As String) As String
            If aLanguageTable Is Nothing Then Return "?" & astrKey
            Return aLanguageTable.GetTextFromFirst(astrKey)
        End Function

        Public Function GetDictonaryText(ByVal astrKey As String) As String
            Return GetDictonaryText(m_LanguageTable, astrKey)
        End Function

        Public Function GetAllDictonaryText(ByVal astrKey As String) As String
            Return GetAllDictonaryText(m_LanguageTable, astrKey)
        End Function

#End Region

    End Class

End Namespace
