Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Security


Module Sign

    Public Sub SignXmlFile(Filename As String, _
                           SignedFileName As String, _
                           x509 As X509Certificate2, _
                           nsmgr As XmlNamespaceManager, _
                           gebruik As String, _
                           context As String, _
                           hashMethod As String)

        'controleren certificaat
        Dim keyUse As X509KeyUsageExtension = DirectCast(x509.Extensions("2.5.29.15"), X509KeyUsageExtension)

        If keyUse.KeyUsages = X509KeyUsageFlags.NonRepudiation And gebruik = "EH" Then
        ElseIf keyUse.KeyUsages = X509KeyUsageFlags.DigitalSignature And gebruik = "TA" Then
        Else
            'cert is niet voor signature?
            Throw New CryptographicException("Geen geldig certificaat")
        End If

        'zet document om in xml
        Dim xmldoc As New XmlDocument
        xmldoc.PreserveWhitespace = True

        'load xml doc van file
        xmldoc.Load(Filename)

        'neem alleen het deel dat moet worden gesigned, met DTD
        Dim tokenXml As XmlDocument = GetToken(xmldoc.DocumentElement, context)

        'Declareer Signed Xml en certificaat
        Dim Sig As New SignedXml(tokenXml)
        Sig.SigningKey = x509.PrivateKey
        Sig.SignedInfo.CanonicalizationMethod = "http://www.w3.org/2001/10/xml-exc-c14n#"

        'Maar alleen het deel binnen de CAS of the EHerkenning
        Dim ref As New Reference
        ref.Uri = "#" + GetWsuId(xmldoc.DocumentElement, context, nsmgr)


        'Add een exclusive canonicalization transform
        ref.AddTransform(New XmlDsigExcC14NTransform())

        If hashMethod = "SHA256" Then
            ref.DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256"
        Else
            ref.DigestMethod = "http://www.w3.org/2000/09/xmldsig#sha1"
            Sig.SignedInfo.SignatureMethod = "http://www.w3.org/2000/09/xmldsig#rsa-sha1"
        End If

        ' Add the reference to the SignedXml object.
        Sig.AddReference(ref)

        Sig.ComputeSignature()

        If (gebruik = "TA") Then
            'KeyInfo moet issuer en serial number van het certificaat bevatten
            Dim issSer As New KeyInfoX509Data
            issSer.AddIssuerSerial(x509.IssuerName.Format(True), x509.SerialNumber)

            Sig.KeyInfo.AddClause(issSer)
        ElseIf (gebruik = "EH") Then
            'kies de gewenste KeyInfo type '
            Sig.KeyInfo.AddClause(New KeyInfoX509Data(x509))
        End If


        'put Signature in Soap Header
        Dim node2add As XmlNode = xmldoc.ImportNode(Sig.GetXml(), True)

        'fix bug in RSASHA256 
        If hashMethod = "SHA256" Then
            Dim signature = GetSignature(Sig, x509.PrivateKey, "SHA256")
            node2add.SelectSingleNode("//ds:SignatureMethod/@Algorithm", nsmgr).Value = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"
            node2add.SelectSingleNode("//ds:SignatureValue", nsmgr).InnerText = signature
        End If
        'plaats de X509Data in een SecurityTokenReference binnen de KeyInfo
        Dim str = xmldoc.CreateElement("wss", "SecurityTokenReference", nsmgr.LookupNamespace("wss"))
        str.AppendChild(node2add.SelectSingleNode("//ds:X509Data", nsmgr))
        node2add.SelectSingleNode("//ds:KeyInfo", nsmgr).AppendChild(str)

        Dim SecurityNode = xmldoc.CreateElement("wss", "Security", nsmgr.LookupNamespace("wss"))
        'het Security element bevat de Signature
        SecurityNode.AppendChild(node2add)
        SecurityNode.SetAttribute("mustUnderstand", nsmgr.LookupNamespace("soap"), "1")

        If (gebruik = "EH") Then
            SecurityNode.SetAttribute("actor", nsmgr.LookupNamespace("soap"), "http://www.aortarelease.nl/actor/gbx")
        Else
            SecurityNode.SetAttribute("actor", nsmgr.LookupNamespace("soap"), "http://www.aortarelease.nl/actor/zim")
        End If


        If (gebruik = "EH") Then
            'De binary security token element voor certificaat referentie!
            Dim id = "signing-cert"

            Dim binarySec As XmlElement = xmldoc.CreateElement("wss", "BinarySecurityToken", nsmgr.LookupNamespace("wss"))
            binarySec.SetAttribute("ValueType", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-x509-token-profile-1.0#X509v3")
            binarySec.SetAttribute("EncodingType", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-soap-message-security-1.0#Base64Binary")
            binarySec.SetAttribute("Id", nsmgr.LookupNamespace("wsu"), id)
            binarySec.InnerText = node2add.SelectSingleNode("//ds:X509Certificate", nsmgr).InnerText
            SecurityNode.AppendChild(binarySec)

            'Vervang de X509Data in de SecurityTokenReference door een verwijzing naar het BinarySecurityToken
            str.InnerXml = ""
            str.SetAttribute("ValueType", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-x509-token-profile-1.0#X509v3")
            str.SetAttribute("URI", "#" + id)
        End If


        ' plaats in bestand
        xmldoc.DocumentElement.SelectNodes("//soap:Header", nsmgr)(0).AppendChild(SecurityNode)

        'verwijder de dtd
        RemoveDtdDeclaration(xmldoc)
        xmldoc.Save(SignedFileName)
    End Sub

    ''' <summary>
    ''' Berekent de signature voor SHA256
    ''' Fout in .net framework
    ''' </summary>
    Public Function GetSignature(signedXml As SignedXml, Key As Security.Cryptography.RSACryptoServiceProvider, ShaVersion As String) As String

        Dim xmlDsigExcC14NTransform = New XmlDsigExcC14NTransform()
        Dim signingInfoDoc As New XmlDocument
        Dim signedInfoXML As String

        'For SHA256 fix definitie
        signedInfoXML = signedXml.SignedInfo.GetXml().OuterXml
        signedInfoXML = signedInfoXML.Replace("http://www.w3.org/2000/09/xmldsig#rsa-sha1", "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256")


        'import the signedInfoXml string
        signingInfoDoc.PreserveWhitespace = True
        signingInfoDoc.LoadXml(signedInfoXML)

        'And load it in this transform
        xmlDsigExcC14NTransform.LoadInput(signingInfoDoc)

        'The returned stream of this method can be used to calculate the Hash
        Dim hashByte As Byte() = Key.SignData(xmlDsigExcC14NTransform.GetOutput(), ShaVersion)

        ' Convert the byte array to a string(and return it
        Return Convert.ToBase64String(hashByte)

    End Function

End Module
