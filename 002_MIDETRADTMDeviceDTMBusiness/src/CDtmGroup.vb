Imports System.Windows.Forms
Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.FDT.Runtime
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel

''' <summary>
''' Exposes a group item to the GUI as IGUINodeItem. Its kind is given by the Type string,
''' either "_PARAMETER" or "_SEPARATOR".
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class CDtmGroupItem
	Inherits CGroupItem
	Implements IGUINodeItem

#Region "IGUINodeItem"

	Public Sub New(ByVal aItem As IGroupItemAccessor)
		MyBase.New(aItem)
	End Sub

	Protected Sub New(ByVal aItem As CGroupItem, ByVal aProvider As ICloneProvider)
		MyBase.New(aItem, aProvider)
	End Sub

	''' <summary>
	''' Cloning returns a CDtmGroupItem, so copies keep the GUI interface.
	''' </summary>
	Public Overrides Function Clone(ByVal aProvider As ICloneProvider) As CGroupItem
		Return New CDtmGroupItem(Me, aProvider)
	End Function

	Public ReadOnly Property Name() As String Implements IGUINodeItem.Name
		Get
			Return MyBase.Name
		End Get
	End Property

	Public ReadOnly Property GetParameter() As IGUIParameter Implements IGUINodeItem.GetParameter
		Get
			' Returns Nothing when there is no accessor or the item is not a parameter.
			If m_ItemAccessor Is Nothing OrElse (Not IsParameter) Then Return Nothing
			Return m_ItemAccessor.GetParameter(Me.Key)
		End Get
	End Property

	Public ReadOnly Property GetSeparator() As IGUISeparator Implements IGUINodeItem.GetSeparator
		Get
			If m_ItemAccessor Is Nothing OrElse (Not IsSeparator) Then Return Nothing
			Return m_ItemAccessor.GetSeparator(Me.Key)
		End Get
	End Property

	Public ReadOnly Property IsParameter() As Boolean Implements IGUINodeItem.IsParameter
		Get
			Return (Type = "_PARAMETER")
		End Get
	End Property

	Public ReadOnly Property IsSeparator() As Boolean Implements IGUINodeItem.IsSeparator
		Get
			Return (Type = "_SEPARATOR")
		End Get
	End Property

	Private Function IsVisible(ByVal anUserLevel As Integer) As Boolean Implements IGUINodeItem.IsVisible
		Return MyBase.IsVisible(anUserLevel)
	End Function

	Private Function IsLocked(ByVal anUserLevel As Integer) As Boolean Implements IGUINodeItem.IsLocked
		Return MyBase.IsLocked(anUserLevel)
	End Function

	Private Function IsExecutable(ByVal anUserLevel As Integer) As Boolean Implements IGUINodeItem.IsExecutable
		Return MyBase.IsExecutable(anUserLevel)
	End Function

	Public Overloads Function IsEditable(ByVal anUserLevel As Integer) As Boolean Implements IGUINodeItem.IsEditable
		' This variable holds the inverse of IsLocked: it is True when the item is unlocked
		' for the given level.
		Dim lbIsLocked As Boolean = (Not MyBase.IsLocked(anUserLevel))

		' Non-parameter items, such as separators, depend only on the lock state.
		If Not IsParameter Then Return lbIsLocked 'editable for separators is IsUnlocked

		'edit parameter:
		Dim ponParameter As IGUIParameter = Me.GetParameter
		' A parameter item whose accessor yields no parameter is never editable.
		If ponParameter Is Nothing Then Return False
		''also it is readonly parameter when GSDA is used:
		Dim lbStyleReadonly As Boolean = (ponParameter.Style = ParameterStyle.Readonly) 'parameter is readonly
		' A lock always wins. A parameter is editable only when it is unlocked and its style
		' is not Readonly.
		Return (lbIsLocked AndAlso (Not lbStyleReadonly))
	End Function

	Private Function IsReadable(ByVal anUserLevel As Integer) As Boolean Implements IGUINodeItem.IsReadable
		Return MyBase.IsReadable(anUserLevel)
	End Function

#End Region 'IGUINodeItem

   End Class

   '''''' <summary>
   '''''' Represents the eoMDDTMGroup class of the Model-Data package
   '''''' </summary>
   <System.Runtime.InteropServices.ComVisible(False)> _
   Public Class CDtmGroup
       Inherits CGroup
       Implements IGUINavigationNode

       Private m_DirectMode As Boolean = False
       Private m_Parameters As ArrayList = Nothing

#Region "Constructors"

       Protected Sub New()
           'intended for cloning
           MyBase.New()
       End Sub

       Public Sub New(ByVal aGlobalData As IMirrorGlobalData)
           MyBase.New(aGlobalData)
       End Sub

       Protected Sub New(ByVal aGroup As CDtmGroup, ByVal aProvider As ICloneProvider)
           MyBase.New(aGroup, aProvider)
       End Sub
#End Region ' Constructors

#Region "CProcessGroup Overrides"

       Private Function GetParameters() As ArrayList
           ' The first non-Nothing ParametersList is cached and returned from then on. A Nothing
           ' result is not cached, so the next call asks again.
           If Not m_Parameters Is Nothing Then Return m_Parameters
           Dim lParameters As ArrayList = ParametersList
           If Not lParameters Is Nothing Then m_Parameters = lParameters
           Return m_Parameters
       End Function

       ''' <summary>
       ''' The base class creates its items through this factory, so every item in ItemList is a
       ''' CDtmGroupItem and can answer IGUINodeItem.
       ''' </summary>
       Protected Overrides Function CreateGroupItem() As CGroupItem
           Return New CDtmGroupItem(Me)
       End Function

       Protected Overrides Function CreateSeparator(ByVal astrName As String) As CSeparator
           Return New CDtmSeparator(astrName)
       End Function

       ''''''' <summary>
       ''''''' Return the identification path (consist of ID's) from the upmost node
       ''''''' to the node, on which this method is called.
       ''''''' </summary>
       ''''''' <returns>Identification path as a string</returns>
       Public Function IdPath(ByVal aSpecificRootNode As CDtmGroup) As String
           'from this node to the root
           Dim lstrPath As String = Me.Id 'ID of this node (Parameter)
           Dim lGroup As CProcessGroup = Me
           Dim lbIsSpecificRootNode As Boolean = (lGroup Is aSpecificRootNode)
           ' Each step prepends the new parent's id, so the node where the walk stops is itself
           ' part of the path. Example: C under B under root A, with Nothing as
           ' aSpecificRootNode, gives the ids of A, B and C combined. If this node is the root or
           ' aSpecificRootNode, only its own id is returned.
           While (Not lGroup Is Nothing) AndAlso Not lGroup.IsRoot AndAlso (Not lbIsSpecificRootNode)

               lGroup = lGroup.Parent
               lstrPath = CRTParameterPath.CombinePaths(lGroup.Id, lstrPath) 'CRTParameterPath returns in the sub address form (without MEMBER prefixes)

               lbIsSpecificRootNode = (lGroup Is aSpecificRootNode)
           End While

           Return lstrPath
       End Function


       ''''''' <summary>
       ''''''' Return the Label path from the upmost node to the node, on which this method is called.
       ''''''' </summary>
       ''''''' <returns>Label path as a string</returns>
       Public Function LabelPath(ByVal aSpecificRootNode As CDtmGroup) As String
           'from this node to the root
           Dim lstrPath As String = Me.Text 'Label of this node (Parameter)
           ' One "> " is added for this node and one for every step up. Example: C two levels
           ' below the root walks to B and then A, which gives "> > > " followed by the Text of
           ' A, B and C joined by "/".
           Dim lIndentLevel As Integer = 1
           Dim lGroup As CProcessGroup = Me
           Dim lbIsSpecificRootNode As Boolean = (lGroup Is aSpecificRootNode)

           While (Not lGroup Is Nothing) AndAlso Not lGroup.IsRoot AndAlso (Not lbIsSpecificRootNode)
               Dim lstrParentText As String = String.Empty
               lGroup = lGroup.Parent
               If TypeOf lGroup Is CDtmGroup Then
                   Dim lDtmParent As CDtmGroup = DirectCast(lGroup, CDtmGroup)
                   lstrParentText = lDtmParent.Text
                   lstrPath = lstrParentText + "/" + lstrPath
               End If

               lbIsSpecificRootNode = (lGroup Is aSpecificRootNode)
               lIndentLevel += 1
           End While

           While lIndentLevel > 0
               lstrPath = "> " + lstrPath
               lIndentLevel -= 1
           End While

           Return lstrPath
       End Function

       Public Shadows Function NextSibling() As CDtmGroup
           ' DirectCast throws InvalidCastException if the successor or parent is not a
           ' CDtmGroup.
           Dim lSibling As CDtmGroup = DirectCast(MyBase.Successor, CDtmGroup)
           If lSibling Is Nothing Then Return Nothing 'there is no next sibling

           'check whether we are at the last node:
           Dim lParent As CDtmGroup = DirectCast(MyBase.Parent, CDtmGroup)
           If Not lParent Is Nothing AndAlso lParent.ChildCount >= 0 Then
               Dim lFirstChild As CDtmGroup = DirectCast(lParent.GetChild(0), CDtmGroup)
               ' A successor that is the parent's first child is taken as having wrapped past the
               ' last node, so Nothing is returned. Nothing is also returned when there is no
               ' parent.
               If Not lSibling Is lFirstChild Then
                   Return lSibling
               End If
           End If
           Return Nothing
       End Function

#End Region 'CProcessGroup Overrides

#Region "CGroup Overrides"

#Region "IGUINavigationNode"

       Private ReadOnly Property IGUINavigationNodeChildNode(ByVal aChildNodeIndex As Integer) As IGUINavigationNode Implements IGUINavigationNode.ChildNode
           Get
               Dim lChildNode As CDtmGroup = DirectCast(MyBase.GetChild(aChildNodeIndex), CDtmGroup)
               Return lChildNode
           End Get
       End Property

       Private ReadOnly Property ChildNodeCount() As Integer Implements IGUINavigationNode.ChildNodeCount
           Get
               Return MyBase.ChildCount
           End Get
       End Property

       Public ReadOnly Property NodeItemsCount() As Integer Implements IGUINavigationNode.NodeItemsCount
           Get
               Return MyBase.ItemList.Count
           End Get
       End Property

       Public Function GetNodeItems() As ArrayList Implements IGUINavigationNode.GetNodeItems
           Return MyBase.ItemList
       End Function

       ''' <summary>
       ''' The tool tip of a parameter in this node: the comment of its group item. Empty for a
       ''' name that is no parameter of the node.
       ''' </summary>
       Private ReadOnly Property IGUINavigationNodeToolTipText(ByVal aParameterName As String) As String Implements IGUINavigationNode.ToolTipText
           Get
               Dim lItem As CGroupItem = GetItemOfParameter(aParameterName)
               If lItem Is Nothing Then Return String.Empty
               Return GetPropertyString(lItem.Key, "Comment")
           End Get
       End Property

       '''''''' <summary>
       '''''''' Check whether the DTM node has any parameters to edit (of user level or less).
       '''''''' Depending on the parameter abChilds, this function goes through childs recursively.
       '''''''' </summary>
       Private ReadOnly Property IGUINavigationNodeHasEditableParameters( _
           ByVal anUserLevel As Integer, _
           ByVal abChilds As Boolean) _
           As Boolean
           Get
               'check parameters of this node:
               For Each lParameterItem As CDtmGroupItem In Me.ItemList
                   ' Items are typed as CDtmGroupItem, which holds as long as they come from
                   ' CreateGroupItem. Separators are skipped by IsParameter, and the search ends
                   ' at the first editable parameter found.
                   If lParameterItem.IsParameter AndAlso lParameterItem.IsEditable(anUserLevel) Then Return True
               Next lParameterItem

               If Not abChilds Then Return False

               'this means: check the next recursion level:
               For i As Integer = 0 To ChildCount - 1
                   ' Every child must be a CDtmGroup, otherwise DirectCast throws. The search is
                   ' depth-first and stops at the first match.
                   Dim lChildNode As CDtmGroup = DirectCast(GetChild(i), CDtmGroup)
                   If lChildNode.IGUINavigationNodeHasEditableParameters(anUserLevel, abChilds) Then Return True
               Next i
               Return False
           End Get
       End Property

       '''''''' <summary>
       '''''''' Check whether the DTM node has any parameters to edit (of user level or less)
       ''''''' </summary>
       Private ReadOnly Property IGUINavigationNodeHasEditableParameters( _
           ByVal aUserLevel As Integer, _
           ByVal aNodeChildOption As NodeChildOption) _
           As Boolean Implements IGUINavigationNode.HasEditableParameters
           Get
               ' NoChilds checks only this node's own items. AnyChild skips this node's own items
               ' and checks each child's whole subtree. RecursiveAllChilds checks this node and
               ' every descendant. An option value outside these three falls out of the Get and
               ' returns False.
               Select Case aNodeChildOption
                   Case NodeChildOption.NoChilds
                       Return IGUINavigationNodeHasEditableParameters(aUserLevel, False)
                   Case NodeChildOption.AnyChild
                       For i As Integer = 0 To ChildCount - 1
                           Dim lChildNode As CDtmGroup = DirectCast(GetChild(i), CDtmGroup)
                           If lChildNode.IGUINavigationNodeHasEditableParameters(aUserLevel, NodeChildOption.RecursiveAllChilds) Then Return True
                       Next i
                       Return False
                   Case NodeChildOption.RecursiveAllChilds
                       Return IGUINavigationNodeHasEditableParameters(aUserLevel, True)
               End Select
           End Get
       End Property

       '''''''' <summary>
       '''''''' Check whether the DTM node has any parameters to read (of user level or less)
       ''''''' </summary>
       Private ReadOnly Property IGUINavigationNodeHasReadableParameters( _
           ByVal aUserLevel As Integer, _
           ByVal aNodeChildOption As NodeChildOption) _
           As Boolean Implements IGUINavigationNode.IsReadable
           Get
               Select Case aNodeChildOption
                   Case NodeChildOption.NoChilds
                       Return MyBase.IsReadable(aUserLevel, False)
                   Case NodeChildOption.AnyChild
                       For i As Integer = 0 To ChildCount - 1
                           Dim lChildNode As CDtmGroup = DirectCast(GetChild(i), CDtmGroup)
                           If lChildNode.IGUINavigationNodeHasReadableParameters(aUserLevel, NodeChildOption.RecursiveAllChilds) Then Return True
                       Next i
                       Return False
                   Case NodeChildOption.RecursiveAllChilds
                       Return MyBase.IsReadable(aUserLevel, True)
               End Select
           End Get
       End Property


       '''''''' <summary>
       '''''''' Check whether the DTM node has any parameters to write (of user level or less)
       ''''''' </summary>
       Private ReadOnly Property IGUINavigationNodeHasWriteableParameters( _
           ByVal aUserLevel As Integer, _
           ByVal aNodeChildOption As NodeChildOption) _
           As Boolean Implements IGUINavigationNode.IsWriteable
           Get
               Select Case aNodeChildOption
                   Case NodeChildOption.NoChilds
                       Return MyBase.IsWriteable(aUserLevel, False)
                   Case NodeChildOption.AnyChild
                       For i As Integer = 0 To ChildCount - 1
                           Dim lChildNode As CDtmGroup = DirectCast(GetChild(i), CDtmGroup)
                           If lChildNode.IGUINavigationNodeHasWriteableParameters(aUserLevel, NodeChildOption.RecursiveAllChilds) Then Return True
                       Next i
                       Return False
                   Case NodeChildOption.RecursiveAllChilds
                       Return MyBase.IsWriteable(aUserLevel, True)
               End Select
           End Get
       End Property

       '''''''' <summary>
       '''''''' Check whether the DTM node has any parameters to print (of user level or less)
       ''''''' </summary>
       Private ReadOnly Property IGUINavigationNodeHasPrintableParameters( _
           ByVal aUserLevel As Integer, _
           ByVal aNodeChildOption As NodeChildOption) _
           As Boolean Implements IGUINavigationNode.IsPrintable
           Get
               ' NoChilds and RecursiveAllChilds both call IsPrintable with the user level only,
               ' so both give the same answer. AnyChild differs because it ignores this node and
               ' asks only the children.
               Select Case aNodeChildOption
                   Case NodeChildOption.NoChilds
                       Return MyBase.IsPrintable(aUserLevel)
                   Case NodeChildOption.AnyChild
                       For i As Integer = 0 To ChildCount - 1
                           Dim lChildNode As CDtmGroup = DirectCast(GetChild(i), CDtmGroup)
                           If lChildNode.IGUINavigationNodeHasPrintableParameters(aUserLevel, NodeChildOption.RecursiveAllChilds) Then Return True
                       Next i
                       Return False
                   Case NodeChildOption.RecursiveAllChilds
                       Return MyBase.IsPrintable(aUserLevel)
               End Select
           End Get
       End Property

       Private ReadOnly Property IGUINavigationNodeIsLocked(ByVal aUserLevel As Integer) As Boolean Implements IGUINavigationNode.IsLocked
           Get
               Return MyBase.IsLocked(aUserLevel)
           End Get
       End Property

       Private ReadOnly Property IGUINavigationNodeKey() As String Implements IGUINavigationNode.Key
           Get
               Return MyBase.Id
           End Get
       End Property

       Private ReadOnly Property IGUINavigationNodeText() As String Implements IGUINavigationNode.Text
           Get
               ' The displayed text is the "Name" property, while Key returns Id, so the two can
               ' differ.
               Return MyBase.GetPropertyString("Name")
           End Get
       End Property


       Private Sub SetParameter(ByVal aParameterName As String, ByVal aUserLevel As Integer, ByVal aValue As String) Implements IGUINavigationNode.SetParameter
           Dim lKey As New CProcessKey(Me.Id, "_PARAMETER", String.Empty)
       End Sub

       Private Function ProcessStateToGUIState() As ParameterState
           ' Invalid takes precedence: a node that is both invalid and modified reports
           ' guiPsStateInvalid.
           If MyBase.IsInvalid Then Return ParameterState.guiPsStateInvalid
           If MyBase.IsModified Then Return ParameterState.guiPsStateModified
           Return ParameterState.guiPsStateOk
       End Function

       Private ReadOnly Property IGUINavigationNodeState() As ParameterState Implements IGUINavigationNode.State
           Get
               Return ProcessStateToGUIState()
           End Get
       End Property

       Private Function IGUINavigationNodeUpdateNodeState() As ParameterState Implements IGUINavigationNode.UpdateNodeState
           ' UpdateState runs before the mapping, so this call reflects the current data. The
           ' State property maps the stored state without refreshing it.
           MyBase.UpdateState(False)
           Return ProcessStateToGUIState()
       End Function

       Private Function IGUINavigationNodeIsVisible(ByVal aUserLevel As Integer) As Boolean Implements IGUINavigationNode.IsVisible
           Return MyBase.IsVisible(aUserLevel)
       End Function

       ''''''' <summary>
       ''''''' Obtain the help-context for the given parameter
       ''''''' </summary>
       ''''''' <param name="aParameterName">Name of the parameter</param>
       Private ReadOnly Property IGUINavigationNodeParameterHelpContext( _
           ByVal aParameterName As String) _
           As String _
           Implements IGUINavigationNode.ParameterHelpContext
           Get
               Dim lItem As CGroupItem = GetItemOfParameter(aParameterName)
               Return GetPropertyString(lItem.Key, "HelpID")
           End Get
       End Property

       '''''''' <summary>
       '''''''' Check whether the parameter (if applied, otherwise the group) represents a control
       '''''''' </summary>
       '''''''' <param name="aName">Optional name, only for further check</param>
       '''''''' <remarks>
       '''''''' This is done for a concrete implementation by checking the existence of the corresponding function-block
       '''''''' </remarks>
       Private ReadOnly Property IGUINavigationNodeIsControl( _
           Optional ByVal aName As String = "View") As Boolean Implements IGUINavigationNode.IsControl
           Get
               Return MyBase.IsControl(aName)
           End Get
       End Property

       Private ReadOnly Property IGUINavigationNodeIsDirectMode() As Boolean Implements IGUINavigationNode.IsDirectMode
           Get
               Return m_DirectMode
           End Get
       End Property

       Private Function IGUINavigationNodeDoPreEdit(ByVal astrClient As String) As Boolean Implements IGUINavigationNode.DoPreEdit
           Return MyBase.DoPreEdit(astrClient)
       End Function

       Private Function IGUINavigationNodeDoPostEdit(ByVal astrClient As String) As Boolean Implements IGUINavigationNode.DoPostEdit
           Return MyBase.DoPostEdit(astrClient)
       End Function

       Private ReadOnly Property IGUINavigationNodeEnvironment() As IGUIAppEnvironment Implements IGUINavigationNode.Environment
           Get
               ' DirectCast throws if the base environment is not a CDtmAppEnvironment.
               Return DirectCast(MyBase.Environment, CDtmAppEnvironment)
           End Get
       End Property

       Private Function GetParameterPersistentValue(ByVal aParameterName As String) As String Implements IGUINavigationNode.GetParameterPersistentValue
           Return MyBase.GetPersistentValue(aParameterName)
       End Function

       Private Function GetExternalControl(Optional ByVal aName As String = "View") As IGUIExternalControl Implements IGUINavigationNode.GetExternalControl
           ' Each call wraps the dependency in a new CDtmExternalControl, so two calls never
           ' return the same object.
           Return New CDtmExternalControl(MyBase.GetExternalControlDepend(aName))
       End Function

       Private Function IGUINavigationNodeIsExpanded(ByVal aUserLevel As Integer) As Boolean Implements IGUINavigationNode.IsExpanded
           Return MyBase.IsExpanded(aUserLevel)
       End Function
       
       '''<summary>
       '''Id or CodedName of the GUI which issued the comm. request,
       '''otherwise empty.
       '''</summary>
       Private m_CommRequestedByGuiId As String = String.Empty

       Private ReadOnly Property IGUINavigationNodeCommRequestedByGuiId() As String Implements IGUINavigationNode.CommRequestedByGuiId
           Get
               Return m_CommRequestedByGuiId
           End Get
       End Property

       Private Sub IGUINavigationNodeSetCommRequestedByGuiId(ByVal aValue As String) Implements IGUINavigationNode.SetCommRequestedByGuiId
           ' VB string equality treats Nothing and String.Empty as equal, so passing Nothing
           ' while the id is empty leaves the stored value as it is.
           If aValue = m_CommRequestedByGuiId Then Exit Sub
           m_CommRequestedByGuiId = aValue
       End Sub

       Private Function IGUINavigationNodeIsInvalidModified(ByVal aCheckChilds As Boolean, ByVal aUserLevel As Integer) As Boolean Implements IGUINavigationNode.IsInvalidModified
           Return IsInvalidModified(aCheckChilds, aUserLevel, True) ' comm can be started from folder, try to reset all invalids
       End Function

       Private Function IGUINavigationNodeIsValidModified(ByVal aCheckChilds As Boolean, ByVal aUserLevel As Integer) As Boolean Implements IGUINavigationNode.IsValidModified
           Return IsValidModified(aCheckChilds, aUserLevel)
       End Function

       Private Function IGUINavigationNodeIsModified() As Boolean Implements IGUINavigationNode.IsModified
           Return IsModified()
       End Function

#End Region 'IGUINavigationNode

#End Region 'CGroup Overrides

#Region "ICloneProvider"

       Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
           Return New CDtmGroup(Me, aProvider)
       End Function

#End Region 'ICloneProvider

   End Class

''' <summary>
''' Wraps a CFunctionDepend for the remoting interface. The parameterless constructor leaves
''' FunctionDepend as Nothing.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class CDtmExternalControl
	Implements Remoting.IDtmExternalControl

	Private m_FunctionDepend As CFunctionDepend = Nothing

	''' <summary>
	''' Hidden Constructor, needed for cloning
	''' </summary>
	Protected Sub New()
		MyBase.New()
	End Sub

	Public Sub New(ByVal aFunctionDepend As CFunctionDepend)
		MyBase.New()
		m_FunctionDepend = aFunctionDepend
	End Sub

	Public ReadOnly Property FunctionDepend() As IFunctionDepend Implements Remoting.IDtmExternalControl.FunctionDepend
		Get
			Return m_FunctionDepend
		End Get
	End Property
End Class

''' <summary>
''' Process block whose tags are CDtmParameter objects tied to one DTM server context.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmBlock
	Inherits CBlock

       Private m_DtmServerContext As CDtmServerContext = Nothing
       Public Sub New(ByVal aDtmServerContext As CDtmServerContext, ByVal aGlobalData As IMirrorGlobalData)
           MyBase.New(aGlobalData)
           m_DtmServerContext = aDtmServerContext 'aDtmServerContext is used in the CreateTag method
       End Sub

       Protected Sub New(ByVal aBlock As CDtmBlock, ByVal aProvider As ICloneProvider)
           MyBase.New(aBlock, aProvider)
           ' The server context is taken from aProvider.SelfCloneOf, so the clone follows the
           ' provider's mapping instead of keeping the source's reference.
           m_DtmServerContext = DirectCast(aProvider.SelfCloneOf(aBlock.m_DtmServerContext), CDtmServerContext)
       End Sub

#Region "CEpDtmBlock Overrides"

       ''' <summary>
       ''' Every tag this block creates is a CDtmParameter carrying the block's server context and
       ''' global data.
       ''' </summary>
       Protected Overrides Function CreateTag(ByVal astrName As String, ByVal aType As TypeCode) As CProcessTag
           Return New CDtmParameter(astrName, aType, m_DtmServerContext, m_GlobalData)
       End Function

#End Region ' CEpDtmBlock Overrides

       ''' <summary>
       ''' Returns Nothing for a Nothing argument or for any other block type, because TypeOf
       ''' Nothing is False.
       ''' </summary>
       Public Shared Function [TryCast](ByVal aBlock As CProcessBlock) As CDtmBlock
           If TypeOf aBlock Is CDtmBlock Then Return DirectCast(aBlock, CDtmBlock)
           Return Nothing
       End Function

       ''' <summary>
       ''' Returns False only when the block is not "_MAINPARAMETER" and the path exactly matches
       ''' an entry of the list. Any other path, and any path in the main block, returns True.
       ''' Array.IndexOf compares whole strings, so partial or differently cased paths never match.
       ''' </summary>
       Public Shared Function IsFilteredBlock(ByVal astrParameterPath As String, ByVal aBlock As CProcessBlock) As Boolean
           ' The static array is built on the first call and then kept for every later call,
           ' since a Static local in a Shared method has one instance for the whole class.
           Static lstrFilteredParameters As String()
           If lstrFilteredParameters Is Nothing Then
               lstrFilteredParameters = New String() _
                   { _
                       "_PARAMETER", "FDT" _
                   }
           End If

           'the main block is not filtered
           If aBlock.Name <> "_MAINPARAMETER" Then
               'check for filtered parameters and parameter-sets:
               If Array.IndexOf(lstrFilteredParameters, astrParameterPath) >= 0 Then
                   Return False
               End If
           End If

           Return True
       End Function

       ' Provides a mechanism to pass data from a data container to the
       ' underlaying model. This may be used to transfer data between a
       ' data object connected to a GUI - e.g. textbox - and the model.  
       ' Comment:     A sum of all successfully executed calls is returned.
       '              No GUI interaction is allowed within this procedure.
	Public Function ReadFromPropBag(ByVal aPropBag As CRTPropertyBag) As Integer
		' Only CDtmParameter tags are counted, and only those whose transfer returned True. A
		' failing tag does not stop the loop. Example: 5 tags, 4 of them CDtmParameter, 3
		' successful, returns 3.
		Dim lResult As Integer = 0
		For i As Integer = 0 To Me.Tags.Count - 1
			Dim loTag As CProcessTag = Me.Tags(i)
			If TypeOf loTag Is CDtmParameter Then
				Dim lTag As CDtmParameter = DirectCast(loTag, CDtmParameter)
				If lTag.ReadFromPropBag(Me.Key.ToString(), aPropBag) Then lResult += 1
			End If
		Next i
		Return lResult
	End Function

       ' Provides a mechanism to pass data from the underlaying
       ' model to a data container. This may be used to transfer data 
       ' between a data object connected to a GUI - e.g. textbox - and 
       ' the model.   
       ' Comment:     A sum of all successfully executed calls is returned.
       '              No GUI interaction is allowed within this procedure.
	Public Function WriteToPropBag(ByVal aHistory As IProcessHistory, ByVal aPropBag As CRTPropertyBag) As Integer

		' The count follows the same rule as ReadFromPropBag and ranges from 0 to Tags.Count.
		' The block key string is passed to every tag.
		Dim lResult As Integer = 0
		For i As Integer = 0 To Me.Tags.Count - 1
			Dim loTag As CProcessTag = Me.Tags(i)
			If TypeOf loTag Is CDtmParameter Then
				Dim lTag As CDtmParameter = DirectCast(loTag, CDtmParameter)
				If lTag.WriteToPropBag(Me.Key.ToString(), aHistory, aPropBag) Then lResult += 1
			End If
		Next i
		Return lResult
	End Function

	''' <summary>
	''' Audits the DMF value and returns a collection of all parameter values 
	''' with references to history data addresses, which need to be checked or
	''' rechecked in case the value itself didn't change.
	''' </summary>
	Public Function Audit(ByVal aOriginator As IHistoryLinkOriginator, ByVal aHistory As IProcessHistory, _
	  ByVal aAudit As ArrayList) As Integer

		' aAudit is handed to every CDtmParameter tag. The result counts the tags whose Audit
		' returned True, not the entries added to aAudit.
		Dim lResult As Integer = 0
		For i As Integer = 0 To Me.Tags.Count - 1
			Dim loTag As CProcessTag = Me.Tags(i)
			If TypeOf loTag Is CDtmParameter Then
				Dim lTag As CDtmParameter = DirectCast(loTag, CDtmParameter)
				If lTag.Audit(aOriginator, aHistory, aAudit) Then lResult += 1
			End If
		Next i
		Return lResult
	End Function

	Public Function GetParameters(ByVal aParamList As ArrayList) As Integer
		' The caller's list is appended to, not cleared, and the return value counts only the
		' entries added here. Example: a list already holding 2 entries and a block with 3
		' parameters returns 3, and the list then holds 5.
		Dim lCount As Integer = 0
		For i As Integer = 0 To Me.Tags.Count - 1
			Dim lTag As CProcessTag = Me.Tags(i)
			If TypeOf lTag Is CDtmParameter Then
				aParamList.Add(DirectCast(lTag, CDtmParameter))
				lCount += 1
			End If
		Next
		Return lCount
	End Function

#Region "ICloneProvider"

       Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
           Return New CDtmBlock(Me, aProvider)
       End Function

#End Region 'ICloneProvider	

   End Class

   ''' <summary>
   ''' Passes messages, logging, configuration values and paths from the data model to the
   ''' CRTContext of the hosting runtime.
   ''' </summary>
   <System.Runtime.InteropServices.ComVisible(False)> _
   Public Class CDtmAppEnvironment
       Inherits CAppEnvironment

       Implements IGUIAppEnvironment
       Protected m_RtContext As CRTContext

#Region "Constructors"

       Public Sub New(ByVal aRtContext As CRTContext)
           MyBase.New()
           m_RtContext = aRtContext
       End Sub

       Protected Sub New(ByVal aEnvironment As CDtmAppEnvironment, ByVal aServer As ICommunication)
           MyBase.New(aEnvironment, aServer)
           m_RtContext = aEnvironment.m_RtContext
       End Sub

#End Region ' Constructors


#Region "CAppEnvironment overrides"

       'override!
       Public Overrides Function CreateEventLog() As LANTAVIA.Libraries.EventLog.IEventLog
           ' Tracing defaults to True when the key is absent. CBool throws if the configured
           ' value is not convertible to Boolean. When tracing is off, Nothing is returned and no
           ' event log exists.
           Dim lbTraceErrors As Boolean = CBool(Me.GetConfigValue("Trace.TraceDataModelErrors", True))
           If lbTraceErrors Then Return New CDtmEventTracer(m_RtContext.Tracer.TraceService)
           Return Nothing
       End Function


       'override!
       Public Overrides ReadOnly Property MainAssemblyName() As String
           Get
               'This is the DTM interface (PF) assembly:
               Return System.Reflection.Assembly.GetAssembly(m_RtContext.DtmInterface.GetType).GetName.Name
           End Get
       End Property

       'override!
       Public Overrides Function Clone(ByVal aServer As ICommunication) As CAppEnvironment
           Return New CDtmAppEnvironment(Me, aServer)
       End Function

       ''' <summary>
       ''' The data server's communication while the frame has given the DTM a channel; Nothing
       ''' without one, so a private function knows the DTM is offline.
       ''' </summary>
       Public Overrides ReadOnly Property Communication() As ICommunication
           Get
               If m_RtContext.Communicator.FdtCommunication Is Nothing Then Return Nothing
               Return MyBase.Communication
           End Get
       End Property

		Public Overrides Function ShowMessage(ByVal aMsgText As String, ByVal aTitle As String, ByVal aButtons As MessageBoxButtons, ByVal aIcon As MessageBoxIcon, ByVal aDefButton As MessageBoxDefaultButton) As DialogResult
			' Messages pass through DisplayMessage without a help file or context, so they are
			' also logged instead of shown when there is no container.
			Return DisplayMessage(aMsgText, aTitle, aButtons, aIcon, aDefButton, Nothing, Nothing)
       End Function

       'override!
       Public Overrides ReadOnly Property PrivateDialogEnabled() As Boolean
           Get
               Return m_RtContext.PrivateDialogEnabled
           End Get
       End Property

       Public Overrides ReadOnly Property AppropriateGuiLabel() As String
           Get
               Return m_RtContext.GetAppropriateGuiLabel()
           End Get
       End Property

#End Region ' CAppEnvironment overrides

#Region "IGUIAppEnvironment"

       ''' <summary>
       ''' Displays dialog with given message and additional text info
       ''' </summary>
       ''' <param name="aMsgText">text of error, CInstance id and message added</param>
       ''' <param name="aTitle">message box title</param>
       ''' <param name="aButtons">buttons to show</param>
       ''' <param name="aIcon">icon to show</param>
       ''' <param name="aDefButton">default button</param>
       ''' <param name="aHelpFile">help file if any</param>
       ''' <param name="aHelpContext">help context id if any</param>
       ''' <remarks>Authorized GUI may log this message in trace file if configured and shows message box with specified properties</remarks> 
       Public Function DisplayMessage(ByVal aMsgText As String, _
                                      Optional ByVal aTitle As String = Nothing, _
                                      Optional ByVal aButtons As MessageBoxButtons = MessageBoxButtons.OK, _
                                      Optional ByVal aIcon As MessageBoxIcon = MessageBoxIcon.Exclamation, _
                                      Optional ByVal aDefButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, _
                                      Optional ByVal aHelpFile As String = Nothing, _
                                      Optional ByVal aHelpContext As String = Nothing) As DialogResult Implements IGUIAppEnvironment.DisplayMessage

           ' When there is no FDT container or no inner container, no dialog is shown. The text
           ' is logged and DialogResult.None is returned, so callers must treat None as no
           ' answer.
           If m_RtContext.FDTContainer Is Nothing OrElse m_RtContext.FDTContainer.FdtContainer Is Nothing Then
               LogErrorMessage(aMsgText)
               Return DialogResult.None
           End If

           Return m_RtContext.DisplayMessage(aMsgText, aTitle, aButtons, aIcon, aDefButton, aHelpFile, aHelpContext)
       End Function

       Public Overrides Sub LogErrorMessage(ByVal aMsgText As String) Implements IGUIAppEnvironment.LogErrorMessage
           m_RtContext.LogErrorMessage(aMsgText)
       End Sub

       Public Overrides ReadOnly Property AppPath() As String Implements IGUIAppEnvironment.ApplicationPath
           Get
               Return m_RtContext.XmlHelpers.AppPath
           End Get
       End Property

       Public Overrides Function GetConfigValue(ByVal aKey As String, ByVal aDefaultValue As Object) As Object Implements IGUIAppEnvironment.GetConfigValue
           ' DirectCast throws if DtmInterface is not a CDtmBusiness.
           Return DirectCast(DirectCast(m_RtContext.DtmInterface, CDtmBusiness).DTMConfigFile.GetConfigValue(aKey, aDefaultValue), Object)
       End Function

       ''' <summary>
       ''' The interface members and the overrides read the same m_RtContext values, so both views
       ''' always agree.
       ''' </summary>
       Private ReadOnly Property ShowPrivateDialog() As Boolean Implements IGUIAppEnvironment.PrivateDialogEnabled
           Get
               Return m_RtContext.PrivateDialogEnabled
           End Get
       End Property

       Private ReadOnly Property GuiLabel() As String Implements IGUIAppEnvironment.AppropriateGuiLabel
           Get
               Return m_RtContext.GetAppropriateGuiLabel()
           End Get
       End Property

#End Region ' IGUIAppEnvironment

   End Class
