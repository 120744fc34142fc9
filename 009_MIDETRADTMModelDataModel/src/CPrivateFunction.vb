' Binds a named function in an external assembly and calls it through CRemoteLoader with an
' argument array and the application environment. Parse looks the function up in the function
' table by ID and hands module and name to Create. Create loads the assembly, checks the method's
' return type and sets mExists and mReturnType, which Execute and IsExecutable rely on. Arguments
' are attached before each call and detached after it, and the detach notifications are OR-ed into
' one event value for the caller. AssemblyResolve returns an already loaded assembly or probes the
' application folder and its XMLData subfolder.
#Region "imports"
Imports System
Imports System.IO
Imports System.Collections
Imports System.Reflection

Imports LANTAVIA.Libraries
Imports LANTAVIA.Libraries.EventLog
Imports MIDETRA.DTM.PrivateFunctions
Imports LANTAVIA.Libraries.ProcessModel

#End Region

Public Class CPrivateFunction
  Public Const MODULENAME As String = "ModuleName"
  Public Const FUNCNAME As String = "Name"
  Public Const APPPATH As String = "AppPath"
  Public Shared ReadOnly GLOBALCLIENT As String = "GLOBAL"
  ''' <summary>
  ''' The three keys a four-part assembly string must carry after the module name, each exactly
  ''' once.
  ''' </summary>
  Private Shared ReadOnly ASSEMBLYKEYS As String() = {"Version", "Culture", "PublicKeyToken"}   ' [20.01.10] Bei Invoke werden bereits alle Typen unterstützte

  Private mstrModulName As String = String.Empty
  Private mstrName As String = String.Empty
  ''' <summary>
  ''' True only after Create found the method with the requested return type. It is reset at the
  ''' start of Create and Parse.
  ''' </summary>
  Private mExists As Boolean = False ' [16.05.08]
  ''' <summary>
  ''' Signature the Update overloads invoke: an argument array plus the environment.
  ''' </summary>
  Delegate Sub PrivFuncDelegate(ByVal aParameters() As IFunctionArgument, ByVal astrFileName As IAppEnvironment)
  Private mReturnType As TypeCode = TypeCode.Empty
  Private mEventLog As IEventLog = Nothing ' [05.09.07]

  Public Sub New()
  End Sub

  Public Sub New(ByVal aEventLog As IEventLog)
    mEventLog = aEventLog
  End Sub

  Private Function GetAssemblyString(ByVal astrAssemblyString As String, ByVal abFullName As Boolean) As String
    Dim strPair As String
    Dim strTypeName As String
    Dim astrTypeInfos As String()
    Dim iCnt As Integer

    Dim astrInfos As String() = astrAssemblyString.Split(","c)    ' [20.01.10]
    If astrInfos.Length < 1 Then Return String.Empty ' [29.06.09] Vor dem Komma steht der Modulenname
    ' Drops any directory and extension, so a file path also works as module name.
    astrInfos(0) = System.IO.Path.GetFileNameWithoutExtension(astrInfos(0))   ' [28.06.11]
    If astrInfos.Length = 4 Then    ' [20.01.10]
      astrTypeInfos = DirectCast(ASSEMBLYKEYS.Clone, String())
      iCnt = 0
      For i As Integer = 1 To astrInfos.Length - 1
        strPair = astrInfos(i).Trim   ' [06.09]
        For j As Integer = 0 To astrTypeInfos.Length - 1
          strTypeName = astrTypeInfos(j)
          If StrComp(strTypeName, Nothing) = 0 Then Continue For
          If strPair.StartsWith(strTypeName) Then
            ' A matched key is cleared to Nothing so it is skipped afterwards. A repeated key
            ' therefore stays unmatched, iCnt ends below 3 and the string is rejected.
            Array.Clear(astrTypeInfos, j, 1)
            strPair = String.Empty  ' [12.11.08]
            iCnt += 1
            Exit For
          End If
        Next
      Next
      If iCnt <> astrTypeInfos.Length Then
        CTraceLog.TraceErrorCC(mEventLog, "Invalid Assemblystring: {0}", astrAssemblyString)
        Return String.Empty
      End If
      If abFullName Then Return String.Join(",", astrInfos)   ' [18.06.08]
    End If
    Return astrInfos(0)   ' [06.09]
  End Function

  Protected Function Execute(ByVal aFuncArguments() As IFunctionArgument, ByVal aEnvironment As IAppEnvironment, ByVal aReturnTypes() As TypeCode) As CProcessValue
    ' Each failure below returns the shared Empty instance, which the overload taking
    ' IPrivateFunctionArg tests by identity.
    If Not mExists OrElse aFuncArguments Is Nothing Then Return CProcessValue.Empty

    Dim strAssemblyString As String = GetAssemblyString(mstrModulName, True)
    Dim RemoteLoader As New CRemoteLoader(mEventLog) ' [18.06.08]
    Dim asm As Assembly = RemoteLoader.LoadAssembly(strAssemblyString)  ' [18.06.08]
    If asm Is Nothing Then Return CProcessValue.Empty

    ' The method is resolved by name, by the actual argument objects and by the accepted return
    ' types. A fresh loader is created for each call.
    Dim methodBase As MethodInfo = RemoteLoader.GetInvokeMethode(asm, mstrName, New Object() {aFuncArguments, aEnvironment}, aReturnTypes)
    If methodBase Is Nothing Then Return CProcessValue.Empty
    Dim retvalue As Object = Nothing
    If Not RemoteLoader.InvokeFunction(methodBase, New Object() {aFuncArguments, aEnvironment}, retvalue) Then Return CProcessValue.Empty   ' [30.01.08]
    Return New CProcessValue(retvalue)
  End Function

  Protected Function Execute(ByVal aFuncArgs() As IPrivateFunctionArg, ByVal aEnvironment As IAppEnvironment,
    ByVal aReturnTypes() As TypeCode, ByVal astrClient As String, ByRef anNotifyEvent As IFunctionNotify.ftEvent) As CProcessValue

    If Not mExists Then Return CProcessValue.Empty
    ' Detach runs whether or not the call succeeded. The notify event reaches the caller only on
    ' success; otherwise its ByRef value is left as it was.
    Dim FuncArguments() As IFunctionArgumentEx = AttachArgs(aFuncArgs, aEnvironment)
    Dim value As CProcessValue = Execute(FuncArguments, aEnvironment, aReturnTypes)
    Dim nNotifyEvent As IFunctionNotify.ftEvent = DetachArgs(astrClient, FuncArguments)
    If value Is CProcessValue.Empty Then Return CProcessValue.Empty
    anNotifyEvent = nNotifyEvent
    Return value
  End Function

  Public Function AssemblyResolve(ByVal astrAppPath As String, ByVal astrAssemblyString As String) As System.Reflection.Assembly
    Dim strAssemblyname As String
    Dim path As String
    Dim astrPath As String()
    Dim astrReferencedAssemblies As Assembly()
    Dim asmName As AssemblyName

    ' An exact full-name match among assemblies already loaded in the domain is returned before
    ' any file probing.
    astrReferencedAssemblies = AppDomain.CurrentDomain.GetAssemblies
    For Each asm As Assembly In astrReferencedAssemblies
      If astrAssemblyString = asm.FullName Then Return asm
    Next
    ' AssemblyBuilder adds the file extensions automatically
    strAssemblyname = GetAssemblyString(astrAssemblyString, False)   ' [29.01.09] Buildkey muß enthalten sein ! 
    If strAssemblyname = String.Empty Then Return Nothing   ' [29.01.09] Buildkey muß enthalten sein !
    astrPath = New String() {astrAppPath, System.IO.Path.Combine(astrAppPath, "XMLData")}   ' [28.06.11]
    For i As Integer = 0 To astrPath.Length - 1
      ' AssemblyBuilder uses always FileExtension dll and does not search in AssemblyDirectories
      ' look in application directory
      path = System.IO.Path.Combine(astrPath(i), strAssemblyname) & ".dll"
      If Not IO.File.Exists(path) Then Continue For
      asmName = System.Reflection.AssemblyName.GetAssemblyName(path)
      ' [20.01.10] Bei Name nur, falls im FileLoader keine Builkey-Abgleichung eingebaut wird, verbleiben die Assemblydlls nach Upgrade auch in einem alten Kundenzip-Verzeichnis, 
      ' ergibt die Methode InvokeFunction nach einem Test ein falsches Ergebnis, wenn das Version Label geändert wird
      If StrComp(asmName.FullName, astrAssemblyString) = 0 OrElse StrComp(asmName.Name, astrAssemblyString) = 0 Then Return System.Reflection.Assembly.LoadFrom(path)
    Next
    Return Nothing
  End Function

  Public Shared Function AttachArgs(ByVal aFuncArgs() As IPrivateFunctionArg, ByVal aEnvironment As IAppEnvironment) As IFunctionArgumentEx()
    ' FuncArgument wird nicht mit Attach oder Detach aufgerufen !
    ' Bei Attach kann z.B. bei Namens- oder Strukturänderung eine FuncArgument.Detach und 
    ' eine Rekonstruktion von FuncArgument erfolgen. So wird immer auf das aktuelle FuncArgument zugegriffen      ' [15.06.09]
    Dim FuncArguments() As IFunctionArgumentEx = Nothing

    ' Nothing yields an empty array. If any argument supplies no FuncArgument, the whole result is
    ' Nothing, which Execute turns into Empty and DetachArgs ignores.
    If aFuncArgs Is Nothing Then
      FuncArguments = New IFunctionArgumentEx() {}
    Else
      ReDim FuncArguments(aFuncArgs.Length - 1)
      For i As Integer = 0 To aFuncArgs.Length - 1
        Dim FuncArgument As IFunctionArgumentEx = aFuncArgs(i).FuncArgument
        If FuncArgument Is Nothing Then Return Nothing
        FuncArgument.Attach(aEnvironment.UserLevel)   ' [15.06.09] Bei Fehler keine Verlustwarnung
        FuncArguments(i) = FuncArgument
      Next
    End If
    Return FuncArguments
  End Function

  ''' <summary>
  ''' The flags of all detached arguments are OR-ed together. Nothing (AttachArgs found an
  ''' argument without FuncArgument) detaches nothing.
  ''' </summary>
  Public Shared Function DetachArgs(ByVal astrClient As String, ByVal aFuncArgs() As IFunctionArgumentEx) As IFunctionNotify.ftEvent
    Dim NotifyEvent As IFunctionNotify.ftEvent = IFunctionNotify.ftEvent.ftNothing
    If aFuncArgs Is Nothing Then Return NotifyEvent
    For i As Integer = 0 To aFuncArgs.Length - 1
      ' Each Detach receives the client name. For example, ftNothing from one argument and a flag
      ' from another yields that flag.
      NotifyEvent = NotifyEvent Or aFuncArgs(i).Detach(astrClient)
    Next
    Return NotifyEvent
  End Function

  Public Shared Function Update(ByVal apFunction As PrivFuncDelegate, ByVal aFuncArgs() As IFunctionArgument, ByVal aEnvironment As IAppEnvironment) As Boolean
    ' wird bisher nur bei MDB Funktion benutzt
    Try
      ' Any exception from the delegate is traced and reported as False rather than propagated.
      apFunction.Invoke(aFuncArgs, aEnvironment) ' [14.12.05]
      Return True
    Catch ex As Exception
      CTraceLog.TraceErrorException(ex)
    End Try
    Return False
  End Function

  Public Shared Function Update(ByVal apFunction As PrivFuncDelegate, ByVal astrClient As String, ByVal aFuncArgs() As IPrivateFunctionArg,
    ByVal aEnvironment As IAppEnvironment, ByRef anNotifyEvent As IFunctionNotify.ftEvent) As Boolean
    ' wird von PrivateFunct() benutzt()
    Dim bRet As Boolean

    ' Unlike Execute, which overwrites anNotifyEvent on success, this ORs the detach flags into
    ' the caller's existing value whether or not the update succeeded.
    Dim FuncArguments() As IFunctionArgumentEx = AttachArgs(aFuncArgs, aEnvironment)
    bRet = Update(apFunction, FuncArguments, aEnvironment)
    anNotifyEvent = anNotifyEvent Or DetachArgs(astrClient, FuncArguments)   ' [20.10.08]
    Return bRet
  End Function

  Public ReadOnly Property Name() As String
    Get
      Return mstrName
    End Get
  End Property

  Public Function IsExecutable(ByVal aReturnTypes() As TypeCode) As Boolean
    ' A Nothing list accepts any return type; otherwise the type recorded by Create must appear in
    ' it.
    If Not mExists Then Return False 'Private Function existiert in JCO nicht
    If aReturnTypes Is Nothing Then Return True
    Return Not Array.IndexOf(aReturnTypes, mReturnType) = -1
  End Function

  Public Function IsExecutable(ByVal aReturnType As TypeCode) As Boolean
    Return IsExecutable(New TypeCode() {aReturnType}) ' [18.06.08]
  End Function

  Public Function Create(ByVal astrModulName As String, ByVal astrName As String, ByVal astrAppPath As String, ByVal aReturnType As TypeCode) As Integer
    ' ByVal aMethodBase As MethodBase gibt es bei Kompilation nicht
    mstrModulName = astrModulName
    mstrName = astrName
    ' State is cleared first so any early return leaves the function marked missing.
    mReturnType = TypeCode.Empty
    mExists = False

    Dim strAssemblyString As String = GetAssemblyString(mstrModulName, True)   ' [29.06.09]
    If strAssemblyString = String.Empty Then Return -1

    Dim RemoteLoader As New CRemoteLoader(mEventLog) ' [18.06.08]
    Dim asm As Assembly = RemoteLoader.LoadAssembly(strAssemblyString)   ' [29.06.09]
    If asm Is Nothing Then Return -1

    Dim tc As TypeCode = TypeCode.Empty
    ' MethoAttributs testen
    If Not RemoteLoader.GetMethodeReturnType(asm, mstrName, tc) Then Return -1         ' [01.02.08]

    mExists = tc = aReturnType   ' [18.06.08]
    mReturnType = tc
    If Not mExists Then Return 0     ' [18.06.08], 1.1 Btl-Nr. 1144: Die Funktion gibt es aber mit anderem Ergebnistyp

    aReturnType = tc
    Return 1            ' [18.06.08]
  End Function

  Public Function Parse(ByVal aParser As CZenvitecDependParser, ByVal astrFuncId As String, ByRef astrFuncArgs As String,
    ByVal aReturnType As TypeCode) As Boolean

    ' astrFuncId: ID des Namens aus der ZENVITEC_FUNC (als Referenz auf den Namen)
    Dim rc As Integer
    Dim FuncTable As New CZenvitecFunctionTable
    If Not FuncTable.Open(aParser.Database) Then Return False
    ' The ID is trimmed before lookup, and an unknown ID fails without tracing.
    Dim iRow As Integer = FuncTable.Find("ID", astrFuncId.Trim, 0)   ' [15.10.07]
    If iRow = -1 Then Return False
    Dim strFuncName As String = FuncTable.GetName(iRow)
    Dim strDllName As String = FuncTable.GetFileName(iRow)
    mExists = False     ' [12.11.08]
    ' 9.1  Btl-Nr. 2253: Testumgebung: bei Kundendateiverbund fehlt der privat implementierte Kenner DLL_Private
    If strDllName = "DLL_PRIVATE" Then     ' [09.01]
      Dim MainTable As New CZenvitecMainTable  ' [12.11.08]
      If Not MainTable.Open(aParser.Database) Then Return False    ' [12.11.08]
      strDllName = MainTable.GetDllPrivate    ' [12.11.08]
    End If
    ' An empty argument string is filled from the table's structure entry and handed back through
    ' the ByRef parameter.
    If StrComp(astrFuncArgs, String.Empty) = 0 Then astrFuncArgs = FuncTable.GetStructure(iRow)  ' [30.08]
    ' Adaption der nFileNames in ZENVITEC_FUNC.CSV: JCO existiert in der Datei ENV_FUNC.dll 
    rc = Create(strDllName, strFuncName, aParser.AppPath, aReturnType)   ' [18.06.08]
    If rc < 0 Then Return False ' [16.05.08]

    ' A wrong return type is traced, but only the False result reaches the caller. An rc of -1 has
    ' already returned without a trace here.
    If rc = 0 Then      ' [18.06.08]
      Dim strError As String = String.Format("invalid return type {0} of function {1} must be {2}", mReturnType, astrFuncId, aReturnType)
      aParser.Context.TraceError(strError)
    End If
    Return mExists   ' [16.05.08]
  End Function

  Public Function Execute(ByVal aFuncArgs() As IPrivateFunctionArg, ByVal aEnvironment As IAppEnvironment, ByVal astrClient As String, ByRef anNotifyEvent As IFunctionNotify.ftEvent) As LANTAVIA.Libraries.ProcessModel.CProcessValue
    ' The public overloads accept only the return type recorded by Create.
    Return Execute(aFuncArgs, aEnvironment, New TypeCode() {mReturnType}, astrClient, anNotifyEvent) ' [18.06.08], [12.11.08]
  End Function

  Public Function Execute(ByVal aFuncArguments() As IFunctionArgument, ByVal aEnvironment As IAppEnvironment) As LANTAVIA.Libraries.ProcessModel.CProcessValue
    Return Execute(aFuncArguments, aEnvironment, New TypeCode() {mReturnType})     ' [18.06.08], [12.11.08]
  End Function

  Public Function GetFunctionInfo() As IDictionary
    ' The keys are the MODULENAME and FUNCNAME constants, and the values reflect the last Create
    ' call.
    Dim hash As New Hashtable()
    hash.Add(CPrivateFunction.MODULENAME, mstrModulName)
    hash.Add(CPrivateFunction.FUNCNAME, mstrName)
    Return hash
  End Function
End Class
