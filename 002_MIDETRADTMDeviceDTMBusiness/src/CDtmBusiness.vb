Imports System.Reflection
Imports FDT = MIDETRA.DTM.FDT.Runtime

Imports MIDETRA.DTM.Global.Tracing
Imports System.IO

Imports Jigfdt.Fdt100
Imports System.Security.Permissions

Imports MIDETRA.DTM.DeviceDTM.Business.Remoting

<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class CDtmBusiness
    Inherits CDtmInterface
    Implements FDT.Runtime.IRTPersist

    Private Const FRAME_LANGID_PROPERTY_NAME As String = "DtmBusiness.FrameLanguageId"
    Private Const DTM_LANGID_PROPERTY_NAME As String = "DtmBusiness.DTMLanguageId"

    Private m_TraceService As CTraceService
    Private m_DtmConfig As CDtmConfigFile
    Private m_bCloseTracer As Boolean

    Protected m_GuiObserver As CDtmGUIObserver = Nothing
    Protected m_CurrentFrameLanguageId As Integer
    Protected m_CurrentDTMLanguageId As Integer

    Public Sub New(ByVal aRtContext As FDT.Runtime.CRTContext, ByVal aInstallationPath As String)
        MyBase.New(aRtContext)

        Try
            ' Paths must be set before the config file is read below, because it is opened
            ' from XMLFormPath. A failure is shown and rethrown, so the object is not created.
            InitializePaths(aInstallationPath)
        Catch ex As Exception
            Dim Loc As String = Me.GetType.FullName & "." & MethodBase.GetCurrentMethod.Name
            MsgBox(ex.GetType.Name & " at " & Loc & vbCrLf & ex.Message, MsgBoxStyle.Critical)
            Throw
        End Try

        aRtContext.DtmInterface = Me

        ' These defaults apply while the config file itself is being read, since it receives
        ' this tracer. They are Display, Warning and 256 KB.
        m_TraceService = New CTraceService()
        m_TraceService.SourcePrefix = "DTM (unnamed) "
        'Weil Tracing nach außen sichtbar werden soll, müssen die Aufrufe per Delegate an das zentrale Tracing weitergegeben werden.
        m_TraceService.MessageDelegate = New CTraceService.DMessage(AddressOf TracedMessage)
        Me.RTContext.Tracer.TraceService = m_TraceService
        Me.RTContext.Tracer.LeaveMethodDelegate = New CMethodTracer.DEnterLeaveMethod(AddressOf Me.OnLeaveMethod)
        m_bCloseTracer = False
        ' Init Trace to Display Mode
        m_TraceService.Destination = CTraceService.TraceDestination.Display
        m_TraceService.SeverityFilter = ITracer.RTSeverity.Warning
        m_TraceService.LogName = "MIDETRA_DTM-Master"
        m_TraceService.EnsuredLogSize = 256 * 1024
        Dim DtmBusinessName As String = System.Reflection.Assembly.GetAssembly(Me.GetType).GetName.Name

        ' Einlesen 
        m_DtmConfig = New CDtmConfigFile(Me.Tracer, RTContext.XmlHelpers.XMLFormPath, DtmBusinessName)

        ' Aktivierung der Kommunikationstrace
        m_TraceService.Destination = m_DtmConfig.GetConfigValue("Trace.Destination", CTraceService.TraceDestination.Display)
        m_TraceService.SeverityFilter = m_DtmConfig.GetConfigValue("Trace.Level", ITracer.RTSeverity.Warning)
        ' Der Tracer darf nicht deaktiviert sein.
        If m_TraceService.SeverityFilter > ITracer.RTSeverity.Deactivated Then
            ' Mit 0 wird ab Spalte 0 geandert
            m_TraceService.IndentChar = Convert.ToChar(0)
        Else
            ' Kein Tracing sollten alle Punkte von vorn
            m_TraceService.IndentChar = "."c
        End If
        ' Erst die Einstellung abfragen, da sich der LogName für das Eventlog
        ' und für die Datei unterscheidet
        Dim strLogName As String = m_DtmConfig.GetConfigValue("Trace.LogName", "MIDETRA_DTM-Master")
        strLogName = Environment.ExpandEnvironmentVariables(strLogName)
        ' A bare file name goes into the AppData folder, a missing directory is created, and
        ' ".log" is added when there is no extension. Example: "dtm" becomes
        ' "<AppData>\dtm.log".
        If m_TraceService.Destination = CTraceService.TraceDestination.File Then
            Dim strFilePath As String = Path.GetDirectoryName(strLogName)
            If strFilePath = "" Then
                strLogName = Path.Combine(RTContext.XmlHelpers.AppDataPath, strLogName)
            Else
                ' Existiert der Pfad nicht wird er angelegt, so daß Filestream
                ' keinen Fehler erzeugt.
                If Not Directory.Exists(strFilePath) Then
                    Try
                        ' A failure to create the directory is ignored here.
                        Directory.CreateDirectory(strFilePath)
                    Catch ex As Exception

                    End Try
                End If
            End If
            If Path.GetExtension(strLogName) = "" Then
                strLogName = strLogName & ".log"
            End If
        Else
            ' For any other destination only the name part is kept. Example: "C:\logs\x.log"
            ' becomes "x.log".
            strLogName = Path.GetFileName(strLogName)
        End If

        m_TraceService.LogName = strLogName
        ' Einlesen der Grössenbegrenzung, wird hier nach KB angegeben.
        m_TraceService.EnsuredLogSize = 1024 * m_DtmConfig.GetConfigValue("Trace.EnsuredLogSizeInKB", 256)
        If Me.RTContext.Tracer IsNot Nothing Then
            Me.RTContext.Tracer.MaxArgumentLength = m_DtmConfig.GetConfigValue("Trace.MaxArgumentLength", 750)
        End If

        ' AsyncSaveBehavior wird aus der Default-Config gelesen. Bei nicht vorhandenem Parameter 
        ' oder bei nicht vorhandener Default-Config wird AsyncSaveBehavior auf False gesetzt.
        RTContext.AsyncSaveBehavior = m_DtmConfig.GetConfigValue("FDT.AsyncSaveBehavior", False)
        RTContext.AcceptCommRequestWhileGoingOffline = m_DtmConfig.GetConfigValue("FDT.AcceptCommRequestWhileGoingOffline", True)
        ' Der CommunicationTimeout wird in Sekunden angegeben. Die WatchDogTimeout erwartet
        ' die Einstellung aber in Millisekunden.
        RTContext.Communicator.WatchDogTimeout = m_DtmConfig.GetConfigValue("FDT.CommunicationTimeout", 60) * 1000

        ' Event "TransientAfterDataSetStateChanged" bei Umschaltung auf Onlinedaten
        RTContext.DtmDataState.TransientAfterDataSetStateChanged = m_DtmConfig.GetConfigValue("FDT.TransientAfterDataSetStateChange", True)

        Dim TrApTitle As String = CMethodTracer.GetAssemblyTitle(Me.GetType.Assembly)
        ' Example: with title "T", the start line is a newline followed by "########## T :
        ' Start Trace ##########".
        m_TraceService.StartLine = Environment.NewLine & New String("#"c, 10) & " " & TrApTitle & " : Start Trace " & New String("#"c, 10)
        m_TraceService.EndLine = New String("#"c, 10) & " " & TrApTitle & " : End Trace " & New String("#"c, 10) & Environment.NewLine

        m_GuiObserver = New CDtmGUIObserver
        ' This registers the object under its full type name, so the frame and DTM language
        ' ids are saved with the project.
        RTContext.DtmDataState.RegisterPersistObject(Me, Me.GetType.FullName, Nothing, Nothing)

    End Sub
    Private Function CleanFileName(ByVal aFileName As String, Optional ByVal aSubstituteChar As Char = "_"c) As String
        ' Each path-illegal character in the list is replaced, so "x:y*z" becomes "x_y_z". The
        ' backslash appears twice in the list, which only repeats its check.
        For i As Integer = 0 To "\/:*?\""<>|".Length - 1
            If aFileName.IndexOf("\/:*?\""<>|".Chars(i)) >= 0 Then
                aFileName = aFileName.Replace("\/:*?\""<>|".Chars(i), aSubstituteChar)
            End If
        Next
        Return (aFileName)
    End Function

    Protected Overridable Function InitBusiness() As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Verzögerte Schließung des Traces, um eventuell auch die DTM
    ''' Methodentraces einzubeziehen.
    ''' </summary>
    ''' <param name="aLeftMethod"></param>
    Protected Sub OnLeaveMethod(ByVal aLeftMethod As MethodBase, ByVal aRemainingCallDepth As Integer)
        ' Closing is deferred until DeviceOffline has set the flag and the outermost traced
        ' method has returned. Trace output still arriving after communication ends then lands
        ' in the open trace.
        If m_bCloseTracer AndAlso aRemainingCallDepth = 0 Then
            m_TraceService.Close()
            m_bCloseTracer = False
        End If
    End Sub


    ''' <summary>
    ''' Aufzeichnung von eingegangenen Traceinformationen,
    ''' die in das allgemeine Tracing weitergeleitet werden soll.
    ''' </summary>
    ''' <param name="aMessage"></param>
    ''' <param name="aSeverity"></param>
    ''' <param name="aSource"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub TracedMessage(ByVal aMessage As String, ByVal aSeverity As ITracer.RTSeverity, ByVal aSource As String)
        ' Only Warning and above are forwarded to the frame's error log. Lower severities stay
        ' in this trace.
        If aSeverity >= ITracer.RTSeverity.Warning Then
            RTContext.LogErrorMessage(aSource & ":" & System.Environment.NewLine & aMessage)
        End If
    End Sub
    Protected Overridable Sub InitializePaths(ByVal aInstallationPath As String)
        ' The search starts at the folder of the assembly that declares the immediate base
        ' type of the concrete class. At each level it tries both layouts and then moves up
        ' one level. It stops empty at the root, where GetDirectoryName returns Nothing or the
        ' path no longer shortens.
        Dim CallerCodebase As New Uri(System.Reflection.Assembly.GetAssembly(Me.GetType.BaseType).CodeBase)
        'Look parent of running directory for the base of the XmlTree
        Dim RunningPath As String = System.IO.Path.GetDirectoryName(CallerCodebase.LocalPath)
        Dim XmlPath As String = ""
        Do
            XmlPath = IO.Path.Combine(RunningPath, "XMLData\Runtime")
            If IO.Directory.Exists(XmlPath) Then
                Exit Do
            End If
            XmlPath = IO.Path.Combine(RunningPath, "FDT\Runtime\XMLData")
            If IO.Directory.Exists(XmlPath) Then
                Exit Do
            End If
            Dim LastRunningPath As String = RunningPath
            RunningPath = System.IO.Path.GetDirectoryName(RunningPath)
            If RunningPath Is Nothing OrElse LastRunningPath.Length = RunningPath.Length Then
                XmlPath = ""
                Exit Do
            End If
        Loop

        Dim AppPath As String = aInstallationPath
        RunningPath = AppPath
        ' From the installation path upwards, the first folder holding XMLData becomes
        ' AppPath. If none is found, AppPath stays the installation path. A shared XML folder
        ' missing from the first search is also looked for at each level here.
        Do
            If XmlPath = "" Then
                'Look in AppPath for XMLData
                XmlPath = IO.Path.Combine(RunningPath, "XMLData\Runtime")
                If IO.Directory.Exists(XmlPath) Then
                    RTContext.XmlHelpers.SharedXMLFormPath = XmlPath
                Else
                    XmlPath = ""
                End If
            End If
            If IO.Directory.Exists(IO.Path.Combine(RunningPath, "XMLData")) Then
                AppPath = RunningPath
                Exit Do
            End If
            Dim LastRunningPath As String = RunningPath
            RunningPath = System.IO.Path.GetDirectoryName(RunningPath)
            If RunningPath Is Nothing OrElse LastRunningPath.Length = RunningPath.Length Then
                Exit Do
            End If
        Loop

        'The appdata path is in the application data folder of the current user, below company and title
        Dim DTMAsm As System.Reflection.Assembly = Me.GetType.Assembly
        Dim AppDataPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        ' The DTM assembly must carry AssemblyCompany and AssemblyTitle attributes. Without
        ' them this line throws, and the constructor shows the error and rethrows. Example:
        ' company "A/B" gives the folder "A_B" below ApplicationData.
        AppDataPath = IO.Path.Combine(AppDataPath, CleanFileName(CType(Attribute.GetCustomAttribute(DTMAsm, GetType(AssemblyCompanyAttribute)), AssemblyCompanyAttribute).Company, "_"c))
        AppDataPath = IO.Path.Combine(AppDataPath, CleanFileName(CType(Attribute.GetCustomAttribute(DTMAsm, GetType(AssemblyTitleAttribute)), AssemblyTitleAttribute).Title, "_"c))
        If IO.Directory.Exists(AppDataPath) = False Then
            Try
                IO.Directory.CreateDirectory(AppDataPath)
            Catch ex As Exception
                ' If creation fails, XmlHelpers.AppDataPath keeps whatever value it already
                ' had.
                AppDataPath = Nothing
            End Try
        End If
        With RTContext.XmlHelpers
            .SharedXMLFormPath = XmlPath
            .XMLFormPath = IO.Path.Combine(AppPath, "XMLData")
            .AppPath = AppPath
            'AppDataPath may be nothing
            If Not AppDataPath Is Nothing Then
                .AppDataPath = AppDataPath
            End If
        End With

    End Sub
    Protected Overloads Overrides Function IDtm_Environment(ByVal SystemTag As String, ByVal container As Jigfdt.Fdt100.IFdtContainer) As Boolean
        Tracer.EnterMethod(MethodInfo.GetCurrentMethod, SystemTag, container)
        Dim RetValue As Boolean = False
        Try
            'Set gloabal trace prefix
            m_TraceService.SourcePrefix = "DTM " & SystemTag & " "
            'Call DTM specific
            RetValue = MyBase.IDtm_Environment(SystemTag, container)
        Catch Exc As Exception
            Tracer.ReportException(Exc)
        Finally
            Tracer.LeaveMethod(RetValue)
        End Try
        Return RetValue
    End Function

    Protected Overloads Overrides Function IDtm_SetLanguage(ByVal LanguageId As Integer) As Boolean
        Tracer.EnterMethod(MethodInfo.GetCurrentMethod, LanguageId)
        Dim RetValue As Boolean = False
        Try
            Dim bSetNewLangIDFromCache As Boolean = True
            ' A call whose id equals the stored frame language is treated as a repeat, not as
            ' a frame change. It skips the base call and returns True, so only a different
            ' frame id reaches the DTM-specific code.
            If LanguageId <> m_CurrentFrameLanguageId Then 'called from Framework?
                'call the DTM specific code
                RetValue = MyBase.IDtm_SetLanguage(LanguageId)

                If RetValue Then
                    'save the current and new language id
                    m_CurrentFrameLanguageId = RTContext.CurrentLanguageId
                    m_CurrentDTMLanguageId = RTContext.CurrentLanguageId
                    'don't set the current DTM language to the cached one
                    bSetNewLangIDFromCache = False
                End If
            Else 'called from our own IDtm_InitNew()
                'return success
                RetValue = True
            End If
            'is the current language id in the frame different to the one we have in our GUI observer?
            If bSetNewLangIDFromCache AndAlso RTContext.CurrentLanguageId <> m_CurrentDTMLanguageId Then
                'restore our own language id
                MyBase.IDtm_SetLanguage(m_CurrentDTMLanguageId)
                'save the current language of the frameblock
                m_CurrentDTMLanguageId = RTContext.CurrentLanguageId
            End If
        Catch Exc As Exception
            Tracer.ReportException(Exc)
        Finally
            Tracer.LeaveMethod(RetValue)
        End Try
        Return RetValue
    End Function
    Public Overridable Sub InitNew(ByVal aDtmInit As FDT.Runtime.CRTDtmInit) Implements FDT.Runtime.IRTPersist.InitNew
        ' Resetting the frame id to 0 makes the next frame call with any non-zero id take the
        ' full path through the base implementation. The DTM id starts from the context's
        ' current language.
        m_CurrentFrameLanguageId = 0
        m_CurrentDTMLanguageId = Me.RTContext.CurrentLanguageId
    End Sub

    Public Overridable Sub ReadFromPropBag(ByVal aPropBag As FDT.Runtime.CRTPropertyBag) Implements FDT.Runtime.IRTPersist.ReadFromPropBag
        ' A project saved without these properties reads both ids as 0.
        m_CurrentFrameLanguageId = aPropBag.ReadProperty(FRAME_LANGID_PROPERTY_NAME, 0)
        m_CurrentDTMLanguageId = aPropBag.ReadProperty(DTM_LANGID_PROPERTY_NAME, 0)
    End Sub

    Public Overridable Sub WriteToPropBag(ByVal aPropBag As FDT.Runtime.CRTPropertyBag) Implements FDT.Runtime.IRTPersist.WriteToPropBag
        ' Both ids are written with default 0, matching the read defaults.
        aPropBag.WriteProperty(FRAME_LANGID_PROPERTY_NAME, m_CurrentFrameLanguageId, 0)
        aPropBag.WriteProperty(DTM_LANGID_PROPERTY_NAME, m_CurrentDTMLanguageId, 0)
    End Sub
    Protected Overrides Function IDtm_PrepareToDelete() As Boolean
        Tracer.EnterMethod(MethodInfo.GetCurrentMethod)
        Dim RetValue As Boolean = False
        Try
            ' While any view is registered, deletion is refused. The method returns False
            ' without calling the base.
            If m_GuiObserver.RegisteredGuiCount > 0 Then
                Exit Try
            End If
            ' Schließen der Datenbank oder Dateiinformationen.
            RetValue = MyBase.IDtm_PrepareToDelete()
        Catch Exc As Exception
            Tracer.ReportException(Exc)
        Finally
            Tracer.LeaveMethod(RetValue)
        End Try
        Return RetValue
    End Function

    Public ReadOnly Property DTMConfigFile() As CDtmConfigFile
        Get
            Return m_DtmConfig
        End Get
    End Property
    ''' <summary>
    ''' Only the DTM language follows a LanguageChanged event. The frame id is left as it was,
    ''' and the base handler always runs last.
    ''' </summary>
    Public Overrides Sub DtmEvent(ByVal aEvent As FDT.Runtime.CRTDtmInterface.RTDtmEventType, Optional ByVal aEventParameter As Object = Nothing)
        If aEvent = FDT.Runtime.CRTDtmInterface.RTDtmEventType.CommunicationStateChanged Then
            ' Wird benötigt, weil der Tracer auch Daten nach der eigentlichen Kommunikation bekommen kann
            Select Case Me.FdtState
                Case FDT.Runtime.CRTDtmInterface.RTDtmFdtState.DeviceOnline
                    ' This runs on every switch to DeviceOnline, and its return value is
                    ' ignored.
                    InitBusiness()
                Case FDT.Runtime.CRTDtmInterface.RTDtmFdtState.DeviceOffline
                    'Der Tracer muss erst über alle Traceanforderungen aktiv sein.
                    m_bCloseTracer = True
                Case FDT.Runtime.CRTDtmInterface.RTDtmFdtState.DeviceOnlineToOffline, FDT.Runtime.CRTDtmInterface.RTDtmFdtState.DeviceOfflineToOnline
            End Select
        ElseIf aEvent = FDT.Runtime.CRTDtmInterface.RTDtmEventType.LanguageChanged Then
            'language id changed
            m_CurrentDTMLanguageId = Me.RTContext.CurrentLanguageId
        End If
        MyBase.DtmEvent(aEvent, aEventParameter)
    End Sub
End Class
