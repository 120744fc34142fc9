' Base class that holds a runtime context and a collection of DTM functions, and leaves four
' operations to derived classes: documentation XML for a function call, the control type for a
' call, the functions XML for a given operation phase, and invoking a function request under an
' invoke id.
Option Explicit

Option Strict On
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Diagnostics.CodeAnalysis

<SuppressMessage("Microsoft.Design", "CA1008")> _
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class CRTFunctionMan

    ''' <summary>
    ''' Every instance starts with its own new, empty CRTDtmFunctions. The context is stored as
    ''' passed, with no null check.
    ''' </summary>
    Public Sub New(ByVal aRTContext As CRTContext)

        m_RTContext = aRTContext
        m_DtmFunctions = New CRTDtmFunctions
    End Sub

    Public MustOverride Overloads Function GetDocumentationXML(ByVal aFuncCall As CRTFunctionCall) As String

    Public MustOverride Overloads Function GetActiveXControl(ByVal aFuncCall As CRTFunctionCall) As Type
    ''' <summary>
    ''' The operation phase lets a derived class report only the functions that apply to that phase.
    ''' </summary>
    Public MustOverride Overloads Function GetFunctionsXML(ByVal aOpPhase As CRTOperationPhase.RTDtmOperationPhase) As String
    Public MustOverride Overloads Function InvokeFunctionRequest(ByVal aInvokeId As String, _
                                                                 ByVal aFuncCall As CRTFunctionCall) As Boolean


    '
    ' Properties
    '
    Public ReadOnly Property RTContext() As CRTContext
        Get
            Return m_RTContext
        End Get
    End Property

    Public ReadOnly Property DtmFunctions() As CRTDtmFunctions
        Get
            Return m_DtmFunctions
        End Get
    End Property

    '------------------------------------------------------------------------------
    '   Members
    '------------------------------------------------------------------------------
    Dim m_RTContext As CRTContext
    ''' <summary>
    ''' This field is Protected while the context field is private, so derived classes can replace
    ''' the function collection. The DtmFunctions property always returns whatever object is stored
    ''' here at the time.
    ''' </summary>
    Protected m_DtmFunctions As CRTDtmFunctions

End Class
