' Describes one device command stored in a database, so a generic command layer can query its
' address, type, priorities and per-parameter layout. Open looks a command up by ID in the command
' table supplied by a derived class and copies its header fields. It then picks one of two
' parameter modes from the row's details: a name starting with CMD_ opens a parameter table of
' that name, and any other text becomes a single parameter key. Every per-index accessor checks
' which mode is active, so the parameter table and the single key act as shared state set by Open
' or by [New]. Parameter types are strings, either inline constants or entries in a parameter type
' table, and Parse decodes them using the static lookup tables. AddCmdParameter needs [New] or
' Open to have set the parameter table first.
Imports MIDETRA.DTM.Model.DataModel
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.ProcessModel

''' <summary>
''' Derived classes supply the command table and the sizes for date and unsized types, and may
''' replace TypeTable to add type names.
''' </summary>
Public MustInherit Class CZenvitecCommandDesc
  Inherits CCommandDesc

#Region " Const "

  ''' <summary>
  ''' A Details value starting with this prefix names a per-command parameter table instead of a
  ''' single parameter key; see Open.
  ''' </summary>
  Public Const CMD_PREFIX As String = "CMD_"

  ''' <summary>
  ''' Column names of a per-command parameter table; GetOrder reads a parameter's position from the
  ''' column named by one of these.
  ''' </summary>
  Private Const READREQUESTORDER As String = "Read_RequestOrder"
  Private Const WRITEREQUESTORDER As String = "Write_RequestOrder"
  Private Const READRESPONSEORDER As String = "Read_ResponseOrder"
  Private Const WRITERESPONSEORDER As String = "Write_ResponseOrder"
  Private Const READRESPOPTIONALBLOCK As String = "ReadResp_OptionalBlock"
  Private Const WRITERESPOPTIONALBLOCK As String = "WriteResp_OptionalBlock"
  Private Const PARAMETER As String = "Parameter"

#End Region

#Region " Fields "

  ''' <summary>
  ''' Database that holds all the tables; it stays Nothing with the parameterless constructor, and
  ''' then [New] returns an empty ID.
  ''' </summary>
  Protected m_Database As CZenvitecDatabase = Nothing

  ''' <summary>
  ''' Header values copied from the selected command row by Open and exposed through the read-only
  ''' properties.
  ''' </summary>
  Protected m_Type As CCommand.eType = CCommand.eType.ctUndefined
  Protected m_ReadPriority As Integer = 0
  Protected m_WritePriority As Integer = 0
  Protected m_Address As CCommandAddress = Nothing
  Protected m_ResponseCodes As String = String.Empty


  ''' <summary>
  ''' Set when the parameters live in their own table, either by Open for a CMD_ detail or by [New];
  ''' when Nothing, m_CmdServerKey decides whether the command has one parameter or none.
  ''' </summary>
  Protected m_CmdParamTable As CZenvitecTable = Nothing

  ''' <summary>
  ''' Single parameter key used when Details did not start with CMD_; it is answered for index 0
  ''' only.
  ''' </summary>
  Protected m_CmdServerKey As String = String.Empty

  ''' <summary>
  ''' Opened lazily on first use and then reused for the life of this object.
  ''' </summary>
  Protected m_CommandTable As CZenvitecCommandTable = Nothing
  Protected m_ParamTypeTable As CZenvitecParamTypeTable = Nothing

#End Region

#Region "Types"

#Region " TTypeTableItem "

  ''' <summary>
  ''' Pairs a type name used in the database with its data type; it is protected so derived classes
  ''' can build their own TypeTable.
  ''' </summary>
  Protected Structure TTypeTableItem

    Public strName As String
    Public datatype As CCommandDataType.eDataType

    Public Sub New(ByVal astrName As String, ByVal aDataType As CCommandDataType.eDataType)
      strName = astrName
      datatype = aDataType

    End Sub

  End Structure

#End Region

#Region " TByteOrderTableItem "

  Private Structure TByteOrderTableItem

    Public strName As String
    Public byteorder As CCommandDataType.eByteOrder

    Public Sub New(ByVal astrName As String, ByVal aByteOrder As CCommandDataType.eByteOrder)
      strName = astrName
      byteorder = aByteOrder

    End Sub

  End Structure

#End Region

#Region " TEncodingTableItem "

  Private Structure TEncodingTableItem

    Public strName As String
    Public encoding As CCommandDataType.eStringEncoding

    Public Sub New(ByVal astrName As String, ByVal aEncoding As CCommandDataType.eStringEncoding)
      strName = astrName
      encoding = aEncoding
    End Sub

  End Structure

#End Region

#Region " TStringAttrTableItem "

  Private Structure TStringAttrTableItem

    Public strName As String
    Public attr As CCommandDataType.eStringAttr

    Public Sub New(ByVal astrName As String, ByVal aAttr As CCommandDataType.eStringAttr)
      strName = astrName
      attr = aAttr
    End Sub

  End Structure

#End Region

#End Region

#Region "Type table"

  Private Const [STRING] As String = "STRING"
  Private Const BIT_CODED As String = "BIT_CODED"
  Protected Const RAW As String = "RAW"
  Private Const [DATE] As String = "_DATE"

  ''' <summary>
  ''' Name-to-type table used in both directions. Several names map to one type (BYTE and UINT1 both
  ''' give UINT1), so a reverse lookup returns the first match. The empty name maps to EMPTY.
  ''' </summary>
  Private Shared m_CommonTypeTable As TTypeTableItem() = New TTypeTableItem() _
  {
  New TTypeTableItem(String.Empty, CCommandDataType.eDataType.EMPTY),
  New TTypeTableItem("VOID", CCommandDataType.eDataType.VOID),
  New TTypeTableItem(BIT_CODED, CCommandDataType.eDataType.BIT),
  New TTypeTableItem("INT1", CCommandDataType.eDataType.INT1),
  New TTypeTableItem("INT2", CCommandDataType.eDataType.INT2),
  New TTypeTableItem("INT3", CCommandDataType.eDataType.INT3),
  New TTypeTableItem("INT4", CCommandDataType.eDataType.INT4),
  New TTypeTableItem("UINT1", CCommandDataType.eDataType.UINT1),
  New TTypeTableItem("UINT2", CCommandDataType.eDataType.UINT2),
  New TTypeTableItem("UINT3", CCommandDataType.eDataType.UINT3),
  New TTypeTableItem("UINT4", CCommandDataType.eDataType.UINT4),
  New TTypeTableItem("BYTE", CCommandDataType.eDataType.UINT1),
  New TTypeTableItem("WORD", CCommandDataType.eDataType.UINT2),
  New TTypeTableItem("DWORD", CCommandDataType.eDataType.UINT4),
  New TTypeTableItem("FLOAT", CCommandDataType.eDataType.FLOAT),
  New TTypeTableItem("DOUBLE", CCommandDataType.eDataType.DOUBLE),
  New TTypeTableItem([STRING], CCommandDataType.eDataType.STRING),
  New TTypeTableItem(RAW, CCommandDataType.eDataType.RAW)}

#End Region

#Region " Byte order table "

  ''' <summary>
  ''' Byte order prefixes of type strings such as "INTEL_UINT2".
  ''' </summary>
  Private Shared m_ByteOrderTable As TByteOrderTableItem() = New TByteOrderTableItem() _
  {
      New TByteOrderTableItem("INTEL", CCommandDataType.eByteOrder.boLittleEndian),
      New TByteOrderTableItem("MOTOROLA", CCommandDataType.eByteOrder.boBigEndian),
      New TByteOrderTableItem("INTEL-MSB0", CCommandDataType.eByteOrder.boLittleEndianMSB0),
      New TByteOrderTableItem("MOTOROLA-MSB0", CCommandDataType.eByteOrder.boBigEndianMSB0)
      }

#End Region

#Region " Encoding table "

  ''' <summary>
  ''' Encoding names that begin a string type such as "ASCII STRING:10 FZ".
  ''' </summary>
  Private Shared m_EncodingTable As TEncodingTableItem() = New TEncodingTableItem() _
  {
      New TEncodingTableItem("ASCII", CCommandDataType.eStringEncoding.seASCII),
      New TEncodingTableItem("UTF8", CCommandDataType.eStringEncoding.seUTF8),
      New TEncodingTableItem("UTF16", CCommandDataType.eStringEncoding.seUTF16),
      New TEncodingTableItem("PACKEDASCII", CCommandDataType.eStringEncoding.sePACKEDASCII)
      }

#End Region

#Region " Attribut table "

  ''' <summary>
  ''' Optional attribute that ends a string type after its last space.
  ''' </summary>
  Private Shared m_AttributTable As TStringAttrTableItem() = New TStringAttrTableItem() _
  {
      New TStringAttrTableItem("FZ", CCommandDataType.eStringAttr.saPackedZero),
      New TStringAttrTableItem("FS", CCommandDataType.eStringAttr.saPackedSpace),
      New TStringAttrTableItem("AZ", CCommandDataType.eStringAttr.saCString)
      }

#End Region

#Region " Constructors/Destructors "

  ''' <summary>
  ''' Leaves m_Database Nothing, so [New] returns an empty ID.
  ''' </summary>
  Protected Sub New()

  End Sub

  Public Sub New(ByVal aDatabase As CZenvitecDatabase)
    m_Database = aDatabase
  End Sub

#End Region

#Region " Common "

#Region " Format data type "

  ''' <summary>
  ''' Reverse lookup in TypeTable, used when a parameter's type name is written to the parameter
  ''' type table. The first matching row wins, so UINT2 is written as "UINT2" and never as "WORD".
  ''' An unknown type is traced and yields an empty name.
  ''' </summary>
  Private Function GetDataTypeString(ByVal aDataType As CCommandDataType.eDataType) As String

    Dim i As Integer

    For i = 0 To TypeTable.Length - 1
      If TypeTable(i).datatype = aDataType Then
        Return TypeTable(i).strName
      End If

    Next i

    CTraceLog.TraceError("Invalid data type {0}", aDataType.ToString)
    Return String.Empty

  End Function

#End Region

#Region " Parse constant "

  ''' <summary>
  ''' Treats a parameter key of the form value:type as an inline constant. The key is split at the
  ''' first colon, so "5:UINT1" gives value "5" of type UINT1, and "AB:ASCII STRING:2" keeps the
  ''' whole type "ASCII STRING:2". Returns False when there is no colon, the type does not parse, or
  ''' the parsed value is empty. aConstValue stays unassigned in the first two cases.
  ''' </summary>
  Private Function ParseConstant(ByVal anIndex As Integer, ByRef aDataType As CCommandDataType, ByRef aConstValue As CProcessValue) As Boolean

    Dim iPos As Integer = 0
    Dim strDataType As String = String.Empty
    Dim strStringValue As String = GetServerKey(anIndex)

    iPos = strStringValue.IndexOf(":")
    If iPos = -1 Then
      Return False
    End If

    Dim strValue As String = strStringValue.Substring(0, iPos)
    strDataType = strStringValue.Substring(iPos + 1)

    aDataType = Parse(strDataType)
    If aDataType.IsEmpty Then
      Return False
    End If

    ' The value is converted to the type's MirrorType, and success is judged only by whether the
    ' result is empty.
    aConstValue = CProcessValue.TryParse(strValue, aDataType.MirrorType)

    Return Not aConstValue.IsEmpty
  End Function

#End Region

#Region " Get order "

  ''' <summary>
  ''' Reads an integer from the named column of the parameter row at anIndex. In single-key mode,
  ''' index 0 has order 0 and any other index gets -1. With a parameter table, an empty cell or
  ''' non-integer text gives -1, and the latter is also traced.
  ''' </summary>
  Private Function GetOrder(ByVal anIndex As Integer, ByVal astrOrder As String) As Integer

    Dim strOrder As String = String.Empty
    Dim iRead As Integer

    If m_CmdParamTable Is Nothing Then

      If m_CmdServerKey <> String.Empty AndAlso
        anIndex = 0 Then

        Return 0
      End If

      Return -1
    End If

    strOrder = m_CmdParamTable.GetItemString(anIndex, astrOrder)
    If strOrder = String.Empty Then
      Return -1
    End If

    Try
      iRead = Integer.Parse(strOrder)

    Catch ex As Exception
      CTraceLog.TraceErrorException(ex)
      Return -1

    End Try

    Return iRead

  End Function


#End Region

#Region " Get data type "

  ''' <summary>
  ''' Exact, case-sensitive name lookup in TypeTable. An empty name quietly gives EMPTY, while an
  ''' unknown name is traced and also gives EMPTY.
  ''' </summary>
  Private Overloads Function GetDataType(ByVal astrDataType As String) As CCommandDataType.eDataType
    Dim i As Integer

    If astrDataType = String.Empty Then
      Return CCommandDataType.eDataType.EMPTY
    End If

    For i = 0 To TypeTable.Length - 1
      If TypeTable(i).strName = astrDataType Then
        Return TypeTable(i).datatype
      End If
    Next i

    CTraceLog.TraceError("Invalid data type {0}", astrDataType)
    Return CCommandDataType.eDataType.EMPTY

  End Function

#End Region

#Region " Get byte order "

  ''' <summary>
  ''' The same exact-match lookup for byte order names: an empty name gives boUndef silently, and an
  ''' unknown one is traced.
  ''' </summary>
  Private Shared Function GetByteOrder(ByVal astrByteOrder As String) As CCommandDataType.eByteOrder
    Dim i As Integer


    If astrByteOrder = String.Empty Then
      Return CCommandDataType.eByteOrder.boUndef
    End If

    For i = 0 To m_ByteOrderTable.Length - 1
      If m_ByteOrderTable(i).strName = astrByteOrder Then
        Return m_ByteOrderTable(i).byteorder
      End If

    Next i

    CTraceLog.TraceError("Invalid byte order {0}", astrByteOrder)
    Return CCommandDataType.eByteOrder.boUndef

  End Function

#End Region

#Region " Get encoding "

  ''' <summary>
  ''' The same lookup for encoding names; empty or unknown names give seUndef.
  ''' </summary>
  Private Shared Function GetEncoding(ByVal astrEncoding As String) As CCommandDataType.eStringEncoding
    Dim i As Integer

    If astrEncoding = String.Empty Then
      Return CCommandDataType.eStringEncoding.seUndef
    End If

    For i = 0 To m_EncodingTable.Length - 1
      If m_EncodingTable(i).strName = astrEncoding Then
        Return m_EncodingTable(i).encoding
      End If

    Next i

    CTraceLog.TraceError("Invalid encoding {0}", astrEncoding)
    Return CCommandDataType.eStringEncoding.seUndef


  End Function

#End Region

#Region " Get attribute "

  ''' <summary>
  ''' The same lookup for string attributes; empty or unknown names give saUndef.
  ''' </summary>
  Private Shared Function GetAttribute(ByVal astrAttr As String) As CCommandDataType.eStringAttr
    Dim i As Integer
    If astrAttr = String.Empty Then
      Return CCommandDataType.eStringAttr.saUndef
    End If

    For i = 0 To m_AttributTable.Length - 1
      If m_AttributTable(i).strName = astrAttr Then
        Return m_AttributTable(i).attr
      End If
    Next i

    CTraceLog.TraceError("Invalid attribut {0}", astrAttr)
    Return CCommandDataType.eStringAttr.saUndef

  End Function

#End Region

#Region " Is encoding "

  ''' <summary>
  ''' Prefix test only: any string starting with an encoding name counts, whether or not STRING
  ''' follows. Parse checks that separately with IsString.
  ''' </summary>
  Protected Shared Function IsEncoding(ByVal astrDataType As String) As Boolean
    Dim i As Integer
    For i = 0 To m_EncodingTable.Length - 1
      If astrDataType.StartsWith(m_EncodingTable(i).strName) Then
        Return True
      End If
    Next i
    Return False
  End Function

#End Region

#Region " Open param table "

  ''' <summary>
  ''' Reuses the current parameter table when it already has the requested name. Otherwise it opens
  ''' the named table from m_Database and replaces the current one only if opening succeeds, so a
  ''' failure keeps the previous table.
  ''' </summary>
  Protected Function OpenCmdParamTable(ByVal astrName As String) As Boolean

    Try

      If Not m_CmdParamTable Is Nothing AndAlso
        m_CmdParamTable.TableName = astrName Then

        Return True
      End If

      Dim tbl As New CZenvitecTable()

      If Not tbl.Open(m_Database, astrName) Then
        Return False
      End If

      m_CmdParamTable = tbl

      Return True

    Catch ex As Exception
      CTraceLog.TraceErrorException(ex)
    End Try

    Return False

  End Function

#End Region

#Region " Open command table "

  ''' <summary>
  ''' Asks the derived class for the command table once and caches it only after it opens; any
  ''' exception is traced and reported as False.
  ''' </summary>
  Protected Function OpenCommandTable() As Boolean

    Try
      If Not m_CommandTable Is Nothing Then
        Return True
      End If

      Dim tbl As CZenvitecCommandTable = GetCommandTable()
      If Not tbl.Open() Then
        Return False
      End If

      m_CommandTable = tbl
      Return True

    Catch ex As Exception
      CTraceLog.TraceErrorException(ex)

    End Try

    Return False

  End Function

#End Region

#Region " Open param type table "

  ''' <summary>
  ''' The same open-once caching for the parameter type table, which maps parameter keys to type
  ''' strings.
  ''' </summary>
  Protected Function OpenParamTypeTable() As Boolean

    Try
      If Not m_ParamTypeTable Is Nothing Then
        Return True
      End If

      Dim tbl As New CZenvitecParamTypeTable()
      If Not tbl.Open(m_Database) Then
        Return False
      End If

      m_ParamTypeTable = tbl
      Return True

    Catch ex As Exception
      CTraceLog.TraceErrorException(ex)

    End Try

    Return False

  End Function

#End Region

#Region " Type identification (gather different function to simplify overriding in derivated classes"

#Region " Is byte ordered type "

  ''' <summary>
  ''' A type is byte ordered when it starts with a byte order name, e.g. "MOTOROLA_INT4";
  ''' "INTEL-MSB0_UINT2" also matches through its INTEL prefix.
  ''' </summary>
  Protected Overrides Function IsByteOrderedType(ByVal astrDataType As String) As Boolean
    Dim i As Integer
    For i = 0 To m_ByteOrderTable.Length - 1
      If astrDataType.StartsWith(m_ByteOrderTable(i).strName) Then
        Return True
      End If
    Next i
    Return False

  End Function

#End Region

#Region " Is date "

  ''' <summary>
  ''' Date types are recognised only by the _DATE suffix.
  ''' </summary>
  Protected Overrides Function IsDate(ByVal astrDataType As String) As Boolean

    Return astrDataType.EndsWith([DATE])

  End Function

#End Region

#Region " Is string "

  ''' <summary>
  ''' Requires an encoding name followed by a space and STRING, e.g. "UTF8 STRING:20".
  ''' </summary>
  Protected Overrides Function IsString(ByVal astrDataType As String) As Boolean

    Dim i As Integer

    For i = 0 To m_EncodingTable.Length - 1
      If astrDataType.StartsWith(m_EncodingTable(i).strName & " " & [STRING]) Then
        Return True
      End If
    Next i

    Return False

  End Function

#End Region

#Region " Is elementary "

  ''' <summary>
  ''' BIT_CODED and RAW types take the sized branch in Parse; every other string counts as
  ''' elementary.
  ''' </summary>
  Protected Overrides Function IsElementary(ByVal astrDataType As String) As Boolean

    If astrDataType.StartsWith(BIT_CODED) OrElse
      astrDataType.StartsWith(RAW) Then
      Return False
    End If
    Return True

  End Function
#End Region

#End Region

#Region " New command desk "

  ''' <summary>
  ''' Creates an empty parameter table and registers a new command. It returns an empty ID when
  ''' there is no database, a table of that name exists, the command table cannot be opened, or the
  ''' table cannot be created. The table joins the database and becomes the current parameter table
  ''' only when the command table returns a non-empty ID, so AddCmdParameter can follow directly.
  ''' </summary>
  Public Function [New](ByVal astrName As String, ByVal aType As CCommand.eType) As String
    Dim tbl As CZenvitecTable
    Dim strID As String
    Dim Cols As String()

    If m_Database Is Nothing OrElse
      m_Database.ContainsTable(astrName) Then

      Return String.Empty
    End If

    If Not OpenCommandTable() Then
      Return String.Empty
    End If

    tbl = New CZenvitecTable()

    ' This column order must match the value order of the row built in AddCmdParameter.
    Cols = New String() {"ID",
                         READREQUESTORDER,
                         WRITEREQUESTORDER,
                         READRESPONSEORDER,
                         WRITERESPONSEORDER,
                         PARAMETER}

    If Not tbl.[New](astrName, Cols) Then

      Return String.Empty
    End If

    strID = m_CommandTable.Add(astrName, aType)

    If strID <> String.Empty Then
      m_Database.AddTable(tbl)
      m_CmdParamTable = tbl
    End If

    Return strID

  End Function

#End Region

#Region " Add command parameter "

  ''' <summary>
  ''' Adds a parameter to the current command. A name already present in the Parameter column, or as
  ''' an ID in the parameter type table, is refused. Otherwise the type row is written before the
  ''' parameter row. The new row's ID is the row count before insertion, so the first parameter gets
  ''' "0" and the second "1". Its order columns are left empty, which GetOrder reads as -1.
  ''' </summary>
  Public Function AddCmdParameter(ByVal astrName As String, ByVal aDataType As CCommandDataType.eDataType) As Boolean
    Dim strNames As String() = Nothing
    Dim strVals As String() = Nothing
    Dim iID As Integer
    Dim strID As String

    If m_CmdParamTable Is Nothing Then
      Return False
    End If

    If m_CmdParamTable.Find(PARAMETER, astrName, 0) <> -1 Then
      Return False
    End If

    If Not OpenParamTypeTable() Then

      Return False
    End If

    If m_ParamTypeTable.Find("ID", astrName, 0) <> -1 Then

      Return False
    End If

    strNames = New String() {"ID", "Type"}
    strVals = New String() {astrName, GetDataTypeString(aDataType)}
    m_ParamTypeTable.AddRow(strNames, strVals)

    iID = m_CmdParamTable.RowCount
    strID = iID.ToString

    strVals = New String() {strID, String.Empty, String.Empty, String.Empty, String.Empty, astrName}
    Return m_CmdParamTable.AddRow(strVals)

  End Function

#End Region

#Region " Parse data type "

  ''' <summary>
  ''' Decodes a type string into a CCommandDataType. The checks run in this order, so a byte-order
  ''' prefix wins over every other form. Any exception, such as a non-numeric size, is traced and
  ''' gives an empty type.
  ''' </summary>
  Public Function Parse(ByVal astrDataType As String) As CCommandDataType

    Dim aDataType As CCommandDataType.eDataType
    Dim aByteOrder As CCommandDataType.eByteOrder
    Dim iPos As Integer

    Try
      If astrDataType = String.Empty Then
        Return CCommandDataType.Empty
      End If

      aDataType = CCommandDataType.eDataType.EMPTY
      aByteOrder = CCommandDataType.eByteOrder.boUndef

      If IsByteOrderedType(astrDataType) Then

        ' Splits at the first underscore: "MOTOROLA_BIT_CODED" gives byte order MOTOROLA and type
        ' BIT_CODED, and a missing underscore gives an empty type.
        iPos = astrDataType.IndexOf("_"c)

        If iPos = -1 Then
          Return CCommandDataType.Empty
        End If

        aDataType = GetDataType(astrDataType.Substring(iPos + 1))
        aByteOrder = GetByteOrder(astrDataType.Substring(0, iPos))


      ElseIf IsEncoding(astrDataType) Then

        If Not IsString(astrDataType) Then
          CTraceLog.TraceError("Invalid data type {0}", astrDataType)
          Return CCommandDataType.Empty
        End If

        Dim iSize As Integer
        Dim iAttrPos As Integer
        Dim iSeparatorPos As Integer

        ' Example: "ASCII STRING:10 FZ" becomes "ASCII :10 FZ". The last space lies after the
        ' colon, so " FZ" is cut off as the attribute, leaving "ASCII :10", which gives encoding
        ' ASCII and size 10.
        astrDataType = astrDataType.Replace([STRING], String.Empty)

        Dim strAttr As String = String.Empty

        iSeparatorPos = astrDataType.LastIndexOf(" "c)
        iAttrPos = astrDataType.LastIndexOf(":"c)

        ' With a colon, only a space after it starts an attribute; in "ASCII :10" the last space
        ' precedes the colon, so no attribute is taken. Without a colon, as in "ASCII  FZ", the
        ' last space always starts one.
        If iSeparatorPos <> -1 AndAlso
          iSeparatorPos > iAttrPos Then

          strAttr = astrDataType.Substring(iSeparatorPos)
          astrDataType = astrDataType.Substring(0, iSeparatorPos)
        End If

        Dim strEncoding As String = astrDataType
        Dim strSize As String
        iSize = -1

        ' Without a colon the size stays -1. iAttrPos is still valid here because any attribute
        ' was cut off after the colon.
        If iAttrPos <> -1 Then

          strEncoding = astrDataType.Substring(0, iAttrPos)
          strSize = astrDataType.Substring(iAttrPos + 1)
          iSize = Integer.Parse(strSize)
        End If

        ' Trim removes the spaces left around both parts; an attribute of only a space trims to
        ' empty and gives saUndef without a trace.
        Dim aEncoding As CCommandDataType.eStringEncoding = GetEncoding(strEncoding.Trim)
        Dim aAttribute As CCommandDataType.eStringAttr = GetAttribute(strAttr.Trim)
        Return New CCommandDataType(aEncoding, aAttribute, iSize)

      ElseIf IsDate(astrDataType) Then


        Dim iSize As Integer

        ' The whole string, suffix included, is looked up in TypeTable, and the derived class
        ' supplies the size.
        aDataType = GetDataType(astrDataType)
        iSize = GetSizeOf(astrDataType)

        Return New CCommandDataType(aDataType, iSize)
      ElseIf Not IsElementary(astrDataType) Then

        Dim iSize As Integer
        Dim iPosSep As Integer

        iSize = -1
        ' "RAW:8" gives type RAW with size 8; without a colon, as in "BIT_CODED", the derived
        ' class supplies the size.
        iPosSep = astrDataType.LastIndexOf(":"c)
        If iPosSep <> -1 Then

          Dim strSize As String = astrDataType.Substring(iPosSep + 1)

          astrDataType = astrDataType.Substring(0, iPosSep)

          iSize = Integer.Parse(strSize)
        Else
          iSize = GetSizeOf(astrDataType)
        End If
        aDataType = GetDataType(astrDataType)
        Return New CCommandDataType(aDataType, iSize)
      Else
        ' Elementary types carry no size; the byte order stays boUndef unless the byte-ordered
        ' branch set it.
        aDataType = GetDataType(astrDataType)
      End If

      Return New CCommandDataType(aDataType, aByteOrder)


    Catch ex As Exception
      CTraceLog.TraceError("Error parsing data type {0}", astrDataType)

    End Try

    Return CCommandDataType.Empty

  End Function

#End Region

#Region " Open "

  ''' <summary>
  ''' Loads the command with the given ID. Both shared tables must open, and then the selected row
  ''' supplies the header values and the parameter mode. Returns False if the ID is not found, the
  ''' named parameter table cannot be opened, or anything throws.
  ''' </summary>
  Public Overloads Overrides Function Open(ByVal astrId As String) As Boolean

    Try

      If Not OpenCommandTable() OrElse
        Not OpenParamTypeTable() Then
        Return False

      End If

      Dim Desk As CZenvitecCommandTable = m_CommandTable.Select(astrId)

      If Desk Is Nothing Then
        Return False
      End If

      ' The Finally closes the selected row on every path, including the early return when the
      ' parameter table fails to open.
      Try

      m_Address = Desk.Address
      m_Type = Desk.CommandType
      m_ReadPriority = Desk.ReadPriority
      m_WritePriority = Desk.WritePriority
      m_ResponseCodes = Desk.ResponseCodes

      Dim strCmdName As String = Desk.Details

      ' Details such as "CMD_Read" open a table of that name, while "Temp1" becomes the sole
      ' parameter key.
      If strCmdName.StartsWith(CMD_PREFIX) Then
        If Not OpenCmdParamTable(strCmdName) Then
          Return False
        End If

      Else
        m_CmdServerKey = strCmdName

      End If

      Finally
        Desk.Close()
      End Try

      Return True

    Catch ex As Exception
      CTraceLog.TraceErrorException(ex)

    End Try

    Return False

  End Function

#End Region

#Region " Property "

#Region " Address "

  Public Overrides ReadOnly Property Address() As CCommandAddress
    Get
      Return m_Address
    End Get
  End Property

#End Region

#Region " Type "

  Public Overrides ReadOnly Property [Type]() As CCommand.eType
    Get
      Return m_Type
    End Get
  End Property

#End Region

#Region " Read priority "

  Public Overrides ReadOnly Property ReadPriority() As Integer
    Get
      Return m_ReadPriority
    End Get
  End Property

#End Region

#Region " Write priority "


  Public Overrides ReadOnly Property WritePriority() As Integer
    Get
      Return m_WritePriority
    End Get
  End Property

#End Region

#Region " Response code table "

  Public Overrides ReadOnly Property ResponseCodeTable() As String
    Get
      Return m_ResponseCodes
    End Get
  End Property

#End Region

#End Region

#Region " Params "

#Region " Param Count "

  ''' <summary>
  ''' In table mode this is the table's row count; single-key mode has exactly one parameter;
  ''' otherwise there are none.
  ''' </summary>
  Public Overrides ReadOnly Property ParamCount() As Integer
    Get
      If m_CmdParamTable Is Nothing Then

        If m_CmdServerKey <> String.Empty Then
          Return 1
        End If

        Return 0
      End If

      Return m_CmdParamTable.RowCount

    End Get
  End Property

#End Region

#Region " Param Id "

  ''' <summary>
  ''' In single-key mode the key itself serves as the ID of index 0.
  ''' </summary>
  Public Overrides Function GetParamId(ByVal anIndex As Integer) As String

    If m_CmdParamTable Is Nothing Then

      If m_CmdServerKey <> String.Empty AndAlso
        anIndex = 0 Then
        Return m_CmdServerKey
      End If

      Return String.Empty
    End If

    Return m_CmdParamTable.GetItemString(anIndex, "ID")

  End Function

#End Region

#Region " Get data type "

  ''' <summary>
  ''' Inline constants take precedence, so a key like "5:UINT1" returns UINT1 without consulting the
  ''' parameter type table. Otherwise the key's type string is fetched from that table, which Open
  ''' opens, and decoded by Parse. A missing table, an empty key or a missing type gives an empty
  ''' type, and the last case is traced.
  ''' </summary>
  Public Overloads Overrides Function GetDataType(ByVal anIndex As Integer) As CCommandDataType

    Dim aConstType As CCommandDataType = Nothing
    Dim aConstValue As CProcessValue = Nothing

    If ParseConstant(anIndex, aConstType, aConstValue) Then
      Return aConstType
    End If

    If m_ParamTypeTable Is Nothing Then
      Return CCommandDataType.Empty
    End If

    Dim strKey As String = GetServerKey(anIndex)

    If strKey = String.Empty Then
      Return CCommandDataType.Empty
    End If

    Dim strType As String = m_ParamTypeTable.GetTypeOfID(strKey)
    If strType = String.Empty Then
      CTraceLog.TraceError("No data type defined for key {0}", strKey)
      Return CCommandDataType.Empty
    End If

    Return Parse(strType)

  End Function

#End Region

#Region " Get read request order "

  ''' <summary>
  ''' Each order getter reads its own column through GetOrder and gets -1 for empty or non-integer
  ''' cells and for indices above 0 in single-key mode.
  ''' </summary>
  Public Overrides Function GetReadRequestOrder(ByVal anIndex As Integer) As Integer
    Return GetOrder(anIndex, READREQUESTORDER)

  End Function

#End Region

#Region " Get write request order "

  Public Overrides Function GetWriteRequestOrder(ByVal anIndex As Integer) As Integer
    Return GetOrder(anIndex, WRITEREQUESTORDER)

  End Function

#End Region

#Region " Get read response order "

  Public Overrides Function GetReadResponseOrder(ByVal anIndex As Integer) As Integer
    Return GetOrder(anIndex, READRESPONSEORDER)

  End Function

#End Region

#Region " Get write response order "

  Public Overrides Function GetWriteResponseOrder(ByVal anIndex As Integer) As Integer
    Return GetOrder(anIndex, WRITERESPONSEORDER)

  End Function

#End Region

#Region " Get read block sizeId "

  ''' <summary>
  ''' Block size IDs use the same column lookup and the same -1 results.
  ''' </summary>
  Public Overrides Function GetReadBlockSizeId(ByVal anIndex As Integer) As Integer
    Return GetOrder(anIndex, READRESPOPTIONALBLOCK)

  End Function

#End Region

#Region " Get write block sizeId "

  Public Overrides Function GetWriteBlockSizeId(ByVal anIndex As Integer) As Integer
    Return GetOrder(anIndex, WRITERESPOPTIONALBLOCK)

  End Function

#End Region

#Region " Get server key "

  ''' <summary>
  ''' Keys come from the Parameter column, or from the single key at index 0.
  ''' </summary>
  Public Overrides Function GetServerKey(ByVal anIndex As Integer) As String
    If m_CmdParamTable Is Nothing Then

      If m_CmdServerKey <> String.Empty AndAlso
        anIndex = 0 Then

        Return m_CmdServerKey
      End If

      Return String.Empty
    End If

    Return m_CmdParamTable.GetItemString(anIndex, PARAMETER)

  End Function

#End Region

#Region " Is constant "

  ''' <summary>
  ''' A parameter is constant exactly when ParseConstant succeeds on its key.
  ''' </summary>
  Public Overrides Function IsConstant(ByVal anIndex As Integer) As Boolean
    Dim aConstType As CCommandDataType = Nothing
    Dim aConstValue As CProcessValue = Nothing
    Return ParseConstant(anIndex, aConstType, aConstValue)
  End Function

#End Region

#Region " Get constant value "

  ''' <summary>
  ''' Returns Nothing when the key has no colon or its type does not parse, since ParseConstant then
  ''' leaves the value unassigned.
  ''' </summary>
  Public Overrides Function GetConstantValue(ByVal anIndex As Integer) As CProcessValue
    Dim aConstType As CCommandDataType = Nothing
    Dim aConstValue As CProcessValue = Nothing
    ParseConstant(anIndex, aConstType, aConstValue)

    Return aConstValue

  End Function

#End Region

#End Region

#End Region

#Region " Type table "

  ''' <summary>
  ''' Default table of type names; overriding it changes both name-to-type and type-to-name lookups.
  ''' </summary>
  Protected Overridable ReadOnly Property TypeTable() As TTypeTableItem()
    Get
      Return m_CommonTypeTable
    End Get
  End Property

  ''' <summary>
  ''' Supplies the command table that OpenCommandTable opens once and caches.
  ''' </summary>
  Public MustOverride Function GetCommandTable() As CZenvitecCommandTable

#End Region


#Region " Get size of "

  ''' <summary>
  ''' Gives the size for date types and for BIT_CODED or RAW types written without an explicit
  ''' :size.
  ''' </summary>
  Protected MustOverride Function GetSizeOf(ByVal astrDataType As String) As Integer

#End Region

End Class
