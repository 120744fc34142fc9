Imports System.IO
Imports MIDETRA.DTM.DeviceDTM.Business
Imports Xunit

' Windows Forms under Mono keeps one message queue per thread: every test runs on one thread.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The shipped generic HART DTM as the tests meet it: its folder and the device type it publishes.</summary>
Friend Module CShippedDtm

    Public Const HART As String = "036D1498-387B-11D4-86E1-00E0987270B9"

    ''' <summary>The generic HART device type the DTM publishes (DTMInformation).</summary>
    Public Const DEVICE_TYPE As String = "<FDT xmlns:fdt=""x-schema:FDTDataTypesSchema.xml"">" &
        "<fdt:DtmDeviceType subDeviceType="""" classificationId=""generic"">" &
        "<fdt:VersionInformation name=""Generic HART Device"" vendor=""RENLENIX"" version=""1.0""/>" &
        "<fdt:BusCategories><fdt:BusCategory busCategory=""" & HART & """ busCategoryName=""HART"">" &
        "<fdt:CommunicationTypeEntry communicationType=""required""/></fdt:BusCategory></fdt:BusCategories>" &
        "</fdt:DtmDeviceType></FDT>"

    ''' <summary>The folder of the DTM (016) that holds the shipped XMLData.</summary>
    Public Function InstallationPath() As String
        Dim Dir As DirectoryInfo = New FileInfo(GetType(CShippedDtm).Assembly.Location).Directory
        While Dir IsNot Nothing
            Dim Candidate As String = Path.Combine(Dir.FullName, "016_PrinovelGenericHART")
            If Directory.Exists(Path.Combine(Candidate, "XMLData")) Then Return Candidate
            Dir = Dir.Parent
        End While
        Throw New DirectoryNotFoundException("016_PrinovelGenericHART/XMLData")
    End Function

    ''' <summary>Configures the DTM as the frame does: environment (as DTM_1 of aContainer), user, English, the shipped device type.</summary>
    Public Sub ConfigureAsFrame(ByVal aDtm As Jigfdt.Fdt100.IDtm, ByVal aContainer As CTestContainer)
        Assert.True(aDtm.Environment("DTM_1", aContainer))
        Assert.True(aDtm.Config("<FDT><UserInformation userLevel=""planningEngineer"" name=""Tester""/></FDT>"))
        Assert.True(aDtm.SetLanguage(1033))
        Assert.True(aDtm.InitNew(DEVICE_TYPE))
    End Sub

    ''' <summary>The control of the given type and name inside aControl (aControl itself included).</summary>
    Public Function FindControl(Of T As System.Windows.Forms.Control)(ByVal aControl As System.Windows.Forms.Control, ByVal astrName As String) As T
        If TypeOf aControl Is T AndAlso aControl.Name = astrName Then Return CType(aControl, T)
        For Each Child As System.Windows.Forms.Control In aControl.Controls
            Dim Found As T = FindControl(Of T)(Child, astrName)
            If Found IsNot Nothing Then Return Found
        Next
        Return Nothing
    End Function

End Module

''' <summary>The device DTM without licence layer, installed beside the shipped XMLData.</summary>
Friend Class CShippedDeviceDtm
    Inherits CDeviceDtm
    Public Sub New()
        MyBase.New(New CDtmContext(), InstallationPath())
    End Sub
End Class
