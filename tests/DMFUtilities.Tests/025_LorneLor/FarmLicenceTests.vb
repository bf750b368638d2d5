Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Windows.Forms
Imports LorneLor

''' <summary>
''' The farm licence is checked against the product's public key (the embedded DMFLicenseKey.xml), which is not
''' shipped: the check stays in force and refuses every licence.
''' </summary>
Public Class FarmLicenceTests

    Public Sub New()
        LocalServiceSetup.Ensure()
    End Sub

    <Theory>
    <InlineData("2099-01-01", True)>
    <InlineData("2001-01-01", False)>
    Public Sub ALicenceThatDoesNotVerifyOrHasExpiredIsRefused(expiry As String, tamper As Boolean)
        Dim settings As New RallaVikSettings("RallaVik DMS", "Outlook", "16.0", "[DMF]")
        Dim farm = "http://farm" & Guid.NewGuid().ToString("N") & ".example:8080"
        ' where the check keeps its copy of the farm's licence
        Dim cached = DMFUtilities.WindowsUtils.TempLocation() & "\FARMLICENCE_" & (farm.ToLower().Replace("://", "_") & ".xml").Replace(":", "$")

        Dim licence As New System.Xml.XmlDocument With {.PreserveWhitespace = True}
        licence.LoadXml($"<licence farmid=""farm1""><product code=""DMF"" name=""DMF"" expirydate=""{expiry}"" /></licence>")
        Sign(licence)
        If tamper Then
            licence.SelectSingleNode("licence/product/@code").Value = "DMFPro"
        End If
        licence.Save(cached)
        Try
            Dim receipt = RunClosingMessageBoxes(Function() New RallaVikXMLLicensing().GetRallaVikLicenceForProductOnFarm("[DMF][DMFPro]", farm))
            Assert.Null(receipt)
        Finally
            IO.File.Delete(cached)
        End Try
    End Sub

    ''' <summary>Signs the whole document (reference "") with a key made for the test.</summary>
    Private Shared Sub Sign(doc As System.Xml.XmlDocument)
        Using key As New RSACryptoServiceProvider(2048)
            Dim signed As New SignedXml(doc) With {.SigningKey = key}
            Dim reference As New Reference("")
            reference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
            signed.AddReference(reference)
            signed.ComputeSignature()
            doc.DocumentElement.AppendChild(doc.ImportNode(signed.GetXml(), True))
        End Using
    End Sub

    ''' <summary>The check tells the user in message boxes: they are closed as they open (without a display they fail and are skipped).</summary>
    Private Shared Function RunClosingMessageBoxes(Of T)(check As Func(Of T)) As T
        Dim result As T
        Dim worker As New Threading.Thread(Sub() result = check())
        worker.SetApartmentState(Threading.ApartmentState.STA)
        worker.Start()
        While Not worker.Join(200)
            For Each form In Application.OpenForms.Cast(Of Form).ToList()
                form.BeginInvoke(New Action(AddressOf form.Close))
            Next
        End While
        Return result
    End Function
End Class
