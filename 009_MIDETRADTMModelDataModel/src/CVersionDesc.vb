' Holds the four values that identify a device version: version string, manufacturer id, device
' type id and sub-device type. They serve as filter values when the version table looks up its
' matching row. The numeric ids are exposed as strings, and 0 is shown as an empty string.
Option Strict On
Option Explicit On 



Public Class CVersionDesc

 Private m_strVersion As String
 Private m_nManufacturerId As Integer
 Private m_nDeviceTypeId As Integer
 Private m_strSubDeviceType As String

 ''' <summary>
 ''' Private, so callers must always supply all four values.
 ''' </summary>
 Private Sub New()
  MyBase.new()

  m_strVersion = String.Empty
  m_nManufacturerId = 0
  m_nDeviceTypeId = 0
  m_strSubDeviceType = String.Empty
 End Sub
 Public Sub New(ByVal astrVersion As String, ByVal anManufacturerId As Integer, _
     ByVal anDeviceTypeId As Integer, ByVal astrSubDeviceType As String)
  MyBase.New()

  m_strVersion = String.Empty
  m_nManufacturerId = 0
  m_nDeviceTypeId = 0
  m_strSubDeviceType = String.Empty

  m_strVersion = astrVersion
  m_nManufacturerId = anManufacturerId
  m_nDeviceTypeId = anDeviceTypeId
  m_strSubDeviceType = astrSubDeviceType
 End Sub
 Public ReadOnly Property Version() As String
  Get
   Return m_strVersion
  End Get
 End Property

 ''' <summary>
 ''' For example, 0 gives an empty string and 42 gives "42".
 ''' </summary>
 Public ReadOnly Property Manufacturer() As String
  Get
   If m_nManufacturerId = 0 Then
    Return String.Empty
   End If
   Return m_nManufacturerId.ToString
  End Get
 End Property
 Public ReadOnly Property DeviceType() As String
  Get
   If m_nDeviceTypeId = 0 Then
    Return String.Empty
   End If
   Return m_nDeviceTypeId.ToString
  End Get
 End Property
 ''' <summary>
 ''' A Nothing sub-device type reads as an empty string.
 ''' </summary>
 Public ReadOnly Property SubDeviceType() As String
  Get
   If m_strSubDeviceType Is Nothing Then
    Return String.Empty
   End If
   Return m_strSubDeviceType
  End Get
 End Property


End Class
