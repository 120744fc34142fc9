Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel

''' <summary>
''' "&amp;VER.column": the relation written in a column of this version's row of the version table.
''' It resolves to the depend parsed from that relation.
''' </summary>
Public Class CVersionDepend
    Inherits CProcessPropDepend

    Private m_strRelation As String = String.Empty

    Public Sub New(ByVal astrRelation As String, ByVal aDepend As CProcessDepend)
        MyBase.New(astrRelation, aDepend)
        m_strRelation = astrRelation
    End Sub

    Protected Sub New(ByVal aDepend As CVersionDepend, ByVal aProvider As ICloneProvider)
        MyBase.New(aDepend, aProvider)
        m_strRelation = aDepend.m_strRelation
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "[VER]" & m_strRelation
        End Get
    End Property

    Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
        Return New CVersionDepend(Me, aProvider)
    End Function
End Class
