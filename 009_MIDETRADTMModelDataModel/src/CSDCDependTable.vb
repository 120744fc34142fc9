' Reads numeric communication settings, retry counts and a retry delay, from a depend table. Each
' property looks its key up through GetRefItem with "Type" and "Name" and converts the text to
' Integer, reporting -1 when conversion fails.
#Region "Imports"
Imports LANTAVIA.Libraries.ProcessModel
Imports LANTAVIA.Libraries.Core

#End Region 'Imports

Public Class CSDCDependTable
  Inherits CZenvitecDependTable

#Region "construction & destruction"

  Protected Sub New(ByVal aDependTable As CZenvitecDependTable)
    MyBase.New(aDependTable, Nothing)
  End Sub

  Public Sub New(ByVal aDependTable As CSDCDependTable, ByVal aProvider As ICloneProvider)
    MyBase.New(aDependTable, aProvider)
  End Sub

#End Region 'construction & destruction

#Region "methods"

  ''' <summary>
  ''' -1 marks an entry that GetConvertValue cannot turn into an Integer, so callers should check
  ''' for it before using a count or delay.
  ''' </summary>
  Protected Function GetItemValue(ByVal astrKey As String) As Integer
    Dim srcValue As New CProcessValue(GetItem(astrKey))
    Dim value As Integer = 0
    If srcValue.GetConvertValue(value) = 0 Then Return -1
    Return value
  End Function

  Public Function GetItem(ByVal astrKey As String) As String
    Return GetRefItem("Type", "Name", astrKey)
  End Function

  ''' <summary>
  ''' Wraps an existing table without a clone provider.
  ''' </summary>
  Public Overloads Shared Function Create(ByVal aDependTable As CZenvitecDependTable) As CSDCDependTable
    Return New CSDCDependTable(aDependTable)
  End Function
#End Region 'methods

#Region "Items"
  Public ReadOnly Property CommunicationErrorRetries() As Integer
    Get
      Return GetItemValue("COMM_ERR_RETRIES")
    End Get
  End Property
  Public ReadOnly Property BusyRetryCount() As Integer
    Get
      Return GetItemValue("DEVICE_BUSY_RETRIES")
    End Get
  End Property
  Public ReadOnly Property BusyRetryDelay() As Integer
    Get
      Return GetItemValue("DEVICE_BUSY_RETRIES_DELAY")   ' [30.07]
    End Get
  End Property
#End Region 'Items

End Class
