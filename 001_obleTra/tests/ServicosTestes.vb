Imports obleTra.obleTra

''' <summary>
''' The services of frm_Principal as the host runs them (Set_*, Set_Servico,
''' Inicializa_Metodo_NFSE, Get_XML_*), against the DSFNET stand-in.
''' </summary>
<Collection("Servidor")>
Public Class ServicosTestes

    Private ReadOnly Servidor As Servidor

    Public Sub New(ByVal Servidor As Servidor)
        Me.Servidor = Servidor
        Servidor.Recebido()
    End Sub

    ''' <summary>Runs the Envio job for one RPS numbered Documento, the host's lot number 0.</summary>
    Private Function Enviar(ByVal Documento As String) As obleTra_Metodos
        Enviar = Preparar("Envio", Documento, Servidor.URL, "0")
        ' The batch must be written to NFSe/Geradas/CNPJ_Documento.xml before
        ' Inicializa_Metodo_NFSE, because the Envio job reads it from there.
        Gerar(Documento, Lote(Documento))
        Enviar.Inicializa_Metodo_NFSE()
    End Function

    <Fact>
    Public Sub Envio_assina_valida_envia_e_consulta_o_lote()
        Using Respostas As New Dialogos
            Dim Metodos As obleTra_Metodos = Enviar("201")

            Assert.Empty(Respostas.Mensagens)
            Dim Assinado As New XmlDocument
            Assinado.LoadXml(Metodos.Get_XML_Assinado())
            Assert.True(Valida(Assinado, CType(Assinado.DocumentElement.LastChild, XmlElement)))
            Assert.Equal("true", Valor(Metodos.Get_XML_Retorno_Envio(), "Sucesso"))
            Dim Numero As String = Valor(Metodos.Get_XML_Retorno_Envio(), "NumeroLote")
            For Each Consulta As String In {Metodos.Get_XML_Retorno_Consulta_Situacao(), Metodos.Get_XML_Retorno_Consulta_Lote()}
                Assert.Equal(Numero, Valor(Consulta, "NumeroLote"))
                Assert.Equal("201", Valor(Consulta, "NumeroNota"))
            Next
            Assert.Equal({"enviar", "consultarLote", "consultarLote"}, Operacoes())
        End Using
    End Sub

    <Fact>
    Public Sub ConsultaSituacao_traz_as_notas_do_lote_ou_o_erro_do_lote_desconhecido()
        Using Respostas As New Dialogos
            Dim Numero As String = Valor(Enviar("202").Get_XML_Retorno_Envio(), "NumeroLote")

            Dim Metodos As obleTra_Metodos = Preparar("ConsultaSituacao", "202", Servidor.URL, Numero)
            Metodos.Inicializa_Metodo_NFSE()
            Assert.Equal("202", Valor(Metodos.Get_XML_Retorno_Consulta_Situacao(), "NumeroNota"))
            Assert.Matches("^[0-9A-F]{8}$", Valor(Metodos.Get_XML_Retorno_Consulta_Situacao(), "CodigoVerificacao"))

            Metodos = Preparar("ConsultaSituacao", "202", Servidor.URL, "999999")
            Metodos.Inicializa_Metodo_NFSE()
            Assert.Equal("false", Valor(Metodos.Get_XML_Retorno_Consulta_Situacao(), "Sucesso"))
            Assert.Equal("200", Valor(Metodos.Get_XML_Retorno_Consulta_Situacao(), "Codigo"))
            Assert.Empty(Respostas.Mensagens)
        End Using
    End Sub

    <Fact>
    Public Sub Cancelamento_envia_o_motivo_digitado_assinado()
        Using Respostas As New Dialogos
            ' The verification code comes from the Envio job's consultation; Recebido then
            ' discards the enviar and consultarLote lines, so Operacoes sees only cancelar.
            Dim Codigo As String = Valor(Enviar("203").Get_XML_Retorno_Consulta_Situacao(), "CodigoVerificacao")
            Servidor.Recebido()

            Dim Metodos As obleTra_Metodos = Preparar("Cancelamento", "203", Servidor.URL, "1", Codigo)
            ' The ERP may give the CNPJ formatted: the request's file name and sender take it stripped.
            Metodos.Set_CNPJ("12.345.678/0001-99")
            ' The timer types this text into the "Motivo Cancelamento" prompt and presses its
            ' accept button.
            Respostas.Motivo = "Erro de digitação"
            Metodos.Inicializa_Metodo_NFSE()

            Assert.Equal("true", Valor(Metodos.Get_XML_Retorno_Cancelamento(), "Sucesso"))
            Dim Pedido As New XmlDocument
            ' Assinado builds the path from the unformatted CNPJ, so loading this file checks that
            ' the request file name uses the stripped CNPJ.
            Pedido.Load(Assinado("Canceladas", "203"))
            Assert.Equal("Erro de digitação", Valor(Pedido.OuterXml, "MotivoCancelamento"))
            Assert.Equal(CNPJ, Valor(Pedido.OuterXml, "CPFCNPJRemetente"))
            Assert.True(Valida(Pedido, CType(Pedido.DocumentElement.LastChild, XmlElement)))
            Assert.Equal({"cancelar"}, Operacoes())
        End Using
    End Sub

    <Fact>
    Public Sub Cancelamento_com_motivo_em_branco_nao_envia()
        Using Respostas As New Dialogos
            Dim Metodos As obleTra_Metodos = Preparar("Cancelamento", "204", Servidor.URL, "1", "ABCD1234")
            Respostas.Motivo = "   "
            Metodos.Inicializa_Metodo_NFSE()

            Assert.Equal("Motivo de Cancelamento Inválido!", Respostas.Mensagens.First())
            Assert.Equal("", Metodos.Get_XML_Retorno_Cancelamento())
            Assert.Empty(Operacoes())
        End Using
    End Sub

    <Fact>
    Public Sub Consulta_por_RPS_traz_a_nota()
        Using Respostas As New Dialogos
            Dim Codigo As String = Valor(Enviar("205").Get_XML_Retorno_Consulta_Situacao(), "CodigoVerificacao")

            Dim Metodos As obleTra_Metodos = Preparar("ConsultaSituacao", "205", Servidor.URL, "1", Codigo)
            ' Order matters: XML_Consulta_NFSE_Lote_RPS builds the request that
            ' WS_Consulta_Lote_RPS then sends and whose answer it returns.
            Metodos.XML_Consulta_NFSE_Lote_RPS()
            Dim Resposta As String = Metodos.WS_Consulta_Lote_RPS()

            Assert.Empty(Respostas.Mensagens)
            Assert.Equal("true", Valor(Resposta, "Sucesso"))
            Assert.Equal("205", Valor(Resposta, "NumeroNota"))
        End Using
    End Sub

    <Fact>
    Public Sub Lote_fora_do_schema_nao_e_enviado_e_a_mensagem_lista_os_erros()
        Using Respostas As New Dialogos
            Dim Metodos As obleTra_Metodos = Preparar("Envio", "206", Servidor.URL)
            ' Removing Versao makes the batch fail schema validation; a single message box is
            ' expected, naming the element and the error count, and no call is made.
            Gerar("206", Lote("206").Replace("<Versao>1</Versao>", ""))
            Metodos.Inicializa_Metodo_NFSE()

            Assert.Contains("TOTAL DE ERROS: 1", Respostas.Mensagens.Single())
            Assert.Contains("Versao", Respostas.Mensagens.Single())
            Assert.Equal("", Metodos.Get_XML_Retorno_Envio())
            Assert.Empty(Operacoes())
        End Using
    End Sub

    <Fact>
    Public Sub Proxy_pede_usuario_e_senha_e_so_com_os_certos_o_servico_responde()
        ' Through the proxy the service's host needs no name resolution: the stand-in is both.
        Dim Chave As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings")
        Chave.SetValue("ProxyEnable", 1)
        Chave.SetValue("ProxyServer", "127.0.0.1:" & Servidor.Porta)
        Try
            Using Respostas As New Dialogos
                Respostas.Usuario = "proxy"
                Respostas.Senha = "segredo"
                Dim Metodos As obleTra_Metodos = Preparar("ConsultaSituacao", "207", "http://nfse.prefeitura.teste/WsNFe2/LoteRps.jws", "999999")
                Metodos.Inicializa_Metodo_NFSE()
                Assert.Equal(1, Respostas.SenhasPedidas)
                Assert.Equal("200", Valor(Metodos.Get_XML_Retorno_Consulta_Situacao(), "Codigo"))
                Assert.Equal({"consultarLote"}, Operacoes())

                Respostas.Senha = "errada"
                Metodos = Preparar("ConsultaSituacao", "207", "http://nfse.prefeitura.teste/WsNFe2/LoteRps.jws", "999999")
                Metodos.Inicializa_Metodo_NFSE()
                Assert.Equal(2, Respostas.SenhasPedidas)
                Assert.Equal("", Metodos.Get_XML_Retorno_Consulta_Situacao())
                Assert.Empty(Operacoes())
                Assert.Single(Respostas.Mensagens)
            End Using
        Finally
            ' Turns the proxy off again even if an assertion failed, so later tests and the user's
            ' session don't go through this port; ProxyServer is left as set.
            Chave.SetValue("ProxyEnable", 0)
        End Try
    End Sub

    ''' <summary>The operations the stand-in answered since the last look.</summary>
    Private Function Operacoes() As String()
        ' Each answered operation prints "name -> answer", so the first space-separated token of
        ' each line is the operation name.
        Return Servidor.Recebido().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(Linha) Linha.Split(" "c)(0)).ToArray()
    End Function

End Class
