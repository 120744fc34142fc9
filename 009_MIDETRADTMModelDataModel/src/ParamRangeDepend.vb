' Builds the dependency objects that give a parameter its allowed range and related properties. A
' single range is either a literal checked against the parameter's data type, or a pair of parsed
' min and max expressions resolved to a "min..max" string. A list of ranges resolves to the
' comma-joined strings of its parts, and both forms expose their result as a CProcessRange through
' IParamRangeDepend. CParamRangeLimDepend reads the absolute minimum or maximum of such a range as
' a function argument, and CParamPropDepend returns a fixed depend under a property name. For the
' two range classes, Parse must run before resolution, since until then their inner depends are
' Nothing and resolution yields the invalid exemplar.
#Region "Imports directives"
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel
Imports LANTAVIA.Libraries.EventLog
#End Region


Public Class CParamRangeDepend
    Inherits CProcessTagDepend
    Implements IParamRangeDepend

#Region " Constants "
    ''' <summary>
    ''' Property names for the range limits. CParamRangeLimDepend uses them to choose between min
    ''' and max.
    ''' </summary>
    Public Const RANGEMIN As String = "Range.Min"
    Public Const RANGEMAX As String = "Range.Max"

    ''' <summary>
    ''' Every name that IsRangeProperty accepts.
    ''' </summary>
    Private Shared ReadOnly RANGES() As String = New String() { _
        "Range", CParamRangeDepend.RANGEMIN, CParamRangeDepend.RANGEMAX _
    }
#End Region

#Region " Attributes "
    ''' <summary>
    ''' Holds one of three shapes: a constant with the normalised literal range and m_MaxDepend
    ''' Nothing; one parsed expression standing for the whole range, also with m_MaxDepend Nothing;
    ''' or the two ends of a "min..max" pair.
    ''' </summary>
    Private m_MinDepend As CProcessDepend = Nothing
    Private m_MaxDepend As CProcessDepend = Nothing
#End Region


#Region " Construction "
    'Constructeur par défaut
    Public Sub New(ByVal aParam As CProcessTag)
        MyBase.New(aParam)
    End Sub


    'Constructeur de copie
    Protected Sub New( _
         ByVal aDepend As CParamRangeDepend, _
         ByVal aProvider As ICloneProvider _
     )

        MyBase.New(aDepend, aProvider)
        m_MinDepend = CCloneDependProvider.SelfCloneOf( _
            aProvider, aDepend.m_MinDepend _
        )
        m_MaxDepend = CCloneDependProvider.SelfCloneOf( _
            aProvider, aDepend.m_MaxDepend _
        )
    End Sub
#End Region

#Region " Overriden services "
    ''' <summary>
    ''' Without a max, the min depend is returned unresolved, since it stands for the whole range.
    ''' Otherwise both ends are resolved, the first invalid one is returned as it is, and the two
    ''' values are joined. Example: a min resolving to 0 and a max resolving to 100 give the
    ''' constant "0..100".
    ''' </summary>
    Protected Overrides Function GetDepend( _
         ByVal aPrecDepend As CProcessDepend _
     ) As CProcessDepend

        If m_MinDepend Is Nothing Then Return CInvalidDepend.Exemplar
        If m_MaxDepend Is Nothing Then Return m_MinDepend

        Dim min As CProcessDepend = m_MinDepend.Resolve(Me)
        If Not min.IsValid Then Return min
        Dim minStr As String = min.Value.ToAnsiString

        Dim max As CProcessDepend = m_MaxDepend.Resolve(Me)
        If Not max.IsValid Then Return max
        Dim maxStr As String = max.Value.ToAnsiString

        Return New CConstValueDepend(minStr + ".." + maxStr)
    End Function
#End Region

#Region " Class property access "
    ''' <summary>
    ''' Exact, case-sensitive match against "Range", "Range.Min" and "Range.Max".
    ''' </summary>
    Public Shared Function IsRangeProperty(ByVal astrProperty As String) As Boolean
        Dim index As Integer = Array.LastIndexOf(RANGES, astrProperty)
        If index = -1 Then Return False
        Return True
    End Function
#End Region

#Region " Properties parser "
    ''' <summary>
    ''' Accepts only a non-empty literal range that is valid for the tag's data type. It is stored
    ''' as a constant in its normalised ToString form, so later resolution needs no parser.
    ''' m_ProcessTag must be set.
    ''' </summary>
    Public Function Parse(ByVal astrRange As String) As Boolean
        Debug.Assert(Not m_ProcessTag Is Nothing)

        Dim range As CProcessRange = CProcessRange.TryParse( _
            astrRange, m_ProcessTag.DataType _
        )
        If range Is Nothing Then Return False
        If range.IsEmpty Then Return False

        Dim strRange As String = range.ToString

        m_MinDepend = New CConstValueDepend(strRange)
        m_MaxDepend = Nothing

        m_MinDepend.AddControledDepend(Me)

        Return True
    End Function

    Public Function Parse(ByVal aParser As CZenvitecDependParser, ByVal astrRange As String, ByVal astrProperty As String) As Boolean
        ' A literal range is tried first, and the text only goes to the parser when that fails.
        If Parse(astrRange) Then Return True

        ' Splits at the first "..", so "A..B..C" gives min "A" and max "B..C". Without "..", the
        ' whole text becomes one expression standing for the whole range.
        Dim iIndex As Integer = astrRange.IndexOf("..")
        If iIndex = -1 Then
            m_MinDepend = aParser.ParseProperty(astrProperty, astrRange)
            m_MaxDepend = Nothing
            m_MinDepend.AddControledDepend(Me)
        Else
            Dim strMin As String = astrRange.Substring(0, iIndex)
            Dim strMax As String = astrRange.Substring(iIndex + "..".Length)
            m_MinDepend = aParser.ParseProperty(astrProperty, strMin.Trim)
            m_MaxDepend = aParser.ParseProperty(astrProperty, strMax.Trim)
            m_MinDepend.AddControledDepend(Me)
            m_MaxDepend.AddControledDepend(Me)
        End If

        ' The call fails if either end is the invalid exemplar, although the fields keep what was
        ' parsed.
        If m_MinDepend Is CInvalidDepend.Exemplar OrElse m_MaxDepend Is CInvalidDepend.Exemplar Then Return False

        Return True
    End Function

#End Region

#Region " Funcion parser"
    ''' <summary>
    ''' For range functions the parser recognises, the whole text becomes the single min depend.
    ''' Returns False without touching the fields when the text is not a range function.
    ''' </summary>
    Function ParseFunc(ByVal aParser As CZenvitecDependParser, ByVal astrRange As String, ByVal astrProperty As String) As Boolean
        If CZenvitecDependParser.IsRangeFunc(astrRange) = False Then Return False

        m_MinDepend = aParser.ParseProperty(astrProperty, astrRange)
        m_MaxDepend = Nothing
        m_MinDepend.AddControledDepend(Me)

        Return Not m_MinDepend Is CInvalidDepend.Exemplar
    End Function

#End Region

#Region " Class property access "
    ''' <summary>
    ''' The [PR] prefix marks a single range, and a list of ranges uses [PRL].
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Return String.Format("[PR]{0}.Range", m_ProcessTag.Name)
        End Get
    End Property
#End Region

#Region " ICloneSource [read only] "
    Public Overrides Function SelfClone( _
              ByVal aProvider As ICloneProvider _
          ) As ICloneSource

        Return New CParamRangeDepend(Me, aProvider)
    End Function
#End Region

#Region " Class property access "
    ''' <summary>
    ''' Resolves this depend to its range string and parses that with the tag's data type, so a
    ''' "min..max" pair only becomes a range after both ends resolve.
    ''' </summary>
    Public ReadOnly Property Range() As CProcessRange Implements IParamRangeDepend.Range
        Get
            Dim strRange As CProcessDepend = Resolve(Me)
            Return CProcessRange.Parse(strRange.ValueIfString, m_ProcessTag.DataType)
        End Get
    End Property

    ''' <summary>
    ''' The interface members forward to the public Name and to the copy constructor, so both routes
    ''' give the same result.
    ''' </summary>
    Private ReadOnly Property Name1() As String Implements IParamRangeDepend.Name
        Get
            Return Name
        End Get
    End Property

    Public Function IParamRangeDepend_SelfClone(ByVal aProvider As ICloneProvider) As IParamRangeDepend Implements IParamRangeDepend.SelfClone
        Return New CParamRangeDepend(Me, aProvider)
    End Function
#End Region
End Class

''' <summary>
''' Holds one or more range depends for a parameter and resolves them to the comma-joined list of
''' their range strings.
''' </summary>
Public Class CParamRangeDepends
    Inherits CProcessTagDepend
    Implements IParamRangeDepend

#Region " Attributes "
    ''' <summary>
    ''' Stays Nothing until Parse succeeds. A failed Parse leaves the previous list in place.
    ''' </summary>
    Private m_RangeDepends As CProcessDependArray = Nothing
#End Region

#Region " Construction "
    'Constructeur par défaut
    Public Sub New(ByVal aParam As CProcessTag)
        MyBase.New(aParam)
    End Sub


    'Constructeur de copie
    Protected Sub New( _
         ByVal aDepend As CParamRangeDepends, _
         ByVal aProvider As ICloneProvider _
     )

        MyBase.New(aDepend, aProvider)
        m_RangeDepends = aDepend.m_RangeDepends.SelfClone(aProvider)
    End Sub
#End Region

#Region " Overriden services "
    ''' <summary>
    ''' Resolves the elements in order. A missing element gives the invalid exemplar, and the first
    ''' invalid resolution is returned as it is, so the list is only built when every part is valid.
    ''' Example: parts resolving to "1..5" and "10..20" give the constant "1..5,10..20".
    ''' </summary>
    Protected Overrides Function GetDepend( _
         ByVal aPrecDepend As CProcessDepend _
     ) As CProcessDepend

        If m_RangeDepends Is Nothing Then Return CInvalidDepend.Exemplar

        Dim astrRanges(0 To m_RangeDepends.Length - 1) As String

        For i As Integer = 0 To m_RangeDepends.Length - 1
            Dim depend As CProcessDepend = m_RangeDepends.Item(i)
            If depend Is Nothing Then Return CInvalidDepend.Exemplar

            depend = depend.Resolve(Me)
            If Not depend.IsValid Then Return depend

            astrRanges(i) = depend.Value.ToAnsiString
        Next i

        Dim strRanges As String = String.Join(",", astrRanges)
        Return New CConstValueDepend(strRanges)
    End Function
#End Region

#Region " Properties parser "
    ''' <summary>
    ''' Tries the forms of the range text in a fixed order. A Range.Min or Range.Max property
    ''' becomes a single limit depend. Otherwise the text is tried as a range function, then as a
    ''' literal range, then as a comma-separated list in which every item must parse. The list is
    ''' stored only when the whole call succeeds.
    ''' </summary>
    Public Function Parse(ByVal aParser As CZenvitecDependParser, ByVal astrRange As String, ByVal astrProperty As String) As Boolean
        Dim depends As CProcessDependArray = Nothing
        If CParamRangeLimDepend.IsRangeProperty(astrProperty) Then
            Dim depend As New CParamRangeLimDepend(m_ProcessTag)
            If Not depend.Parse(aParser, astrRange, astrProperty) Then Return False
            depends = New CProcessDependArray(1)
            depends(0) = depend
        Else
            Dim depend As New CParamRangeDepend(m_ProcessTag)
            If depend.ParseFunc(aParser, astrRange, astrProperty) Then
                depends = New CProcessDependArray(1)
                depends(0) = depend
            ElseIf depend.Parse(astrRange) Then
                depends = New CProcessDependArray(1)
                depends(0) = depend
            Else
                ' rechercher avec la virgule
                Dim astrRanges() As String = astrRange.Split(",")
                depends = New CProcessDependArray(astrRanges.Length)
                For i As Integer = 0 To astrRanges.Length - 1
                    depend = New CParamRangeDepend(m_ProcessTag)
                    If Not depend.Parse(aParser, astrRanges(i), astrProperty) Then Return False
                    depends(i) = depend
                Next
            End If
        End If

        m_RangeDepends = depends
        Return True
    End Function
#End Region

#Region " Class property access "
    Public ReadOnly Property SingleDepend() As CProcessDepend
        Get
            Return m_RangeDepends.DependIfSingle(Me)
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return String.Format("[PRL]{0}.Range", m_ProcessTag.Name)
        End Get
    End Property
#End Region

#Region " ICloneSource [read only] "
    Public Overrides Function SelfClone( _
              ByVal aProvider As ICloneProvider _
          ) As ICloneSource

        Return New CParamRangeDepends(Me, aProvider)
    End Function
#End Region

#Region " Class property access "
    ''' <summary>
    ''' Same as in CParamRangeDepend, but applied to the joined list string.
    ''' </summary>
    Public ReadOnly Property Range() As CProcessRange Implements IParamRangeDepend.Range
        Get
            Dim strRange As CProcessDepend = Resolve(Me)
            Return CProcessRange.Parse(strRange.ValueIfString, m_ProcessTag.DataType)
        End Get
    End Property

    Private ReadOnly Property Name1() As String Implements IParamRangeDepend.Name
        Get
            Return Name
        End Get
    End Property

    Public Function IParamRangeDepend_SelfClone(ByVal aProvider As ICloneProvider) As IParamRangeDepend Implements IParamRangeDepend.SelfClone
        Return New CParamRangeDepends(Me, aProvider)
    End Function
#End Region

End Class

''' <summary>
''' Gives the absolute minimum or maximum of a parameter's range, chosen by whether it was parsed
''' for Range.Min or Range.Max, and offers that value as a function argument.
''' </summary>
Public Class CParamRangeLimDepend
    Inherits CProcessTagDepend
    Implements IPrivateFunctionArg

#Region " Attributes "
    ''' <summary>
    ''' The range whose limit is read. Only the parser-based Parse sets it.
    ''' </summary>
    Private m_Depend As IParamRangeDepend = Nothing
    ''' <summary>
    ''' True for Range.Min, False for Range.Max.
    ''' </summary>
    Private m_bIsMin As Boolean = True
#End Region

#Region " Construction "
    'Constructeur par défaut
    Public Sub New(ByVal aParam As CProcessTag)
        MyBase.New(aParam)
    End Sub


    'Constructeur de copie
    Protected Sub New( _
         ByVal aDepend As CParamRangeLimDepend, _
         ByVal aProvider As ICloneProvider _
     )

        MyBase.New(aDepend, aProvider)
        m_Depend = aDepend.m_Depend.SelfClone(aProvider)
        m_bIsMin = aDepend.m_bIsMin
    End Sub
#End Region

#Region " Overriden services "
    ''' <summary>
    ''' Reads the range again on each call, so the limit follows the current min and max depends.
    ''' For a range of 0..100 it returns 0 as min and 100 as max.
    ''' </summary>
    Protected Overrides Function GetValue(ByVal argValues() As CProcessValue) As CProcessValue
        Dim range As CProcessRange = m_Depend.Range
        If m_bIsMin Then
            Return range.AbsoluteMin
        Else
            Return range.AbsoluteMax
        End If
    End Function

    Public Shared Function IsRangeProperty(ByVal astrProperty As String) As Boolean
        If astrProperty = CParamRangeDepend.RANGEMIN Then Return True
        If astrProperty = CParamRangeDepend.RANGEMAX Then Return True
        Return False
    End Function
#End Region

#Region " Properties parser "
    Public Function Parse(ByVal aParser As CZenvitecDependParser, ByVal astrRange As String, ByVal astrProperty As String) As Boolean
        ' Parses the text as the parameter's whole "Range" property, so the tag must be a
        ' CParameter. Any result that is not a range depend fails.
        Dim dep As CProcessDepend = aParser.ParseRange(CType(m_ProcessTag, CParameter), astrRange, "Range")
        If Not TypeOf dep Is IParamRangeDepend Then Return False

        m_Depend = dep
        m_bIsMin = (astrProperty = CParamRangeDepend.RANGEMIN)
        ' Any property name other than the two limits fails, though m_Depend has already been set
        ' by then.
        If m_bIsMin = False AndAlso astrProperty <> CParamRangeDepend.RANGEMAX Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Sets only the limit flag and leaves m_Depend unchanged.
    ''' </summary>
    Public Function Parse(ByVal astrProperty As String) As Boolean
        m_bIsMin = (astrProperty = CParamRangeDepend.RANGEMIN)
        If m_bIsMin = False AndAlso astrProperty <> CParamRangeDepend.RANGEMAX Then Return False

        Return True
    End Function
#End Region

#Region " Class property access "
    Public Overrides ReadOnly Property Name() As String
        Get
            Dim strAttr As String
            If m_bIsMin Then strAttr = "Min" Else strAttr = "Max"
            ' For a single range of parameter P, this gives "[PR]P.Range.Min".
            Return String.Format("{0}.{1}", m_Depend.Name, strAttr)
        End Get
    End Property
#End Region

#Region " ICloneSource [read only] "
    Public Overrides Function SelfClone( _
              ByVal aProvider As ICloneProvider _
          ) As ICloneSource

        Return New CParamRangeLimDepend(Me, aProvider)
    End Function
#End Region

#Region " IPrivateFunctionArg implementation "
    ''' <summary>
    ''' Evaluates the limit when the argument is requested and wraps the value in a constant
    ''' argument.
    ''' </summary>
    Public ReadOnly Property FuncArgument() As IFunctionArgumentEx Implements IPrivateFunctionArg.FuncArgument
        Get
            Dim value As CProcessValue = GetValue()
            Return New CValueArgument(value)
        End Get
    End Property

    ''' <summary>
    ''' No dependence table and no parameters are reported for this argument.
    ''' </summary>
    Public ReadOnly Property Dependences() As CProcessDependTable _
    Implements IPrivateFunctionArg.Dependences
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Parameters() As CParameter() _
    Implements IPrivateFunctionArg.Parameters
        Get
            Return Nothing
        End Get
    End Property

#End Region

End Class

''' <summary>
''' Ties a fixed depend to a named property of a parameter. Resolving it yields that depend
''' unchanged, or the invalid exemplar when none was given.
''' </summary>
Public Class CParamPropDepend
    Inherits CProcessTagDepend

#Region " Attributes "
    Private m_strProperty As String = String.Empty
    Private m_Depend As CProcessDepend = Nothing
#End Region

#Region " Construction "
    'Constructeur par défaut
    Public Sub New( _
    ByVal astrProperty As String, ByVal aParam As CParameter, ByVal aDepend As CProcessDepend)
        MyBase.New(aParam)
        m_strProperty = astrProperty
        m_Depend = aDepend
    End Sub


    'Constructeur de copie
    Protected Sub New( _
         ByVal aDepend As CParamPropDepend, _
         ByVal aProvider As ICloneProvider _
     )

        MyBase.New(aDepend, aProvider)
        m_strProperty = aDepend.m_strProperty
        m_Depend = CCloneDependProvider.SelfCloneOf(aProvider, aDepend.m_Depend)
    End Sub
#End Region

#Region " Overriden services "
    Protected Overrides Function GetDepend(ByVal aPrecDepend As CProcessDepend) As CProcessDepend
        If m_Depend Is Nothing Then Return CInvalidDepend.Exemplar
        Return m_Depend
    End Function
#End Region

#Region " Class property access "
    Public Overrides ReadOnly Property Name() As String
        Get
            ' For parameter P and property Label, this gives "[Property]P.Label".
            Return String.Format("[Property]{0}.{1}", m_ProcessTag.Name, m_strProperty)
        End Get
    End Property
#End Region

#Region " ICloneSource [read only] "
    Public Overrides Function SelfClone( _
              ByVal aProvider As ICloneProvider _
          ) As ICloneSource

        Return New CParamPropDepend(Me, aProvider)
    End Function
#End Region

End Class
