Option Strict On
Option Explicit On

Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting

''' <summary>
''' This class provides a container for images for the DT.NET
''' </summary>
''' <remarks>
''' Possible usage of the component CComponents:
''' <list type="number">
'''    <item>VB Forms Designer: Drag &amp; Drop from toolbox to form</item>
'''    <item>VB Code: <code>Dim myComp as new CComponents(Me)</code> in a constructor or <code>Dim WithEvents myComp as New CComponents(myContainer)</code> outside the constructor</item>
''' </list>
''' </remarks>
Friend Class CComponents
    Inherits System.ComponentModel.Component



    Friend WithEvents ImageListStatusBar As System.Windows.Forms.ImageList
    Friend WithEvents ImageListToolBar As System.Windows.Forms.ImageList
    Friend WithEvents ImageGUIControls As System.Windows.Forms.ImageList
    Friend WithEvents ImageListStatusBarSG11 As System.Windows.Forms.ImageList

#Region " Component Designer generated code "

    ''' <summary>
    ''' Adding the component to the container makes the container's owner dispose it, and the image
    ''' lists with it. Container must not be Nothing, or Add throws NullReferenceException.
    ''' </summary>
    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()
        CBlankImages.Supply(Me.ImageListToolBar, 8)
        CBlankImages.Supply(Me.ImageGUIControls, 28)
        CBlankImages.Supply(Me.ImageListStatusBarSG11, 24)

    End Sub

    'Component overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Clean up any resources

        If disposing Then
            ' All four image lists were created with components as their container, so this
            ' disposes them as well.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base dispose runs whether or not disposing is True.
        MyBase.Dispose(disposing)

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(CComponents))
        Me.ImageListStatusBar = New System.Windows.Forms.ImageList(Me.components)
        Me.ImageListToolBar = New System.Windows.Forms.ImageList(Me.components)
        Me.ImageGUIControls = New System.Windows.Forms.ImageList(Me.components)
        Me.ImageListStatusBarSG11 = New System.Windows.Forms.ImageList(Me.components)
        '
        'ImageListStatusBar
        '
        Me.ImageListStatusBar.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageListStatusBar.ImageStream = CType(resources.GetObject("ImageListStatusBar.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageListStatusBar.TransparentColor = System.Drawing.Color.Transparent
        '
        'ImageListToolBar
        '
        Me.ImageListToolBar.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageListToolBar.ImageStream = CType(resources.GetObject("ImageListToolBar.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageListToolBar.TransparentColor = System.Drawing.Color.Transparent
        '
        'ImageGUIControls
        '
        Me.ImageGUIControls.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageGUIControls.ImageStream = CType(resources.GetObject("ImageGUIControls.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageGUIControls.TransparentColor = System.Drawing.Color.Transparent
        '
        'ImageListStatusBarSG11
        '
        Me.ImageListStatusBarSG11.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageListStatusBarSG11.ImageStream = CType(resources.GetObject("ImageListStatusBarSG11.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageListStatusBarSG11.TransparentColor = System.Drawing.Color.Transparent

    End Sub

#End Region

    ''' <summary>
    ''' The indices point into the ImageGUIControls resource stream, so reordering or removing
    ''' images there changes the icons returned here, and an index past the list's count throws
    ''' ArgumentOutOfRangeException. Selected and unselected states share an icon, Leaf and
    ''' Collapsed states share one, and Expanded states have their own.
    ''' </summary>
    Friend Function GetTreeNodeImage(ByVal aTreeNodeImage As NavigationArea.TreeNodeStates) As Image
        Select Case aTreeNodeImage
            Case NavigationArea.TreeNodeStates.None
                Return ImageGUIControls.Images(0)
            Case NavigationArea.TreeNodeStates.Initial, NavigationArea.TreeNodeStates.InitialSelected, _
            NavigationArea.TreeNodeStates.LeafInitial, NavigationArea.TreeNodeStates.LeafInitialSelected, _
            NavigationArea.TreeNodeStates.CollapsedInitial, NavigationArea.TreeNodeStates.CollapsedInitialSelected
                Return ImageGUIControls.Images(21)
            Case NavigationArea.TreeNodeStates.LeafValidModified, NavigationArea.TreeNodeStates.LeafValidModifiedSelected, _
            NavigationArea.TreeNodeStates.CollapsedValidModified, NavigationArea.TreeNodeStates.CollapsedValidModifiedSelected
                Return ImageGUIControls.Images(23)
            Case NavigationArea.TreeNodeStates.LeafInvalidModified, NavigationArea.TreeNodeStates.LeafInvalidModifiedSelected, _
            NavigationArea.TreeNodeStates.CollapsedInvalidModified, NavigationArea.TreeNodeStates.CollapsedInvalidModifiedSelected
                Return ImageGUIControls.Images(24)
            Case NavigationArea.TreeNodeStates.ExpandedInitial, NavigationArea.TreeNodeStates.ExpandedInitialSelected
                Return ImageGUIControls.Images(22)
            Case NavigationArea.TreeNodeStates.ExpandedValidModified, NavigationArea.TreeNodeStates.ExpandedValidModifiedSelected
                Return ImageGUIControls.Images(25)
            Case NavigationArea.TreeNodeStates.ExpandedInvalidModified, NavigationArea.TreeNodeStates.ExpandedInvalidModifiedSelected
                Return ImageGUIControls.Images(26)
            ' Any state not listed gets the same image as None.
            Case Else
                Return ImageGUIControls.Images(0)
        End Select
    End Function

    Friend Function GetStatusImage(ByVal aStatusIndex As ParameterState) As Image
        Select Case aStatusIndex
            Case ParameterState.NoStatus
                Return ImageGUIControls.Images(0)
            Case ParameterState.ModifiedButNotChecked
                Return ImageGUIControls.Images(11)
            Case ParameterState.Consistent
                Return ImageGUIControls.Images(12)
            Case ParameterState.Inconsistent
                Return ImageGUIControls.Images(6)
            Case ParameterState.InstanceLocked
                Return ImageGUIControls.Images(27)
            ' Any ParameterState value not listed gets image 0, the same as NoStatus.
            Case Else
                Return ImageGUIControls.Images(0)
        End Select
    End Function

    ''' <summary>
    ''' Builds a new table on each call, with one entry per distinct value of the enum. Keys
    ''' are boxed ParameterState values, so a lookup with a plain Integer finds nothing.
    ''' </summary>
    Friend Function GetStatusImageList() As Hashtable
        Dim l_StatusImageList As Hashtable = New Hashtable
        Dim l_State As ParameterState

        For Each l_State In CEnumValues.GetValues(GetType(ParameterState))
            l_StatusImageList.Add(l_State, GetStatusImage(l_State))
        Next

        Return l_StatusImageList
    End Function

    Friend Function GetSourceImage(ByVal aStatusIndex As ParameterSource) As Image
        Select Case aStatusIndex
            Case ParameterSource.None
                Return ImageGUIControls.Images(0)
            Case ParameterSource.DeviceDTM
                Return ImageGUIControls.Images(7)
            Case ParameterSource.HOST
                Return ImageGUIControls.Images(8)
            Case Else
                Return ImageGUIControls.Images(0)
        End Select
    End Function

    ''' <summary>
    ''' The same rules as GetStatusImageList apply, keyed by ParameterSource values.
    ''' </summary>
    Friend Function GetSourceImageList() As Hashtable
        Dim l_SourceImageList As Hashtable = New Hashtable
        Dim l_State As ParameterSource

        For Each l_State In CEnumValues.GetValues(GetType(ParameterSource))
            l_SourceImageList.Add(l_State, GetSourceImage(l_State))
        Next

        Return l_SourceImageList
    End Function
End Class
