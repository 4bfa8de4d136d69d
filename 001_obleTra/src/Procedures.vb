' Shows the shared error dialog with the given reason under the application title, resetting the
' cursor from any wait state.
Option Explicit On 

Imports System.Data.SqlClient
Module Procedures

    Public Sub Trata_Erros(ByVal Erro As String, ByVal Ds_Formulario As String)
        Try
            Cursor.Current = Cursors.Default
            MsgBox("Ocorreu uma Falha!" & vbNewLine & "Motivo: " & Erro & vbNewLine & "Se o Erro Persistir Contate o Administrador do Sistema.", MsgBoxStyle.Critical, My.Application.Info.Title)
            Cursor.Current = Cursors.Default
            Ds_Formulario = String.Empty
        Catch
            ' If the dialog itself fails, a plain box shows the Err description instead.
            MsgBox("ERRO DESCONHECIDO: " & Err.Description, MsgBoxStyle.OkOnly)
        End Try
    End Sub

End Module
