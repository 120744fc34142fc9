Imports MIDETRA.DTM.PrivateFunctions

''' <summary>
''' The flags of a function argument as single values (readable, writeable, visible, locked ...)
''' and as the flag words of the private-function contract. IsNull stays True until a value is
''' set, so an argument can tell a pending change from none.
''' Directory and separator words use the bit values of the tree-item flags
''' (readable 1, writeable 2, visible 4, locked 8); a directory adds Individual as 16.
''' </summary>
Public Class CArgProperties

    Private Const AP_INDIVIDUAL As Integer = 16

    ''' <summary>
    ''' Cleared by every setter, even one that sets False, and never set back to True, so only an
    ''' instance built with the parameterless constructor and never assigned reports IsNull;
    ''' New(TParameterFlags) with no bits set still gives IsNull False.
    ''' </summary>
    Private m_bIsNull As Boolean = True
    Private m_bReadable As Boolean = False
    Private m_bWriteable As Boolean = False
    Private m_bVisible As Boolean = False
    Private m_bLocked As Boolean = False
    Private m_bIndividual As Boolean = False
    Private m_bInvalid As Boolean = False
    Private m_bModified As Boolean = False
    Private m_bNonPersistent As Boolean = False

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Individual has no parameter flag, so it stays False here; every other flag is taken from its
    ''' own bit.
    ''' </summary>
    Public Sub New(ByVal aFlags As TParameterFlags)
        Readable = (aFlags And TParameterFlags.pfReadable) <> 0
        Writeable = (aFlags And TParameterFlags.pfWriteable) <> 0
        Visible = (aFlags And TParameterFlags.pfVisible) <> 0
        Locked = (aFlags And TParameterFlags.pfLocked) <> 0
        Modified = (aFlags And TParameterFlags.pfModified) <> 0
        Invalid = (aFlags And TParameterFlags.pfInvalid) <> 0
        NonPersistent = (aFlags And TParameterFlags.pfNonPersistent) <> 0
    End Sub

    ''' <summary>
    ''' Only the four tree bits are read; Modified, Invalid, NonPersistent and Individual keep their
    ''' False defaults.
    ''' </summary>
    Public Sub New(ByVal aFlags As TTreeItemFlags)
        SetTreeBits(CInt(aFlags))
    End Sub

    Public Sub New(ByVal aFlags As TDirectoryFlags)
        SetTreeBits(CInt(aFlags))
        ' Read after SetTreeBits from the bit above the tree bits, so 17 gives Readable and
        ' Individual with the other flags False.
        Individual = (CInt(aFlags) And AP_INDIVIDUAL) <> 0
    End Sub

    ''' <summary>
    ''' Separator words share the tree-item bit layout, so the same four bits are read and nothing
    ''' else.
    ''' </summary>
    Public Sub New(ByVal aFlags As TSeparatorFlags)
        SetTreeBits(CInt(aFlags))
    End Sub

    ''' <summary>
    ''' Assigns through the properties rather than the fields so that IsNull is cleared, even when
    ''' anFlags is 0.
    ''' </summary>
    Private Sub SetTreeBits(ByVal anFlags As Integer)
        Readable = (anFlags And TTreeItemFlags.tiReadable) <> 0
        Writeable = (anFlags And TTreeItemFlags.tiWriteable) <> 0
        Visible = (anFlags And TTreeItemFlags.tiVisible) <> 0
        Locked = (anFlags And TTreeItemFlags.tiLocked) <> 0
    End Sub

    ''' <summary>
    ''' Inverse of SetTreeBits, built from the fields and shared by the tree-item, directory and
    ''' separator words; flags outside the four tree bits never reach it.
    ''' </summary>
    Private Function GetTreeBits() As Integer
        Dim lnFlags As Integer = 0
        If m_bReadable Then lnFlags = lnFlags Or TTreeItemFlags.tiReadable
        If m_bWriteable Then lnFlags = lnFlags Or TTreeItemFlags.tiWriteable
        If m_bVisible Then lnFlags = lnFlags Or TTreeItemFlags.tiVisible
        If m_bLocked Then lnFlags = lnFlags Or TTreeItemFlags.tiLocked
        Return lnFlags
    End Function

    ''' <summary>
    ''' Read-only: it changes only as a side effect of the flag setters.
    ''' </summary>
    Public ReadOnly Property IsNull() As Boolean
        Get
            Return m_bIsNull
        End Get
    End Property

    Public Property Readable() As Boolean
        Get
            Return m_bReadable
        End Get
        Set(ByVal value As Boolean)
            ' Each setter follows this pattern: store the flag, then mark the argument as carrying
            ' a value.
            m_bReadable = value
            m_bIsNull = False
        End Set
    End Property

    Public Property Writeable() As Boolean
        Get
            Return m_bWriteable
        End Get
        Set(ByVal value As Boolean)
            m_bWriteable = value
            m_bIsNull = False
        End Set
    End Property

    Public Property Visible() As Boolean
        Get
            Return m_bVisible
        End Get
        Set(ByVal value As Boolean)
            m_bVisible = value
            m_bIsNull = False
        End Set
    End Property

    Public Property Locked() As Boolean
        Get
            Return m_bLocked
        End Get
        Set(ByVal value As Boolean)
            m_bLocked = value
            m_bIsNull = False
        End Set
    End Property

    Public Property Individual() As Boolean
        Get
            Return m_bIndividual
        End Get
        Set(ByVal value As Boolean)
            m_bIndividual = value
            m_bIsNull = False
        End Set
    End Property

    Public Property Invalid() As Boolean
        Get
            Return m_bInvalid
        End Get
        Set(ByVal value As Boolean)
            m_bInvalid = value
            m_bIsNull = False
        End Set
    End Property

    Public Property Modified() As Boolean
        Get
            Return m_bModified
        End Get
        Set(ByVal value As Boolean)
            m_bModified = value
            m_bIsNull = False
        End Set
    End Property

    Public Property NonPersistent() As Boolean
        Get
            Return m_bNonPersistent
        End Get
        Set(ByVal value As Boolean)
            m_bNonPersistent = value
            m_bIsNull = False
        End Set
    End Property

    ''' <summary>
    ''' Carries seven flags but never Individual, so New(ParameterFlags) rebuilds every flag except
    ''' Individual; Readable and Modified alone give pfReadable Or pfModified.
    ''' </summary>
    Public ReadOnly Property ParameterFlags() As TParameterFlags
        Get
            Dim lFlags As TParameterFlags = TParameterFlags.FDTPARAM_NONE
            If m_bReadable Then lFlags = lFlags Or TParameterFlags.pfReadable
            If m_bWriteable Then lFlags = lFlags Or TParameterFlags.pfWriteable
            If m_bVisible Then lFlags = lFlags Or TParameterFlags.pfVisible
            If m_bLocked Then lFlags = lFlags Or TParameterFlags.pfLocked
            If m_bModified Then lFlags = lFlags Or TParameterFlags.pfModified
            If m_bInvalid Then lFlags = lFlags Or TParameterFlags.pfInvalid
            If m_bNonPersistent Then lFlags = lFlags Or TParameterFlags.pfNonPersistent
            Return lFlags
        End Get
    End Property

    Public ReadOnly Property TreeItemFlags() As TTreeItemFlags
        Get
            Return CType(GetTreeBits(), TTreeItemFlags)
        End Get
    End Property

    ''' <summary>
    ''' Adds Individual on top of the tree bits: Readable, Visible and Individual give 1 Or 4 Or 16
    ''' = 21, which New(TDirectoryFlags) turns back into the same three flags.
    ''' </summary>
    Public ReadOnly Property DirectoryFlags() As TDirectoryFlags
        Get
            Dim lnFlags As Integer = GetTreeBits()
            If m_bIndividual Then lnFlags = lnFlags Or AP_INDIVIDUAL
            Return CType(lnFlags, TDirectoryFlags)
        End Get
    End Property

    ''' <summary>
    ''' Same bits as TreeItemFlags, only typed as a separator word; Modified, Invalid, NonPersistent
    ''' and Individual are dropped.
    ''' </summary>
    Public ReadOnly Property SeparatorFlags() As TSeparatorFlags
        Get
            Return CType(GetTreeBits(), TSeparatorFlags)
        End Get
    End Property
End Class
