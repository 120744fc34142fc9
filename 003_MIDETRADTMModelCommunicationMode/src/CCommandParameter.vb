' Holds one parameter of a command: its id, either a server key or a constant value, its data
' type, and its positions and block-size ids in read and write requests and responses. Create
' fills these from a CCommandDesc entry and Clone copies them. Value carries the live value, and
' DeviceValue carries the same value converted through the data type's MirrorType. An empty server
' key marks the parameter as constant, which blocks both setters and decides how CheckValid judges
' it.
Imports MIDETRA.DTM.Model.DataModel
Imports System
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.ProcessModel

Public Class CCommandParameter


  ''' <summary>
  ''' Codes stored in ConversionError. cetNoError is the initial value, and this class never assigns
  ''' any other code itself.
  ''' </summary>
  Public Enum ConvertErrorType
    cetNoError = 0
    cetWriteValueAccessError = 1
    cetWriteValueException = 2
    cetWriteValueEmpty = 3
    cetWriteValueTooLarge = 4
    cetWriteValueTooLong = 5
    cetReadStreamTooShort = 6
    cetReadStreamTooLong = 7
    cetReadNoOptionalValue = 8
    cetReadValueSetError = 9
    cetReadValueException = 10
  End Enum


  Public Sub New()
  End Sub


  ''' <summary>
  ''' Copy constructor used by Clone. m_Value is the only field passed through Clone; every other
  ''' field is assigned as it is.
  ''' </summary>
  Protected Sub New(ByVal aCmdParameter As CCommandParameter)
    m_strId = aCmdParameter.m_strId
    m_strServerKey = aCmdParameter.m_strServerKey
    m_Value = aCmdParameter.m_Value.Clone
    m_DataType = aCmdParameter.m_DataType
    m_nReadRequestOrder = aCmdParameter.m_nReadRequestOrder
    m_nWriteRequestOrder = aCmdParameter.m_nWriteRequestOrder
    m_nReadResponseOrder = aCmdParameter.m_nReadResponseOrder
    m_nWriteResponseOrder = aCmdParameter.m_nWriteResponseOrder
    m_nReadBlockSizeId = aCmdParameter.m_nReadBlockSizeId
    m_nWriteBlockSizeId = aCmdParameter.m_nWriteBlockSizeId
    m_NotRequested = aCmdParameter.m_NotRequested
    m_ConversionError = aCmdParameter.m_ConversionError
  End Sub


  Public Function Clone() As CCommandParameter
    Return New CCommandParameter(Me)
  End Function


  ''' <summary>
  ''' Loads entry anIndex of aCommandDesc. A constant entry gets an empty server key, which is what
  ''' later makes IsConstant True, and takes its value from the description. Otherwise only the key
  ''' is stored and m_Value keeps its current value. The function always returns True.
  ''' </summary>
  Public Function Create(ByVal anIndex As Integer, _
                         ByVal aCommandDesc As CCommandDesc) As Boolean
    m_strId = aCommandDesc.GetParamId(anIndex)
    If aCommandDesc.IsConstant(anIndex) Then
      m_strServerKey = String.Empty
      m_Value = aCommandDesc.GetConstantValue(anIndex)
    Else
      m_strServerKey = aCommandDesc.GetServerKey(anIndex)
    End If
    m_DataType = aCommandDesc.GetDataType(anIndex)
    m_nReadRequestOrder = aCommandDesc.GetReadRequestOrder(anIndex)
    m_nWriteRequestOrder = aCommandDesc.GetWriteRequestOrder(anIndex)
    m_nReadResponseOrder = aCommandDesc.GetReadResponseOrder(anIndex)
    m_nWriteResponseOrder = aCommandDesc.GetWriteResponseOrder(anIndex)
    m_nReadBlockSizeId = aCommandDesc.GetReadBlockSizeId(anIndex)
    m_nWriteBlockSizeId = aCommandDesc.GetWriteBlockSizeId(anIndex)
    Return True
  End Function


  ' Id
  Public ReadOnly Property Id() As String
    Get
      Return m_strId
    End Get
  End Property
  Private m_strId As String = String.Empty

  ' ServerKey
  Public ReadOnly Property ServerKey() As String
    Get
      Return m_strServerKey
    End Get
  End Property
  Private m_strServerKey As String = String.Empty

  ' DataType
  Public ReadOnly Property DataType() As CCommandDataType
    Get
      Return m_DataType
    End Get
  End Property
  Private m_DataType As CCommandDataType = Nothing

  ' ReadRequestOrder
  Public ReadOnly Property ReadRequestOrder() As Integer
    Get
      Return m_nReadRequestOrder
    End Get
  End Property
  ''' <summary>
  ''' This field and the other order and block-size fields stay -1 until Create or the copy
  ''' constructor sets them.
  ''' </summary>
  Private m_nReadRequestOrder As Integer = -1

  ' WriteRequestOrder
  Public ReadOnly Property WriteRequestOrder() As Integer
    Get
      Return m_nWriteRequestOrder
    End Get
  End Property
  Private m_nWriteRequestOrder As Integer = -1

  ' ReadResponseOrder
  Public ReadOnly Property ReadResponseOrder() As Integer
    Get
      Return m_nReadResponseOrder
    End Get
  End Property
  Private m_nReadResponseOrder As Integer = -1

  ' WriteResponseOrder
  Public ReadOnly Property WriteResponseOrder() As Integer
    Get
      Return m_nWriteResponseOrder
    End Get
  End Property
  Private m_nWriteResponseOrder As Integer = -1

  ' ReadBlockSizeId
  Public ReadOnly Property ReadBlockSizeId() As Integer
    Get
      Return m_nReadBlockSizeId
    End Get
  End Property
  Private m_nReadBlockSizeId As Integer = -1

  ' WriteBlockSizeId
  Public ReadOnly Property WriteBlockSizeId() As Integer
    Get
      Return m_nWriteBlockSizeId
    End Get
  End Property
  Private m_nWriteBlockSizeId As Integer = -1

  ' SizeOf
  Public ReadOnly Property SizeOf() As Integer
    Get
      Return m_DataType.SizeOf
    End Get
  End Property

  ' BitSizeOf
  Public ReadOnly Property BitSizeOf() As Integer
    Get
      Return m_DataType.BitSizeOf
    End Get
  End Property

  ' Value
  Public Property Value() As CProcessValue
    Get
      Return m_Value
    End Get
    Set(ByVal Value As CProcessValue)
      ' Writes to a constant are silently dropped, so the value set by Create cannot be
      ' overwritten here.
      If Me.IsConstant Then Return
      m_Value = Value
    End Set
  End Property
  Private m_Value As CProcessValue = LANTAVIA.Libraries.ProcessModel.CProcessValue.Empty

  ' DeviceValue
  Public Property DeviceValue() As Object
    Get
      If Me.IsConstant Then Return Nothing
      Dim tmpValue As CProcessValue
      Dim ResultValue As Object
      ' Builds a temporary CProcessValue from m_Value with the MirrorType and reads the result out
      ' of it, leaving m_Value unchanged. A constant yields Nothing.
      tmpValue = New CProcessValue(m_Value, m_DataType.MirrorType)
      ResultValue = Nothing
      tmpValue.GetValue(ResultValue)
      Return ResultValue
    End Get
    Set(ByVal Value As Object)
      If Me.IsConstant Then Return
      ' With no value yet, a new value of the MirrorType is created from the object. Otherwise the
      ' existing value converts the object through SetConvertValue.
      If m_Value.IsEmpty Then
        m_Value = New CProcessValue(Value, m_DataType.MirrorType)
      Else
        m_Value.SetConvertValue(Value)
      End If
    End Set
  End Property

  ' IsConstant
  Public ReadOnly Property IsConstant() As Boolean
    Get
      ' Uses the same test as the first branch of CheckValid. For example, after Create on a
      ' constant entry the key is empty, so this returns True.
      Return m_strServerKey = String.Empty
    End Get
  End Property

  ' Constant Value
  Public ReadOnly Property ConstantValue() As Object
    Get
      ' Unlike DeviceValue, this reads m_Value directly, with no conversion and no IsConstant
      ' check.
      Dim ResultValue As Object = Nothing
      m_Value.GetValue(ResultValue)
      Return ResultValue
    End Get
  End Property


#Region "Check Valid Methods"

  ' Indexer Property
  Default Public ReadOnly Property [IsDefined](ByVal abIsLast As Boolean) As Boolean
    Get
      ' Default indexer: p(True) is True only when CheckValid(True) gives dtValid.
      Return Me.CheckValid(abIsLast) = CCommandDataType.eValidate.dtValid
    End Get
  End Property   'IsDefined

  Public Function CheckValid(ByVal abIsLast As Boolean) As CCommandDataType.eValidate
    Dim ValidateResult As CCommandDataType.eValidate
    ' A parameter with a server key is judged entirely by its data type, with abIsLast passed
    ' through. A constant is dtValid when it holds a value and dtUnknown when m_Value is empty.
    If m_strServerKey <> String.Empty Then
      ValidateResult = m_DataType.CheckValid(abIsLast)
    Else
      If Not m_Value.IsEmpty Then
        ValidateResult = CCommandDataType.eValidate.dtValid
      Else
        ValidateResult = CCommandDataType.eValidate.dtUnknown
      End If
    End If
    Return ValidateResult
  End Function   ' CheckValid

#End Region


  ' NotRequested
  Public Property NotRequested() As Boolean
    Get
      Return m_NotRequested
    End Get
    Set(ByVal Value As Boolean)
      m_NotRequested = Value
    End Set
  End Property
  Private m_NotRequested As Boolean = False

  Public Property ConversionError() As ConvertErrorType
    Get
      Return m_ConversionError
    End Get
    Set(ByVal Value As ConvertErrorType)
      m_ConversionError = Value
    End Set
  End Property
  Private m_ConversionError As ConvertErrorType = ConvertErrorType.cetNoError

  Public Function Dump(ByRef anCols As Integer) As String
    ' Reports the server key as a single column through anCols; a constant dumps as an empty
    ' string.
    anCols = 1
    Return m_strServerKey
  End Function

End Class
