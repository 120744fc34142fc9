' Traces entry into and exit from methods through an ITracer, with argument and return values, and
' keeps a stack of entered methods for each native thread. Instrumented code calls EnterMethod on
' entry and one LeaveMethod on each exit. Each call pushes or pops the thread's stack and, when
' the tracer is enabled, writes a Debug line while moving the tracer's indent level, so nested
' calls appear indented. The stack is kept even while tracing is off, so CurrentMethod,
' LookupMethod and PeekMethod still work, and optional delegates are told of each enter and leave
' with its call depth. ReportMessage and ReportException write single lines tagged with the title
' of the relevant assembly.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Threading

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CMethodTracer
    Inherits MarshalByRefObject       ' To enable .Net Remoting

#Region "Members"

    Protected m_TraceService As ITracer
    Private m_nMaxArgumentLength As Integer = 750
    ''' <summary>
    ''' Maps a native thread id to that thread's Stack of MethodBase and is read and written only in
    ''' GetMethods, under its SyncRoot.
    ''' </summary>
    Private m_ThreadMethods As New Hashtable
    Private m_nStacked As Integer = 0

    ' Can be used to write the enter/leave events into a separate trace service
    Private m_EnterMethodDelegate As DEnterLeaveMethod = Nothing
    Private m_LeaveMethodDelegate As DEnterLeaveMethod = Nothing

    ''' <summary>
    ''' aCallDepth is the number of methods already below this one on the thread's stack, so the
    ''' outermost traced method gets 0.
    ''' </summary>
    Public Delegate Sub DEnterLeaveMethod(ByVal aMethod As MethodBase, ByVal aCallDepth As Integer)

#End Region


#Region "Methods"

    Public Sub New(ByVal aTraceService As ITracer)
        m_TraceService = aTraceService
    End Sub
    Private Function GetMethods() As Stack
        Dim nThreadId As Integer = GetCurrentThreadId()

        ' All threads share the Hashtable, and a thread's first call adds to it, so the lookup and
        ' the add happen together under the lock; each returned stack is then used only by its own
        ' thread.
        SyncLock m_ThreadMethods.SyncRoot
            Dim oMethods As Stack = CType(m_ThreadMethods(nThreadId), Stack)
            If oMethods Is Nothing Then
                oMethods = New Stack

                m_ThreadMethods.Add(nThreadId, oMethods)
            End If
            Return oMethods
        End SyncLock
    End Function

    Public Shared Function GetAssemblyTitle(ByVal aAssembly As System.Reflection.Assembly) As String
        Dim sTitle As String

        Try
            ' Without an AssemblyTitleAttribute, GetCustomAttribute returns Nothing and reading
            ' Title throws, so the catch falls back to the assembly's simple name.
            sTitle = CType(System.Attribute.GetCustomAttribute(aAssembly, GetType(System.Reflection.AssemblyTitleAttribute)), AssemblyTitleAttribute).Title
        Catch
            sTitle = aAssembly.GetName.Name
        End Try

        Return sTitle
    End Function
    Public Shared Function BuildMethodName(ByVal aMethod As MethodBase) As String
        If Not aMethod Is Nothing Then
            ' Uses the type's short name without namespace, so a method Run on a type Worker gives
            ' Worker.Run.
            Return aMethod.DeclaringType.Name & "." & aMethod.Name
        Else
            Return String.Empty
        End If
    End Function
    Protected Overridable Function GetStringRepresentation(ByVal aObj As Object) As String
        If aObj Is Nothing Then
            Return "(Nothing)"
        End If

        Dim sValue As String, bMaxLength As Boolean
        sValue = aObj.ToString
        bMaxLength = False
        ' The cut comes before quoting: with MaxArgumentLength 10 the string abcdefghijklmno is
        ' written as "abcdefghij" followed by " ...".
        If sValue.Length > m_nMaxArgumentLength Then
            sValue = sValue.Substring(0, m_nMaxArgumentLength)
            bMaxLength = True
        End If

        ' Line breaks become spaces so each trace message stays on one line.
        sValue = sValue.Replace(Chr(13), " "c)
        sValue = sValue.Replace(Chr(10), " "c)

        ' Quotes set strings apart from other values, so an empty string shows as "" while Nothing
        ' shows as (Nothing).
        If TypeOf aObj Is String Then
            sValue = """" & sValue & """"
        End If
        If bMaxLength Then
            sValue &= " ..."
        End If
        Return sValue
    End Function
    ''' <summary>
    ''' aIndents moves the tracer's IndentLevel, a negative amount before writing and a positive one
    ''' after, so an enter line and its leave line print at the caller's level and everything
    ''' between prints one step deeper.
    ''' </summary>
    Protected Overridable Sub PrintOutput(ByVal aSource As String, ByVal aMessage As String, ByVal aSeverity As ITracer.RTSeverity, Optional ByVal aIndents As Integer = 0)
        If Not (m_TraceService Is Nothing) Then
            With m_TraceService
                ' With CTraceService as the tracer, a level that would drop below 0 is ignored, so
                ' an unmatched leave cannot shift later lines left of zero.
                If aIndents < 0 Then .IndentLevel += aIndents

                Dim sThread As String = System.Threading.Thread.CurrentThread.Name
                If sThread Is Nothing Then sThread = "(unnamed)"

                .TraceMessage(aMessage, aSeverity, String.Format("{2} (Thread {0}, '{1}')", GetCurrentThreadId.ToString, sThread, aSource))

                If aIndents > 0 Then .IndentLevel += aIndents
            End With
        End If
    End Sub

    Public Sub EnterMethod(ByVal aMethod As MethodBase, ByVal ParamArray aParameters() As Object)
        'Enter a method
        Dim oMethods As Stack = GetMethods()

        ' Runs before the push and even when tracing is disabled.
        If Not (m_EnterMethodDelegate Is Nothing) Then
            m_EnterMethodDelegate.Invoke(aMethod, oMethods.Count)
        End If


        oMethods.Push(aMethod)
        m_nStacked = m_nStacked + 1


        If TracingEnabled Then
            ' Names come from reflection and values by position from aParameters: a method (a, b)
            ' called with the single value 5 lists a=5, b=(unknown), and extra values are ignored.
            Dim aParamList As System.Reflection.ParameterInfo() = aMethod.GetParameters
            Dim asPassParams As String() = New String(aParamList.Length - 1) {}

            Dim nCurParam As Integer
            For nCurParam = 0 To aParamList.Length - 1

                Dim sValue As String = "(unknown)"
                Dim oObj As Object

                If Not (aParameters Is Nothing) Then
                    If nCurParam <= aParameters.GetUpperBound(0) Then
                        oObj = aParameters(nCurParam)

                        sValue = GetStringRepresentation(oObj)
                    End If
                End If
                asPassParams(nCurParam) = aParamList(nCurParam).Name & "=" & sValue
            Next

            PrintOutput(GetAssemblyTitle(aMethod.DeclaringType.Assembly), String.Format("entering method {0}({1})", BuildMethodName(aMethod), String.Join(", ", asPassParams)), ITracer.RTSeverity.Debug, 1)
        End If
    End Sub

    Public Sub LeaveMethod()
        'Leave a method
        Dim oMethods As Stack = GetMethods()
        ' A leave without a matching enter finds the stack empty; then nothing is written, the
        ' indent stays and no delegate runs.
        If oMethods.Count > 0 Then
            Dim oMethod As MethodBase = CType(oMethods.Pop, MethodBase)
            m_nStacked = m_nStacked - 1

            If TracingEnabled Then
                Dim sCommand As String = BuildMethodName(oMethod)

                ' The -1 applied before writing undoes the enter's +1, so this line lines up with
                ' its enter line.
                PrintOutput(GetAssemblyTitle(oMethod.DeclaringType.Assembly), String.Format("<<< leaving method {0}", sCommand), ITracer.RTSeverity.Debug, -1)
            End If

            ' Invoked after the pop, so it receives the same depth that the enter delegate got for
            ' this method.
            If Not (m_LeaveMethodDelegate Is Nothing) Then
                m_LeaveMethodDelegate.Invoke(oMethod, oMethods.Count)
            End If
        End If
    End Sub

    Public Sub LeaveMethod(ByVal aFunctionResult As Object)
        'Leave a method
        Dim oMethods As Stack = GetMethods()
        If oMethods.Count > 0 Then
            Dim oMethod As MethodBase = CType(oMethods.Pop, MethodBase)
            m_nStacked = m_nStacked - 1

            If TracingEnabled Then
                Dim sMethodName As String = BuildMethodName(oMethod)

                PrintOutput(GetAssemblyTitle(oMethod.DeclaringType.Assembly), String.Format("<<< leaving method {0}, return-value={1}", sMethodName, GetStringRepresentation(aFunctionResult)), ITracer.RTSeverity.Debug, -1)
            End If

            If Not (m_LeaveMethodDelegate Is Nothing) Then
                m_LeaveMethodDelegate.Invoke(oMethod, oMethods.Count)
            End If
        End If
    End Sub

    Public Sub ReportMessage(ByVal aMessage As String, Optional ByVal aSeverity As ITracer.RTSeverity = ITracer.RTSeverity.Information)
        'Trace a simple message
        PrintOutput(GetAssemblyTitle(Assembly.GetCallingAssembly), aMessage, aSeverity)
    End Sub

    Public Sub ReportMessage(ByVal aMethod As MethodBase, ByVal aArgument As Object, Optional ByVal aVerb As String = "reports", Optional ByVal aSeverity As ITracer.RTSeverity = ITracer.RTSeverity.Information)
        'Trace a simple message
        Dim sCommand As String, sMessage As String, sSource As String

        ' Without a method the line starts with Untraced method; with method Worker.Run, the verb
        ' reports and argument 3 it reads Worker.Run reports 3.
        If Not aMethod Is Nothing Then
            sCommand = BuildMethodName(aMethod)
            sSource = GetAssemblyTitle(aMethod.DeclaringType.Assembly)
        Else
            sCommand = "Untraced method"
            sSource = GetAssemblyTitle(Assembly.GetCallingAssembly)
        End If
        sMessage = String.Format("{0} {1} {2}", sCommand, aVerb, GetStringRepresentation(aArgument))

        PrintOutput(sSource, sMessage, aSeverity)
    End Sub

    Public Sub ReportException(ByVal aEx As System.Exception)
        'Trace an exception
        PrintException(aEx, Assembly.GetCallingAssembly)
    End Sub

    Private Sub PrintException(ByVal aEx As System.Exception, ByVal aAssembly As Assembly)
        ' The exception message goes through GetStringRepresentation, so it is quoted, cut to
        ' MaxArgumentLength and kept on one line.
        Dim sMessage As String = String.Format("ERROR: Exception of type {0} in {1}. Message: {2}", aEx.GetType.Name, aEx.Source, GetStringRepresentation(aEx.Message))
        PrintOutput(GetAssemblyTitle(aAssembly), sMessage, ITracer.RTSeverity.Critical)
    End Sub

    Public Sub ReportException(ByVal aEx As System.Exception, ByVal aMethod As MethodBase)
        'Trace an exception
        If Not aMethod Is Nothing Then
            Dim sCommand As String = BuildMethodName(aMethod)
            Dim sMessage As String = String.Format("{0} ERROR: Exception of type {1} in {2}. Message: {3}", sCommand, aEx.GetType.Name, aEx.Source, GetStringRepresentation(aEx.Message))
            PrintOutput(GetAssemblyTitle(aMethod.DeclaringType.Assembly), sMessage, ITracer.RTSeverity.Critical)
        Else
            PrintException(aEx, Assembly.GetCallingAssembly)
        End If
    End Sub

    ''' <summary>
    ''' Stack.ToArray lists the top first, so 0 is the current method, 1 its caller and -1 means
    ''' absent; a recursive method is found at its innermost frame.
    ''' </summary>
    Public Function LookupMethod(ByVal aMethod As MethodBase) As Integer
        'Find a method on the stack and returns the elapsing count of stack levels
        Dim oMethods As Stack = GetMethods()
        Dim oaMethods() As Object = oMethods.ToArray
        Return Array.IndexOf(oaMethods, aMethod)
    End Function

    Public Function PeekMethod(ByVal aCallDepth As Integer) As MethodBase
        Dim oMethods As Stack = GetMethods()
        ' Depth 0 is the current method, as in LookupMethod; any depth outside 0 to Count - 1
        ' gives Nothing.
        If (aCallDepth >= 0) AndAlso (aCallDepth < oMethods.Count) Then
            Dim oaMethods() As Object = oMethods.ToArray
            Return CType(oaMethods.GetValue(aCallDepth), MethodBase)
        Else
            Return Nothing
        End If
    End Function


#Region "Unmanaged"

    Public Overrides Function InitializeLifetimeService() As Object
        ' Returning Nothing gives the remoting lease no expiry, so a remoted tracer lives as long
        ' as its application domain.
        Return Nothing
    End Function


    <DllImport("KERNEL32.DLL")> Private Shared Function GetCurrentThreadId() As Integer
    End Function

#End Region

#End Region


#Region "Properties"

    Public Property TraceService() As ITracer
        Get
            Return m_TraceService
        End Get
        Set(ByVal Value As ITracer)
            m_TraceService = Value
        End Set
    End Property

    Protected ReadOnly Property TracingEnabled() As Boolean
        Get
            ' True only when a tracer is set and reports Enabled; with CTraceService that means a
            ' destination other than None.
            Return Not ((m_TraceService Is Nothing) OrElse (Not m_TraceService.Enabled))
        End Get
    End Property

    Public ReadOnly Property CurrentMethod() As MethodBase
        Get
            'Return the current method
            Dim oMethods As Stack = GetMethods()
            If oMethods.Count > 0 Then
                ' Peek reads without removing, so this is the innermost method entered but not yet
                ' left on the calling thread.
                Return CType(oMethods.Peek, MethodBase)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Property LeaveMethodDelegate() As DEnterLeaveMethod
        Get
            Return m_LeaveMethodDelegate
        End Get
        Set(ByVal value As DEnterLeaveMethod)
            m_LeaveMethodDelegate = value
        End Set
    End Property

    Public Property EnterMethodDelegate() As DEnterLeaveMethod
        Get
            Return m_EnterMethodDelegate
        End Get
        Set(ByVal value As DEnterLeaveMethod)
            m_EnterMethodDelegate = value
        End Set
    End Property

    Public Property MaxArgumentLength() As Integer
        Get
            Return m_nMaxArgumentLength
        End Get
        Set(ByVal value As Integer)
            ' Values below 10 are raised to 10, so a cut value keeps at least ten characters.
            If value < 10 Then value = 10

            m_nMaxArgumentLength = value
        End Set
    End Property

#End Region

End Class
