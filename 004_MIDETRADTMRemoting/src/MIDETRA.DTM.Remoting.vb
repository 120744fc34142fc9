' Binds a string key to a parameterless method or property getter on a target object through
' reflection, so it can be called later without knowing the target's type. Only the delegate types
' listed in the two shared arrays are accepted. For getter types, "get_" is put in front of the
' key: key "Name" with GetStringHandler binds get_Name, while StringHandler binds Name. Binding
' failures are swallowed and leave IsIgnore True; Invoke then returns Nothing, as it also does
' when the target throws.
Imports System.Reflection
Public Class CDispatchFunction
  Public Delegate Function GetStringHandler As String
  Public Delegate Function StringHandler As String
  Public Delegate Function GetIntHandler As Integer
  Public Delegate Function GetDoubleHandler As Double
  Public Delegate Function GetBoolHandler As Boolean
  Public Delegate Function BoolHandler As Boolean
  Private Const GETPROPERTY As String = "get_"

#Region "Member Variables"
  Private m_strKey As String = String.Empty
  Private m_bIsUpdate As Boolean = False
  Private m_pDelegate As System.Delegate = Nothing
  ''' <summary>
  ''' Delegate types whose key names a property, so the getter is bound.
  ''' </summary>
  Private Shared m_gGetPropertyTypes As Type() = New Type() {GetType(GetStringHandler), GetType(GetIntHandler), GetType(GetDoubleHandler), GetType(GetBoolHandler)}
  ''' <summary>
  ''' Delegate types whose key names a method directly.
  ''' </summary>
  Private Shared m_gMethodTypes As Type() = New Type() {GetType(StringHandler), GetType(BoolHandler)}
#End Region 'Member Variables

#Region "Constructors"
  Protected Sub New()
  End Sub

  Public Sub New(ByVal astrKey As String)
    m_strKey = astrKey
  End Sub
#End Region 'Constructors

#Region "Shared Methods"
  Public Shared Function IsGetPropertyType(ByVal aDispType As Type) As Boolean
    If aDispType Is Missing Then Return False
    Return System.Array.IndexOf(m_gGetPropertyTypes, aDispType) <> -1
  End Function 'IsGetPropertyType

  Public Shared Function IsMethodType(ByVal aDispType As Type) As Boolean
    If aDispType Is Missing Then Return False
    Return System.Array.IndexOf(m_gMethodTypes, aDispType) <> -1
  End Function 'IsMethodType

  ''' <summary>
  ''' The type of the Type.Missing value; every type check in this class returns False for it.
  ''' </summary>
  Public Shared ReadOnly Missing As Type = System.Type.Missing.GetType()

  Public Shared Function IsSupportedType(ByVal aDispType As Type) As Boolean
    If aDispType Is Missing Then Return False
    If Not IsGetPropertyType(aDispType) AndAlso Not IsMethodType(aDispType) Then Return False
    Return True
  End Function 'IsSupportedType
#End Region 'Shared Methods

#Region "Public Methods"
  ''' <summary>
  ''' Builds the delegate and returns False if the type does not fit or aTarget has no matching
  ''' member. On failure the previous delegate and IsUpdate flag are kept, so a new instance stays
  ''' ignored.
  ''' </summary>
  Public Function Create(ByVal aDispType As Type, ByVal abIsUpdate As Boolean, ByVal aTarget As Object) As Boolean
    Try
      Dim strMethod As String = m_strKey
      If IsGetPropertyType(aDispType) Then
        strMethod = GETPROPERTY & strMethod
      End If
      m_pDelegate = System.Delegate.CreateDelegate(aDispType, aTarget, strMethod)
      m_bIsUpdate = abIsUpdate
      Return True
    Catch ex As Exception
    End Try
    Return False
  End Function 'Create
#End Region 'Public Methods

#Region "Public Properties"
  Public ReadOnly Property Key() As String
    Get
      Key = m_strKey
    End Get
  End Property

  Public ReadOnly Property IsUpdate() As Boolean
    Get
      IsUpdate = m_bIsUpdate
    End Get
  End Property

  Public ReadOnly Property IsIgnore() As Boolean
    Get
      IsIgnore = (m_pDelegate Is Nothing)
    End Get
  End Property
#End Region 'Public Properties

#Region "Public Functions"
  ''' <summary>
  ''' Returns Nothing when no delegate is bound or when the call throws; the supported types take no
  ''' parameters, so aArgs should be Nothing or empty.
  ''' </summary>
  Public Function Invoke(ByVal aArgs As Object()) As Object
    If IsIgnore Then Return Nothing
    Try
      Return m_pDelegate.DynamicInvoke(aArgs)
    Catch ex As Exception
    End Try
    Return Nothing
  End Function 'Invoke

#End Region 'Public Functions

End Class 'CDispatchFunction
