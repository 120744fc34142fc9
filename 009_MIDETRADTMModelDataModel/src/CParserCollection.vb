Imports LANTAVIA.Libraries.ProcessModel

''' <summary>
''' What the depend parser has built, by key: depends (the keys are block scoped, see
''' CZenvitecDependParser.GetUniqueKey), parsed tables by table name and language texts by text
''' key. A second parse of the same text returns the cached depend.
''' </summary>
Public Class CParserCollection

    Private m_Depends As New Hashtable
    Private m_DependTables As New Hashtable
    Private m_LangDepends As New Hashtable

    Public Sub New()
    End Sub

    Public Sub AddDepend(ByVal astrKey As String, ByVal aDepend As CProcessDepend)
        m_Depends(astrKey) = aDepend
    End Sub

    Public Sub AddDepend(ByVal astrKey As String, ByVal aLangDepend As CLangDepend)
        m_LangDepends(astrKey) = aLangDepend
    End Sub

    Public Sub AddDepend(ByVal astrKey As String, ByVal aTable As CZenvitecDependTable)
        m_DependTables(astrKey) = aTable
    End Sub

    ''' <summary>
    ''' Nothing when nothing is stored under the key.
    ''' </summary>
    Public Function GetDepend(ByVal astrKey As String) As CProcessDepend
        Return TryCast(m_Depends(astrKey), CProcessDepend)
    End Function

    Public Function GetFunctionDepend(ByVal astrKey As String) As CFunctionDepend
        Return TryCast(m_Depends(astrKey), CFunctionDepend)
    End Function

    Public Function GetStructDepend(ByVal astrKey As String) As CStructDepend
        Return TryCast(m_Depends(astrKey), CStructDepend)
    End Function

    Public Function GetSelectParamsDepend(ByVal astrKey As String) As CSelectParamsDepend
        Return TryCast(m_Depends(astrKey), CSelectParamsDepend)
    End Function

    Public Function GetParamRangeDepend(ByVal astrKey As String) As CProcessDepend
        Return GetDepend(astrKey)
    End Function

    Public Function GetViewPropertyDepend(ByVal astrKey As String) As CProcessDepend
        Return GetDepend(astrKey)
    End Function

    Public Function GetLangDepend(ByVal astrKey As String) As CLangDepend
        Return TryCast(m_LangDepends(astrKey), CLangDepend)
    End Function

    Public Function GetDependTable(ByVal astrTableName As String) As CZenvitecDependTable
        Return TryCast(m_DependTables(astrTableName), CZenvitecDependTable)
    End Function

    Public Sub RemoveTable(ByVal astrTableName As String)
        m_DependTables.Remove(astrTableName)
    End Sub

    ''' <summary>
    ''' The parsed tables by table name.
    ''' </summary>
    Public ReadOnly Property DependenceTables() As Hashtable
        Get
            Return m_DependTables
        End Get
    End Property

    ''' <summary>
    ''' The language texts by text key; a language switch sets each of them anew.
    ''' </summary>
    Public ReadOnly Property LangDependences() As Hashtable
        Get
            Return m_LangDepends
        End Get
    End Property
End Class
