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
End Enum

''' <summary>
''' Values 0, 1 and 2 in declaration order.
''' </summary>
Public Enum NodeChildOption
    nodeOnly
    childsOnly
    nodeAndChilds
End Enum

Public Enum ParameterSource
    Initial
    Dataset
    Device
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
End Enum

Public Enum ParameterStyle
    None
    Text
    List
    BitList
    Check
    Button
    ButtonExternControl
End Enum

Public Enum TableNames
    DTM_GUI_COMMON
    DTM_GUI_IDENT_AREA
    DTM_GUI_TOOLBAR
    DTM_GUI_NAVIGATION
    DTM_GUI_APP_AREA
    DTM_GUI_ACT_AREA
    DTM_GUI_STATUSBAR
End Enum

#End Region
