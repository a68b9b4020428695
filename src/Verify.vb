Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Security

Module Verify

    Public Function VerifyXmlFileWithCert(SignatureFileName As String,
                                               Cert As X509Certificate2,
                                               nsmgr As XmlNamespaceManager,
                                               context As String) As Boolean

        ' Declareer Signed Xml en certificaat
        Dim signedXml As SignedXml = GetSignedXml(SignatureFileName, nsmgr, context)

        ' Bepaal ShaVersion uit de DigestMethod
        Dim ShaVersion = ""
        If (signedXml.SignedInfo.References(0).DigestMethod = "http://www.w3.org/2000/09/xmldsig#sha1") Then
            ShaVersion = "SHA1"
        ElseIf (signedXml.SignedInfo.References(0).DigestMethod = "http://www.w3.org/2001/04/xmlenc#sha256") Then
            ShaVersion = "SHA256"
        Else
            Console.WriteLine("Hash algorithme wordt niet ondersteund")
        End If

        If ShaVersion <> "SHA1" OrElse signedXml.SignatureMethod = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256" Then

            Dim tokenDigestValue = GetTokenDigest(SignatureFileName, ShaVersion, context)
            If (Convert.ToBase64String(signedXml.SignedInfo.References(0).DigestValue) <> tokenDigestValue) Then
                Throw New CryptographicException("Token matcht niet met Signature digest")
            End If

        End If

        Return VerifyXml(signedXml, Cert, nsmgr, context)
    End Function

    Public Function GetSignedXml(SignatureFileName As String,
                                 nsmgr As XmlNamespaceManager,
                                 context As String) As SignedXml
        'Laad Signature XML
        Dim SignatureDoc As New XmlDocument
        SignatureDoc.PreserveWhitespace = True

        AddDtd(SignatureDoc, context)
        SignatureDoc.Load(SignatureFileName)

        Dim signedXml As New SignedXml(SignatureDoc)
        ' Zoek de signature node en laad in de signature XML'
        Dim nodeList As XmlNodeList = SignatureDoc.GetElementsByTagName("Signature")

        ' Throw a cryptographic exception if the Signature node was not found in the document
        If nodeList.Count = 0 Then
            Throw New CryptographicException("Geen signatures in bestand")
        End If

        ' Laad de signature node
        signedXml.LoadXml(DirectCast(nodeList(0), XmlElement))
        Return signedXml
    End Function

    Public Function VerifyXml(signedXml As SignedXml,
                              Cert As X509Certificate2,
                              nsmgr As XmlNamespaceManager,
                              context As String) As Boolean

        'Verificatie met de eigen implementatie
        If signedXml.SignatureMethod = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256" Then
            ' Eerst de certificaatketen en geldigheid, zoals CheckSignature(Cert, False) die controleert
            Return New X509Chain().Build(Cert) AndAlso VerifySignature(signedXml, Cert, nsmgr, "SHA256")
        Else
            Return signedXml.CheckSignature(Cert, False)
        End If

    End Function

    ''' <summary>
    ''' Valideer de signature voor SHA256 
    ''' .Net framework bug?
    ''' </summary>
    Public Function VerifySignature(signedXml As SignedXml,
                                    Cert As X509Certificate2,
                                    nsmgr As XmlNamespaceManager,
                                    ShaVersion As String) As Boolean

        Dim Key As RSACryptoServiceProvider
        Dim xmlDsigExcC14NTransform = New XmlDsigExcC14NTransform()
        Dim signingInfoDoc As New XmlDocument

        ' Pak de Public verificatie key; dit moet een RSA Public key zijn!
        Key = DirectCast(Cert.PublicKey.Key, RSACryptoServiceProvider)


        ' Behoud whitespace in de SignedInfo
        signingInfoDoc.PreserveWhitespace = True

        ''Signed xml
        Dim signedInfoXml As String
        signedInfoXml = signedXml.SignedInfo.GetXml().OuterXml

        'Import the signedInfoXml in een XmlDocument
        signingInfoDoc.LoadXml(signedInfoXml)

        ' Load the document in the XmlDsigExcC14NTransform object so that we can retrieve
        ' the stream we can verify with the key
        xmlDsigExcC14NTransform.LoadInput(signingInfoDoc)

        ' Voor SHA256; we can use overloaded version of the GetDigestedOutput function
        ' to pass in a new type of hashing algorithm. If you pass in nothing, it will
        ' use the same SHA1 algorithm (as with all the .NET helper classes)
        Dim HashByte As Byte() = xmlDsigExcC14NTransform.GetDigestedOutput(New SHA256Managed)

        ' Haal de RSA signature op
        Dim InSignature As Byte() = signedXml.SignatureValue

        ' Verificeer de signature tegen de berekende hash
        Return Key.VerifyHash(HashByte, CryptoConfig.MapNameToOID(ShaVersion), InSignature)

    End Function

End Module
