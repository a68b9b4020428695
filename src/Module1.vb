' Console entry point that signs an XML form with a certificate from the user's store and then
' checks the signature. Main asks for the input file and whether to sign for EH or TA.
' SignAndVerify turns that choice into an element name, a hash algorithm and a key usage, exports
' the chosen certificate to a .cer file and calls Sign.SignXmlFile. It then verifies the output
' with the certificate reloaded from that file.
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Security
Imports System.Security.Cryptography
Imports System.Xml
Imports System.IO


Module Module1
    ''' <summary>
    ''' Needed because the file dialog, message box and certificate dialogs run on this thread.
    ''' </summary>
    <STAThread()>
    Sub Main(ByVal args As String())
        Dim tafile As String = Helpers.AskForFile("Kies te verifiëren bestand")
        Dim formuliertype As String

        ' Every answer other than Yes selects TA.
        If MsgBox("Ondertekenen voor EH? (EH=Yes, TA=No)", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            formuliertype = "EH"
        Else
            formuliertype = "TA"
        End If

        SignAndVerify(tafile, formuliertype)

        Console.WriteLine("Klik Enter om te stoppen")
        Console.ReadLine()
    End Sub

    Sub SignAndVerify(ByVal Filename As String, ByVal gebruik As String)
        Try
            Dim x509 As X509Certificate2
            Dim NewName As String
            Dim certFileName As String
            Dim knownNS As XmlNamespaceManager
            Dim uzi As Dictionary(Of String, String)
            Dim verified As Boolean
            Dim context As String
            Dim shaversion As String
            Dim outputfilename As String

            ' TA defaults are element signedData and SHA1; for EH, both are overridden below.
            context = "signedData"
            shaversion = "SHA1"

            ' The directory is dropped, so the output goes to the working directory:
            ' C:\in\form.xml gives form_signed.xml.
            outputfilename = IO.Path.GetFileNameWithoutExtension(Filename) & "_signed" & IO.Path.GetExtension(Filename)

            If gebruik = "EH" Then
                context = "signedDataPrescription"
                shaversion = "SHA256"
            End If

            knownNS = Helpers.GetXmlNamespaceManager()
            x509 = GetCertFromStore(gebruik)
            uzi = UziProps(x509)

            ' bewaar certificaat als .cer bestand
            If gebruik = "EH" Then
                ' Throws KeyNotFoundException if the subject has no CN, which the
                ' CryptographicException handler below does not catch.
                NewName = "NonRepudiation-" & uzi("CN")
            Else
                NewName = "DigitalSignature-" & uzi("CN")
            End If

            SaveCert(x509, NewName)

            Console.WriteLine("Gekozen cert: " & NewName)

            Console.WriteLine("Signing XML file: " & Filename)
            Sign.SignXmlFile(Filename, outputfilename, x509, knownNS, gebruik, context, shaversion)
            Console.WriteLine("XML file ondertekend: " & outputfilename)

            Console.WriteLine("Valideren signature: " & outputfilename)

            certFileName = NewName & ".cer"

            ' Verification uses the certificate read back from the saved .cer file, not the store
            ' copy used for signing.
            x509 = GetCertFromFile(certFileName)
            verified = Verify.VerifyXmlFileWithCert(outputfilename, x509, knownNS, context)

            If verified Then
                Console.WriteLine("De ondertekening is valide.")
            Else
                Console.WriteLine("De ondertekening is niet valide.")
            End If

        Catch e As CryptographicException
            Console.WriteLine(e.Message)

        End Try
    End Sub


End Module
