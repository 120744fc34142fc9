Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel

''' <summary>
''' The relation of a view property column (VISIBLE, LOCKED, READ, WRITE) of a table. It
''' resolves to the depend parsed from the relation and remembers the property it stands for.
''' </summary>
Public Class CViewPropertyDepend
    Inherits CProcessCtrlingDepend
    Implements IViewPropertyDepend

    Private m_strProperty As String = String.Empty
    Private m_Depend As CProcessDepend = Nothing

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Sub New(ByVal aDepend As CViewPropertyDepend, ByVal aProvider As ICloneProvider)
        MyBase.New(aDepend, aProvider)
        m_strProperty = aDepend.m_strProperty
        m_Depend = CCloneDependProvider.SelfCloneOf(aProvider, aDepend.m_Depend)
    End Sub

    ''' <summary>
    ''' False when the relation does not parse.
    ''' </summary>
    Public Function Parse(ByVal aParser As CZenvitecDependParser, ByVal astrProperty As String, ByVal astrRelation As String) As Boolean
        m_strProperty = astrProperty
        m_Depend = aParser.ParseProperty(astrProperty, astrRelation)
        If m_Depend Is Nothing OrElse m_Depend Is CInvalidDepend.Exemplar Then Return False
        m_Depend.AddControledDepend(Me)
        Return True
    End Function

    Protected Overrides Function GetDepend(ByVal aPrecDepend As CProcessDepend) As CProcessDepend
        Return m_Depend
    End Function

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "[VIEW]" & m_strProperty
        End Get
    End Property

    Public ReadOnly Property [Property]() As String Implements IViewPropertyDepend.Property
        Get
            Return m_strProperty
        End Get
    End Property

    Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
        Return New CViewPropertyDepend(Me, aProvider)
    End Function
End Class
