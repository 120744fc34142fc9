' Wraps a remote communication object so its operations and asynchronous events can pass through
' the remoting stub base class. Read, write, connection and abort calls are forwarded unchanged to
' the wrapped object. Its async events are collected instead: CreateEventStream opens a batch of a
' given size, and each error, read or write event is packed into a shared dictionary stream at the
' current index. Once the batch is full, a $RaiseEvents request is issued and the stream is reset.
' Packed requests for $RaiseEvents or $DisconnectEvent are answered by appending that stream, and
' the shared Pack and Unpack helpers fix the per-index statement and argument layout.
Imports System
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.PrivateFunctions
Imports MIDETRA.DTM.Model.DataModel
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.IpcNet
Imports LANTAVIA.Libraries.EventLog


Namespace Remoting

    <ComVisible(False)> _
    Public Class CRemoteCommunication
        Inherits MIDETRA.DTM.Remoting.CRemoteStub
        Implements ICommunicationRemote, ICommunication


#Region " Enumerations "

        ''' <summary>
        ''' Method names that ProcessPackedRequest answers itself, and statement names written into
        ''' the event stream.
        ''' </summary>
        Public Const MTDRAISEEVENTS As String = "$RaiseEvents"
        Public Const STMNTERRORASYNCEVENT As String = "$ErrorAsyncEvent"
        Public Const STMNTREADASYNCEVENT As String = "$ReadAsyncEvent"
        Public Const STMNTWRITEASYNCEVENT As String = "$WriteAsyncEvent"
        Public Const MTDDISCONNECTEVENT As String = "$DisconnectEvent"
        ''' <summary>
        ''' Statement names PackArg accepts; $RaiseEvents is not in the list, so PackArg refuses it.
        ''' </summary>
        Private Shared m_Events() As String = {STMNTERRORASYNCEVENT, _
                                               STMNTREADASYNCEVENT, _
                                               STMNTWRITEASYNCEVENT, _
                                               MTDDISCONNECTEVENT}

        ''' <summary>
        ''' Batch state: m_nCount is the index of the next event to pack and m_nSize the number of
        ''' events expected. The values -1 and 0 mean no batch has been announced.
        ''' </summary>
        Private m_nCount As Integer = -1
        Private m_nSize As Integer = 0
        ''' <summary>
        ''' Holds the packed events of the current batch until ProcessPackedRequest appends them to
        ''' a request.
        ''' </summary>
        Private m_Stream As New MIDETRA.DTM.Remoting.CDictionaryStream

#End Region

#Region " Variables "

        Public Event OnDisconnect(ByVal bNotifyGUI As Boolean) Implements MIDETRA.DTM.Model.DataModel.ICommunicationRemote.OnDisconnect
        Public Event CreateEventStream(ByVal nSize As Integer) Implements MIDETRA.DTM.Model.DataModel.ICommunicationRemote.CreateEventStream
        Public Event ErrorAsyncEvent(ByVal obj As ICommunicationItemEventArgs) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.ErrorAsyncEvent
        Public Event ReadAsyncEvent(ByVal obj As IReadItemEventArgs) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.ReadAsyncEvent
        Public Event WriteAsyncEvent(ByVal obj As ICommunicationItemEventArgs) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.WriteAsyncEvent

        ''' <summary>
        ''' WithEvents lets the Handles clauses below receive the wrapped object's events; setting
        ''' this field to Nothing detaches them.
        ''' </summary>
        Private WithEvents m_Communication As ICommunicationRemote = Nothing

#End Region

        Public Sub New(ByVal aCommunication As ICommunicationRemote)
            MyBase.New()
            m_Communication = aCommunication
        End Sub

        ''' <summary>
        ''' Writes one event under the statement and argument keys for nIndex, so UnpackArg with the
        ''' same index finds it. Returns False without writing when the statement is not a known
        ''' event name, and also when building the argument or adding to the stream throws; the
        ''' exception is discarded.
        ''' </summary>
        Public Shared Function PackArg(ByVal nIndex As Integer, _
                                       ByVal astrStatement As String, _
                                       ByVal aEventArg As ICommunicationItemEventArgs, _
                                       ByVal aMessageStream As MIDETRA.DTM.Remoting.CMessageStream) As Boolean

            Try
                Dim strStmnt As String = astrStatement
                If (Array.IndexOf(Of String)(m_Events, strStmnt) = -1) Then Return False

                Dim commArg As New CRemoteCommunicationArg(aEventArg)

                aMessageStream.Add( _
                    MIDETRA.DTM.Remoting.CRemoteFormatter.StatementId(nIndex), strStmnt)
                aMessageStream.Add( _
                    MIDETRA.DTM.Remoting.CRemoteFormatter.ArgumentId(nIndex), commArg.ToStream)

                Return True

            Catch ex As Exception
            End Try

            Return False

        End Function

        ''' <summary>
        ''' Same layout as PackArg, but the entry is always tagged as a read event, so no name check
        ''' is made.
        ''' </summary>
        Public Shared Function PackReadArg(ByVal nIndex As Integer, _
                                           ByVal aEventArg As IReadItemEventArgs, _
                                           ByVal aMessageStream As MIDETRA.DTM.Remoting.CMessageStream) As Boolean

            Try
                Dim commArg As New CRemoteCommunicationReadArg(aEventArg)

                aMessageStream.Add( _
                    MIDETRA.DTM.Remoting.CRemoteFormatter.StatementId(nIndex), STMNTREADASYNCEVENT)
                aMessageStream.Add( _
                    MIDETRA.DTM.Remoting.CRemoteFormatter.ArgumentId(nIndex), commArg.ToStream)

                Return True
            Catch ex As Exception
            End Try

            Return False

        End Function

        ''' <summary>
        ''' Expects an Object array under ArgumentId(nIndex); any exception, such as a failed cast,
        ''' yields Nothing instead of propagating.
        ''' </summary>
        Public Shared Function UnpackArg(ByVal nIndex As Integer, _
                                         ByVal aMessageStream As MIDETRA.DTM.Remoting.CMessageStream) As ICommunicationItemEventArgs

            Try
                Dim astrItems As Object = _
                    aMessageStream.Items(MIDETRA.DTM.Remoting.CRemoteFormatter.ArgumentId(nIndex))
                Return New CRemoteCommunicationArg(DirectCast(astrItems, Object()))
            Catch ex As Exception
            End Try

            Return Nothing

        End Function

        ''' <summary>
        ''' Read-event counterpart of UnpackArg, with the same key and the same Nothing result on
        ''' failure.
        ''' </summary>
        Public Shared Function UnpackReadArg(ByVal nIndex As Integer, _
                                             ByVal aMessageStream As MIDETRA.DTM.Remoting.CMessageStream) As IReadItemEventArgs

            Try
                Dim astrItems As Object = _
                    aMessageStream.Items(MIDETRA.DTM.Remoting.CRemoteFormatter.ArgumentId(nIndex))
                Return New CRemoteCommunicationReadArg(DirectCast(astrItems, Object()))
            Catch ex As Exception
            End Try

            Return Nothing

        End Function

        Public Overrides Function ProcessPackedRequest(ByVal aMessageStream As MIDETRA.DTM.Remoting.CMessageStream) As Boolean

            ' The $Method entry decides whether the request is answered here or by the base stub.
            Dim strMethod As String = aMessageStream.StringItem("$Method")

            Select Case strMethod
                ' Both event methods answer by appending the whole pending stream; the result is
                ' True only when the count returned by Add equals the stream's entry count.
                Case MTDRAISEEVENTS, MTDDISCONNECTEVENT
                    ' Patch the result for the colling methods
                    Return (aMessageStream.Add(m_Stream) = m_Stream.Count)

            End Select

            ' Any other method is left to the base stub.
            Return MyBase.ProcessPackedRequest(aMessageStream)

        End Function

        ''' <summary>
        ''' Hands the wrapped communication object to the base stub as its dispatch interface.
        ''' </summary>
        Public Overrides ReadOnly Property DispatchInterface() As Object
            Get
                Return m_Communication
            End Get
        End Property

        ''' <summary>
        ''' This call and the communication calls below are forwarded unchanged; they need
        ''' m_Communication, which the disconnect handler sets to Nothing.
        ''' </summary>
        Public Sub abortAllAsync() Implements MIDETRA.DTM.PrivateFunctions.ICommunication.abortAllAsync
            m_Communication.abortAllAsync()
        End Sub

        ''' <summary>
        ''' Always returns Nothing and discards any assigned control.
        ''' </summary>
        Public Property invokeControl() As System.Windows.Forms.Control Implements MIDETRA.DTM.PrivateFunctions.ICommunication.invokeControl
            Get
                Return Nothing
            End Get
            Set(ByVal Value As System.Windows.Forms.Control)
            End Set
        End Property

        Public Sub readAsync(ByVal a_strItem As String) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.readAsync
            m_Communication.readAsync(a_strItem)
        End Sub

        Public Sub readAsync(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItem As String) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.readAsync
            m_Communication.readAsync(a_strRequestParameters, a_strRequestParameterValues, a_strItem)
        End Sub

        Public Sub readAsyncGroup(ByVal a_strItems() As String) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.readAsyncGroup
            m_Communication.readAsyncGroup(a_strItems)
        End Sub

        Public Sub readAsyncGroup(ByVal a_strRequestParameters() As String, ByVal a_strRequestParameterValues() As String, ByVal a_strItems() As String) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.readAsyncGroup
            m_Communication.readAsyncGroup(a_strRequestParameters, a_strRequestParameterValues, a_strItems)
        End Sub

        Public Sub readCompleteDeviceAsync(ByVal a_ProgressDelegate As MIDETRA.DTM.PrivateFunctions.ProgressDelegate) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.readCompleteDeviceAsync
            m_Communication.readCompleteDeviceAsync(a_ProgressDelegate)
        End Sub

        Public Sub writeAsync(ByVal a_strItem As String, ByVal a_strValue As String) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.writeAsync
            m_Communication.writeAsync(a_strItem, a_strValue)
        End Sub

        Public Sub writeAsyncGroup(ByVal a_strItems() As String, ByVal a_strValues() As String) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.writeAsyncGroup
            m_Communication.writeAsyncGroup(a_strItems, a_strValues)
        End Sub

        Public Sub writeCompleteDeviceAsync(ByVal a_ProgressDelegate As MIDETRA.DTM.PrivateFunctions.ProgressDelegate) Implements MIDETRA.DTM.PrivateFunctions.ICommunication.writeCompleteDeviceAsync
            m_Communication.writeCompleteDeviceAsync(a_ProgressDelegate)
        End Sub

        Public Function openConnection(ByVal anValidate As MIDETRA.DTM.PrivateFunctions.TValidateType) As Boolean Implements MIDETRA.DTM.PrivateFunctions.ICommunication.openConnection
            Return m_Communication.openConnection(anValidate)
        End Function

        Public Sub closeConnection() Implements MIDETRA.DTM.PrivateFunctions.ICommunication.closeConnection
            m_Communication.closeConnection()
        End Sub

        ''' <summary>
        ''' Counts one packed event and, when the count reaches the announced size, issues a
        ''' $RaiseEvents request and resets the batch. Example: after CreateEventStream(2), the
        ''' first event is packed at index 0 and leaves the count at 1; the second is packed at
        ''' index 1, the count reaches 2 and the batch is sent. With no batch announced, the count
        ''' goes from -1 to 0, which is not below size 0, so a single event packed at index -1 is
        ''' sent at once.
        ''' </summary>
        Private Sub RaiseOnComplete()

            m_nCount += 1
            If (m_nCount < m_nSize) Then Return

            Dim Formatter As New MIDETRA.DTM.Remoting.CPackedFormatter
            Formatter.Add("$Method", MTDRAISEEVENTS)

            ProcessStream(Formatter)

            ' Resetting to -1 and 0 sends any event arriving before the next CreateEventStream on
            ' its own, as above.
            m_nCount = -1
            m_nSize = 0
            m_Stream.Clear()

        End Sub

        ''' <summary>
        ''' Starts a batch: the stream is emptied, which drops events of an unfinished earlier
        ''' batch, and gets the expected count under $StmntCount.
        ''' </summary>
        Private Sub m_Communication_CreateEventStream(ByVal nSize As Integer) _
        Handles m_Communication.CreateEventStream

            m_nCount = 0
            m_nSize = nSize
            m_Stream.Clear()
            m_Stream.Add("$StmntCount", m_nSize)

        End Sub

        ''' <summary>
        ''' A failed pack returns before RaiseOnComplete, so that event is not counted toward the
        ''' batch size.
        ''' </summary>
        Private Sub m_Communication_ErrorAsyncEvent(ByVal a_args As ICommunicationItemEventArgs) _
        Handles m_Communication.ErrorAsyncEvent

            If Not PackArg(m_nCount, STMNTERRORASYNCEVENT, a_args, m_Stream) Then Return
            RaiseOnComplete()

        End Sub

        ''' <summary>
        ''' Read events are packed by PackReadArg but are otherwise counted like the error and write
        ''' events.
        ''' </summary>
        Private Sub m_Communication_ReadAsyncEvent(ByVal a_args As IReadItemEventArgs) _
        Handles m_Communication.ReadAsyncEvent

            If Not PackReadArg(m_nCount, a_args, m_Stream) Then Return
            RaiseOnComplete()

        End Sub

        Private Sub m_Communication_WriteAsyncEvent(ByVal a_args As ICommunicationItemEventArgs) _
        Handles m_Communication.WriteAsyncEvent

            If Not PackArg(m_nCount, STMNTWRITEASYNCEVENT, a_args, m_Stream) Then Return
            RaiseOnComplete()

        End Sub

        ''' <summary>
        ''' With GUI notification, pending batched events are dropped and a $DisconnectEvent request
        ''' is issued; ProcessPackedRequest answers that method with the stream, now empty. In both
        ''' cases the wrapped object is released, which also ends its event subscriptions.
        ''' </summary>
        Private Sub m_Communication_OnDisconnect(ByVal bNotifyGUI As Boolean) _
        Handles m_Communication.OnDisconnect

            If (bNotifyGUI = True) Then

                m_Stream.Clear()

                Dim Formatter As New MIDETRA.DTM.Remoting.CPackedFormatter
                Formatter.Add("$Method", MTDDISCONNECTEVENT)

                ProcessStream(Formatter)

            End If

            m_Communication = Nothing

        End Sub

    End Class

End Namespace
