Imports LANTAVIA.Libraries.Core

''' <summary>
''' The view properties of a parameter or separator: those of CViewProperties plus
''' NONPERSISTENT, INVALID and MODIFIED. A property with no stored value is null, and the caller
''' falls back to the State letters or the tag state.
''' </summary>
Public Class CParamProperties
    Inherits CViewProperties

    ''' <summary>
    ''' Indices into the property list; the first four follow CViewProperties.eViewProperty.
    ''' </summary>
    Public Enum [PROPERTY]
        ppVisible = 0
        ppLock = 1
        ppWriteable = 2
        ppReadable = 3
        ppNonPersistent = 4
        ppInvalid = 5
        ppIsModified = 6
    End Enum

    Public Shared ReadOnly PARAMPROPERTIES() As String = {"VISIBLE", "LOCKED", "WRITE", "READ", "NONPERSISTENT", "INVALID", "MODIFIED"}
    Private Shared ReadOnly PARAMDEFAULTS() As Boolean = {False, False, False, False, False, False, False}

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Sub New(ByVal aProperties As CParamProperties, ByVal aProvider As ICloneProvider)
        MyBase.New(aProperties, aProvider)
    End Sub

    Protected Overrides ReadOnly Property PropertyNames() As String()
        Get
            Return PARAMPROPERTIES
        End Get
    End Property

    Protected Overrides ReadOnly Property PropertyDefaults() As Boolean()
        Get
            Return PARAMDEFAULTS
        End Get
    End Property

    Public Overrides Function Clone(ByVal aProvider As ICloneProvider) As CViewProperties
        Return New CParamProperties(Me, aProvider)
    End Function

    Private Function GetState(ByVal aProperty As [PROPERTY]) As CTriState
        Dim lProperty As CViewProperty = GetViewProperty(CInt(aProperty))
        If lProperty Is Nothing Then Return CTriState.NULL
        Return lProperty.GetState()
    End Function

    ''' <summary>
    ''' Only an explicit False hides.
    ''' </summary>
    Public Overloads Function IsVisible() As Boolean
        Return Not GetState([PROPERTY].ppVisible).IsFalse
    End Function

    ''' <summary>
    ''' Only an explicit True locks.
    ''' </summary>
    Public Overloads Function IsLocked() As Boolean
        Return GetState([PROPERTY].ppLock).IsTrue
    End Function

    Public Overloads Function Readable() As CTriState
        Return GetState([PROPERTY].ppReadable)
    End Function

    Public Overloads Function Writeable() As CTriState
        Return GetState([PROPERTY].ppWriteable)
    End Function

    Public ReadOnly Property NonPersistent() As CTriState
        Get
            Return GetState([PROPERTY].ppNonPersistent)
        End Get
    End Property

    Public Function Invalid() As CTriState
        Return GetState([PROPERTY].ppInvalid)
    End Function

    Public Function Modified() As CTriState
        Return GetState([PROPERTY].ppIsModified)
    End Function
End Class
