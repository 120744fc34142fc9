' Builds a parameter's semantic description and the conditions that pick parameters out of a
' process collection. CParameterSemantic copies a type, a kind and two parallel arrays of domain
' names and domain values from an IParamSemanticDesc, dropping each pair whose value is empty, and
' then answers lookups by domain name. The three condition classes all read an IProcessObject as a
' CParameter. CParameterSelectCondition matches a regex pattern against one named property,
' CParameterSelectState fixes that property to "State", and CParameterSelectSemantic accepts any
' parameter that has a Semantic.
Imports LANTAVIA.Libraries.Core

Public Class CParameterSemantic

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns False on Nothing and leaves all state unchanged. Domains is read at every index of
    ''' DomainValues, so Domains must be at least as long as DomainValues.
    ''' </summary>
    Public Function Init(ByVal aParamSemanticDesc As IParamSemanticDesc) As Boolean
        If aParamSemanticDesc Is Nothing Then Return False
        m_strType = aParamSemanticDesc.Type
        m_strKind = aParamSemanticDesc.Kind
        Dim strDomains As String()
        Dim strDomainValues As String()

        strDomains = aParamSemanticDesc.Domains
        strDomainValues = aParamSemanticDesc.DomainValues
        ' Non-empty values are counted first so the compacted arrays can be sized exactly. For
        ' example, values {"a","","c"} with domains {"X","Y","Z"} give nCnt = 2, and the result is
        ' {"X","Z"} and {"a","c"}.
        Dim nCnt As Integer = 0
        Dim i As Integer
        For i = 0 To strDomainValues.Length - 1
            If (strDomainValues(i).Length > 0) Then nCnt += 1
        Next
        ' When no value is empty, the caller's own arrays are kept as they are, without copying.
        If (nCnt = strDomainValues.Length) Then
            m_strDomains = strDomains
            m_strDomainValues = strDomainValues
        Else
            ' If every value is empty, nCnt is 0 and ReDim to -1 gives zero-length arrays.
            ReDim m_strDomains(nCnt - 1)
            ReDim m_strDomainValues(nCnt - 1)
            nCnt = 0
            For i = 0 To strDomainValues.Length - 1
                If (strDomainValues(i).Length > 0) Then
                    m_strDomains(nCnt) = strDomains(i)
                    m_strDomainValues(nCnt) = strDomainValues(i)
                    nCnt += 1
                    ' The scan stops as soon as all the counted slots are filled.
                    If (nCnt = m_strDomains.Length) Then Exit For
                End If
            Next
        End If

        Return True
    End Function

    Private m_strType As String = String.Empty
    Public ReadOnly Property Type() As String
        Get
            Return m_strType
        End Get
    End Property

    Private m_strKind As String = String.Empty
    Public ReadOnly Property Kind() As String
        Get
            Return m_strKind
        End Get
    End Property

    Private m_strDomains As String()
    Public ReadOnly Property Domains() As String()
        Get
            ' Before Init, callers get an empty array instead of Nothing.
            If m_strDomains Is Nothing Then
                Return New String() {}
            End If
            Return m_strDomains
        End Get
    End Property

    Private m_strDomainValues As String()
    Default Public ReadOnly Property DomainValue(ByVal astrDomain As String) As String
        Get
            If (m_strDomains Is Nothing) Then Return String.Empty
            ' IndexOf takes the first match, so with duplicate domain names the first pair's value
            ' wins. An unknown domain yields an empty string.
            Dim nIndex As Integer = Array.IndexOf(m_strDomains, astrDomain)
            If (nIndex = -1) Then Return String.Empty
            Return m_strDomainValues(nIndex)
        End Get
    End Property

End Class

''' <summary>
''' Tests one property of a parameter, named when the condition is built, against a regex pattern.
''' </summary>
Public Class CParameterSelectCondition
    Inherits LANTAVIA.Libraries.ProcessModel.CProcessSelectRegExCondition
    Private m_strProperty As String = String.Empty
    Protected Sub New(ByVal astrProperty As String, ByVal aPattern As LANTAVIA.Libraries.ProcessModel.CRegExPattern)
        MyBase.New(aPattern)
        m_strProperty = astrProperty
    End Sub

    Public Sub New(ByVal astrProperty As String, ByVal astrPattern As String)
        MyBase.New(astrPattern)
        m_strProperty = astrProperty
    End Sub

    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            ' The condition counts as empty when either the property name is blank or the base
            ' pattern is empty.
            If m_strProperty <> String.Empty AndAlso Not MyBase.IsEmpty Then Return False
            Return True
        End Get
    End Property

    Public Overrides Function Execute(ByVal aObject As LANTAVIA.Libraries.ProcessModel.IProcessObject) As Boolean
        ' "Name" is left to the base condition's own matching. Any other property is read as a
        ' string from the parameter and then matched.
        If m_strProperty = "Name" Then
            Return MyBase.Execute(aObject)
        End If
        ' This implicit conversion throws InvalidCastException for an object that is not a
        ' CParameter.
        Dim aParameter As CParameter = aObject
        Dim strVal As String = aParameter.GetPropertyString(m_strProperty)
        Return IsMatch(strVal)
    End Function

End Class

Public Class CParameterSelectState
    Inherits CParameterSelectCondition

    ''' <summary>
    ''' This is a shared instance that applies CRegExPattern.All to the "State" property.
    ''' </summary>
    Public Shared ReadOnly All As New CParameterSelectState(LANTAVIA.Libraries.ProcessModel.CRegExPattern.All)
    Protected Sub New(ByVal aPattern As LANTAVIA.Libraries.ProcessModel.CRegExPattern)
        MyBase.New("State", aPattern)
    End Sub

    Public Sub New(ByVal astrStates As String)
        MyBase.New("State", LANTAVIA.Libraries.ProcessModel.CRegExPattern.FormatClass(astrStates))
    End Sub
End Class

Public Class CParameterSelectSemantic
    Implements LANTAVIA.Libraries.ProcessModel.IProcessObjectSelectCondition
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Always False, so this condition is never skipped as empty.
    ''' </summary>
    Private ReadOnly Property IsEmpty() As Boolean Implements LANTAVIA.Libraries.ProcessModel.IProcessObjectSelectCondition.IsEmpty
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Passes exactly those parameters whose Semantic is set.
    ''' </summary>
    Private Function Execute(ByVal aObject As LANTAVIA.Libraries.ProcessModel.IProcessObject) As Boolean Implements LANTAVIA.Libraries.ProcessModel.IProcessObjectSelectCondition.Execute
        Dim aParameter As CParameter = aObject
        Return aParameter.Semantic IsNot Nothing
    End Function
End Class
