Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel

''' <summary>
''' Gives the items of a group (parameters and separators) by key.
''' </summary>
Public Interface IGroupItemAccessor
    Function GetParameter(ByVal astrKey As String) As CParameter
    Function GetSeparator(ByVal astrKey As String) As CSeparator
    Function GetViewProperties(ByVal astrKey As String) As IGroupItemProperties
    Function Clone(ByVal aProvider As ICloneProvider) As IGroupItemAccessor
End Interface

''' <summary>
''' The view of one group item (parameter or separator): its texts, source, flags and values.
''' </summary>
Public Interface IGroupItemProperties
    ReadOnly Property Name() As String
    ReadOnly Property Label() As String
    ReadOnly Property ShortName() As String
    Property IconIndex() As Integer
    ReadOnly Property DefaultValue() As String
    ReadOnly Property ValueList() As String
    Property ParameterSource() As ParameterSource
    ReadOnly Property IsNonPersistent() As Boolean
    Property ArgProperties() As CArgProperties
    ReadOnly Property IsVisible() As Boolean
    ReadOnly Property IsLocked() As Boolean
    ReadOnly Property IsReadable() As Boolean
    ReadOnly Property IsWriteable() As Boolean
    Function GetClassRawValue(ByVal astrValue As String) As CProcessValue
    Function GetValueFromTypeKey(ByVal astrKey As String, ByVal astrType As String) As CProcessValue
End Interface
