''' <summary>
''' Stand-in for the city's DSFNET "LoteRps" web service, which can't be had here. A console
''' program listening on 127.0.0.1 at the port given on its command line. It answers the four
''' SOAP operations that obleTra's nfse_DSFNET.LoteRpsService sends (enviar, consultarLote,
''' consultarNFSeRps, cancelar), working from each request and keeping lots and notes in memory.
''' Started with a proxy user and password, it also serves requests sent to it as a proxy, and
''' answers those with 407 until Proxy-Authorization carries those credentials.
''' Usage: mono ServidorDSFNET.exe port [proxyUser proxyPassword]
''' </summary>
Module Servidor

    Private Class Nota
        Public Numero As String
        Public CodigoVerificacao As String
        Public Cancelada As Boolean
    End Class

    Private ReadOnly Trava As New Object
    Private ReadOnly Lotes As New Dictionary(Of String, List(Of Nota))
    Private ReadOnly Notas As New Dictionary(Of String, Nota)
    Private UltimoLote As Integer = 0
    Private CredencialProxy As String = Nothing

    Sub Main(ByVal Argumentos() As String)
        Dim Porta As Integer = Integer.Parse(Argumentos(0))
        If Argumentos.Length >= 3 Then
            CredencialProxy = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(Argumentos(1) & ":" & Argumentos(2)))
        End If
        Dim Ouvinte As New TcpListener(IPAddress.Loopback, Porta)
        Ouvinte.Start()
        Console.WriteLine("ServidorDSFNET ouvindo em http://127.0.0.1:" & Porta & "/WsNFe2/LoteRps.jws")
        Do
            Dim Cliente As TcpClient = Ouvinte.AcceptTcpClient()
            Dim Tarefa As New Threading.Thread(Sub() Atender(Cliente))
            Tarefa.IsBackground = True
            Tarefa.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Reads one HTTP request and answers it; the connection is closed after each answer.
    ''' </summary>
    Private Sub Atender(ByVal Cliente As TcpClient)
        Try
            Using Cliente
                Dim Fluxo As NetworkStream = Cliente.GetStream()
                Dim Linha As String = LerLinha(Fluxo)
                Dim Cabecalhos As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Do
                    Dim Cabecalho As String = LerLinha(Fluxo)
                    If Cabecalho = "" Then Exit Do
                    Dim Posicao As Integer = Cabecalho.IndexOf(":"c)
                    If Posicao > 0 Then Cabecalhos(Cabecalho.Substring(0, Posicao).Trim()) = Cabecalho.Substring(Posicao + 1).Trim()
                Loop
                Dim Alvo As String = Linha.Split(" "c)(1)
                If CredencialProxy IsNot Nothing AndAlso Alvo.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then
                    Dim Recebida As String = Nothing
                    Cabecalhos.TryGetValue("Proxy-Authorization", Recebida)
                    If Recebida <> CredencialProxy Then
                        Responder(Fluxo, "407 Proxy Authentication Required", "Proxy-Authenticate: Basic realm=""ServidorDSFNET""" & vbCrLf, "")
                        Exit Sub
                    End If
                End If
                If Cabecalhos.ContainsKey("Expect") Then
                    Dim Continuar As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                    Fluxo.Write(Continuar, 0, Continuar.Length)
                End If
                Dim Tamanho As Integer = 0
                ' A body sent with chunked transfer encoding and no Content-Length is read as
                ' empty in this stub, whereas an HTTP/1.1 server must decode chunked bodies.
                If Cabecalhos.ContainsKey("Content-Length") Then Tamanho = Integer.Parse(Cabecalhos("Content-Length"))
                Dim Corpo(Tamanho - 1) As Byte
                Dim Lidos As Integer = 0
                While Lidos < Tamanho
                    Dim N As Integer = Fluxo.Read(Corpo, Lidos, Tamanho - Lidos)
                    If N <= 0 Then Exit While
                    Lidos += N
                End While
                Responder(Fluxo, "200 OK", "", ResponderSoap(Encoding.UTF8.GetString(Corpo, 0, Lidos)))
            End Using
        Catch Excecao As Exception
            ' A request that throws, such as an unknown operation, gets no HTTP answer here: the
            ' connection just closes. A SOAP 1.1 service instead answers a fault with HTTP 500 and
            ' a Fault element.
            Console.WriteLine("ServidorDSFNET: " & Excecao.Message)
        End Try
    End Sub

    Private Function LerLinha(ByVal Fluxo As Stream) As String
        Dim Bytes As New List(Of Byte)
        Do
            Dim B As Integer = Fluxo.ReadByte()
            If B < 0 OrElse B = 10 Then Exit Do
            If B <> 13 Then Bytes.Add(CByte(B))
        Loop
        Return Encoding.ASCII.GetString(Bytes.ToArray())
    End Function

    Private Sub Responder(ByVal Fluxo As Stream, ByVal Situacao As String, ByVal Cabecalhos As String, ByVal Conteudo As String)
        Dim Corpo As Byte() = Encoding.UTF8.GetBytes(Conteudo)
        Dim Inicio As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 " & Situacao & vbCrLf & Cabecalhos &
            "Content-Type: text/xml; charset=utf-8" & vbCrLf & "Content-Length: " & Corpo.Length & vbCrLf &
            "Connection: close" & vbCrLf & vbCrLf)
        Fluxo.Write(Inicio, 0, Inicio.Length)
        Fluxo.Write(Corpo, 0, Corpo.Length)
        Fluxo.Flush()
    End Sub

    ''' <summary>
    ''' Takes the operation and its one string parameter from the SOAP body and wraps the
    ''' operation's answer as the string result, in the request's namespace.
    ''' </summary>
    Private Function ResponderSoap(ByVal Envelope As String) As String
        Dim Requisicao As New XmlDocument
        Requisicao.LoadXml(Envelope)
        Dim Corpo As XmlElement = CType(Requisicao.DocumentElement.GetElementsByTagName("Body", Requisicao.DocumentElement.NamespaceURI)(0), XmlElement)
        Dim Operacao As XmlElement = Corpo.ChildNodes.OfType(Of XmlElement)().First()
        Dim Mensagem As String = Operacao.ChildNodes.OfType(Of XmlElement)().First().InnerText
        Dim Resposta As String
        SyncLock Trava
            Select Case Operacao.LocalName
                Case "enviar" : Resposta = Enviar(Mensagem)
                Case "consultarLote" : Resposta = ConsultarLote(Mensagem)
                Case "consultarNFSeRps" : Resposta = ConsultarNFSeRps(Mensagem)
                Case "cancelar" : Resposta = Cancelar(Mensagem)
                Case Else : Throw New InvalidOperationException("Operação desconhecida: " & Operacao.LocalName)
            End Select
        End SyncLock
        Console.WriteLine(Operacao.LocalName & " -> " & Resposta)
        Dim Texto As New StringWriter
        Using Escritor As XmlWriter = XmlWriter.Create(Texto, New XmlWriterSettings With {.OmitXmlDeclaration = True})
            Escritor.WriteStartElement("soapenv", "Envelope", "http://schemas.xmlsoap.org/soap/envelope/")
            Escritor.WriteAttributeString("xmlns", "xsd", Nothing, "http://www.w3.org/2001/XMLSchema")
            Escritor.WriteAttributeString("xmlns", "xsi", Nothing, "http://www.w3.org/2001/XMLSchema-instance")
            Escritor.WriteStartElement("soapenv", "Body", "http://schemas.xmlsoap.org/soap/envelope/")
            Escritor.WriteStartElement("ns1", Operacao.LocalName & "Response", Operacao.NamespaceURI)
            Escritor.WriteAttributeString("soapenv", "encodingStyle", "http://schemas.xmlsoap.org/soap/envelope/", "http://schemas.xmlsoap.org/soap/encoding/")
            Escritor.WriteStartElement(Operacao.LocalName & "Return")
            Escritor.WriteAttributeString("xsi", "type", "http://www.w3.org/2001/XMLSchema-instance", "xsd:string")
            Escritor.WriteString(Resposta)
        End Using
        Return "<?xml version=""1.0"" encoding=""utf-8""?>" & Texto.ToString()
    End Function

    ''' <summary>
    ''' Checks the document's XML signature against the certificate in its KeyInfo.
    ''' </summary>
    Private Function AssinaturaValida(ByVal Documento As XmlDocument) As Boolean
        Dim Assinaturas As XmlNodeList = Documento.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)
        If Assinaturas.Count = 0 Then Return False
        Dim Assinado As New SignedXml(Documento)
        Assinado.LoadXml(CType(Assinaturas(0), XmlElement))
        For Each Clausula As Object In Assinado.KeyInfo
            If TypeOf Clausula Is KeyInfoX509Data AndAlso CType(Clausula, KeyInfoX509Data).Certificates.Count > 0 Then
                Return Assinado.CheckSignature(CType(CType(Clausula, KeyInfoX509Data).Certificates(0), X509Certificate2), True)
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The error answer for a malformed document or one whose signature doesn't check; Nothing
    ''' when the signed document loaded.
    ''' </summary>
    Private Function Recusa(ByVal Mensagem As String, ByVal Raiz As String, ByRef Documento As XmlDocument) As String
        Try
            Documento = Carregar(Mensagem)
        Catch Excecao As XmlException
            Return Erro(Raiz, "100", "XML mal formado: " & Excecao.Message)
        End Try
        If Not AssinaturaValida(Documento) Then Return Erro(Raiz, "101", "Assinatura digital ausente ou inválida.")
        Return Nothing
    End Function

    Private Function Carregar(ByVal Mensagem As String) As XmlDocument
        Dim Documento As New XmlDocument With {.PreserveWhitespace = True}
        Documento.LoadXml(Mensagem)
        Return Documento
    End Function

    Private Function Texto(ByVal Documento As XmlDocument, ByVal Caminho As String) As String
        Dim No As XmlNode = Documento.SelectSingleNode(Caminho)
        Return If(No Is Nothing, "", No.InnerText.Trim())
    End Function

    Private Function Retorno(ByVal Raiz As String, ByVal Conteudo As String) As String
        Return "<?xml version=""1.0"" encoding=""utf-8""?><" & Raiz & ">" & Conteudo & "</" & Raiz & ">"
    End Function

    Private Function Erro(ByVal Raiz As String, ByVal Codigo As String, ByVal Descricao As String) As String
        Return Retorno(Raiz, "<Sucesso>false</Sucesso><Erros><Erro><Codigo>" & Codigo & "</Codigo><Descricao>" & SecurityElement.Escape(Descricao) & "</Descricao></Erro></Erros>")
    End Function

    Private Function ListarNotas(ByVal Lista As IEnumerable(Of Nota)) As String
        Dim Saida As New StringBuilder("<Notas>")
        For Each Item As Nota In Lista
            Saida.Append("<Nota><NumeroNota>" & SecurityElement.Escape(Item.Numero) & "</NumeroNota><CodigoVerificacao>" & Item.CodigoVerificacao &
                         "</CodigoVerificacao><Situacao>" & If(Item.Cancelada, "C", "N") & "</Situacao></Nota>")
        Next
        Return Saida.Append("</Notas>").ToString()
    End Function

    ''' <summary>
    ''' A signed batch gets the next lot number; each RPS becomes the note numbered as the RPS
    ''' (NumeroRPS), with a verification code computed from that number.
    ''' </summary>
    Private Function Enviar(ByVal Mensagem As String) As String
        Dim Documento As XmlDocument = Nothing
        Dim Falha As String = Recusa(Mensagem, "RetornoEnvioLoteRPS", Documento)
        If Falha IsNot Nothing Then Return Falha
        Dim Rps As XmlNodeList = Documento.SelectNodes("/*/Lote/RPS")
        If Rps.Count = 0 Then Return Erro("RetornoEnvioLoteRPS", "102", "Lote sem RPS.")
        UltimoLote += 1
        Dim Lista As New List(Of Nota)
        For Each Item As XmlNode In Rps
            Dim Numero As String = Item.SelectSingleNode("NumeroRPS").InnerText.Trim()
            Dim Emitida As New Nota With {.Numero = Numero, .CodigoVerificacao = CodigoVerificacao(Numero)}
            Notas(Numero) = Emitida
            Lista.Add(Emitida)
        Next
        Lotes(CStr(UltimoLote)) = Lista
        Return Retorno("RetornoEnvioLoteRPS", "<Sucesso>true</Sucesso><NumeroLote>" & UltimoLote & "</NumeroLote><DataEnvioLote>" &
                       Date.Now.ToString("yyyy-MM-ddTHH:mm:ss") & "</DataEnvioLote>")
    End Function

    Private Function CodigoVerificacao(ByVal Numero As String) As String
        Using Resumo As SHA1 = SHA1.Create()
            Return BitConverter.ToString(Resumo.ComputeHash(Encoding.UTF8.GetBytes("nota:" & Numero))).Replace("-", "").Substring(0, 8)
        End Using
    End Function

    Private Function ConsultarLote(ByVal Mensagem As String) As String
        Dim Documento As XmlDocument = Carregar(Mensagem)
        Dim Numero As String = Texto(Documento, "/*/Cabecalho/NumeroLote")
        If Not Lotes.ContainsKey(Numero) Then Return Erro("RetornoConsultaLote", "200", "Lote " & Numero & " não encontrado.")
        Return Retorno("RetornoConsultaLote", "<Sucesso>true</Sucesso><NumeroLote>" & Numero & "</NumeroLote>" & ListarNotas(Lotes(Numero)))
    End Function

    Private Function ConsultarNFSeRps(ByVal Mensagem As String) As String
        Dim Documento As XmlDocument = Carregar(Mensagem)
        Dim Emitida As Nota = Procurar(Documento, "/*/Lote/NotaConsulta")
        If Emitida Is Nothing Then Return Erro("RetornoConsultaNFSeRPS", "300", "Nota não encontrada.")
        Return Retorno("RetornoConsultaNFSeRPS", "<Sucesso>true</Sucesso>" & ListarNotas({Emitida}))
    End Function

    Private Function Cancelar(ByVal Mensagem As String) As String
        Dim Documento As XmlDocument = Nothing
        Dim Falha As String = Recusa(Mensagem, "RetornoCancelamentoNFSe", Documento)
        If Falha IsNot Nothing Then Return Falha
        Dim Emitida As Nota = Procurar(Documento, "/*/Lote/Nota")
        If Emitida Is Nothing Then Return Erro("RetornoCancelamentoNFSe", "300", "Nota não encontrada.")
        If Emitida.Cancelada Then Return Erro("RetornoCancelamentoNFSe", "301", "Nota " & Emitida.Numero & " já cancelada.")
        Emitida.Cancelada = True
        Return Retorno("RetornoCancelamentoNFSe", "<Sucesso>true</Sucesso>" & ListarNotas({Emitida}))
    End Function

    ''' <summary>
    ''' The note named by NumeroNota whose CodigoVerificacao matches, or Nothing.
    ''' </summary>
    Private Function Procurar(ByVal Documento As XmlDocument, ByVal Caminho As String) As Nota
        Dim Numero As String = Texto(Documento, Caminho & "/NumeroNota")
        If Not Notas.ContainsKey(Numero) Then Return Nothing
        If Notas(Numero).CodigoVerificacao <> Texto(Documento, Caminho & "/CodigoVerificacao") Then Return Nothing
        Return Notas(Numero)
    End Function

End Module
