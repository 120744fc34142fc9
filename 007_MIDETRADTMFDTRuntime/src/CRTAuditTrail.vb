' Builds audit trail log entries for the FDT container and groups them into container
' transactions. Callers open a sequence with StartSequence, which records it in
' m_nOpenedSequences. The first open sequence also starts a container transaction, and EndSequence
' ends that transaction once the last sequence is removed. OnEvents with an id loads the
' DTMAuditTrailEvent form and extracts its eventDescriptor element as a template. Each event
' object fills its own copy through its FillXML override, the filled copies are inserted where the
' template was, and the whole form goes to the container. The id-less OnEvents reuses an open
' sequence whose type and target match the first event, or opens and closes a temporary one around
' the call.
Imports System.Runtime.InteropServices

'This class manages generation of generic FDT Client audit trail content
<ComVisible(False)> _
Public Class CRTAuditTrail

    ''' <summary>
    ''' Kind of audit event. Open sequences are matched on this value by the id-less OnEvents.
    ''' </summary>
    <ComVisible(False)> _
    Public Enum RTAuditTrailEventType
        attpVariableEvent = 0
        attpFunctionEvent = 1
    End Enum

    ''' <summary>
    ''' What a variable event changed. FillXML uses the instance data set text only for
    ''' attgInstanceDataSet and the device data set text for every other value, attgNone included.
    ''' </summary>
    <ComVisible(False)> _
    Public Enum RTAuditTrailEventTarget
        attgNone = 0
        attgInstanceDataSet = 1
        attgDevice = 2
    End Enum

    Private m_RTContext As CRTContext
    ''' <summary>
    ''' Open sequences keyed by sequence id, with CRTAuditTrailSequence values. The count going from
    ''' zero to one starts the container transaction, and going back to zero ends it.
    ''' </summary>
    Private m_nOpenedSequences As System.Collections.Hashtable

#Region "Internal classes for DDM audit trail events"

    ' base class for audit trail event
    <ComVisible(False)> _
    Public MustInherit Class CRTAuditTrailEvent

        'Properties
        '1. Event type
        Public MustOverride ReadOnly Property EventType() As RTAuditTrailEventType

        ''' <summary>
        ''' Sets the eventDescriptor attribute to the sequence description, passing an empty
        ''' description as Nothing. The overrides call this last, after filling their own tags. It
        ''' always returns True, so OnEvents keeps each entry unless an override returns False.
        ''' </summary>
        Public Overridable Function FillXML(ByRef aXml As String, ByVal aRTContext As CRTContext, ByVal aEventDescriptor As String) As Boolean
            'Event Descriptor
            aRTContext.XmlHelpers.ProcessXMLFormTagAttribute(aXml, "eventDescriptor", CRTConvStr.EmptyStringToNothing(aEventDescriptor))
            Return True
        End Function

    End Class

    ' Variable event
    <ComVisible(False)> _
    Public Class CRTAuditTrailVariableEvent
        Inherits CRTAuditTrailEvent

        'Properties
        '1. Name of the variable
        Public VariableName As String = String.Empty

        '2. Name of the peripheral channel
        Public ChannelTag As String = String.Empty

        '3. Target instance (Instance data set, a device etc.)
        Public Target As RTAuditTrailEventTarget

        '4. Old value
        Public OldValue As String = String.Empty

        '5. New value
        Public NewValue As String = String.Empty

        ''' <summary>
        ''' For variables without a channel: ChannelTag stays empty, so FillXML writes the bare
        ''' variable name.
        ''' </summary>
        Public Sub New(ByVal aVariableName As String, ByVal aTarget As RTAuditTrailEventTarget)
            VariableName = aVariableName
            Target = aTarget
        End Sub

        ''' <summary>
        ''' With a channel tag, FillXML writes the name as tag/variable; for example, channel "Ch1"
        ''' and variable "Pressure" give "Ch1/Pressure".
        ''' </summary>
        Public Sub New(ByVal aChannelTag As String, ByVal aVariableName As String, ByVal aTarget As RTAuditTrailEventTarget)
            ChannelTag = aChannelTag
            VariableName = aVariableName
            Target = aTarget
        End Sub

        'Event Type
        Public Overrides ReadOnly Property EventType() As RTAuditTrailEventType
            Get
                Return RTAuditTrailEventType.attpVariableEvent
            End Get
        End Property

        ''' <summary>
        ''' Fills the variable name, target descriptor and old and new display values in this
        ''' event's copy of the template. It then extracts the functionDisplay element, which only
        ''' function events fill.
        ''' </summary>
        Public Overrides Function FillXML(ByRef aXml As String, ByVal aRTContext As CRTContext, ByVal aEventDescriptor As String) As Boolean
            Dim nFuncDisplayPos As Integer = -1
            With aRTContext.XmlHelpers
                'Variable name
                If ChannelTag = String.Empty Then
                    .ReplaceXMLFormTag(aXml, "variableName", VariableName, True)
                Else
                    .ReplaceXMLFormTag(aXml, "variableName", ChannelTag & "/" & VariableName, True)
                End If
                'Target
                Dim nVariableTargetDescriptor As String
                ' Only attgInstanceDataSet selects the instance data set text; attgDevice and
                ' attgNone both take the device data set text from the runtime dictionary.
                If Target = RTAuditTrailEventTarget.attgInstanceDataSet Then
                    nVariableTargetDescriptor = aRTContext.GetRuntimeDictionaryMessage("instance_data_set")
                Else
                    nVariableTargetDescriptor = aRTContext.GetRuntimeDictionaryMessage("device_data_set")
                End If
                .ReplaceXMLFormTag(aXml, "variableDescriptor", nVariableTargetDescriptor, True)
                'Old display value
                .ReplaceXMLFormTag(aXml, "oldDisplay", OldValue, True)
                'New display value
                .ReplaceXMLFormTag(aXml, "newDisplay", NewValue, True)
                'Extract the function display format first
                .ExtractXMLFormTaggedElement(aXml, "functionDisplay", nFuncDisplayPos)
            End With

            Return MyBase.FillXML(aXml, aRTContext, aEventDescriptor)
        End Function

    End Class


    ' Function event
    <ComVisible(False)> _
    Public Class CRTAuditTrailFunctionEvent
        Inherits CRTAuditTrailEvent

        'Properties
        '1. Function text
        Public FunctionText As String = String.Empty

        ''' <summary>
        ''' Function events carry no target, so the id-less OnEvents looks for a sequence whose
        ''' target is attgNone.
        ''' </summary>
        Public Sub New(ByVal aFunctionText As String)
            FunctionText = aFunctionText
        End Sub

        'Event Type
        Public Overrides ReadOnly Property EventType() As RTAuditTrailEventType
            Get
                Return RTAuditTrailEventType.attpFunctionEvent
            End Get
        End Property

        ''' <summary>
        ''' Counterpart of the variable event: it extracts the variableName element and puts the
        ''' function text into functionDisplay, then the base adds the descriptor.
        ''' </summary>
        Public Overrides Function FillXML(ByRef aXml As String, ByVal aRTContext As CRTContext, ByVal aEventDescriptor As String) As Boolean
            Dim nVariableNamePos As Integer = -1
            With aRTContext.XmlHelpers
                'Extract variableName
                .ExtractXMLFormTaggedElement(aXml, "variableName", nVariableNamePos)
                .ReplaceXMLFormTag(aXml, "functionDisplay", FunctionText, True)
            End With
            Return MyBase.FillXML(aXml, aRTContext, aEventDescriptor)
        End Function

    End Class

#End Region

#Region "Some internal types"
    ''' <summary>
    ''' Bookkeeping for one open sequence. EventType and Target let the id-less OnEvents find and
    ''' reuse it, and Description becomes each entry's eventDescriptor.
    ''' </summary>
    Private Class CRTAuditTrailSequence
        Public SequenceId As String = String.Empty
        Public Description As String = String.Empty
        Public EventType As RTAuditTrailEventType
        Public Target As RTAuditTrailEventTarget = RTAuditTrailEventTarget.attgNone
    End Class
#End Region

    ''' <summary>
    ''' Starts with no open sequences, so the first successful StartSequence begins a container
    ''' transaction.
    ''' </summary>
    Public Sub New(ByVal aRTContext As CRTContext)
        m_RTContext = aRTContext
        m_nOpenedSequences = New Hashtable
    End Sub

    ''' <summary>
    ''' Opens a sequence under a new GUID string. Returns that id, or an empty string when the FDT
    ''' state is outside the allowed set or the id overload refuses, for example because the
    ''' container rejected the transaction.
    ''' </summary>
    Public Function StartSequence(ByVal aDescription As String, ByVal anEventType As RTAuditTrailEventType, ByVal aTarget As RTAuditTrailEventTarget) As String

        'Create and set a new guid
        Dim nReturnedValue As String = String.Empty

        'Audit trail is only allowed after the configuration phase as stated by the FDT specs.
        If Not (m_RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsConfigured Or
                m_RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsGoingOffline Or
                m_RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsOnline Or
                m_RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsGoingOnline Or
                m_RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsCommunicationSet) Then
            Return nReturnedValue
        End If

        nReturnedValue = System.Guid.NewGuid.ToString
        If StartSequence(aDescription, anEventType, aTarget, nReturnedValue) Then Return nReturnedValue

        Return String.Empty

    End Function

    ''' <summary>
    ''' Opens a sequence under an id chosen by the caller. Returns False in a disallowed FDT state,
    ''' for an empty id, or for an id that is already open, so the same id cannot be registered
    ''' twice.
    ''' </summary>
    Public Function StartSequence(ByVal aDescription As String, ByVal anEventType As RTAuditTrailEventType, ByVal aTarget As RTAuditTrailEventTarget, ByVal aSequenceId As String) As Boolean

        'Audit trail is only allowed after the configuration phase as stated by the FDT specs.
        If Not (m_RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsConfigured Or
                m_RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsGoingOffline Or
                m_RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsOnline Or
                m_RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsGoingOnline Or
                m_RTContext.DtmInterface.FdtState = CRTDtmInterface.RTDtmFdtState.dfsCommunicationSet) Then
            Return False
        End If


        If (aSequenceId = String.Empty) OrElse (m_nOpenedSequences.ContainsKey(aSequenceId)) Then Return False
        ' Only the first open sequence begins a container transaction; later sequences share it
        ' until EndSequence removes the last one.
        If m_nOpenedSequences.Count = 0 Then
            With m_RTContext.FDTContainer
                ' Keeping the old flag means the warning is written only when this call turned
                ' AuditTrailRejected from False to True, not on each later refusal.
                Dim nOldRejectedState As Boolean = .AuditTrailRejected
                If Not .OnStartTransaction(m_RTContext.SystemTag) Then
                    'Write to the output if required
                    If (Not nOldRejectedState) And (.AuditTrailRejected) Then
                        m_RTContext.Tracer.ReportMessage(m_RTContext.GetRuntimeDictionaryMessage("audit_trail_not_available"), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Warning)
                    End If
                    ' Nothing is registered on refusal, so the count stays zero and the next
                    ' StartSequence asks the container again.
                    Return False
                End If
            End With
        End If
        Dim nSequence As CRTAuditTrailSequence = New CRTAuditTrailSequence
        nSequence.SequenceId = aSequenceId
        nSequence.Description = aDescription
        nSequence.EventType = anEventType
        nSequence.Target = aTarget
        m_nOpenedSequences.Add(aSequenceId, nSequence)
        m_RTContext.Tracer.ReportMessage(String.Format("Audit trail sequence started for '{0}' with EventType={1} and Target={2} with Id={3}.", aDescription, anEventType, aTarget, aSequenceId), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Info)
        Return True
    End Function

    ''' <summary>
    ''' Writes the given events as one form under an open sequence. Returns False for an unknown id
    ''' or an empty event list, and then the container is not called. Filled entries are inserted
    ''' one after another in argument order, so three events give three entries in the form.
    ''' </summary>
    Public Function OnEvents(ByVal aSequenceId As String, ByVal ParamArray AuditTrailEvents() As CRTAuditTrailEvent) As Boolean

        If Not m_nOpenedSequences.ContainsKey(aSequenceId) Then Return False

        If AuditTrailEvents.Length = 0 Then Return False

        'Get the instance of log form
        Dim nXmlEventForm As String = m_RTContext.XmlHelpers.GetInstanceXMLForm("DTMAuditTrailEvent", True, Nothing)
        Dim nFinalLogPos As Integer
        ' nFinalLogPos is the insertion point reported for the template. It grows by each inserted
        ' entry's length so the next entry follows it; for example, entries of 120 and 95
        ' characters placed at 300 leave it at 515.
        Dim nLogDescriptor As String = m_RTContext.XmlHelpers.ExtractXMLFormTaggedElement(nXmlEventForm, "eventDescriptor", nFinalLogPos)
        Dim nSequenceDescriptor As String = DirectCast(m_nOpenedSequences(aSequenceId), CRTAuditTrailSequence).Description

        'Loop and fill events
        For Each nEvent As CRTAuditTrailEvent In AuditTrailEvents
            ' Each event starts from the unfilled template; FillXML's ByRef argument only replaces
            ' this local copy.
            Dim nLog As String = nLogDescriptor
            If nEvent.FillXML(nLog, m_RTContext, nSequenceDescriptor) Then
                nXmlEventForm = nXmlEventForm.Insert(nFinalLogPos, nLog)
                nFinalLogPos = nFinalLogPos + nLog.Length
            End If
        Next

        'Call the log
        m_RTContext.FDTContainer.OnAuditTrailEvent(m_RTContext.SystemTag, nXmlEventForm)

        'Write log entry text to output
        m_RTContext.Tracer.ReportMessage(String.Format("Audit trail event(s) raised for '{0}'. Log entry: '{1}'", nSequenceDescriptor, nXmlEventForm), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Info)

        'Return success
        Return True

    End Function


    ''' <summary>
    ''' Writes events when the caller has no sequence id. The first event alone decides the type and
    ''' target, and later events are not checked against them. A matching open sequence is reused;
    ''' otherwise a temporary sequence with an empty description is opened and then closed again by
    ''' the Finally block, even if OnEvents throws.
    ''' </summary>
    Public Function OnEvents(ByVal ParamArray AuditTrailEvents() As CRTAuditTrailEvent) As Boolean
        Dim nAuditTrailSequenceId As String = String.Empty
        Dim nTransactionStartedByMe As Boolean = False
        Try
            If AuditTrailEvents.Length = 0 Then Return False
            Dim nFirstEvent As CRTAuditTrailEvent = AuditTrailEvents.GetValue(0)
            Dim nEventType As RTAuditTrailEventType = nFirstEvent.EventType
            Dim nEventTarget As RTAuditTrailEventTarget
            If TypeOf nFirstEvent Is CRTAuditTrailVariableEvent Then
                nEventTarget = DirectCast(nFirstEvent, CRTAuditTrailVariableEvent).Target
            Else
                nEventTarget = RTAuditTrailEventTarget.attgNone
            End If
            'Find most suitable open sequence id
            For Each nSeq As CRTAuditTrailSequence In m_nOpenedSequences.Values
                ' When several sequences match, the first one found in Hashtable enumeration order
                ' is used, and that order is not insertion order.
                If (nSeq.EventType = nEventType) And (nSeq.Target = nEventTarget) Then
                    nAuditTrailSequenceId = nSeq.SequenceId
                    Exit For
                End If
            Next
            'Create a new sequence if not found
            If nAuditTrailSequenceId = String.Empty Then
                nAuditTrailSequenceId = StartSequence(String.Empty, nEventType, nEventTarget)
                ' No sequence could be opened (disallowed state or rejected transaction), so no
                ' events are written.
                If nAuditTrailSequenceId = String.Empty Then Return False
                ' Only a sequence opened here is ended here; a reused sequence stays open for
                ' whoever opened it.
                nTransactionStartedByMe = True
            End If

            Return OnEvents(nAuditTrailSequenceId, AuditTrailEvents)
        Finally
            ' EndSequence clears nAuditTrailSequenceId, and if this was the last open sequence it
            ' also ends the container transaction.
            If nTransactionStartedByMe Then EndSequence(nAuditTrailSequenceId)
        End Try
    End Function

    ''' <summary>
    ''' Closes a sequence and empties the caller's id variable so the same variable cannot end it
    ''' twice. Returns False for an unknown id. It also returns False when this was the last
    ''' sequence and OnEndTransaction fails, although the sequence has already been removed by then.
    ''' </summary>
    Public Function EndSequence(ByRef aSequenceId As String) As Boolean
        If Not m_nOpenedSequences.ContainsKey(aSequenceId) Then Return False
        Dim nSeq As CRTAuditTrailSequence = DirectCast(m_nOpenedSequences(aSequenceId), CRTAuditTrailSequence)
        m_nOpenedSequences.Remove(aSequenceId)
        aSequenceId = String.Empty
        m_RTContext.Tracer.ReportMessage(String.Format("Audit trail sequence ended for '{0}' with Id={1}.", nSeq.Description, nSeq.SequenceId), MIDETRA.DTM.Global.Tracing.ITracer.RTSeverity.Info)
        If (m_nOpenedSequences.Count = 0) Then
            If Not m_RTContext.FDTContainer.OnEndTransaction(m_RTContext.SystemTag) Then
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Default property, so auditTrail(id) tells whether that id is currently open.
    ''' </summary>
    Default Public ReadOnly Property IsSequenceOpened(ByVal aSequenceId As String) As Boolean
        Get
            Return m_nOpenedSequences.ContainsKey(aSequenceId)
        End Get
    End Property


End Class
