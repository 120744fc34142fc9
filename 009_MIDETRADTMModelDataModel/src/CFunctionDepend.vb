Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.PrivateFunctions

''' <summary>
''' "=NAME(arg1, arg2 ...)": a private function named by the ID of its row in the function
''' table, with its arguments parsed as relations. Without arguments in the cell, the
''' function table's structure column gives them. The function is independent; its value is
''' the result of calling it.
''' </summary>
Public Class CFunctionDepend
    Inherits CProcessDepend
    Implements IFunctionDepend
    Implements IControlingDepend

    ''' <summary>
    ''' A constant argument (a number or a text in the argument list) passed as a value.
    ''' </summary>
    Private Class CConstFuncArg
        Implements IPrivateFunctionArg

        Private m_Value As CProcessValue

        Public Sub New(ByVal aValue As CProcessValue)
            m_Value = aValue
        End Sub

        Public ReadOnly Property FuncArgument() As IFunctionArgumentEx Implements IPrivateFunctionArg.FuncArgument
            Get
                Return New CValueArgument(m_Value)
            End Get
        End Property

        Public ReadOnly Property Dependences() As CProcessDependTable Implements IPrivateFunctionArg.Dependences
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Parameters() As CParameter() Implements IPrivateFunctionArg.Parameters
            Get
                Return Nothing
            End Get
        End Property
    End Class

    Private m_GlobalData As IMirrorGlobalData = Nothing
    Private m_PrivateFunction As CPrivateFunction = Nothing
    Private m_Args() As CProcessDepend = New CProcessDepend() {}
    Private m_ReturnType As TypeCode = TypeCode.Empty
    Private m_strRelation As String = String.Empty

    Public Sub New(ByVal aGlobalData As IMirrorGlobalData)
        MyBase.New()
        m_GlobalData = aGlobalData
    End Sub

    ''' <summary>
    ''' The function itself is shared; the arguments and the global data follow the provider.
    ''' </summary>
    Protected Sub New(ByVal aDepend As CFunctionDepend, ByVal aProvider As ICloneProvider)
        MyBase.New(aDepend)
        m_GlobalData = CType(CCloneProxy.SelfCloneOf(aProvider, aDepend.m_GlobalData), IMirrorGlobalData)
        m_PrivateFunction = aDepend.m_PrivateFunction
        m_ReturnType = aDepend.m_ReturnType
        m_strRelation = aDepend.m_strRelation
        ReDim m_Args(aDepend.m_Args.Length - 1)
        ' An argument controls this function (it lists it among its controlled depends): while
        ' the arguments are cloned, this clone stands in for the original.
        If aProvider IsNot Nothing Then aProvider.RegisterInProgress(aDepend, Me, Nothing)
        For i As Integer = 0 To m_Args.Length - 1
            m_Args(i) = CCloneDependProvider.SelfCloneOf(aProvider, aDepend.m_Args(i))
        Next
        If aProvider IsNot Nothing Then aProvider.DeregisterInProgress(aDepend)
    End Sub

    Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
        Return New CFunctionDepend(Me, aProvider)
    End Function

    ''' <summary>
    ''' Returns Nothing for a Nothing depend or any other kind of depend.
    ''' </summary>
    Public Shared Function [TryCast](ByVal aDepend As CProcessDepend) As CFunctionDepend
        If TypeOf aDepend Is CFunctionDepend Then Return DirectCast(aDepend, CFunctionDepend)
        Return Nothing
    End Function

#Region "Parse"
    ''' <summary>
    ''' Splits a list at the commas that are outside parentheses and quotes, so "&amp;A,=f(&amp;B,1)"
    ''' gives "&amp;A" and "=f(&amp;B,1)". Parts are trimmed; an empty list gives no parts.
    ''' </summary>
    Private Shared Function SplitArgs(ByVal astrArgs As String) As String()
        Dim lParts As New ArrayList
        If astrArgs Is Nothing OrElse astrArgs.Trim = String.Empty Then Return New String() {}
        Dim lnDepth As Integer = 0
        Dim lbQuoted As Boolean = False
        Dim lnStart As Integer = 0
        For i As Integer = 0 To astrArgs.Length - 1
            Dim c As Char = astrArgs.Chars(i)
            If c = """"c Then
                lbQuoted = Not lbQuoted
            ElseIf Not lbQuoted Then
                If c = "("c Then
                    lnDepth += 1
                ElseIf c = ")"c Then
                    lnDepth -= 1
                ElseIf c = ","c AndAlso lnDepth = 0 Then
                    lParts.Add(astrArgs.Substring(lnStart, i - lnStart).Trim)
                    lnStart = i + 1
                End If
            End If
        Next
        lParts.Add(astrArgs.Substring(lnStart).Trim)
        Return CType(lParts.ToArray(GetType(String)), String())
    End Function

    ''' <summary>
    ''' False when the function is not in the function table, its assembly or method cannot be
    ''' found, it returns another type, or an argument does not parse.
    ''' </summary>
    Public Function Parse(ByVal aParser As CZenvitecDependParser, ByVal aParam As CParameter, ByVal astrRelation As String,
                          ByVal astrProperty As String, ByVal aReturnType As TypeCode) As Boolean
        Dim lstrCall As String = astrRelation.Trim
        If lstrCall.StartsWith("=") Then lstrCall = lstrCall.Substring(1)
        Dim lstrFuncId As String = lstrCall
        Dim lstrArgs As String = String.Empty
        Dim lnOpen As Integer = lstrCall.IndexOf("("c)
        If lnOpen <> -1 Then
            Dim lnClose As Integer = lstrCall.LastIndexOf(")"c)
            If lnClose < lnOpen Then
                aParser.Context.TraceError(aParam, astrProperty, String.Format("missing "")"" in function call {0}", astrRelation))
                Return False
            End If
            lstrFuncId = lstrCall.Substring(0, lnOpen)
            lstrArgs = lstrCall.Substring(lnOpen + 1, lnClose - lnOpen - 1)
        End If
        lstrFuncId = lstrFuncId.Trim
        If lstrFuncId = String.Empty Then Return False

        m_strRelation = astrRelation
        m_ReturnType = aReturnType
        If m_GlobalData Is Nothing OrElse m_GlobalData.Environment Is Nothing Then
            m_PrivateFunction = New CPrivateFunction()
        Else
            m_PrivateFunction = New CPrivateFunction(m_GlobalData.Environment.EventLog)
        End If
        If Not m_PrivateFunction.Parse(aParser, lstrFuncId, lstrArgs, aReturnType) Then Return False

        Dim lstrArgList() As String = SplitArgs(lstrArgs)
        Dim lArgs(lstrArgList.Length - 1) As CProcessDepend
        For i As Integer = 0 To lstrArgList.Length - 1
            Dim lDepend As CProcessDepend = aParser.ParseProperty(astrProperty, lstrArgList(i))
            If lDepend Is Nothing OrElse lDepend Is CInvalidDepend.Exemplar Then
                aParser.Context.TraceError(aParam, astrProperty, String.Format("invalid argument {0} of function {1}", lstrArgList(i), lstrFuncId))
                Return False
            End If
            lDepend.AddControledDepend(Me)
            lArgs(i) = lDepend
        Next
        m_Args = lArgs
        Return True
    End Function
#End Region

#Region "Execution"
    ''' <summary>
    ''' A function returning an object is a control: it builds an external GUI control.
    ''' </summary>
    Public ReadOnly Property IsControl() As Boolean
        Get
            Return m_ReturnType = TypeCode.Object
        End Get
    End Property

    Public Function IsExecutable(ByVal aReturnTypes() As TypeCode) As Boolean
        If m_PrivateFunction Is Nothing Then Return False
        Return m_PrivateFunction.IsExecutable(aReturnTypes)
    End Function

    ''' <summary>
    ''' The arguments as the private function takes them: a depend that is a function argument
    ''' itself or resolves to one is passed as such, any other is passed as its value. Nothing
    ''' when an argument does not resolve.
    ''' </summary>
    Private Function GetFuncArgs() As IPrivateFunctionArg()
        Dim lFuncArgs(m_Args.Length - 1) As IPrivateFunctionArg
        For i As Integer = 0 To m_Args.Length - 1
            Dim lArg As IPrivateFunctionArg = TryCast(m_Args(i), IPrivateFunctionArg)
            If lArg Is Nothing Then
                Dim lResolved As CProcessDepend = m_Args(i).Resolve(Nothing)
                If lResolved Is Nothing OrElse Not lResolved.IsValid Then Return Nothing
                lArg = TryCast(lResolved, IPrivateFunctionArg)
                If lArg Is Nothing Then lArg = New CConstFuncArg(lResolved.Value)
            End If
            lFuncArgs(i) = lArg
        Next
        Return lFuncArgs
    End Function

    ''' <summary>
    ''' Calls the function for the client in the given action (aaUnkown: the global action).
    ''' Empty when it cannot run.
    ''' </summary>
    Public Function Execute(ByVal astrClient As String, ByVal aAction As CCallContext.eAction) As CProcessValue
        If m_PrivateFunction Is Nothing Then Return CProcessValue.Empty
        RefreshEnvironmentFromAction(aAction)
        Dim lFuncArgs() As IPrivateFunctionArg = GetFuncArgs()
        If lFuncArgs Is Nothing Then Return CProcessValue.Empty
        Dim lNotify As IFunctionNotify.ftEvent = IFunctionNotify.ftEvent.ftNothing
        Dim lValue As CProcessValue = m_PrivateFunction.Execute(lFuncArgs, Environment, astrClient, lNotify)
        If lValue Is Nothing Then Return CProcessValue.Empty
        Return lValue
    End Function

    ''' <summary>
    ''' Calls a conversion function: the value to convert and the direction (True: raw to
    ''' display) come before the arguments of the cell.
    ''' </summary>
    Public Function ExecuteConversion(ByVal abRawToDisplay As Boolean, ByVal aValue As CProcessValue) As CProcessValue
        If m_PrivateFunction Is Nothing Then Return CProcessValue.Empty
        Dim lFuncArgs() As IPrivateFunctionArg = GetFuncArgs()
        If lFuncArgs Is Nothing Then Return CProcessValue.Empty
        Dim lAllArgs(lFuncArgs.Length + 1) As IPrivateFunctionArg
        lAllArgs(0) = New CConstFuncArg(aValue)
        lAllArgs(1) = New CConstFuncArg(New CProcessValue(abRawToDisplay, TypeCode.Boolean))
        Array.Copy(lFuncArgs, 0, lAllArgs, 2, lFuncArgs.Length)
        Dim lNotify As IFunctionNotify.ftEvent = IFunctionNotify.ftEvent.ftNothing
        Dim lValue As CProcessValue = m_PrivateFunction.Execute(lAllArgs, Environment, CPrivateFunction.GLOBALCLIENT, lNotify)
        If lValue Is Nothing Then Return CProcessValue.Empty
        Return lValue
    End Function

    Protected Overrides Function GetValue(ByVal argValues() As CProcessValue) As CProcessValue
        Return Execute(CPrivateFunction.GLOBALCLIENT, CCallContext.eAction.aaUnkown)
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "[FUNC]" & m_strRelation
        End Get
    End Property
#End Region

#Region "IFunctionDepend"
    Public Function AttachArgs() As IFunctionArgumentEx() Implements IFunctionDepend.AttachArgs
        Return CPrivateFunction.AttachArgs(GetFuncArgs(), Environment)
    End Function

    Public Sub DetachArgs(ByVal aFuncArgs() As IFunctionArgumentEx, ByVal astrClient As String) Implements IFunctionDepend.DetachArgs
        If aFuncArgs Is Nothing Then Return
        CPrivateFunction.DetachArgs(astrClient, aFuncArgs)
    End Sub

    ''' <summary>
    ''' Builds the external control of a GUI: the object the function returns, or Nothing.
    ''' </summary>
    Public Function Execute(ByVal astrClient As String) As Object Implements IFunctionDepend.Execute
        Dim lValue As CProcessValue = Execute(astrClient, CCallContext.eAction.aaGetExtControl)
        Dim lObject As Object = Nothing
        If lValue Is Nothing OrElse Not lValue.GetValue(lObject) Then Return Nothing
        Return lObject
    End Function

    ''' <summary>
    ''' Hands the arguments to apUpdate (an external control taking or giving its data) and
    ''' detaches them afterwards, so changed values reach the model.
    ''' </summary>
    Public Function Update(ByVal apUpdate As CPrivateFunction.PrivFuncDelegate, ByVal aAction As CCallContext.eAction, ByVal astrClient As String) As Boolean Implements IFunctionDepend.Update
        RefreshEnvironmentFromAction(aAction)
        Dim lFuncArgs() As IPrivateFunctionArg = GetFuncArgs()
        If lFuncArgs Is Nothing Then Return False
        Dim lNotify As IFunctionNotify.ftEvent = IFunctionNotify.ftEvent.ftNothing
        Return CPrivateFunction.Update(apUpdate, astrClient, lFuncArgs, Environment, lNotify)
    End Function

    Public Function GetFunctionInfo() As IDictionary Implements IFunctionDepend.GetFunctionInfo
        If m_PrivateFunction Is Nothing Then Return New Hashtable
        Return m_PrivateFunction.GetFunctionInfo()
    End Function

    Public ReadOnly Property Environment() As IAppEnvironment Implements IFunctionDepend.Environment
        Get
            If m_GlobalData Is Nothing Then Return Nothing
            Return m_GlobalData.Environment
        End Get
    End Property

    ''' <summary>
    ''' Sets the environment's current action for the coming call.
    ''' </summary>
    Public Sub RefreshEnvironmentFromAction(ByVal anGlobalAction As CCallContext.eAction) Implements IFunctionDepend.RefreshEnvironmentFromAction
        If m_GlobalData Is Nothing OrElse m_GlobalData.Environment Is Nothing Then Return
        Dim lAction As CCallContext.eAction = anGlobalAction
        If m_GlobalData.CallContext IsNot Nothing Then lAction = m_GlobalData.CallContext.GetAction(anGlobalAction)
        m_GlobalData.Environment.SetCurrentAction(lAction)
    End Sub
#End Region

    ''' <summary>
    ''' The parameters behind the arguments.
    ''' </summary>
    Public ReadOnly Property Parameters() As CParameter() Implements IControlingDepend.Parameters
        Get
            Dim lParams As New ArrayList
            For Each lArg As CProcessDepend In m_Args
                Dim lControling As IControlingDepend = TryCast(lArg, IControlingDepend)
                If lControling Is Nothing OrElse lControling.Parameters Is Nothing Then Continue For
                For Each lParam As CParameter In lControling.Parameters
                    If Not lParams.Contains(lParam) Then lParams.Add(lParam)
                Next
            Next
            Return CType(lParams.ToArray(GetType(CParameter)), CParameter())
        End Get
    End Property
End Class
