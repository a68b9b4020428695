Imports Xunit

Public Class WiringTests
    <Fact>
    Public Sub NamespaceManagerKnowsTheSoapPrefix()
        Assert.Equal("http://schemas.xmlsoap.org/soap/envelope/", Helpers.GetXmlNamespaceManager().LookupNamespace("soap"))
    End Sub
End Class
