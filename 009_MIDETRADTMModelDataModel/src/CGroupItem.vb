' Builds one entry of a group from a group description and answers level-dependent permission
' questions about it. Identity strings and view properties are filled by Create; the accessor is
' fixed at construction. Each check first asks the entry's own view properties for the user level.
' It then narrows that answer with optional per-key properties returned by the accessor. Locked,
' writeable, readable and executable checks apply only to "_PARAMETER" entries. Until Create runs,
' every check falls back to its default. Cloning sends the view properties and the accessor
' through one ICloneProvider.
Option Strict On
Option Explicit On 

Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.EventLog

Public Class CGroupItem

    Private m_strName As String
    Private m_strKey As String
    Private m_strType As String
    ''' <summary>
    ''' Stays Nothing until Create runs. Every check tests it and keeps its own default when it is
    ''' Nothing.
    ''' </summary>
    Private m_ViewProperties As CGroupItemProperties = Nothing

    ''' <summary>
    ''' Returns per-key view properties that can further restrict what this item's own properties
    ''' allow.
    ''' </summary>
    Protected m_ItemAccessor As IGroupItemAccessor

    ''' <summary>
    ''' Protected, so instances come from derived classes. Identity fields start empty until Create
    ''' fills them.
    ''' </summary>
    Protected Sub New(ByVal aAccessor As IGroupItemAccessor)
        MyBase.New()

        m_strName = String.Empty
        m_strKey = String.Empty
        m_strType = String.Empty
        m_ViewProperties = Nothing

        m_ItemAccessor = Nothing

        m_ItemAccessor = aAccessor
    End Sub
    ''' <summary>
    ''' Copy constructor used by Clone. The name, key and type strings are taken over as they are.
    ''' The view properties and the accessor go through their own Clone with the same provider.
    ''' </summary>
    Protected Sub New(ByVal aItem As CGroupItem, ByVal aProvider As ICloneProvider)
        MyBase.new()

        m_strName = String.Empty
        m_strKey = String.Empty
        m_strType = String.Empty
        m_ViewProperties = Nothing

        m_ItemAccessor = Nothing

        m_strName = aItem.m_strName
        m_strKey = aItem.m_strKey
        m_strType = aItem.m_strType
        m_ViewProperties = CType(aItem.m_ViewProperties.Clone(aProvider), CGroupItemProperties)
        m_ItemAccessor = aItem.m_ItemAccessor.Clone(aProvider)
    End Sub

    ''' <summary>
    ''' A Nothing list gives Nothing and an empty list gives an empty list. Each element is cast to
    ''' CGroupItem, so an element of another type makes CType throw. Copies are made through the
    ''' overridable instance Clone, so derived items keep their type and order is kept.
    ''' </summary>
    Public Overloads Shared Function Clone(ByVal aItems As ArrayList, ByVal aProvider As ICloneProvider) As ArrayList

        If aItems Is Nothing Then
            Return Nothing
        End If

        Dim alstCopied As ArrayList = New ArrayList(aItems.Count)
        Dim cItem As CGroupItem
        Dim nIndex As Integer

        For nIndex = 0 To aItems.Count - 1
            cItem = CType(aItems.Item(nIndex), CGroupItem)
            alstCopied.Add(cItem.Clone(aProvider))
        Next

        Return alstCopied
    End Function

    ''' <summary>
    ''' Reads row anIndex of the description. A new properties object is built on each call,
    ''' replacing any earlier one.
    ''' </summary>
    Public Sub Create(ByVal anIndex As Integer, ByVal aGroupDesc As CZenvitecGroupDesc)

        m_strName = aGroupDesc.ItemName(anIndex)
        m_strType = aGroupDesc.ItemType(anIndex)
        m_strKey = aGroupDesc.ItemID(anIndex)

        m_ViewProperties = New CGroupItemProperties
        m_ViewProperties.Create(anIndex, aGroupDesc)
    End Sub

    Public ReadOnly Property Key() As String
        Get
            Return m_strKey
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return m_strName
        End Get
    End Property
    Public ReadOnly Property Type() As String
        Get
            Return m_strType
        End Get
    End Property

    Public ReadOnly Property Accessor() As IGroupItemAccessor
        Get
            Return m_ItemAccessor
        End Get
    End Property

    ''' <summary>
    ''' Matches on type and name only; the key takes no part in the comparison.
    ''' </summary>
    Public Function IsEqual(ByVal astrType As String, ByVal astrName As String) As Boolean

        If m_strType <> astrType OrElse m_strName <> astrName Then
            Return False
        End If

        Return True
    End Function

    Public Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean)

        If Not m_ViewProperties Is Nothing Then
            m_ViewProperties.SetEnabled(astrProperty, abValue)
        End If
    End Sub

    ''' <summary>
    ''' Both sources must allow visibility. For example, if its own properties say visible but the
    ''' accessor's properties say hidden, the result is False. If the accessor has nothing for the
    ''' key, its own result, default True, stands.
    ''' </summary>
    Public Function IsVisible(ByVal anUserLevel As Integer) As Boolean

        Dim bVisible As Boolean = True
        Dim cProperties As IGroupItemProperties

        If Not m_ViewProperties Is Nothing Then
            bVisible = m_ViewProperties.IsVisible(anUserLevel)
        End If

        cProperties = m_ItemAccessor.GetViewProperties(m_strKey)
        If cProperties Is Nothing Then
            Return bVisible
        End If

        If (Not bVisible) OrElse (Not cProperties.IsVisible) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Non-parameter items are never locked. A parameter is locked if either source says locked.
    ''' For example, own not locked and accessor locked gives True.
    ''' </summary>
    Public Function IsLocked(ByVal anUserLevel As Integer) As Boolean

        Dim bLocked As Boolean = False
        Dim cProperties As IGroupItemProperties

        If Type <> "_PARAMETER" Then
            Return False
        End If

        If Not m_ViewProperties Is Nothing Then
            bLocked = m_ViewProperties.IsLocked(anUserLevel)
        End If

        cProperties = m_ItemAccessor.GetViewProperties(m_strKey)
        If cProperties Is Nothing Then
            Return bLocked
        End If

        If (Not bLocked) AndAlso (Not cProperties.IsLocked) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Non-parameter items are always writeable. A parameter needs both its own properties and the
    ''' accessor's properties to allow writing.
    ''' </summary>
    Public Function IsWriteable(ByVal anUserLevel As Integer) As Boolean

        Dim bWriteable As Boolean = True
        Dim cProperties As IGroupItemProperties

        If Type <> "_PARAMETER" Then
            Return True
        End If

        If Not m_ViewProperties Is Nothing Then
            bWriteable = m_ViewProperties.IsWriteable(anUserLevel)
        End If

        cProperties = m_ItemAccessor.GetViewProperties(m_strKey)
        If cProperties Is Nothing Then
            Return bWriteable
        End If

        If (Not bWriteable) OrElse (Not cProperties.IsWriteable) Then
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Same rule as IsWriteable, applied to reading. Non-parameter items are always readable.
    ''' </summary>
    Public Function IsReadable(ByVal anUserLevel As Integer) As Boolean

        Dim bReadable As Boolean = True
        Dim cProperties As IGroupItemProperties

        If Type <> "_PARAMETER" Then
            Return True
        End If

        If Not m_ViewProperties Is Nothing Then
            bReadable = m_ViewProperties.IsReadable(anUserLevel)
        End If

        cProperties = m_ItemAccessor.GetViewProperties(m_strKey)
        If cProperties Is Nothing Then
            Return bReadable
        End If

        If (Not bReadable) OrElse (Not cProperties.IsReadable) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Only parameters can be executable, and the result is the item's own writeable state at that
    ''' level. The accessor's properties are not consulted. With no properties yet, the result is
    ''' True.
    ''' </summary>
    Public Function IsExecutable(ByVal anUserLevel As Integer) As Boolean

        Dim bWriteable As Boolean = True

        If Type <> "_PARAMETER" Then
            Return False
        End If

        If Not m_ViewProperties Is Nothing Then
            bWriteable = m_ViewProperties.IsWriteable(anUserLevel)
        End If

        Return bWriteable
    End Function

    ''' <summary>
    ''' No type check and no accessor lookup. The result is True while no properties exist.
    ''' </summary>
    Public Function IsPrintable(ByVal anUserLevel As Integer) As Boolean

        Dim bPrintable As Boolean = True

        If Not m_ViewProperties Is Nothing Then
            bPrintable = m_ViewProperties.IsPrintable(anUserLevel)
        End If

        Return bPrintable
    End Function

    ''' <summary>
    ''' Pushes the four flags into the properties under the same names the properties use. It does
    ''' nothing before Create or when the argument is Nothing. The printable setting is left as it
    ''' was.
    ''' </summary>
    Public Sub SetArgProperties(ByVal aArgProperties As CArgProperties)

        If Not m_ViewProperties Is Nothing Then

            If aArgProperties Is Nothing Then
                Return
            End If

            m_ViewProperties.SetEnabled("VISIBLE", aArgProperties.Visible)
            m_ViewProperties.SetEnabled("LOCKED", aArgProperties.Locked)
            m_ViewProperties.SetEnabled("READ", aArgProperties.Readable)
            m_ViewProperties.SetEnabled("WRITE", aArgProperties.Writeable)

        End If
    End Sub

    ''' <summary>
    ''' Fills the argument from this item's own properties alone, with no type check and no accessor
    ''' narrowing. So, for example, Locked can come back True here for a non-parameter item, while
    ''' IsLocked returns False.
    ''' </summary>
    Public Sub GetArgProperties(ByVal aArgProperties As CArgProperties, ByVal anUserLevel As Integer)

        If Not m_ViewProperties Is Nothing Then

            If aArgProperties Is Nothing Then
                Return
            End If

            aArgProperties.Visible = m_ViewProperties.IsVisible(anUserLevel)
            aArgProperties.Locked = m_ViewProperties.IsLocked(anUserLevel)
            aArgProperties.Readable = m_ViewProperties.IsReadable(anUserLevel)
            aArgProperties.Writeable = m_ViewProperties.IsWriteable(anUserLevel)

        End If
    End Sub

    ''' <summary>
    ''' Overridable so a derived item can return its own type. The shared list Clone relies on this.
    ''' </summary>
    Public Overridable Overloads Function Clone(ByVal aProvider As ICloneProvider) As CGroupItem

        Return New CGroupItem(Me, aProvider)
    End Function


End Class
