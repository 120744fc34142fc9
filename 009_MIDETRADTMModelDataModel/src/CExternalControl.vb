' Wraps an external GUI control produced by running a function dependence with a GUI id. Create
' must succeed before FormControl, SetLanguage or Close do anything; while no control is held they
' return Nothing, do nothing or return False. Because m_Control is declared WithEvents, assigning
' it attaches the updateDataEvent handler and setting it to Nothing detaches it, so control
' updates reach UpdateData only while a control is held.
Option Strict On
Option Explicit On 

Imports MIDETRA.DTM.PrivateFunctions

Partial Public Class CExternalControl
    Private WithEvents m_Control As IExternGUIControl
    Private m_FunctionDepend As IFunctionDepend
    Private m_GuiId As String
    Protected Sub New()
        m_FunctionDepend = Nothing
        m_Control = Nothing
    End Sub

    Public Sub New(ByVal aFunctionDepend As IFunctionDepend)
        m_FunctionDepend = Nothing
        m_Control = Nothing
        m_FunctionDepend = aFunctionDepend
    End Sub

    Public Function Create(ByVal astrGuiId As String) As Boolean
        Dim res As Object = m_FunctionDepend.Execute(astrGuiId)
        ' A result of any other type, Nothing included, leaves the previous control and GUI id
        ' unchanged.
        If Not TypeOf res Is IExternGUIControl Then
            Return False
        End If
        m_GuiId = astrGuiId
        m_Control = CType(res, IExternGUIControl)
        Return True
    End Function

    Public Overridable ReadOnly Property FormControl() As Windows.Forms.Control
        Get
            If m_Control Is Nothing Then
                Return Nothing
            End If
            Return m_Control.ExternControl()
        End Get
    End Property

    Public Overridable Sub SetLanguage(ByVal astrLanguage As String)
        If m_Control Is Nothing Then
            Return
        End If
        m_Control.SetLanguage(astrLanguage)
        UpdateData(CCallContext.eAction.aaSetLanguage)
    End Sub

    Public Overridable Function Close() As Boolean
        If m_Control Is Nothing Then
            Return False
        End If
        ' If the control refuses to close it stays held, so Close can be called again.
        If Not m_Control.Close Then
            Return False
        End If
        m_Control = Nothing
        Return True
    End Function

    Private Sub m_Control_updateDataEvent(ByVal sender As Object, ByVal a_args As EventArgs) Handles m_Control.updateDataEvent
        UpdateData(CCallContext.eAction.aaExCtrlUpdateDataFrom)
    End Sub

End Class
