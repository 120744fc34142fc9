' Extends a runtime function call with a PrintChilds flag; the copy constructor takes over the
' call's data, and the flag defaults to False.
Imports MIDETRA.DTM.FDT.Runtime

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmPrintFunctionCall
    Inherits CRTFunctionCall

    Private m_PrintChilds As Boolean

    Public Sub New()
    End Sub

    Public Sub New(ByVal aFuncCall As CRTFunctionCall)
        MyBase.New(aFuncCall)
    End Sub

    Public Property PrintChilds() As Boolean
        Get
            Return m_PrintChilds
        End Get
        Set(value As Boolean)
            m_PrintChilds = value
        End Set
    End Property

End Class
