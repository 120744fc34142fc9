' Reads parameter definitions: one row per parameter with name, class, range, unit, edit format
' and read/edit/write hooks. Opening by the PARAMETER type goes through the version-dependent
' lookup, and other names open directly. Static helpers classify a class string (list, string,
' value) and parse string length and value precision from it. PrepareRangeToParse rewrites a range
' into comma-separated form before parsing. GetParamTableFromTreeTable limits a parameter table to
' the IDs that a tree table references.
Imports LANTAVIA.Libraries.ProcessModel
Imports LANTAVIA.Libraries.VirtDatabase

Public Class CZenvitecParameterTable
    Inherits CZenvitecVerDependTable

    Public Const SHORTNAME As String = "ShortName"
    Public Const SHORTNAMED As String = "ShortNameD"
    Public Const COMMENTD As String = "CommentD"
    Public Const UNIT As String = "Unit"
    Public Const UNITD As String = "UnitD"
    Public Const [DEFAULT] As String = "Default"
    Public Const [CLASS] As String = "Class"
    Public Const CONVERSION As String = "Conversion"
    Public Const EDIT As String = "Edit"
    Public Const CVALUE As String = "VALUE"
    Public Const CSTRING As String = "STRING"
    Public Const CCOMBOBOX As String = "COMBOBOX"
    Public Const CTOGGLE As String = "TOGGLE"
    Public Const CACTION As String = "ACTION"
    Public Const CBITLIST As String = "BITLIST"
    ''' <summary>
    ''' FORMAT names the same "Edit" column as EDIT; GetFormat reads that column.
    ''' </summary>
    Public Const FORMAT As String = "Edit"
    Public Const FORMATKEY As String = "%"

#Region "value type"
    ''' <summary>
    ''' Names that Open treats as types rather than table names; only PARAMETER is listed.
    ''' </summary>
    Private Shared m_gVersionTypes As String() = {CZenvitecTable.PARAMETER}
#End Region

#Region "columns"
    ''' <summary>
    ''' Explicit column types used through DataTypeTable; columns not listed here, such as
    ''' ShortName, Class and Edit, get no entry.
    ''' </summary>
    Private Shared m_gColumnTypes As CZenvitecTable.TItem() = _
    {New CZenvitecTable.TItem(CZenvitecTable.NAME, TypeCode.String), _
    New CZenvitecTable.TItem(CZenvitecVerDependTable.COMMENT, TypeCode.String), _
    New CZenvitecTable.TItem([DEFAULT], TypeCode.String), _
    New CZenvitecTable.TItem(CZenvitecTable.RANGE, TypeCode.String), _
    New CZenvitecTable.TItem(UNIT, TypeCode.String), _
    New CZenvitecTable.TItem(PREEDIT, TypeCode.Boolean), _
    New CZenvitecTable.TItem(POSTEDIT, TypeCode.Boolean), _
    New CZenvitecTable.TItem(PREREAD, TypeCode.Boolean), _
    New CZenvitecTable.TItem(POSTREAD, TypeCode.Boolean), _
    New CZenvitecTable.TItem(PREWRITE, TypeCode.Boolean), _
    New CZenvitecTable.TItem(POSTWRITE, TypeCode.Boolean), _
    New CZenvitecTable.TItem(CONVERSION, TypeCode.String)}

#End Region

    ''' <summary>
    ''' These constants are compile-time values, so their use in m_gColumnTypes above does not
    ''' depend on declaration order.
    ''' </summary>
    Public Const STATE As String = "State"
    Public Const PREREAD As String = "PreRead"
    Public Const PREEDIT As String = "PreEdit"
    Public Const PREWRITE As String = "PreWrite"
    Public Const POSTREAD As String = "PostRead"
    Public Const POSTEDIT As String = "PostEdit"
    Public Const POSTWRITE As String = "PostWrite"

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Wraps an existing data table, which lets Select return its result as a
    ''' CZenvitecParameterTable.
    ''' </summary>
    Protected Sub New(ByVal aTable As IXRIRIO.TurboDataSet.CTurboDataTable)
        MyBase.New(aTable)
    End Sub

    ''' <summary>
    ''' Takes the tree rows whose "From Table" is PARAMETER and reduces them to the "Item ID"
    ''' column. When the counts match, the parameter table is returned unchanged. Otherwise the IDs
    ''' are joined with the parameter table on Item ID = ID, renamed to ID and sorted. A matching
    ''' count is taken as one tree reference per parameter row without comparing IDs.
    ''' </summary>
    Protected Overloads Shared Function GetParamTableFromTreeTable(ByVal aTreeTable As CZenvitecTable, ByVal aParamTable As CZenvitecTable) As CDatabaseTable
        Dim aTable As CDatabaseTable
        Dim aSelectCondition As New CSelectEqual("From Table", CZenvitecTable.PARAMETER)
        Dim aTreeTable2 As CDatabaseTable = aTreeTable.Select(aSelectCondition, "Item ID")
        aTreeTable2 = aTreeTable2.Select(New String() {"Item ID"}, "Item ID", True)
        If aParamTable.RowCount = aTreeTable2.RowCount Then Return aParamTable
        aTable = aTreeTable2.Join(aParamTable, "Item ID", CZenvitecTable.ID)
        aTable.RenameColName("Item ID", CZenvitecTable.ID)
        aTable.Sort(CZenvitecTable.ID, ISortAndSearch.eSort.Insert_User)
        Return aTable
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no version table, when astrBlock's main type is not PARAMETER,
    ''' or when the block fails to open.
    ''' </summary>
    Protected Overloads Shared Function GetParamTableFromTreeTable(ByVal aDatabase As CZenvitecDatabase, ByVal aTreeTable As CZenvitecTable, ByVal astrBlock As String) As CDatabaseTable
        Dim aVersionTable As CZenvitecVersionTable = aDatabase.GetThisVersionTable
        If aVersionTable Is Nothing Then Return Nothing
        Dim strBlock As String = aVersionTable.GetMainTypeOfTableName(astrBlock)
        If strBlock <> CZenvitecTable.PARAMETER Then Return Nothing
        Dim aParamTable As New CZenvitecParameterTable
        If Not aParamTable.Open(aDatabase, astrBlock) Then Return Nothing
        Return GetParamTableFromTreeTable(aTreeTable, aParamTable)
    End Function

    Protected Overrides ReadOnly Property DataTypeTable() As CZenvitecTable.TItem()
        Get
            Return m_gColumnTypes
        End Get
    End Property

    ''' <summary>
    ''' Has no body, so it returns False, the Boolean default, without reading aTable.
    ''' </summary>
    Protected Overloads Overrides Function CreateFrom(ByVal aTable As CDatabaseTable) As Boolean
    End Function

#Region "value"
    ''' <summary>
    ''' Exact matches only, so "COMBOBOX " or "combobox" is not a list class.
    ''' </summary>
    Public Overloads Shared Function IsListClass(ByVal astrClass As String) As Boolean
        Return astrClass = CCOMBOBOX OrElse astrClass = CTOGGLE
    End Function

    ''' <summary>
    ''' STRING is matched as a prefix, so "STRING[32]" counts, while ACTION must match exactly.
    ''' </summary>
    Public Overloads Shared Function IsStringClass(ByVal astrClass As String) As Boolean
        Return astrClass.StartsWith(CSTRING) OrElse astrClass = CACTION
    End Function

    Public Overloads Shared Function IsValueClass(ByVal astrClass As String) As Boolean
        Return astrClass = CVALUE
    End Function

    ''' <summary>
    ''' Returns 0 for plain "STRING", the bracketed number for forms like "STRING[32]" or "STRING
    ''' [32]", and -1 otherwise. For "STRING[32]", iPos becomes 7 and iPosEnd 9, so "32" is parsed.
    ''' "STRINGX[3]", "STRING[]", "STRING[ab]" and any non-STRING class give -1.
    ''' </summary>
    Public Shared Function ParseStringPrecision(ByVal astrDefinition As String) As Integer
        If Not astrDefinition.StartsWith(CSTRING) Then Return -1
        If astrDefinition.Length = CSTRING.Length Then Return 0
        Dim iPos As Integer = astrDefinition.IndexOf("[")
        If iPos = -1 Then Return -1
        If astrDefinition.Substring(0, iPos).Trim <> CSTRING Then Return -1
        iPos += 1
        Dim iPosEnd As Integer = astrDefinition.LastIndexOf("]")
        If iPosEnd = -1 OrElse iPosEnd <= iPos Then Return -1
        Try
            Return Integer.Parse(astrDefinition.Substring(iPos, iPosEnd - iPos))
        Catch ex As Exception
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' The text after the last comma is the precision and the part before it becomes astrFormat.
    ''' For example, "%.2f,0.01" gives "%.2f" and 0.01. With no comma, astrFormat is the whole
    ''' definition and the result is 0. An unparsable tail gives -1 but still truncates astrFormat.
    ''' Double.Parse uses the current culture's decimal separator.
    ''' </summary>
    Public Shared Function ParseValuePrecision(ByVal astrDefinition As String, ByRef astrFormat As String) As Double
        astrFormat = astrDefinition
        Dim iPos As Integer = astrDefinition.LastIndexOf(","c)
        If iPos = -1 Then Return 0
        astrFormat = astrDefinition.Substring(0, iPos)
        Dim strPrecision As String = astrDefinition.Substring(iPos + 1)
        Try
            Return Double.Parse(strPrecision)
        Catch ex As Exception
        End Try
        Return -1
    End Function

#End Region

#Region "prepare parsing"
    ''' <summary>
    ''' An empty range or "#NDEF#" gives an empty string, and for non-STRING classes only spaces are
    ''' removed. For string classes, separator commas are trimmed, and a trailing "," item is added
    ''' when any were cut. Every bound then gets a comma between each of its characters. For
    ''' example, "ab..cd" gives "a,b..c,d", and "ab,,," gives "a,b,,".
    ''' </summary>
    Public Shared Function PrepareRangeToParse(ByVal astrRange As String, _
                                               ByVal astrClass As String) As String
        If astrRange = String.Empty OrElse astrRange = "#NDEF#" Then Return String.Empty
        astrRange = astrRange.Replace(" ", "")
        If astrClass.StartsWith(CSTRING) = False Then Return astrRange

        Dim strRange As String = astrRange.Replace(",,,", "")
        If strRange.StartsWith(",,") Then strRange = strRange.Substring(2)
        If strRange.EndsWith(",,") Then strRange = strRange.Substring(0, strRange.Length - 2)
        If strRange.StartsWith(",") Then strRange = strRange.Substring(1)
        If strRange.EndsWith(",") Then strRange = strRange.Substring(0, strRange.Length - 1)
        ' A changed length means commas were removed. The appended comma makes Split yield a last
        ' item, which is then replaced by a literal ",".
        Dim bAddcomma As Boolean = strRange.Length <> astrRange.Length : If bAddcomma Then strRange += ","
        Dim astrRangeItems As String() = strRange.Split(","c)
        If bAddcomma Then astrRangeItems(astrRangeItems.Length - 1) = ","
        Dim strItem As String
        Dim n As Integer
        Dim astrRangeItem As String()
        For iRange As Integer = 0 To astrRangeItems.Length - 1
            strItem = astrRangeItems(iRange).Replace("..", " ")
            astrRangeItem = strItem.Split(" "c)
            For iItem As Integer = 0 To astrRangeItem.Length - 1
                ' Inserting from the end backwards keeps the earlier positions valid, e.g. "abc"
                ' becomes "ab,c" and then "a,b,c".
                For n = astrRangeItem(iItem).Length - 1 To 1 Step -1
                    astrRangeItem(iItem) = astrRangeItem(iItem).Insert(n, ",")
                Next
            Next
            astrRangeItems(iRange) = Strings.Join(astrRangeItem, "..")
        Next
        Return Strings.Join(astrRangeItems, ",")
    End Function

#End Region

#Region "create, open, close"
    ''' <summary>
    ''' PARAMETER opens by type through the version table; any other name opens that table directly.
    ''' </summary>
    Public Overrides Function Open(ByVal aDatabase As CZenvitecDatabase, ByVal astrNameOrType As String) As Boolean
        If Array.IndexOf(m_gVersionTypes, astrNameOrType) <> -1 Then Return OpenTypeOf(aDatabase, astrNameOrType)
        Return MyBase.Open(aDatabase, astrNameOrType)
    End Function

    Public Overrides Function Open(ByVal aModelDatabase As CModelDatabase, ByVal astrNameOrType As String) As Boolean
        If Array.IndexOf(m_gVersionTypes, astrNameOrType) <> -1 Then Return OpenTypeOf(aModelDatabase, astrNameOrType)
        Return MyBase.Open(aModelDatabase, astrNameOrType)
    End Function

    Public Overloads Function Open(ByVal aDatabase As CZenvitecDatabase) As Boolean
        Return OpenTypeOf(aDatabase, CZenvitecTable.PARAMETER)
    End Function

    Public Overloads Function Open(ByVal aModelDatabase As CModelDatabase) As Boolean
        Return OpenTypeOf(aModelDatabase, CZenvitecTable.PARAMETER)
    End Function
#End Region

#Region "indexer"
    ''' <summary>
    ''' Shadows the base Select, so callers typed as CZenvitecParameterTable get the selected rows
    ''' back with parameter accessors.
    ''' </summary>
    Public Shadows Function [Select](ByVal anRowList As Integer()) As CZenvitecParameterTable
        Dim aParameterTable As CZenvitecTable = MyBase.Select(anRowList)
        Return New CZenvitecParameterTable(aParameterTable.TurboDataTable)
    End Function

#End Region

#Region "default properties"
    ''' <summary>
    ''' Returns every column name of the opened table, not just the typed ones in m_gColumnTypes.
    ''' </summary>
    Public ReadOnly Property Properties() As String()
        Get
            Return ColumnNames
        End Get
    End Property

    ''' <summary>
    ''' Each getter below returns one named column of the given row as a string.
    ''' </summary>
    Public Function GetShortName(ByVal anRow As Integer) As String
        Return GetItemString(anRow, SHORTNAME)
    End Function

    Public Function GetShortNameD(ByVal anRow As Integer) As String
        Return GetItemString(anRow, SHORTNAMED)
    End Function

    Public Function GetCommentD(ByVal anRow As Integer) As String
        Return GetItemString(anRow, COMMENTD)
    End Function

    Public Function GetUnit(ByVal anRow As Integer) As String
        Return GetItemString(anRow, UNIT)
    End Function

    Public Function GetUnitD(ByVal anRow As Integer) As String
        Return GetItemString(anRow, UNITD)
    End Function

    Public Function GetDefault(ByVal anRow As Integer) As String
        Return GetItemString(anRow, [DEFAULT])
    End Function

    Public Function GetClass(ByVal anRow As Integer) As String
        Return GetItemString(anRow, [CLASS])
    End Function

    Public Function GetConversion(ByVal anRow As Integer) As String
        Return GetItemString(anRow, CONVERSION)
    End Function

    Public Function GetEdit(ByVal anRow As Integer) As String
        Return GetItemString(anRow, EDIT)
    End Function

    ''' <summary>
    ''' Only Edit values that start with "%" count as a format, e.g. "%.2f" is returned while "HEX"
    ''' gives an empty string.
    ''' </summary>
    Public Function GetFormat(ByVal anRow As Integer) As String
        Dim strEdit As String = GetItemString(anRow, EDIT)
        If strEdit.StartsWith(FORMATKEY) Then Return strEdit
        Return String.Empty
    End Function

    ''' <summary>
    ''' Applies the static IsListClass to the row's Class column.
    ''' </summary>
    Public Overloads Function IsListClass(ByVal anRow As Integer) As Boolean
        Return IsListClass(GetItemString(anRow, [CLASS]))
    End Function

    Public Function GetState(ByVal anRow As Integer) As String
        Return GetItemString(anRow, STATE)
    End Function

    Public Function GetPreRead(ByVal anRow As Integer) As String
        Return GetItemString(anRow, PREREAD)
    End Function

    Public Function GetPreEdit(ByVal anRow As Integer) As String
        Return GetItemString(anRow, PREEDIT)
    End Function

    Public Function GetPreWrite(ByVal anRow As Integer) As String
        Return GetItemString(anRow, PREWRITE)
    End Function

    Public Function GetPostRead(ByVal anRow As Integer) As String
        Return GetItemString(anRow, POSTREAD)
    End Function

    Public Function GetPostEdit(ByVal anRow As Integer) As String
        Return GetItemString(anRow, POSTEDIT)
    End Function

    Public Function GetPostWrite(ByVal anRow As Integer) As String
        Return GetItemString(anRow, POSTWRITE)
    End Function

#End Region

End Class
