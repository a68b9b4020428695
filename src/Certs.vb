' Finds, loads, exports and inspects X.509 certificates for the signing flow. GetCertFromStore
' picks one certificate from the current user's personal store by key usage, and UziProps splits
' its subject into a name-to-value dictionary. SaveCert writes it as a PEM-style .cer text file
' whose body comes from GetBase64Cert and Min, and GetCertFromFile reads such a file back.
' GetCertFromBase64 builds a certificate from bytes in memory, ClearAllCerts empties the store,
' and PrintCertInfo prints details and shows the certificate dialog.
Imports System.Security.Cryptography.Xml
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Collections.Generic

Module Certs

    ' Windows cert store
    ' use certificate manager to delete certificates from store
    Function GetCertFromStore(ByVal gebruik As String) As X509Certificate2
        ' With CurrentUser, "MY" is the personal certificate store of the logged-in user.
        Const MY_STORE As String = "MY"

        Dim X509Store As New X509Store(MY_STORE, StoreLocation.CurrentUser)
        Dim certificates As X509Certificate2Collection
        Dim certificatesnonexp As X509Certificate2Collection
        Dim certificatestofound As X509Certificate2Collection = New X509Certificate2Collection
        X509Store.Open(OpenFlags.ReadWrite Or OpenFlags.OpenExistingOnly)
        certificates = X509Store.Certificates
        ' Keeps only certificates valid at this moment. The EH branch searches this subset, while
        ' the TA branch searches the full collection, so a TA choice can include expired
        ' certificates.
        certificatesnonexp = certificates.Find(X509FindType.FindByTimeValid, DateTime.Now, False)
        Dim certchoosen As X509Certificate2

        ' certificaat ondertekenen doorgeven
        If gebruik = "TA" Then
            certificatestofound = certificates.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
        ElseIf gebruik = "EH" Then
            certificatestofound = certificatesnonexp.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.NonRepudiation, False)
        End If

        ' Also reached when gebruik is neither "TA" nor "EH", because the collection then stays
        ' empty as created above.
        If certificatestofound.Count = 0 Then
            Throw New CryptographicException("Geen certificaat gevonden")
        End If

        If certificatestofound.Count > 1 Then
            Console.WriteLine("Meer dan een certificaat: {0}{1}", certificatestofound.Count, Environment.NewLine)
            ' SelectFromCollection opens a Windows Forms dialog, so the calling thread must be
            ' STA. Main is marked for that.
            ' Cancelling the dialog returns an empty collection.
            certificatestofound = X509Certificate2UI.SelectFromCollection(certificatestofound, "Select an X509 Certificate", "Choose a certificate to examine.", X509SelectionFlag.SingleSelection)
            If certificatestofound.Count = 0 Then
                Throw New CryptographicException("Geen certificaat gekozen")
            End If
        End If
        ' Exactly one certificate remains here: either the single match or the dialog's single
        ' selection.
        certchoosen = certificatestofound(0)

        X509Store.Close()
        Return certchoosen
    End Function


    ''' <summary>
    ''' Returns Nothing instead of throwing when the file can't be parsed as a certificate, so
    ''' callers must check the result.
    ''' </summary>
    Function GetCertFromFile(ByVal Filename As String) As X509Certificate2
        Dim certResult As X509Certificate2 = Nothing

        Try
            certResult = New X509Certificate2(Filename)
        Catch ex As CryptographicException
            Console.WriteLine("Information could not be written out for this certificate.")
        End Try
        Return certResult
    End Function


    'x509certificate2 terug omzetten op basis van certificaatdata
    Function GetCertFromBase64(certdata() As Byte) As X509Certificate2
        Dim certResult As X509Certificate2 = Nothing

        Try
            ' Same contract as GetCertFromFile, but the certificate is built from encoded bytes
            ' already in memory.
            certResult = New X509Certificate2(certdata)
        Catch ex As CryptographicException
            Console.WriteLine("Information could not be written out for this certificate.")
        End Try
        Return certResult
    End Function

    'Maken dictionary op basis van uzi gegevens (subject)
    Function UziProps(ByVal x509 As X509Certificate2) As Dictionary(Of String, String)
        Dim result As Dictionary(Of String, String) = New Dictionary(Of String, String)
        ' One attribute per line, values without quotes, so a comma inside a value stays in it. For
        ' "CN=A, O=B, C=NL" the keys are CN, O and C; an attribute repeated in the subject keeps its
        ' last value.
        Dim Subject() As String = x509.SubjectName.Decode(X500DistinguishedNameFlags.UseNewLines Or X500DistinguishedNameFlags.DoNotUseQuotes).Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)

        For Each item As String In Subject
            ' The key is the text before the first '=' and the value is everything after it, both
            ' trimmed; "O=Lab = West" gives key O with value "Lab = West".
            result(item.Substring(0, item.IndexOf("=")).Trim) = item.Substring(item.IndexOf("=") + 1).Trim
        Next

        Return result
    End Function


    ' verwijder alle certificaten uit store
    Sub ClearAllCerts()
        Const MY_STORE As String = "MY"

        Dim X509Store As New X509Store(MY_STORE, StoreLocation.CurrentUser)
        Dim certificates As X509Certificate2Collection

        X509Store.Open(OpenFlags.ReadWrite Or OpenFlags.OpenExistingOnly)
        certificates = X509Store.Certificates

        ' Removes every certificate in the current user's personal store, not only those this
        ' program saved.
        For Each X509Cert As X509Certificate2 In certificates
            X509Store.Remove(X509Cert)
        Next X509Cert

        X509Store.Close()
    End Sub


    '  schrijf certificaat weg naar tekst .cer bestand
    Sub SaveCert(ByVal x509 As X509Certificate2, ByVal FileName As String)

        Dim certfile As String = ""
        certfile = "-----BEGIN CERTIFICATE-----" & vbCrLf
        certfile = certfile & GetBase64Cert(x509)
        ' GetBase64Cert ends each body line with CRLF, so the end marker starts on its own line.
        certfile = certfile & "-----END CERTIFICATE-----"

        ' ".cer" is appended to FileName, and an existing file is overwritten because append is
        ' False.
        My.Computer.FileSystem.WriteAllText(FileName & ".cer", certfile, False, System.Text.Encoding.ASCII)
    End Sub


    '   Converteer certificaat naar base64 string
    Function GetBase64Cert(ByVal x509 As X509Certificate2) As String
        Dim ret As String = ""
        Dim cert As String

        ' DER encoding of the certificate alone, without any private key.
        cert = Convert.ToBase64String(x509.Export(X509ContentType.Cert))

        ' Cuts the base64 text into 64-character lines. For a 1000-character string, i runs 0, 64,
        ' … 960, giving 16 lines, the last of 40 characters.
        For i = 0 To Len(cert) - 1 Step 64
            ret = ret & cert.Substring(i, Min(64, Len(cert) - i)) & vbCrLf
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Returns the smaller of two integers; on a tie it returns i2, which has the same value.
    ''' </summary>
    Function Min(ByVal i1 As Integer, ByVal i2 As Integer) As Integer
        If (i1 < i2) Then
            Min = i1
        Else
            Min = i2
        End If
    End Function

    ' enkele foutreporting
    Sub PrintCertInfo(ByVal x509 As X509Certificate2)

        Try
            Console.WriteLine("Friendly Name: {0}{1}", x509.FriendlyName, Environment.NewLine)
            ' Verify runs chain validation and prints True or False instead of throwing on a
            ' failed chain.
            Console.WriteLine("Certificate Verified?: {0}{1}", x509.Verify, Environment.NewLine)
            Console.WriteLine("Simple Name: {0}{1}", x509.GetNameInfo(System.Security.Cryptography.X509Certificates.X509NameType.SimpleName, True), Environment.NewLine)
            Console.WriteLine("Signature Algorithm: {0}{1}", x509.SignatureAlgorithm.FriendlyName, Environment.NewLine)
            Console.WriteLine("Public Key: {0}{1}", x509.PublicKey.Key.ToXmlString(False), Environment.NewLine)
            Console.WriteLine("Certificate Archived?: {0}{1}", x509.Archived, Environment.NewLine)
            Console.WriteLine("Length of Raw Data: {0}{1}", x509.RawData.Length, Environment.NewLine)

            X509Certificate2UI.DisplayCertificate(x509)

        Catch ex As CryptographicException
            ' Only CryptographicException is caught here; lines already printed before the failure
            ' stay on the console.
            Console.WriteLine("Information could not be written out for this certificate.")
        End Try
    End Sub


End Module
