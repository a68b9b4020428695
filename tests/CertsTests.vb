Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Xunit

' The store holds one stand-in UZI pass (stubs/uzipas.sh), as the README's test command makes it.
Public Class CertsTests
    ''' <summary>
    ''' GetCertFromStore chooses by message type. Assert.Equal compares the whole KeyUsages value,
    ''' so a certificate carrying both DigitalSignature and NonRepudiation would fail for either
    ''' type.
    ''' </summary>
    <Fact>
    Public Sub StoreChoiceTakesTheKeyUsageOfTheMessageType()
        Dim ta As X509Certificate2 = Certs.GetCertFromStore("TA")
        Dim eh As X509Certificate2 = Certs.GetCertFromStore("EH")

        Assert.Equal(X509KeyUsageFlags.DigitalSignature, DirectCast(ta.Extensions("2.5.29.15"), X509KeyUsageExtension).KeyUsages)
        Assert.Equal(X509KeyUsageFlags.NonRepudiation, DirectCast(eh.Extensions("2.5.29.15"), X509KeyUsageExtension).KeyUsages)
        Assert.True(ta.HasPrivateKey And eh.HasPrivateKey)
    End Sub

    <Fact>
    Public Sub NoFittingCertificateIsReported()
        ' An unknown message type is reported by a CryptographicException rather than by returning
        ' Nothing.
        Dim e = Assert.Throws(Of CryptographicException)(Function() Certs.GetCertFromStore("XX"))
        Assert.Equal("Geen certificaat gevonden", e.Message)
    End Sub

    ' data/arts.cer: subject OU=A, OU=B, CN="Arts, Jan".
    <Fact>
    Public Sub SubjectWithARepeatedAttributeAndACommaInTheName()
        ' The path is built from the test output folder, not the current directory, which
        ' SignAndVerifyTests moves to a scratch folder.
        Dim uzi = Certs.UziProps(New X509Certificate2(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "arts.cer")))

        ' This passes only if UziProps keeps the comma inside the quoted CN and copes with the
        ' repeated OU attribute.
        Assert.Equal("Arts, Jan", uzi("CN"))
    End Sub
End Class
