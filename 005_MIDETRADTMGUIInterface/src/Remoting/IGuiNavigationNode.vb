' A node of the GUI navigation tree. Children are reached by index through the default property.
' Read, write, lock, visibility, print and edit checks take a numeric user level, and most also
' take a NodeChildOption that sets their scope. Parameters are addressed by name for setting
' values, persistent values, tooltips and help ids. The node also gives pre- and post-edit hooks,
' external-control lookup and modification checks.
Imports System.Collections

Namespace Remoting


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Describes a navigation node for GUI purposes. Every node may have, a parameter,
    ''' which some relation to GUI appereance. Every node can have multiple child 
    ''' nodes. Navigation node are or represents in a graphic view
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    ''' 
    Public Interface IGUINavigationNode

        ''' <summary>
        ''' As the default property, node(i) reads a child, used together with ChildNodeCount.
        ''' </summary>
        Default ReadOnly Property ChildNode(ByVal aChildNodeIndex As Integer) As IGUINavigationNode
        ReadOnly Property ChildNodeCount() As Integer

        ReadOnly Property Text() As String
        ReadOnly Property Key() As String

        ''' <summary>
        ''' NodeChildOption has many names for three values; AllChilds, RecursiveAllChilds and
        ''' MainAndAllSubNodes all equal nodeAndChilds.
        ''' </summary>
        ReadOnly Property IsReadable(ByVal aUserLevel As Integer, _
                                     ByVal aNodeChildOption As NodeChildOption) As Boolean

        ReadOnly Property IsWriteable(ByVal aUserLevel As Integer, _
                             ByVal aNodeChildOption As NodeChildOption) As Boolean

        ReadOnly Property IsLocked(ByVal aUserLevel As Integer) As Boolean

        ReadOnly Property HasEditableParameters(ByVal aUserLevel As Integer, _
            ByVal aNodeChildOption As NodeChildOption) As Boolean

        Function IsVisible(ByVal aUserLevel As Integer) As Boolean

        ReadOnly Property NodeItemsCount() As Integer
        ''' <summary>
        ''' Returns an untyped ArrayList, so callers cast each element.
        ''' </summary>
        Function GetNodeItems() As System.Collections.ArrayList

        Sub SetParameter(ByVal aParameterName As String, ByVal aUserLevel As Integer, ByVal aValue As String)
        Function GetParameterPersistentValue(ByVal aParameterName As String) As String

        ''' <summary>
        ''' State and UpdateNodeState both yield ParameterState, a Flags enum whose bits may be
        ''' combined.
        ''' </summary>
        ReadOnly Property State() As ParameterState
        Function UpdateNodeState() As ParameterState

        ReadOnly Property ToolTipText(ByVal aParameterName As String) As String
        ''' <summary>
        ''' The help id of the node's parameter of that name.
        ''' </summary>
        ReadOnly Property ParameterHelpContext(ByVal aParameterName As String) As String

        ''' <summary>
        ''' The default name "View" is the same value as ViewColumns.VIEW, as is the default in
        ''' GetExternalControl.
        ''' </summary>
        ReadOnly Property IsControl(Optional ByVal aName As String = "View") As Boolean

        ReadOnly Property IsDirectMode() As Boolean
        Function DoPreEdit(ByVal astrClient As String) As Boolean
        Function DoPostEdit(ByVal astrClient As String) As Boolean

        ReadOnly Property Environment() As IGUIAppEnvironment

        Function GetExternalControl(Optional ByVal aName As String = "View") As IGUIExternalControl
        Function IsExpanded(ByVal aUserLevel As Integer) As Boolean

        ReadOnly Property CommRequestedByGuiId() As String
        Sub SetCommRequestedByGuiId(ByVal aValue As String)

        ''' <summary>
        ''' These checks scope children with a Boolean rather than a NodeChildOption.
        ''' </summary>
        Function IsInvalidModified(ByVal aCheckChilds As Boolean, ByVal aUserLevel As Integer) As Boolean
        Function IsValidModified(ByVal aCheckChilds As Boolean, ByVal aUserLevel As Integer) As Boolean
        Function IsModified() As Boolean

        ReadOnly Property IsPrintable(ByVal aUserLevel As Integer, _
                             ByVal aNodeChildOption As NodeChildOption) As Boolean
    End Interface

End Namespace 'MIDETRA.DTM.GUI.Interface.Remoting
