Option Strict On
''' <summary>
'''	Beschreibung eines Datentyps der für die Kommunikation mit einem Gerät verwendung findet
'''	</summary>
Public Class CCommandDataType

   ''' <summary>
   ''' One row of the shared type table: the device type, its fixed byte size (-1 means the size
   ''' comes from the instance) and the .NET type used to hold its value.
   ''' </summary>
   Private Structure TTypeTableItem
      Public devicetype As eDataType
      Public nSize As Integer
      Public mirrortype As TypeCode

      Public Sub New(ByVal aDeviceType As eDataType, ByVal anSize As Integer, ByVal aMirrorType As TypeCode)
         devicetype = aDeviceType
         nSize = anSize
         mirrortype = aMirrorType
      End Sub

   End Structure

   ''' <summary>
   ''' The ByteOrder Attribute describes encoding of a simple data type.
   ''' </summary>
   Public Enum eByteOrder
      boUndef
      ''' <summary>
      ''' These aliases point at the later members, so boLittleEndian equals boIntel (1) and
      ''' boBigEndianMSB0 equals boMotorolaMSB0 (4). boUndef stays 0.
      ''' </summary>
      boLittleEndian          = boIntel
      boBigEndian             = boMotorola
      boLittleEndianMSB0      = boIntelMSB0
      boBigEndianMSB0         = boMotorolaMSB0
      boIntel                 = 1
      boMotorola
      boIntelMSB0
      boMotorolaMSB0
   End Enum

   ''' <summary>
   ''' The DataType Attribute describes the final type of the data to be stored.
   ''' </summary>
   Public Enum eDataType
      EMPTY                                         'kein Element
      VOID                                          'Element ist void und benötigt keinen Speicherplatz
      BIT                                           'boolean darf weder ENCODE noch DECODE enthalten
      INT1
      INT2
      INT3
      INT4
      UINT1
      UINT2
      UINT3
      UINT4
      FLOAT
      [DOUBLE]
      [DATE]
      [STRING]
      RAW
      eINT8 = INT1
      eINT16 = INT2
      eINT24 = INT3
      eINT32 = INT4
      eUINT8 = UINT1
      eUINT16 = UINT2
      eUINT32 = UINT4
      eREAL = FLOAT
      eSTRING = [STRING]
      eBOOLEAN = BIT
      eBITSTRING = RAW
      eByteArrayUI8 = RAW
      eDate = [DATE]
      eTimeOfDay = [DATE]
   End Enum

   ''' <summary>
   ''' The StringAttr Attribute describes the final type of the data to be stored in a string or blob
   ''' </summary>
   Public Enum eStringAttr
      saUndef
      saPackedZero
      saPackedSpace
      saCString
      saPString
      ''' <summary>
      ''' saBString has the same value as saPString, so the two cannot be told apart after
      ''' assignment.
      ''' </summary>
      saBString               = saPString
   End Enum

   ''' <summary>
   ''' Der Kodierung gibt u.a. an, was der darunterliegende Datendtyp bedeutet
   ''' </summary>
   Public Enum eStringEncoding
      seUndef
      seASCII
      seUTF8
      seUTF16
      sePACKEDASCII
      ASCII = seASCII
      PackedASCII = sePACKEDASCII
      ISO5211 = sePACKEDASCII
      UCS2 = seUTF16
   End Enum

   ''' <summary>
   ''' The eValidate enum PROVIDES validationresults.
   ''' </summary>
   Public Enum eValidate
      dtUnknown
      dtMissingTermChar
      dtNoSizeDefined
      dtValid
   End Enum

   ''' <summary>
   ''' SizeOf and the bitfield constructor index this table by CInt(eDataType), so its rows must
   ''' stay in enum order. An enum member without a row makes those lookups throw
   ''' IndexOutOfRangeException.
   ''' </summary>
   Private Shared m_TypeTable() As TTypeTableItem

   Shared Sub New()
      ' A size of -1 marks BIT, DATE, STRING and RAW as sized per instance. BIT maps to Int32, and
      ' DATE and RAW are held as String.
      m_TypeTable = New TTypeTableItem() {New TTypeTableItem(eDataType.EMPTY, 0, TypeCode.Empty), _
                                          New TTypeTableItem(eDataType.VOID, 0, TypeCode.Empty), _
         New TTypeTableItem(eDataType.BIT, -1, TypeCode.Int32), New TTypeTableItem(eDataType.INT1, 1, TypeCode.SByte), _
         New TTypeTableItem(eDataType.INT2, 2, TypeCode.Int16), New TTypeTableItem(eDataType.INT3, 3, TypeCode.Int32), _
         New TTypeTableItem(eDataType.INT4, 4, TypeCode.Int32), New TTypeTableItem(eDataType.UINT1, 1, TypeCode.Byte), _
         New TTypeTableItem(eDataType.UINT2, 2, TypeCode.UInt16), New TTypeTableItem(eDataType.UINT3, 3, TypeCode.UInt32), _
         New TTypeTableItem(eDataType.UINT4, 4, TypeCode.UInt32), New TTypeTableItem(eDataType.FLOAT, 4, TypeCode.Single), _
         New TTypeTableItem(eDataType.DOUBLE, 8, TypeCode.Double), New TTypeTableItem(eDataType.DATE, -1, TypeCode.String), _
         New TTypeTableItem(eDataType.STRING, -1, TypeCode.String), New TTypeTableItem(eDataType.RAW, -1, TypeCode.String)}
   End Sub

   ''' <summary>
   '''	Erzeugt ein neues, leeres Datentyp-Objekt
   ''' </summary>
   Protected Sub New()

      m_DataType = eDataType.EMPTY
      m_SizeOf = 0
      m_ByteOrder = eByteOrder.boUndef
      m_StringEncoding = eStringEncoding.seUndef
      m_StringAttr = eStringAttr.saUndef
   End Sub

   ''' <summary>
   '''	Erzeugt ein neues Datentyp-Objekt. Für alle Typen außer Strings verwenden
   ''' </summary>
   Public Sub New(ByVal aDataType As eDataType, ByVal aByteOrder As eByteOrder)
      m_DataType = eDataType.EMPTY
      m_SizeOf = 0
      m_ByteOrder = eByteOrder.boUndef
      m_StringEncoding = eStringEncoding.seUndef
      m_StringAttr = eStringAttr.saUndef

      ' The byte order is stored as given. This constructor never sets a size, so variable-size
      ' types keep size 0.
      m_DataType = aDataType
      m_ByteOrder = aByteOrder
   End Sub

   ''' <summary>
   '''	Erzeugt ein neues Datentyp-Objekt für Strings
   ''' </summary>
   Public Sub New(ByVal aEncoding As eStringEncoding, ByVal aAttr As eStringAttr, ByVal aSizeOf As Integer)

      m_DataType = eDataType.EMPTY
      m_SizeOf = 0
      m_ByteOrder = eByteOrder.boUndef
      m_StringEncoding = eStringEncoding.seUndef
      m_StringAttr = eStringAttr.saUndef

      m_DataType = eDataType.STRING
      m_StringEncoding = aEncoding
      m_StringAttr = aAttr
      ' A size of -1 means unbounded. CheckValid accepts that only for the last element, and only
      ' for saCString.
      m_SizeOf = aSizeOf
   End Sub


   ''' <summary>
   '''	Erzeugt ein neues Datentyp-Objekt für einen Bitfield
   ''' </summary>
   Public Sub New(ByVal aDataType As eDataType, ByVal aSizeOf As Integer)
      m_DataType = eDataType.EMPTY
      m_SizeOf = 0
      m_ByteOrder = eByteOrder.boUndef
      m_StringEncoding = eStringEncoding.seUndef
      m_StringAttr = eStringAttr.saUndef

      m_DataType = aDataType
      ' The size is taken only for types whose table size is -1. For fixed types such as INT2 it
      ' is ignored and stays 0. For BIT it counts bits, not bytes.
      If m_TypeTable(CInt(aDataType)).nSize = -1 Then
         m_SizeOf = aSizeOf
      End If
   End Sub

   ''' <summary>
   ''' This is a linear search rather than an index, so it returns TypeCode.Empty for any value that
   ''' has no table row.
   ''' </summary>
   Protected Shared Function GetTypeCode(ByVal aType As eDataType) As System.TypeCode
      For i As Integer = 0 To m_TypeTable.Length - 1
         If m_TypeTable(i).devicetype = aType Then
            Return m_TypeTable(i).mirrortype
         End If
      Next
      Return System.TypeCode.Empty
   End Function

   Public ReadOnly Property IsEmpty() As Boolean
      Get
         Return m_DataType = eDataType.EMPTY
      End Get
   End Property

   Public ReadOnly Property IsBitType() As Boolean
      Get
         Return m_DataType = eDataType.BIT
      End Get
   End Property

   Public ReadOnly Property DeviceType() As eDataType
      Get
         Return m_DataType
      End Get
   End Property

   Public ReadOnly Property ByteOrder() As eByteOrder
      Get
         Return m_ByteOrder
      End Get
   End Property

   Public ReadOnly Property Encoding() As eStringEncoding
      Get
         Return m_StringEncoding
      End Get
   End Property

   Public ReadOnly Property StringAttr() As eStringAttr
      Get
         Return m_StringAttr
      End Get
   End Property

   Public ReadOnly Property MirrorType() As System.TypeCode
      Get
         Return GetTypeCode(m_DataType)
      End Get
   End Property

   Public ReadOnly Property SizeOf() As Integer
      Get
         ' Fixed types return the table size. STRING and RAW return the stored byte count, which
         ' may be -1.
         If m_TypeTable(CInt(m_DataType)).nSize = -1 Then
            If Not IsBitType Then
               Return m_SizeOf
            End If

            ' annoing - e.g. bit[3].bit[7].uint1, the uint1 contains 5 bits of information in a 8 bit SizeOf.
            ' doesn't break anything but to keep it 'near real' it should be 1 byte.
            Dim length As Integer = CInt(m_SizeOf \ 8)
            If m_SizeOf Mod 8 <> 0 Then
               Return length + 1
            Else
               Return length
            End If
         End If

         Return m_TypeTable(CInt(m_DataType)).nSize
      End Get
   End Property

   Public ReadOnly Property BitSizeOf() As Integer
      Get
         ' BIT stores its size in bits already. Other types multiply bytes by 8, so INT3 gives 24
         ' and a STRING of size -1 gives -8.
         If (IsBitType) Then
            Return m_SizeOf
         Else
            Return CInt(SizeOf * 8)
         End If
      End Get
   End Property

   Public ReadOnly Property IsValid(ByVal abIsLast As Boolean) As Boolean
      Get
         Dim errorCode As eValidate = CheckValid(abIsLast)
         Return errorCode = eValidate.dtValid
      End Get
   End Property

   ''' <summary>
   ''' abIsLast tells whether this element ends the command. Only the last element may leave its
   ''' size open, because nothing follows it.
   ''' </summary>
   Public Function CheckValid(ByVal abIsLast As Boolean) As eValidate
      If m_DataType = eDataType.EMPTY Then
         Return eValidate.dtUnknown
      End If

      If (m_DataType = eDataType.STRING) Then
         If (m_StringEncoding = eStringEncoding.seUndef) Then
            Return eValidate.dtUnknown
         End If
         ' An unbounded string is readable only as the last element, and only if it is
         ' zero-terminated.
         If (m_SizeOf = -1) Then
            If abIsLast AndAlso m_StringAttr <> eStringAttr.saCString Then
               Return eValidate.dtMissingTermChar
            End If
            If Not abIsLast Then
               Return eValidate.dtNoSizeDefined
            End If
         End If
      Else
         If m_DataType = eDataType.BIT Then
            ' A bitfield always needs an explicit bit count, even as the last element.
            If (m_SizeOf = -1) Then
               Return eValidate.dtNoSizeDefined
            End If
         Else
            If m_DataType = eDataType.RAW Then
               ' RAW has no terminator, so an open size is accepted only at the end.
               If (m_SizeOf = -1 AndAlso Not abIsLast) Then
                  Return eValidate.dtNoSizeDefined
               End If
            End If
         End If
      End If
      ' Types not checked above, such as DATE and the fixed numeric types, count as valid whatever
      ' their size or byte order.
      Return eValidate.dtValid
   End Function

   Public Overrides Function ToString() As String
      Return m_DataType.ToString()
   End Function

   ''' <summary>
   ''' besagt welche art von daten in dem element enhalten sind, z.B. int, string, blob
   ''' DataType kann nicht verändert werden
   ''' </summary>
   Private m_DataType As eDataType
   Private m_ByteOrder As eByteOrder
   Private m_SizeOf As Integer
   Private m_StringEncoding As eStringEncoding
   Private m_StringAttr As eStringAttr

   ''' <summary>
   ''' ein Objekt, das selbst empty ist
   ''' </summary>
   Public Shared ReadOnly Empty As CCommandDataType = New CCommandDataType()

End Class

Public Class CCommandAddress

   Public Sub New()

   End Sub

   ''' <summary>
   ''' The base address has nothing to check and always reports valid. Derived classes may override
   ''' this.
   ''' </summary>
   Public Overridable ReadOnly Property IsValid() As Boolean
      Get
         Return True
      End Get
   End Property

   Public Overrides Function ToString() As String
      Return MyBase.ToString
   End Function

End Class
