#Region "imports"

Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.PrivateFunctions

#End Region

''' <summary>
''' The answer for one communication item (a server key) as a private function receives it.
''' </summary>
Public Class CCommunicationItem
    Implements ICommunicationItemEventArgs

    ''' <summary>
    ''' Stays empty only when the constructor is given an empty or Nothing key.
    ''' </summary>
    Private m_strItem As String = String.Empty
    ''' <summary>
    ''' Nothing means the item has not been answered; IsFailed, ResponseCode, ResponseCodeClass,
    ''' ResponseCodeText and CommunicationStatus each check for it before reading the error code.
    ''' </summary>
    Private m_ErrorCode As CProcessTagErrorCode = Nothing

    Public Sub New(ByVal astrItem As String, ByVal aErrorCode As CProcessTagErrorCode)
        m_strItem = astrItem
        m_ErrorCode = aErrorCode
    End Sub

    Public Sub New(ByVal aTransId As IProcessTransId, ByVal aErrorCode As CProcessTagErrorCode)
        ' Uses the trans id's server key as the item, so aTransId must not be Nothing.
        Me.New(aTransId.ServerKey, aErrorCode)
    End Sub

    ''' <summary>
    ''' Copies the key and the reference to the same error code object, so a read item built from an
    ''' answer reports the same response as that answer.
    ''' </summary>
    Protected Sub New(ByVal aItem As CCommunicationItem)
        m_strItem = aItem.m_strItem
        m_ErrorCode = aItem.m_ErrorCode
    End Sub

    ''' <summary>
    ''' One item for each key, all with the same error code.
    ''' </summary>
    Public Shared Function CreateFrom(ByVal astrItems() As String, ByVal aErrorCode As CProcessTagErrorCode) As ICommunicationItemEventArgs()
        ' A Nothing key array gives an empty array rather than Nothing, so callers can always loop
        ' over the result.
        If astrItems Is Nothing Then Return New ICommunicationItemEventArgs() {}
        ' The upper bound is Length - 1, so an empty key array gives a zero-length array and the
        ' loop does not run.
        Dim aItems(astrItems.Length - 1) As ICommunicationItemEventArgs
        For nItem As Integer = 0 To astrItems.Length - 1
            aItems(nItem) = New CCommunicationItem(astrItems(nItem), aErrorCode)
        Next nItem
        Return aItems
    End Function

    ''' <summary>
    ''' An item without an error code has not been answered and counts as failed.
    ''' </summary>
    Public ReadOnly Property IsFailed() As Boolean
        Get
            Return m_ErrorCode Is Nothing OrElse m_ErrorCode.IsFailed
        End Get
    End Property

    Public ReadOnly Property Item() As String Implements ICommunicationItemEventArgs.Item
        Get
            Return m_strItem
        End Get
    End Property

    Public ReadOnly Property ResponseCode() As Integer() Implements ICommunicationItemEventArgs.ResponseCode
        Get
            ' Both an unanswered item and an answer without command response bytes give an empty
            ' array.
            If m_ErrorCode Is Nothing OrElse m_ErrorCode.CommandResponse Is Nothing Then Return New Integer() {}
            Dim anCodes() As Byte = m_ErrorCode.CommandResponse
            ' Each response byte is widened to an Integer in the same order, e.g. bytes {16, 0}
            ' give {16, 0}.
            Dim anResult(anCodes.Length - 1) As Integer
            For nCode As Integer = 0 To anCodes.Length - 1
                anResult(nCode) = anCodes(nCode)
            Next nCode
            Return anResult
        End Get
    End Property

    Public ReadOnly Property ResponseCodeClass() As TResponseCodeClass Implements ICommunicationItemEventArgs.ResponseCodeClass
        Get
            ' The order of the checks decides the class: unanswered gives unknown, and any answer
            ' that is not failed is a good value even when its communication status is not 0.
            If m_ErrorCode Is Nothing Then Return TResponseCodeClass.rcUnknownDefault
            If Not m_ErrorCode.IsFailed Then Return TResponseCodeClass.rcGoodValue
            ' A failed answer with a nonzero communication status is a communication error; one
            ' with status 0 is a fatal device error.
            If m_ErrorCode.CommunicationStatus <> 0 Then Return TResponseCodeClass.rcCommunication
            Return TResponseCodeClass.rcFatalDevice
        End Get
    End Property

    Public ReadOnly Property ResponseCodeText() As String Implements ICommunicationItemEventArgs.ResponseCodeText
        Get
            If m_ErrorCode Is Nothing Then Return String.Empty
            Return m_ErrorCode.ErrorText
        End Get
    End Property

    Public ReadOnly Property CommunicationStatus() As Integer Implements ICommunicationItemEventArgs.CommunicationStatus
        Get
            ' An unanswered item reports status 0, the same as an answer with no communication
            ' error.
            If m_ErrorCode Is Nothing Then Return 0
            Return m_ErrorCode.CommunicationStatus
        End Get
    End Property

    ''' <summary>
    ''' The response code carries no device status byte, so none is reported.
    ''' </summary>
    Public ReadOnly Property DeviceStatus() As Integer Implements ICommunicationItemEventArgs.DeviceStatus
        Get
            Return 0
        End Get
    End Property

End Class

''' <summary>
''' The answer for one item that was read, with its value.
''' </summary>
Public Class CReadCommunicationItem
    Inherits CCommunicationItem
    Implements IReadItemEventArgs

    Private m_Value As CProcessValue = Nothing

    ''' <summary>
    ''' aValue may be Nothing; the value properties then give an empty string or 0.
    ''' </summary>
    Public Sub New(ByVal aItem As CCommunicationItem, ByVal aValue As CProcessValue)
        MyBase.New(aItem)
        m_Value = aValue
    End Sub

    Public ReadOnly Property Value() As String Implements IReadItemEventArgs.Value
        Get
            ' An empty value gives an empty string instead of its ToString text.
            If m_Value Is Nothing OrElse m_Value.IsEmpty Then Return String.Empty
            Return m_Value.ToString()
        End Get
    End Property

    Public ReadOnly Property DoubleValue() As Double Implements IReadItemEventArgs.DoubleValue
        Get
            ' Starts at 0, which is returned when there is no value.
            Dim fValue As Double = 0
            If m_Value IsNot Nothing Then m_Value.GetValue(fValue)
            Return fValue
        End Get
    End Property

    Public ReadOnly Property IntValue() As Integer Implements IReadItemEventArgs.IntValue
        Get
            ' Starts at 0, which is returned when there is no value.
            Dim nValue As Integer = 0
            If m_Value IsNot Nothing Then m_Value.GetValue(nValue)
            Return nValue
        End Get
    End Property

End Class
