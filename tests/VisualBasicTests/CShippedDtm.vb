Imports System.IO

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

End Module
