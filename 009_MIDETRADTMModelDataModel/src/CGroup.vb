' Holds a group's ordered items (parameters and separators), its group-level and per-item
' dependency records and two sets of view properties, and decides whether the group and its items
' may be shown, read, written or transferred. Setup runs in two steps. Init(group description)
' creates the items and separators through the factory methods and builds the upload/download
' orders from the blocks' tags. PrepareInit then attaches dependency records from tables and
' shared view properties. BuildLoadList and BuildValidateList walk the child groups recursively,
' collecting parameters under integer-array keys into one sorted list that BuildParamList turns
' into a tag list; UpdateState folds child and parameter conditions into m_State.
Imports LANTAVIA.Libraries.ProcessModel
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.VirtDatabase
Imports System.Threading

''' <summary>
''' Derived classes supply the concrete item and separator objects. The group also serves as the
''' IGroupItemAccessor through which items reach their parameter, separator and view properties by
''' key.
''' </summary>
Public MustInherit Class CGroup
   Inherits CProcessGroup
   Implements IGroupItemAccessor

#Region " protected Enumerations "
    ''' <summary>
    ''' Bit flags combined with Or in UpdateState; the values 1, 2, 4, 8 and &amp;H10 each occupy a
    ''' separate bit, so any combination can be tested independently.
    ''' </summary>
    <Flags()> _
    Private Enum eState
        gsModified = 1
        gsInvalid = 2
        gsCommandError = &H10
        gsCommInvalid = 4
        gsDeviceInvalid = 8
    End Enum

    ''' <summary>
    ''' When m_UpDownLoad holds two lists, these values are used directly as the array index: 0
    ''' selects the upload order and 1 the download order.
    ''' </summary>
    Public Enum eTransDirection
        otUpload = 0
        otDownload = 1
    End Enum

#End Region

    'Common Data held
    Private m_GlobalData As IMirrorGlobalData

    'Zenvitec 3400 specific Properties
    Private m_Dependences As CZenvitecDependRecord
    ''' <summary>
    ''' Tree properties are evaluated per user level, while m_DirProperties is evaluated at level 0
    ''' only and may be one instance shared by several groups (see PrepareInit).
    ''' </summary>
    Private m_TreeProperties As CGroupProperties

    'View Properties
    Private m_DirProperties As CViewProperties

    ''' <summary>
    ''' Separator objects, created in Init alongside their separator items; stays Nothing until the
    ''' first separator item appears.
    ''' </summary>
    Private m_Separators As ArrayList
    ''' <summary>
    ''' Items in description order; a separator item opens a run of following items up to the next
    ''' separator (see GetItemsOfSeparator).
    ''' </summary>
    Private m_Items As ArrayList
    ''' <summary>
    ''' Dependency records keyed by item Key, filled by PrepareInit; the first record found for a
    ''' key is kept.
    ''' </summary>
    Private m_ItemDependences As Hashtable
    ''' <summary>
    ''' Either one sorted list used for both directions, when upload and download orders coincide,
    ''' or two lists indexed by eTransDirection; keys are Integer arrays ordered by CArrayComparer.
    ''' </summary>
    Private m_UpDownLoad() As SortedList
    ''' <summary>
    ''' Rebuilt from scratch on every UpdateState call; IsModified and IsInvalid read it.
    ''' </summary>
    Private m_State As eState

#Region " Abstract Factory Methods "
    ''' <summary>
    ''' Called once per item index by Init(group description); the returned item fills itself
    ''' through Create.
    ''' </summary>
    Protected MustOverride Function CreateGroupItem() As CGroupItem
    Protected MustOverride Function CreateSeparator(ByVal astrName As String) As CSeparator
#End Region

#Region " private static readonly "
    ''' <summary>
    ''' Group property names registered as controlling parameters in data-model context; the next
    ''' array is used in communication context, and both can apply together.
    ''' </summary>
    Private Shared ReadOnly m_strProperties() As String = New String() {"PreEdit", "PostEdit"}
    Private Shared ReadOnly m_strComProperties() As String = New String() {"PreRead", "PostRead", "PreWrite", "PostWrite"}

#End Region


#Region " class Lifetime "
    Protected Sub New()
      MyBase.New()
    End Sub ' New

    ''' <summary>
    ''' Environment and EventLog read through m_GlobalData, so a group built without it cannot use
    ''' them.
    ''' </summary>
    Protected Sub New(ByVal aGlobalData As IMirrorGlobalData)
      MyBase.New()
      m_GlobalData = aGlobalData
    End Sub ' New

    ''' <summary>
    ''' First stage of cloning: every field below copies only a reference, so until Init(provider)
    ''' replaces them with clones the copy shares lists, records and view properties with aGroup and
    ''' changes to either would show in both.
    ''' </summary>
    Protected Sub New(ByVal aGroup As CGroup, ByVal aProvider As LANTAVIA.Libraries.Core.ICloneProvider)
        MyBase.New(aGroup)
        ' Global data is resolved through the clone provider rather than shared directly.
        m_GlobalData = LANTAVIA.Libraries.Core.CCloneProxy.SelfCloneOf(aProvider, aGroup.m_GlobalData)

        m_State = aGroup.m_State
        m_UpDownLoad = aGroup.m_UpDownLoad
      'ZENVITEC 3400
      m_Dependences = aGroup.m_Dependences
      m_TreeProperties = aGroup.m_TreeProperties
      m_DirProperties = aGroup.m_DirProperties

      'subitems
      m_Separators = aGroup.m_Separators
      m_Items = aGroup.m_Items

      'depends
      m_ItemDependences = aGroup.m_ItemDependences

        'set blocks in Init(..)
    End Sub '  New

#End Region

#Region " Class-specific Logic "
    ''' <summary>
    ''' Substring test on the group's "State" property, for example "RW" satisfies both "R" and "W";
    ''' the undefined marker "#NDEF#" is treated as empty, so an undefined state fails every test.
    ''' </summary>
    Private Function IsStateSet(ByVal astrState As String) As Boolean
        Dim strState As String = Me.GetPropertyString("State")
        If (strState = "#NDEF#") Then strState = String.Empty

        Return (strState.IndexOf(astrState) <> -1)
    End Function

    ''' <summary>
    ''' Searches the blocks in order and takes the first tag with the name; Exit Try jumps past the
    ''' inner Return Nothing to the final Return paramTag. A matching tag that is not a CParameter
    ''' makes CType throw, which is logged and yields Nothing.
    ''' </summary>
    Private Function GetParameter(ByVal astrName As String) As CParameter
        If (Blocks.Count = 0) Then Return Nothing

        Dim paramTag As CParameter
        Try
            Dim i As Integer
            Dim blockTag As CProcessBlock
            For i = 0 To m_Blocks.Count - 1
                blockTag = m_Blocks(i)

                'suche Name
                Dim tag As CProcessTag = blockTag.GetTag(astrName)
                If Not (tag Is Nothing) Then
                    paramTag = CType(tag, CParameter)
                    Exit Try
                End If

            Next i
            Return Nothing
        Catch exc As Exception
            CTraceLog.TraceErrorExceptionCC(EventLog, exc)
            Return Nothing
        End Try
        Return paramTag
    End Function

    ''' <summary>
    ''' Linear search by separator Name; the first match wins and Nothing is returned when no
    ''' separators exist.
    ''' </summary>
    Private Function GetSeparator(ByVal astrName As String) As CSeparator
        If (m_Separators Is Nothing) OrElse (m_Separators.Count = 0) Then Return Nothing
        Dim i As Integer

        Dim lSep As CSeparator
        For i = 0 To m_Separators.Count - 1
            lSep = CType(m_Separators( i), CSeparator)
            If (lSep.Name = astrName) Then Return lSep
        Next i

        Return Nothing
    End Function

    ''' <summary>
    ''' Only items typed "_PARAMETER" resolve; the tag is searched by the item's Name, not its Key.
    ''' </summary>
    Private Function GetParameter(ByVal aGroupItem As CGroupItem) As CParameter
        If (aGroupItem Is Nothing) OrElse (aGroupItem.Type <> "_PARAMETER") Then Return Nothing
        Return GetParameter(aGroupItem.Name)
    End Function

    ''' <summary>
    ''' Only items typed "_SEPARATOR" resolve, by Name among the separator objects.
    ''' </summary>
    Private Function GetSeparator(ByVal aGroupItem As CGroupItem) As CSeparator
        If (aGroupItem Is Nothing) OrElse (aGroupItem.Type <> "_SEPARATOR") Then Return Nothing
        Return GetSeparator(aGroupItem.Name)
    End Function


    ''' <summary>
    ''' Resolves the group dependency for the property name (the null exemplar when none exists) and
    ''' runs it as a Boolean action. It yields False when the name is empty or the dependency cannot
    ''' run as a Boolean; otherwise it returns the action's result, and abCalled receives what
    ''' ExecuteBool reports.
    ''' </summary>
    Private Function ExecuteBoolAction(ByVal astrPropName As String, _
                                    ByVal aAction As CCallContext.eAction, _
                                    ByVal astrClient As String, _
                                    ByRef abCalled As Boolean) As Boolean
        ' ConfirmLoad and ResponseLoad pass an empty name when the direction is neither upload nor
        ' download, so the call ends here.
        If (astrPropName = String.Empty) Then Return False
        'get expressione
        Dim lDepend As CProcessDepend = GetPropertyDepend(astrPropName)

        Dim lAction As CDependAction
        lAction = New CDependAction(lDepend, astrPropName, aAction, astrClient, Me.Name)
        If Not lAction.IsExecutable(TypeCode.Boolean) Then
            Return False
        End If
        Return lAction.ExecuteBool(abCalled)
    End Function
#End Region

#Region " GroupItem specific "

    ''' <summary>
    ''' Reads one property of an item's dependency record. It returns an empty string when no record
    ''' table exists or the key has none, and the null exemplar's value when the stored record is
    ''' Nothing.
    ''' </summary>
    Protected Function GetPropertyString(ByVal astrKey As String, ByVal astrPropName As String) As String
        If (m_ItemDependences Is Nothing) OrElse _
             (Not m_ItemDependences.ContainsKey(astrKey)) Then Return String.Empty

        Dim lDepends As CZenvitecDependRecord = CType(m_ItemDependences.Item(astrKey), CZenvitecDependRecord)
        Dim lDepend As CProcessDepend = CNullDepend.Exemplar
        If Not (lDepends Is Nothing) Then
            lDepend = lDepends.GetDepend(astrPropName)
            lDepend = lDepend.Resolve(Nothing)
        End If

        Return lDepend.Value.ToString()
    End Function

    ''' <summary>
    ''' Returns a copy, so callers may change the array without affecting m_Items; m_Items must
    ''' already exist, which Init(group description) ensures.
    ''' </summary>
    Protected ReadOnly Property Items() As CGroupItem()
        Get
            Dim lItems() As CGroupItem = New CGroupItem(m_Items.Count  - 1) {}

            m_Items.CopyTo(lItems, 0)

            Return lItems
        End Get
    End Property

    ''' <summary>
    ''' Returns the items after the keyed separator up to the next separator or the end. Example:
    ''' for [S1, P1, P2, S2, P3], S1 gives {P1, P2}, S2 gives {P3}, and the key of P1 gives an empty
    ''' array. The key must name an existing item.
    ''' </summary>
    Protected Function GetItemsOfSeparator(ByVal astrKey As String) As CGroupItem()
        Dim lFirstIndex As Integer = FindGroupItem(astrKey)
        Dim lSeparator As CGroupItem = CType(m_Items(lFirstIndex), CGroupItem)

        If (lSeparator.Type <> "_SEPARATOR") Then Return New CGroupItem() {}

        'start counting rest of items
        Dim n As Integer = 0

        Dim i As Integer
        ' The first pass only counts the run so the result array can be sized exactly; the second
        ' pass copies it.
        For i = lFirstIndex + 1 To m_Items.Count - 1
            If (CType(m_Items(i), CGroupItem).Type = "_SEPARATOR") Then
                Exit For
            End If
            n = n + 1
        Next

        'set items
        Dim lItems() As CGroupItem = New CGroupItem(n - 1) {}
        For i = 0 To n - 1
            lFirstIndex = lFirstIndex + 1
            lItems(i) = CType(m_Items(lFirstIndex), CGroupItem)
        Next

        Return lItems
    End Function

    ''' <summary>
    ''' Unlike Items this is the live list, so changes by callers alter the group itself.
    ''' </summary>
    Protected ReadOnly Property ItemList() As ArrayList
        Get
            Return m_Items
        End Get
    End Property

    ''' <summary>
    ''' Collects the tags belonging to this group's aspect (its Id) from every non-null block, in
    ''' block order.
    ''' </summary>
    Protected ReadOnly Property ParametersList() As ArrayList
        Get
            Dim lList As New ArrayList
            Dim i As Integer
            Dim lBlock As CProcessBlock
            For i = 0 To Blocks.Count - 1
                lBlock = Blocks(i)
                If Not (lBlock Is Nothing) Then
                    Dim lParamList As CProcessTagList
                    lParamList = lBlock.GetAspectTags(Id)
                    Dim j As Integer
                    For j = 0 To lParamList.Count - 1
                        lList.Add(lParamList.Item(j))
                    Next j
                End If
            Next i
            Return lList
        End Get
    End Property

    ''' <summary>
    ''' Items are unique by name and type, so the first match via IsEqual is the only one.
    ''' </summary>
    Protected Function GetFirstItem(ByVal astrName As String, ByVal astrType As String) As CGroupItem
        'in Group EEPAnalysis handled
        'new state: every item of a group has a unique name/type identifier
        Dim i As Integer
        For i = 0 To m_Items.Count - 1
            Dim lItem As CGroupItem = CType(m_Items(i), CGroupItem)
            If lItem.IsEqual(astrType, astrName) Then Return lItem
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Same search as GetFirstItem with the type fixed to "_PARAMETER"; exceptions are logged and
    ''' yield Nothing.
    ''' </summary>
    Protected Function GetItemOfParameter(ByVal astrName As String) As CGroupItem
        Try
            Dim i As Integer
            For i = 0 To m_Items.Count - 1

                Dim lItem As CGroupItem = CType(m_Items(i), CGroupItem)
                If (lItem.Name = astrName) AndAlso _
                 (lItem.Type = "_PARAMETER") Then Return CType(lItem, CGroupItem)

            Next i
            Return Nothing
        Catch exc As Exception
            CTraceLog.TraceErrorExceptionCC(EventLog, exc)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Non-parameter items always count as writable. A parameter needs the item-level right for the
    ''' user level, and, when a tag exists, the tag must also be writable; without a tag the item
    ''' right alone decides.
    ''' </summary>
    Protected Function IsWriteable(ByVal aItem As CGroupItem, ByVal anUserLevel As Integer) As Boolean
        If (aItem Is Nothing) Then Return False
        If (aItem.Type = "_PARAMETER") Then
            'Parameter specific
            Dim lbOk As Boolean = aItem.IsWriteable(anUserLevel)

            'Tag specific
            Dim lParameter As CParameter = GetParameter(aItem)
            If (lParameter Is Nothing) Then Return lbOk
            If Not (lbOk AndAlso lParameter.IsWriteable) Then Return False
            Return True
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Mirrors IsWriteable: non-parameters are readable, and parameters need the item right plus
    ''' tag readability when a tag exists.
    ''' </summary>
    Protected Function IsReadable(ByVal aItem As CGroupItem, ByVal anUserLevel As Integer) As Boolean
        If (aItem Is Nothing) Then Return False

        If (aItem.Type = "_PARAMETER") Then
            'Parameter specific properties
            Dim lbOk As Boolean = aItem.IsReadable(anUserLevel)

            'Tag specific properties
            Dim lParameter As CParameter = GetParameter(aItem)
            If (lParameter Is Nothing) Then Return lbOk
            If Not (lbOk AndAlso lParameter.IsReadable) Then Return False
            Return True
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' True only for a visible parameter with a tag whose value is invalidly modified. With
    ''' abIgnoreReadOnly, parameters that are readable but not writable for the user level are
    ''' skipped, so read-only values never block.
    ''' </summary>
    Protected Function IsInvalidModified(ByVal aItem As CGroupItem, ByVal anUserLevel As Integer, _
                                         ByVal abIgnoreReadOnly As Boolean) As Boolean
        If (aItem Is Nothing) Then Return False

        If (aItem.Type = "_PARAMETER") Then
            'get parameter instance
            Dim lParameter As CParameter = GetParameter(aItem)
            If (lParameter Is Nothing) OrElse Not (aItem.IsVisible(anUserLevel)) Then Return False

            If (abIgnoreReadOnly AndAlso IsReadable(aItem, anUserLevel) AndAlso Not IsWriteable(aItem, anUserLevel)) Then Return False
            Return lParameter.IsInvalidModified
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True as soon as any item of this group (children excluded) reports an invalid modification.
    ''' </summary>
    Protected Function IsInvalidModified(ByVal anUserLevel As Integer, ByVal abIgnoreReadOnly As Boolean) As Boolean
        Dim lItem As CGroupItem
        For Each lItem In ItemList
            If IsInvalidModified(lItem, anUserLevel, abIgnoreReadOnly) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' True for a parameter whose tag is modified and still valid; items without a tag and
    ''' non-parameters give False.
    ''' </summary>
    Protected Function IsValidModified(ByVal aItem As CGroupItem, ByVal anUserLevel As Integer) As Boolean
        If (aItem Is Nothing) Then Return False

        If (aItem.Type = "_PARAMETER") Then
            'get parameter instance
            Dim lParameter As CParameter = GetParameter(aItem)
            If (lParameter Is Nothing) Then Return False
            'Tag specific
            Return lParameter.IsModified And Not lParameter.IsInvalidModified
        Else
            Return False
        End If
    End Function

    Protected Function IsValidModified(ByVal anUserLevel As Integer) As Boolean
        Dim lItem As CGroupItem
        For Each lItem In ItemList
            If IsValidModified(lItem, anUserLevel) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Checks this group's own items first, then searches child groups depth-first when
    ''' aCheckChilds is set, stopping at the first hit.
    ''' </summary>
    Protected Function IsValidModified(ByVal aCheckChilds As Boolean, ByVal anUserLevel As Integer) As Boolean
        If (IsValidModified(anUserLevel)) Then Return True
        If Not aCheckChilds Then Return False

        Dim lGroup As CGroup
        Dim i As Integer
        For i = 0 To ChildCount - 1
            lGroup = CType(GetChild(i), CGroup)
            If lGroup.IsValidModified(aCheckChilds, anUserLevel) Then Return True
        Next

        Return False
    End Function


    ''' <summary>
    ''' Reads each tag's upload and download index arrays from the description and files the tag
    ''' under them; when two tags share an index array the first one kept wins. Example: A up
    ''' {1,0,0} down {1,0,0} and B up {2,0,0} down {2,0,0} keep one shared list; if B's download
    ''' were {0,5,0}, two lists are kept. The function always returns True.
    ''' </summary>
    Protected Function InitLoadOrder(ByVal aGroupDesc As CZenvitecGroupDesc) As Boolean
        Dim abRet As Boolean = True
        Dim lCompare As New CArrayComparer
        Dim lUpDownLoad() As SortedList = New SortedList() {New SortedList(lCompare), New SortedList(lCompare)}

        Dim lTagList As CProcessTagList
        Dim block As CProcessBlock
        Dim i As Integer

        For i = 0 To m_Blocks.Count - 1
            block = m_Blocks(i)
            lTagList = block.GetAspectTags(Id)

            Dim j As Integer
            For j = 0 To lTagList.Count - 1
                Dim lParam As CProcessTag = lTagList(j)
                Dim strName As String = lParam.Name

                Dim lUpIndices() As Integer = aGroupDesc.UploadOrder(strName)
                Dim lDownIndices() As Integer = aGroupDesc.DownloadOrder(strName)

                Dim lbUpAdded As Integer = 0 'int upload exists
                If Not (lUpIndices Is Nothing) AndAlso Not lUpDownLoad(0).ContainsKey(lUpIndices) Then
                    lUpDownLoad(0).Add(lUpIndices, lParam)
                    lbUpAdded += 1
                End If
                If Not (lDownIndices Is Nothing) AndAlso Not lUpDownLoad(1).ContainsKey(lDownIndices) Then
                    lUpDownLoad(1).Add(lDownIndices, lParam)
                    lbUpAdded += 1
                End If

                'Just for Performace reasons...
                abRet = abRet AndAlso (lbUpAdded = 2 AndAlso CArrayComparer.IsEqual(lUpIndices, lDownIndices))
            Next j
        Next i

        'Only for Perfomance reasons...
        If (abRet) Then
            ' ReDim creates a fresh one-element array, which BuildLoadList recognises by Length =
            ' 1 and uses for both directions.
            ReDim m_UpDownLoad(0)
            m_UpDownLoad(0) = lUpDownLoad(0)
        Else
            m_UpDownLoad = lUpDownLoad
        End If

        Return True
    End Function

    ''' <summary>
    ''' Upload requires the group to be readable and download writable, checked with the
    ''' environment's current user level rather than anUserLevel. When confirmation is requested,
    ''' the result of the PreRead/PreWrite action decides; otherwise passing the rights check
    ''' returns True.
    ''' </summary>
    Protected Function ConfirmLoad(ByVal anDirection As eTransDirection, ByVal anUserLevel As Integer, _
                                 ByVal abConfirmPreFunc As Boolean) As Boolean
        Dim strFuncName As String = String.Empty

        If (anDirection = eTransDirection.otUpload) Then
            'check readability
            If Not (IsReadable(Environment.UserLevel)) Then Return False
            strFuncName = "PreRead"
        ElseIf (anDirection = eTransDirection.otDownload) Then
            'check writeability
            If Not (IsWriteable(Environment.UserLevel)) Then Return False
            strFuncName = "PreWrite"
        End If

        'check function
        If Not abConfirmPreFunc Then Return True

        'solve PreReadWrite-depends, check VB-Script
        Dim lbCalled As Boolean = False

        Return ExecuteBoolAction(strFuncName, CCallContext.eAction.aaUnkown, CPrivateFunction.GLOBALCLIENT, lbCalled)
    End Function


    ''' <summary>
    ''' Copies the sorted values in key order into a tag list, dropping tags whose TransId is not
    ''' valid. Nothing or an empty list gives an empty result, which the public builders also return
    ''' on failure.
    ''' </summary>
    Protected Function BuildParamList(ByVal aSortedParamList As SortedList) As CProcessTagList
        Dim list As CProcessTagList = New CProcessTagList
        If (aSortedParamList Is Nothing) OrElse (aSortedParamList.Count = 0) Then Return list

        list.Alloc(aSortedParamList.Count, False)

        Dim i As Integer
        Dim lParam As CProcessTag
        Dim lTransId As IProcessTransId
        For i = 0 To aSortedParamList.Count - 1
            lParam = CType(aSortedParamList.GetByIndex(i), CProcessTag)

            lTransId = lParam.TransId
            If (lTransId.IsValid) Then
                list.Add(lParam)
            End If
        Next i
        Return list
    End Function

    ''' <summary>
    ''' A group rejected by ConfirmLoad returns True, so it is skipped without stopping its
    ''' siblings. PreRead/PreWrite only run while anDepth &lt;= anConfirmDepth; the public overload
    ''' passes 0 and 0, so only the starting group is confirmed. False means the whole build fails:
    ''' no target list, no order list, or a key already used.
    ''' </summary>
    Protected Function BuildLoadList(ByVal anDirection As eTransDirection, ByVal anUserLevel As Integer, _
                                     ByVal abAddChilds As Boolean, _
                                     ByVal abConfirmPreFunc As Boolean, _
                                     ByVal anConfirmDepth As Integer, ByVal anDepth As Integer, _
                                     ByVal aSortedParamList As SortedList) As Boolean

        If Not (ConfirmLoad(anDirection, anUserLevel, (anDepth <= anConfirmDepth) AndAlso abConfirmPreFunc)) Then Return True
        If (aSortedParamList Is Nothing) Then Return False

        Dim i As Integer
        Dim lParam As CParameter
        Dim lbAdd As Boolean
        Dim lItem As CGroupItem
        If Not (m_UpDownLoad Is Nothing) Then
            Dim lSortedList As SortedList = Nothing
            ' A single list means upload and download orders were identical in InitLoadOrder, so
            ' it serves both directions.
            If (m_UpDownLoad.Length = 1) Then
                lSortedList = m_UpDownLoad(0)
            Else
                ' The enum value indexes the list directly: 0 for upload, 1 for download.
                lSortedList = m_UpDownLoad(anDirection)
            End If

            If (lSortedList Is Nothing) Then Return False
            For i = 0 To lSortedList.Count - 1

                'test if already added
                If (aSortedParamList.ContainsKey(lSortedList.GetKey(i))) Then Return False

                lParam = CType(lSortedList.GetByIndex(i), CParameter)

                ' Parameters already collected, whether from another group or as a communication
                ' reference, are not added twice.
                If Not (aSortedParamList.ContainsValue(lParam)) Then
                    lItem = GetFirstItem(lParam.Name, "_PARAMETER")

                    'determine if transferable
                    lbAdd = False
                    ' Downloads exclude invalidly modified, action and executable tags and need
                    ' write rights; uploads need only read rights. A parameter without a matching
                    ' item fails both rights checks.
                    If (anDirection = eTransDirection.otDownload) Then
                        'transferable writeable
                        lbAdd = Not lParam.IsInvalidModified AndAlso _
                                  Not lParam.IsAction AndAlso _
                                  Not lParam.IsExecutable AndAlso _
                                  IsWriteable(lItem, anUserLevel)

                    ElseIf (anDirection = eTransDirection.otUpload) Then
                        lbAdd = IsReadable(lItem, anUserLevel)
                    End If

                    If (lbAdd) Then
                        ' The key array is kept so referenced parameters can be filed directly
                        ' behind this one.
                        Dim lKeys As Int32() = CType(lSortedList.GetKey(i), Int32())
                        aSortedParamList.Add(lKeys, lParam)
                        'now add com-depends of parameter 
                        Dim lParamList As CProcessTagList = lParam.ComRefParamList
                        Dim j As Integer
                        For j = 0 To lParamList.Count - 1
                            ' lParam is reused here; the outer loop reloads it from the order list
                            ' on its next pass.
                            lParam = CType(lParamList(j), CParameter)

                            'ensure that parameter is in list
                            If Not aSortedParamList.ContainsValue(lParam) Then

                                'add with uniquely to unique 
                                Dim lUniqueKey(2) As Integer
                                lUniqueKey(0) = lKeys(0)
                                lUniqueKey(1) = lKeys(1)
                                lUniqueKey(2) = lKeys(2) + 1
                                lKeys = lUniqueKey

                                aSortedParamList.Add(lKeys, lParam)
                            End If
                        Next j
                    End If
                End If
            Next i
        End If

        'add Childs recursivly
        If Not (abAddChilds) Then Return True
        ' Children get anDepth + 1, so with the default depth limits they are never confirmed
        ' through PreRead/PreWrite.
        Dim lGroup As CGroup
        Dim k As Integer
        For k = 0 To ChildCount - 1
            lGroup = CType(GetChild(k), CGroup)
            If Not lGroup.BuildLoadList(anDirection, anUserLevel, abAddChilds, abConfirmPreFunc, _
                                        anConfirmDepth, anDepth + 1, aSortedParamList) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Collects status parameters from the first order list of this group and then of every child.
    ''' At most one version-check parameter may occur across the tree, tracked through
    ''' abContainsVParam, and a second one makes the build fail. A key already in the list also
    ''' fails.
    ''' </summary>
    Protected Function BuildValidateList(ByVal aSortedParamList As SortedList, ByRef abContainsVParam As Boolean) As Boolean
        If (aSortedParamList Is Nothing) Then Return False

        Dim i As Integer
        Dim lParam As CParameter
        If Not (m_UpDownLoad Is Nothing) Then
            Dim lSortedList As SortedList = Nothing
            ' Index 0 is the upload list or the shared list, so the upload order is used whenever
            ' two lists exist.
            lSortedList = m_UpDownLoad(0)
            If (lSortedList Is Nothing) Then Return False
            For i = 0 To lSortedList.Count - 1

                'test if already added
                If (aSortedParamList.ContainsKey(lSortedList.GetKey(i))) Then Return False

                lParam = CType(lSortedList.GetByIndex(i), CParameter)

                If Not (aSortedParamList.ContainsValue(lParam)) AndAlso _
                   (lParam.IsStatus) Then
                    If (lParam.IsCheckVersion) Then
                        If (abContainsVParam) Then Return False
                        abContainsVParam = True
                    End If
                    aSortedParamList.Add(lSortedList.GetKey(i), lParam)
                End If
            Next i
        End If

        'add Childs recursivly
        Dim lGroup As CGroup
        Dim k As Integer
        For k = 0 To ChildCount - 1
            lGroup = CType(GetChild(k), CGroup)
            If Not lGroup.BuildValidateList(aSortedParamList, abContainsVParam) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Available only when the group was built with global data.
    ''' </summary>
    Protected ReadOnly Property Environment() As CAppEnvironment
        Get
            Return m_GlobalData.Environment
        End Get
    End Property

    ''' <summary>
    ''' An unknown parameter returns "#NDEF#", the same undefined marker that IsStateSet treats as
    ''' empty.
    ''' </summary>
    Protected Function GetPersistentValue(ByVal astrParam As String) As String
        Dim lParameter As CParameter = GetParameter(astrParam)
        If (lParameter Is Nothing) Then Return "#NDEF#"

        'DOKU: PersistentVale...writes actual parameter value into History list
        Return lParameter.GetPersistentValue(m_GlobalData.ParamHistory)
    End Function

    ''' <summary>
    ''' True when the resolved dependency of the property (by default "View") is a function
    ''' dependency flagged as control; any other kind of dependency gives False.
    ''' </summary>
    Protected ReadOnly Property IsControl(Optional ByVal aName As String = "View") As Boolean
        Get
            Dim lDepend As CProcessDepend = GetPropertyDepend(aName)
            lDepend = lDepend.Resolve(Nothing)
            Dim lFuncDepend As CFunctionDepend = CFunctionDepend.TryCast(lDepend)
            If (lFuncDepend Is Nothing) Then Return False
            Return lFuncDepend.IsControl
        End Get
    End Property

    ''' <summary>
    ''' Returns the function dependency only when the property's dependency can run as an
    ''' Object-typed external-control action; otherwise Nothing.
    ''' </summary>
    Protected Function GetExternalControlDepend(Optional ByVal aName As String = "View") As CFunctionDepend
        Dim lAction As CDependAction
        Dim lDepend As CProcessDepend = GetPropertyDepend(aName)
        lAction = New CDependAction(lDepend, aName, CCallContext.eAction.aaGetExtControl, String.Empty, Me.Name)
        If Not lAction.IsExecutable(TypeCode.Object) Then Return Nothing
        Return lAction.FunctionDepend
    End Function


#End Region '' Class-specific Logic



#Region " ICloneSource General "
    ''' <summary>
    ''' Second stage of cloning: replaces every reference the copy constructor shared with the
    ''' source by a clone made through the same provider. Order lists are rebuilt with new
    ''' comparers, keeping the key arrays and cloning each parameter. Tree and view properties are
    ''' cloned unconditionally, so the source must have them set.
    ''' </summary>
    Protected Overrides Function Init(ByVal aProvider As LANTAVIA.Libraries.Core.ICloneProvider) As Boolean
        If Not (MyBase.Init(aProvider)) Then Return False

        'LoadUpDown is one-dimensional (sorted lists)
        If Not (m_UpDownLoad Is Nothing) Then
            Dim lCompare As New CArrayComparer

            Dim lSourceGroups() As SortedList = m_UpDownLoad
            ' ReDim without Preserve gives a new array of the same length, while lSourceGroups
            ' still holds the old lists to read from.
            ReDim m_UpDownLoad(m_UpDownLoad.Length - 1)

            Dim i As Integer
            For i = 0 To lSourceGroups.Length - 1
                Dim lDestList As SortedList = New SortedList(lCompare)

                Dim lSourceList As SortedList = lSourceGroups(i)
                Dim j As Integer
                For j = 0 To lSourceList.Count - 1
                    Dim lKey As Object = lSourceList.GetKey(j)
                    Dim lSourceValue As CParameter = CType(lSourceList.GetByIndex(j), CParameter)
                    lDestList.Add(lKey, lSourceValue.Clone(aProvider))
                Next j
                m_UpDownLoad(i) = lDestList
            Next i

        End If

        If Not (m_Dependences Is Nothing) Then
            m_Dependences = CType(m_Dependences.Clone(aProvider), CZenvitecDependRecord)
        End If

        m_TreeProperties = CType(m_TreeProperties.Clone(aProvider), CGroupProperties)
        'view properties
        m_DirProperties = m_DirProperties.Clone(aProvider)

        'subitems
        If Not (m_Separators Is Nothing) Then _
            m_Separators = CSeparator.Clone(m_Separators, aProvider)
        If Not (m_Items Is Nothing) Then _
            m_Items = CGroupItem.Clone(m_Items, aProvider)
        If Not (m_ItemDependences Is Nothing) Then _
            m_ItemDependences = CZenvitecDependRecord.Clone(m_ItemDependences, aProvider)

        Return True
    End Function

#End Region


#Region " class CTagGroup "
    ''' <summary>
    ''' A description carrying a clone provider belongs to a copy, which the copy constructor and
    ''' Init(provider) complete, so setup stops after the base call. Otherwise tree properties and
    ''' items are created. An item whose Key already exists is logged and dropped, and each
    ''' separator item gets a separator object. Load orders are built only when blocks exist.
    ''' </summary>
    Protected Overrides Function Init(ByVal aGroupDesc As CProcessGroupDesc) As Boolean
      If (Not MyBase.Init(aGroupDesc)) Then Return False
      Dim aProvider As LANTAVIA.Libraries.Core.ICloneProvider = aGroupDesc.CloneProvider
      If Not aProvider Is Nothing Then Return True ' -> Clone() finished

      Dim Desc As CZenvitecGroupDesc
      Desc = CType(aGroupDesc, CZenvitecGroupDesc)

      'create all items, but register them only if not already registered
      m_TreeProperties = New CGroupProperties
      m_TreeProperties.Create(Desc)
      m_Items = New ArrayList
      Dim i As Integer
      For i = 0 To Desc.ItemCount - 1

        'create pointer for each item
        Dim GroupItem As CGroupItem = CreateGroupItem()
        GroupItem.Create(i, Desc)

        'avoid double registration
        Dim key As String = GroupItem.Key
        ' GetItem searches only the items added so far, which is what detects duplicate keys
        ' within the description.
        If (GetItem(key) Is Nothing) Then
          'register item
          If (GroupItem.Type = "_SEPARATOR") Then
            If (m_Separators Is Nothing) Then
              m_Separators = New ArrayList
            End If
            Dim lSep As CSeparator = CreateSeparator(GroupItem.Name)
            m_Separators.Add(lSep)
          End If

          m_Items.Add(GroupItem)
        Else
          CTraceLog.TraceWarningCC(EventLog, "Group {0}: Item {1} is already defined", Id, key)
        End If
      Next i

      'order 
      If (m_Blocks.Count = 0) Then
        Return True
      Else
        Return InitLoadOrder(Desc)
      End If
    End Function

    ''' <summary>
    ''' Requires global data, like Environment.
    ''' </summary>
    Protected Overrides ReadOnly Property EventLog() As LANTAVIA.Libraries.EventLog.IEventLog
        Get
            Return m_GlobalData.Environment.EventLog
        End Get
    End Property
#End Region

#Region " Traversable: Initialization of instance "

    ''' <summary>
    ''' Must run after Init(group description), because it walks m_Items. The group record comes
    ''' from the row whose ID equals the group Id; with no row, m_Dependences stays Nothing and
    ''' property lookups resolve to the null dependency. Records are found by item Name but stored
    ''' under item Key. Any exception is logged and gives False.
    ''' </summary>
    Public Function PrepareInit(ByVal aGroupDependTable As CZenvitecDependTable, _
                                ByVal aGrpBlockDependTable As CZenvitecDependTable, _
                                ByVal aGrpSeparatDependTable As CZenvitecDependTable, _
                                ByVal aSeparatDependTable As CZenvitecDependTable, _
                                ByVal aViewProperties As Hashtable) As Boolean
        If (aGroupDependTable Is Nothing) Then Return False
        Dim lbResult As Boolean = False

        Try

            Dim Index As Integer
            Dim select1 As CSelectCondition

            select1 = New CSelectEqual("ID", Id)
            Index = aGroupDependTable.Find(select1, 0)
            If Index <> -1 Then
                m_Dependences = New CZenvitecDependRecord(aGroupDependTable, Index)
            End If

            'dependences of items (key, _SEPARATORTABLE, specific, lokale Referenz)
            m_ItemDependences = New Hashtable

            'load common table (_COMMONBLOCK + global)
            select1 = New CSelectEqual("Parent ID", Id)
            ' The block table is narrowed once to rows whose Parent ID is this group, and
            ' parameter items are then searched only within it.
            Dim lBlockDepend As CZenvitecDependTable = aGrpBlockDependTable.Select(select1, String.Empty)
            '    !!! NEW SCHEME: aGrpBlockDependTable, as CommonTable is read into here from file (not from DB)

            Dim i As Integer
            For i = 0 To m_Items.Count - 1
                Dim MyItem As CGroupItem = CType(m_Items.Item(i), CGroupItem)

                'build primary key into _ITEMTABLE
                Dim key As String = MyItem.Key

                'important become entries in the rights places
                Dim lsKey As String = MyItem.Name
                select1 = New CSelectEqual("Item ID", lsKey)

                'get DependTable
                Dim wkDependTable As CZenvitecDependTable = Nothing
                If MyItem.Type = "_SEPARATOR" Then
                    'depends are read into MainDependTable
                    Index = aGrpSeparatDependTable.Find(select1, Nothing)
                    wkDependTable = aGrpSeparatDependTable

                    'read separator-depends into separator
                    'depends are in CommonTable
                    select1 = New CSelectEqual("ID", lsKey)
                    Dim separator As CSeparator = GetSeparator(MyItem)
                    Dim sepindex As Integer = aSeparatDependTable.Find(select1, Nothing)
                    separator.Dependences = New CZenvitecDependRecord(aSeparatDependTable, sepindex)

                Else

                    '_PARAMETERTABLE
                    'depends already read into here (groupBlockTable)
                    Index = lBlockDepend.Find(select1, Nothing)
                    ' Parameter items are looked up in the filtered block rows.
                    wkDependTable = lBlockDepend
                End If


                ' only when no depends found, the pointer is set to -1
                If (Index <> -1) Then
                    'No double, we are the owner!
                    If Not m_ItemDependences.ContainsKey(key) Then
                        ' A record is only built when a row was found, and only the first record
                        ' per key is kept.
                        m_ItemDependences.Add(key, _
                            New CZenvitecDependRecord(wkDependTable, Index))
                    End If
                End If
            Next i

            ' View properties are shared by all groups whose "Item ID" property has the same
            ' value. The first group creates and registers the instance and later ones reuse it,
            ' so changing one changes them all.
            Dim lsItemId As String = GetPropertyString("Item ID")
            m_DirProperties = CType(aViewProperties.Item(lsItemId), CViewProperties)
            If (m_DirProperties Is Nothing) Then
                m_DirProperties = New CViewProperties
                m_DirProperties.Create()
                aViewProperties.Add(lsItemId, m_DirProperties)
            End If
            lbResult = True

        Catch exc As Exception
            CTraceLog.TraceErrorExceptionCC(EventLog, exc)
            lbResult = False
        End Try
        Return lbResult

    End Function

#End Region


#Region " Traversable: IGroupFunctions and IGroupPropertyAccessor "

    ''' <summary>
    ''' Returns the index of the first item with the key, or -1 when there is none.
    ''' </summary>
    Public Function FindGroupItem(ByVal astrKey As String) As Integer
        Dim i As Integer
        For i = 0 To m_Items.Count - 1
            Dim item As CGroupItem = CType(m_Items.Item(i), CGroupItem)
            If (item.Key = astrKey) Then Return i
        Next i
        Return -1
    End Function

    ''' <summary>
    ''' Nothing for an unknown key; exceptions are logged and also give Nothing.
    ''' </summary>
    Public Function GetItem(ByVal astrKey As String) As CGroupItem
        Try
            Dim i As Integer = FindGroupItem(astrKey)
            If (i = -1) Then Return Nothing
            Return CType(m_Items.Item(i), CGroupItem)
        Catch exc As Exception
            CTraceLog.TraceErrorExceptionCC(EventLog, exc)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returning the null exemplar instead of Nothing lets callers resolve and read values without
    ''' checking for a missing record.
    ''' </summary>
    Private Function GetPropertyDepend(ByVal astrPropName As String) As CProcessDepend
        If m_Dependences Is Nothing Then Return CNullDepend.Exemplar
        Return m_Dependences.GetDepend(astrPropName)
    End Function

    ''' <summary>
    ''' The dependency is resolved before its value is read, so expression results are returned
    ''' rather than the raw dependency.
    ''' </summary>
    Public Function GetPropertyValue(ByVal astrPropName As String) As CProcessValue
        Dim lDepend As CProcessDepend = GetPropertyDepend(astrPropName)
        lDepend = lDepend.Resolve(Nothing)
        Return lDepend.Value
    End Function

    Public Function GetPropertyString(ByVal astrPropName As String) As String
        Dim lValue As CProcessValue = GetPropertyValue(astrPropName)
        Return lValue.ToString()
    End Function

    ''' <summary>
    ''' Both must allow it: view properties at level 0, which ignores the user level, and tree
    ''' properties at the given user level.
    ''' </summary>
    Public Function IsVisible(ByVal anUserLevel As Integer) As Boolean
        If Not m_DirProperties.IsVisible(0) Then Return False
        If Not m_TreeProperties.IsVisible(anUserLevel) Then Return False
        Return True
    End Function


    ''' <summary>
    ''' Locked when either the view or the tree properties lock the group.
    ''' </summary>
    Public Function IsLocked(ByVal anUserLevel As Integer) As Boolean
        If Not m_DirProperties.IsLocked(0) AndAlso _
               Not m_TreeProperties.IsLocked(anUserLevel) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' All three must hold: view properties allow writing, the "State" property contains "W", and
    ''' the tree properties allow writing for the user level.
    ''' </summary>
    Public Function IsWriteable(ByVal anUserLevel As Integer) As Boolean
        If Not (m_DirProperties.IsWriteable(0)) Then Return False
        If Not (IsStateSet("W")) Then Return False
        If Not (m_TreeProperties.IsWriteable(anUserLevel)) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' True only when this group is writable and at least one of its parameter items is writable.
    ''' With abChilds a writable child subtree also counts, but each child must pass its own group
    ''' check as well.
    ''' </summary>
    Public Function IsWriteable(ByVal anUserLevel As Integer, ByVal abChilds As Boolean) As Boolean
        If Not (IsWriteable(anUserLevel)) Then Return False

        'check own group items
        Dim i As Integer
        For i = 0 To m_Items.Count - 1
            Dim lItem As CGroupItem = CType(m_Items(i), CGroupItem)
            If (lItem.Type = "_PARAMETER") AndAlso IsWriteable(lItem, anUserLevel) Then Return True
        Next

        'recurse not own childs
        If Not (abChilds) Then Return False
        Dim lGroup As CGroup
        Dim j As Integer
        For j = 0 To ChildCount - 1
            lGroup = CType(GetChild(j), CGroup)
            If (lGroup.IsWriteable(anUserLevel, abChilds)) Then Return True
        Next

        Return False
    End Function

    ''' <summary>
    ''' Same three conditions as IsWriteable, with "R" required in the "State" property.
    ''' </summary>
    Public Function IsReadable(ByVal anUserLevel As Integer) As Boolean
        If Not (m_DirProperties.IsReadable(0)) Then Return False
        If Not (IsStateSet("R")) Then Return False
        If Not (m_TreeProperties.IsReadable(anUserLevel)) Then Return False

        Return True
    End Function


    ''' <summary>
    ''' Same structure as the writable variant: the group must be readable and then needs one
    ''' readable parameter of its own or, with abChilds, in a child subtree.
    ''' </summary>
    Public Function IsReadable(ByVal anUserLevel As Integer, ByVal abChilds As Boolean) As Boolean
        If Not (IsReadable(anUserLevel)) Then Return False

        'check own group items
        Dim i As Integer
        For i = 0 To m_Items.Count - 1
            Dim lItem As CGroupItem = CType(m_Items(i), CGroupItem)
            If (lItem.Type = "_PARAMETER") AndAlso IsReadable(lItem, anUserLevel) Then Return True
        Next

        'recurse not own childs
        If Not (abChilds) Then Return False
        Dim lGroup As CGroup
        Dim j As Integer
        For j = 0 To ChildCount - 1
            lGroup = CType(GetChild(j), CGroup)
            If (lGroup.IsReadable(anUserLevel, abChilds)) Then Return True
        Next

        Return False
    End Function

    Public Function IsExpanded(ByVal anUserLevel As Integer) As Boolean
        Return m_TreeProperties.IsExpanded(anUserLevel)
    End Function

    Public Function IsPrintable(ByVal anUserLevel As Integer) As Boolean
        Return m_TreeProperties.IsPrintable(anUserLevel)
    End Function

    ''' <summary>
    ''' Command errors alone do not make the group invalid; only the invalid, communication and
    ''' device bits count.
    ''' </summary>
    Public ReadOnly Property IsInvalid() As Boolean
        Get
            Return ((m_State And eState.gsInvalid) = eState.gsInvalid) Or ((m_State And eState.gsCommInvalid) = eState.gsCommInvalid) Or _
                   ((m_State And eState.gsDeviceInvalid) = eState.gsDeviceInvalid)
        End Get
    End Property

    ''' <summary>
    ''' Checks this group's parameters first and then, when requested, each child subtree, stopping
    ''' at the first hit.
    ''' </summary>
    Public Function IsInvalidModified(ByVal aCheckChilds As Boolean, ByVal anUserLevel As Integer, _
                                        ByVal abIgnoreReadOnly As Boolean) As Boolean
        'check parameters of this group
        If IsInvalidModified(anUserLevel, abIgnoreReadOnly) Then Return True
        If Not (aCheckChilds) Then Return False

        'recurse childs
        Dim lGroup As CGroup
        Dim i As Integer
        For i = 0 To ChildCount - 1
            lGroup = CType(GetChild(i), CGroup)
            If lGroup.IsInvalidModified(aCheckChilds, anUserLevel, abIgnoreReadOnly) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Reflects the last UpdateState run, including modified parameters in child groups.
    ''' </summary>
    Public ReadOnly Property IsModified() As Boolean
        Get
            Return ((m_State And eState.gsModified) = eState.gsModified)
        End Get
    End Property

    ''' <summary>
    ''' Returns the PreEdit action's result, or False when no executable PreEdit dependency exists;
    ''' lbResult only receives whether the action was called and is discarded.
    ''' </summary>
    Public Function DoPreEdit(ByVal astrClient As String) As Boolean
        'called GUIs are implemented to return Boolean
        Dim lbResult As Boolean
        'Function PreEdit() As Boolean
        Return ExecuteBoolAction("PreEdit", CCallContext.eAction.aaGUISetParam, astrClient, lbResult)
    End Function

    Public Function DoPostEdit(ByVal astrClient As String) As Boolean
        'called GUIs are implemented to return Boolean
        Dim lbResult As Boolean
        'Function PostEdit() As Boolean
        Return ExecuteBoolAction("PostEdit", CCallContext.eAction.aaGUISetParam, astrClient, lbResult)
    End Function

    ''' <summary>
    ''' Sums what every block adds for this group's Id, then adds the group's own "View" dependency
    ''' through the same list.
    ''' </summary>
    Public Function BuildControlingParams(ByVal aParamList As CControlingParamList, _
                                          ByVal anContext As CParameter.eControlingContext) As Integer
        'group must not have function depends of parameter
        'eliminate view-property-depends of items depends, because separator has no view 
        'filter function depends will be done in CConLimits.
        Dim lnAddedParams As Integer = 0

        'alle Items über vorhandene Blocks
        Dim lBlock As CBlock
        Dim i As Integer
        For i = 0 To Blocks.Count - 1
            lBlock = CType(Blocks.Item(i), CBlock)
            If Not (lBlock Is Nothing) Then
                lnAddedParams += lBlock.BuildControlingParams(Id, aParamList, anContext)
            End If
        Next i


        'handle group container depends
        Return lnAddedParams + aParamList.AddParams(New String() {"View"}, m_Dependences)
    End Function

    ''' <summary>
    ''' Adds PreEdit/PostEdit in data-model context and the read/write hook properties in
    ''' communication context; both may apply to one context. With abChilds the counts of all child
    ''' subtrees are added.
    ''' </summary>
    Public Function BuildControling(ByVal aParamList As CControlingParamList, ByVal abChilds As Boolean, _
                                    ByVal anContext As CParameter.eControlingContext) As Integer
        Dim lnAddedParams As Integer
        Dim lstrViewProperties() As String = New String() {}

        'handle constraint depends
        lnAddedParams = 0

        'Host-Definitions:
         If CParameter.IsDataModelContext(anContext) Then
            lnAddedParams += aParamList.AddParams(m_strProperties, m_Dependences)
        End If

        'G4.0-Definitions:
        If CParameter.IsCommunicationContext(anContext) Then
            lnAddedParams += aParamList.AddParams(m_strComProperties, m_Dependences)
        End If

        If Not (abChilds) Then Return lnAddedParams

        'recurse childs
        Dim lNamedGroup As CGroup
        Dim i As Integer
        For i = 0 To ChildCount - 1
            lNamedGroup = CType(GetChild(i), CGroup)
            lnAddedParams = lnAddedParams + _
            lNamedGroup.BuildControling(aParamList, abChilds, anContext)
        Next
        Return lnAddedParams
    End Function

    ''' <summary>
    ''' Children are updated first and their flags ORed in, so a group reflects its whole subtree.
    ''' Its own parameter items are then checked if visible at the current user level, or all of
    ''' them when aIncludeInvisibleParameter is set; separator items are ignored.
    ''' </summary>
    Public Sub UpdateState(ByVal aIncludeInvisibleParameter As Boolean)
        'Remark: This method is only called by timer, not secured by adjustment RW-locks
        'Since this routine is only called by Group, Item and Parameter holding the values,
        'Access to their state variables are mutually exclusive and therefore consistent. 
        ' Conclusion: effort of locking is smaller, because lock is set per group 
        ' but only extinguishing m_State
        m_State = 0

        'Recurse childs
        Dim lGroup As CGroup
        Dim i As Integer
        For i = 0 To ChildCount - 1
            lGroup = CType(GetChild(i), CGroup)
            lGroup.UpdateState(aIncludeInvisibleParameter)
            '... and summerize
            'this is only purpose, why UpdateState has to separated from UpdateViewProperty
            'if the childs are invisible, the group handles them to be ok
            '... and aggregate result of childs
            m_State = m_State Or lGroup.m_State
        Next i

        'PASS1: calculating GrpState, GrpOK, GrpIsReset

        'Collect parameter states
        Dim item As CGroupItem
        Dim lCommandError As CProcessTagErrorCode
        Dim lParameter As CParameter
      Dim lReadOnly As Boolean
        For i = 0 To m_Items.Count - 1
            item = CType(m_Items.Item(i), CGroupItem)

            'only Parameters are checked for state (items of a separator can 
            'be passed from one group/separator to another) 
            If (item.Type = "_PARAMETER") Then

              'only ActualUser is processed
              If (item.IsVisible(Environment.UserLevel) Or aIncludeInvisibleParameter) Then
                ' The parameter is fetched through the item's accessor, keyed by the item Key,
                ' rather than through this group's blocks.
                lParameter = item.Accessor.GetParameter(item.Key)

                ' parameter is modified?
                If (lParameter.IsModified) Then
                    m_State = m_State Or eState.gsModified
                End If

                'convert-State and read-only-State are ORed... get the last conversion states

                If lParameter.IsInvalid Then
                  m_State = m_State Or eState.gsInvalid
                  lReadOnly = Not lParameter.Range.IsBetween(lParameter.Value)

                  If (lReadOnly) Then
                    Dim strMaxS As String
                    Dim strMinS As String

                    Dim iLast As Integer
                    For iLast = 0 To lParameter.Range.Count - 1
                      strMaxS = lParameter.Range.GetMax(iLast).ToAnsiString
                      strMinS = lParameter.Range.GetMin(iLast).ToAnsiString
                    Next iLast
                  End If
                End If

                ' Each error category of the parameter sets its own flag: command errors set
                ' gsCommandError, communication errors gsCommInvalid, and device errors
                ' gsDeviceInvalid.
                lCommandError = lParameter.ErrorCode

                If lCommandError.IsCommandError Then m_State = m_State Or eState.gsCommandError
                If lCommandError.IsCommunicationError Then m_State = m_State Or eState.gsCommInvalid
                If lCommandError.IsDeviceError Then m_State = m_State Or eState.gsDeviceInvalid
              End If
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Changes only the tree properties; the possibly shared view properties are untouched.
    ''' </summary>
    Public Sub SetEnabled(ByVal astrProperty As String, ByVal abValue As Boolean)
        m_TreeProperties.SetEnabled(astrProperty, abValue)
    End Sub

    ''' <summary>
    ''' The key must name an existing item, since the result of GetItem is used directly.
    ''' </summary>
    Public Sub SetEnabled(ByVal astrKey As String, ByVal astrProperty As String, ByVal abValue As Boolean)
        Dim item As CGroupItem = GetItem(astrKey)
        item.SetEnabled(astrProperty, abValue)
    End Sub

    ''' <summary>
    ''' The view properties, together with Individual, change only when aDirArgProperties is given,
    ''' and the tree properties only when aTreeArgProperties is given. Because view properties may
    ''' be shared by several groups, the first block affects all of them.
    ''' </summary>
    Public Sub SetArgProperties(ByVal aDirArgProperties As CArgProperties, _
                                ByVal aTreeArgProperties As CArgProperties, _
                                ByVal bThisGroupOnly As Boolean)
        If (aDirArgProperties IsNot Nothing) Then
            m_DirProperties.SetEnabled("VISIBLE", aDirArgProperties.Visible)
            m_DirProperties.SetEnabled("LOCKED", aDirArgProperties.Locked)
            m_DirProperties.SetEnabled("READ", aDirArgProperties.Readable)
            m_DirProperties.SetEnabled("WRITE", aDirArgProperties.Writeable)

            Individual = aDirArgProperties.Individual
        End If

        If (aTreeArgProperties Is Nothing) Then Exit Sub

        m_TreeProperties.SetEnabled("VISIBLE", aTreeArgProperties.Visible)
        m_TreeProperties.SetEnabled("LOCKED", aTreeArgProperties.Locked)
        m_TreeProperties.SetEnabled("READ", aTreeArgProperties.Readable)
        m_TreeProperties.SetEnabled("WRITE", aTreeArgProperties.Writeable)
    End Sub


    ''' <summary>
    ''' Readable and writable for the view properties also include the "State" letter test, matching
    ''' IsReadable and IsWriteable; the tree properties are evaluated at the given user level.
    ''' </summary>
    Public Sub GetArgProperties(ByVal aDirArgProperties As CArgProperties, _
                                ByVal aTreeArgProperties As CArgProperties, _
                                ByVal anUserLevel As Integer)
        If (aDirArgProperties Is Nothing AndAlso aTreeArgProperties Is Nothing) Then Return

        If (aDirArgProperties IsNot Nothing) Then
            aDirArgProperties.Visible = m_DirProperties.IsVisible(0)
            aDirArgProperties.Locked = m_DirProperties.IsLocked(0)
            aDirArgProperties.Readable = (m_DirProperties.IsReadable(0) AndAlso IsStateSet("R"))
            aDirArgProperties.Writeable = (m_DirProperties.IsWriteable(0) AndAlso IsStateSet("W"))
            aDirArgProperties.Individual = Individual
        End If

        If (aTreeArgProperties IsNot Nothing) Then
            aTreeArgProperties.Visible = m_TreeProperties.IsVisible(anUserLevel)
            aTreeArgProperties.Locked = m_TreeProperties.IsLocked(anUserLevel)
            aTreeArgProperties.Readable = m_TreeProperties.IsReadable(anUserLevel)
            aTreeArgProperties.Writeable = m_TreeProperties.IsWriteable(anUserLevel)
        End If

    End Sub

    ''' <summary>
    ''' Any failure of the recursive build returns an empty list rather than a partial one; the
    ''' current user level is taken from the environment.
    ''' </summary>
    Public Function BuildLoadList(ByVal anDirection As eTransDirection, ByVal abAddChilds As Boolean, ByVal abConfirmPreFunc As Boolean) As CProcessTagList
        Dim lSortedParamList As New SortedList(New CArrayComparer)
        Dim lnUserLevel As Integer = Environment.UserLevel

        If Not (BuildLoadList(anDirection, lnUserLevel, abAddChilds, abConfirmPreFunc, 0, 0, lSortedParamList)) Then Return BuildParamList(Nothing)
        Return BuildParamList(lSortedParamList)
    End Function

    ''' <summary>
    ''' Confirms through PreRead/PreWrite by default.
    ''' </summary>
    Public Function BuildLoadList(ByVal anDirection As eTransDirection, ByVal abAddChilds As Boolean) As CProcessTagList
        Return BuildLoadList(anDirection, abAddChilds, True)
    End Function

    ''' <summary>
    ''' Any failure, such as a second version-check parameter or a repeated key, returns an empty
    ''' list.
    ''' </summary>
    Public Function BuildValidateList() As CProcessTagList
        Dim lSortedParamList As New SortedList(New CArrayComparer)
        Dim lTagList As New CProcessTagList
        Dim lbVersionSeen As Boolean

        If Not (BuildValidateList(lSortedParamList, lbVersionSeen)) Then Return BuildParamList(Nothing)
        Return BuildParamList(lSortedParamList)
    End Function


    ''' <summary>
    ''' Runs PostRead or PostWrite on this group and, with abChilds, on every child. Action results
    ''' are ignored and no rights are checked, unlike ConfirmLoad.
    ''' </summary>
    Public Sub ResponseLoad(ByVal anDirection As eTransDirection, ByVal abChilds As Boolean)
        'GUI is responselydloaded
        Dim strFuncName As String = String.Empty

        If (anDirection = eTransDirection.otUpload) Then
            strFuncName = "PostRead"
        ElseIf (anDirection = eTransDirection.otDownload) Then
            strFuncName = "PostWrite"
        End If

        Dim lbCalled As Boolean = False
        ExecuteBoolAction(strFuncName, CCallContext.eAction.aaUnkown, CPrivateFunction.GLOBALCLIENT, lbCalled)

        If Not (abChilds) Then Return

        'recurse childs
        Dim lNamedGroup As CGroup
        Dim i As Integer
        For i = 0 To ChildCount - 1
            lNamedGroup = CType(GetChild(i), CGroup)
            lNamedGroup.ResponseLoad(anDirection, abChilds)
        Next
    End Sub
#End Region

#Region "Member IGroupProperties or GroupItemProperties "
    Public Overridable Property Individual() As Boolean
        Get
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property


    ''' <summary>
    ''' The type argument is ignored; the key is used as a group property name.
    ''' </summary>
    Public Overridable Function GetValueFromTypeKey(ByVal astrKey As String, ByVal astrType As String) As CProcessValue
        Return GetPropertyValue(astrKey)
    End Function

    ''' <summary>
    ''' The group's name comes from the value of its "Name" property dependency, so it can change
    ''' with that expression.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return GetPropertyString("Name")
        End Get
    End Property

#End Region

#Region " Member of IGroupItemAccessor "
    ''' <summary>
    ''' Nothing when the key is unknown or the item is not a parameter.
    ''' </summary>
    Public Function IGroupItemAccessor_GetParameter(ByVal astrKey As String) As CParameter Implements IGroupItemAccessor.GetParameter
        Dim lItem As CGroupItem = GetItem(astrKey)
        Return GetParameter(lItem)
    End Function
    Public Function IGroupItemAccessor_GetSeparator(ByVal astrKey As String) As CSeparator Implements IGroupItemAccessor.GetSeparator
        Dim lItem As CGroupItem = GetItem(astrKey)
        Return GetSeparator(lItem)
    End Function
    ''' <summary>
    ''' Separator items return their separator object; all others go through the parameter lookup,
    ''' which gives Nothing for non-parameter types. The key must name an existing item.
    ''' </summary>
    Public Function GetViewProperties(ByVal astrKey As String) As IGroupItemProperties Implements _
                     IGroupItemAccessor.GetViewProperties
        Dim lItem As CGroupItem = GetItem(astrKey)
        If (lItem.Type = "_SEPARATOR") Then
            Return GetSeparator(lItem)
        Else
            Return GetParameter(lItem)
        End If
    End Function
#End Region

#Region "Clone"
    ''' <summary>
    ''' The provider drives both cloning stages, the copy constructor and Init(provider); the result
    ''' is cast back to CGroup.
    ''' </summary>
    Public Function Clone(ByVal aProvider As LANTAVIA.Libraries.Core.ICloneProvider) As IGroupItemAccessor Implements IGroupItemAccessor.Clone
        Return DirectCast(LANTAVIA.Libraries.Core.CCloneProvider.SelfCloneOf(aProvider, Me), CGroup)
    End Function
#End Region

End Class ' CPG
