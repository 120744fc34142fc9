#Region "DTM Constants"

''' -----------------------------------------------------------------------------
''' <summary>
''' User Roles with different iserlevels. The higher the user role the greater
''' is the user level.
''' </summary>
''' -----------------------------------------------------------------------------
''' 
Public Enum UserRoleStates
    ''' <summary>
    ''' Values run from 0 (Observer) to 5 (OEM) in declaration order. Comparisons such as role
    ''' &gt;= Maintenance depend on that order.
    ''' </summary>
    Observer        '0
    [Operator]      '1
    Maintenance     '2
    PlanningEngineer    '3
    Administrator   '4
    OEM '5
End Enum

''' -----------------------------------------------------------------------------
''' <summary>
''' Device diagnosis data and calculated device diagnosis of the instance data
''' set states.
''' </summary>
''' -----------------------------------------------------------------------------
''' 
Public Enum DeviceDiagnosisStates
    None

    Failure
    FuncCheck
    OffSpec
    Maintenance
    Valid
    Inactive

    ' The name that the GUI controls write.
    FunctionCheck = FuncCheck
End Enum


''' ----------------------------------------------------------------------------
''' <summary>
''' Buttons of the action area.
''' </summary>
''' ----------------------------------------------------------------------------
''' 
Public Enum ActionAreaButton
    None
    Cancel
    Close
    Apply
    Ok
    Simulate
End Enum

''' <summary>
''' Values 0, 1 and 2 in declaration order.
''' </summary>
Public Enum NodeChildOption
    nodeOnly
    childsOnly
    nodeAndChilds

    ' The names that the navigation nodes and the GUI controls write, each with the value of its
    ' meaning: the node alone, its children without the node, the node with all descendants.
    NoChilds = nodeOnly
    NoneChilds = nodeOnly
    MainNodeOnly = nodeOnly
    Own = nodeOnly
    AnyChild = childsOnly
    DirectChilds = childsOnly
    RecursiveAllChilds = nodeAndChilds
    AllChilds = nodeAndChilds
    MainAndAllSubNodes = nodeAndChilds
    ''' <summary>
    ''' The whole offline data set below the node.
    ''' </summary>
    Offline = nodeAndChilds
End Enum

Public Enum ParameterSource
    Initial
    Dataset
    Device
    ''' <summary>
    ''' No source known.
    ''' </summary>
    Undefined

    ' The names that the parameter grid, the GUI controls and the data server write, each with
    ' the value of its meaning.
    COMPUTED_SOURCE = Initial
    File = Dataset
    HOST = Dataset
    PROGRAMMED_SOURCE = Device
    DeviceDTM = Device
    Drive = Device
    None = Undefined
End Enum

''' <summary>
''' UnChanged is 1, not 0, so no state is 0 and UnChanged can combine with other bits, for
''' example Changed Or Dynamic = 10. Test a bit with (state And Changed) &lt;&gt; 0.
''' </summary>
<Flags()> _
Public Enum ParameterState
    UnChanged = 1
    Changed = 2
    Invalide = 4
    Dynamic = 8
    Insecure = 16
    ''' <summary>
    ''' Another instance holds the data locked.
    ''' </summary>
    InstanceLocked = 32
    ''' <summary>
    ''' Checked against the device and found consistent.
    ''' </summary>
    Consistent = 64

    ''' <summary>
    ''' No state known.
    ''' </summary>
    Undefined = 0
    NoStatus = Undefined

    ' The names that the parameter grid, the GUI controls and the data server write, each with
    ' the value of its meaning.
    [DEFAULT] = UnChanged
    Passive = UnChanged
    initial = UnChanged
    guiPsStateOk = UnChanged
    Modified = Changed
    CHANGED_MANUALLY = Changed
    validModified = Changed
    ModifiedButNotChecked = Changed
    guiPsStateModified = Changed
    Invalid = Invalide
    INVALID_VALUE = Invalide
    ConstraintViolated = Invalide
    invalidModified = Invalide
    Inconsistent = Invalide
    guiPsStateInvalid = Invalide
    VariantError = Invalide
    CommunicationError = Invalide
    DeviceError = Invalide
    CHANGED_IN_CYCLIC_READING = Dynamic
End Enum

Public Enum ParameterStyle
    None
    Text
    List
    BitList
    Check
    Button
    ButtonExternControl
    ''' <summary>
    ''' A heading (separator) row: the label stands in the value column.
    ''' </summary>
    Heading
    Hostname
    SpinEdit
    Structured
    Time
    [Readonly]

    ' The names that the parameter grid and the data server write, each with the value of its
    ' meaning.
    NotSet = None
    Edit = Text
    Value = Text
    Numerical = Text
    ComboBox = List
    COMBO = List
    Enumerated = List
    ValueList = List
    Bitflags = BitList
    BitEnumerated = BitList
    RADIOBUTTON = Check
    PB_BUTTON = Button
    ButtonEdit = ButtonExternControl
    ExternControl = ButtonExternControl
    Control = ButtonExternControl
    SEPARATOR = Heading
    ValueStructure = Structured
End Enum

Public Enum TableNames
    DTM_GUI_COMMON
    DTM_GUI_IDENT_AREA
    DTM_GUI_TOOLBAR
    DTM_GUI_NAVIGATION
    DTM_GUI_APP_AREA
    DTM_GUI_ACT_AREA
    DTM_GUI_STATUSBAR

    ' The GUI looks a table up, or names it in a message, by [Enum].GetName, so every name here
    ' is a table name of its own and keeps a value of its own.
    GUITable
    IdentificationTable
    ToolBarTable
    NavigationTable
    ApplicationAreaTable
    ActionAreaTable
    StatusBarTable
    ConfigurationTable
    GuiFDTMConfiguration
    Pattern
    CFG
    ApplicationArea
    NavigationArea
    Params
End Enum

#End Region
