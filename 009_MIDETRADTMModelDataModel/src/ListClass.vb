' Binds a parameter to a lookup table whose rows pair a raw value column with a label column, so
' the parameter can be shown and entered by label. The conversion depend holds the two column
' names as "value,label". AttachTable turns them into column indexes, and GetDepend, Format,
' Parse, GetRawDispValues and ValueIconIndex all read rows through those indexes. The table is
' either attached up front or parsed on first use, through a parse provider, from the name held by
' the edit depend. CParamListDependClass re-checks that name on each call and takes the matching
' table from a name-keyed set of preloaded tables, parsing it only when it is absent.
#Region "Imports directives"
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel
Imports LANTAVIA.Libraries.EventLog
#End Region

Public Class CParamListClass
    Inherits CParameterClass

#Region " Constants "
    ''' <summary>
    ''' Supplies parsers for tables loaded on demand. When it is Nothing, no table is parsed on
    ''' demand.
    ''' </summary>
    Protected m_ParseProvider As IDependParseProvider = Nothing
    ''' <summary>
    ''' Table of value/label rows. It stays Nothing until AttachTable succeeds, and until then every
    ''' lookup gives an invalid, empty or failing result.
    ''' </summary>
    Protected m_DependTable As CZenvitecDependTable = Nothing
    ''' <summary>
    ''' Column indexes into m_DependTable. AttachTable sets them together with the table, and they
    ''' only have meaning while that table is attached.
    ''' </summary>
    Protected m_ValueCol As Integer = 0
    Protected m_LabelCol As Integer = 0
#End Region

#Region " Construction "
    Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aEdit As CProcessDepend, ByVal aConv As CProcessDepend)
        MyBase.New(aParam, astrProperty, aEdit, aConv)
    End Sub

    ''' <summary>
    ''' Used by subclasses that need to parse their table on demand.
    ''' </summary>
    Protected Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aEdit As CProcessDepend, ByVal aConv As CProcessDepend, ByVal aParser As IDependParseProvider)
        MyBase.New(aParam, astrProperty, aEdit, aConv)
        m_ParseProvider = aParser
    End Sub

    'Constructeur de copie
    Protected Sub New( _
         ByVal aDepend As CParamListClass, _
         ByVal aProvider As ICloneProvider _
     )

        ' The parse provider and the table are cloned through the clone provider. The column
        ' indexes are plain integers and are copied as they are.
        MyBase.New(aDepend, aProvider)
        m_ParseProvider = CCloneProxy.SelfCloneOf( _
            aProvider, aDepend.m_ParseProvider _
        )
        m_DependTable = CCloneDependTableProvider.SelfCloneOf( _
            aProvider, aDepend.m_DependTable _
        )
        m_ValueCol = aDepend.m_ValueCol
        m_LabelCol = aDepend.m_LabelCol
    End Sub
#End Region

#Region " Attributes "
    ''' <summary>
    ''' Resolves both column names to indexes and stores the table and indexes only when both
    ''' columns exist. Each missing column is traced on its own, so a table lacking both gives two
    ''' errors. On failure the table attached before stays in place.
    ''' </summary>
    Protected Function AttachTable( _
         ByVal aDependTable As CZenvitecDependTable, _
         ByVal astrValueCol As String, _
         ByVal astrLabelCol As String _
     ) As Boolean

        Dim vcol As Integer = aDependTable.GetColIndex(astrValueCol)
        Dim lcol As Integer = aDependTable.GetColIndex(astrLabelCol)
        If vcol = -1 Then _
            CTraceLog.TraceError("Column {0} not defined in table {1}", _
            astrValueCol, aDependTable.Name)
        If lcol = -1 Then _
            CTraceLog.TraceError("Column {0} not defined in table {1}", _
            astrLabelCol, aDependTable.Name)
        If vcol = -1 OrElse lcol = -1 Then Return False

        m_DependTable = aDependTable
        m_ValueCol = vcol
        m_LabelCol = lcol
        Return True
    End Function

    ''' <summary>
    ''' Asks the provider for a parser, parses the named table, and hands the parser back through
    ''' Completed even if ParseTable throws. Returns Nothing when there is no provider.
    ''' </summary>
    Protected Function JitParse(ByVal astrTableName As String) As CZenvitecDependTable
        If m_ParseProvider Is Nothing Then Return Nothing
        Dim parser As CZenvitecDependParser = m_ParseProvider.Create()
        Try
            JitParse = parser.ParseTable(astrTableName, String.Empty, True)
        Finally
            m_ParseProvider.Completed(parser)
        End Try
    End Function

    ''' <summary>
    ''' Fills the caller's arrays from index 0 with the rows whose raw value lies in aRange, and
    ''' returns how many rows were kept. Both arrays must already hold at least RowCount slots,
    ''' since each kept row goes into the next free rank. Example: rows with values 1, 5 and 9 and
    ''' the range 1..5 fill slots 0 and 1 and return 2.
    ''' </summary>
    Protected Overridable Function GetSelectTable( _
        ByVal aRange As CProcessRange, _
        ByRef aRawValues() As CProcessValue, _
        ByRef aDisplayValues() As CProcessDepend) As Integer

        If m_DependTable Is Nothing Then Return 0

        Dim rank As Integer = 0
        For iRow As Integer = 0 To m_DependTable.RowCount - 1
            Dim depVal As CProcessDepend = m_DependTable.GetDepend(iRow, m_ValueCol)
            Dim val As CProcessValue = depVal.Value
            If aRange.IsBetween(val) Then
                aRawValues(rank) = val
                aDisplayValues(rank) = m_DependTable.GetDepend(iRow, m_LabelCol)
                rank += 1
            End If
        Next iRow

        Return rank
    End Function

#End Region

#Region " Overriden services "
    Protected Overrides Function GetDepend(ByVal aPrecDepend As CProcessDepend) As CProcessDepend
        ' Lazy load: the edit depend's string names the table, and Attach reads the column names
        ' from the conversion depend. A failed parse or attach leaves m_DependTable as Nothing, so
        ' the next call tries again.
        If m_DependTable Is Nothing AndAlso Not m_ParseProvider Is Nothing Then
            Dim strTableName As String = m_EditDepend.ValueIfString
            Dim parsedTable As CZenvitecDependTable = JitParse(strTableName)
            If Not parsedTable Is Nothing Then Me.Attach(parsedTable)
        End If

        If m_DependTable Is Nothing Then Return CInvalidDepend.Exemplar

        ' Tables flagged as view property tables get their view properties resolved for the
        ' current value before the row is looked up.
        If m_DependTable.IsViewProperty Then _
           ResolveViewProperties()
        ' Looks up the row by the tag's current value in the value column and returns the depend
        ' from its label column.
        Return m_DependTable.GetDepend(m_ProcessTag.Value, m_ValueCol, m_LabelCol)
    End Function

    Protected Overrides ReadOnly Property ClassName() As String
        Get
            Return "PARAMLIST"
        End Get
    End Property
#End Region

#Region " Cast Operation "

    ''' <summary>
    ''' Returns Nothing, not an exception, when aDepend is neither this class nor a subclass of it.
    ''' </summary>
    Public Shared Shadows Function [TryCast]( _
        ByVal aDepend As CProcessDepend _
    ) As CParamListClass

        If Not TypeOf aDepend Is CParamListClass Then Return Nothing
        Return CType(aDepend, CParamListClass)
    End Function
#End Region

#Region " Class properties access "
    Public WriteOnly Property Provider() As IDependParseProvider
        Set(ByVal value As IDependParseProvider)
            m_ParseProvider = value
        End Set
    End Property

    ''' <summary>
    ''' Maps a raw value to its label by comparing string forms with the rows allowed by the
    ''' parameter's range. The first match wins. A value outside the range, or one missing from the
    ''' table, gives an empty string.
    ''' </summary>
    Public Overrides Function Format(ByVal aValue As CProcessValue, ByVal aParameter As CParameter) As String
        Dim valueList() As CProcessValue = Nothing
        Dim labelList() As String = Nothing
        If GetRawDispValues(aParameter.Range, valueList, labelList) Then
            Dim astrValue As String = aValue.ToString
            For i As Integer = 0 To valueList.Length - 1
                If valueList(i).ToString = astrValue Then Return labelList(i)
            Next
        End If

        Return String.Empty
    End Function


    Public Overrides Function Format(ByVal aParameter As CParameter) As String
        Return Me.Value.ToString
    End Function

    ''' <summary>
    ''' Reverse of Format: finds the first row in range whose label equals astrValue and converts
    ''' that row's raw value to the parameter's data type. An unknown label gives
    ''' CProcessValue.Empty.
    ''' </summary>
    Public Overrides Function Parse(ByVal astrValue As String, ByVal aParameter As CParameter) As CProcessValue
        Dim valueList() As CProcessValue = Nothing
        Dim labelList() As String = Nothing
        If GetRawDispValues(aParameter.Range, valueList, labelList) Then
            For i As Integer = 0 To valueList.Length - 1
                If astrValue <> labelList(i) Then Continue For

                Parse = New CProcessValue(aParameter.DataType)
                Parse.SetConvertValue(valueList(i))
                Return Parse
            Next
        End If

        Return CProcessValue.Empty
    End Function

    ''' <summary>
    ''' Works on scratch arrays of full table size, because the number of matching rows is only
    ''' known after GetSelectTable. It then copies the kept rows into arrays of exact length and
    ''' turns each label depend into text. False means there is no table or no row in range, and the
    ''' out arrays are then left untouched.
    ''' </summary>
    Public Overrides Function GetRawDispValues( _
        ByVal aRange As CProcessRange, _
        ByRef aRawValues() As CProcessValue, _
        ByRef aDisplayValues() As String) As Boolean

        If m_DependTable Is Nothing Then Return False

        Dim valueList(0 To m_DependTable.RowCount - 1) As CProcessValue
        Dim displayList(0 To m_DependTable.RowCount - 1) As CProcessDepend

        Dim selRows As Integer = GetSelectTable(aRange, valueList, displayList)
        If selRows <= 0 Then Return False

        ReDim aRawValues(0 To selRows - 1)
        ReDim aDisplayValues(0 To selRows - 1)
        For iRow As Integer = 0 To selRows - 1
            aRawValues(iRow) = valueList(iRow)
            aDisplayValues(iRow) = displayList(iRow).Value.ToString
        Next iRow
        Return True
    End Function

    ''' <summary>
    ''' Icon index for the current value, read from an optional column literally named ICON. It is
    ''' -1 when there is no table, no such column, or the cell resolves to the invalid exemplar.
    ''' </summary>
    Public Overrides ReadOnly Property ValueIconIndex() As Integer
        Get
            If m_DependTable Is Nothing Then Return -1
            Dim iIcon As Integer = m_DependTable.GetColIndex("ICON")
            If iIcon < 0 Then Return -1
            Dim icondep As CProcessDepend = m_DependTable.GetDepend( _
                m_ProcessTag.Value, m_ValueCol, iIcon)
            icondep = icondep.Resolve(Nothing)
            If icondep Is CInvalidDepend.Exemplar Then Return -1
            ' Passing the property name ByRef writes the converted cell straight into the
            ' property's return value.
            icondep.Value.GetConvertValue(ValueIconIndex)
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when there is no table or the table has no view properties.
    ''' </summary>
    Public Overrides Function ResolveViewProperties() As Integer
        If m_DependTable Is Nothing OrElse Not m_DependTable.IsViewProperty _
        Then Return 0
        Return m_DependTable.ResolveViewProperties(m_ProcessTag.Value, m_ValueCol)
    End Function
#End Region

#Region " ICloneSource [read only] "
    Public Overrides Function SelfClone( _
              ByVal aProvider As ICloneProvider _
          ) As ICloneSource

        Return New CParamListClass(Me, aProvider)
    End Function
#End Region

#Region " Conversion property "
    ''' <summary>
    ''' Reads the column names from the conversion depend, which must split on commas into exactly
    ''' two parts, such as "CODE,TEXT". Any other count is rejected before any column lookup. The
    ''' parts are not trimmed, so spaces around the comma become part of the names.
    ''' </summary>
    Public Overridable Function Attach(ByVal aDependTable As CZenvitecDependTable) As Boolean
        Dim strConv As String = m_ConvDepend.ValueIfString
        Dim sep() As String
        sep = strConv.Split(","c)
        If sep.Length <> 2 Then Return False

        Return AttachTable(aDependTable, sep(0), sep(1))
    End Function

#End Region

End Class

Public Class CParamListDependClass
    Inherits CParamListClass
    ''' <summary>
    ''' Preloaded tables keyed by table name. They are searched before any table is parsed.
    ''' </summary>
    Private m_DependTables As Hashtable = Nothing

#Region " Attributes "
    Public Sub New(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aEdit As CProcessDepend, ByVal aConv As CProcessDepend, ByVal aLabelTables As Hashtable, ByVal aParser As IDependParseProvider)
        MyBase.New(aParam, astrProperty, aEdit, aConv, aParser)
        m_DependTables = aLabelTables
    End Sub

    Protected Sub New(ByVal aDepend As CParamListDependClass, ByVal aProvider As ICloneProvider)
        MyBase.New(aDepend, aProvider)
        m_DependTables = CCloneDependHashtableProvider.SelfCloneOf(aProvider, aDepend.m_DependTables)
    End Sub

    ''' <summary>
    ''' Keeps the attached table in line with the table name in the edit depend and the column names
    ''' in the conversion depend. A new name takes the table from m_DependTables, or parses it when
    ''' it is missing there. With the same name, the table is only reattached when the attached
    ''' columns no longer carry the configured names. Example: with columns CODE,TEXT attached and
    ''' the conversion changed to CODE,LABEL, the column check fails and AttachTable runs again on
    ''' the same table.
    ''' </summary>
    Private Function ResolveDependTable() As Boolean

        Dim strTable As String = m_EditDepend.ValueIfString

        ' An empty name fails the call even when a table is already attached.
        If strTable = String.Empty Then Return False

        'rechercher la table 
        Dim strConv As String = m_ConvDepend.ValueIfString
        Dim sep() As String
        sep = strConv.Split(","c)
        If sep.Length <> 2 Then Return False

        ' Tables are compared by Name only, so two tables with the same name count as the same
        ' table.
        Dim bLoadTable As Boolean = (m_DependTable Is Nothing) OrElse m_DependTable.Name <> strTable
        Dim dependTable As CZenvitecDependTable = m_DependTable

        If bLoadTable Then
            dependTable = CType(m_DependTables(strTable), CZenvitecDependTable)
            If dependTable Is Nothing Then
                dependTable = JitParse(strTable)
            End If
        Else
            bLoadTable = m_DependTable.GetColName(m_ValueCol) <> sep(0) _
                OrElse m_DependTable.GetColName(m_LabelCol) <> sep(1)
        End If

        If dependTable Is Nothing Then Return False
        If bLoadTable AndAlso Not AttachTable(dependTable, sep(0), sep(1)) Then Return False
        Return True
    End Function

    Protected Overrides Function GetDepend(ByVal aPrecDepend As CProcessDepend) As CProcessDepend
        If Not ResolveDependTable() Then Return CInvalidDepend.Exemplar
        Return MyBase.GetDepend(aPrecDepend)
    End Function

    ''' <summary>
    ''' Reports success without attaching anything, so the table is bound only through
    ''' ResolveDependTable.
    ''' </summary>
    Public Overrides Function Attach(ByVal aDependTable As CZenvitecDependTable) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Each public entry point re-resolves the table first, so a new table name in the edit depend
    ''' takes effect on the next call.
    ''' </summary>
    Public Overrides Function GetRawDispValues(ByVal aRange As CProcessRange, ByRef aValueList() As CProcessValue, ByRef aLabelList() As String) As Boolean
        If Not ResolveDependTable() Then Return False
        Return MyBase.GetRawDispValues(aRange, aValueList, aLabelList)
    End Function

    Public Overrides ReadOnly Property ValueIconIndex() As Integer
        Get
            If Not ResolveDependTable() Then Return -1
            Return MyBase.ValueIconIndex
        End Get
    End Property

    Public Overrides Function ResolveViewProperties() As Integer
        If Not ResolveDependTable() Then Return 0
        Return MyBase.ResolveViewProperties()
    End Function

    Public Overrides Function SelfClone(ByVal aProvider As ICloneProvider) As ICloneSource
        Return New CParamListDependClass(Me, aProvider)
    End Function
#End Region
End Class
