' Abstract process order that stores its tags' transaction ids and values in two parallel
' fixed-size arrays, filled in order by AddTag and AddTagValue until capacity is reached. The
' transaction arguments travel as a four-slot array built by PackTransArgs and read by
' UnpackTransArgs into a validation type, two flags and a progress object, which ReleaseTransArgs
' resets. MustConfirm and CurrentAction are derived from these settings. Two side lists hold slot
' indexes for diagnostic entries, recorded as tags are added, and for optional entries, set by
' callers. RemoveTag closes the gap in the arrays and renumbers both lists so every index still
' points at the same entry.
Option Explicit On 
Option Strict On

Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel

Public MustInherit Class COrder
  Inherits CProcessOrder

#Region "Protected Members" '*********************************************************************

  '*** Members ***
  Private Enum eProperty
    ''' <summary>
    ''' Bit positions in m_Properties; the integer values are what CBitmask sets and tests.
    ''' </summary>
    opIsComplete
    opIsPrivateFunc
  End Enum

  ''' <summary>
  ''' The vt names alias the vo values, so vtNone equals voNone and vtBeforeExecute equals voRead
  ''' and they take the same branches everywhere below.
  ''' </summary>
  Public Enum eValidateType As Integer
    voNone
    voRead
    voWrite
    ' The names the data server writes: no validation, and the read validation that runs
    ' before the order executes, in one phase.
    vtNone = voNone
    vtBeforeExecute = voRead
  End Enum

  '*** Members ***
  Private m_nCount As Integer = 0
  ''' <summary>
  ''' Holds the complete and private-function flags set by UnpackTransArgs and cleared by
  ''' ReleaseTransArgs.
  ''' </summary>
  Private m_Properties As New CBitmask
  Private m_ValidateType As eValidateType = eValidateType.voNone
  Private m_nIdxTransIds As Integer = 0
  Private m_Progress As IWorkProgress = Nothing

  ''' <summary>
  ''' Entry i of m_TransIds and entry i of m_Values belong to the same tag; only the first m_nCount
  ''' slots are in use.
  ''' </summary>
  Protected m_TransIds() As IProcessTransId = Nothing
  Protected m_Values() As CProcessValue = Nothing

  ''' <summary>
  ''' Both lists hold boxed Integer slot indexes and stay Nothing until their first entry.
  ''' </summary>
  Protected m_Optionals As ArrayList = Nothing
  Protected m_Diagnostics As ArrayList = Nothing

  '*** Methods ***
  Private Sub New() 'Do not use
  End Sub

  Public Sub New(ByVal nTagCount As Integer)
    MyBase.New()
    ' ReDim with an upper bound gives nTagCount + 1 slots; for example 3 gives slots 0 to 3, so
    ' four tags fit.
    ReDim m_TransIds(nTagCount) '1 Zusatzelement für TransactionId "Next"
    ReDim m_Values(nTagCount) '1 Zusatzelement für TransactionId "Next"
  End Sub

  Protected Sub New(ByVal aOrder As COrder)
    MyBase.New(aOrder)
    ' Only the array sizes come from the source order; the entries, the count and the index lists
    ' start empty.
    ReDim m_TransIds(aOrder.m_TransIds.Length)
    ReDim m_Values(aOrder.m_Values.Length)
  End Sub

  ''' <summary>
  ''' CreateUnmanagedProgress is used when the progress slot is present but Nothing;
  ''' GetProgressPhase turns the validation type into the phase number set on the progress.
  ''' </summary>
  Protected MustOverride Function CreateUnmanagedProgress() As IWorkProgress
  Protected MustOverride Function GetProgressPhase(ByVal aValidateType As eValidateType) As Integer

  Private Function Add(ByVal aParam As CProcessTag, ByVal aValue As CProcessValue, ByVal abIsDiagnostic As Boolean) As Boolean
    ' A full order or an invalid transaction id rejects the tag and stores nothing.
    If (m_nCount = m_TransIds.Length) Then Return False
    If (Not aParam.IsValidTransId) Then Return False

    m_TransIds(m_nCount) = aParam.TransId

    ' An empty value means take the tag's own current value.
    If (aValue.IsEmpty) Then
      m_Values(m_nCount) = aParam.Value
    Else
      m_Values(m_nCount) = aValue
    End If

    If (abIsDiagnostic) Then
      If (m_Diagnostics Is Nothing) Then m_Diagnostics = New ArrayList
      ' The slot index is recorded, not the id, which is why RemoveTag must renumber this list.
      m_Diagnostics.Add(m_nCount)
    End If

    m_nCount += 1
    Return True
  End Function

  '以下 LANTAVIA.Library Abstract Methode überschreiben!

  Protected Overrides Sub UnpackTransArgs(ByVal aTransArgs() As Object)
    Dim anArgs As Object = aTransArgs(0)

    If (anArgs Is Nothing) Then
      m_ValidateType = eValidateType.voNone
    Else
      ' A Nothing first argument means no validation.
      m_ValidateType = CType(anArgs, eValidateType)
    End If

    Dim aboolArg As Object
    Dim bValArg As Boolean = False
    ' A missing or Nothing slot gives False, and both flags are set on every call, so flags from
    ' an earlier unpack never carry over.
    If aTransArgs.Length > 1 Then '* Is it possible to set property via trans args? (SetClientPossible?)
      aboolArg = aTransArgs(1)
      bValArg = aboolArg IsNot Nothing AndAlso DirectCast(aboolArg, Boolean)
    End If
    m_Properties.Set(CInt(eProperty.opIsComplete), bValArg)

    bValArg = False
    If aTransArgs.Length > 2 Then '* Is it possible to set property via trans args? (SetClientPossible?)
      aboolArg = aTransArgs(2)
      bValArg = aboolArg IsNot Nothing AndAlso DirectCast(aboolArg, Boolean)
    End If
    m_Properties.Set(CInt(eProperty.opIsPrivateFunc), bValArg)

    ' With fewer than four slots the progress is left as it was, which is Nothing after
    ' ReleaseTransArgs.
    If (aTransArgs.Length > 3) Then
      m_Progress = CType(aTransArgs(3), IWorkProgress)
      If (m_Progress Is Nothing) Then m_Progress = CreateUnmanagedProgress()
      m_Progress.Phase = GetProgressPhase(m_ValidateType)
    End If
  End Sub

  Protected Overrides Sub ReleaseTransArgs()
    ' Only the transaction settings are reset; the tags and values stay.
    m_Properties.Clear()
    m_ValidateType = eValidateType.voNone
    m_Progress = Nothing
  End Sub

  Protected Overrides Function AddTag(ByVal aTag As CProcessTag) As Boolean
    ' Any non-Nothing tag must be a CParameter, because the cast throws for other types.
    If aTag Is Nothing OrElse m_nCount = m_TransIds.Length Then Return False
    Dim pParam As CParameter = CType(aTag, CParameter)
    Return Add(pParam, CProcessValue.Empty, pParam.IsDiagnostics)
  End Function

  Protected Overrides Function AddTagValue(ByVal aTag As CProcessTag, ByVal aValue As CProcessValue) As Boolean
    ' Only a tag of exactly type CProcessTag is taken as non-diagnostic without a cast; subclasses
    ' must be CParameter.
    If aTag.GetType.Equals(GetType(CProcessTag)) Then Return Add(aTag, aValue, False)

    Dim pParam As CParameter = CType(aTag, CParameter)
    Return Add(aTag, aValue, pParam.IsDiagnostics)
  End Function

#End Region

#Region "Public Members" '************************************************************************

  '*** Methods ***
#Region "Static Members"

  ''' <summary>
  ''' The slot order must match the indexes read in UnpackTransArgs.
  ''' </summary>
  Public Shared Function PackTransArgs(ByVal aValidate As eValidateType, _
                                       ByVal abIsComplete As Boolean, _
                                       ByVal abIsPrivFunc As Boolean, _
                                       ByVal aProgress As IWorkProgress) As Object()
    Dim pArgs(3) As Object
    pArgs(0) = aValidate
    pArgs(1) = abIsComplete
    pArgs(2) = abIsPrivFunc
    pArgs(3) = aProgress
    Return pArgs
  End Function

  Public Shared Function GetValidateType(ByVal aOrder As CProcessOrder) As eValidateType
    ' Any order that is not a read maps to voWrite.
    If (aOrder.IsRead) Then
      Return eValidateType.voRead
    Else
      Return eValidateType.voWrite
    End If
  End Function

#End Region

  Public ReadOnly Property IsComplete() As Boolean
    Get
      Return m_Properties.IsSet(CInt(eProperty.opIsComplete))
    End Get
  End Property

  Public ReadOnly Property IsPrivateFunc() As Boolean
    Get
      Return m_Properties.IsSet(CInt(eProperty.opIsPrivateFunc))
    End Get
  End Property

  ''' <summary>
  ''' Shadows, so this stricter check applies only through a COrder reference; success also requires
  ''' ErrorCode not to be failed.
  ''' </summary>
  Public Shadows ReadOnly Property IsSucceeded() As Boolean
    Get
      If Not MyBase.IsSucceeded OrElse ErrorCode.IsFailed Then Return False
      Return True
    End Get
  End Property

  Public ReadOnly Property MustConfirm() As Boolean
    Get
      ' Only one case needs no confirmation: voNone, not complete and a private function, for
      ' example an order packed with voNone, False and True; any voRead or voWrite order must
      ' confirm.
      If (ValidateType = eValidateType.voNone) AndAlso _
          Not IsComplete AndAlso IsPrivateFunc Then Return False
      Return True
    End Get
  End Property

  Public ReadOnly Property ValidateType() As eValidateType
    Get
      Return m_ValidateType
    End Get
  End Property

  Public ReadOnly Property CurrentAction() As CCallContext.eAction
    Get
      ' An explicit validation type decides the action, voNone falls back to the order's own
      ' direction, and an order that is neither read nor write gives aaUnkown.
      Select Case ValidateType
        Case eValidateType.voRead : Return CCallContext.eAction.aaReadDevice
        Case eValidateType.voWrite : Return CCallContext.eAction.aaWriteDevice
        Case eValidateType.voNone
          If IsRead() Then Return CCallContext.eAction.aaReadDevice
          If IsWrite() Then Return CCallContext.eAction.aaWriteDevice
      End Select
      Return CCallContext.eAction.aaUnkown
    End Get
  End Property

  Public ReadOnly Property Progress() As IWorkProgress
    Get
      Return m_Progress
    End Get
  End Property

  Public Function IsOptionalValue(ByVal anIndex As Integer) As Boolean
    ' The index is checked against array capacity, not Count.
    If (anIndex >= m_Values.Length) Then Return False
    If (m_Optionals Is Nothing) Then Return False
    Return m_Optionals.Contains(anIndex)
  End Function

  Public Sub SetOptionalValue(ByVal anIndex As Integer)
    If (anIndex >= m_Values.Length) Then Return
    If (m_Optionals Is Nothing) Then m_Optionals = New ArrayList
    ' Adding the same index twice keeps two entries; ShiftIndexes later removes both.
    m_Optionals.Add(anIndex)
  End Sub

  Public Function IsValueChanged(ByVal anIndex As Integer, ByVal aValue As CProcessValue) As Boolean
    If (anIndex >= m_Values.Length) Then Return False
    ' True when the given value does not equal the stored one.
    Return (aValue.Equals(m_Values(anIndex)) = False)
  End Function

  Public ReadOnly Property GetDiagnosticsTransIdList() As CProcessTransIdList
    Get
      ' A new list is built on each call, in the order the diagnostic tags were added.
      Dim aTransIdList As New CProcessTransIdList
      Dim nIndex As Integer

      If m_Diagnostics IsNot Nothing Then
        For i As Integer = 0 To m_Diagnostics.Count - 1
          nIndex = DirectCast(m_Diagnostics.Item(i), Integer)
          aTransIdList.Add(m_TransIds(nIndex))
        Next
      End If

      Return aTransIdList
    End Get
  End Property

  '以下 LANTAVIA.Library Abstract Methode überschreiben!

  Public Overrides Sub Clear()
    ' Only the used slots are cleared; the index lists are emptied but kept for reuse.
    For i As Integer = 0 To Count() - 1
      m_TransIds(i) = Nothing
      m_Values(i) = Nothing
    Next

    If (m_Optionals Is Nothing) = False Then m_Optionals.Clear()
    If (m_Diagnostics Is Nothing) = False Then m_Diagnostics.Clear()

    MyBase.Clear()

    m_nCount = 0
  End Sub

  Overrides ReadOnly Property Count() As Integer
    Get
      Return m_nCount
    End Get
  End Property

  Public Overrides Function GetTransId(ByVal anIndex As Integer) As IProcessTransId
    ' The range check is against capacity, so slots between Count and capacity return whatever
    ' they hold.
    If (anIndex < m_TransIds.Length) Then Return m_TransIds(anIndex)
    Return CProcessTag.cInvTransID
  End Function

  Public Overrides ReadOnly Property TransIdList() As CProcessTransIdList
    Get
      ' The list is built from the first m_nCount ids only.
      Return New CProcessTransIdList(m_TransIds, m_nCount)
    End Get
  End Property

  Public Overrides Function RemoveTag(ByVal aTag As CProcessTag) As Boolean
    Dim nIndex As Integer = Find(aTag)
    ' Find returning -1 means the tag is not in this order.
    If (nIndex = -1) Then Return False

    ' Later entries move down one slot; for example, removing slot 1 of four moves slots 2 and 3
    ' to 1 and 2, and the count becomes 3.
    For i As Integer = nIndex To m_nCount - 2
      m_TransIds(i) = m_TransIds(i + 1)
      m_Values(i) = m_Values(i + 1)
    Next

    ShiftIndexes(m_Diagnostics, nIndex)
    ShiftIndexes(m_Optionals, nIndex)
    m_nCount -= 1
    Return True
  End Function

  Private Shared Sub ShiftIndexes(ByVal aList As ArrayList, ByVal anIndex As Integer)
    If (aList Is Nothing) Then Return
    ' The list is walked backwards so that RemoveAt does not skip the next element; for example
    ' {0, 2, 3} with slot 2 removed becomes {0, 2}.
    For i As Integer = aList.Count - 1 To 0 Step -1
      Dim n As Integer = DirectCast(aList.Item(i), Integer)
      If (n = anIndex) Then
        aList.RemoveAt(i)
      ElseIf (n > anIndex) Then
        aList.Item(i) = n - 1
      End If
    Next
  End Sub

  Public Overrides Sub SuspendTag(ByVal aTag As CProcessTag, ByVal abSuspend As Boolean)
    Dim nIndex As Integer = Find(aTag)
    If (nIndex = -1) Then Return
    ' The suspend state is kept on the stored transaction id object itself.
    m_TransIds(nIndex).Suspend = abSuspend
  End Sub

  Public Overrides Function ReadProcessValue(ByVal aTag As CProcessTag) As CProcessValue
    Dim aTransId As IProcessTransId = aTag.TransId
    Dim nIndex As Integer = 0

    ' A linear search by transaction id; if nothing matches, nIndex ends equal to m_nCount and the
    ' empty value is returned.
    For i As Integer = 0 To m_nCount - 1
      If (aTransId.IsEqual(CType(m_TransIds(i), LANTAVIA.Libraries.ProcessModel.IProcessTransId))) Then
        Exit For
      End If
      nIndex += 1
    Next
    If (nIndex = m_nCount) Then Return CProcessValue.Empty

    Return m_Values(nIndex)
  End Function

  Public Overrides Sub WriteProcessValue(ByVal aTag As CProcessTag, ByVal aValue As CProcessValue)
    Dim aTransId As IProcessTransId = aTag.TransId
    Dim nIndex As Integer = 0

    For i As Integer = 0 To m_nCount - 1
      If (aTransId.IsEqual(m_TransIds(i))) Then Exit For
      nIndex += 1
    Next
    If (nIndex = m_nCount) Then Return

    ' Writing by tag stores a clone, while SetProcessValue stores the given value itself.
    m_Values(nIndex) = aValue.Clone()
  End Sub

  Public Overrides Function GetProcessValue(ByVal anIndex As Integer) As CProcessValue
    If (anIndex < m_Values.Length) Then Return m_Values(anIndex)
    Return CProcessValue.Empty
  End Function

  Public Overrides Sub SetProcessValue(ByVal anIndex As Integer, ByVal aValue As CProcessValue)
    ' Setting by index does not change Count, so a slot beyond Count can be written.
    If (anIndex >= m_Values.Length) Then Return
    m_Values(anIndex) = aValue
  End Sub

#Region " SaveCallbackFunction "

  ''' <summary>
  ''' Function to Restore the values in The Project File
  ''' </summary>
  ''' <param name="aParamList">Indicates which Parameter could not be written</param>
  ''' <returns>
  ''' True   = all parameters could be restored
  ''' False = an error occured when restoring some parameters
  ''' </returns>
  Public MustOverride Function RestoreOnValidateFailed(ByVal aParamList As CProcessTagList) As Boolean

#End Region

#End Region

End Class
