''' <summary>
''' Stand-in for Windows' certificate dialog (System.Security.Cryptography.X509Certificates.
''' X509Certificate2UI), which throws NotImplementedException under Mono. Built off Windows
''' only; the callers' unchanged SelectFromCollection calls reach it as obleTra.X509Certificate2UI.
''' A plain dialog: the message, the certificates by subject, OK returns the chosen one and
''' Cancel an empty collection.
''' </summary>
Public Class X509Certificate2UI

    Public Shared Function SelectFromCollection(ByVal certificates As X509Certificate2Collection, ByVal title As String, ByVal message As String, ByVal selectionFlag As X509SelectionFlag) As X509Certificate2Collection
        Dim Selecionados As New X509Certificate2Collection
        Using Dialogo As New Form
            Dim lbl_Mensagem As New Label With {.Text = message, .Dock = DockStyle.Top, .Height = 30}
            Dim lst_Certificados As New ListBox With {.Name = "lst_Certificados", .Dock = DockStyle.Fill}
            Dim cmd_OK As New Button With {.Name = "cmd_OK", .Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
            Dim cmd_Cancelar As New Button With {.Name = "cmd_Cancelar", .Text = "Cancelar", .DialogResult = DialogResult.Cancel, .Dock = DockStyle.Bottom}
            For Each Certificado As X509Certificate2 In certificates
                lst_Certificados.Items.Add(Certificado.Subject)
            Next
            If lst_Certificados.Items.Count > 0 Then lst_Certificados.SelectedIndex = 0
            Dialogo.Text = title
            Dialogo.StartPosition = FormStartPosition.CenterScreen
            Dialogo.Controls.AddRange(New Control() {lst_Certificados, lbl_Mensagem, cmd_OK, cmd_Cancelar})
            Dialogo.AcceptButton = cmd_OK
            Dialogo.CancelButton = cmd_Cancelar
            If Dialogo.ShowDialog() = DialogResult.OK AndAlso lst_Certificados.SelectedIndex >= 0 Then
                Selecionados.Add(certificates(lst_Certificados.SelectedIndex))
            End If
        End Using
        Return Selecionados
    End Function

End Class
