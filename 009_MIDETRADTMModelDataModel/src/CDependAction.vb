' Wraps one function dependence together with a client name and a call action, and runs it with
' typed results. The constructors resolve a dependence either from a parameter class's edit
' dependence or directly, deriving the action from a property name when none is given. Resolution
' leaves one of three states: empty (no function defined), holding a function, or unresolved with
' no function. IsExecutable tests that state and the return type, and each Execute method runs the
' function and reports through abCalled whether a result of the expected type came back, otherwise
' returning a fixed default.
Option Strict On
Option Explicit On 

Imports MIDETRA.DTM.PrivateFunctions
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel
Imports LANTAVIA.Libraries.EventLog

Public Class CDependAction
    ''' <summary>
    ''' Named values for the abRawToDisplay argument of ExecuteConversion; True converts from raw to
    ''' display form.
    ''' </summary>
    Public Const RAWTODISPLAY As Boolean = True
    Public Const DISPLAYTORAW As Boolean = False

    Private Structure TItem
        Public strFuncClass As String
        Public action As CCallContext.eAction
        Public Sub New(ByVal astrFuncClass As String, ByVal aAction As CCallContext.eAction)
            strFuncClass = astrFuncClass
            action = aAction
        End Sub
    End Structure

    ''' <summary>
    ''' Maps a property name to the action passed with each function run; each Pre/Post pair shares
    ''' one action, and ToAction gives aaUnkown for any name not in the table.
    ''' </summary>
    Private Shared m_gFunctions() As TItem = {New TItem("PreEdit", CCallContext.eAction.aaGUISetParam), _
                New TItem("PostEdit", CCallContext.eAction.aaGUISetParam), _
                New TItem("PreRead", CCallContext.eAction.aaReadDevice), _
                New TItem("PostRead", CCallContext.eAction.aaReadDevice), _
                New TItem("PreWrite", CCallContext.eAction.aaWriteDevice), _
                New TItem("PostWrite", CCallContext.eAction.aaWriteDevice)}

    Private m_FuncDepend As CFunctionDepend = Nothing
    ''' <summary>
    ''' True when no function is defined; the Execute methods then return their defaults without
    ''' calling anything, and IsExecutable reports True.
    ''' </summary>
    Private m_bIsEmpty As Boolean = False
    Private m_strClient As String = String.Empty
    Private m_Action As CCallContext.eAction = CCallContext.eAction.aaUnkown

    ''' <summary>
    ''' Takes an already resolved function; aFuncDepend may be Nothing, which leaves the object
    ''' neither empty nor executable.
    ''' </summary>
    Public Sub New(ByVal aFuncDepend As CFunctionDepend, ByVal astrClient As String, ByVal aAction As CCallContext.eAction)
        m_bIsEmpty = False
        m_FuncDepend = aFuncDepend
        m_Action = aAction
        m_strClient = astrClient
    End Sub

    ''' <summary>
    ''' The action comes from the property name and the client stays empty; when resolving fails the
    ''' error is traced and the object is left with no function, so IsExecutable returns False.
    ''' </summary>
    Public Sub New(ByVal aParamClass As CParameterClass, ByVal astrPropName As String, ByVal astrSource As String)
        m_Action = ToAction(astrPropName)
        If Not Resolve(aParamClass) Then
            CTraceLog.TraceError("{0}: dependence of {1} is not a function", astrSource, astrPropName)
        End If
    End Sub

    Public Sub New(ByVal aDepend As CProcessDepend, ByVal astrPropName As String, ByVal aAction As CCallContext.eAction, ByVal astrClient As String, ByVal astrSource As String)
        ' An explicit action wins; only aaUnkown falls back to the name lookup.
        If aAction = CCallContext.eAction.aaUnkown Then    'ok, so we try to derive the action from the property name
            m_Action = ToAction(astrPropName)
        Else
            m_Action = aAction
        End If
        m_strClient = astrClient
        If Not Resolve(aDepend) Then
            CTraceLog.TraceError("{0}: dependence of {1} is not a function", astrSource, astrPropName)
        End If
    End Sub

    ''' <summary>
    ''' Linear, case-sensitive lookup: "PostRead" gives aaReadDevice, while "Label" gives aaUnkown.
    ''' </summary>
    Private Function ToAction(ByVal astrFuncClass As String) As CCallContext.eAction
        For nIdx As Integer = 0 To m_gFunctions.Length - 1
            If m_gFunctions(nIdx).strFuncClass = astrFuncClass Then
                Return m_gFunctions(nIdx).action
            End If
        Next

        Return CCallContext.eAction.aaUnkown
    End Function

    Private Function Resolve(ByVal aParamClass As CParameterClass) As Boolean
        ' The shared exemplars are compared by reference, so only those exact instances count as
        ' missing or invalid.
        If aParamClass Is CNullDepend.Exemplar OrElse aParamClass Is CInvalidDepend.Exemplar Then
            'error: variable is not a parameterclass
            Return False
        End If
        Dim depend As CProcessDepend = aParamClass.EditDepend
        If depend Is CInvalidDepend.Exemplar Then
            'empty is default, but variable is invalid
            Return False
        End If

        Return Resolve(depend)
    End Function

    ''' <summary>
    ''' A null exemplar or a constant empty string makes the action empty and succeeds, and a
    ''' function dependence is kept; an invalid result or any other resolved dependence fails.
    ''' </summary>
    Private Function Resolve(ByVal aDepend As CProcessDepend) As Boolean
        If aDepend Is CNullDepend.Exemplar Then
            m_bIsEmpty = True
            Return True
        End If

        Dim resolvedDepend As CProcessDepend = aDepend.Resolve(Nothing)
        If resolvedDepend Is CInvalidDepend.Exemplar Then
            'variable (parameter, group, global etc) not found
            Return False
        End If

        Dim depFunc As CFunctionDepend = CFunctionDepend.TryCast(resolvedDepend)
        If depFunc Is Nothing Then
            If (TypeOf resolvedDepend Is CConstDepend) AndAlso resolvedDepend.ValueIfString = String.Empty Then
                m_bIsEmpty = True
                m_FuncDepend = Nothing
                Return True             'function dependence is not necessarily defined
            End If
            Return False
        End If
        Try
            'ok, so we got the single function that makes a change in the navigation menu
            m_bIsEmpty = False
            m_FuncDepend = depFunc
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public ReadOnly Property FunctionDepend() As CFunctionDepend
        Get
            Return m_FuncDepend
        End Get
    End Property

    ''' <summary>
    ''' Empty counts as executable, so callers run it and get the default; otherwise the function
    ''' itself checks the return types.
    ''' </summary>
    Public Function IsExecutable(ByVal aReturnTypes() As TypeCode) As Boolean
        If m_bIsEmpty Then
            Return True
        End If
        If m_FuncDepend Is Nothing Then
            Return False
        End If
        Return m_FuncDepend.IsExecutable(aReturnTypes)
    End Function

    Public Function IsExecutable(ByVal aReturnType As TypeCode) As Boolean
        Return IsExecutable(New TypeCode() {aReturnType})
    End Function

    ''' <summary>
    ''' abCalled is True only when the function ran and returned exactly aReturnType; a mismatch
    ''' returns Nothing, while an empty action returns CProcessValue.Empty.
    ''' </summary>
    Public Function ExecuteType(ByVal aReturnType As TypeCode, ByRef abCalled As Boolean) As CProcessValue
        abCalled = False
        If m_bIsEmpty Then
            Return CProcessValue.Empty
        End If

        Dim value As CProcessValue = m_FuncDepend.Execute(m_strClient, m_Action)
        If value Is Nothing OrElse value.DataType <> aReturnType Then
            Return Nothing
        End If
        abCalled = True
        Return value
    End Function

    Public Function ExecuteBool(ByRef abCalled As Boolean) As Boolean
        abCalled = False
        If m_bIsEmpty Then
            Return True 'default
        End If

        Dim value As CProcessValue = m_FuncDepend.Execute(m_strClient, m_Action)
        ' A non-Boolean result or a failed read gives False with abCalled False, unlike the empty
        ' case, which gives True.
        If value Is Nothing OrElse value.DataType <> TypeCode.Boolean Then
            Return False
        End If

        Dim res As Boolean = False
        If Not value.GetValue(res) Then
            Return False
        End If
        abCalled = True
        Return res
    End Function

    Public Function ExecuteString(ByRef abCalled As Boolean) As String
        abCalled = False
        If m_bIsEmpty Then
            Return String.Empty
        End If


        Dim value As CProcessValue = m_FuncDepend.Execute(m_strClient, m_Action)
        If value Is Nothing OrElse value.DataType <> TypeCode.String Then
            Return String.Empty
        End If

        Dim res As String = String.Empty
        If Not value.GetValue(res) Then
            Return String.Empty
        End If
        abCalled = True
        Return res
    End Function

    Public Function ExecuteIGUI(ByRef abCalled As Boolean) As IExternGUIControl
        abCalled = False
        If m_bIsEmpty Then
            Return Nothing 'default
        End If

        Dim value As CProcessValue = m_FuncDepend.Execute(m_strClient, m_Action)
        If value Is Nothing OrElse value.DataType <> TypeCode.Object Then
            Return Nothing
        End If

        Dim res As Object = Nothing
        If Not value.GetValue(res) Then
            Return Nothing
        End If
        abCalled = True
        ' abCalled is already True here, so a returned object that is not an IExternGUIControl
        ' yields Nothing with abCalled True.
        Dim ctrl As IExternGUIControl = TryCast(res, IExternGUIControl)
        If ctrl Is Nothing Then
            Return Nothing
        End If
        Return ctrl
    End Function

    ''' <summary>
    ''' If empty, returns an empty string with abCalled False. Otherwise needs a resolved function,
    ''' and abCalled is True on return.
    ''' </summary>
    Public Function ExecuteConversion(ByVal abRawToDisplay As Boolean, ByVal aValue As CProcessValue, ByRef abCalled As Boolean) As String
        abCalled = False
        If m_bIsEmpty Then
            Return String.Empty 'default
        End If
        ' Client and action are not passed; only the direction and the value go to the function.
        Dim res As CProcessValue = m_FuncDepend.ExecuteConversion(abRawToDisplay, aValue)
        abCalled = True
        Return res.ToString()
    End Function
End Class
