Imports System.IO
Imports System.Globalization
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.DataServer

''' <summary>
''' The mirror of a device DTM's data server: the model mirror (CMirror) with the DTM's blocks,
''' groups and parameters (CDtmBlock, CDtmGroup, CDtmParameter), the user level of the frame's
''' user, the GUI's view of the data (IGUIMirror), print requests of the GUI, and the instance
''' data in the property bag.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmMirror
    Inherits CMirror
    Implements IGUIMirror, IProcessGroupCreator

#Region "Members"

    ''' <summary>Base name of the device database; its language files are NAME_iso.xml.</summary>
    Private Const DATAMODELNAME As String = "DTMDataModel"

    Protected m_DtmServerContext As CDtmServerContext = Nothing

    Private m_UserLevelTable As CUserLevelTable = Nothing
    Private m_UserRole As UserRoleStates = UserRoleStates.Observer
    Private m_bSuppressValidation As Boolean = False

    ''' <summary>Print requests of the GUIs by function id; each is handed out once.</summary>
    Private m_PrintRequests As New Hashtable
    ''' <summary>The node each print request starts at (by request).</summary>
    Private m_PrintNodes As New Hashtable
    ''' <summary>The timers of the cyclic refreshes by GUI id.</summary>
    Private m_CyclicRefreshs As New Hashtable
    ''' <summary>The mirror a sub server's mirror is cloned from, and the provider of that clone.</summary>
    Private m_Original As CDtmMirror = Nothing
    Private m_CloneProvider As ICloneProvider = Nothing

#End Region

#Region "Constructors"

    Public Sub New(ByVal aServer As CDtmServer)
        MyBase.New(aServer)
        m_DtmServerContext = aServer.DtmServerContext
    End Sub

    ''' <summary>
    ''' The mirror of a sub server: it keeps the user table and role of the original; print
    ''' requests and cyclic refreshes stay with the original.
    ''' </summary>
    Public Sub New(ByVal aMirror As CDtmMirror, ByVal aServer As CDtmServer, ByVal aCloneProvider As ICloneProvider)
        MyBase.New(aMirror, aServer, aCloneProvider)
        m_DtmServerContext = aServer.DtmServerContext
        m_UserLevelTable = aMirror.m_UserLevelTable
        m_UserRole = aMirror.m_UserRole
        m_bSuppressValidation = aMirror.m_bSuppressValidation
        m_Original = aMirror
        m_CloneProvider = aCloneProvider
        ' The clones of the original's blocks, groups and parameters share this mirror's data.
        CCloneProxy.Register(aCloneProvider, aMirror, Me)
    End Sub

#End Region

#Region "CProcessMirror overrides"

    ''' <summary>Every block holds CDtmParameter tags of this server.</summary>
    Protected Overrides Function CreateBlock() As CProcessBlock
        Return New CDtmBlock(m_DtmServerContext, Me)
    End Function

    ''' <summary>Every group is a CDtmGroup, so the GUI can navigate it.</summary>
    Protected Overrides Function CreateGroup() As CProcessGroup
        Return New CDtmGroup(Me)
    End Function

    ''' <summary>
    ''' A sub server's groups are clones of the original's (tree and view properties, items and
    ''' load order come with them); the main mirror creates its groups.
    ''' </summary>
    Private Function CreateGroupById(ByVal aGroupId As String) As CProcessGroup Implements IProcessGroupCreator.CreateGroup
        If m_Original Is Nothing Then Return CreateGroup()
        Return CType(m_Original.GetGroup(aGroupId).Clone(m_CloneProvider), CProcessGroup)
    End Function

    Public Overrides Function Clone(ByVal aTransProvider As IProcessTransProvider, ByVal aCloneProvider As ICloneProvider) As CProcessMirror
        Return New CDtmMirror(Me, CType(aTransProvider, CDtmServer), aCloneProvider)
    End Function

    ''' <summary>
    ''' A sub server's blocks and groups are clones: their dependences are parsed with the
    ''' original's, and its model (the original's running mirror) has no device database to parse.
    ''' </summary>
    Protected Overrides Function ConfirmInit(ByVal aModelBase As CProcessModelBase) As Boolean
        If m_Original IsNot Nothing Then Return True
        Return MyBase.ConfirmInit(aModelBase)
    End Function

    ''' <summary>
    ''' After the model is initialised the user level table (_LEVEL) of the device database is
    ''' read (a sub server keeps the original's); the user level of the current role is taken from it.
    ''' </summary>
    Protected Overrides Function InitCompleted(ByVal aModelBase As CProcessModelBase) As Boolean
        If Not MyBase.InitCompleted(aModelBase) Then Return False
        Dim UserLevelTable As New CUserLevelTable
        If m_Original Is Nothing AndAlso UserLevelTable.Create(CType(aModelBase, CModelBase).ModelDatabase) Then
            m_UserLevelTable = UserLevelTable
        End If
        SetUserLevelFromUserRole(CInt(m_UserRole))
        Return True
    End Function

    ''' <summary>The device database of the model base (its Zenvitec model database).</summary>
    Protected Function GetZenvitecDatabase(ByVal aModelBase As CProcessModelBase) As CZenvitecDatabase
        Dim ModelDatabase As CZenvitecModelDatabase = TryCast(CType(aModelBase, CModelBase).ModelDatabase, CZenvitecModelDatabase)
        If ModelDatabase Is Nothing Then Return Nothing
        Return ModelDatabase.Database
    End Function

    ''' <summary>
    ''' The error logging of the frame for a logging mode of the device database; by default the
    ''' frame's own setting stays (Auto).
    ''' </summary>
    Protected Overridable Function LogModeToRTLogErrorsMode(ByVal anLoggingMode As Integer) As CRTFdtContainerInterface.RTLogErrorsMode
        Return CRTFdtContainerInterface.RTLogErrorsMode.Auto
    End Function

#End Region

#Region "User"

    ''' <summary>The GUI role of the frame's user; an unknown user is an observer.</summary>
    Public Shared Function FDTUserRoleToGUIUserRole(ByVal aUserInformation As CRTUserInformation) As UserRoleStates
        Select Case aUserInformation.UserLevel
            Case CRTUserInformation.RTUserLevel.ulOperator
                Return UserRoleStates.Operator
            Case CRTUserInformation.RTUserLevel.ulMaintenance
                Return UserRoleStates.Maintenance
            Case CRTUserInformation.RTUserLevel.ulPlanningEngineer
                Return UserRoleStates.PlanningEngineer
            Case CRTUserInformation.RTUserLevel.ulAdministrator
                Return UserRoleStates.Administrator
            Case CRTUserInformation.RTUserLevel.ulOEMService
                Return UserRoleStates.OEM
            Case Else
                Return UserRoleStates.Observer
        End Select
    End Function

    ''' <summary>
    ''' Sets the role and the user level of the model: the level the device database's _LEVEL
    ''' table gives the role (observer level when it has none).
    ''' </summary>
    Public Sub SetUserLevelFromUserRole(ByVal anUserRole As Integer)
        m_UserRole = CType(anUserRole, UserRoleStates)
        Dim nLevel As Integer = CUserLevelTable.OBSERVERLEVEL
        If m_UserLevelTable IsNot Nothing Then nLevel = m_UserLevelTable.GetLevelID(anUserRole)
        If Environment IsNot Nothing Then Environment.UserLevel = nLevel
    End Sub

    ''' <summary>
    ''' Up- and downloads without validation (DTM configuration Model.SuppressValidation); the
    ''' group orders of the data model consult it (ValidationSuppressed).
    ''' </summary>
    Public Property SuppressValidation() As Boolean
        Get
            Return m_bSuppressValidation
        End Get
        Set(ByVal Value As Boolean)
            m_bSuppressValidation = Value
        End Set
    End Property

    Protected Overrides ReadOnly Property ValidationSuppressed() As Boolean
        Get
            Return m_bSuppressValidation
        End Get
    End Property

    Public ReadOnly Property UserLevel() As Integer Implements IGUIMirror.UserLevel
        Get
            If Environment Is Nothing Then Return CUserLevelTable.OBSERVERLEVEL
            Return Environment.UserLevel
        End Get
    End Property

    Public ReadOnly Property UserRole() As UserRoleStates Implements IGUIMirror.UserRole
        Get
            Return m_UserRole
        End Get
    End Property

#End Region

#Region "Dependence tables"

    ''' <summary>The main table's dependences (parsed _MAIN); Nothing before the model is parsed.</summary>
    Public ReadOnly Property MainDependTable() As CMainDependTable
        Get
            If Dependences Is Nothing Then Return Nothing
            Return TryCast(Dependences.GetDependTable(CZenvitecTable.MAIN), CMainDependTable)
        End Get
    End Property

    ''' <summary>
    ''' The dependences of the protocol's SDC table (the main table's PROTOCOL row names it, e.g.
    ''' _SDC_HART); Nothing without one.
    ''' </summary>
    Public ReadOnly Property SDCDependTable() As CSDCDependTable
        Get
            Dim MainTable As CMainDependTable = MainDependTable
            If MainTable Is Nothing Then Return Nothing
            Return TryCast(Dependences.GetDependTable(MainTable.PrimProtocol), CSDCDependTable)
        End Get
    End Property

#End Region

#Region "Parameters and groups"

    ''' <summary>Resolves the parameters that depend on others (a unit that follows a unit parameter).</summary>
    Public Function ResolveDepends() As Boolean
        Return ResolveTagsWait()
    End Function

    ''' <summary>
    ''' The tag of that name in any block; Nothing when there is none. A main parameter
    ''' ("_MAIN.DEVICE_TAG") is the tag of the main block named by its id.
    ''' </summary>
    Public Function GetParameter(ByVal astrName As String) As CParameter
        If CMainBlockDesc.IsDefined(astrName) Then
            Dim strId As String = New CMainBlockDesc().GetID(astrName)
            If strId = String.Empty Then Return Nothing
            For i As Integer = 0 To Blocks.Count - 1
                If Blocks(i).Name = CMainParameterTable.MAINPARAMETER Then Return TryCast(Blocks(i).GetTag(strId), CParameter)
            Next
            Return Nothing
        End If
        For i As Integer = 0 To Blocks.Count - 1
            Dim Tag As CProcessTag = Blocks(i).GetTag(astrName)
            If Tag IsNot Nothing Then Return TryCast(Tag, CParameter)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The DTM parameters of the blocks the path selects (CDtmBlock.IsFilteredBlock): for
    ''' "_PARAMETER" and "FDT" all blocks but the main block.
    ''' </summary>
    Public Function GetParameters(ByVal astrParameterPath As String) As ArrayList
        Dim Parameters As New ArrayList
        For i As Integer = 0 To Blocks.Count - 1
            Dim Block As CDtmBlock = CDtmBlock.TryCast(Blocks(i))
            If Block IsNot Nothing AndAlso Not CDtmBlock.IsFilteredBlock(astrParameterPath, Block) Then
                Block.GetParameters(Parameters)
            End If
        Next
        Return Parameters
    End Function

    ''' <summary>The tags of all blocks the condition selects, in block order.</summary>
    Public Function SelectParameters(ByVal aCondition As IProcessObjectSelectCondition) As CProcessTagList
        Dim TagList As New CProcessTagList
        For i As Integer = 0 To Blocks.Count - 1
            Dim Tags As CProcessTagList = Blocks(i).Tags
            For j As Integer = 0 To Tags.Count - 1
                If aCondition.Execute(Tags(j)) Then TagList.Add(Tags(j))
            Next
        Next
        Return TagList
    End Function

    ''' <summary>
    ''' The parameters of the group and all groups below it that the condition selects, each
    ''' once; an empty id is the navigation tree's root.
    ''' </summary>
    Public Function SelectParametersFromGroup(ByVal astrGroupId As String, ByVal aCondition As IProcessObjectSelectCondition) As CProcessTagList
        Dim TagList As New CProcessTagList
        Dim Node As IGUINavigationNode
        If astrGroupId = String.Empty Then
            Node = GetRootGroup()
        Else
            Node = TryCast(GetGroup(astrGroupId), CDtmGroup)
        End If
        If Node IsNot Nothing Then AddNodeParameters(Node, aCondition, TagList, New Hashtable)
        Return TagList
    End Function

    Private Sub AddNodeParameters(ByVal aNode As IGUINavigationNode, ByVal aCondition As IProcessObjectSelectCondition, _
                                  ByVal aTagList As CProcessTagList, ByVal aAdded As Hashtable)
        For Each Item As Object In aNode.GetNodeItems()
            Dim NodeItem As IGUINodeItem = TryCast(Item, IGUINodeItem)
            If NodeItem Is Nothing OrElse Not NodeItem.IsParameter Then Continue For
            Dim Tag As CProcessTag = TryCast(NodeItem.GetParameter, CProcessTag)
            If Tag Is Nothing OrElse aAdded.ContainsKey(Tag) Then Continue For
            aAdded.Add(Tag, Nothing)
            If aCondition Is Nothing OrElse aCondition.Execute(Tag) Then aTagList.Add(Tag)
        Next
        For i As Integer = 0 To aNode.ChildNodeCount - 1
            AddNodeParameters(aNode.ChildNode(i), aCondition, aTagList, aAdded)
        Next
    End Sub

    ''' <summary>The root of the navigation tree (the first _DIRECTORY tree).</summary>
    Public Overloads Function GetRootGroup() As CDtmGroup
        Return TryCast(GetRootGroup(CZenvitecTable.DIRECTORY), CDtmGroup)
    End Function

    ''' <summary>
    ''' The navigation tree a function shows. The device database has one navigation tree, and
    ''' every function shows it.
    ''' </summary>
    Public Function GetRootGroupOfFunction(ByVal astrFuncId As String) As IGUINavigationNode Implements IGUIMirror.GetRootGroupOfFunction
        Return GetRootGroup()
    End Function

    Private Function IGUIMirror_GetGroup(ByVal astrGroupId As String) As IGUINavigationNode Implements IGUIMirror.GetGroup
        Return TryCast(GetGroup(astrGroupId), CDtmGroup)
    End Function

    Private Function IGUIMirror_GetParameter(ByVal astrName As String) As IGUIParameter Implements IGUIMirror.GetParameter
        Return TryCast(GetParameter(astrName), IGUIParameter)
    End Function

    ''' <summary>
    ''' The selection of the parameters an offline or online compare takes, from the compare
    ''' states of the main table; Nothing when the states are not valid for the compare.
    ''' </summary>
    Public Function GetCompareCondition(ByVal anCompare As CParameter.eCompare) As IProcessObjectSelectCondition
        Dim strStatesKey As String = CZenvitecMainTable.OFFLINE_COMPARE_STATES
        If anCompare = CParameter.eCompare.cpOnline Then strStatesKey = CZenvitecMainTable.ONLINE_COMPARE_STATES
        If MainDependTable Is Nothing Then Return Nothing
        Return CParameter.GetCompareCondition(anCompare, MainDependTable.GetItem(strStatesKey))
    End Function

    ''' <summary>True when the main table assigns an entry to the main parameter.</summary>
    Public Function IsReferencedMainParameter(ByVal astrName As String) As Boolean
        If MainDependTable Is Nothing Then Return False
        Return MainDependTable.GetItem(astrName) <> String.Empty
    End Function

    ''' <summary>
    ''' The device diagnosis of the instance (DeviceDiagnosisStates) as the main table's
    ''' DEVICE_DIAGNOSIS function gives it; None without one.
    ''' </summary>
    Public ReadOnly Property GetDeviceDiagnosisState() As Integer
        Get
            If MainDependTable Is Nothing Then Return DeviceDiagnosisStates.None
            Dim State As Integer = DeviceDiagnosisStates.None
            Try
                Dim Depend As CProcessDepend = MainDependTable.DeviceDiagnosis.Resolve(Nothing)
                Depend.Value.GetConvertValue(State)
            Catch ex As Exception
                m_DtmServerContext.Tracer.ReportException(ex, Reflection.MethodBase.GetCurrentMethod)
                State = DeviceDiagnosisStates.None
            End Try
            Return State
        End Get
    End Property

#End Region

#Region "Transactions"

    ''' <summary>
    ''' Reads the parameters from the device in one order under the invoke id (no validation).
    ''' False when the list is empty or the order does not start.
    ''' </summary>
    Public Function ReadParamList(ByVal astrInvokeId As String, ByVal aTagList As CProcessTagList) As Boolean
        Return ReadTagList(astrInvokeId, aTagList)
    End Function

    ''' <summary>Writes the parameters to the device in one order under the invoke id.</summary>
    Public Function WriteParamList(ByVal astrInvokeId As String, ByVal aTagList As CProcessTagList) As Boolean
        Return WriteTagList(astrInvokeId, aTagList)
    End Function

    ''' <summary>Cancels the device transaction with that invoke id.</summary>
    Public Function CancelTransaction(ByVal astrInvokeId As String) As Boolean
        Return m_Provider.CancelTransaction(astrInvokeId)
    End Function

#End Region

#Region "Instance data"

    ''' <summary>
    ''' Reads the parameter values of every DTM block from the bag (keys "block.parameter").
    ''' </summary>
    Public Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag)
        For i As Integer = 0 To Blocks.Count - 1
            Dim Block As CDtmBlock = CDtmBlock.TryCast(Blocks(i))
            If Block IsNot Nothing Then Block.ReadFromPropBag(aPropBag)
        Next
    End Sub

    ''' <summary>Writes the parameter values of every DTM block to the bag.</summary>
    Public Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag)
        For i As Integer = 0 To Blocks.Count - 1
            Dim Block As CDtmBlock = CDtmBlock.TryCast(Blocks(i))
            If Block IsNot Nothing Then Block.WriteToPropBag(ParamHistory, aPropBag)
        Next
    End Sub

#End Region

#Region "Print requests"

    ''' <summary>
    ''' The print request a GUI made for the function, handed out once; Nothing when there is
    ''' none.
    ''' </summary>
    Public Function GetGUIPrintRequest(ByVal anFunctionId As Integer) As CDtmPrintFunctionCall
        SyncLock m_PrintRequests
            If Not m_PrintRequests.ContainsKey(anFunctionId) Then Return Nothing
            Dim Request As CDtmPrintFunctionCall = CType(m_PrintRequests(anFunctionId), CDtmPrintFunctionCall)
            m_PrintRequests.Remove(anFunctionId)
            Return Request
        End SyncLock
    End Function

    ''' <summary>The node a print request starts at; Nothing for the function's whole tree.</summary>
    Friend Function GetGUIPrintNode(ByVal aPrintRequest As CDtmPrintFunctionCall) As IGUINavigationNode
        Dim strNodeKey As String
        SyncLock m_PrintRequests
            strNodeKey = CStr(m_PrintNodes(aPrintRequest))
            m_PrintNodes.Remove(aPrintRequest)
        End SyncLock
        If String.IsNullOrEmpty(strNodeKey) Then Return Nothing
        Return IGUIMirror_GetGroup(strNodeKey)
    End Function

    ''' <summary>
    ''' Keeps the GUI's request to print a node (with or without the nodes below it) for the
    ''' function; the frame's documentation call of that function prints it.
    ''' </summary>
    Public Function PrintGroupParameter(ByVal astrFunctionCall As String, ByVal astrNodeKey As String, ByVal aPrintChilds As Boolean) As Boolean Implements IGUIMirror.PrintGroupParameter
        Dim Request As New CDtmPrintFunctionCall
        If Not Request.ReadXML(astrFunctionCall, m_DtmServerContext.RTContext) Then Return False
        Request.PrintChilds = aPrintChilds
        SyncLock m_PrintRequests
            m_PrintRequests(Request.FunctionId) = Request
            m_PrintNodes(Request) = astrNodeKey
        End SyncLock
        Return True
    End Function

#End Region

#Region "IGUIMirror"

    ''' <summary>The GUI's edits are no longer kept for a restore.</summary>
    Public Sub StopRecording(ByVal astrInvokeId As String) Implements IGUIMirror.StopRecording
        ClearHistory(New CProcessHistoryClient(astrInvokeId), Nothing)
    End Sub

    ''' <summary>The values the GUI's edits replaced are set again.</summary>
    Public Sub RestoreRecorded(ByVal astrInvokeId As String) Implements IGUIMirror.RestoreRecorded
        RestoreFromHistory(New CProcessHistoryClient(astrInvokeId))
    End Sub

    Private Function IGUIMirror_RegisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As IGUIObserver, ByVal abNotify As Boolean) As Boolean Implements IGUIMirror.RegisterGroup
        Return RegisterGroup(astrGroupId, astrAspect, New CDtmTrigger(aTrigger), abNotify)
    End Function

    Private Function IGUIMirror_DeregisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As IGUIObserver, ByVal abNotify As Boolean) As Boolean Implements IGUIMirror.DeregisterGroup
        Return DeregisterGroup(astrGroupId, astrAspect, New CDtmTrigger(aTrigger), abNotify)
    End Function

    Public Function ReadGroupParameter(ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aReadChilds As Boolean) As Boolean Implements IGUIMirror.ReadGroupParameter
        Return ReadGroup(astrGuiId, astrGroupId, aReadChilds, Nothing)
    End Function

    Public Function WriteGroupParameter(ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aWriteChilds As Boolean) As Boolean Implements IGUIMirror.WriteGroupParameter
        Return WriteGroup(astrGuiId, astrGroupId, aWriteChilds)
    End Function

    ''' <summary>
    ''' Reads the group every anMilliseconds for the GUI; 0 stops the refresh. A GUI has one
    ''' refresh at a time, a new one replaces it.
    ''' </summary>
    Public Function CyclicRefreshGroupParameter(ByVal anMilliseconds As Integer, ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aReadChilds As Boolean) As Boolean Implements IGUIMirror.CyclicRefreshGroupParameter
        StopCyclicRefresh(astrGuiId)
        If anMilliseconds <= 0 Then Return True
        Dim Refresh As New System.Threading.Timer(Sub(state As Object) ReadGroup(astrGuiId, astrGroupId, aReadChilds, Nothing), Nothing, 0, anMilliseconds)
        SyncLock m_CyclicRefreshs
            m_CyclicRefreshs(astrGuiId) = Refresh
        End SyncLock
        Return True
    End Function

    Private Sub StopCyclicRefresh(ByVal astrGuiId As String)
        Dim Refresh As System.Threading.Timer
        SyncLock m_CyclicRefreshs
            Refresh = CType(m_CyclicRefreshs(astrGuiId), System.Threading.Timer)
            m_CyclicRefreshs.Remove(astrGuiId)
        End SyncLock
        If Refresh IsNot Nothing Then Refresh.Dispose()
    End Sub

    ''' <summary>An action parameter's action: the parameter is written to the device.</summary>
    Public Function DoParameterAction(ByVal astrGuiId As String, ByVal aParameter As IGUIParameter) As Boolean Implements IGUIMirror.DoParameterAction
        Dim Tag As CProcessTag = TryCast(aParameter, CProcessTag)
        If Tag Is Nothing OrElse Not aParameter.IsAction Then Return False
        Dim TagList As New CProcessTagList
        TagList.Add(Tag)
        Return WriteParamList(astrGuiId, TagList)
    End Function

    ''' <summary>Stops the GUI's cyclic refresh and cancels its device transaction.</summary>
    Public Function CancelReadWriteParameter(ByVal astrGuiId As String) As Boolean Implements IGUIMirror.CancelReadWriteParameter
        StopCyclicRefresh(astrGuiId)
        Return CancelTransaction(astrGuiId)
    End Function

    ''' <summary>
    ''' The languages of the device database: those with a language file beside it
    ''' (DTMDataModel_iso.xml, iso the three-letter language name).
    ''' </summary>
    Public ReadOnly Property LanguageIds() As Integer() Implements IGUIMirror.LanguageIds
        Get
            Dim Ids As New ArrayList
            Dim strFormPath As String = m_DtmServerContext.XmlHelpers.XMLFormPath
            If Not Directory.Exists(strFormPath) Then Return New Integer() {}
            For Each Culture As CultureInfo In CultureInfo.GetCultures(CultureTypes.NeutralCultures)
                If Culture.LCID = CultureInfo.InvariantCulture.LCID Then Continue For
                Dim strFile As String = Path.Combine(strFormPath, DATAMODELNAME & "_" & Culture.ThreeLetterISOLanguageName & ".xml")
                If File.Exists(strFile) AndAlso Not Ids.Contains(Culture.LCID) Then Ids.Add(Culture.LCID)
            Next
            Return CType(Ids.ToArray(GetType(Integer)), Integer())
        End Get
    End Property

    Public ReadOnly Property CurrentLanguageId() As Integer Implements IGUIMirror.CurrentLanguageId
        Get
            Return m_DtmServerContext.RTContext.CurrentLanguageId
        End Get
    End Property

    ''' <summary>
    ''' Changes the DTM's language (the frame's stays): the DTM is told as of a language change.
    ''' </summary>
    Public Sub SetCurrentLanguageId(ByVal anId As Integer) Implements IGUIMirror.SetCurrentLanguageId
        Dim Context As CRTContext = m_DtmServerContext.RTContext
        Context.CurrentLanguageId = anId
        Context.DtmInterface.DtmEvent(CRTDtmInterface.RTDtmEventType.LanguageChanged, anId)
    End Sub

    ''' <summary>The GUI's edit of a parameter, as the parameter notify of the model takes it.</summary>
    Public Function EditParameter(ByVal astrInvokeId As String, ByVal aParameter As IGUIParameter, ByVal aValue As String) As Boolean Implements IGUIMirror.EditParameter
        Dim Parameter As CParameter = TryCast(aParameter, CParameter)
        If Parameter Is Nothing Then Return False
        Return Parameter.EditValue(astrInvokeId, aValue, ParameterNotify)
    End Function

    Private ReadOnly Property GUIEnvironment() As IGUIAppEnvironment Implements IGUIMirror.Environment
        Get
            Return TryCast(Environment, IGUIAppEnvironment)
        End Get
    End Property

    ''' <summary>True for a function of the DTM's function list that has a GUI.</summary>
    Public Function IsValidActiveXFunctionCall(ByVal aFunctionCall As String) As Boolean Implements IGUIMirror.IsValidActiveXFunctionCall
        Dim FunctionInfo As CRTDtmFunctions.CRTFunctionInfo = GetFunctionInfo(aFunctionCall)
        Return FunctionInfo IsNot Nothing AndAlso FunctionInfo.HasGui
    End Function

    ''' <summary>True for a function of the DTM's function list that can be printed.</summary>
    Public Function IsFunctionPrintable(ByVal aFunctionCall As String) As Boolean Implements IGUIMirror.IsFunctionPrintable
        Dim FunctionInfo As CRTDtmFunctions.CRTFunctionInfo = GetFunctionInfo(aFunctionCall)
        Return FunctionInfo IsNot Nothing AndAlso FunctionInfo.Printable
    End Function

    Private Function GetFunctionInfo(ByVal aFunctionCall As String) As CRTDtmFunctions.CRTFunctionInfo
        Dim Context As CRTContext = m_DtmServerContext.RTContext
        Dim FunctionMan As CDtmFunctionMan = TryCast(Context.FunctionMan, CDtmFunctionMan)
        If FunctionMan Is Nothing Then Return Nothing
        Dim FunctionCall As New CRTFunctionCall
        If Not FunctionCall.ReadXML(aFunctionCall, Context) Then Return Nothing
        Dim FunctionInfo As CRTDtmFunctions.CRTFunctionInfo = FunctionMan.GetFunctionInfo(FunctionCall)
        If FunctionInfo Is Nothing OrElse FunctionInfo.FunctionId <> FunctionCall.FunctionId Then Return Nothing
        Return FunctionInfo
    End Function

#End Region

End Class
