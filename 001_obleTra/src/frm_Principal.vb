' Runs one NFS-e web service operation chosen by the shared Ds_Servico value, then closes. Each
' branch uses an obleTra_Metodos instance: it builds or signs an XML, checks it with ValidaXml,
' and calls the matching web service only if that check passes. The reply goes into a shared
' Ds_XML_Retorno_* variable. Sending signs twice, first with "Validacao" and then with
' "Assinadas". For DSFNET it then chains a situation query and a batch query, each depending on
' the previous reply being non-empty.
Option Explicit On

Imports System.Threading

Public Class frm_Principal

    Private Sub frm_Principal_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    ''' <summary>
    ''' The work runs in Shown, not Load, so the status text is visible first. Ds_Servico selects
    ''' the operation, and each finished branch, or an error, closes the form.
    ''' </summary>
    Private Sub frm_Principal_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Try
            st_Status.Text = "Aguarde... Carregando Informações."

            ' Lets the status label repaint before the blocking work starts on the UI thread.
            Application.DoEvents()

            Thread.Sleep(500)

            Select Case Ds_Servico
                Case "Envio"

                    Dim NFSEMetodos As New obleTra.obleTra_Metodos

                    ' The file name joins the CNPJ and the document number; for example, 123 and
                    ' 45 give NFSe\Geradas\123_45.xml under the application folder.
                    Ds_Path_Arquivo_XML = My.Application.Info.DirectoryPath & "\NFSe\Geradas\" & Nr_CNPJ & "_" & Nr_Documento & ".xml"

                    ' If this first signing returns an empty string, validation is skipped and the
                    ' flow still goes on to the second signing. A failed validation closes the
                    ' form without sending.
                    Ds_XML_Assinado = NFSEMetodos.Assinar_XML("Validacao", 0)

                    If Ds_XML_Assinado <> "" Then

                        If NFSEMetodos.ValidaXml = False Then
                            Me.Close()
                            Exit Sub
                        End If

                    End If

                    ' Sending happens only when this second signing gives a non-empty result that
                    ' also passes ValidaXml.
                    Ds_XML_Assinado = NFSEMetodos.Assinar_XML("Assinadas", 0)

                    If Ds_XML_Assinado <> "" Then

                        If NFSEMetodos.ValidaXml = True Then

                            Ds_XML_Retorno_Envio = NFSEMetodos.WS_Enviar

                            ' Waits ten seconds on the UI thread before any follow-up query.
                            Thread.Sleep(10000)

                            Select Case Ds_Software_NFSE
                                Case "FLY-NOTA", "BOA-NOTA", "GINFES", "ISSNET", "NOTACONTROL"

                                    '' Provedores que enviam retorno na Msm consulta.

                                Case "DSFNET"

                                    ' From here on, Ds_Servico no longer reads "Envio".
                                    Ds_Servico = "ConsultaSituacao"

                                    If Ds_XML_Retorno_Envio <> "" Then

                                        NFSEMetodos.XML_Consulta_NFSE_Situacao()

                                        If NFSEMetodos.ValidaXml = True Then

                                            Ds_XML_Retorno_Consulta_Situacao = NFSEMetodos.WS_Consulta_Situacao

                                        End If

                                    End If

                                    ' This check depends only on the shared situation reply being
                                    ' non-empty.
                                    If Ds_XML_Retorno_Consulta_Situacao <> "" Then

                                        NFSEMetodos.XML_Consulta_NFSE_Lote()

                                        If NFSEMetodos.ValidaXml = True Then

                                            Ds_XML_Retorno_Consulta_Lote = NFSEMetodos.WS_Consulta_Lote

                                        End If

                                    End If

                            End Select

                        End If

                    End If

                    ' The form closes after sending whether or not any step succeeded.
                    Me.Close()

                Case "ConsultaSituacao"

                    Dim NFSEMetodos As New obleTra.obleTra_Metodos

                    ' The query is sent only if the built XML passes ValidaXml; otherwise the
                    ' reply variable is left as it was.
                    NFSEMetodos.XML_Consulta_NFSE_Situacao()

                    If NFSEMetodos.ValidaXml = True Then

                        Ds_XML_Retorno_Consulta_Situacao = NFSEMetodos.WS_Consulta_Situacao

                    End If

                    Me.Close()

                Case "Cancelamento"

                    Dim NFSEMetodos As New obleTra.obleTra_Metodos

                    NFSEMetodos.XML_Cancelar_RPS()

                    If NFSEMetodos.ValidaXml = True Then

                        Ds_XML_Retorno_Cancelamento = NFSEMetodos.WS_Cancela

                    End If

                    Me.Close()

            End Select

        Catch Excecao As Exception

            ' The handler's own name is added to the message, so the dialog shows where the
            ' failure happened.
            Trata_Erros(Excecao.Message & vbNewLine & "Natureza do Evento: " & System.Reflection.MethodBase.GetCurrentMethod.Name, "")

            Me.Close()

        End Try

    End Sub

End Class
