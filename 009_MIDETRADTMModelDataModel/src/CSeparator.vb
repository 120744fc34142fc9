' Group item that only splits a list visually: it has a name, visibility settings and an optional
' dependence record, but no value of its own. Property values are resolved through the dependence
' record, with a null dependence standing in when there is none. The value-related members of
' IGroupItemProperties return fixed answers. Cloning copies the name, the dependences and the view
' properties through a clone provider, and the shared Clone applies this to a whole ArrayList.
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel

Public Class CSeparator
    Implements IGroupItemProperties

    ''' <summary>
    ''' The view properties are created before use, so IsVisible and ArgProperties have settings to
    ''' work on.
    ''' </summary>
    Public Sub New(ByVal astrName As String)
        m_ViewProperties.Create()
        m_strName = astrName
    End Sub

    ''' <summary>
    ''' Dependences are cloned only when present. IconIndex and ParameterSource are not copied, so a
    ''' clone starts again at -1 and Initial.
    ''' </summary>
    Protected Sub New(ByVal aSeparator As CSeparator, ByVal aProvider As LANTAVIA.Libraries.Core.ICloneProvider)
        m_strName = aSeparator.m_strName
        If (Not aSeparator.m_Dependences Is Nothing) Then
            m_Dependences = aSeparator.m_Dependences.Clone(aProvider)
        End If

        m_ViewProperties = aSeparator.m_ViewProperties.Clone(aProvider)
    End Sub

    ''' <summary>
    ''' Nothing in gives Nothing out. Each element is cast to CSeparator, and the overridable Clone
    ''' is called, so a subclass's override is used.
    ''' </summary>
    Public Overloads Shared Function Clone(ByVal aSeparators As System.Collections.ArrayList, ByVal aProvider As LANTAVIA.Libraries.Core.ICloneProvider) As System.Collections.ArrayList
        If aSeparators Is Nothing Then Return Nothing
        Dim aRetvalSeparators As New System.Collections.ArrayList(aSeparators.Count)
        Dim i As Integer
        Dim aSeparator As CSeparator
        For i = 0 To aSeparators.Count - 1
            aSeparator = aSeparators(i)
            aRetvalSeparators.Add(aSeparator.Clone(aProvider))
        Next
        Return aRetvalSeparators
    End Function

    Private m_strName As String = String.Empty
    ''' <summary>
    ''' Setting Nothing makes every later property lookup go through the null dependence.
    ''' </summary>
    Public WriteOnly Property Dependences() As CZenvitecDependRecord
        Set(ByVal Value As CZenvitecDependRecord)
            m_Dependences = Value
        End Set
    End Property

	Private m_Dependences As CZenvitecDependRecord = Nothing

	Public Function GetPropertyValue(ByVal astrPropName As String) As LANTAVIA.Libraries.ProcessModel.CProcessValue
		' Starting from the null dependence gives Resolve a dependence to work on even without a
		' record. Resolve is called with no context.
		Dim oDep As LANTAVIA.Libraries.ProcessModel.CProcessDepend = LANTAVIA.Libraries.ProcessModel.CNullDepend.Exemplar
		If Not m_Dependences Is Nothing Then oDep = m_Dependences.GetDepend(astrPropName)
		oDep = oDep.Resolve(Nothing)
		Return oDep.Value
	End Function

	Public Function GetPropertyString(ByVal astrPropName As String) As String
		Dim oValue As LANTAVIA.Libraries.ProcessModel.CProcessValue = GetPropertyValue(astrPropName)
		Return oValue.ToString
	End Function

    Public Overridable ReadOnly Property Name() As String Implements IGroupItemProperties.Name
        Get
            Return m_strName
        End Get
    End Property

    ''' <summary>
    ''' The label is read from the "Name" dependence, not from the name given at construction, so
    ''' the two can differ.
    ''' </summary>
    Public Overridable ReadOnly Property Label() As String Implements IGroupItemProperties.Label
        Get
            Return GetPropertyString("Name")
        End Get
    End Property

    ''' <summary>
    ''' The getter builds a fresh object on every call with only Visible filled in, so changes to it
    ''' do not reach the separator. The setter passes only Visible on, to view-property slot 0.
    ''' </summary>
    Public Property ArgProperties() As CArgProperties Implements IGroupItemProperties.ArgProperties
        Get
            Dim aProperties As New CArgProperties()
            aProperties.Visible = IsVisible
            Return aProperties
        End Get
        Set(ByVal Value As CArgProperties)
            m_ViewProperties.SetEnabled(0, Value.Visible)
        End Set
    End Property

    ''' <summary>
    ''' The type argument is ignored; only the key is looked up.
    ''' </summary>
    Public Overridable Function GetValueFromTypeKey(ByVal astrKey As String, ByVal astrType As String) As LANTAVIA.Libraries.ProcessModel.CProcessValue Implements IGroupItemProperties.GetValueFromTypeKey
        Return GetPropertyValue(astrKey)
    End Function

    Private m_ViewProperties As New CParamProperties()
    Public Overridable Overloads Function Clone(ByVal aProvider As LANTAVIA.Libraries.Core.ICloneProvider) As CSeparator
        Return New CSeparator(Me, aProvider)
    End Function

    Public ReadOnly Property IsVisible() As Boolean Implements IGroupItemProperties.IsVisible
        Get
            Return m_ViewProperties.IsVisible()
        End Get
    End Property

    ''' <summary>
    ''' A separator is never locked, and it is always readable and writeable.
    ''' </summary>
    Public ReadOnly Property IsLocked() As Boolean Implements IGroupItemProperties.IsLocked
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsReadable() As Boolean Implements IGroupItemProperties.IsReadable
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsWriteable() As Boolean Implements IGroupItemProperties.IsWriteable
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' A separator has no value: no default, no value list, no raw value, and nothing of it is
    ''' persisted. Its short name is its label.
    ''' </summary>
    Public ReadOnly Property ShortName() As String Implements IGroupItemProperties.ShortName
        Get
            Return Label
        End Get
    End Property

    ''' <summary>
    ''' -1 is the starting value until an icon is assigned.
    ''' </summary>
    Private m_nIconIndex As Integer = -1
    Public Property IconIndex() As Integer Implements IGroupItemProperties.IconIndex
        Get
            Return m_nIconIndex
        End Get
        Set(ByVal Value As Integer)
            m_nIconIndex = Value
        End Set
    End Property

    ''' <summary>
    ''' Here the answer is Nothing, while ValueList returns an empty string. Callers that compare
    ''' the two see a difference.
    ''' </summary>
    Public ReadOnly Property DefaultValue() As String Implements IGroupItemProperties.DefaultValue
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ValueList() As String Implements IGroupItemProperties.ValueList
        Get
            Return String.Empty
        End Get
    End Property

    Private m_ParameterSource As ParameterSource = ParameterSource.Initial
    Public Property ParameterSource() As ParameterSource Implements IGroupItemProperties.ParameterSource
        Get
            Return m_ParameterSource
        End Get
        Set(ByVal Value As ParameterSource)
            m_ParameterSource = Value
        End Set
    End Property

    Public ReadOnly Property IsNonPersistent() As Boolean Implements IGroupItemProperties.IsNonPersistent
        Get
            Return True
        End Get
    End Property

    Public Function GetClassRawValue(ByVal astrValue As String) As LANTAVIA.Libraries.ProcessModel.CProcessValue Implements IGroupItemProperties.GetClassRawValue
        Return LANTAVIA.Libraries.ProcessModel.CProcessValue.Empty
    End Function
End Class
