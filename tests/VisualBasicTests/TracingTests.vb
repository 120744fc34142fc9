Imports System.IO
Imports System.Reflection
Imports MIDETRA.DTM.Global.Tracing
Imports Xunit

Public Class TracingTests

    ''' <summary>
    ''' Runs aWrite against a service that traces into a fresh directory, then returns the lines
    ''' written there. The service is disposed before the file is read.
    ''' </summary>
    Private Function TraceFile(ByVal aSeverityFilter As ITracer.RTSeverity, ByVal aWrite As Action(Of CTraceService)) As String()
        ' The GUID's "N" format is 32 hex digits with no separators, so each call gets its own
        ' directory and an empty log.
        Dim sDir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Dim oService As New CTraceService
        oService.LogName = Path.Combine(sDir, "DTM.log")
        oService.Destination = CTraceService.TraceDestination.TextFile
        oService.SeverityFilter = aSeverityFilter
        aWrite(oService)
        ' Dispose comes first so the lines are written out and the file is closed before it is
        ' read.
        oService.Dispose()
        ' The service writes to DTM(1).log, not to the DTM.log given in LogName.
        Return File.ReadAllLines(Path.Combine(sDir, "DTM(1).log"))
    End Function

    ''' <summary>
    ''' This is assigned inside the write callback, so Traced may only run after that assignment.
    ''' </summary>
    Private m_Tracer As CMethodTracer

    Private Function Traced(ByVal aValue As Integer) As Integer
        ' The entry line names the declaring type and method together with the argument, giving
        ' "TracingTests.Traced(aValue=21)".
        m_Tracer.EnterMethod(MethodBase.GetCurrentMethod(), aValue)
        ' For 21 the return value is 42, and it appears in the leave line.
        m_Tracer.LeaveMethod(aValue * 2)
        Return aValue * 2
    End Function

    <Fact>
    Public Sub MethodTracerWritesEnterAndLeaveLinesToTheFile()
        Dim asLines As String() = TraceFile(ITracer.RTSeverity.Debug, Sub(s)
                                                                           s.TraceMessage("hello", ITracer.RTSeverity.Information, "test")
                                                                           m_Tracer = New CMethodTracer(s)
                                                                           Traced(21)
                                                                           m_Tracer.ReportException(New InvalidOperationException("boom"), Nothing)
                                                                       End Sub)
        ' The file starts with an empty line. Message lines follow from the second line on.
        Assert.Equal("", asLines(0))
        ' After the first tab-separated field come the category, the severity in capitals and the
        ' message.
        Assert.Equal(New String() {"test", "INFORMATION", "hello"}, asLines(1).Split(ControlChars.Tab).Skip(1).ToArray())
        Assert.EndsWith(vbTab & "DEBUG" & vbTab & "entering method TracingTests.Traced(aValue=21)", asLines(2))
        ' the leave line shares the enter line's indent
        Assert.EndsWith(vbTab & "DEBUG" & vbTab & "<<< leaving method TracingTests.Traced, return-value=42", asLines(3))
        ' an exception without a method names the calling assembly as its source
        Assert.StartsWith("VisualBasicTests (Thread ", asLines(4).Split(ControlChars.Tab)(1))
        ' The five lines are the blank line, the message, the entry, the leave and the exception.
        Assert.Equal(5, asLines.Length)
    End Sub

    <Fact>
    Public Sub SeverityFilterDropsLinesBelowItAndIndentsNested()
        Dim asLines As String() = TraceFile(ITracer.RTSeverity.Warning, Sub(s)
                                                                             s.TraceMessage("dropped", ITracer.RTSeverity.Information, "a")
                                                                             ' Level 2 prefixes the message with eight dots, four
                                                                             ' per level.
                                                                             s.IndentLevel = 2
                                                                             s.TraceMessage("kept", ITracer.RTSeverity.Error, "a")
                                                                         End Sub)
        ' The Information line falls below the Warning filter, so only the blank line and the
        ' error line remain.
        Assert.Equal(2, asLines.Length)
        Assert.EndsWith(vbTab & "ERROR" & vbTab & "........kept", asLines(1))
    End Sub

    <Fact>
    Public Sub ConfigFileReadsSectionsAndFallsBackToDefaults()
        Dim sFile As String = Path.GetTempFileName()
        File.WriteAllText(sFile, "<config><section name=""Trace""><entry name=""Level"" value=""Debug""/><section name=""Inner""><entry name=""X"" value=""1""/></section></section></config>")
        Dim oConfig As New CConfigFile(sFile)
        Assert.Equal("Debug", oConfig.GetValue("Trace", "Level"))
        Assert.Equal("none", oConfig.GetValue("Trace", "Missing", "none"))
        Assert.Equal("none", oConfig.GetValue("NoSection", "Level", "none"))
        ' Given the Trace section as parent, GetValue finds the nested Inner section and its
        ' entry.
        Assert.Equal("1", oConfig.GetValue("Inner", "X", Nothing, oConfig.GetSection("Trace")))
        ' Passing True counts nested sections as well, so Trace and Inner give 2.
        Assert.Equal(2, CConfigFile.GetSections(oConfig.Settings, True).Count)
        ' A CConfigFile with no file answers the default for any lookup.
        Assert.Equal("dflt", New CConfigFile().GetValue("Trace", "Level", "dflt"))
    End Sub

End Class
