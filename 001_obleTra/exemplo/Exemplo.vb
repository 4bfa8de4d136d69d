''' <summary>
''' Example host for 001: does the ERP's part. It takes everything from its command line as
''' chave=valor, calls the Set_* setters and Set_Servico, then Inicializa_Metodo_NFSE for the
''' form's services (Envio, ConsultaSituacao, Cancelamento) and prints Get_XML_Assinado and each
''' Get_XML_Retorno_*; or it calls Busca_Nome_X509, the query by RPS (ConsultaRPS) or
''' Assinar_Elementos_XML on a given file (AssinarElementos), and prints the result.
''' Keys: servico, modulo, url (or url-envio, url-consulta, url-cancelamento), cnpj, documento,
''' lote, codigo, cidade, im, certificado (" " opens the picker), arquivo; for AssinarElementos
''' also pai, elemento and referencia (0 or 1).
''' </summary>
Module Exemplo

    Private ReadOnly Opcoes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Private Function Opcao(ByVal Nome As String, Optional ByVal Padrao As String = "") As String
        Return If(Opcoes.ContainsKey(Nome), Opcoes(Nome), Padrao)
    End Function

    Sub Main(ByVal Argumentos() As String)
        For Each Argumento As String In Argumentos
            Dim Posicao As Integer = Argumento.IndexOf("="c)
            If Posicao > 0 Then Opcoes(Argumento.Substring(0, Posicao)) = Argumento.Substring(Posicao + 1)
        Next
        Dim Metodos As New obleTra.obleTra.obleTra_Metodos
        Metodos.Set_Software_NFSE(Opcao("modulo", "DSFNET"))
        Metodos.Set_Servico(Opcao("servico"))
        Metodos.Set_URL_Envio(Opcao("url-envio", Opcao("url")))
        Metodos.Set_URL_Consulta(Opcao("url-consulta", Opcao("url")))
        Metodos.Set_URL_Cancelamento(Opcao("url-cancelamento", Opcao("url")))
        Metodos.Set_CNPJ(Opcao("cnpj"))
        Metodos.Set_Nr_Documento(Opcao("documento"))
        Metodos.Set_Nr_Lote_NFSe(Opcao("lote"))
        Metodos.Set_Nr_Codigo_Verificacao_NFSe(Opcao("codigo"))
        Metodos.Set_Codigo_Cidade_NFSE(Opcao("cidade"))
        Metodos.Set_Nr_Inscricao_Municipal(Opcao("im"))
        Metodos.Set_Nome_Certificado(Opcao("certificado", " "))

        ' The ERP writes the batch it generated where the component reads it.
        Dim Gerado As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NFSe", "Geradas", Opcao("cnpj") & "_" & Opcao("documento") & ".xml")
        If Opcao("arquivo") <> "" Then IO.File.Copy(Opcao("arquivo"), Gerado, True)

        Select Case Opcao("servico")
            Case "Envio", "ConsultaSituacao", "Cancelamento"
                Metodos.Inicializa_Metodo_NFSE()
                Console.WriteLine("Get_XML_Assinado: " & Metodos.Get_XML_Assinado())
                Console.WriteLine("Get_XML_Retorno_Envio: " & Metodos.Get_XML_Retorno_Envio())
                Console.WriteLine("Get_XML_Retorno_Consulta_Situacao: " & Metodos.Get_XML_Retorno_Consulta_Situacao())
                Console.WriteLine("Get_XML_Retorno_Consulta_Lote: " & Metodos.Get_XML_Retorno_Consulta_Lote())
                Console.WriteLine("Get_XML_Retorno_Cancelamento: " & Metodos.Get_XML_Retorno_Cancelamento())
            Case "Busca_Nome_X509"
                Console.WriteLine("Busca_Nome_X509: " & Metodos.Busca_Nome_X509())
            Case "ConsultaRPS"
                Metodos.XML_Consulta_NFSE_Lote_RPS()
                Console.WriteLine("WS_Consulta_Lote_RPS: " & Metodos.WS_Consulta_Lote_RPS())
            Case "AssinarElementos"
                ' The interface has no setter for the file to sign: as frm_Principal does for
                ' Envio, the example points the component at the batch it copied above.
                obleTra.Variaveis.Ds_Path_Arquivo_XML = Gerado
                Console.WriteLine("Assinar_Elementos_XML: " & Metodos.Assinar_Elementos_XML("Assinadas", Opcao("pai"), Opcao("elemento"), CInt(Opcao("referencia", "0"))))
            Case Else
                Console.WriteLine("servico: Envio, ConsultaSituacao, Cancelamento, Busca_Nome_X509, ConsultaRPS ou AssinarElementos")
        End Select
    End Sub

End Module
