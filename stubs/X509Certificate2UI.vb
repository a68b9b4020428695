' Stand-in for Windows' certificate dialogs (X509Certificate2UI of System.Security), which throw
' NotImplementedException under Mono. Compiled into the program where it is not built on Windows;
' the compiler binds this class in place of the library's.
Namespace Global.System.Security.Cryptography.X509Certificates

    Friend NotInheritable Class X509Certificate2UI

        ' Lists the certificates (subject, valid to); OK returns a collection holding the chosen one.
        Public Shared Function SelectFromCollection(ByVal certificates As X509Certificate2Collection, ByVal title As String, ByVal message As String, ByVal selectionFlag As X509SelectionFlag) As X509Certificate2Collection
            Dim result As New X509Certificate2Collection
            Dim dialog As New Windows.Forms.Form With {.Text = title, .Width = 600, .Height = 300}
            Dim list As New Windows.Forms.ListBox With {.Dock = Windows.Forms.DockStyle.Fill}
            Dim ok As New Windows.Forms.Button With {.Text = "OK", .DialogResult = Windows.Forms.DialogResult.OK, .Dock = Windows.Forms.DockStyle.Bottom}

            For Each cert As X509Certificate2 In certificates
                list.Items.Add(cert.Subject & "    geldig tot " & cert.NotAfter.ToString())
            Next
            list.SelectedIndex = 0
            dialog.Controls.Add(list)
            dialog.Controls.Add(New Windows.Forms.Label With {.Text = message, .Dock = Windows.Forms.DockStyle.Top})
            dialog.Controls.Add(ok)
            dialog.AcceptButton = ok

            If dialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                result.Add(certificates(list.SelectedIndex))
            End If
            Return result
        End Function

        ' Shows the certificate's text in a modal box.
        Public Shared Sub DisplayCertificate(ByVal certificate As X509Certificate2)
            Windows.Forms.MessageBox.Show(certificate.ToString(True), certificate.Subject)
        End Sub

    End Class

End Namespace
