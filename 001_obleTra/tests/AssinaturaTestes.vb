Imports obleTra.obleTra

Public Class AssinaturaTestes

    <Fact>
    Public Sub Busca_Nome_X509_devolve_o_assunto_escolhido_ou_vazio_ao_cancelar()
        ' Dialogos must exist before the first call that opens a window, because its timer is what
        ' answers the picker and the message boxes; disposing it stops the timer.
        Using Respostas As New Dialogos
            Dim Metodos As obleTra_Metodos = Preparar("Envio", "101")
            ' With a subject set, the timer selects that entry in the picker and presses OK, so
            ' Busca_Nome_X509 returns the same subject text.
            Respostas.Certificado = Certificado
            Assert.Equal(Certificado, Metodos.Busca_Nome_X509())

            ' Nothing makes the timer press cmd_Cancelar, and the method then returns an empty
            ' string.
            Respostas.Certificado = Nothing
            Assert.Equal("", Metodos.Busca_Nome_X509())

            ' An expired certificate is neither offered nor found by its name.
            Using New Vencido
                ' A subject missing from the list gives IndexOf -1, so OK is pressed with nothing
                ' selected; the expected "" therefore shows that the expired certificate was not
                ' listed.
                Respostas.Certificado = Vencido.Assunto
                Assert.Equal("", Metodos.Busca_Nome_X509())
                Metodos.Set_Nome_Certificado(Vencido.Assunto)
                ' A failed lookup by name is expected to give a certificate object with a zero
                ' Handle rather than Nothing; a Nothing result would throw here.
                Assert.Equal(IntPtr.Zero, Metodos.Busca_X509().Handle)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Assinar_XML_assina_o_arquivo_com_o_certificado_nomeado_ou_escolhido()
        Using Respostas As New Dialogos
            Dim Metodos As obleTra_Metodos = Preparar("Envio", "102")
            ' There is no setter for the file to sign, so the test writes the module field
            ' directly and points it at the batch it generated.
            Variaveis.Ds_Path_Arquivo_XML = Gerar("102", Lote("102"))

            Dim Resultado As String = Metodos.Assinar_XML("Assinadas", 0)

            Assert.Empty(Respostas.Mensagens)
            Dim Documento As New XmlDocument
            Documento.Load(Assinado("Assinadas", "102"))
            ' The returned string must equal the OuterXml of the file written under
            ' NFSe/Assinadas, so the return value and the saved file agree.
            Assert.Equal(Documento.OuterXml, Resultado)
            ' The enveloped signature is expected as the last child of the root element.
            Dim Assinatura As XmlElement = CType(Documento.DocumentElement.LastChild, XmlElement)
            Assert.Equal("Signature", Assinatura.LocalName)
            Assert.True(Valida(Documento, Assinatura))

            File.Delete(Assinado("Assinadas", "102"))
            ' The file is deleted first so that the later File.Exists proves a new write; " " as
            ' the name makes the component open the picker, and the timer picks Certificado.
            Metodos.Set_Nome_Certificado(" ")
            Respostas.Certificado = Certificado
            Assert.Contains("<Signature", Metodos.Assinar_XML("Assinadas", 0))
            Assert.True(File.Exists(Assinado("Assinadas", "102")))
        End Using
    End Sub

    <Fact>
    Public Sub Assinar_XML_com_certificado_inexistente_devolve_vazio_e_nao_grava()
        Using Respostas As New Dialogos
            Dim Metodos As obleTra_Metodos = Preparar("Envio", "103")
            ' No certificate has this subject: the expected result is one message box, an empty
            ' return and no signed file.
            Metodos.Set_Nome_Certificado("CN=NINGUEM, O=Nenhuma, C=BR")
            Variaveis.Ds_Path_Arquivo_XML = Gerar("103", Lote("103"))

            Assert.Equal("", Metodos.Assinar_XML("Assinadas", 0))
            Assert.Single(Respostas.Mensagens)
            Assert.False(File.Exists(Assinado("Assinadas", "103")))
        End Using
    End Sub

    <Fact>
    Public Sub Assinar_Elementos_XML_assina_cada_elemento_pai_sobre_seu_ultimo_elemento()
        Using Respostas As New Dialogos
            Dim Metodos As obleTra_Metodos = Preparar("Envio", "104")
            Variaveis.Ds_Path_Arquivo_XML = Gerar("104", "<?xml version=""1.0"" encoding=""utf-8""?><Lote>" &
                "<RPS><Dados id=""a1"">1</Dados><Dados id=""a2"">2</Dados></RPS><RPS><Dados id=""b1"">3</Dados></RPS></Lote>")

            Dim Documento As New XmlDocument
            Documento.LoadXml(Metodos.Assinar_Elementos_XML("Assinadas", "RPS", "Dados", 0))

            Dim Referencias As New List(Of String)
            For Each Rps As XmlElement In Documento.GetElementsByTagName("RPS")
                Dim Assinaturas As XmlNodeList = Rps.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)
                Assert.Equal(1, Assinaturas.Count)
                Assert.True(Valida(Documento, CType(Assinaturas(0), XmlElement)))
                Referencias.Add(CType(Assinaturas(0), XmlElement).GetElementsByTagName("Reference", SignedXml.XmlDsigNamespaceUrl)(0).Attributes("URI").Value)
            Next
            ' Each RPS holds one signature, and it references the id of that RPS's last Dados
            ' element: #a2 in the first RPS, which has two, and #b1 in the second.
            Assert.Equal({"#a2", "#b1"}, Referencias)
            Assert.True(File.Exists(Assinado("Assinadas", "104")))
        End Using
    End Sub

End Class
