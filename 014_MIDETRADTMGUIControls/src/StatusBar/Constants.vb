Option Strict On
Option Explicit On


Namespace StatusBar

    ''' <summary>
    ''' Values run from 0 (None) to 4 (Insecure), in declaration order.
    ''' </summary>
    Public Enum ApplicationStatusStates
        None = 0
        UnChanged
        Modified
        Invalid
        Insecure
    End Enum

    Public Enum DirectModeStates
        None = 0
        DirectModeActive
    End Enum

    Public Enum ProgressStates
        None = 0
        InProgress
    End Enum

End Namespace

Namespace NavigationArea

    ''' <summary>
    ''' This enumeration lists the state of DataSets.
    ''' </summary>
    Public Enum NodeDataSetStates
        None = 0
        Initial
        DataLoaded
        ValidModified
        InvalidModified
    End Enum

    ''' <summary>
    ''' This enumeration contains every possible TreeNode state.
    ''' </summary>
    ''' <remarks>If you unsure about what state should be applied, have a look at
    ''' CGUIEnvironment</remarks>
    Public Enum TreeNodeStates
        ''' <summary>
        ''' Apart from None, Initial and InitialSelected, every state is a pair whose Selected form
        ''' is the plain form plus one. For example, LeafInitial is 3 and LeafInitialSelected is 4.
        ''' </summary>
        None = 0
        Initial
        InitialSelected
        LeafInitial
        LeafInitialSelected
        LeafValidModified
        LeafValidModifiedSelected
        LeafInvalidModified
        LeafInvalidModifiedSelected
        CollapsedInitial
        CollapsedInitialSelected
        CollapsedValidModified
        CollapsedValidModifiedSelected
        CollapsedInvalidModified
        CollapsedInvalidModifiedSelected
        ExpandedInitial
        ExpandedInitialSelected
        ExpandedValidModified
        ExpandedValidModifiedSelected
        ExpandedInvalidModified
        ExpandedInvalidModifiedSelected
    End Enum


End Namespace

Namespace StatusBar

    ''' <summary>
    ''' Defines all the StatusBar panels.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum StatusBarPanels
        ''' <summary>
        ''' Every panel has an explicit value from 0 to 8, so reordering these lines keeps each
        ''' panel's number.
        ''' </summary>
        Connection = 0
        CommunicationInProgress = 1
        DataSource = 2
        InstanceDataSet = 3
        ApplicationStatus = 4
        DirectMode = 5
        DeviceDiagnosis = 6
        UserRole = 7
        Progress = 8
    End Enum

End Namespace

Namespace ToolBar

    ''' <summary>
    ''' Defines all the toolbar buttons.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ToolBarButtons
        ''' <summary>
        ''' Explicit values from 0 to 12. The four separators take 9 to 12.
        ''' </summary>
        ShowNavigationArea = 0
        ShowIdentArea = 1
        ReadParameter = 2
        WriteParameter = 3
        CyclicRefresh = 4
        PrintParameter = 5
        ChangeLanguage = 6
        OpenHelp = 7
        OpenManual = 8
        Separator1 = 9
        Separator2 = 10
        Separator3 = 11
        Separator4 = 12
    End Enum

End Namespace

Namespace IdentificationArea

    ''' <summary>
    ''' Defines the possible Alignments in the Identification Area 
    ''' </summary>
    ''' <remarks>
    ''' Select only horizontal alignment since TextAlign has 3x3 possibities. <br/> 
    ''' </remarks>
    Public Enum HorizontalContentAlignment
        ''' <summary>
        ''' Each member takes the value of the matching ContentAlignment, so a cast converts between
        ''' the two types without a lookup.
        ''' </summary>
        MiddleLeft = ContentAlignment.MiddleLeft
        MiddleCenter = ContentAlignment.MiddleCenter
        MiddleRight = ContentAlignment.MiddleRight
    End Enum

End Namespace
