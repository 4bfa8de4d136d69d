' A dialog that its confirm button closes; its key-press handler passes any exception to
' Trata_Erros along with the form's name.
Imports System.Data.SqlClient

Public Class frm_Senha_Proxy

    Private Sub cmd_Confirmar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmd_Confirmar.Click
        ' Nothing is checked before the dialog closes.
        Me.Close()
    End Sub

    Private Sub frm_Senha_Proxy_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles Me.KeyPress
        Try

        Catch Excecao As Exception
            Trata_Erros(Excecao.Message & vbNewLine & "Natureza do Evento: " & System.Reflection.MethodBase.GetCurrentMethod.Name, Me.Name)
        End Try
    End Sub

End Class
