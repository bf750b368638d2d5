Imports LorneLor

Public Class RallaVikSettingsTests

    Public Sub New()
        LocalServiceSetup.Ensure()
    End Sub

    <Fact>
    Public Sub NewSettings_KeepBrandAndLicenceCodes_AndBecomeTheSavedSettings()
        Dim settings As New RallaVikSettings("Acme Docs", "Outlook", "16.0", "[DMF][DMFPro]")

        Assert.Equal("Acme Docs", settings.GetBrandName())
        Assert.Equal("Outlook", settings.GetApplicationName())
        Assert.Equal("[DMF][DMFPro]", settings.GetValidLicenceCodesForFunctionality())
        Assert.Same(settings, CommonFunctions.getSettings())
        ' without LorneLorExplorer.exe beside the library the DMS brand reads as the Message product
        Assert.Equal("RallaVik Message", New RallaVikSettings("RallaVik DMS", "Word", "16.0", "[DMF]").GetBrandName())
    End Sub

    <Theory>
    <InlineData("Adobe Plug-in", "PDFSave")>
    <InlineData("Output", "DMF")>
    <InlineData("Custom", "Custom")>
    Public Sub ProductLicenceCode_ComesFromTheProgramFolderName(folder As String, code As String)
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "dmf-tests-" & Guid.NewGuid().ToString("N"), folder)
        IO.Directory.CreateDirectory(dir)
        For Each dll In {GetType(RallaVikSettings).Assembly.Location, GetType(LicenceCodeReader).Assembly.Location}
            IO.File.Copy(dll, IO.Path.Combine(dir, IO.Path.GetFileName(dll)))
        Next
        Dim domain = AppDomain.CreateDomain(folder, Nothing, New AppDomainSetup With {.ApplicationBase = dir})
        Try
            Dim reader = CType(domain.CreateInstanceAndUnwrap(GetType(LicenceCodeReader).Assembly.FullName, GetType(LicenceCodeReader).FullName), LicenceCodeReader)
            Assert.Equal(code, reader.Read())
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub
End Class

''' <summary>Reads RallaVikSettings.ProductLicenceCode in an application domain whose base folder is the one under test.</summary>
Public Class LicenceCodeReader
    Inherits MarshalByRefObject

    Public Function Read() As String
        Return CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(RallaVikSettings)), RallaVikSettings).ProductLicenceCode
    End Function
End Class
