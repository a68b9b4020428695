Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports Xunit

' Each test runs in a scratch folder on the sample TA message (data/ta.xml); the store holds one
' stand-in UZI pass (stubs/uzipas.sh), as the README's test command makes it.
Public Class SignAndVerifyTests
    ''' <summary>
    ''' Read from the output folder by absolute path, so the scratch current directory set in New
    ''' does not affect it.
    ''' </summary>
    Private ReadOnly Sample As String = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "ta.xml"))
    Private ReadOnly Ns As XmlNamespaceManager = Helpers.GetXmlNamespaceManager()

    Public Sub New()
        ' xUnit builds a new instance for each test, so each test gets its own empty folder, and
        ' the relative names msg.xml, msg_signed.xml and the exported .cer files never collide
        ' between tests.
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Sub

    ' Writes the message as msg.xml, runs SignAndVerify as Main does and returns what it printed.
    Private Function Run(ByVal message As String, ByVal gebruik As String) As String
        Dim original As TextWriter = Console.Out
        Dim printed As New StringWriter
        File.WriteAllText("msg.xml", message)
        ' Output is restored in Finally even when SignAndVerify throws, so later tests print to
        ' the real console.
        Console.SetOut(printed)
        Try
            Module1.SignAndVerify("msg.xml", gebruik)
        Finally
            Console.SetOut(original)
        End Try
        Return printed.ToString()
    End Function

    Private Function Signed(ByVal xpath As String) As String
        Dim doc As New XmlDocument
        doc.Load("msg_signed.xml")
        ' Returns Nothing when the XPath matches nothing, so Assert.NotNull and Assert.Equal fail
        ' cleanly instead of throwing.
        Return doc.SelectSingleNode(xpath, Ns)?.Value
    End Function

    Private Sub AssertExported(ByVal prefix As String, ByVal cert As X509Certificate2)
        ' The file name comes from prefix, a dash and the simple name. Equal thumbprints show that
        ' the exported file holds the same certificate.
        Dim exported As New X509Certificate2(prefix & "-" & cert.GetNameInfo(X509NameType.SimpleName, False) & ".cer")
        Assert.Equal(cert.Thumbprint, exported.Thumbprint)
    End Sub

    <Fact>
    Public Sub TaRoundTripSignsInSha1WithIssuerSerial()
        ' TA uses SHA-1 for both signature and digest, and points to the key by issuer and serial
        ' number.
        Assert.Contains("De ondertekening is valide.", Run(Sample, "TA"))

        Assert.Equal("http://www.w3.org/2000/09/xmldsig#rsa-sha1", Signed("//ds:SignatureMethod/@Algorithm"))
        Assert.Equal("http://www.w3.org/2000/09/xmldsig#sha1", Signed("//ds:DigestMethod/@Algorithm"))
        Assert.Equal("http://www.aortarelease.nl/actor/zim", Signed("/soap:Envelope/soap:Header/wss:Security/@soap:actor"))
        Assert.NotNull(Signed("//ds:KeyInfo/wss:SecurityTokenReference/ds:X509Data/ds:X509IssuerSerial/ds:X509SerialNumber/text()"))
        AssertExported("DigitalSignature", Certs.GetCertFromStore("TA"))
    End Sub

    <Fact>
    Public Sub EhRoundTripSignsInSha256WithBinarySecurityToken()
        ' Renaming the element to signedDataPrescription makes the message an EH message. This
        ' route uses SHA-256 and embeds the certificate as a BinarySecurityToken whose text is the
        ' base64 of RawData.
        Assert.Contains("De ondertekening is valide.", Run(Sample.Replace("signedData", "signedDataPrescription"), "EH"))

        Dim cert As X509Certificate2 = Certs.GetCertFromStore("EH")
        Assert.Equal("http://www.w3.org/2001/04/xmldsig-more#rsa-sha256", Signed("//ds:SignatureMethod/@Algorithm"))
        Assert.Equal("http://www.w3.org/2001/04/xmlenc#sha256", Signed("//ds:DigestMethod/@Algorithm"))
        Assert.Equal("http://www.aortarelease.nl/actor/gbx", Signed("/soap:Envelope/soap:Header/wss:Security/@soap:actor"))
        Assert.Equal("#signing-cert", Signed("//ds:KeyInfo/wss:SecurityTokenReference/@URI"))
        Assert.Equal(Convert.ToBase64String(cert.RawData), Signed("//wss:BinarySecurityToken[@wsu:Id='signing-cert']/text()"))
        AssertExported("NonRepudiation", cert)
    End Sub

    <Fact>
    Public Sub ChangedTokenDoesNotMatchTheDigest()
        Run(Sample.Replace("signedData", "signedDataPrescription"), "EH")
        ' Every "123" in the signed file becomes "124". The expected digest error needs this
        ' change to fall inside the signed token.
        File.WriteAllText("msg_signed.xml", File.ReadAllText("msg_signed.xml").Replace("123", "124"))

        Dim e = Assert.Throws(Of CryptographicException)(Function() Verify.VerifyXmlFileWithCert("msg_signed.xml", Certs.GetCertFromStore("EH"), Ns, "signedDataPrescription"))
        Assert.Equal("Token matcht niet met Signature digest", e.Message)
    End Sub

    <Fact>
    Public Sub EhSignatureOfAnUntrustedCertificateIsNotValid()
        Run(Sample.Replace("signedData", "signedDataPrescription"), "EH")
        ' Rebuilt from RawData, the copy has no private key. It is removed from the CurrentUser
        ' Root store so its chain cannot be trusted, and it is added back in Finally so the other
        ' tests still see it as trusted.
        Dim cert As New X509Certificate2(Certs.GetCertFromStore("EH").RawData)
        Dim trust As New X509Store(StoreName.Root, StoreLocation.CurrentUser)
        trust.Open(OpenFlags.ReadWrite)
        trust.Remove(cert)
        Try
            Assert.False(Verify.VerifyXmlFileWithCert("msg_signed.xml", cert, Ns, "signedDataPrescription"))
        Finally
            trust.Add(cert)
            trust.Close()
        End Try
    End Sub

    <Fact>
    Public Sub SignatureCheckedWithAnotherCertificateIsNotValid()
        Run(Sample, "TA")

        ' A mismatch between the signature and the checking certificate gives False, not an
        ' exception.
        Assert.False(Verify.VerifyXmlFileWithCert("msg_signed.xml", Certs.GetCertFromStore("EH"), Ns, "signedData"))
    End Sub

    <Theory>
    <InlineData("</soap:Body>", "<signedData xmlns=""http://www.aortarelease.nl/805/"" /></soap:Body>", "Geen of meer dan een te ondertekenen token")>
    <InlineData(" wsu:Id=""token1""", "", "Geen wsu:Id gevonden")>
    Public Sub MessageMistakesAreReported(ByVal find As String, ByVal replacement As String, ByVal message As String)
        ' Both cases, an extra signedData token and a token without wsu:Id, are printed rather
        ' than thrown, and no signed file is written.
        Assert.Contains(message, Run(Sample.Replace(find, replacement), "TA"))
        Assert.False(File.Exists("msg_signed.xml"))
    End Sub

    <Fact>
    Public Sub CertificateWithTheOtherKeyUsageIsRefused()
        File.WriteAllText("msg.xml", Sample)

        ' Signing with the NonRepudiation certificate for a TA message is refused inside
        ' SignXmlFile itself, before any output is written.
        Dim e = Assert.Throws(Of CryptographicException)(Sub() Sign.SignXmlFile("msg.xml", "msg_signed.xml", Certs.GetCertFromStore("EH"), Ns, "TA", "signedData", "SHA1"))
        Assert.Equal("Geen geldig certificaat", e.Message)
    End Sub
End Class
