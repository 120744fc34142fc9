Imports LANTAVIA.Libraries
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.VirtDatabase

''' <summary>
''' Context definition for the process dependecies parser
''' </summary>
Friend Class CParserContext

	''' <summary>
	''' Helper structure for passing table/process information
	''' </summary>
	Public Class CSourceStackItem
		Public m_Parameter As CParameter = Nothing
		Public m_strProperty As String = String.Empty
		Public m_Table As CDatabaseTable = Nothing

		Public Sub New(ByVal aParameter As CParameter, ByVal astrProperty As String, _
									ByVal aTable As CDatabaseTable)

			m_Parameter = aParameter
			m_strProperty = astrProperty
			m_Table = aTable
		End Sub
	End Class

	Private m_InitialSource As CSourceStackItem = Nothing

	'stog objekata koji se razrjesavaju
	Private m_SourceStack As New Stack
	'stog true relacija na kojima konkateniramo
	Private m_RelationStack As New Stack

	'Counters
	Private m_Errors As Integer = 0
	Private m_Warnings As Integer = 0
	Private m_Succeeded As Integer = 0
	Private m_Failed As Integer = 0

	'Stack of counters for aknowledging completed subparse
	Private m_CounterStack As New Stack

	'Event log
	Private m_EventLog As IEventLog = Nothing

	''' <summary>
	''' Create a new context instance
	''' </summary>
	''' <param name="aEventLog">An event sink</param>
	Public Sub New(ByVal aEventLog As IEventLog)
		m_EventLog = aEventLog
	End Sub

	''' <summary>
	''' Get the initial parameter
	''' </summary>
	Public ReadOnly Property InitialParameter() As CParameter
		Get
			Return m_InitialSource.m_Parameter
		End Get
	End Property

	''' <summary>
	''' Get the initial property
	''' </summary>
	Public ReadOnly Property InitialProperty() As String
		Get
			Return m_InitialSource.m_strProperty
		End Get
	End Property

	''' <summary>
	''' Push a source onto the source stack
	''' </summary>
	Public Sub PushSource(ByVal aTable As CDatabaseTable, ByVal astrProperty As String, _
							ByVal aParam As CParameter)

		Dim aItem As New CSourceStackItem(aParam, astrProperty, aTable)
		' The bottom item of the stack becomes the initial source and is cleared again when
		' the last item is popped. InitialParameter and InitialProperty therefore need at
		' least one pushed source.
		If m_SourceStack.Count = 0 Then m_InitialSource = aItem
		m_SourceStack.Push(aItem)
	End Sub

	''' <summary>
	''' Pop a source from the source stack
	''' </summary>
	Public Sub PopSource()
		' Stack.Pop throws on an empty stack, so every PopSource must match an earlier
		' PushSource.
		m_SourceStack.Pop()
		If m_SourceStack.Count = 0 Then m_InitialSource = Nothing
	End Sub

	''' <summary>
	''' Reset the context
	''' </summary>
	Public Sub Clear()
		m_InitialSource = Nothing
		m_SourceStack.Clear()
		m_Errors = 0
		m_Warnings = 0
		m_RelationStack.Clear()
		' Succeeded and failed totals are not reset here; only errors and warnings restart at
		' zero.
		m_CounterStack.Clear()
	End Sub

	''' <summary>
	''' Determine the type of a property of the current source table
	''' </summary>
	Public Function GetReturnType(ByVal astrProperty As String) As TypeCode
		' Peek throws when no source is pushed.
		Dim aItem As CSourceStackItem = DirectCast(m_SourceStack.Peek(), CSourceStackItem)
		Dim aTable As CDatabaseTable = aItem.m_Table
		' Returns the Empty type when the current source has no table or no property name is
		' given.
		If aTable Is Nothing OrElse astrProperty = String.Empty Then Return TypeCode.Empty

		Return aTable.GetColType(astrProperty)
	End Function

	''' <summary>
	''' Push a relation if it is not already on the stack
	''' </summary>
	Public Function TryPushRelation(ByVal astrRelation As String) As Boolean
		' Refusing a relation already in the chain stops cycles such as A->B->A. False means
		' nothing was pushed.
		If m_RelationStack.Contains(astrRelation) Then Return False

		m_RelationStack.Push(astrRelation)
		Return True
	End Function

	''' <summary>
	''' Pop a relation from the stack
	''' </summary>
	Public Function PopRelation() As String
		If m_RelationStack.Count > 0 Then Return DirectCast(m_RelationStack.Pop(), String)
		Return String.Empty
	End Function

	''' <summary>
	''' Relations currently being resolved
	''' </summary>
	Public ReadOnly Property CallStack() As String
		Get
			Dim i As Integer
			' Stack.ToArray lists the top first, so pushing A, B, C reads "C->B->A".
			Dim aRelations As Array = m_RelationStack.ToArray()
			Dim strStack As String = String.Empty

			For i = 0 To aRelations.Length - 2
				strStack &= DirectCast(aRelations.GetValue(i), String) & "->"
			Next
			' After the loop, i equals Length - 1 whenever there is at least one relation, so
			' the last name gets no arrow. With none, i stays 0 and nothing is added.
			If i = aRelations.Length - 1 Then strStack &= DirectCast(aRelations.GetValue(i), String)

			Return strStack
		End Get
	End Property

	Public ReadOnly Property EventLog() As IEventLog
		Get
			Return m_EventLog
		End Get
	End Property

	Public WriteOnly Property Failed() As Boolean
		Set(ByVal value As Boolean)
			' Each assignment counts one outcome; False counts a success.
			If value Then
				m_Failed += 1
			Else
				m_Succeeded += 1
			End If
		End Set
	End Property

	Public WriteOnly Property Succeeded() As Boolean
		Set(ByVal value As Boolean)
			' Inverted so that setting Succeeded to True counts a success.
			Failed = Not value
		End Set
	End Property

	Public ReadOnly Property Errors() As Integer
		Get
			Return m_Errors
		End Get
	End Property

	Public ReadOnly Property Warnings() As Integer
		Get
			Return m_Warnings
		End Get
	End Property

	''' <summary>
	''' Remember the counters at the start of a subparse
	''' </summary>
	Public Sub StartSubParse(ByVal strName As String)
		' Snapshot order is errors, warnings, succeeded, failed. Nested subparses stack their
		' own snapshots.
		m_CounterStack.Push(New Integer() {m_Errors, m_Warnings, m_Succeeded, m_Failed})
	End Sub

	''' <summary>
	''' Report the counters of a completed subparse
	''' </summary>
	Public Sub SubParseCompleted(ByVal strName As String)
		' Must pair with StartSubParse. Counts are differences from the snapshot, e.g. 3
		' errors at the start and 5 now report 2.
		Dim anCounters() As Integer = DirectCast(m_CounterStack.Pop(), Integer())
		Dim nErrors As Integer = m_Errors - anCounters(0)
		Dim nSucceeded, nFailed As Integer
		Dim nWarnings As Integer = m_Warnings - anCounters(1)
		nSucceeded = m_Succeeded - anCounters(2)
		nFailed = m_Failed - anCounters(3)

		Dim strMsg As String = String.Format("Parsing of {0} completed -- {1} errors, {2} warnings", strName, nErrors, nWarnings)
		' Any error during the subparse raises the summary to warning level.
		If nErrors > 0 Then
			CTraceLog.TraceWarningCC(m_EventLog, strMsg)
		Else
			CTraceLog.TraceCC(m_EventLog, strMsg)
		End If

		' The success line is logged only if some outcome was counted during the subparse.
		If nSucceeded = 0 AndAlso nFailed = 0 Then Return

		strMsg = String.Format("Parsing of {0}: {1} succeeded, {2} failed", strName, nSucceeded, nFailed)
		CTraceLog.TraceCC(m_EventLog, strMsg)
	End Sub

	Public Sub TraceInvalidArgs(ByVal aParam As CParameter, ByVal astrProperty As String, _
								ByVal astrArgs() As String, ByVal astrFunction As String)

		Dim strMsg As String = String.Format("Parameter {0}, Property {1}: invalid number of arguments at {2}", aParam.Name, astrProperty, astrFunction)
		' Logged at error level, but the error count is left unchanged.
		CTraceLog.TraceErrorCC(m_EventLog, strMsg)
	End Sub

	Public Overloads Sub TraceError(ByVal astrMsg As String)
		CTraceLog.TraceErrorCC(m_EventLog, astrMsg)
		m_Errors += 1
	End Sub

	Public Overloads Sub TraceError(ByVal aParam As CParameter, ByVal astrProperty As String, _
									ByVal astrMsg As String)

		' With no parameter given, falls back to the initial source's parameter, which
		' requires a pushed source.
		If aParam Is Nothing Then aParam = m_InitialSource.m_Parameter

		Dim strMsg As String
		If aParam Is Nothing Then
			strMsg = String.Format("Error parsing property {0}: {1}", astrProperty, astrMsg)
		ElseIf astrProperty = String.Empty Then
			strMsg = String.Format("Error parsing parameter {0}: {1}", aParam.Name, astrMsg)
		Else
			strMsg = String.Format("Error parsing parameter {0}, property {1}: {2}", aParam.Name, astrProperty, astrMsg)
		End If

		CTraceLog.TraceErrorCC(m_EventLog, strMsg)
		m_Errors += 1
	End Sub

	Public Overloads Sub TraceWarning(ByVal astrMsg As String)
		CTraceLog.TraceWarningCC(m_EventLog, astrMsg)
		m_Warnings += 1
	End Sub

	Public Overloads Sub TraceWarning(ByVal aParam As CParameter, ByVal astrProperty As String, _
									ByVal astrMsg As String)

		' Same fallback to the initial source's parameter as TraceError; a pushed source is
		' required.
		If aParam Is Nothing Then aParam = m_InitialSource.m_Parameter

		Dim strMsg As String
		If aParam Is Nothing Then
			strMsg = String.Format("Parsing property {0}: {1}", astrProperty, astrMsg)
		ElseIf astrProperty = String.Empty Then
			strMsg = String.Format("Parsing parameter {0}: {1}", aParam.Name, astrMsg)
		Else
			strMsg = String.Format("Parsing parameter {0}, property {1}: {2}", aParam.Name, astrProperty, astrMsg)
		End If

		CTraceLog.TraceWarningCC(m_EventLog, strMsg)
		m_Warnings += 1
	End Sub

	Public Sub TraceException(ByVal aException As Exception)
		CTraceLog.TraceErrorExceptionCC(m_EventLog, aException)
		' Exceptions count as errors.
		m_Errors += 1
	End Sub

End Class
