' Turns relation strings read from model database tables into dependence objects for parameters,
' groups, blocks and whole tables. Four shared lookup tables map a key to a creator delegate: the
' basic table matches relation prefixes, the property table matches exact property names, and the
' class and variant tables match class names. ParseProperty picks a creator from the basic table,
' and that creator calls back into an instance Parse method, which may call ParseProperty again
' for nested relations. Many results are cached in m_Dependences under a key prefixed with the
' current block name, so m_Block must be set while parsing. ParseBlock, ParseGroups and
' ParseBlockLinkedTable set m_Block, m_ParamTable and m_Parameter, and m_Context keeps the source
' and relation stacks used for tracing and cycle detection. Create must run first to supply the
' group list, block list, device block key and global data.
Imports LANTAVIA.Libraries.ProcessModel

''' <summary>
''' Subclasses can register more creators through AddCreators and replace any Protected Overridable
''' Parse method, because every creator dispatches back through the parser instance it receives.
''' </summary>
Public Class CZenvitecDependParser

#Region " DATA "
	Private Shared ReadOnly RANGEREF() As Char = {"="c, "&"c}
	Protected Shared ReadOnly CFUNCFLAGS() As Char = {"A"c, "X"c}
	''' <summary>
	''' Shared signature of every table entry. astrArgs holds either the relation text (one element)
	''' or the class columns (four elements), and aDependences carries already parsed edit and
	''' conversion depends for the variant creators. Creators report failure by returning
	''' CInvalidDepend.Exemplar rather than Nothing.
	''' </summary>
	Public Delegate Function CreatorDelegate(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDependences() As CProcessDepend) As CProcessDepend
	''' <summary>
	''' The first key is the text being looked up and the second is the table entry's key, so for
	''' prefix tables the text must start with the entry key.
	''' </summary>
	Private Delegate Function CompareDelegate(ByVal strKey1 As String, ByVal strKey2 As String) As Boolean

	''' <summary>
	''' Pairs one lookup key with the creator that GetCreator returns when the key matches.
	''' </summary>
	Protected Structure TItem
		Sub New(ByVal astrKey As String, ByVal pCreator As CreatorDelegate)
			strKey = astrKey
			Me.pCreator = pCreator
		End Sub
		Public strKey As String
		Public pCreator As CreatorDelegate
	End Structure

	''' <summary>
	''' m_strType is the name FindMapTable searches for, m_pCreateDefault is returned when no item
	''' matches, and m_pCompare decides between prefix and exact matching. Because this is a
	''' Structure, assigning it copies the fields, while the m_Items array is shared by reference
	''' between the copies.
	''' </summary>
	Private Structure TTable
		Sub New(ByVal astrType As String, ByVal items() As TItem, ByVal pDefault As CreatorDelegate, ByVal pCompare As CompareDelegate)
			m_strType = astrType
			m_Items = items
			m_pCreateDefault = pDefault
			m_pCompare = pCompare
		End Sub
		Public m_strType As String
		Public m_Items() As TItem
		Public m_pCreateDefault As CreatorDelegate
		Public m_pCompare As CompareDelegate
	End Structure

	''' <summary>
	''' "&amp;T" and "&amp;VER." also begin with PARAMREF, which is why the basic table lists them
	''' before it.
	''' </summary>
	Protected Const PARAMREF As String = "&"					'	&parm.property (1)"
	Protected Const FUNCREF As String = "="					'   =function name[type](params..) (2)
	Protected Const TREEREF As String = "&T"                    '   &T|CLASSES.ID|ID"
	Protected Const VERREF As String = "&VER."					'   &VER.
	Protected Const STRUCT As String = "STRUCT_"               '    STRUCT_ (4)

	''' <summary>
	''' Replaced by "&amp;" plus the initial parameter's name, both in cache keys (GetUniqueKey) and
	''' in relations (SubstRelation).
	''' </summary>
	Protected Const CALLER As String = "&CALLER"
	''' <summary>
	''' Pseudo parameter references. SubstRelation replaces them with where clause text before the
	''' basic table lookup.
	''' </summary>
	Public Const ALL_PARAMETERS As String = "&ALL_PARAMETERS"
	Public Const D_PARAMETERS As String = "&D_PARAMETERS"

	'param refs - ParseProperty
	Protected Const BASIC As String = "Basic"
	''' <summary>
	''' The brackets let these keyword names be used as constants. Their values are the m_strType
	''' names that FindMapTable and AddCreators search for.
	''' </summary>
	Protected Const [PROPERTY] As String = "Property"
	Protected Const [CLASS] As String = "Class"
	Protected Const [VARIANT] As String = "Variant"

	'class refs -  ParseParamClass
	Protected Const CCONTROL As String = "CONTROL"			'	control class def.
	Protected Const VIEWPROPERTY As String = "VIEWPROPERTY"		'   param props

	'tables to string arrays
	Private Const PLDFLTCONVERSION As String = "Value,Name"						'  Conversion property default value
	''' <summary>
	''' Returned by GetCreator when the table lookup throws, so callers always get a delegate they
	''' can invoke.
	''' </summary>
	Private Shared m_gCreateInvalid As CreatorDelegate = AddressOf CreateInvalid
	Private Shared m_gBasicTable, m_gPropTable, m_gClassTable, m_gVariantTable As TTable
	''' <summary>
	''' Index order is basic, property, class, variant. AddCreators relies on this order when it
	''' refreshes the four m_g*Table copies.
	''' </summary>
	Private Shared m_gMapTables() As TTable
	''' <summary>
	''' Maps ALL_PARAMETERS and D_PARAMETERS to the where clause text produced by
	''' CSelectParamsDepend.FormatWhereClause. SubstRelation looks keys up by exact match.
	''' </summary>
	Private Shared m_gSubstParamRefs As Hashtable = Nothing

	''' <summary>
	''' Builds the four lookup tables once, before the first use of the class.
	''' </summary>
	Shared Sub New()
		Dim items() As TItem
		m_gSubstParamRefs = New Hashtable
		m_gSubstParamRefs.Add(ALL_PARAMETERS, CSelectParamsDepend.FormatWhereClause("Name", ".*"))
		m_gSubstParamRefs.Add(D_PARAMETERS, CSelectParamsDepend.FormatWhereClause("State", "[D]"))

		' The first matching prefix wins, so the longer keys "&T" and "&VER." must stay ahead of
		' "&". Otherwise a tree or version reference would reach CreateParamRef. A relation with
		' the prefix "VAR_" always gives an invalid depend, and a relation that matches no key
		' falls through to the default, CreateConstant.
		items = New TItem() {New TItem("$", AddressOf CreateLanguageRef), New TItem(TREEREF, AddressOf CreateTreeRef), New TItem(VERREF, AddressOf CreateVersionRef), New TItem(PARAMREF, AddressOf CreateParamRef), New TItem(FUNCREF, AddressOf CreateFunction), New TItem(STRUCT, AddressOf CreateStructure), New TItem("#WHERE", AddressOf CreateSelectParams), New TItem("VAR_", AddressOf CreateInvalid)}
		m_gBasicTable = New TTable(BASIC, items, AddressOf CreateConstant, AddressOf CompareStartsWith)

		' Exact, case-sensitive matching on the part after the first "." of a parameter reference.
		' The empty key catches a plain "&P3" with no property and gives the parameter's value.
		' "proc" gives its class, and any other name goes to the default, CreateParamListClass.
		items = New TItem() {New TItem(String.Empty, AddressOf CreateParamValue), New TItem("comm", AddressOf CreateCommParam), New TItem("Default", AddressOf CreateParamProp), New TItem("Edit", AddressOf CreateParamProp), New TItem("Name", AddressOf CreateParamProp), New TItem("proc", AddressOf CreateParamClass), New TItem("Range", AddressOf CreateParamProp), New TItem("Range.Min", AddressOf CreateParamProp), New TItem("Range.Max", AddressOf CreateParamProp), New TItem("ShortName", AddressOf CreateParamProp), New TItem("Unit", AddressOf CreateParamProp)}
		m_gPropTable = New TTable([PROPERTY], items, AddressOf CreateParamListClass, AddressOf CompareEqual)

		' Matched by prefix against the class column. COMBOBOX, TOGGLE and BITLIST all build list
		' classes. Because the default is CreateInvalid, ParseClass can detect an unsupported
		' class through the abIsDefault flag.
		items = New TItem() {New TItem("VALUE", AddressOf CreateValueClass), New TItem("STRING", AddressOf CreateStringClass), New TItem("COMBOBOX", AddressOf CreateListClass), New TItem("TOGGLE", AddressOf CreateListClass), New TItem("ACTION", AddressOf CreateStringClass), New TItem("BITLIST", AddressOf CreateListClass), New TItem(CCONTROL, AddressOf CreateControlClass)}
		m_gClassTable = New TTable([CLASS], items, AddressOf CreateInvalid, AddressOf CompareStartsWith)

		' Looked up by ParseListClass with the list class name and by the view property overload
		' of ParseProperty with VIEWPROPERTY. COMBOBOX and TOGGLE share one creator.
		items = New TItem() {New TItem(VIEWPROPERTY, AddressOf CreateViewProperty), New TItem("COMBOBOX", AddressOf CreateParamComboBox), New TItem("TOGGLE", AddressOf CreateParamComboBox), New TItem("BITLIST", AddressOf CreateParamBitList)}
		m_gVariantTable = New TTable([VARIANT], items, AddressOf CreateInvalid, AddressOf CompareStartsWith)

		' The array holds copies of the four structures. AddCreators writes to these copies and
		' then copies them back into the named fields.
		m_gMapTables = New TTable() {m_gBasicTable, m_gPropTable, m_gClassTable, m_gVariantTable}
	End Sub
#End Region

#Region " CONSTRUCTION "
	''' <summary>
	''' Gives each parser its own dependence cache and its own context, which receives the event log
	''' used for all tracing.
	''' </summary>
	Protected Sub New(ByVal aEventLog As LANTAVIA.Libraries.EventLog.IEventLog)
		MyBase.New()
		m_Dependences = New CParserCollection
		m_Context = New CParserContext(aEventLog)
	End Sub
	''' <summary>
	''' m_ParseProvider stays Nothing, and that Nothing is what list classes later receive as their
	''' provider.
	''' </summary>
	Public Sub New(ByVal aModelDatabase As CZenvitecModelDatabase, ByVal aEventLog As LANTAVIA.Libraries.EventLog.IEventLog)
		Me.New(aEventLog)
		m_ModelDatabase = aModelDatabase
	End Sub
	Public Sub New(ByVal aModelDatabase As CZenvitecModelDatabase, ByVal aParseProvider As IDependParseProvider, ByVal aEventLog As LANTAVIA.Libraries.EventLog.IEventLog)
		Me.New(aEventLog)
		m_ModelDatabase = aModelDatabase
		m_ParseProvider = aParseProvider
	End Sub
#End Region

#Region " FUNCTIONS "

#Region " HELPER "
	''' <summary>
	''' Plain case-sensitive string equality. The property table uses it, so "name" does not match
	''' the entry "Name".
	''' </summary>
	Private Shared Function CompareEqual(ByVal astrKey1 As String, ByVal astrKey2 As String) As Boolean
		Return (astrKey1 = astrKey2)
	End Function

	''' <summary>
	''' Uses String.StartsWith(String), so a longer key also matches. For example, the class text
	''' "COMBOBOX2" still selects the COMBOBOX entry.
	''' </summary>
	Private Shared Function CompareStartsWith(ByVal astrKey1 As String, ByVal astrKey2 As String) As Boolean
		Return astrKey1.StartsWith(astrKey2)
	End Function

	''' <summary>
	''' Linear search by type name. Returns -1 when no table has that name.
	''' </summary>
	Private Shared Function FindMapTable(ByVal astrType As String) As Integer
		Dim iTable As Integer
		For iTable = 0 To m_gMapTables.Length - 1
			If m_gMapTables(iTable).m_strType = astrType Then Return iTable
		Next
		Return -1
	End Function
#End Region

#Region " PARSER_ITEM_CREATORS "
	''' <summary>
	''' Returns the shared sentinel. Callers test for failure by reference with "Is
	''' CInvalidDepend.Exemplar".
	''' </summary>
	Private Shared Function CreateInvalid(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDependences() As CProcessDepend) As CProcessDepend
		Return CInvalidDepend.Exemplar
	End Function

	''' <summary>
	''' Trim strips every leading and trailing double quote. For example, the argument "42" written
	''' with quotes becomes 42 without them, while quotes inside the text stay.
	''' </summary>
	Private Shared Function CreateConstant(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDependences() As CProcessDepend) As CProcessDepend
		If astrArgs.Length <> 1 Then Return CInvalidDepend.Exemplar
		Dim strValue As String = astrArgs(0).Trim(""""c)
		Return New CConstValueDepend(strValue)
	End Function

	''' <summary>
	''' astrArgs(0) is the whole relation, including the "$" prefix that selected this creator.
	''' </summary>
	Private Shared Function CreateLanguageRef(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDepends() As CProcessDepend) As CProcessDepend
		If astrArgs.Length <> 1 OrElse astrArgs(0) = String.Empty Then Return CInvalidDepend.Exemplar
		Return aParser.ParseLanguageRef(aParam, astrProperty, astrArgs(0))
	End Function

	''' <summary>
	''' The relation is passed on with its "&amp;T" prefix. ParseTreeRef removes it.
	''' </summary>
	Private Shared Function CreateTreeRef(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDepends() As CProcessDepend) As CProcessDepend
		Return aParser.ParseTreeRef(aParam, astrProperty, astrArgs(0))
	End Function

	''' <summary>
	''' Receives the relation after SubstRelation, so an &amp;CALLER reference already names the
	''' initial parameter here.
	''' </summary>
	Private Shared Function CreateParamRef(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDependences() As CProcessDepend) As CProcessDepend
		Return aParser.ParseParamRef(aParam, astrProperty, astrArgs(0))
	End Function

	''' <summary>
	''' The relation still starts with "=" and may end with a "[type]" suffix, which ParseFunction
	''' splits off.
	''' </summary>
	Private Shared Function CreateFunction(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDependences() As CProcessDepend) As CProcessDepend
		If astrArgs.Length <> 1 OrElse astrArgs(0) = String.Empty Then Return CInvalidDepend.Exemplar
		Return aParser.ParseFunction(aParam, astrProperty, astrArgs(0))
	End Function

	Private Shared Function CreateVersionRef(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDependences() As CProcessDepend) As CProcessDepend
		Return aParser.ParseVersionRef(aParam, astrProperty, astrArgs(0))
	End Function

	Private Shared Function CreateStructure(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDependences() As CProcessDepend) As CProcessDepend
		Return aParser.ParseStructure(aParam, astrProperty, astrArgs(0))
	End Function

	Private Shared Function CreateSelectParams(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDepends() As CProcessDepend) As CProcessDepend
		Return aParser.ParseSelectParams(aParam, astrProperty, astrArgs(0))
	End Function

	''' <summary>
	''' The four arguments arrive in the order ParseClass builds them: class, edit, conversion,
	''' dependence. Only the edit column is trimmed.
	''' </summary>
	Private Shared Function CreateValueClass(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDependences() As CProcessDepend) As CProcessDepend
		If astrArgs.Length <> 4 Then Return CInvalidDepend.Exemplar
		Dim strClass As String = astrArgs(0)
		Dim strEdit As String = astrArgs(1).Trim()
		Dim strConvert As String, strDependence As String
		strConvert = astrArgs(2)
		strDependence = astrArgs(3)
		Return aParser.ParseValueClass(aParam, strClass, strEdit, strConvert, strDependence)
	End Function

	''' <summary>
	''' Takes the same four arguments as CreateValueClass and differs only in the class object that
	''' the parse method builds.
	''' </summary>
	Private Shared Function CreateStringClass(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDependences() As CProcessDepend) As CProcessDepend
		If astrArgs.Length <> 4 Then Return CInvalidDepend.Exemplar
		Dim strClass As String = astrArgs(0)
		Dim strEdit As String = astrArgs(1).Trim()
		Dim strConvert As String, strDependence As String
		strConvert = astrArgs(2)
		strDependence = astrArgs(3)
		Return aParser.ParseStringClass(aParam, strClass, strEdit, strConvert, strDependence)
	End Function

	''' <summary>
	''' The dependence column names the label table, so an empty one is an error. An empty
	''' conversion gets the default written back into astrArgs(2), which is ParseClass's local
	''' array.
	''' </summary>
	Private Shared Function CreateListClass(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDependences() As CProcessDepend) As CProcessDepend
		If astrArgs.Length <> 4 OrElse astrArgs(3) = String.Empty Then
			Dim strMessage As String = String.Format("No table defined (see edit column)")
			aParser.m_Context.TraceError(aParam, astrProperty, strMessage)
			Return CInvalidDepend.Exemplar
		End If
		If astrArgs(2) = String.Empty Then
			Dim strMessage As String = String.Format("conversion not defined, using {0} instead", PLDFLTCONVERSION)
			aParser.m_Context.TraceWarning(aParam, astrProperty, strMessage)
			astrArgs(2) = PLDFLTCONVERSION
		End If
		Return aParser.ParseListClass(aParam, astrProperty, astrArgs(0), astrArgs(2), astrArgs(3))
	End Function

	''' <summary>
	''' The dependence column must hold the function relation. ParseControlClass then checks that it
	''' parses to a control function.
	''' </summary>
	Private Shared Function CreateControlClass(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDependences() As CProcessDepend) As CProcessDepend
		If astrArgs.Length <> 4 OrElse astrArgs(3) = String.Empty Then
			Dim strMessage As String = String.Format("no function defined (see edit column)")
			aParser.m_Context.TraceError(aParam, astrProperty, strMessage)
			Return CInvalidDepend.Exemplar
		End If
		Dim strDependence As String = astrArgs(3)
		Return aParser.ParseControlClass(aParam, astrProperty, strDependence)
	End Function

	''' <summary>
	''' astrArgs(0) is the property name split off by ParseParamRef, such as "Unit". The referenced
	''' parameter's parsed property is wrapped with the requesting property name, so the result
	''' knows which property asked for it.
	''' </summary>
	Private Shared Function CreateParamProp(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDependences() As CProcessDepend) As CProcessDepend
		If astrArgs.Length <> 1 OrElse astrArgs(0) = String.Empty Then Return CInvalidDepend.Exemplar
		Dim procdepPar As CProcessDepend = aParser.ParseParamProp(aParam, astrArgs(0))
		Dim pd As CParamPropDepend = New CParamPropDepend(astrProperty, aParam, procdepPar)
		Return pd
	End Function

	''' <summary>
	''' A plain parameter reference such as "&amp;P3" depends on the parameter's value itself.
	''' </summary>
	Private Shared Function CreateParamValue(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDependences() As CProcessDepend) As CProcessDepend
		Return New CParamValueDepend(aParam)
	End Function

	''' <summary>
	''' The argument only has to be non-empty. The class is read from the parameter table row of
	''' aParam, not from the argument.
	''' </summary>
	Private Shared Function CreateParamClass(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDependences() As CProcessDepend) As CProcessDepend
		If astrArgs.Length <> 1 OrElse astrArgs(0) = String.Empty Then Return CInvalidDepend.Exemplar
		Dim procdepPar As CProcessDepend = aParser.ParseParamClass(aParam)
		Dim pd As CParamPropDepend = New CParamPropDepend(astrProperty, aParam, procdepPar)
		Return pd
	End Function

	''' <summary>
	''' Default for property names that match no entry in the property table. The name in
	''' astrArgs(0) is used as the label column of the parameter's list class.
	''' </summary>
	Private Shared Function CreateParamListClass(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDependences() As CProcessDepend) As CProcessDepend
		If astrArgs.Length <> 1 OrElse astrArgs(0) = String.Empty Then Return CInvalidDepend.Exemplar
		Return aParser.ParseParamListClass(aParam, astrProperty, astrArgs(0))
	End Function

	Private Shared Function CreateCommParam(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDependences() As CProcessDepend) As CProcessDepend
		Return New CCommDepend(aParam)
	End Function

	''' <summary>
	''' astrArgs(0) is the column relation. No parameter is involved, so aParam is ignored.
	''' </summary>
	Private Shared Function CreateViewProperty(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDependences() As CProcessDepend) As CProcessDepend
		Return aParser.ParseViewProperty(astrProperty, astrArgs(0))
	End Function

	''' <summary>
	''' Expects aDependences to hold the edit depend at index 0 and the conversion depend at index
	''' 1, as ParseListClass passes them.
	''' </summary>
	Private Shared Function CreateParamComboBox(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDependences() As CProcessDepend) As CProcessDepend
		Return New CParamListClass(aParam, astrProperty, aDependences(0), aDependences(1))
	End Function

	''' <summary>
	''' Takes the same two dependences as CreateParamComboBox but builds a bit list class.
	''' </summary>
	Private Shared Function CreateParamBitList(ByVal aParser As CZenvitecDependParser, ByVal astrArgs() As String, ByVal aParam As CParameter, ByVal astrProperty As String, ByVal aDependences() As CProcessDepend) As CProcessDepend
		Return New CParamBitListClass(aParam, astrProperty, aDependences(0), aDependences(1))
	End Function
#End Region

	''' <summary>
	''' Prefixes the key with the current block name and resolves &amp;CALLER, so equal relation
	''' text in different blocks, or for different callers, gets separate cache entries. For
	''' example, block B1, key "=f(&amp;CALLER)" and initial parameter P7 give "B1:=f(&amp;P7)".
	''' m_Block must be set before this is called.
	''' </summary>
	Private Function GetUniqueKey(ByVal astrKey As String, ByVal aInitialParam As CParameter) As String
		If astrKey.IndexOf(CALLER) <> -1 Then
			astrKey = astrKey.Replace(CALLER, "&" & aInitialParam.Name)
		End If
		Return m_Block.Name & ":" & astrKey

	End Function

	''' <summary>
	''' Only "&amp;" references are changed. "&amp;CALLER.Unit" with initial parameter P7 becomes
	''' "&amp;P7.Unit", but stays unchanged when no initial parameter is set. ALL_PARAMETERS and
	''' D_PARAMETERS are replaced only when the whole relation equals them exactly.
	''' </summary>
	Private Function SubstRelation(ByVal astrRelation As String) As String
		If Not IsParamRef(astrRelation) Then Return astrRelation
		If astrRelation.StartsWith(CALLER) Then
			Dim initialParam As CParameter = m_Context.InitialParameter
			If initialParam Is Nothing Then Return astrRelation
			Return astrRelation.Replace(CALLER, "&" & initialParam.Name)
		Else
			If m_gSubstParamRefs.Contains(astrRelation) Then
				Return CStr(m_gSubstParamRefs(astrRelation))
			End If
		End If
		Return astrRelation
	End Function

	Private Function GetBlock(ByVal aGroup As CProcessGroup, ByVal astrName As String) As CBlock
		Try
			If aGroup.Blocks.Count = 0 Then
				Dim strMessage As String = String.Format("group {0} is empty (no paramters assigned)", aGroup.Id)
				m_Context.TraceWarning(strMessage)
				Return Nothing
			End If
			Dim block As CBlock = aGroup.Blocks.GetBlock(m_DevBlockName)
			If block Is Nothing Then
				Dim strMessage As String = String.Format("block {0} not found in group {1}", astrName, aGroup.Id)
				m_Context.TraceError(strMessage)
				Return Nothing
			End If
			Return block
		Catch e As Exception
			m_Context.TraceException(e)
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Looks up the device block in m_Blocks using the key stored by Create. m_Blocks must be set
	''' before this is called.
	''' </summary>
	Private Function GetDeviceBlock() As CBlock
		Dim block As CBlock = m_Blocks.GetBlock(m_DevBlockName)
		Return block
	End Function


	''' <summary>
	''' Returns Nothing without tracing when the block is missing. It traces an error only when the
	''' block exists but has no tag of that name, and exceptions are traced rather than thrown.
	''' </summary>
	Private Function GetParameter(ByVal aBlock As CProcessBlock, ByVal astrName As String) As CParameter
		Try
			If aBlock Is Nothing Then Return Nothing
			Dim param As CParameter = aBlock.GetTag(astrName)
			If param Is Nothing Then
				Dim strMessage As String = String.Format("parameter {0} not found in block {1}", astrName, aBlock.Name)
				m_Context.TraceError(Nothing, String.Empty, strMessage)
				Return Nothing
			End If
			Return param
		Catch e As Exception
			m_Context.TraceException(e)
		End Try
		Return Nothing
	End Function

	''' <summary>
	''' Walks the items in table order and returns the first match. abIsDefault stays True when the
	''' table's default creator is returned, and also when an exception makes the method fall back
	''' to m_gCreateInvalid. For example, "&amp;T12" in the basic table reaches CreateTreeRef before
	''' the "&amp;" entry is tried.
	''' </summary>
	Private Function GetCreator(ByVal astrKey As String, ByVal aTable As TTable, ByRef abIsDefault As Boolean) As CreatorDelegate
		Try
			abIsDefault = True
			Dim i As Integer
			For i = 0 To aTable.m_Items.Length - 1
				Dim item As TItem = aTable.m_Items(i)
				If aTable.m_pCompare(astrKey, item.strKey) Then
					abIsDefault = False
					Return item.pCreator
				End If
			Next
			Return aTable.m_pCreateDefault
		Catch
		End Try
		Return m_gCreateInvalid
	End Function

	''' <summary>
	''' Keeps the current parameter table when IsContextFreeOf accepts it for astrName. Otherwise it
	''' creates a new one from the model database, which avoids reopening the table when consecutive
	''' calls use the same block.
	''' </summary>
	Private Function OpenContextFreeParamTable(ByVal astrName As String) As CZenvitecContextFreeParamTable
		Dim bOpen As Boolean = (m_ParamTable Is Nothing)
		If Not bOpen Then bOpen = Not CZenvitecContextFreeParamTable.IsContextFreeOf(m_ParamTable, astrName)
		If Not bOpen Then Return m_ParamTable
		Return CZenvitecContextFreeParamTable.Create(m_ModelDatabase, astrName)
	End Function

	''' <summary>
	''' Results are cached by table name. The new table is added to the cache before it is parsed,
	''' so a reference back to the same table during the parse finds the cached entry instead of
	''' starting the parse again. The early returns above the Try skip the StartSubParse and
	''' SubParseCompleted pair.
	''' </summary>
	Private Function ParseTable(ByVal aTable As CZenvitecTable, ByVal astrColumn As String, ByVal abIsViewProperty As Boolean, ByVal abIgnoreError As Boolean) As CZenvitecDependTable
		If aTable Is Nothing OrElse Not aTable.IsOpen Then Return Nothing
		Dim depTable As CZenvitecDependTable = m_Dependences.GetDependTable(aTable.TableName)
		If Not depTable Is Nothing Then Return depTable

		Try
			m_Context.StartSubParse(aTable.TableName)
			depTable = New CZenvitecDependTable
			m_Dependences.AddDepend(aTable.TableName, depTable)
			Dim bParsed As Boolean = False
			If astrColumn = String.Empty Then
				bParsed = depTable.Parse(Me, aTable, abIsViewProperty)
			Else
				bParsed = depTable.ParseColumn(Me, aTable, astrColumn)
			End If
			' On failure the table leaves the cache and Nothing is returned, unless abIgnoreError
			' is set. In that case the partly parsed table stays cached and is returned. An
			' exception is traced, removes the table from the cache and returns Nothing.
			If Not bParsed AndAlso Not abIgnoreError Then
				m_Dependences.RemoveTable(aTable.TableName)
				depTable = Nothing
			End If
		Catch ex As Exception
			m_Context.TraceException(ex)
			m_Dependences.RemoveTable(aTable.TableName)
			depTable = Nothing
		End Try
		m_Context.SubParseCompleted(aTable.TableName)
		Return depTable
	End Function

	''' <summary>
	''' Keys that already exist have their creator replaced in place. Keys that do not exist are
	''' appended after the existing ones, so in prefix tables they are tried last. An empty aItems
	''' returns True without changes, and an unknown type or any exception returns False.
	''' </summary>
	Protected Shared Function AddCreators(ByVal astrType As String, ByVal aItems() As TItem) As Boolean
		If aItems.Length = 0 Then Return True
		Try
			Dim iTable As Integer = FindMapTable(astrType)
			If iTable = -1 Then Return False
			Dim items() As TItem = m_gMapTables(iTable).m_Items
			Dim cNew As Integer = 0
			Dim newItems(aItems.Length - 1) As TItem
			Dim i As Integer
			Dim io As Integer
			For i = 0 To aItems.Length - 1
				Dim strKey As String = aItems(i).strKey
				Dim bExists As Boolean = False
				' Exact key comparison here even for prefix tables. A new key that is only a
				' prefix of an existing one is appended, not merged.
				For io = 0 To items.Length - 1
					If items(io).strKey = strKey Then
						items(io).pCreator = aItems(i).pCreator
						bExists = True
						Exit For
					End If
				Next
				If Not bExists Then
					newItems(cNew) = aItems(i)
					cNew += 1
				End If
			Next

			' Example: 8 existing items plus 2 new keys give an array of 10 items.
			Dim allItems(items.Length + cNew - 1) As TItem
			System.Array.Copy(items, allItems, items.Length)
			System.Array.Copy(newItems, 0, allItems, items.Length, cNew)

			' The m_gMapTables copy receives the new array and the m_g*Table fields are refreshed
			' from it. Example: 8 existing items plus 2 new keys give an array of 10.
			m_gMapTables(iTable).m_Items = allItems
			m_gBasicTable = m_gMapTables(0) : m_gPropTable = m_gMapTables(1) : m_gClassTable = m_gMapTables(2) : m_gVariantTable = m_gMapTables(3)
			Return True
		Catch e As Exception
		End Try
		Return False
	End Function

#Region " PROTECTED PARSERS "
	''' <summary>
	''' Cached under the raw key without the block prefix, so every block shares one language depend
	''' per key. A missing language table returns invalid without a trace, while an unknown key is
	''' traced.
	''' </summary>
	Protected Overridable Function ParseLanguageRef(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal astrKey As String) As CProcessDepend
		Dim langdepend As CLangDepend = m_Dependences.GetLangDepend(astrKey)
		If langdepend Is Nothing Then
			Dim langtable As LANTAVIA.Libraries.Core.CLanguageTable = m_ModelDatabase.LanguageTable
			If langtable Is Nothing Then Return CInvalidDepend.Exemplar
			langdepend = New CLangDepend
			If Not langdepend.Parse(astrKey, langtable) Then
				Dim strMessage As String = String.Format("language key {0} not found", astrKey)
				m_Context.TraceError(aParam, astrProperty, strMessage)
				Return CInvalidDepend.Exemplar
			End If
			m_Dependences.AddDepend(astrKey, langdepend)
		End If
		Return langdepend
	End Function

	''' <summary>
	''' The text after "&amp;T" is an ID in the joined tree table. A row that comes from
	''' "_DIRECTORY" is itself a group; any other row is an item, and its parent ID selects the
	''' group. Items of type "_SEPARATOR" get a separator depend and all other items get a parameter
	''' depend. Only valid results are cached.
	''' </summary>
	Protected Overridable Function ParseTreeRef(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal astrRelation As String) As CProcessDepend
		Dim uniqueKey As String = GetUniqueKey(astrRelation, m_Context.InitialParameter)
		Dim depend As CProcessDepend = m_Dependences.GetDepend(uniqueKey)
		If Not depend Is Nothing Then Return depend
		' Removes exactly two characters, so "&T" followed by an ID leaves only the ID.
		Dim strID As String = astrRelation.Substring(2)		'   trim "&T"
		If m_Groups Is Nothing OrElse m_Blocks Is Nothing Then Return CInvalidDepend.Exemplar
		Dim tbl As New CZenvitecJoinedTreeTable
		If Not tbl.Open(m_ModelDatabase.Database) Then Return CInvalidDepend.Exemplar
		Dim cid As Integer = tbl.Find("ID", strID, 0)
		If cid = -1 Then Return CInvalidDepend.Exemplar
		Dim bIsGroup As Boolean = (tbl.GetFromTable(cid) = "_DIRECTORY")
		Dim strGroupID As String = strID
		If Not bIsGroup Then strGroupID = tbl.GetParentID(cid)
		Dim key As New CProcessKey(strGroupID, String.Empty, String.Empty)
		Dim group As CGroup = m_Groups.GetGroup(key)
		If group Is Nothing Then
			Dim strMessage As String = String.Format("group {0} not found", strGroupID)
			m_Context.TraceError(aParam, astrProperty, strMessage)
			Return CInvalidDepend.Exemplar
		End If
		If bIsGroup Then
			depend = New CGroupDepend(group)
		Else
			' The item inside the group is looked up by the ID read from the found row.
			strID = tbl.GetID(cid)
			Dim slot As CGroupItem = group.GetItem(strID)
			If slot Is Nothing Then Return CInvalidDepend.Exemplar
			Dim itemdepend As CGroupItemDepend = Nothing
			If slot.Type = "_SEPARATOR" Then
				itemdepend = New CGroupSeparatorDepend(slot)
			Else
				itemdepend = New CGroupParamDepend(slot)
			End If
			If Not itemdepend.IsValidArgument Then Return CInvalidDepend.Exemplar
			depend = itemdepend
		End If
		m_Dependences.AddDepend(uniqueKey, depend)
		Return depend
	End Function

	''' <summary>
	''' The relation is pushed for cycle detection, and the source and relation pops at the end
	''' balance the pushes on every path after that. "&amp;P3.Range.Min" splits at the first "."
	''' into parameter "P3" and property "Range.Min", which exactly matches a property table entry.
	''' "&amp;P3" gives an empty property, which selects CreateParamValue.
	''' </summary>
	Protected Overridable Function ParseParamRef(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal astrRelation As String) As CProcessDepend
		'&P(.Property): "&" followed by the parameter id, the rest is the property
		If Not m_Context.TryPushRelation(astrRelation) Then
			Dim strMessage As String = String.Format("cyclic dependency found {0}, currently parsed {1}", astrRelation, m_Context.CallStack)
			m_Context.TraceError(aParam, astrProperty, strMessage)
			Return CInvalidDepend.Exemplar
		End If
		Dim strParam As String = String.Empty
		Dim strProperty As String = String.Empty
		Dim iPathDelim As Integer = astrRelation.IndexOf(".")
		If iPathDelim = -1 Then
			strParam = astrRelation.Substring(1).Trim()
			strProperty = String.Empty
		Else
			strParam = astrRelation.Substring(1, iPathDelim - 1).Trim()
			strProperty = astrRelation.Substring(iPathDelim + 1).Trim()
		End If

		' The creator is chosen before the Try block, so a property name that matches no entry
		' still reaches CreateParamListClass.
		Dim bIsDefaultCreator As Boolean = True
		Dim creator As CreatorDelegate = GetCreator(strProperty, m_gPropTable, bIsDefaultCreator)
		Dim depend As CProcessDepend = CInvalidDepend.Exemplar
		Dim param As CParameter = m_Parameter
		m_Context.PushSource(m_ParamTable, astrProperty, m_Parameter)

		Try
			Dim paramdepend As CParameter = GetParameter(m_Block, strParam)
			If paramdepend Is Nothing Then
				depend = CInvalidDepend.Exemplar
			Else
				' The referenced parameter becomes m_Parameter while its creator runs. Nested
				' ParseProperty calls, for example for ranges, then resolve against it instead of
				' the caller's parameter.
				m_Parameter = paramdepend
				depend = creator(Me, New String() {strProperty}, paramdepend, astrProperty, Nothing)
			End If
		Catch ex As Exception
			m_Context.TraceException(ex)
		End Try
		' Restored before the pops, so an exception traced in the creator still leaves the
		' parser's state and context stacks balanced.
		m_Parameter = param
		m_Context.PopSource()
		m_Context.PopRelation()
		Return depend
	End Function

	''' <summary>
	''' The cache key is built from the relation before the "[type]" suffix is removed, so the same
	''' call with different suffixes gives different entries. Without a suffix, the return type
	''' comes from the context for the requesting property.
	''' </summary>
	Protected Overridable Function ParseFunction(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal astrRelation As String) As CProcessDepend
		'	function call     begins with "=" followed by function name, parameter list surrounded by parenthesis "()"
		Dim uniqueKey As String = GetUniqueKey(astrRelation, m_Context.InitialParameter)
		Dim depend As CFunctionDepend = m_Dependences.GetFunctionDepend(uniqueKey)
		If Not depend Is Nothing Then Return depend
		Dim strType As String = String.Empty
		If astrRelation.EndsWith("]") Then
			' For "=max(&A,&B)[Double]", iType points at "[", cType is 8 (the length of
			' "[Double]"), and Substring(iType + 1, 6) gives "Double". The relation is then cut
			' back to "=max(&A,&B)".
			Dim iType As Integer = astrRelation.LastIndexOf("[")
			Dim [cType] As Integer = astrRelation.Length - iType
			strType = astrRelation.Substring(iType + 1, [cType] - 2)
			astrRelation = astrRelation.Substring(0, iType)
		End If
		Dim returnType As TypeCode = TypeCode.Empty
		If strType = String.Empty Then
			returnType = m_Context.GetReturnType(astrProperty)
		Else
			returnType = LANTAVIA.Libraries.Core.CVariantValue.StringToType(strType)
		End If
		depend = New CFunctionDepend(m_GlobalData)
		If Not depend.Parse(Me, aParam, astrRelation, astrProperty, returnType) Then
			Return CInvalidDepend.Exemplar
		End If
		m_Dependences.AddDepend(uniqueKey, depend)
		Return depend
	End Function

	''' <summary>
	''' "&amp;VER.Build" reads column "Build" of the version table. The stored version string is
	''' then parsed as an ordinary relation for astrProperty and wrapped together with the original
	''' relation.
	''' </summary>
	Protected Overridable Function ParseVersionRef(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal astrRelation As String) As CProcessDepend
		Dim strColumn As String = astrRelation.Substring(VERREF.Length)
		Dim tblVersion As CZenvitecVersionTable = m_ModelDatabase.Database.GetThisVersionTable
		If tblVersion Is Nothing Then Return CInvalidDepend.Exemplar
		Dim strVersion As String = String.Empty
		Dim bGet As Boolean = tblVersion.GetVersionString(strColumn, strVersion)
		If Not bGet Then
			Dim strMessage As String = String.Format("column {0} not found in version table", strColumn)
			m_Context.TraceError(aParam, astrProperty, strMessage)
			Return CInvalidDepend.Exemplar
		End If
		' The version value is read before this cache lookup, so a missing column is traced even
		' when a depend for the same key is already cached.
		Dim uniquekey As String = GetUniqueKey(astrRelation, m_Context.InitialParameter)
		Dim depend As CProcessDepend = m_Dependences.GetDepend(uniquekey)
		If Not depend Is Nothing Then Return depend
		Dim propdepend As CProcessDepend = ParseProperty(astrProperty, strVersion)
		If propdepend Is CInvalidDepend.Exemplar Then Return propdepend
		depend = New CVersionDepend(astrRelation, propdepend)
		m_Dependences.AddDepend(uniquekey, depend)
		Return depend
	End Function

	''' <summary>
	''' Rechecks the prefix because a subclass may call this directly. A struct depend is cached per
	''' block, and only after it parses successfully.
	''' </summary>
	Protected Overridable Function ParseStructure(ByVal aCtrlParam As CParameter, ByVal astrCtrlProperty As String, ByVal astrRelation As String) As CProcessDepend
		'	struct: "STRUCT_" followed by structure definition

		If Not astrRelation.StartsWith(STRUCT) Then Return CInvalidDepend.Exemplar
		Dim uniquekey As String = GetUniqueKey(astrRelation, m_Context.InitialParameter)
		Dim depend As CStructDepend = m_Dependences.GetStructDepend(uniquekey)
		If Not depend Is Nothing Then Return depend
		depend = New CStructDepend
		If Not depend.Parse(Me, aCtrlParam, astrRelation, astrCtrlProperty) Then
			Return CInvalidDepend.Exemplar
		End If
		m_Dependences.AddDepend(uniquekey, depend)
		Return depend
	End Function

	''' <summary>
	''' Each selection is bound to the current block, and its key carries the block prefix, so every
	''' block gets its own parameter selection.
	''' </summary>
	Protected Overridable Function ParseSelectParams(ByVal aCtrlParam As CParameter, ByVal astrCtrlProperty As String, ByVal astrRelation As String) As CProcessDepend
		'unique key: unique block name

		Dim uniquekey As String = GetUniqueKey(astrRelation, m_Context.InitialParameter)
		Dim depend As CSelectParamsDepend = m_Dependences.GetSelectParamsDepend(uniquekey)
		If Not depend Is Nothing Then Return depend

		depend = New CSelectParamsDepend(m_Block)
		If Not depend.Parse(astrRelation) Then Return CInvalidDepend.Exemplar
		m_Dependences.AddDepend(uniquekey, depend)
		Return depend
	End Function

	''' <summary>
	''' An empty edit column means the edit depend comes from the dependence column parsed as a
	''' relation, or is an empty constant when that column is also empty. A non-empty edit must
	''' start with "%". Otherwise a warning is traced and the format constant stays empty. An empty
	''' conversion gives the null depend. The function returns True on every path.
	''' </summary>
	Protected Function ParseEditConversion(ByVal aParam As CParameter, ByVal astrClass As String, ByVal astrEdit As String, ByVal astrConvert As String, ByVal astrDependence As String, ByRef aEditDepend As CProcessDepend, ByRef aConvDepend As CProcessDepend) As Boolean
		Dim precision As Double = 0
		If astrEdit = String.Empty Then
			If astrDependence = String.Empty Then
				aEditDepend = New CConstDepend(astrEdit)
			Else
				aEditDepend = ParseProperty(astrClass, astrDependence)
			End If
		Else
			Dim strFormat As String = String.Empty
			If Not astrEdit.StartsWith("%") Then
				Dim strMessage As String = String.Format("invalid format string defined (see edit column)")
				m_Context.TraceWarning(aParam, astrClass, strMessage)
			Else
				' ParseValuePrecision fills strFormat from the "%" edit string, and that format
				' becomes the constant edit depend.
				precision = CZenvitecParameterTable.ParseValuePrecision(astrEdit, strFormat)
			End If
			aEditDepend = New CConstDepend(strFormat)
		End If

		If astrConvert <> String.Empty Then
			aConvDepend = ParseProperty(astrClass, astrConvert)
		Else
			aConvDepend = CNullDepend.Exemplar
		End If
		Return True
	End Function

	''' <summary>
	''' Value and string classes differ only in the class object built from the same edit and
	''' conversion depends.
	''' </summary>
	Protected Overridable Function ParseValueClass(ByVal aParam As CParameter, ByVal astrClass As String, ByVal astrEdit As String, ByVal astrConvert As String, ByVal astrDependence As String) As CProcessDepend
		Dim editdepend As CProcessDepend = CNullDepend.Exemplar
		Dim convdepend As CProcessDepend = CNullDepend.Exemplar
		If Not ParseEditConversion(aParam, astrClass, astrEdit, astrConvert, astrDependence, editdepend, convdepend) Then
			Return CInvalidDepend.Exemplar
		End If
		Return New CParamValueClass(aParam, astrClass, editdepend, convdepend)
	End Function

	Protected Overridable Function ParseStringClass(ByVal aParam As CParameter, ByVal astrClass As String, ByVal astrEdit As String, ByVal astrConvert As String, ByVal astrDependence As String) As CProcessDepend
		Dim editdepend As CProcessDepend = CNullDepend.Exemplar
		Dim convdepend As CProcessDepend = CNullDepend.Exemplar
		If Not ParseEditConversion(aParam, astrClass, astrEdit, astrConvert, astrDependence, editdepend, convdepend) Then
			Return CInvalidDepend.Exemplar
		End If
		Return New CParamStringClass(aParam, astrClass, editdepend, convdepend)
	End Function

	''' <summary>
	''' When both the dependence and the conversion relations are independent, the list is built
	''' now. A conversion without exactly two columns is replaced by PLDFLTCONVERSION. With JIT
	''' parsing, only the provider is attached. Otherwise the label table named by the dependence's
	''' string value is parsed and attached at once. If either relation depends on something else, a
	''' depend list class receives the collection's dependence tables and the provider instead.
	''' </summary>
	Protected Overridable Function ParseListClass(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal astrClass As String, ByVal astrConversion As String, ByVal astrDependence As String) As CProcessDepend
		'COMBOBOX/TOGGLE: p3 = table, p4 = propertyconversion, p5 = depend

		Dim editdepend As CProcessDepend = ParseProperty(astrProperty, astrDependence), _
			convdepend As CProcessDepend = ParseProperty(astrProperty, astrConversion)
		Dim depend As CParamListClass = Nothing
		If (editdepend.IsIndepend AndAlso convdepend.IsIndepend) Then
			' "Value,Name" splits into two columns. "Value" alone, or three names, triggers the
			' warning and the default.
			Dim columns() As String = astrConversion.Split(","c)
			If columns.Length <> 2 Then
				Dim strMessage As String = String.Format("invalid value {0} of property conversion. The value should define two columns. Using {1} instead", astrConversion, PLDFLTCONVERSION)
				m_Context.TraceWarning(aParam, astrProperty, strMessage)
				convdepend = New CConstDepend(PLDFLTCONVERSION)
			End If
			Dim bIsDefaultCreator As Boolean = True
			' The class name is matched by prefix against the variant table, so the COMBOBOX and
			' TOGGLE names select CreateParamComboBox and BITLIST selects CreateParamBitList.
			Dim creator As CreatorDelegate = GetCreator(astrClass, m_gVariantTable, bIsDefaultCreator)

			If m_ModelDatabase.IsJitParse Then
				depend = DirectCast(creator(Me, Nothing, aParam, astrProperty, New CProcessDepend() {editdepend, convdepend}), CParamListClass)
				depend.Provider = m_ParseProvider
			Else

				'dependence table
				Dim table As CZenvitecDependTable = CreateLabelTable(editdepend.ValueIfString, astrProperty)
				If table Is Nothing Then
					Dim strMessage As String = String.Format("dependency table {0} not created", astrConversion)
					m_Context.TraceError(aParam, astrProperty, strMessage)
					Return CInvalidDepend.Exemplar
				End If
				depend = CParamListClass.TryCast(creator(Me, Nothing, aParam, astrProperty, New CProcessDepend() {editdepend, convdepend}))
				' Attach links the list to the parsed label table. A failure there is traced and
				' returns invalid.
				If Not depend.Attach(table) Then
					Dim strMessage As String = String.Format("columns {1} not found in dependency table {0}", astrConversion, astrConversion)
					m_Context.TraceError(aParam, astrProperty, strMessage)
					Return CInvalidDepend.Exemplar
				End If
			End If
		Else
			depend = New CParamListDependClass(aParam, astrProperty, editdepend, convdepend, m_Dependences.DependenceTables, m_ParseProvider)
		End If
		Return depend
	End Function

	''' <summary>
	''' The dependence relation must parse to a function depend, and that function must report
	''' IsControl. Either failure is traced and returns invalid.
	''' </summary>
	Protected Overridable Function ParseControlClass(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal astrDependence As String) As CProcessDepend
		Dim depend As CProcessDepend = ParseProperty(astrProperty, astrDependence)
		If depend Is CInvalidDepend.Exemplar Then Return CInvalidDepend.Exemplar
		If Not TypeOf depend Is CFunctionDepend Then
			Dim strMessage As String = String.Format("No function defined in edit column")
			m_Context.TraceError(aParam, astrProperty, strMessage)
			Return CInvalidDepend.Exemplar
		End If
		Dim funcdepend As CFunctionDepend = DirectCast(depend, CFunctionDepend)
		If Not funcdepend.IsControl Then
			Dim strMessage As String = String.Format("function in edit column has an invalid return type")
			m_Context.TraceError(aParam, astrProperty, strMessage)
			Return CInvalidDepend.Exemplar
		End If
		Dim controldepend As CParamControlClass = New CParamControlClass(aParam, astrProperty, funcdepend)
		Return controldepend

	End Function

	''' <summary>
	''' Parses every column of the named table as view properties and keeps partly parsed results
	''' (abIgnoreError is True). It calls the private ParseTable directly, so the current m_Block is
	''' used unchanged. An empty name returns Nothing without a trace.
	''' </summary>
	Protected Function CreateLabelTable(ByVal astrTableName As String, ByVal astrProperty As String) As CZenvitecDependTable
		If astrTableName = String.Empty Then Return Nothing
		Dim tbl As CZenvitecTable = New CZenvitecTable
		If Not tbl.Open(m_ModelDatabase, astrTableName) Then
			Dim strMessage As String = String.Format("Table {0} not found in database {1}", astrTableName, m_ModelDatabase.Name)
			m_Context.TraceError(strMessage)
			Return Nothing
		End If
		Return ParseTable(tbl, String.Empty, True, True)
	End Function

	''' <summary>
	''' The class must match an entry in the class table, otherwise it is reported as unsupported.
	''' The cache key joins the parameter name, edit, conversion and dependence with ";" and adds
	''' the block prefix. For example, block B1, parameter P3, edit "%5.2f" and empty conversion and
	''' dependence give "B1:P3;%5.2f;;". Invalid results are not cached.
	''' </summary>
	Protected Function ParseClass(ByVal aParam As CParameter, ByVal astrClass As String, ByVal astrEdit As String, ByVal astrConvert As String, ByVal astrDependence As String) As CProcessDepend
		'Check of class definition of "PARAMCLASS" in table PARAMETER

		Dim bIsDefaultCreator As Boolean = True
		Dim creator As CreatorDelegate = GetCreator(astrClass, m_gClassTable, bIsDefaultCreator)
		If bIsDefaultCreator Then
			Dim strMessage As String = String.Format("parameter class {0} not supported", astrClass)
			m_Context.TraceError(aParam, "PARAMCLASS", strMessage)
			Return CInvalidDepend.Exemplar
		End If

		Dim depend As CProcessDepend = CInvalidDepend.Exemplar
		Try
			Dim uniquestr As String = String.Join(";", New String() {aParam.Name, astrEdit, astrConvert, astrDependence})
			uniquestr = GetUniqueKey(uniquestr, m_Context.InitialParameter)
			Dim tmproc As CProcessDepend = m_Dependences.GetDepend(uniquestr)
			' An entry that is already cached as invalid is traced again with the class columns,
			' so each use of it shows up in the log.
			If tmproc Is CInvalidDepend.Exemplar Then
				Dim strMessage As String = String.Format("invalid dependence {0} - {1} - {2}", astrClass, astrEdit, astrConvert)
				m_Context.TraceError(aParam, "PARAMCLASS", strMessage)
				Return CInvalidDepend.Exemplar
			End If
			Dim paramclass As CParameterClass = CParameterClass.TryCast(tmproc)
			If Not paramclass Is Nothing Then Return paramclass

			' The argument order here is the order that CreateValueClass, CreateStringClass,
			' CreateListClass and CreateControlClass index into.
			Dim args() As String = New String() {astrClass, astrEdit, astrConvert, astrDependence}
			depend = creator(Me, args, aParam, astrClass, Nothing)
			If depend Is CInvalidDepend.Exemplar Then Return depend
			m_Dependences.AddDepend(uniquestr, depend)
		Catch ex As Exception
			m_Context.TraceException(ex)
		End Try
		Return depend
	End Function

	''' <summary>
	''' Reads the class, edit and conversion columns for aParam's row. A PARAMCLASS value that
	''' starts with "=" forces the CONTROL class, whatever the class column says. An empty class
	''' returns invalid without a trace.
	''' </summary>
	Protected Overridable Function ParseParamClass(ByVal aParam As CParameter) As CProcessDepend
		If Not m_ParamTable.IsOpen Then Return CInvalidDepend.Exemplar
		Dim iparam As Integer = m_ParamTable.Find("ID", aParam.Name, 0)
		Dim strClass As String = m_ParamTable.GetClass(iparam)
		If strClass = String.Empty Then Return CInvalidDepend.Exemplar

		Dim strDependence As String = m_ParamTable.GetItemString(iparam, "PARAMCLASS")
		If IsFuncRef(strDependence) Then strClass = CCONTROL
		Dim strEdit As String = m_ParamTable.GetEdit(iparam)
		Dim strConvert As String = m_ParamTable.GetConversion(iparam)
		Return ParseClass(aParam, strClass, strEdit, strConvert, strDependence)
	End Function

	''' <summary>
	''' The parameter must have a list class with a two-column conversion. The second conversion
	''' column is replaced by astrColumn, so "Value,Name" with astrColumn "Label" becomes
	''' "Value,Label". The result is then parsed as an ordinary class, under its own cache key.
	''' </summary>
	Protected Overridable Function ParseParamListClass(ByVal aParam As CParameter, ByVal astrProperty As String, ByVal astrColumn As String) As CProcessDepend
		If Not m_ParamTable.IsOpen Then Return CInvalidDepend.Exemplar
		Dim iparam As Integer = m_ParamTable.Find("ID", aParam.Name, 0)
		If Not m_ParamTable.IsListClass(iparam) Then
			Dim strMessage As String = String.Format("invalid class {0}", m_ParamTable.GetClass(iparam))
			m_Context.TraceError(aParam, astrProperty, strMessage)
			Return CInvalidDepend.Exemplar
		End If
		Dim conversion As String = m_ParamTable.GetConversion(iparam)
		Dim columns() As String = conversion.Split(","c)
		If columns.Length <> 2 Then
			Dim strMessage As String = String.Format("invalid value {0} of property conversion", m_ParamTable.GetConversion(iparam))
			m_Context.TraceError(aParam, astrProperty, strMessage)
			Return CInvalidDepend.Exemplar
		End If
		' When the property is itself a list class name, the table named in the PARAMCLASS column
		' must contain astrColumn. Every label table listed in that column is then parsed in
		' advance.
		If CZenvitecParameterTable.IsListClass(astrProperty) Then
			Dim tblParamClass As New CZenvitecTable
			Dim bOpen As Boolean = tblParamClass.Open(m_ModelDatabase, m_ParamTable.GetParamClass(iparam))
			If Not bOpen OrElse Not tblParamClass.ColExists(astrColumn) Then
				Dim strMessage As String = String.Format("table {0} or column {1} not found", m_ParamTable.GetParamClass(iparam), astrColumn)
				m_Context.TraceError(aParam, astrProperty, strMessage)
				Return CInvalidDepend.Exemplar
			End If

			' Return values are ignored. Each parsed label table stays in m_Dependences under its
			' table name, where later lookups find it.
			For irow As Integer = 0 To tblParamClass.RowCount - 1
				CreateLabelTable(tblParamClass.GetItemString(irow, astrColumn), astrProperty)
			Next
		End If

		Dim strClass As String = m_ParamTable.GetClass(iparam)
		Dim strEdit As String = m_ParamTable.GetEdit(iparam)
		Dim strDependence As String = m_ParamTable.GetItemString(iparam, "PARAMCLASS")

		columns(1) = astrColumn
		Return ParseClass(aParam, strClass, strEdit, String.Join(",", columns), strDependence)
	End Function

	''' <summary>
	''' CViewPropertyDepend.Parse receives the parser itself, so it can call back into the public
	''' parse methods for the column relation.
	''' </summary>
	Protected Overridable Function ParseViewProperty(ByVal astrProperty As String, ByVal astrRelation As String) As CProcessDepend
		'a viewproperty is a column name in the view table relating to
		'   a: the viewtables first column
		'   b: the conversion table
		'   c: the special data table

		'define and parse the variant class
		Dim depend As New CViewPropertyDepend
		If Not depend.Parse(Me, astrProperty, astrRelation) Then Return CInvalidDepend.Exemplar
		Return depend
	End Function

#End Region

#Region " PUBLIC PARSERS "
	''' <summary>
	''' Also true for "&amp;T", "&amp;VER.", "&amp;CALLER" and the pseudo references, because they
	''' all start with "&amp;".
	''' </summary>
	Public Shared Function IsParamRef(ByVal astrItem As String) As Boolean
		Return astrItem.StartsWith(PARAMREF)
	End Function

	Public Shared Function IsFuncRef(ByVal astrItem As String) As Boolean
		Return astrItem.StartsWith(FUNCREF)
	End Function

	''' <summary>
	''' Classifies column names, not relation values. ParseParamProp passes it the property name.
	''' </summary>
	Public Shared Function IsProtocol(ByVal astrItem As String) As Boolean
		Return CZenvitecSDCTable.IsProtocol(astrItem)
	End Function

	''' <summary>
	''' "1..10" counts as a range. A quoted text or a function relation never counts, even when it
	''' contains "..".
	''' </summary>
	Public Shared Function IsRange(ByVal astrItem As String) As Boolean
		If astrItem.StartsWith("""") OrElse IsFuncRef(astrItem) Then Return False
		Return astrItem.IndexOf("..") <> -1
	End Function

	''' <summary>
	''' "=f" without parentheses passes. "=f(a,b)" passes. "=f(a,)" fails on the empty second
	''' argument. "=f(a)x" fails because ")" is not the last character. A comma before the first "("
	''' also fails. The loop starts at index 1, so "=f()" passes with one empty first argument.
	''' </summary>
	Public Shared Function IsRangeFunc(ByVal astrItem As String) As Boolean
		'a range func is an order function call surrounded by paranthesis
		If astrItem.StartsWith("""") Then Return False
		Dim iPara As Integer, iComma As Integer, iNextPara As Integer
		Dim strTest As String = astrItem.Trim()
		If Not strTest.StartsWith(FUNCREF) Then Return False
		iPara = strTest.IndexOf("("c)
		iNextPara = strTest.LastIndexOf(")"c)
		iComma = strTest.IndexOf(","c)
		If iPara = -1 Then
			If iNextPara <> -1 OrElse iComma <> -1 Then Return False
			Return True
		End If
		If iNextPara <> strTest.Length - 1 OrElse iPara > iNextPara OrElse (iComma <> -1 AndAlso iPara > iComma) Then Return False
		' Spaces are removed before splitting, so an argument made only of spaces counts as empty.
		strTest = strTest.Substring(iPara + 1, iNextPara - iPara - 1)
		strTest = strTest.Replace(" ", "")
		Dim args() As String = strTest.Split(","c)
		For iArg As Integer = 1 To args.Length - 1
			If args(iArg) = String.Empty Then Return False
		Next
		Return True
	End Function

	''' <summary>
	''' Drops exactly the first character, so "&amp;P3" gives "P3" and "=f" gives "f". The input
	''' needs at least one character.
	''' </summary>
	Public Shared Function GetNameFromRef(ByVal astrItem As String) As String
		Dim strName As String = astrItem.Substring(1)
		Return strName
	End Function

	''' <summary>
	''' Wraps the text in double quotes, which is the form that CreateConstant, IsRange and
	''' ParseRange treat as a literal.
	''' </summary>
	Public Shared Function MakeConstantString(ByVal astrProperty As String) As String
		Return """" & astrProperty & """"
	End Function

	Public ReadOnly Property Database() As CZenvitecDatabase
		Get
			' Requires the model database passed to the constructor.
			Return m_ModelDatabase.Database
		End Get
	End Property

	''' <summary>
	''' Any text that starts with a basic table key, including "$", "&amp;", "=", "STRUCT_",
	''' "#WHERE" and "VAR_", is refused. Unlike CreateConstant, surrounding quotes are kept in the
	''' value.
	''' </summary>
	Public Function ParseConst(ByVal astrRelation As String) As CProcessDepend
		'a const begins with any character except of the basic table keys and may surrounded by quotation mark """
		For Each item As TItem In m_gBasicTable.m_Items
			If astrRelation.StartsWith(item.strKey) Then Return CInvalidDepend.Exemplar
		Next
		Return New CConstValueDepend(astrRelation)
	End Function

	''' <summary>
	''' Main dispatcher. With a current parameter, an unquoted "0..100" is first tried as that
	''' parameter's "Range" and falls back to a constant. Every other relation gets its pseudo
	''' references substituted and is dispatched by prefix, so "=f(x)" reaches CreateFunction and
	''' plain "12" reaches CreateConstant. An exception from the creator is traced and the result
	''' stays invalid.
	''' </summary>
	Public Function ParseProperty(ByVal astrProperty As String, ByVal astrRelation As String) As CProcessDepend
		astrRelation = astrRelation.Trim()

		'	check for explicit formulation of parameter ranges.
		Dim depend As CProcessDepend = CInvalidDepend.Exemplar
		If (Not m_Parameter Is Nothing) And IsRange(astrRelation) Then
			depend = ParseRange(m_Parameter, astrRelation, "Range")
			If depend Is CInvalidDepend.Exemplar Then depend = ParseConst(astrRelation)
			Return depend
		End If

		' Only the substituted text is looked up and passed on. The caller's relation string is
		' otherwise left as it was.
		Dim args() As String = New String() {SubstRelation(astrRelation)}

		Dim bIsDefaultCreator As Boolean = True
		Dim creator As CreatorDelegate = GetCreator(args(0), m_gBasicTable, bIsDefaultCreator)
		Try
			depend = creator(Me, args, m_Parameter, astrProperty, Nothing)
		Catch e As Exception
			m_Context.TraceException(e)
		End Try
		Return depend
	End Function

	''' <summary>
	''' Only view property tables route properties listed in CViewProperties through the variant
	''' table. Everything else goes to the plain overload. The cache key is "property;relation"
	''' without a block prefix, so equal view properties are shared across blocks. An empty relation
	''' gives the null depend.
	''' </summary>
	Public Function ParseProperty(ByVal astrProperty As String, ByVal astrRelation As String, ByVal abIsViewProperty As Boolean) As CProcessDepend
		If Not abIsViewProperty OrElse Not CViewProperties.Contains(astrProperty) Then Return ParseProperty(astrProperty, astrRelation)
		If astrRelation = String.Empty Then Return CNullDepend.Exemplar

		Dim uniquestr As String = String.Join(";", New String() {astrProperty, astrRelation})
		Dim depend As CProcessDepend = m_Dependences.GetViewPropertyDepend(uniquestr)
		If Not depend Is Nothing Then Return depend

		Dim bIsDefaultCreator As Boolean = True
		Dim creator As CreatorDelegate = GetCreator(VIEWPROPERTY, m_gVariantTable, bIsDefaultCreator)
		depend = creator(Me, New String() {astrRelation}, Nothing, astrProperty, Nothing)
		If depend Is CInvalidDepend.Exemplar Then Return CInvalidDepend.Exemplar
		m_Dependences.AddDepend(uniquestr, depend)
		Return depend
	End Function

	''' <summary>
	''' Needs a parameter and rejects quoted text. An empty range gives the null depend. The key
	''' joins parameter name, range and property with ";" and adds the block prefix. Only the
	''' SingleDepend of a successful parse is cached, and a failed parse is traced with the range
	''' text.
	''' </summary>
	Public Function ParseRange(ByVal aParam As CParameter, ByVal astrRange As String, ByVal astrProperty As String) As CProcessDepend
		'parse range (simple, complex, functional)
		'need's parameter to be defined, otherwise invalid depend
		If aParam Is Nothing OrElse astrRange.StartsWith("""") Then Return CInvalidDepend.Exemplar
		If astrRange = String.Empty Then Return CNullDepend.Exemplar

		Dim uniquestr As String = String.Join(";", New String() {aParam.Name, astrRange, astrProperty})
		uniquestr = GetUniqueKey(uniquestr, m_Context.InitialParameter)
		Dim depend As CProcessDepend = m_Dependences.GetParamRangeDepend(uniquestr)
		If Not depend Is Nothing Then Return depend
		Dim rangedepend As New CParamRangeDepends(aParam)
		If Not rangedepend.Parse(Me, astrRange, astrProperty) Then
			Dim strMessage As String = String.Format("invalid item {0}", astrRange)
			m_Context.TraceError(aParam, astrProperty, strMessage)
			Return CInvalidDepend.Exemplar
		End If
		depend = rangedepend.SingleDepend
		m_Dependences.AddDepend(uniquestr, depend)
		Return depend
	End Function

	''' <summary>
	''' Reads the range and class columns for aParam's row. PrepareRangeToParse adapts the range
	''' text to the class before it goes to the string overload.
	''' </summary>
	Public Function ParseRange(ByVal aParam As CParameter, ByVal astrProperty As String) As CProcessDepend
		If Not m_ParamTable.IsOpen Then Return CInvalidDepend.Exemplar
		Dim iparam As Integer = m_ParamTable.Find("ID", aParam.Name, 0)

		Dim strRange As String = m_ParamTable.GetRange(iparam)
		Dim strClass As String = m_ParamTable.GetClass(iparam)
		strRange = CZenvitecParameterTable.PrepareRangeToParse(strRange, strClass)
		Return ParseRange(aParam, strRange, astrProperty)
	End Function

	''' <summary>
	''' Checked in order: the PARAMCLASS property gives the class, range properties give the range,
	''' and protocol columns are taken as constants. Any other column is parsed as a relation. A
	''' missing parameter row or column is traced and returns invalid.
	''' </summary>
	Public Function ParseParamProp(ByVal aParam As CParameter, ByVal astrProperty As String) As CProcessDepend
		If Not m_ParamTable.IsOpen Then Return CInvalidDepend.Exemplar
		If (astrProperty = "PARAMCLASS") Then Return ParseParamClass(aParam)

		If CParamRangeDepend.IsRangeProperty(astrProperty) Then Return ParseRange(aParam, astrProperty)

		Dim iparam As Integer = m_ParamTable.Find("ID", aParam.Name, 0)
		If iparam <> -1 AndAlso m_ParamTable.ColExists(astrProperty) Then
			Dim strRelation As String = m_ParamTable.GetItemString(iparam, astrProperty)
			If IsProtocol(astrProperty) Then Return ParseConst(strRelation)
			Return ParseProperty(astrProperty, strRelation)
		Else
			Dim strMessage As String = String.Format("parameter or property not found")
			m_Context.TraceError(aParam, astrProperty, strMessage)
			Return CInvalidDepend.Exemplar
		End If
	End Function

	''' <summary>
	''' When no block is active, the device block is used for the cache keys during this call, and
	''' the previous value is restored afterwards. Parse errors are ignored, so a partly parsed
	''' table is still returned and cached.
	''' </summary>
	Public Function ParseTable(ByVal aTable As CZenvitecTable, ByVal astrColumn As String, ByVal abIsViewProperty As Boolean) As CZenvitecDependTable
		'try to set the calling block to the device block.
		'This can only be done as parse table access is always called after parsing of all devices.
		Dim curBlock As CBlock = m_Block
		If m_Block Is Nothing Then
			m_Block = GetDeviceBlock()
			If m_Block Is Nothing Then
				Return Nothing
			End If
		End If
		Dim deptbl As CZenvitecDependTable = ParseTable(aTable, astrColumn, abIsViewProperty, True)
		m_Block = curBlock
		Return deptbl
	End Function

	''' <summary>
	''' A table that cannot be opened returns Nothing without a trace.
	''' </summary>
	Public Function ParseTable(ByVal astrTableName As String, ByVal astrColumn As String, ByVal abIsViewProperty As Boolean) As CZenvitecDependTable
		Dim tblBase As New CZenvitecTable
		If Not tblBase.Open(m_ModelDatabase, astrTableName) Then Return Nothing
		Return ParseTable(tblBase, astrColumn, abIsViewProperty)
	End Function

	''' <summary>
	''' Switches both m_Block and m_ParamTable to the device block. Afterwards m_Block is reset to
	''' Nothing, while m_ParamTable keeps the device block's table.
	''' </summary>
	Public Function ParseBlockLinkedTable(ByVal aTable As CZenvitecTable) As CZenvitecDependTable
		'parse a blocklinked table linked to the context free parameter table of the device block.
		If m_Blocks Is Nothing Then Return Nothing
		m_Block = GetDeviceBlock()
		If m_Block Is Nothing Then Return Nothing
		m_ParamTable = OpenContextFreeParamTable(m_Block.Name)
		Dim depTable As CZenvitecDependTable = Nothing
		If m_ParamTable.IsOpen Then
			depTable = ParseTable(aTable, String.Empty, False, True)
		End If
		m_Block = Nothing
		Return depTable
	End Function


	''' <summary>
	''' Parses the joined tree table in the device block's context, inside its own sub-parse scope.
	''' The result of Parse is not checked, and the table is not added to the dependence cache.
	''' </summary>
	Public Function ParseGroups() As CZenvitecDependTable
		If m_Groups Is Nothing Then Return Nothing

		Dim tbl As New CZenvitecJoinedTreeTable
		If Not tbl.Open(m_ModelDatabase.Database) Then Return Nothing
		m_Block = GetDeviceBlock()
		If m_Block Is Nothing Then Return Nothing

		m_Context.StartSubParse("groups")
		m_ParamTable = OpenContextFreeParamTable(m_Block.Name)
		Dim tblDepend As New CZenvitecDependTable
		tblDepend.Parse(Me, tbl, False)
		m_Context.SubParseCompleted("groups")
		m_Block = Nothing
		Return tblDepend
	End Function

	''' <summary>
	''' Builds a grid with one row per block tag and one column per property of the block's
	''' parameter table. Each cell is parsed with m_Parameter set to that row's tag. A cell
	''' exception is traced and stores the invalid depend, so the other cells are still parsed. An
	''' exception outside the cells stops the remaining rows.
	''' </summary>
	Public Function ParseBlock(ByVal aBlock As CBlock) As CZenvitecDependTable
		m_ParamTable = OpenContextFreeParamTable(aBlock.Name)
		If Not m_ParamTable.IsOpen Then Return Nothing
		m_Block = aBlock
		Dim properties() As String = m_ParamTable.Properties
		Dim tblDepend As New CZenvitecDependTable
		tblDepend.Create(m_Block.Tags.Count, properties)
		Dim irow As Integer = 0
		Try
			m_Context.StartSubParse(aBlock.Name)
			For irow = 0 To tblDepend.RowCount - 1
				m_Parameter = m_Block.Tags(irow)
				For icol As Integer = 0 To tblDepend.ColCount - 1
					m_Context.PushSource(m_ParamTable, properties(icol), m_Parameter)
					Dim procdep As CProcessDepend = CInvalidDepend.Exemplar
					Try
						procdep = ParseParamProp(m_Parameter, properties(icol))
					Catch exCell As Exception
						m_Context.TraceException(exCell)
					End Try
					tblDepend.SetDepend(irow, icol, procdep)
					' Set after every cell, so it holds the result of the cell that was parsed
					' last.
					m_Context.Failed = (procdep Is CInvalidDepend.Exemplar)
					m_Context.PopSource()
				Next
			Next
		Catch ex As Exception
			m_Context.TraceException(ex)
		End Try
		m_Block = Nothing
		m_Context.SubParseCompleted(aBlock.Name)
		Return tblDepend
	End Function

	''' <summary>
	''' Goes through the public ParseTable, so the device block supplies the cache prefix when no
	''' block is active.
	''' </summary>
	Public Function ParseSeparators() As CZenvitecDependTable
		Dim tblSeparators As New CZenvitecSeparatorTable
		If Not tblSeparators.Open(Database) Then Return Nothing
		Dim tblDepend As CZenvitecDependTable = ParseTable(tblSeparators, String.Empty, False)
		Return tblDepend
	End Function

#End Region

#End Region

#Region " PROPERTIES "
	''' <summary>
	''' The fields are stored even when False is returned. ParseTreeRef, ParseGroups and
	''' ParseBlockLinkedTable then return early because of the missing lists.
	''' </summary>
	Public Function Create(ByVal aGroups As CProcessGroupList, ByVal aBlocks As CProcessBlockList, ByVal aDevBlockName As CProcessKey, ByVal aGlobalData As IMirrorGlobalData) As Boolean
		m_Groups = aGroups
		m_Blocks = aBlocks
		m_DevBlockName = aDevBlockName
		m_GlobalData = aGlobalData
		If m_Groups Is Nothing OrElse m_Blocks Is Nothing Then Return False
		Return True
	End Function

	Friend ReadOnly Property Context() As CParserContext
		Get
			Return m_Context
		End Get
	End Property

	Friend ReadOnly Property AppPath() As String
		Get
			' Needs the global data supplied to Create.
			Return m_GlobalData.Environment.AppPath
		End Get
	End Property

	''' <summary>
	''' Replacing the collection lets parsers share or reset the cache of parsed depends and tables.
	''' </summary>
	Public Property Dependences() As CParserCollection
		Get
			Return m_Dependences
		End Get
		Set(ByVal value As CParserCollection)
			m_Dependences = value
		End Set
	End Property

	Public Sub CloseModelBase()
		m_ModelDatabase.Close()
	End Sub
#End Region

#Region " DATA "
	Private m_Context As CParserContext = Nothing
	Private m_ModelDatabase As CZenvitecModelDatabase = Nothing
	''' <summary>
	''' The parameter table of the block being parsed. ParseBlock, ParseGroups and
	''' ParseBlockLinkedTable set it, and ParseParamProp, ParseRange and the class parsers read it.
	''' </summary>
	Private m_ParamTable As CZenvitecContextFreeParamTable = Nothing
	Private m_Groups As CProcessGroupList = Nothing
	Private m_Blocks As CProcessBlockList = Nothing
	Private m_DevBlockName As CProcessKey = Nothing
	Private m_Group As CGroup = Nothing
	''' <summary>
	''' The block whose name prefixes every cache key built by GetUniqueKey. It is Nothing between
	''' block, group and linked-table parses.
	''' </summary>
	Private m_Block As CBlock = Nothing
	''' <summary>
	''' The parameter that relations are resolved against. ParseBlock sets it per row, and
	''' ParseParamRef swaps it while a referenced parameter is parsed.
	''' </summary>
	Private m_Parameter As CParameter = Nothing
	''' <summary>
	''' Cache of parsed depends and dependence tables. ParseTable and the Parse methods read it and
	''' add to it.
	''' </summary>
	Private m_Dependences As CParserCollection = New CParserCollection
	Private m_GlobalData As IMirrorGlobalData = Nothing
	''' <summary>
	''' Passed on to list classes and depend list classes. It stays Nothing when the constructor
	''' without a provider is used.
	''' </summary>
	Private m_ParseProvider As IDependParseProvider = Nothing
#End Region
End Class
