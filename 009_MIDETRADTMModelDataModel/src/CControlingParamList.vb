Imports LANTAVIA.Libraries.ProcessModel

''' <summary>
''' The parameters that control the properties of model items: each parameter once, in the
''' order found.
''' </summary>
Public Class CControlingParamList

    Private m_Params As New ArrayList

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Adds the parameters behind the given properties of the record and returns how many were
    ''' new. A missing record or property adds nothing.
    ''' </summary>
    Public Function AddParams(ByVal astrProperties() As String, ByVal aRecord As CZenvitecDependRecord) As Integer
        Dim lnAdded As Integer = 0
        If aRecord Is Nothing OrElse astrProperties Is Nothing Then Return 0
        For Each lstrProperty As String In astrProperties
            Dim lDepend As CProcessDepend = aRecord.GetDepend(lstrProperty)
            If lDepend Is Nothing Then Continue For
            lnAdded += AddDepend(lDepend)
        Next
        Return lnAdded
    End Function

    ''' <summary>
    ''' A depend that controls parameters adds those; any other adds nothing.
    ''' </summary>
    Public Function AddDepend(ByVal aDepend As CProcessDepend) As Integer
        Dim lControling As IControlingDepend = TryCast(aDepend, IControlingDepend)
        If lControling Is Nothing Then Return 0
        Dim lParams() As CParameter = lControling.Parameters
        If lParams Is Nothing Then Return 0
        Dim lnAdded As Integer = 0
        For Each lParam As CParameter In lParams
            If lParam Is Nothing OrElse m_Params.Contains(lParam) Then Continue For
            m_Params.Add(lParam)
            lnAdded += 1
        Next
        Return lnAdded
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Params.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal anIndex As Integer) As CParameter
        Get
            Return CType(m_Params(anIndex), CParameter)
        End Get
    End Property
End Class
