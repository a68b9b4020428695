' Extracts the element to be signed from an XML file, hashes it, and supplies the namespace
' prefixes and lookups that signing uses. GetTokenDigest loads the file, and GetToken copies the
' single matching element into a document of its own with a doctype from AddDtd, which declares
' wsu:Id as an ID attribute. That copy is canonicalized with exclusive C14N and hashed.
' GetXmlNamespaceManager supplies the prefixes that GetWsuId's XPath depends on, and the remaining
' helpers handle streams, hex dumps and file selection.
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Security
Imports System.Security.Cryptography
Imports System.Xml
Imports System.IO
' enkele helpers
Module Helpers
    ' haal een token uit het te signen XML bestand
    '------------------------------------------------------------------------------------------------------
    Public Function GetToken(ByVal Element As XmlElement, ByVal context As String) As XmlDocument
        ' Matches the tag name as written, including any prefix, anywhere below Element.
        Dim SignData As XmlNodeList = Element.GetElementsByTagName(context)

        ' Check the number of Elements retrieved. If no elements, or more than one element, 
        ' then the request cannot be processed. 
        If (SignData.Count <> 1) Then
            Throw New CryptographicException("Geen of meer dan een te ondertekenen token")
        Else
            Dim result As New XmlDocument
            ' Whitespace is kept so the copy canonicalizes and hashes exactly as the text appears
            ' in the file.
            result.PreserveWhitespace = True
            AddDtd(result, context)
            ' Create a new XmlDocument object and load the node into it. 
            result.LoadXml(SignData.Item(0).OuterXml)
            Return result
        End If
    End Function

    Function GetTokenDigest(ByVal Filename As String, ByVal ShaVersion As String, ByVal context As String) As String
        Dim xmlDoc As New XmlDocument
        xmlDoc.PreserveWhitespace = True
        ' With no resolver, external DTDs or entities referenced by the file are not fetched
        ' during Load.
        xmlDoc.XmlResolver = Nothing

        ' load document to sign
        xmlDoc.Load(Filename)

        Dim token As XmlDocument = GetToken(xmlDoc.DocumentElement, context)

        'Compute the C14N hash for the XML document.
        Dim HashTransform As New XmlDsigExcC14NTransform
        ' The digest covers only the extracted token, not the whole file.
        HashTransform.LoadInput(token)

        ' Call GetDigestedOutput to get the hash value
        Dim HashAlgorithm As HashAlgorithm
        ' Only "SHA1" and "SHA256" are accepted, compared case-sensitively; anything else throws
        ' before hashing.
        If (ShaVersion = "SHA1") Then
            HashAlgorithm = New SHA1CryptoServiceProvider
        ElseIf ShaVersion = "SHA256" Then
            HashAlgorithm = New SHA256CryptoServiceProvider
        Else
            Throw New CryptographicException("Hash algorithme wordt niet ondersteund")
        End If

        Dim hashValue() As Byte = HashTransform.GetDigestedOutput(HashAlgorithm)

        ' Base64 text is 28 characters for SHA1's 20 bytes and 44 for SHA256's 32.
        Return Convert.ToBase64String(hashValue)

    End Function

    Sub AddDtd(ByRef doc As XmlDocument, ByVal context As String)
        ' An existing document type is removed first, because a document can hold only one.
        If Not doc.DocumentType Is Nothing Then
            RemoveDtdDeclaration(doc)
        End If

        Dim DTD As String = "<!ELEMENT signedData ANY> <!ATTLIST signedData wsu:Id ID #IMPLIED >"
        ' For context "signedDataPrescription" this declares that element with an optional
        ' ID-typed wsu:Id attribute, so DOM lookups by ID can find it.
        DTD = DTD.Replace("signedData", context)

        Dim DocType As XmlDocumentType
        DocType = doc.CreateDocumentType(context, Nothing, Nothing, DTD)
        ' Prepended so the doctype comes before the root element, as XML requires.
        doc.PrependChild(DocType)
    End Sub

    Public Function RemoveDtdDeclaration(ByVal doc As XmlDocument) As XmlDocument
        ' Checks only the first child and in this order: a leading XML declaration, then a
        ' document type directly after it.
        If TypeOf doc.FirstChild Is XmlDeclaration Then
            doc.RemoveChild(doc.FirstChild)
        End If

        If TypeOf doc.FirstChild Is XmlDocumentType Then
            doc.RemoveChild(doc.FirstChild)
        End If

        Return doc
    End Function


    Public Function GetXmlNamespaceManager() As XmlNamespaceManager
        Dim NameTable As NameTable = New NameTable()
        Dim Result As XmlNamespaceManager
        Result = New XmlNamespaceManager(NameTable)
        With Result
            .AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
            .AddNamespace("wsu", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-utility-1.0.xsd")
            .AddNamespace("wss", "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd")
            .AddNamespace("ds", "http://www.w3.org/2000/09/xmldsig#")
            .AddNamespace("hl7", "urn:hl7-org:v3")
            .AddNamespace("ao", "http://www.aortarelease.nl/805/")
        End With
        Return Result
    End Function
    Public Function GetWsuId(ByVal Element As XmlElement, ByVal context As String, ByVal nsmgr As XmlNamespaceManager) As String
        ' The // path searches the whole document, not just below Element, and needs the ao and
        ' wsu prefixes from GetXmlNamespaceManager.
        Dim SignData As XmlNodeList = Element.SelectNodes("//ao:" & context & "/@wsu:Id", nsmgr)

        ' Zero matches and several matches both throw.
        If SignData.Count = 1 Then
            Return SignData.Item(0).Value
        Else
            Throw New CryptographicException("Geen wsu:Id gevonden")
        End If

    End Function

    Public Function GetStreamAsByteArray(ByVal stream As System.IO.Stream) As Byte()
        ' The buffer is sized from Length, so the stream must report its length; a zero-length
        ' stream yields an empty array.
        Dim length As Int32 = Convert.ToInt32(stream.Length)
        Dim buffer As Byte() = New Byte(length - 1) {}

        stream.Read(buffer, 0, length)
        ' The stream is closed here, so callers must not use it afterwards.
        stream.Close()

        Return buffer
    End Function

    ' handig bij debuggen
    Public Sub PrintByteArray(ByVal array() As Byte)
        Dim i As Integer
        For i = 0 To array.Length - 1
            ' Hex without padding: byte 10 prints as A and 255 as FF, so one- and two-digit bytes
            ' run together.
            Console.Write(String.Format("{0:X}", array(i)))
            If i Mod 4 = 3 Then Console.Write(" ")
        Next i
        Console.WriteLine()
    End Sub

    Public Function AskForFile(ByVal prompt As String) As String
        Dim fd As New System.Windows.Forms.OpenFileDialog
        fd.Title = prompt
        ' Opens a Windows Forms dialog, so the calling thread must be STA.
        fd.ShowDialog()
        Return fd.FileName
    End Function
End Module
