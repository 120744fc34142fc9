' Writes trace messages to one chosen destination: the system Trace listeners, a size-limited text
' file, the Windows event log or a message box. TraceMessage is the entry point: it writes the
' optional StartLine before the first message of a session, drops messages below SeverityFilter
' and hands the rest to WriteMessage, which adds indent, prefix and timestamp in the destination's
' format. The file and the event log are opened on first write and released by Close, which also
' writes EndLine. Changing Destination or LogName closes first, so the next message starts a new
' session. One lock object guards the writing state, and after Dispose, TraceMessage and Close
' throw ObjectDisposedException.
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Windows.Forms

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CTraceService
    Inherits MarshalByRefObject       ' To enable .Net Remoting
    Implements IDisposable, ITracer

#Region "Members"

    Public Delegate Sub DMessage(ByVal aMessage As String, ByVal aSeverity As ITracer.RTSeverity, ByVal aSource As String)

    ''' <summary>
    ''' The same thread may take this lock again inside it, as when TraceMessage calls WriteMessage
    ''' or a setter calls Close, which Monitor allows.
    ''' </summary>
    Private m_SyncObj As New Object

    Private m_bDisposed As Boolean = False

    Private m_eDestination As TraceDestination = TraceDestination.None
    ''' <summary>
    ''' With the default Warning, Debug and Information messages are dropped until the filter is
    ''' lowered.
    ''' </summary>
    Private m_eSeverityFilter As ITracer.RTSeverity = ITracer.RTSeverity.Warning
    Private m_nIndentLevel As Integer = 0

    Private m_LogName As String = "DTM.log"
    ''' <summary>
    ''' In bytes: the text log is cut back to about this size once it grows past twice it.
    ''' </summary>
    Private m_EnsuredLogSize As Integer = 1048576
    ''' <summary>
    ''' Setting this to Nothing, character 0, turns indentation off in WriteMessage.
    ''' </summary>
    Private m_cIndentChar As Char = "."c
    Private m_StartLine As String = String.Empty
    Private m_EndLine As String = String.Empty

    ''' <summary>
    ''' True from the first message of a session until Close, so StartLine is written once per
    ''' session.
    ''' </summary>
    Private m_bOpened As Boolean = False


    Private m_EventLog As EventLog

    Private m_LogFileName As String
    Private m_LogStreamWriter As StreamWriter
    Private m_LogTextWriter As TextWriter

    Private m_SourcePrefix As String = String.Empty

    Private m_MessageDelegate As DMessage

#End Region

#Region "Methods"

    ''' <summary>
    ''' Release all resources
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me) ' To avoid multiple calls to finalization, when dispose is called.
    End Sub

    ''' <summary>
    ''' With None, WriteMessage writes nothing and CMethodTracer builds no lines, but TraceMessage
    ''' still passes messages to MessageDelegate.
    ''' </summary>
    Public ReadOnly Property Enabled() As Boolean Implements ITracer.Enabled
        Get
            Return (m_eDestination <> TraceDestination.None)
        End Get
    End Property

    Public Property IndentLevel() As Integer Implements ITracer.IndentLevel
        Get
            Return m_nIndentLevel
        End Get
        Set(ByVal Value As Integer)

            ' Negative values are ignored, so from level 0 an attempt to set -1 leaves 0.
            If Value >= 0 Then m_nIndentLevel = Value

        End Set
    End Property

    Public Sub TraceMessage(ByVal aMessage As String, ByVal aSeverity As ITracer.RTSeverity, ByVal aSource As String) Implements ITracer.TraceMessage
        If m_bDisposed Then
            Throw New ObjectDisposedException("TraceService")
        End If

        SyncLock m_SyncObj
            If Not m_bOpened Then
                m_bOpened = True

                If m_StartLine.Length > 0 Then
                    ' The start line's source is this method's own name,
                    ' CTraceService.TraceMessage.
                    WriteMessage(m_StartLine, ITracer.RTSeverity.Information, CMethodTracer.BuildMethodName(Reflection.MethodBase.GetCurrentMethod))
                End If
            End If

            ' Enum order runs from Debug 0 to Critical 4, so under the Warning filter only
            ' Warning, Error and Critical are written.
            If aSeverity >= m_eSeverityFilter Then
                WriteMessage(aMessage, aSeverity, aSource)
            End If
        End SyncLock

        ' The delegate receives every message, including those below the filter or sent while
        ' Destination is None, and runs outside the lock.
        If Not (m_MessageDelegate Is Nothing) Then
            m_MessageDelegate(aMessage, aSeverity, aSource)
        End If
    End Sub

    Public Sub Close()
        If m_bDisposed Then
            Throw New ObjectDisposedException("TraceService")
        End If

        SyncLock m_SyncObj
            ' EndLine is written only if the session was opened, and before the handles below are
            ' released so it can still reach the file.
            If m_bOpened Then
                m_bOpened = False

                If m_EndLine.Length > 0 Then
                    WriteMessage(m_EndLine, ITracer.RTSeverity.Information, CMethodTracer.BuildMethodName(Reflection.MethodBase.GetCurrentMethod))
                End If
            End If

            If Not (m_EventLog Is Nothing) Then
                m_EventLog.Close()
                m_EventLog.Dispose()
                m_EventLog = Nothing
            End If

            If Not (m_LogTextWriter Is Nothing) Then
                m_LogTextWriter.Close()
                m_LogTextWriter = Nothing
            End If

            If Not (m_LogStreamWriter Is Nothing) Then
                m_LogStreamWriter.Close()
                m_LogStreamWriter = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The upper-case name of the level. Several RTSeverity names share each value, so
    ''' ToString could give any of them; the line always shows the level itself.
    ''' </summary>
    Private Shared Function SeverityName(ByVal aSeverity As ITracer.RTSeverity) As String
        Select Case aSeverity
            Case ITracer.RTSeverity.Debug : Return "DEBUG"
            Case ITracer.RTSeverity.Information : Return "INFORMATION"
            Case ITracer.RTSeverity.Warning : Return "WARNING"
            Case ITracer.RTSeverity.Error : Return "ERROR"
            Case ITracer.RTSeverity.Critical : Return "CRITICAL"
            Case ITracer.RTSeverity.Deactivated : Return "DEACTIVATED"
            ' A value outside the named levels prints as its number, so 7 gives "7".
            Case Else : Return CInt(aSeverity).ToString
        End Select
    End Function

    Protected Overridable Sub WriteMessage(ByVal aMessage As String, ByVal aSeverity As ITracer.RTSeverity, ByVal aSource As String)
        If m_bDisposed Then
            Throw New ObjectDisposedException("TraceService")
        End If

        If m_eDestination = TraceDestination.None Then
            Exit Sub
        End If

        ' The backslashes make the separators literal, so the stamp keeps dashes, colons and a dot
        ' in every culture.
        Dim sTimeString As String = Date.Now.ToString("yyyy\-MM\-dd HH\:mm\:ss\.fff")
        Dim sSeverity As String = SeverityName(aSeverity)

        SyncLock m_SyncObj
            Try
                'handle indentions
                If (m_nIndentLevel > 0) AndAlso (m_cIndentChar <> Nothing) Then
                    aMessage = aMessage.PadLeft(aMessage.Length + 4 * m_nIndentLevel, m_cIndentChar)
                End If

                If m_SourcePrefix.Length > 0 Then
                    aSource = m_SourcePrefix & aSource
                End If

                Select Case m_eDestination
                    Case TraceDestination.SystemTrace
                        aMessage = aMessage.Replace(Chr(13), " "c)
                        aMessage = aMessage.Replace(Chr(10), " "c)
                        Dim asTraceLine As String() = New String() {sTimeString, sSeverity, aMessage}
                        ' The source becomes the trace category, and the line holds time, severity
                        ' and message separated by tabs.
                        Trace.WriteLine(String.Join(ControlChars.Tab, asTraceLine), aSource)

                    Case TraceDestination.TextFile
                        If m_LogTextWriter Is Nothing Then
                            Dim i As Integer = 1
                            Do While True
                                Try
                                    ' The file name is numbered: LogName DTM.log gives DTM(1).log
                                    ' first, then DTM(2).log if that file cannot be opened.
                                    m_LogFileName = Path.Combine(Path.GetDirectoryName(m_LogName), Path.GetFileNameWithoutExtension(m_LogName) & "(" & i & ")" & Path.GetExtension(m_LogName))
                                    ' Trims a file left oversized by earlier sessions before
                                    ' appending to it.
                                    LimitTextFileLength(m_LogFileName, 2 * m_EnsuredLogSize, m_EnsuredLogSize)

                                    m_LogStreamWriter = File.AppendText(m_LogFileName)
                                    m_LogTextWriter = TextWriter.Synchronized(m_LogStreamWriter)

                                    ' An empty line marks where this session starts in a file that
                                    ' already has content.
                                    m_LogTextWriter.WriteLine()

                                    Exit Do
                                Catch ex As IOException
                                    ' An IOException on an existing file, as when another process
                                    ' holds it open, moves to the next number up to 100; any other
                                    ' case is rethrown to the catch below, which leaves the writer
                                    ' unset, so the next message tries again.
                                    If i < 100 AndAlso File.Exists(m_LogFileName) Then
                                        i += 1
                                    Else
                                        Throw
                                    End If
                                End Try
                            Loop
                        ElseIf m_LogStreamWriter.BaseStream.Length > 2 * m_EnsuredLogSize Then
                            ' Once the open file passes twice EnsuredLogSize it is closed, trimmed
                            ' and reopened under the same name; with the default the limit is
                            ' 2097152 bytes.
                            m_LogTextWriter.Close()
                            m_LogTextWriter = Nothing
                            m_LogStreamWriter.Close()
                            m_LogStreamWriter = Nothing

                            LimitTextFileLength(m_LogFileName, 2 * m_EnsuredLogSize, m_EnsuredLogSize)

                            m_LogStreamWriter = File.AppendText(m_LogFileName)
                            m_LogTextWriter = TextWriter.Synchronized(m_LogStreamWriter)
                        End If

                        aMessage = aMessage.Replace(Chr(13), " "c)
                        aMessage = aMessage.Replace(Chr(10), " "c)
                        ' Each file line holds time, source, severity and message, separated by
                        ' tabs.
                        Dim asWriteLine As String() = New String() {sTimeString, aSource, sSeverity, aMessage}
                        m_LogTextWriter.WriteLine(String.Join(ControlChars.Tab, asWriteLine))
                        m_LogTextWriter.Flush()

                    Case TraceDestination.EventLog
                        If m_EventLog Is Nothing Then
                            m_EventLog = New EventLog
                        End If

                        ' Error stays as the entry type for any level not listed below, such as
                        ' Deactivated.
                        Dim elvl As System.Diagnostics.EventLogEntryType = System.Diagnostics.EventLogEntryType.Error
                        ' Event IDs step by level: Debug 1000, Information 2000, Warning 3000,
                        ' Error 4000, Critical 5000, Deactivated 0.
                        Dim id As Integer = 1000 * (CInt(aSeverity) + 1)
                        Select Case aSeverity
                            Case ITracer.RTSeverity.Debug, ITracer.RTSeverity.Information
                                elvl = EventLogEntryType.Information

                            Case ITracer.RTSeverity.Warning
                                elvl = EventLogEntryType.Warning

                            Case ITracer.RTSeverity.Error, ITracer.RTSeverity.Critical
                                elvl = EventLogEntryType.Error
                        End Select

                        ' LogName serves as the event source, and with no log name given the
                        ' source is registered under the Application log.
                        If Not EventLog.SourceExists(m_LogName) Then
                            EventLog.CreateEventSource(m_LogName, Nothing)
                        End If
                        EventLog.WriteEntry(m_LogName, String.Format("{0}: {1}", aSource, aMessage), elvl, id)

                    Case TraceDestination.MessageBox
                        Dim asMessageBox As String() = New String() {sTimeString, sSeverity, aMessage}
                        ' The dialog is modal and the lock stays held until it is closed, so
                        ' messages from other threads wait.
                        MessageBox.Show(String.Join(ControlChars.Tab, asMessageBox), aSource, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                End Select
            Catch ex As Exception
                ' Write failures are shown instead of thrown, so logging never raises into the
                ' caller; the dialog also shows the line that failed.
                Dim asMessageBox As String() = New String() {sTimeString, sSeverity, aMessage}
                MessageBox.Show( _
                    "Failed to write to log. " & _
                    ex.Message & ControlChars.NewLine & _
                    ControlChars.NewLine & _
                    "Message:" & ControlChars.NewLine & _
                    String.Join(ControlChars.Tab, asMessageBox), _
                    aSource, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Keeps only the tail of a file once it is longer than aMaxLength and leaves a missing file
    ''' alone.
    ''' </summary>
    Private Function LimitTextFileLength(ByVal aFileName As String, ByVal aMaxLength As Long, ByVal aTruncateLength As Long) As Boolean
        Dim FInfo As New FileInfo(aFileName)
        If Not FInfo.Exists Then
            Return False
        End If

        ' With the defaults, a 2500000-byte file is over 2097152, so 1451424 characters are
        ' skipped to keep about the last 1048576.
        If FInfo.Length > aMaxLength Then
            ' File is too big -> truncate it
            Dim CurrentRead As Long = FInfo.Length - aTruncateLength

            Dim SReader As StreamReader = FInfo.OpenText
            ' Skipping reads in blocks of up to 65536 characters, the buffer's size.
            Dim buf(65535) As Char

            Do While CurrentRead > 0
                Dim CRead As Integer = 0
                If CurrentRead < buf.Length Then
                    CRead = SReader.Read(buf, 0, CInt(CurrentRead))
                Else
                    CRead = SReader.Read(buf, 0, buf.Length)
                End If
                ' A read that returns 0 means end of file and ends the skip early.
                If CRead <= 0 Then Exit Do
                CurrentRead -= CRead
            Loop

            ' The rest of the line the cut falls in is dropped, so the kept text begins with a
            ' whole line.
            Dim sPartLine As String = SReader.ReadLine
            Dim sNewContents As String = SReader.ReadToEnd
            SReader.Close()

            ' CreateText replaces the old contents with the kept tail.
            Dim SWriter As StreamWriter = FInfo.CreateText
            SWriter.Write(sNewContents)
            SWriter.Close()
        End If
    End Function

    ''' <summary>
    ''' Release all resources
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not m_bDisposed Then
            If disposing Then
                ' Close runs while m_bDisposed is still False, because Close throws once the flag
                ' is set.
                Close()
            End If
        End If
        m_bDisposed = True
    End Sub

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

#End Region

#Region "Properties"

    Public Property Destination() As TraceDestination
        Get
            Return m_eDestination
        End Get
        Set(ByVal Value As TraceDestination)
            SyncLock m_SyncObj
                If Value <> m_eDestination Then
                    ' Closing first writes EndLine to the old destination and frees its handles;
                    ' the next message opens the new destination with StartLine.
                    Close()
                    m_eDestination = Value
                End If
            End SyncLock
        End Set
    End Property

    Public Property SeverityFilter() As ITracer.RTSeverity
        Get
            Return m_eSeverityFilter
        End Get
        Set(ByVal Value As ITracer.RTSeverity)
            m_eSeverityFilter = Value
        End Set
    End Property

    Public Property IndentChar() As Char
        Get
            Return m_cIndentChar
        End Get
        Set(ByVal Value As Char)
            m_cIndentChar = Value
        End Set
    End Property

    ''' <summary>
    ''' Name of log-file or event-log.
    ''' </summary>
    Public Property LogName() As String
        Get
            Return m_LogName
        End Get
        Set(ByVal Value As String)
            SyncLock m_SyncObj
                If Value <> m_LogName Then
                    ' Closing first ends the session on the old name, so the next write opens a
                    ' file or event source under the new name.
                    Close()
                    m_LogName = Value
                End If
            End SyncLock
        End Set
    End Property

    Public Property EnsuredLogSize() As Integer
        Get
            Return m_EnsuredLogSize
        End Get
        Set(ByVal Value As Integer)
            m_EnsuredLogSize = Value
        End Set
    End Property

    ''' <summary>
    ''' Prefix that is set in front of the Source parameter
    ''' when using TraceMessage-method.
    ''' </summary>
    Public Property SourcePrefix() As String
        Get
            Return m_SourcePrefix
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                m_SourcePrefix = String.Empty
            Else
                m_SourcePrefix = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Delegate to receive trace messages for custom proceeding.
    ''' </summary>
    Public Property MessageDelegate() As DMessage
        Get
            Return m_MessageDelegate
        End Get
        Set(ByVal Value As DMessage)
            m_MessageDelegate = Value
        End Set
    End Property

    ''' <summary>
    ''' Message-frame printed when service is enabled.
    ''' </summary>
    Public Property StartLine() As String
        Get
            Return m_StartLine
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                m_StartLine = String.Empty
            Else
                m_StartLine = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Message-frame printed when service is disabled.
    ''' </summary>
    Public Property EndLine() As String
        Get
            Return m_EndLine
        End Get
        Set(ByVal Value As String)
            If Value Is Nothing Then
                m_EndLine = String.Empty
            Else
                m_EndLine = Value
            End If
        End Set
    End Property

#End Region


#Region "Sub-Types"

    Public Enum TraceDestination
        ''' <summary>
        ''' The default, under which Enabled is False.
        ''' </summary>
        None
        SystemTrace
        TextFile
        EventLog
        MessageBox

        ' Further names that callers write, each with the value of its meaning.
        Display = SystemTrace
        File = TextFile
        Windows = EventLog
    End Enum

#End Region

End Class
