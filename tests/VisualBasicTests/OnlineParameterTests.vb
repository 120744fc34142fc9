Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Xml
Imports Jigfdt.Fdt100
Imports HartChannel
Imports Xunit

''' <summary>
''' Upload, download and online compare of the device DTM as a frame runs them, through
''' IDtmOnlineParameter and IDtmOnlineDiagnosis, on the shipped XMLData and the frame's HART
''' channel stand-in.
''' </summary>
Public Class OnlineParameterTests

    ''' <summary>The frame's container, keeping the progress, audit trail, errors and ends it is told of.</summary>
    Private Class COnlineContainer
        Inherits CTestContainer
        Implements IFdtContainer
        Public ReadOnly Events As New System.Collections.Concurrent.ConcurrentQueue(Of String)
        Private Sub KeepProgress(systemTag As String, title As String, percent As Short, show As Boolean) Implements IFdtContainer.OnProgress
            Events.Enqueue("progress " & percent)
        End Sub
        Private Sub KeepAuditTrailEvent(systemTag As String, auditTrailEvent As String) Implements IFdtContainer.OnAuditTrailEvent
            Events.Enqueue("audit " & auditTrailEvent)
        End Sub
        Private Sub KeepUploadEnd(invokeId As String, success As Boolean) Implements IFdtContainer.OnUploadFinished
            Events.Enqueue("upload " & invokeId & "=" & success.ToString())
        End Sub
        Private Sub KeepDownloadEnd(invokeId As String, success As Boolean) Implements IFdtContainer.OnDownloadFinished
            Events.Enqueue("download " & invokeId & "=" & success.ToString())
        End Sub
        Private Sub KeepError(systemTag As String, errorMessage As String) Implements IFdtContainer.OnErrorMessage
            Events.Enqueue("error " & errorMessage)
        End Sub
        ''' <summary>The end of the up- or download under the invoke id, waited for.</summary>
        Public Function Finished(astrInvokeId As String) As String
            Dim Until As Date = Date.Now.AddSeconds(20)
            While Date.Now < Until
                For Each strEvent As String In Events
                    If strEvent.EndsWith(" " & astrInvokeId & "=True") OrElse strEvent.EndsWith(" " & astrInvokeId & "=False") Then Return strEvent
                Next
                Thread.Sleep(10)
            End While
            Return String.Empty
        End Function
    End Class

    ''' <summary>The device of the frame's HART channel with its tag and the values of its primary variable.</summary>
    Private Shared Function NewDevice() As CHartDevice
        Dim Device As New CHartDevice(Path.Combine(InstallationPath(), "XMLData", "DTMCommands.xml"))
        Device.SetValue("TAG", "LT-552")
        Device.SetValue("PV", 3.875)
        Device.SetValue("PV_UNIT", 45)
        Device.SetValue("PV_URV", 7.5)
        Device.SetValue("DAMPING", 1.5)
        Return Device
    End Function

    Private Shared Function OnlineDtm(aDevice As CHartDevice, aContainer As COnlineContainer) As CShippedDeviceDtm
        Dim Dtm As New CShippedDeviceDtm
        aContainer.Dtms("DTM_1") = Dtm
        ConfigureAsFrame(Dtm, aContainer)
        Assert.True(CType(Dtm, IDtm).SetCommunication(New CHartChannel(aDevice)))
        Return Dtm
    End Function

    <Fact>
    Public Sub UploadReadsTheDeviceOrOneGroupIntoTheInstance()
        Dim Device As CHartDevice = NewDevice()
        Dim Container As New COnlineContainer
        Dim Dtm As CShippedDeviceDtm = OnlineDtm(Device, Container)
        Dim Online As IDtmOnlineParameter = Dtm
        Assert.True(Online.Upload("{UP-1}", ""))
        Assert.Equal("upload {UP-1}=True", Container.Finished("{UP-1}"))
        Assert.Equal("LT-552", CStr(Dtm.GetInstanceParameter("TAG").Value).Trim())
        Assert.Equal(3.875, CDbl(Dtm.GetInstanceParameter("PV").Value))
        Assert.Equal(7.5, CDbl(Dtm.GetInstanceParameter("PV_URV").Value))
        Assert.Equal(1.5, CDbl(Dtm.GetInstanceParameter("DAMPING").Value))
        Assert.Contains("progress 100", Container.Events)
        ' The audit trail records the start and the end of the upload.
        Assert.Equal(2, Container.Events.Where(Function(e) e.StartsWith("audit ") AndAlso e.Contains("eventDescriptor=""Upload""")).Count())

        ' One group ($DIR_PROCESS): its parameters only.
        Device.SetValue("PV", 4.25)
        Device.SetValue("TAG", "LT-553")
        Assert.True(Online.Upload("{UP-2}", "/3"))
        Assert.Equal("upload {UP-2}=True", Container.Finished("{UP-2}"))
        Assert.Equal(4.25, CDbl(Dtm.GetInstanceParameter("PV").Value))
        Assert.Equal("LT-552", CStr(Dtm.GetInstanceParameter("TAG").Value).Trim())
    End Sub

    <Fact>
    Public Sub DownloadWritesTheInstanceOrOneGroupIntoTheDeviceUnlessItIsWriteProtected()
        Dim Device As CHartDevice = NewDevice()
        Dim Container As New COnlineContainer
        Dim Dtm As CShippedDeviceDtm = OnlineDtm(Device, Container)
        Dim Online As IDtmOnlineParameter = Dtm
        ' A new instance, its date not set.
        Dtm.GetInstanceParameter("TAG").ValueFromString("FT-7")
        Dtm.GetInstanceParameter("DAMPING").ValueFromString("2.5")
        Assert.True(Online.Download("{DOWN-1}", ""))
        Assert.Equal("download {DOWN-1}=True", Container.Finished("{DOWN-1}"))
        Assert.Equal("FT-7", CStr(Device.GetValue("TAG")))
        Assert.Equal(2.5F, CSng(Device.GetValue("DAMPING")))
        Assert.Equal(2, Container.Events.Where(Function(e) e.StartsWith("audit ") AndAlso e.Contains("eventDescriptor=""Download""")).Count())

        ' One group ($DIR_RANGE): its parameters only.
        Dtm.GetInstanceParameter("TAG").ValueFromString("FT-8")
        Dtm.GetInstanceParameter("DAMPING").ValueFromString("3")
        Assert.True(Online.Download("{DOWN-2}", "/4"))
        Assert.Equal("download {DOWN-2}=True", Container.Finished("{DOWN-2}"))
        Assert.Equal(3.0F, CSng(Device.GetValue("DAMPING")))
        Assert.Equal("FT-7", CStr(Device.GetValue("TAG")))

        ' A write-protected device refuses the write: the download fails and the frame is told
        ' why. (Errors go to the frame only, not into a message box.)
        Dtm.RTContext.FDTContainer.LogErrorsMode = MIDETRA.DTM.FDT.Runtime.CRTFdtContainerInterface.RTLogErrorsMode.lemLogAll
        Device.SetValue("WRITE_PROTECT", 1)
        Dtm.GetInstanceParameter("DAMPING").ValueFromString("4")
        Assert.True(Online.Download("{DOWN-3}", "/4"))
        Assert.Equal("download {DOWN-3}=False", Container.Finished("{DOWN-3}"))
        Assert.Contains("error In write protect mode", Container.Events)
        Assert.Equal(3.0F, CSng(Device.GetValue("DAMPING")))
    End Sub

    <Fact>
    Public Sub OnlineCompareOfADeviceThatDoesNotAnswerEndsWithACommunicationError()
        Dim Device As CHartDevice = NewDevice()
        Device.PollingAddress = 5
        Dim Dtm As CShippedDeviceDtm = OnlineDtm(Device, New COnlineContainer)
        ' The compare returns with its answer, not only when a wait runs out.
        Dim Compare As Task(Of String) = Task.Run(Function() CType(Dtm, IDtmOnlineDiagnosis).OnlineCompare())
        Assert.True(Compare.Wait(20000))
        Dim Result As New XmlDocument
        Result.LoadXml(Compare.Result)
        Assert.NotNull(Result.SelectSingleNode("/FDT/*[local-name()='CommunicationError']"))
        Assert.Null(Result.SelectSingleNode("//CompareResult"))
    End Sub

End Class
