' Exposes a filtered, ordered snapshot of a data server's parameters through IRTParameterList,
' which callers walk with First and NextOf or search with Lookup. Either constructor fills the
' list once, from a selection keyword, a mirror parameter path or an explicit list of names. Only
' CDtmParameter objects are kept, in the mirror's order. A cursor remembers the item returned
' last, so sequential NextOf calls avoid a search, and GetParameter keeps its own last-hit index
' for the same reason.
Imports System.Reflection
Imports MIDETRA.DTM.FDT.Runtime
Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.DataModel

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmParameterList
    Implements IRTParameterList

    ''' <summary>
    ''' Path keyword that selects all parameters; an empty path is treated the same way.
    ''' </summary>
    Public Const FDT_PARAM_PATH As String = "FDT"

#Region "private Member"
    Private m_ParametersArr As ArrayList
    Private m_DtmServer As CDtmServer

    Private m_DtmMirror As CDtmMirror
    ''' <summary>
    ''' Index of the item last returned by First or NextOf, or -1 when no walk is active.
    ''' </summary>
    Private m_nPosition As Integer

#End Region

#Region "constructors"

    Public Sub New(ByVal aParameterPath As String, _
                   ByVal aDtmServer As CDtmServer)
        m_DtmServer = aDtmServer

        m_DtmMirror = aDtmServer.DtmMirror
        Dim pselCondition As IProcessObjectSelectCondition = Nothing
        Dim useGroup As Boolean = False

        ' Each known keyword chooses a select condition; any other path leaves the condition as
        ' Nothing and is resolved by the mirror as a parameter path below.
        Select Case aParameterPath
            Case "OFFLINE_COMPARE"
                pselCondition = m_DtmMirror.GetCompareCondition(CParameter.eCompare.cpOffline)
            Case "ONLINE_COMPARE"
                pselCondition = m_DtmMirror.GetCompareCondition(CParameter.eCompare.cpOnline)
                ' Online compare selects through the group lookup with an empty group name instead
                ' of the flat selection.
                useGroup = True
            Case "DEVICE_STATUS"
                pselCondition = CParameter.GetStateCondition("D", String.Empty)
            Case "SINGLE_INSTANCE_DATA"
                pselCondition = CParameter.GetSemanticCondition()
            Case "SINGLE_DEVICE_DATA"
                pselCondition = CParameter.GetSemanticCondition()
            Case FDT_PARAM_PATH, String.Empty
                aParameterPath = FDT_PARAM_PATH
                pselCondition = CParameterSelectState.All
        End Select
        If pselCondition IsNot Nothing Then
            SelectParameters(pselCondition, useGroup)
        Else
            m_ParametersArr = m_DtmMirror.GetParameters(aParameterPath)
        End If
        m_nPosition = -1
    End Sub

    Public Sub New(ByVal aParameterNames() As String, _
                   ByVal aDtmServer As CDtmServer)
        m_DtmServer = aDtmServer
        m_DtmMirror = aDtmServer.DtmMirror
        ' Selects exactly the named parameters, without grouping.
        Dim pselCondition As New CProcessSelectFromNamesCondition(aParameterNames)
        SelectParameters(pselCondition, False)
        m_nPosition = -1
    End Sub


#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Because intLastIndex is Static, it persists between calls for each list instance and starts
    ''' at 0.
    ''' </summary>
    Private Function GetParameter(ByVal aName As String) As CDtmParameter
        'PRQA S 2211 1
        Static intLastIndex As Integer

        ' Performance Optimized: Usually, parameter list is iterated in one direction,
        ' which is the same as in the parameter object list (set by the rebuild functions). Therefore, start
        ' the lookup at the last index found before until the end of list, than restart at the beginning
        ' of the list and move to the lastindex - 1. If it is not found - there is really no functionality
        ' which requires looking in detail for not existing items - it is beyond -1 and first searched area 
        ' therefore not searched in vain.

        ' 1. Search after lastIndex
        For i As Integer = intLastIndex To m_ParametersArr.Count - 1
            Dim toFind As CDtmParameter = DirectCast(m_ParametersArr(i), CDtmParameter)
            ' The match is on Name, whereas ParameterNames reports FullName.
            If toFind.Name = aName Then
                intLastIndex = i
                Return toFind
            End If
        Next
        ' 2. Search from 0 to lastIndex - 1 
        Dim comparedToLastIndex As Integer = intLastIndex - 1
        ' For example, with 10 items and a last hit at 3, indices 3 to 9 are searched first and
        ' then 0 to 2; the clamp keeps the second range inside the list.
        If comparedToLastIndex > m_ParametersArr.Count - 1 Then
            comparedToLastIndex = m_ParametersArr.Count - 1
        End If
        For i As Integer = 0 To comparedToLastIndex
            Dim toFind As CDtmParameter = DirectCast(m_ParametersArr(i), CDtmParameter)
            If toFind.Name = aName Then
                intLastIndex = i
                Return toFind
            End If
        Next
        ' On a miss, the next search starts again at index 0.
        intLastIndex = 0
        Return Nothing
    End Function

    Private Sub SelectParameters(ByVal aCondition As IProcessObjectSelectCondition, _
                                 ByVal bUseGroup As Boolean)
        ' Replaces the whole list and drops tags of any other type; order follows the mirror's tag
        ' list, which the forward search in GetParameter is tuned for.
        m_ParametersArr = New ArrayList
        Dim paramObjList As CProcessTagList

        If bUseGroup Then
            paramObjList = m_DtmMirror.SelectParametersFromGroup("", aCondition)
        Else
            paramObjList = m_DtmMirror.SelectParameters(aCondition)
        End If

        For i As Integer = 0 To paramObjList.Count - 1
            Dim aParamObj As CProcessTag = paramObjList.Item(i)
            If TypeOf aParamObj Is CDtmParameter Then
                m_ParametersArr.Add(DirectCast(aParamObj, CDtmParameter))
            End If
        Next
    End Sub

#End Region

#Region "Interface IRTParameterList"

    Public ReadOnly Property DtmServer() As CDtmServer
        Get
            Return m_DtmServer
        End Get
    End Property

    Public ReadOnly Property ParameterNames() As String()
        Get
            ' With an empty list this declares strNames(-1), which is an empty array.
            Dim strNames(m_ParametersArr.Count - 1) As String
            For i As Integer = 0 To m_ParametersArr.Count - 1
                Dim aParam As CDtmParameter = DirectCast(m_ParametersArr(i), CDtmParameter)
                strNames.SetValue(aParam.FullName, i)
            Next
            Return strNames
        End Get
    End Property

    Public Function First() As IRTParameter Implements IRTParameterList.First
        If m_ParametersArr.Count > 0 Then
            Dim aObject As Object = m_ParametersArr(0)
            ' The check requires the exact runtime type CDtmParameter; any other element at index
            ' 0 makes First return Nothing and clears the cursor.
            If aObject.GetType.Equals(GetType(CDtmParameter)) Then
                Dim aParamInst As CDtmParameter = DirectCast(aObject, CDtmParameter)
                m_nPosition = 0
                Return aParamInst
            End If
        End If
        m_nPosition = -1
        Return Nothing
    End Function

    Public Function FirstChildOf(ByVal aCurrent As IRTParameter) As IRTParameter Implements IRTParameterList.FirstChildOf
        ' params are all-scalar
        If aCurrent.IsDirectory Then
            Throw New NotImplementedException(MethodBase.GetCurrentMethod.ToString)
        End If
        Return Nothing
    End Function

    Public Function Lookup(ByVal aFullName As String) As IRTParameter Implements IRTParameterList.Lookup
        Dim aParamInst As CDtmParameter

        ' Adjust to ComProvider semantics.
        If aFullName.StartsWith("/") = True Then
            aFullName = aFullName.Remove(0, 1)
        End If
        aParamInst = GetParameter(aFullName)
        Return aParamInst
    End Function


    Public Function NextOf(ByVal aCurrent As IRTParameter) As IRTParameter Implements IRTParameterList.NextOf
        Dim nPos As Integer = (-1)

        ' Fast path: when the item at the cursor is the same object as aCurrent, the next index is
        ' the cursor plus one, with no search; for example, a cursor of 2 yields item 3.
        If (m_nPosition >= 0) AndAlso _
           (m_nPosition < m_ParametersArr.Count) AndAlso _
           (m_ParametersArr.Item(m_nPosition) Is aCurrent) Then
            nPos = (m_nPosition + 1)  ' assume that "aCurrent" is m_nPosition
        Else
            ' Otherwise aCurrent is located with IndexOf; an unknown item leaves nPos at -1 and
            ' ends the walk.
            nPos = m_ParametersArr.IndexOf(aCurrent)
            ' Ok, if found => fine, if not then nPos keeps value (-1)
            If nPos >= 0 Then
                nPos = nPos + 1
            End If
        End If

        If (nPos >= 0) And (nPos < m_ParametersArr.Count) Then
            Dim aObject As Object = m_ParametersArr.Item(nPos)

            If Not aObject Is Nothing Then
                Dim oRes As CDtmParameter = DirectCast(aObject, CDtmParameter)
                m_nPosition = nPos
                Return oRes
            End If
        End If

        ' Past the end or on a miss, the cursor is cleared and Nothing signals the end of the
        ' walk.
        m_nPosition = (-1)
        Return Nothing
    End Function

#End Region

End Class
