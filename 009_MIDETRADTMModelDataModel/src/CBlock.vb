' Abstract process block that links its parameter tags to rows of a dependency table and groups
' them by semantic domain, so callers can look parameters up by domain value, build controlling
' parameters and select them by state. PrepareInit fills both the dependency links and the domain
' map, and GetSematicParam finds nothing until it has run. Copies made through the clone
' constructor share the source's domain map and dependency table, and Init then replaces the
' dependency table with a copy built through the clone provider. EventLog is read through the
' global data, so that must be set before logging.
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.VirtDatabase
Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.GlobalVersions.DataModel.Interfaces
Imports MIDETRA.DTM.GlobalVersions.DataModel.Implementation

Public MustInherit Class CBlock
   Inherits CProcessBlock

#Region "Member fields"
   ''' <summary>
   ''' Supplies the event log through its Environment; the parameterless constructor leaves it
   ''' Nothing.
   ''' </summary>
   Protected m_GlobalData As IMirrorGlobalData = Nothing
   Private m_Dependences As CZenvitecDependTable = Nothing
   ''' <summary>
   ''' Maps each semantic domain name to the String() of item IDs in that domain; built in
   ''' PrepareInit, and the clone constructor shares the same instance.
   ''' </summary>
   Private m_SemanticTable As Hashtable
#End Region

#Region "Live cycle"
   Protected Sub New()
      MyBase.New()
   End Sub

   Protected Sub New(ByVal aGlobalData As IMirrorGlobalData)
      m_GlobalData = aGlobalData
   End Sub

   ''' <summary>
   ''' The global data is cloned through the provider, while the domain map and dependency table are
   ''' taken by reference; Init later swaps the dependency table for its own copy.
   ''' </summary>
   Protected Sub New(ByVal aBlock As CBlock, ByVal aProvider As ICloneProvider)
      MyBase.New(aBlock)
      m_GlobalData = CCloneProxy.SelfCloneOf(aProvider, aBlock.m_GlobalData)
      m_SemanticTable = aBlock.m_SemanticTable
      m_Dependences = aBlock.m_Dependences
   End Sub
#End Region

#Region "Overrides"
   Protected Overrides ReadOnly Property EventLog() As LANTAVIA.Libraries.EventLog.IEventLog
      Get
         Return m_GlobalData.Environment.EventLog
      End Get
   End Property

   ''' <summary>
   ''' The base initialisation runs first and a failure there stops with False; a block that never
   ''' received a dependency table keeps Nothing.
   ''' </summary>
   Protected Overrides Function Init(ByVal aProvider As ICloneProvider) As Boolean
      If Not MyBase.Init(aProvider) Then Return False
      If Not m_Dependences Is Nothing Then
         m_Dependences = New CZenvitecDependTable(m_Dependences, aProvider)
      End If
      Return True
   End Function
#End Region

#Region "Friend interface"
   ''' <summary>
   ''' Returns False for a missing dependency table or for any exception; when a later step throws,
   ''' m_Dependences has already been replaced.
   ''' </summary>
   Public Function PrepareInit(ByVal blockDependTable As CZenvitecDependTable, ByVal aSemanticTable As CZenvitecSemanticTable) As Boolean
      If blockDependTable Is Nothing Then
         Return False
      End If
      Dim blOk As Boolean = False
      Try
         Dim lnPrevRow As Integer
         m_Dependences = blockDependTable

         Dim lnRow As Integer
         lnPrevRow = -1
         ' Each search starts one row after the last hit, so tags are matched only when they
         ' appear in the same order as the table rows: with tag A found at row 3, tag B is
         ' searched from row 4. After a miss the position is -1, so the next tag is searched from
         ' row 0 again.
         For lnRowCount As Integer = 0 To Me.Tags.Count - 1
            Dim lParamTag As CParameter = Me.Tags.Item(lnRowCount)
            lnPrevRow = m_Dependences.FindValue("ID", lParamTag.Name, lnPrevRow + 1)
            If lnPrevRow <> -1 Then
               lParamTag.Dependences = New CZenvitecDependRecord(m_Dependences, lnPrevRow)
            End If
         Next

         ' Generic block types and closed semantic tables end here with success and no domain map.
         ' If aSemanticTable is Nothing and the type is not generic, reading IsOpen throws and the
         ' method returns False.
         If CZenvitecBlockDesc.IsGeneric(m_Type) OrElse Not aSemanticTable.IsOpen Then
            Return True
         End If
         ' Marks every semantic row whose item ID names a tag of this block as referenced.
         For lnRow = 0 To aSemanticTable.RowCount - 1
            Dim lTag As CProcessTag = Me.GetTag(aSemanticTable.GetItemID(lnRow))
            If lTag IsNot Nothing Then
               aSemanticTable.SetReferenced(lnRow)
            End If
         Next

         m_SemanticTable = New Hashtable
         Dim lstrDomains() As String = aSemanticTable.Domains

         For lnDomain As Integer = 0 To lstrDomains.Length - 1
            Dim lstrDomain As String = lstrDomains(lnDomain)
            Dim lstrItemsArray() As String = aSemanticTable.GetItemIDsOfDomain(lstrDomain)
            ' Domains with no items are left out, so GetSematicParam returns Nothing for them.
            If lstrItemsArray.Length > 0 Then
               m_SemanticTable.Add(lstrDomain, lstrItemsArray)
            End If
         Next

         Return True

      Catch e As System.Exception
         blOk = False
      End Try
      Return blOk
   End Function

   ''' <summary>
   ''' Scans the item IDs stored for the domain in order and returns the first tag of this block
   ''' whose semantic value for that domain equals astrDomainValue; IDs without a tag or a semantic
   ''' are skipped.
   ''' </summary>
   Public Function GetSematicParam(ByVal astrDomain As String, ByVal astrDomainValue As String) As CParameter
      Dim lparamTags As New CProcessTagList
      If m_SemanticTable Is Nothing OrElse Not m_SemanticTable.Contains(astrDomain) Then
         Return Nothing
      End If
      Dim lstrParamNames() As String = DirectCast(m_SemanticTable.Item(astrDomain), String())
      Dim lparamTag As CParameter = Nothing
      For lnParamCount As Integer = 0 To lstrParamNames.Length - 1
         lparamTag = GetTag(lstrParamNames(lnParamCount))
         If lparamTag Is Nothing Then
            Continue For
         End If

         Dim lSemantic As CParameterSemantic = lparamTag.Semantic
         If Not lSemantic Is Nothing Then
            If lSemantic.DomainValue(astrDomain) = astrDomainValue Then
               Return lparamTag
            End If
         End If
      Next
      Return Nothing
   End Function

   ''' <summary>
   ''' Registers each named tag that exists in this block as a reference of aParameter and returns
   ''' how many were added: for names {A, X} with only A present the result is 1.
   ''' </summary>
   Public Function AddComRefParams(ByVal aParameter As CParameter, ByVal astrTagNames() As String) As Integer
      Dim lnAdd As Integer = 0
      For lnIndex As Integer = 0 To astrTagNames.Length - 1
         Dim lTag As CProcessTag = Me.GetTag(astrTagNames(lnIndex))
         If lTag IsNot Nothing Then
            aParameter.AddComRefParam(lTag)
            lnAdd += 1
         End If
      Next
      Return lnAdd
   End Function

   Public Sub ClearComRefParam()
      For lnParam As Integer = 0 To Me.Tags.Count - 1
         Dim lParameter As CParameter = Tags.Item(lnParam)
         If Not lParameter Is Nothing Then
            lParameter.ClearComRefParam()
         End If
      Next
   End Sub

   'Return the number of built controling params
   Public Function BuildControlingParams(ByVal astrAspect As String, ByVal aParamList As CControlingParamList, ByVal anContext As CParameter.eControlingContext) As Integer
      Dim lnParamCount As Integer = 0
      Dim lparamTags As CProcessTagList = Nothing
      ' An empty aspect selects all tags; in VB Nothing also compares equal to String.Empty, so a
      ' null aspect does the same.
      If astrAspect = String.Empty Then
         lparamTags = Me.Tags
      Else
         lparamTags = Me.GetAspectTags(astrAspect)
      End If

      For lnParamIndex As Integer = 0 To lparamTags.Count - 1
         Dim lParameter As CParameter = DirectCast(lparamTags.Item(lnParamIndex), CParameter)
         If Not lParameter Is Nothing Then
            ' The total is the sum of the counts each parameter reports for aParamList.
            lnParamCount += lParameter.BuildControlingParams(aParamList, anContext)
         End If
      Next
      Return lnParamCount
   End Function

   Public Function SelectParameters(ByVal aCondition As IProcessObjectSelectCondition) As CProcessTagList
      ' A null condition gives an empty list, not all tags.
      If aCondition Is Nothing Then Return New CProcessTagList
      Dim lparamTags As CProcessTagList = Me.Tags.Select(aCondition)
      Return lparamTags
   End Function

   Public Function SelectParametersByState(ByVal astrStates As String) As CProcessTagList
      ' An empty state string likewise gives an empty list.
      If astrStates = String.Empty Then Return New CProcessTagList
      Dim lStateCondition As IProcessObjectSelectCondition = CParameter.GetStateCondition(astrStates, String.Empty)
      Return SelectParameters(lStateCondition)
   End Function

   ''' <summary>
   ''' Returns aParamList itself when none of its parameters is diagnostic; otherwise returns a new
   ''' list built from aParamList followed by this block's parameters in state D.
   ''' </summary>
   Public Function AddDiagnosisIfDiagnostic(ByVal aParamList As CProcessTagList) As CProcessTagList
      Dim lblnOk As Boolean = False
      For lnIndex As Integer = 0 To aParamList.Count - 1
         Dim lParameter As CParameter = aParamList.Item(lnIndex)
         If lParameter.IsDiagnostics Then
            lblnOk = True
            Exit For
         End If
      Next
      If Not lblnOk Then Return aParamList

      Dim lDiagList As CProcessTagList = SelectParametersByState("D")

      Dim lObjectList As CProcessObjectList = New CProcessObjectList
      lObjectList.Add(aParamList)
      lObjectList.Add(lDiagList)

      Dim lParam As New CProcessTagList
      lParam.Create(lObjectList, False)
      Return lParam

   End Function

#End Region
End Class
