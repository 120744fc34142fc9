' Models one device parameter as a process tag whose metadata (class, state letters, range, unit,
' comment, default, edit and communication hooks) is looked up by property name in an attached
' dependency record rather than held in fields. A parameter class taken from the PARAMCLASS
' dependency turns raw values into display strings and back. A view-properties object can override
' the visible, locked, readable, writeable and status flags that would otherwise follow from the
' State letters or the tag state. During communication the order callbacks work in turn:
' ConfirmOrder runs the PreRead or PreWrite hook, OrderCompleted records the error code and marks
' the value as coming from the device, and ResponseOrder runs PostRead, PostWrite or DIAGNOSTICS.
' A dependency record must be assigned through Dependences first; until then property lookups
' return empty values, the class is Nothing, and hooks report False.
Imports System.Xml
Imports System.Globalization

Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.ProcessModel

Public Class CParameter
  Inherits LANTAVIA.Libraries.ProcessModel.CProcessTag
  Implements IGroupItemProperties

  ''' <summary>
  ''' Callback invoked at the end of a successful ResolveDepend, after comment, unit, range and the
  ''' class view properties have been refreshed; it receives this parameter.
  ''' </summary>
  Public Delegate Sub OnResolveDependDelegate(ByVal aParameter As CParameter)

  ''' <summary>
  ''' The values double as indices into cCompStateIncluded, so cpOffline selects the allowed letters
  ''' C,W and cpOnline selects C,W,R; renumbering them changes which state letters
  ''' GetCompareCondition accepts.
  ''' </summary>
  Public Enum eCompare
    cpOffline = 0
    cpOnline = 1
  End Enum

  ''' <summary>
  ''' ccComplete counts as both data-model and communication context in IsDataModelContext and
  ''' IsCommunicationContext, so it selects both property name lists in BuildControlingParams;
  ''' ccUnknown selects neither.
  ''' </summary>
  Public Enum eControlingContext
    ccUnknown = 0
    ccDataModel = 1
    ccCommunication = 2
    ccComplete = 3
  End Enum

  '****************************************************************************
  '* constants
  '****************************************************************************

  Public Const PARAM_VALUELIST As String = "VALUELIST"
  ''' <summary>
  ''' Pseudo keys answered by GetValueFromTypeKey itself instead of by a dependency lookup.
  ''' </summary>
  Public Const PARAM_DISPLAYVALUE As String = "DISPLAYVALUE"

  ''' <summary>
  ''' Each special value is kept in three spellings: the XmlConvert form, the invariant-culture form
  ''' and the current-culture form, the last captured once when the type initializes.
  ''' ConvertSpecialNumericValues maps either CLR spelling to the XML one, and IsXmlNumeric rejects
  ''' all nine.
  ''' </summary>
  Private Shared ReadOnly m_XmlNaN As String = XmlConvert.ToString(Single.NaN)
  Private Shared ReadOnly m_ClrInvariantNaN As String = Single.NaN.ToString(CultureInfo.InvariantCulture)
  Private Shared ReadOnly m_ClrCurrentNaN As String = Single.NaN.ToString
  Private Shared ReadOnly m_XmlPositiveInf As String = XmlConvert.ToString(Single.PositiveInfinity)
  Private Shared ReadOnly m_ClrInvariantPositiveInf As String = Single.PositiveInfinity.ToString(CultureInfo.InvariantCulture)
  Private Shared ReadOnly m_ClrCurrentPositiveInf As String = Single.PositiveInfinity.ToString
  Private Shared ReadOnly m_XmlNegativeInf As String = XmlConvert.ToString(Single.NegativeInfinity)
  Private Shared ReadOnly m_ClrInvariantNegativeInf As String = Single.NegativeInfinity.ToString(CultureInfo.InvariantCulture)
  Private Shared ReadOnly m_ClrCurrentNegativeInf As String = Single.NegativeInfinity.ToString

  '****************************************************************************
  '* static members
  '****************************************************************************

  Private Shared cCompStateExcluded() As Char = {"N"c}
  ''' <summary>
  ''' Allowed included letters, indexed by eCompare: offline comparisons accept C and W, online
  ''' comparisons additionally accept R.
  ''' </summary>
  Private Shared cCompStateIncluded()() As Char = {
                                                  New Char() {"C"c, "W"c},
                                                  New Char() {"C"c, "W"c, "R"c}
                                                 }

  ''' <summary>
  ''' Dependency property names added in data-model context; m_strComProperties holds the hook names
  ''' added in communication context.
  ''' </summary>
  Private Shared ReadOnly m_strProperties() As String = _
      {"PreEdit", "PostEdit", "Conversion", "PARAMCLASS"}
  Private Shared ReadOnly m_strComProperties() As String = _
      {"PreRead", "PostRead", "PreWrite", "PostWrite"}

  '****************************************************************************
  '* field members
  '****************************************************************************

  Private m_Dependences As CZenvitecDependRecord = Nothing

  ''' <summary>
  ''' Built in Init from the descriptor's semantic description and left Nothing when there is none;
  ''' the copy constructor takes the same reference.
  ''' </summary>
  Private m_Semantic As CParameterSemantic = Nothing
  ''' <summary>
  ''' Supplies the parameter notifier used by SetValueModified and the environment behind EventLog.
  ''' </summary>
  Protected m_GlobalData As IMirrorGlobalData = Nothing

  ''' <summary>
  ''' Per-parameter overrides for the visible, locked, readable, writeable, non-persistent, invalid
  ''' and modified flags; a tri-state that is not null wins over the flag derived from the State
  ''' letters or the tag state.
  ''' </summary>
  Private m_ViewProperties As New CParamProperties

  ''' <summary>
  ''' Parameters this one refers to for communication, created on the first AddComRefParam and reset
  ''' to Nothing by ClearComRefParam; while present, ResolveServerKey reports their server keys
  ''' instead of this tag's own.
  ''' </summary>
  Private m_ComRefParams As LANTAVIA.Libraries.ProcessModel.CProcessObjectList = Nothing

  ''' <summary>
  ''' Stays Initial until OrderCompleted sees a non-suspended position with no failure and a
  ''' non-optional value, which sets it to Device.
  ''' </summary>
  Private m_ParameterSource As ParameterSource = ParameterSource.Initial
  ''' <summary>
  ''' Negative means no explicit index, so IconIndex falls back to the parameter class.
  ''' </summary>
  Private m_IconIndex As Integer = -1

  ''' <summary>
  ''' While set, ConfirmOrder refuses read and sync-registered orders and OrderCompleted suspends
  ''' read positions, so those methods and ResponseOrder skip their processing.
  ''' </summary>
  Private m_ProtectedByEdit As Boolean = False

  Private m_OnResolveDepend As OnResolveDependDelegate = Nothing

  '****************************************************************************
  '* creation & disposal
  '****************************************************************************

  Protected Sub New(ByVal aTransId As LANTAVIA.Libraries.ProcessModel.IProcessTransId)
    ' Only the transaction id reaches the base tag with an empty name; global data, semantic and
    ' dependences stay unset.
    MyBase.New(String.Empty, aTransId)
  End Sub

  Protected Sub New(ByVal astrName As String,
                    ByVal aDataType As System.TypeCode,
                    ByVal aGlobalData As IMirrorGlobalData)

    MyBase.New(astrName, aDataType, aGlobalData)

    m_GlobalData = aGlobalData
    m_ViewProperties.Create()
  End Sub

  ''' <summary>
  ''' Copy constructor used during cloning: global data is cloned through the provider, while
  ''' semantic, dependences and view properties take the source's references; Init(aProvider) later
  ''' swaps the dependences and view properties for provider clones unless the provider reports this
  ''' object as not cloned.
  ''' </summary>
  Protected Sub New(ByVal aParam As CParameter, ByVal aProvider As LANTAVIA.Libraries.Core.ICloneProvider)
    MyBase.New(aParam)

    m_GlobalData = CType(LANTAVIA.Libraries.Core.CCloneProxy.SelfCloneOf(aProvider, aParam.m_GlobalData), IMirrorGlobalData)

    m_Semantic = aParam.m_Semantic
    m_Dependences = aParam.m_Dependences

    m_ViewProperties = aParam.m_ViewProperties
  End Sub

  '****************************************************************************
  '* help methods
  '****************************************************************************

  Private Function ExecuteBoolAction(ByVal astrPropName As String,
                                     ByVal aAction As CCallContext.eAction,
                                     ByVal astrClient As String, ByRef abCalled As Boolean) As Boolean

    ' Runs the Boolean hook function bound to the named dependency property and returns its
    ' result, with abCalled set by the hook call. An empty name, no dependency record, or a
    ' dependency not executable as Boolean all give False, which ConfirmOrder passes on as a
    ' rejected order.
    Dim lDepend As LANTAVIA.Libraries.ProcessModel.CProcessDepend
    Dim lLocalDepend As CDependAction

    ' ConfirmOrder passes an empty name for orders that are neither read nor write, so such orders
    ' end here with False.
    If astrPropName = String.Empty Then
      Return False
    End If

    If m_Dependences Is Nothing Then
      Return False
    End If

    ' ensure, that the property is defined and referenced by function depend 
    lDepend = m_Dependences.GetDepend(astrPropName)
    ' Wraps the dependency with its call context: the action, the calling client and this
    ' parameter's name.
    lLocalDepend = New CDependAction(lDepend, astrPropName, aAction, astrClient, Name)
    If Not lLocalDepend.IsExecutable(TypeCode.Boolean) Then
      Return False
    End If

    Return lLocalDepend.ExecuteBool(abCalled)
  End Function

  Private Function IsEnabled(ByVal aTriState As LANTAVIA.Libraries.Core.CTriState,
                             ByVal astrState As String) As Boolean

    ' A non-null override decides alone; otherwise the flag follows the given State letter, e.g.
    ' IsReadable is True for State CWR when no Readable override is set.
    If Not aTriState.IsNull Then
      Return aTriState.Equals(True)
    End If

    Return IsStateSet(astrState)
  End Function

  Private Function ConvertSpecialNumericValues(ByVal aValue As String) As String

    ' A formatted number spelled the CLR way, under either culture, is replaced by the XmlConvert
    ' spelling so display strings do not depend on the current culture; other values pass through
    ' unchanged.
    Select Case aValue
      Case m_ClrCurrentNaN, m_ClrInvariantNaN : Return m_XmlNaN
      Case m_ClrCurrentPositiveInf, m_ClrInvariantPositiveInf : Return m_XmlPositiveInf
      Case m_ClrCurrentNegativeInf, m_ClrInvariantNegativeInf : Return m_XmlNegativeInf
    End Select

    Return aValue
  End Function

  Protected Shared Function IsXmlNumeric(ByVal astrValue As String) As Boolean

    ' False for every special spelling, XML or CLR; anything else is numeric only if it parses as
    ' floating point under the invariant culture, so 1.5 passes and 1,5 fails.
    Select Case astrValue

      ' see according class: CParamClassNumericValue
      Case m_XmlNaN, m_XmlPositiveInf, m_XmlNegativeInf
        Return False

      ' other non numerical values not allowed in xml
      Case m_ClrInvariantNaN, m_ClrInvariantPositiveInf, m_ClrInvariantNegativeInf,
            m_ClrCurrentNaN, m_ClrCurrentPositiveInf, m_ClrCurrentNegativeInf
        Return False
    End Select

    ' check if CLR numberformat used is fix
    Return Double.TryParse(astrValue, NumberStyles.Float, CultureInfo.InvariantCulture, 0.0)
  End Function

  Protected ReadOnly Property IsNumeric() As Boolean
    Get
      ' Numeric means the Class property reads VALUE; only then do display strings get the
      ' special-value conversion.
      Return (GetPropertyString("Class") = "VALUE")
    End Get
  End Property

  ' returns the possible values as raw values
  ' meaningful only for enumerations, logic and progress parameters
  Protected Overloads Function GetRawDispValues() As String()

    Return GetRawDispValues(Nothing)
  End Function

  ''' <summary>
  ''' Asks the parameter class for the display values over the current Range and fills aRawValues
  ''' with the matching raw values; Nothing when there is no class or the class reports failure.
  ''' </summary>
  Protected Overloads Function GetRawDispValues(ByRef aRawValues() As LANTAVIA.Libraries.ProcessModel.CProcessValue) As String()

    Dim lParamClass As CParameterClass
    Dim lDispValues() As String = Nothing

    lParamClass = ParameterClass
    If lParamClass Is Nothing Then
      Return Nothing
    End If

    If lParamClass.GetRawDispValues(Range, aRawValues, lDispValues) Then
      Return lDispValues
    End If

    Return Nothing
  End Function

  Protected Function GetPropertyValue(ByVal astrPropName As String,
                                      ByVal aDataType As TypeCode) As LANTAVIA.Libraries.ProcessModel.CProcessValue

    Dim lDepend As LANTAVIA.Libraries.ProcessModel.CProcessDepend
    Dim lValue As LANTAVIA.Libraries.ProcessModel.CProcessValue

    If m_Dependences Is Nothing Then
      ' Without a dependency record every property reads as empty.
      Return LANTAVIA.Libraries.ProcessModel.CProcessValue.Empty
    End If

    lDepend = m_Dependences.GetDepend(astrPropName)
    ' The dependency is resolved without a context before its value is read.
    lDepend = lDepend.Resolve(Nothing)
    lValue = lDepend.Value

    If lValue.IsEmpty Then
      Return lValue
    End If

    ' A value already of the requested type is returned as it is; otherwise a converted
    ' CProcessValue is built, e.g. GetPropertyString always asks for String.
    If lValue.DataType = aDataType Then
      Return lValue
    End If

    Return New LANTAVIA.Libraries.ProcessModel.CProcessValue(lValue, aDataType)
  End Function

  Protected ReadOnly Property ParameterClass() As CParameterClass
    Get
      Dim lDepend As LANTAVIA.Libraries.ProcessModel.CProcessDepend

      If m_Dependences Is Nothing Then
        Return Nothing
      End If

      lDepend = m_Dependences.GetDepend("PARAMCLASS")
      ' The invalid-depend exemplar marks a missing PARAMCLASS entry.
      If lDepend Is LANTAVIA.Libraries.ProcessModel.CInvalidDepend.Exemplar Then
        Return Nothing
      End If

      Return CParameterClass.TryCast(lDepend)
    End Get
  End Property

  Protected ReadOnly Property IsControl() As Boolean
    Get
      Dim lParamClass As CParameterClass

      ' Without a parameter class the parameter is never treated as a control.
      lParamClass = ParameterClass
      If lParamClass Is Nothing Then
        Return False
      End If

      Return lParamClass.IsControl
    End Get
  End Property

  Protected Function GetExternalControlDepend() As CFunctionDepend
    Dim lLocalDepend As CDependAction
    Dim lParamClass As CParameterClass
    Dim lbRead As Boolean

    ' Gives the function dependency behind the parameter class when it is executable as an
    ' object-returning call, otherwise Nothing.
    lParamClass = ParameterClass
    lLocalDepend = New CDependAction(lParamClass, "PARAMCLASS", Name)
    If Not lLocalDepend.IsExecutable(TypeCode.Object) Then
      Return Nothing
    End If

    lbRead = False
    Return lLocalDepend.FunctionDepend
  End Function

  Protected Property ProtectedByEdit() As Boolean
    Get
      Return m_ProtectedByEdit
    End Get
    Set(value As Boolean)
      m_ProtectedByEdit = value
    End Set
  End Property

  Protected Overrides Function Init(ByVal aProvider As LANTAVIA.Libraries.Core.ICloneProvider) As Boolean

    If Not MyBase.Init(aProvider) Then
      Return False
    End If

    ' When the provider reports this object as not cloned, the dependency record and view
    ' properties keep the references taken from the source.
    If aProvider.IsCloned(Me) Is LANTAVIA.Libraries.Core.CTriState.FALSE Then
      Return True  ' continue cloneing due to base class definition
    End If

    If Not (m_Dependences Is Nothing) Then
      ' Replaced with the provider's clone instead of the reference taken in the copy constructor.
      m_Dependences = CType(m_Dependences.Clone(aProvider), CZenvitecDependRecord)
    End If

    m_ViewProperties = CType(m_ViewProperties.Clone(aProvider), CParamProperties)

    Return True
  End Function

  '****************************************************************************
  '* overides & implements
  '****************************************************************************

  Protected Overrides ReadOnly Property EventLog As IEventLog
    Get
      Return (m_GlobalData.Environment.EventLog)
    End Get
  End Property

  '****************************************************************************
  '* methods, properties & events
  '****************************************************************************

  Public Shared Function IsDataModelContext(ByVal anContext As eControlingContext) As Boolean

    Select Case anContext
      Case eControlingContext.ccComplete, eControlingContext.ccDataModel
        Return True
    End Select

    Return False
  End Function

  Public Shared Function IsCommunicationContext(ByVal anContext As eControlingContext) As Boolean

    Select Case anContext
      Case eControlingContext.ccComplete, eControlingContext.ccCommunication
        Return True
    End Select

    Return False
  End Function

  ' define available parameter states
  Public Shared Function GetSemanticCondition() As LANTAVIA.Libraries.ProcessModel.IProcessObjectSelectCondition

    Return (New CParameterSelectSemantic)
  End Function

  Public Shared Function GetStateCondition(ByVal astrInclude As String,
                                           ByVal astrExclude As String) As LANTAVIA.Libraries.ProcessModel.IProcessObjectSelectCondition

    ' With no exclusions only the include condition is used; otherwise parameters must have the
    ' included states and not the excluded ones, e.g. CW and N give And(state CW, Not state N).
    If astrExclude = String.Empty Then
      Return (New CParameterSelectState(astrInclude))
    End If

    Return (New LANTAVIA.Libraries.ProcessModel.CProcessObjectAndCondition(
                    New CParameterSelectState(astrInclude), New LANTAVIA.Libraries.ProcessModel.CProcessObjectNotCondition(New CParameterSelectState(astrExclude))))
  End Function

  Public Shared Function GetCompareCondition(ByVal anCompare As eCompare,
                                             ByVal astrStates As String) As LANTAVIA.Libraries.ProcessModel.IProcessObjectSelectCondition
    ' The state string lists letters to include plus letters prefixed with ! to exclude, e.g. W!N
    ' gives include W and exclude N.
    Dim lStates() As Char = astrStates.ToCharArray
    Dim lIndex As Integer

    Dim lInclude As String = String.Empty
    Dim lExclude As String = String.Empty

    For lIndex = 0 To lStates.Length - 1
      If lStates(lIndex) = "!"c Then
        ' Steps past the ! so the following letter goes to the exclude list.
        lIndex = lIndex + 1
        lExclude &= lStates(lIndex)
      Else
        lInclude &= lStates(lIndex)
      End If
    Next

    Dim lstrExcluded As String

    ' Trim strips allowed letters from both ends, so the remainder is empty only if every letter
    ' is allowed; W!N with cpOffline passes both checks, while R with cpOffline leaves R and
    ' returns Nothing.
    lstrExcluded = lExclude.Trim(cCompStateExcluded)
    If lstrExcluded.Length <> 0 Then
      Return Nothing
    End If

    lstrExcluded = lInclude.Trim(cCompStateIncluded(anCompare))
    If lstrExcluded.Length <> 0 Then
      Return Nothing
    End If

    Return GetStateCondition(lInclude, lExclude)
  End Function

  Public WriteOnly Property Dependences() As CZenvitecDependRecord
    Set(ByVal value As CZenvitecDependRecord)
      ' Must be set before property lookups, the class lookup and the hooks do anything;
      ' Init(aProvider) replaces it on clones.
      m_Dependences = value
    End Set
  End Property

  Public WriteOnly Property OnResolveDepend() As OnResolveDependDelegate
    Set(ByVal value As OnResolveDependDelegate)
      m_OnResolveDepend = value
    End Set
  End Property

  Public ReadOnly Property IsDiagnostics() As Boolean
    Get
      Dim lDepend As LANTAVIA.Libraries.ProcessModel.CProcessDepend

      If m_Dependences Is Nothing Then
        Return False
      End If

      ' Diagnostics only when a DIAGNOSTICS dependency exists and is a function dependency;
      ' ResponseOrder then runs it instead of PostRead.
      lDepend = m_Dependences.GetDepend("DIAGNOSTICS")
      If lDepend Is Nothing OrElse
         Not (TypeOf lDepend Is CFunctionDepend) Then

        Return False
      End If

      Return True
    End Get
  End Property

  Public ReadOnly Property Semantic() As CParameterSemantic
    Get
      Return m_Semantic
    End Get
  End Property

  Public Function BuildControlingParams(ByVal aParamList As CControlingParamList,
                                        ByVal anContext As eControlingContext) As Integer
    Dim lnCount As Integer = 0

    ' ccComplete passes both tests, so both name lists are added and their counts summed.
    If IsDataModelContext(anContext) Then
      lnCount = aParamList.AddParams(m_strProperties, m_Dependences)
    End If

    If IsCommunicationContext(anContext) Then
      lnCount += aParamList.AddParams(m_strComProperties, m_Dependences)
    End If

    Return lnCount
  End Function

  Public Function GetPropertyValue(ByVal astrPropName As String) As LANTAVIA.Libraries.ProcessModel.CProcessValue

    ' Converts to the parameter's own data type.
    Return GetPropertyValue(astrPropName, DataType)
  End Function

  Public Function GetPropertyString(ByVal astrPropName As String) As String
    Dim lValue As LANTAVIA.Libraries.ProcessModel.CProcessValue

    lValue = GetPropertyValue(astrPropName, TypeCode.String)

    Return lValue.ToString
  End Function

  Public Function GetClassDisplayValue(ByVal aValue As LANTAVIA.Libraries.ProcessModel.CProcessValue) As String
    Dim lParamClass As CParameterClass
    Dim lstrValue As String

    ' #NDEF# marks an empty value or a parameter without a class.
    If aValue.IsEmpty Then
      Return "#NDEF#"
    End If

    lParamClass = ParameterClass
    If lParamClass Is Nothing Then
      Return "#NDEF#"
    End If

    lstrValue = lParamClass.Format(aValue, Me)

    ' Numeric parameters report NaN and infinities in XML spelling.
    If IsNumeric Then
      lstrValue = ConvertSpecialNumericValues(lstrValue)
    End If

    Return lstrValue
  End Function

  Public Function GetClassDisplayValue() As String
    Dim lParamClass As CParameterClass
    Dim lstrValue As String

    lParamClass = ParameterClass
    If lParamClass Is Nothing Then
      Return "#NDEF#"
    End If

    ' Formats the parameter's current value instead of a supplied one.
    lstrValue = lParamClass.Format(Me)

    If IsNumeric Then
      lstrValue = ConvertSpecialNumericValues(lstrValue)
    End If

    Return lstrValue
  End Function

  Public Function SetValueModified(ByVal astrClient As String,
                                   ByVal aValue As LANTAVIA.Libraries.ProcessModel.CProcessValue,
                                   ByVal abForced As Boolean) As Boolean
    Dim lNotify As IParameterNotify

    ' Without a notifier the value is set directly; the client and abForced only matter on the
    ' notifier path.
    lNotify = m_GlobalData.ParameterNotify
    If lNotify Is Nothing Then
      Return SetValue(aValue, True)
    End If

    ' The global client is recorded under the history's empty key.
    If astrClient = CPrivateFunction.GLOBALCLIENT Then
      astrClient = LANTAVIA.Libraries.ProcessModel.CProcessHistoryClient.EmptyKey
    End If

    Return lNotify.SetValue(astrClient, Me, aValue, abForced)
  End Function

  Public Function EditValue(ByVal astrClient As String,
                             ByVal astrValue As String,
                             ByVal aNotify As IParameterNotify) As Boolean
    Dim lValue As LANTAVIA.Libraries.ProcessModel.CProcessValue
    Dim lbEdited As Boolean

    If aNotify Is Nothing Then
      Return False
    End If

    ' Control parameters never store the typed text; the PostEdit hook runs and the call reports
    ' no edit.
    If IsControl Then

      ' in a control parameter this action does not resolve to an historic value,
      ' but switch the control on by an post edit function  
      DoPostEdit(astrClient)
      Return False
    End If

    ' Text equal to the current display value is not an edit, so the notifier is not called.
    If GetClassDisplayValue() = astrValue Then
      Return False
    End If

    ' Parsed through the parameter class; the notifier decides whether the edit is accepted, and
    ' an accepted edit clears the tag's error.
    lValue = GetClassRawValue(astrValue)
    lbEdited = aNotify.EditValue(astrClient, Me, lValue)

    If lbEdited Then
      ClearError()
    End If

    Return lbEdited
  End Function

  Public Function DoPreEdit(ByVal astrClient As String) As Boolean

    ' The False argument goes to a ByRef parameter as a temporary, so whether the hook was called
    ' is discarded.
    Return ExecuteBoolAction("PreEdit", CCallContext.eAction.aaGUISetParam, astrClient, False)
  End Function

  Public Function DoPostEdit(ByVal astrClient As String) As Boolean

    Return ExecuteBoolAction("PostEdit", CCallContext.eAction.aaGUISetParam, astrClient, False)
  End Function

  Public Function IsStateSet(ByVal astrStates As String) As Boolean
    Dim lstrState As String
    Dim lstrExcludedState As String

    ' True when every letter of astrStates appears in the State property, in any order; e.g. State
    ' CSJW gives True for SJ and False for SV. An empty request is always satisfied, and an
    ' undefined State satisfies no other request.
    If astrStates = String.Empty Then
      Return True
    End If

    lstrState = GetPropertyString("State")
    If lstrState = "#NDEF#" Then
      Return False
    End If

    ' Trim removes the State letters from both ends; a non-empty remainder means a requested
    ' letter is missing.
    lstrExcludedState = astrStates.Trim(lstrState.ToCharArray())

    Return (lstrExcludedState.Length = 0)
  End Function

  Public ReadOnly Property IsAction() As Boolean
    Get
      Return IsStateSet("A")
    End Get
  End Property

  Public ReadOnly Property IsCheckDevice() As Boolean
    Get
      Return IsStateSet("C")
    End Get
  End Property

  Public ReadOnly Property IsJob() As Boolean
    Get
      ' Both S and J must be set.
      Return IsStateSet("SJ")
    End Get
  End Property

  Public ReadOnly Property IsCheckVersion() As Boolean
    Get
      Return IsStateSet("SV")
    End Get
  End Property

  Public ReadOnly Property IsStatus() As Boolean
    Get
      Return IsStateSet("S")
    End Get
  End Property

  Public ReadOnly Property IsKeepUnchanged() As Boolean
    Get
      Return IsStateSet("U")
    End Get
  End Property

  Public ReadOnly Property IsExecutable() As Boolean
    Get
      Return IsStateSet("X")
    End Get
  End Property

  Public ReadOnly Property IsVisible() As Boolean Implements IGroupItemProperties.IsVisible
    Get
      Return m_ViewProperties.IsVisible()
    End Get
  End Property

  Public ReadOnly Property IsLocked() As Boolean Implements IGroupItemProperties.IsLocked
    Get
      Return m_ViewProperties.IsLocked()
    End Get
  End Property

  ' see also: ShowRead_Depend() in Param_Depend
  Public Overrides ReadOnly Property IsReadable() As Boolean Implements IGroupItemProperties.IsReadable
    Get
      ' A non-null Readable override wins over the R state letter.
      Return IsEnabled(m_ViewProperties.Readable(), "R")
    End Get
  End Property

  Public Overrides ReadOnly Property IsWriteable() As Boolean Implements IGroupItemProperties.IsWriteable
    Get
      Return IsEnabled(m_ViewProperties.Writeable(), "W")
    End Get
  End Property

  Public ReadOnly Property IsModified() As Boolean
    Get
      Dim lState As LANTAVIA.Libraries.ProcessModel.CProcessTagState
      Dim lTriState As LANTAVIA.Libraries.Core.CTriState

      ' A non-null override wins; otherwise the tag state's changed flag is used.
      lTriState = m_ViewProperties.Modified()
      If Not lTriState.IsNull Then
        Return lTriState.Equals(True)
      End If

      lState = State
      Return lState.IsChanged
    End Get
  End Property

  Public ReadOnly Property IsInvalid() As Boolean
    Get
      ' Invalid when flagged by override or tag state, or when the last completed order left a
      ' failed error code.
      If IsInvalidModified Then
        Return True
      End If

      Return m_ErrorCode.IsFailed
    End Get
  End Property

  Public ReadOnly Property IsInvalidModified() As Boolean
    Get
      Dim lState As LANTAVIA.Libraries.ProcessModel.CProcessTagState
      Dim lTriState As LANTAVIA.Libraries.Core.CTriState

      lTriState = m_ViewProperties.Invalid()
      If Not lTriState.IsNull Then
        Return lTriState.Equals(True)
      End If

      lState = State
      Return lState.IsViolated
    End Get
  End Property

  Public Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean)

    m_ViewProperties.SetEnabled(astrProperty, abValue)
  End Sub

  Public Property ArgProperties() As CArgProperties Implements IGroupItemProperties.ArgProperties
    Get
      ' Snapshot of the effective flags with overrides already applied.
      Return New CArgProperties() With {
        .Visible = IsVisible,
        .Locked = IsLocked,
        .Readable = IsReadable,
        .Writeable = IsWriteable,
        .NonPersistent = IsNonPersistent,
        .Invalid = IsInvalid,
        .Modified = IsModified
      }
    End Get
    Set(ByVal value As CArgProperties)
      Dim lstrState As String
      Dim lState As LANTAVIA.Libraries.ProcessModel.CProcessTagState

      ' Visible and locked have no state-derived value, so the requested values are stored
      ' directly.
      m_ViewProperties.SetEnabled(CParamProperties.PROPERTY.ppVisible, value.Visible)
      m_ViewProperties.SetEnabled(CParamProperties.PROPERTY.ppLock, value.Locked)

      ' Readable, writeable and non-persistent are passed with the value their State letter gives,
      ' and invalid and modified with the tag state's flags, so each request goes in together with
      ' what would hold without an override.
      lstrState = GetPropertyString("State")
      m_ViewProperties.SetXorEnabled(CParamProperties.PROPERTY.ppReadable, value.Readable, (lstrState.IndexOf("R") <> -1))
      m_ViewProperties.SetXorEnabled(CParamProperties.PROPERTY.ppWriteable, value.Writeable, (lstrState.IndexOf("W") <> -1))
      m_ViewProperties.SetXorEnabled(CParamProperties.PROPERTY.ppNonPersistent, value.NonPersistent, (lstrState.IndexOf("N") <> -1))

      lState = State
      m_ViewProperties.SetXorEnabled(CParamProperties.PROPERTY.ppInvalid, value.Invalid, lState.IsViolated)
      m_ViewProperties.SetXorEnabled(CParamProperties.PROPERTY.ppIsModified, value.Modified, lState.IsChanged)

    End Set
  End Property

  Public Function GetPersistentValue(ByVal aHistory As LANTAVIA.Libraries.ProcessModel.IProcessHistory) As String
    Dim lValue As LANTAVIA.Libraries.ProcessModel.CProcessValue

    ' Reads the value recorded for any client in the given history; #NDEF# when none is found.
    lValue = GetValue(LANTAVIA.Libraries.ProcessModel.CProcessHistoryClient.AnyClient, aHistory)
    If lValue Is Nothing Then
      Return "#NDEF#"
    End If

    Return GetClassDisplayValue(lValue)
  End Function

  '****************************************************************************
  '* implements
  '****************************************************************************

  Public Property ParameterSource As ParameterSource Implements IGroupItemProperties.ParameterSource
    Get
      Return m_ParameterSource
    End Get
    Set(ByVal value As ParameterSource)
      If (m_ParameterSource <> value) Then
        m_ParameterSource = value
      End If
    End Set
  End Property

  Private ReadOnly Property IGroupItemProperties_Name() As String Implements IGroupItemProperties.Name
    Get
      Return Name
    End Get
  End Property

  Public Overridable ReadOnly Property DefaultValue() As String Implements IGroupItemProperties.DefaultValue
    Get
      Dim lValue As LANTAVIA.Libraries.ProcessModel.CProcessValue

      ' Nothing when no Default is defined, otherwise the default formatted like any display
      ' value.
      lValue = GetPropertyValue("Default", DataType)
      If lValue.IsEmpty Then
        Return Nothing
      End If

      Return GetClassDisplayValue(lValue)
    End Get
  End Property

  Public Overridable Function GetClassRawValue(ByVal astrValue As String) As LANTAVIA.Libraries.ProcessModel.CProcessValue Implements IGroupItemProperties.GetClassRawValue

    Dim lParamClass As CParameterClass

    ' Empty text gives an empty value of the parameter's data type without consulting the class.
    If astrValue = String.Empty Then
      Return New LANTAVIA.Libraries.ProcessModel.CProcessValue(DataType)
    End If

    lParamClass = ParameterClass
    If lParamClass Is Nothing Then
      Return LANTAVIA.Libraries.ProcessModel.CProcessValue.Empty
    End If

    ' The parser receives plain INF, so a display string that carries the plus sign parses back.
    If astrValue = "+" & m_XmlPositiveInf Then ' "+" see also: CParamClassNumericValue.Format()
      astrValue = m_XmlPositiveInf ' "INF"
    End If

    Return lParamClass.Parse(astrValue, Me)
  End Function

  Public Overridable ReadOnly Property Label() As String Implements IGroupItemProperties.Label
    Get
      Return GetPropertyString("Name")
    End Get
  End Property

  Public Overridable ReadOnly Property ShortName() As String Implements IGroupItemProperties.ShortName
    Get
      Return GetPropertyString("ShortName")
    End Get
  End Property

  Public Overridable Property IconIndex() As Integer Implements IGroupItemProperties.IconIndex
    Get
      Dim lParamClass As CParameterClass

      ' An explicit index of zero or more wins; otherwise the class's value icon, or -1 without a
      ' class.
      If m_IconIndex >= 0 Then
        Return m_IconIndex
      End If

      lParamClass = ParameterClass
      If lParamClass Is Nothing Then
        Return -1
      End If

      Return lParamClass.ValueIconIndex
    End Get
    Set(ByVal value As Integer)
      m_IconIndex = value
    End Set
  End Property

  Public Overridable ReadOnly Property IsNonPersistent() As Boolean Implements IGroupItemProperties.IsNonPersistent
    Get
      Return IsEnabled(m_ViewProperties.NonPersistent, "N")
    End Get
  End Property

  Public Overridable ReadOnly Property ValueList() As String Implements IGroupItemProperties.ValueList
    Get
      Dim lstrValues() As String
      Dim lstrValueList As String

      lstrValueList = String.Empty
      ' Display values joined with |, e.g. three enumeration entries A, B, C become A|B|C; empty
      ' string when the class provides none.
      lstrValues = GetRawDispValues()

      If Not lstrValues Is Nothing Then
        lstrValueList = String.Join("|", lstrValues)
      End If

      Return lstrValueList
    End Get
  End Property

  Public Overridable Function GetValueFromTypeKey(ByVal astrKey As String,
                                                  ByVal astrType As String) As LANTAVIA.Libraries.ProcessModel.CProcessValue Implements IGroupItemProperties.GetValueFromTypeKey

    ' The two pseudo keys return text built here; every other key is a dependency property
    ' converted to the parameter's data type.
    If astrKey = PARAM_VALUELIST Then
      Return New LANTAVIA.Libraries.ProcessModel.CProcessValue(ValueList, System.TypeCode.String)
    ElseIf astrKey = PARAM_DISPLAYVALUE Then
      Return New LANTAVIA.Libraries.ProcessModel.CProcessValue(GetClassDisplayValue(), System.TypeCode.String)
    End If

    Return GetPropertyValue(astrKey)
  End Function

  Public Overrides Function Init(ByVal aTagDesc As LANTAVIA.Libraries.ProcessModel.CProcessTagDesc) As Boolean
    Dim lZenvitecParamDesc As CZenvitecParamDesc
    Dim lSemanticDesc As CZenvitecParamSemanticDesc

    If Not MyBase.Init(aTagDesc) Then
      Return False
    End If

    ' With a clone provider the semantic from the copy constructor is kept and not rebuilt.
    If Not (aTagDesc.CloneProvider Is Nothing) Then
      Return True
    End If

    ' The descriptor must be a CZenvitecParamDesc, otherwise CType throws InvalidCastException.
    lZenvitecParamDesc = CType(aTagDesc, CZenvitecParamDesc)
    lSemanticDesc = lZenvitecParamDesc.SemanticDesc
    If lSemanticDesc IsNot Nothing Then

      ' A semantic description that fails to initialize fails the whole Init.
      m_Semantic = New CParameterSemantic
      If Not m_Semantic.Init(lSemanticDesc) Then
        Return False
      End If
    End If

    Return True
  End Function

  Public Overrides Function ConfirmOrder(ByVal aOrder As LANTAVIA.Libraries.ProcessModel.CProcessOrder,
                                         ByVal anPos As Integer) As Boolean
    Dim lstrProperty As String
    Dim lAction As CCallContext.eAction
    Dim lbCalled As Boolean
    Dim loOrder As COrder

    ' protected parameters are only accepted while the page is leaved
    If m_ProtectedByEdit Then
      If aOrder.IsSyncRegistered Then
        Return False
      End If

      If aOrder.IsRead Then
        Return False
      End If
    Else
      ' Unprotected sync-registered orders are accepted at once without running the Pre hooks.
      If aOrder.IsSyncRegistered Then
        Return True
      End If
    End If

    lstrProperty = String.Empty

    ' Reads run PreRead and writes PreWrite; the order is confirmed only if that hook exists, is
    ' executable as Boolean and returns True.
    If aOrder.IsRead Then
      lstrProperty = "PreRead"
    ElseIf aOrder.IsWrite Then
      lstrProperty = "PreWrite"
    End If

    ' The order must be a COrder; its current action becomes the hook's call context.
    loOrder = CType(aOrder, COrder)
    lAction = loOrder.CurrentAction

    lbCalled = False
    Return ExecuteBoolAction(lstrProperty, lAction, CPrivateFunction.GLOBALCLIENT, lbCalled)
  End Function

  Public Overrides Sub OrderCompleted(ByVal aOrder As LANTAVIA.Libraries.ProcessModel.CProcessOrder, ByVal anPos As Integer)
    Dim lTransId As LANTAVIA.Libraries.ProcessModel.IProcessTransId
    Dim loOrder As COrder

    ' This position's transaction id carries the suspend flag honoured here and in ResponseOrder.
    lTransId = aOrder.GetTransId(anPos)

    ' protected parameters can only be modified, if the order completes
    If aOrder.IsRead Then
      If m_ProtectedByEdit Then

        ' reject a notification of diagnostics as well as read ordes
        lTransId.Suspend = True
      End If
    End If

    ' Suspended positions leave the error code and source unchanged.
    If lTransId.Suspend Then
      Exit Sub
    End If

    loOrder = CType(aOrder, COrder)
    ' The error code is taken over even when it reports failure; only success with a non-optional
    ' value marks the source as Device.
    m_ErrorCode = loOrder.GetErrorCode(anPos)

    ' update failure - else refer to device 
    If m_ErrorCode.IsFailed OrElse loOrder.IsOptionalValue(anPos) Then
      Exit Sub
    End If

    m_ParameterSource = ParameterSource.Device
  End Sub

  Public Overrides Sub ResponseOrder(ByVal aOrder As LANTAVIA.Libraries.ProcessModel.CProcessOrder,
                                     ByVal anPos As Integer)
    Dim loOrder As COrder
    Dim lbCalled As Boolean
    Dim lbChecking As Boolean
    Dim lstrProperty As String
    Dim lAction As CCallContext.eAction
    Dim lTransId As LANTAVIA.Libraries.ProcessModel.IProcessTransId

    lTransId = aOrder.GetTransId(anPos)
    If lTransId.Suspend Then
      Exit Sub ' order used to switch signal ...
    End If

    loOrder = CType(aOrder, COrder)
    lstrProperty = String.Empty

    ' Reads run DIAGNOSTICS when the parameter has that function, else PostRead; writes run
    ' PostWrite.
    If aOrder.IsRead Then
      If IsDiagnostics Then
        lstrProperty = "DIAGNOSTICS"
      Else
        lstrProperty = "PostRead"
      End If
    ElseIf aOrder.IsWrite Then
      lstrProperty = "PostWrite"
    End If

    lAction = loOrder.CurrentAction
    lbChecking = False

    ' Only validating orders on status parameters (state S) turn a failed or missing post hook
    ' into UnknownError; otherwise the failure is ignored.
    If loOrder.ValidateType <> COrder.eValidateType.voNone Then
      lbChecking = IsStatus()
    End If

    lbCalled = False
    If Not ExecuteBoolAction(lstrProperty, lAction, CPrivateFunction.GLOBALCLIENT, lbCalled) Then
      If Not lbChecking Then
        Exit Sub
      End If

      m_ErrorCode = LANTAVIA.Libraries.ProcessModel.CProcessTagErrorCode.UnknownError
      Exit Sub
    End If
  End Sub

  Public Overrides Function ResolveDepend(ByRef aNewValue As LANTAVIA.Libraries.ProcessModel.CProcessValue,
                                          ByRef aNewRange As LANTAVIA.Libraries.ProcessModel.CProcessRange,
                                          ByRef astrNewUnit As String) As Boolean
    Dim lParamClass As CParameterClass
    Dim lstrNewRange As String

    ' Without a dependency record the ByRef outputs are left as they were and False is returned.
    If m_Dependences Is Nothing Then
      Return False
    End If

    m_Text = GetPropertyString("Comment")
    astrNewUnit = GetPropertyString("Unit")

    lstrNewRange = GetPropertyString("Range")
    ' Range text separates its bounds with .., e.g. 0..100, and is parsed in the parameter's data
    ' type.
    aNewRange = LANTAVIA.Libraries.ProcessModel.CProcessRange.Parse(lstrNewRange, "..", DataType)

    lParamClass = ParameterClass
    If lParamClass IsNot Nothing Then
      ' The class refreshes its view properties before the callback sees the parameter.
      lParamClass.ResolveViewProperties()
    End If

    If m_OnResolveDepend IsNot Nothing Then
      m_OnResolveDepend.Invoke(Me)
    End If

    Return True
  End Function

  Public ReadOnly Property Description() As String
    Get
      ' Base tag text; ResolveDepend fills m_Text from the Comment property.
      Return MyBase.Text
    End Get
  End Property

  Public Function AddComRefParam(ByVal aParameter As LANTAVIA.Libraries.ProcessModel.CProcessTag) As Boolean

    ' Created on first use; each added tag is stored as a process object.
    If m_ComRefParams Is Nothing Then
      m_ComRefParams = New LANTAVIA.Libraries.ProcessModel.CProcessObjectList
    End If

    m_ComRefParams.Add(CType(aParameter, LANTAVIA.Libraries.ProcessModel.IProcessObject))

    Return True
  End Function

  Public Sub ClearComRefParam()

    If m_ComRefParams Is Nothing Then
      Exit Sub
    End If

    m_ComRefParams.Clear()
    ' Reset to Nothing so ResolveServerKey falls back to this tag's own server key.
    m_ComRefParams = Nothing
  End Sub

  Public ReadOnly Property ComRefParamList() As LANTAVIA.Libraries.ProcessModel.CProcessTagList
    Get
      ' A new list on each call, left empty when no references were added.
      Dim lList As New LANTAVIA.Libraries.ProcessModel.CProcessTagList

      If m_ComRefParams IsNot Nothing Then
        CType(lList, LANTAVIA.Libraries.ProcessModel.CProcessObjectArray).Create(m_ComRefParams, False)
      End If

      Return lList
    End Get
  End Property

  Public Function ResolveServerKey() As String
    Dim lstrServerKey As String = String.Empty
    Dim lIndex As Integer
    Dim lParamRef As CParameter

    ' Without references the own key is used; otherwise the referenced keys are joined by commas
    ' in list order, e.g. keys K1 and K2 give K1,K2. Each entry must be a CParameter for the cast
    ' to succeed.
    If m_ComRefParams Is Nothing Then
      Return m_TransId.ServerKey
    End If

    For lIndex = 0 To m_ComRefParams.Count - 1
      If lIndex > 0 Then
        lstrServerKey &= ","
      End If

      lParamRef = CType(m_ComRefParams.Item(lIndex), CParameter)
      lstrServerKey &= lParamRef.TransId.ServerKey
    Next

    Return lstrServerKey
  End Function

End Class
