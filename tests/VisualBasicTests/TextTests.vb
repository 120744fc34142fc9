Imports Jigfdt.Fdt100
Imports Xunit

''' <summary>
''' The texts the DTM sends to the frame come from the shipped dictionaries (DTMCommon_eng,
''' DTMCommon_deu), in the language the frame chose.
''' </summary>
Public Class TextTests

    <Fact>
    Public Sub MalformedParametersAreRefusedWithASentenceInTheFramesLanguage()
        Dim Container As New CTestContainer
        Dim Dtm As New CShippedDeviceDtm
        ConfigureAsFrame(Dtm, Container)
        Dim FdtParameter As IDtmParameter = Dtm

        Assert.False(FdtParameter.SetParameters("", "<FDT><DtmDevice>"))
        Assert.Contains(Container.Errors, Function(strError) strError.Contains(": The XML document cannot be read." & Environment.NewLine))

        Assert.True(CType(Dtm, IDtm).SetLanguage(1031))
        Assert.False(FdtParameter.SetParameters("", "<FDT><DtmDevice>"))
        Assert.Contains(Container.Errors, Function(strError) strError.Contains(": Das XML-Dokument kann nicht gelesen werden." & Environment.NewLine))
        Assert.DoesNotContain(Container.Errors, Function(strError) strError.Contains("?Fdt.") OrElse strError.Contains("xml_read_error"))
    End Sub

End Class
