' Base class for wrappers that need the runtime context and a method tracer. The constructor falls
' back to the context's own tracer when none is given. The Tracer setter rejects Nothing, so the
' tracer can only become Nothing through the constructor. Derived classes can override
' GetRemotingRoot to expose a remoting object.
Imports System.Diagnostics.CodeAnalysis
Imports System.Runtime.Remoting.Contexts
Imports MIDETRA.DTM.Global.Tracing


<SuppressMessage("Microsoft.Design", "CA1008")> _
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class CRTInterfaceWrapper
    Implements IRTRemotingProvider

    Private m_RTContext As CRTContext
    Private m_Tracer As CMethodTracer

    ''' <summary>
    ''' The base implementation returns Nothing, so only derived classes that override this supply a
    ''' remoting root.
    ''' </summary>
    Protected Overridable Function GetRemotingRoot() As MarshalByRefObject Implements IRTRemotingProvider.GetRemotingRoot
        Return Nothing
    End Function

    Public Sub New(ByVal aRTContext As CRTContext, _
                   Optional ByVal aTracer As CMethodTracer = Nothing)
        m_RTContext = aRTContext
        ' When no tracer is passed, aRTContext must not be Nothing, because its Tracer is read
        ' here.
        If aTracer Is Nothing Then
            m_Tracer = aRTContext.Tracer
        Else
            m_Tracer = aTracer
        End If
    End Sub

    '
    ' Properties
    '
    Public ReadOnly Property RTContext() As CRTContext
        Get
            Return m_RTContext
        End Get
    End Property

    Public Property Tracer() As CMethodTracer
        Set(value As CMethodTracer)
            ' Nothing is refused here, so after construction the tracer can be swapped but not
            ' cleared.
            If value Is Nothing Then
                Throw New ArgumentNullException("Tracer", "Cannot be null/Nothing")
            Else
                m_Tracer = value
            End If
        End Set
        Get
            Return m_Tracer
        End Get
    End Property

End Class
