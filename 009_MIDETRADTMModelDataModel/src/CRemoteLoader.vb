' Finds and calls public static methods inside a loaded assembly by a dotted name. A name such as
' A.B.C.Func is split into method, class and namespace; each part that is present filters the
' types scanned, with the namespace matched as trailing segments. GetMethodeReturnType reports the
' return type of the first match. GetInvokeMethode picks an overload by argument count, return
' type and argument types, and InvokeFunction calls it. Failures are logged through the event log
' given to the constructor and come back as Nothing or False rather than being thrown.
Imports System
Imports System.Collections
Imports System.Reflection
Imports System.Reflection.Emit

Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.EventLog


Public Class CRemoteLoader
	#Region " Member "
	Private m_EventLog As IEventLog
	Private Sub New()
		' Nicht erlaubt!!!
	End Sub

	Public Sub New(ByVal aEventLog As IEventLog)
		m_EventLog = aEventLog
	End Sub
	#End Region


	#Region " Help "
	''' <summary>
	''' This returns True when the dot segments of B equal the trailing segments of A,
	''' case-sensitive. For example "Midetra.Dtm.Tools" with "Dtm.Tools" gives True, while
	''' "Tools.X" gives False. Nothing counts as "".
	''' </summary>
	Private Function ExamineString(ByVal aStrA As String, ByVal aStrB As String) As Boolean
		If (aStrA Is Nothing) Then
			aStrA = ""
		End If

		If (aStrB Is Nothing) Then
			aStrB = ""
		End If

		Try
			Dim astrArgsA() As String = aStrA.Split(New Char() {"."c})
			Dim astrArgsB() As String = aStrB.Split(New Char() {"."c})
			Dim nLastA As Integer
			Dim nLastB As Integer

			nLastB = astrArgsB.Length - 1
			nLastA = astrArgsA.Length - 1
			If nLastB <= nLastA Then
				Dim nIndexB As Integer
				For nIndexB = nLastB To 0 Step - 1
					If astrArgsB(nIndexB).Equals(astrArgsA(nLastA)) = False Then
						Return (False)
					Else
						nLastA -= 1
					End If
				Next nIndexB
				Return (True)
			End If
		Catch expException As Exception
			CTraceLog.TraceErrorExceptionCC(m_EventLog, expException)
		End Try
		Return (False)
	End Function

	''' <summary>
	''' Parts are taken from the right: the last segment is the method, the one before it the class,
	''' and everything further left the namespace. Example: A.B.C.Func gives Func, C and A.B; a bare
	''' Func leaves class and namespace empty, which turns those filters off. A Nothing input makes
	''' Split throw, which is logged and leaves all three empty.
	''' </summary>
	Private Sub SplitString(ByVal aStrA As String, ByRef aFuncName As String, ByRef aClass As String, ByRef aNameSpace As String)
		aFuncName = ""
		aClass = ""
		aNameSpace = ""
		Try
			Dim astrArgsA() As String = aStrA.Split(New Char() {"."c})
			Dim nCountLevel As Integer = 1
			Dim nIndex As Integer
			For nIndex = astrArgsA.Length - 1 To 0 Step - 1
				Dim strA As String = astrArgsA(nIndex)
				Select Case nCountLevel
					Case 1
						aFuncName = strA
					Case 2
						aClass = strA
					Case 3
						aNameSpace = strA
					Case Else
						aNameSpace = strA + "." + aNameSpace
				End Select
				nCountLevel = nCountLevel + 1
			Next nIndex
		Catch expException As Exception
			CTraceLog.TraceErrorExceptionCC(m_EventLog, expException)
		End Try
	End Sub

	''' <summary>
	''' An empty or missing list of allowed type codes accepts any return type.
	''' </summary>
	Private Function CheckTypes(ByVal aDataType As TypeCode, ByVal aDataTypes() As TypeCode) As Boolean
		Try
			If aDataTypes Is Nothing OrElse aDataTypes.Length = 0 Then
				Return (True)
			End If
			Return (Array.IndexOf(aDataTypes, aDataType) <> (- 1))
		Catch expException As Exception
			CTraceLog.TraceErrorExceptionCC(m_EventLog, expException)
		End Try
		Return (False)
	End Function

	#End Region


	''' <summary>
	''' Assembly.Load resolves an assembly name through normal probing rather than opening a path;
	''' on failure the error is logged and Nothing is returned.
	''' </summary>
	Public Function LoadAssembly(ByVal astrFilename As String) As System.Reflection.Assembly

		Dim objAssembly As Assembly = Nothing

		Try
			objAssembly = Assembly.Load(astrFilename)
		Catch expException As Exception
			CTraceLog.TraceErrorExceptionCC(m_EventLog, expException)
		End Try

		Return (objAssembly)
	End Function

	''' <summary>
	''' Returns True with aType set for the first method whose name equals the last segment,
	''' ignoring parameters; a void method reports TypeCode.Empty. aType is left untouched when
	''' nothing matches.
	''' </summary>
	Public Function GetMethodeReturnType(ByVal aobjAssembly As Assembly, ByVal astrFunctionName As String, ByRef aType As TypeCode) As Boolean

		Dim strFuncName As String = ""
		Dim strClass As String = ""
		Dim strNameSpace As String = ""
		Dim objMethod As MethodInfo
		Dim objTypeName As Type
		Dim objMethodInfo() As MethodInfo

		SplitString(astrFunctionName, strFuncName, strClass, strNameSpace)
		Try
			For Each objTypeName In aobjAssembly.GetTypes()
				objMethodInfo = objTypeName.GetMethods(BindingFlags.Public Or BindingFlags.Static)

				For Each objMethod In objMethodInfo
					' All methods from GetMethods share their type as ReflectedType, so a failed
					' namespace or class test on the first method skips the whole type.
					If strNameSpace <> "" AndAlso Not ExamineString(objMethod.ReflectedType.Namespace, strNameSpace) Then
						Exit For
					End If

					If strClass <> "" AndAlso strClass <> objMethod.ReflectedType.Name Then
						Exit For
					End If

					If objMethod.Name.Equals(strFuncName) Then
						If objMethod.ReturnType.Name.CompareTo("Void") = 0 Then
							aType = System.TypeCode.Empty
						Else
							aType = Type.GetTypeCode(objMethod.ReturnType)
						End If
						Return (True)
					End If
				Next
			Next
		Catch expException As Exception
			CTraceLog.TraceErrorExceptionCC(m_EventLog, expException)
		End Try
		Return (False)
	End Function

	''' <summary>
	''' Candidates must match the name, the parameter count (zero when aobjParameters is Nothing)
	''' and an allowed return type code, with void counted as TypeCode.Empty. Within each type, the
	''' first candidate whose arguments fit is returned.
	''' </summary>
	Public Function GetInvokeMethode(ByVal aobjAssembly As Assembly, ByVal astrFunctionName As String, ByVal aobjParameters() As Object, ByVal aDataTypes() As TypeCode) As MethodInfo

		Dim objFoundMethod As MethodInfo = Nothing
		Dim blnExistFunction As Boolean = False
		Dim strFuncName As String = ""
		Dim strClass As String = ""
		Dim strNameSpace As String = ""
		Dim nNumberOfParam As Integer = 0
		Dim objMethodCandidats As ArrayList
		Dim objTypeName As Type
		Dim objMethodInfo() As MethodInfo
		Dim objMethod As MethodInfo
		Dim objType As TypeCode

		If Not aobjParameters Is Nothing Then
			nNumberOfParam = aobjParameters.Length
		End If

		SplitString(astrFunctionName, strFuncName, strClass, strNameSpace)
		Try
			For Each objTypeName In aobjAssembly.GetTypes()
				' Candidates are collected per type, so a fitting overload in an earlier type wins
				' over those in later types.
				objMethodCandidats = Nothing
				objMethodInfo = objTypeName.GetMethods(BindingFlags.Public Or BindingFlags.Static)

				For Each objMethod In objMethodInfo
					If strNameSpace <> "" AndAlso Not ExamineString(objMethod.ReflectedType.Namespace, strNameSpace) Then
						Exit For
					End If

					If strClass <> "" AndAlso strClass <> objMethod.ReflectedType.Name Then
						Exit For
					End If

					If objMethod.Name.Equals(strFuncName) AndAlso objMethod.GetParameters().Length = nNumberOfParam Then
						If objMethod.ReturnType.Name.CompareTo("Void") = 0 Then
							objType = System.TypeCode.Empty
						Else
							objType = Type.GetTypeCode(objMethod.ReturnType)
						End If

						If CheckTypes(objType, aDataTypes) Then
							If objMethodCandidats Is Nothing Then
								objMethodCandidats = New ArrayList()
							End If
							objMethodCandidats.Add(objMethod)
							' Set once any candidate passes name, count and return type, so the
							' final not-found message appears only when no such method exists, not
							' when only argument types clash.
							blnExistFunction = True
						End If
					End If
				Next

				If Not objMethodCandidats Is Nothing Then
					Dim nCntCandidats As Integer = 0
					Dim enumValue As System.Collections.IEnumerator
					enumValue = objMethodCandidats.GetEnumerator()
					While enumValue.MoveNext()
						Dim aMethod2test As MethodInfo = CType(enumValue.Current,MethodInfo)
						Dim nIndex2param As Integer = 0
						Dim bError As Boolean = False
						Dim aParamList() As ParameterInfo = aMethod2test.GetParameters()
						' A parameterless candidate needs no argument checks.
						If aParamList.Length = 0 Then
							Return (aMethod2test)
						End If

						Dim aParameter As ParameterInfo
						For Each aParameter In aParamList
							' A Nothing argument passes any parameter; every other argument must
							' be assignable to its parameter type. Each mismatch is logged before
							' the next candidate is tried.
							If Not aobjParameters(nIndex2param) Is Nothing AndAlso aParameter.ParameterType.IsAssignableFrom(aobjParameters(nIndex2param).GetType()) = False Then
								CTraceLog.TraceErrorCC(m_EventLog, "incompatible type in function {0} with parameter {1}", New Object() {astrFunctionName, nIndex2param})
								bError = True
							End If
							nIndex2param = nIndex2param + 1
						Next

						If bError = False Then
							Return (aMethod2test)
						End If
						nCntCandidats = nCntCandidats + 1
					End While
				End If
			Next
		Catch expException As Exception
			CTraceLog.TraceErrorExceptionCC(m_EventLog, expException)
		End Try

		If blnExistFunction = False Then
			CTraceLog.TraceErrorCC(m_EventLog, "function {0} not found or wrong number of parameters", New Object() {astrFunctionName})
		End If

		Return (Nothing)
	End Function

	''' <summary>
	''' Returns True with the method's result in aobjRes when the call succeeds; on any failure it
	''' logs and returns False.
	''' </summary>
	Public Function InvokeFunction(ByVal aMethod2invoke As MethodInfo, ByVal aobjParameters() As Object, ByRef aobjRes As Object) As Boolean
		Try
			' The target is ignored for static methods. For void methods aobjRes becomes
			' Nothing. Arguments that are all Nothing are handed on as they are.
			aobjRes = aMethod2invoke.Invoke(aMethod2invoke, aobjParameters)
			Return (True)
		Catch expException As Exception
			' Invoke wraps the method's own exception, so the inner exception is logged when present.
			CTraceLog.TraceErrorExceptionCC(m_EventLog, If(expException.InnerException, expException))

		End Try

		Return (False)

	End Function

End Class
