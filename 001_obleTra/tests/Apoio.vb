Imports System.Reflection
Imports obleTra.obleTra

' The component keeps module-level state and shared files: no test runs beside another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers, from a WinForms timer on the test's thread, the windows the component opens:
''' message boxes (their texts are kept), the "Motivo Cancelamento" prompt, the certificate
''' picker (Certificado Nothing cancels it) and the proxy password form.
''' </summary>
Public Class Dialogos
    Implements IDisposable

    Public ReadOnly Mensagens As New List(Of String)
    Public Motivo As String = ""
    Public Certificado As String = Nothing
    Public Usuario As String = ""
    Public Senha As String = ""
    Public SenhasPedidas As Integer = 0
    Private WithEvents Relogio As New Timer With {.Interval = 100}

    Public Sub New()
        Relogio.Start()
    End Sub

    Private Sub Responder(ByVal sender As Object, ByVal e As EventArgs) Handles Relogio.Tick
        For Each Janela As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not Janela.Visible Then Continue For
            If Janela.GetType().Name = "MessageBoxForm" Then
                Mensagens.Add(CStr(Janela.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Janela)))
                Janela.Close()
            ElseIf Janela.Text = "Motivo Cancelamento" Then
                Janela.Controls.OfType(Of TextBox)().First().Text = Motivo
                Janela.AcceptButton.PerformClick()
            ElseIf Janela.Name = "frm_Senha_Proxy" Then
                SenhasPedidas += 1
                Janela.Controls("txt_Usuario").Text = Usuario
                Janela.Controls("txt_Senha").Text = Senha
                CType(Janela.Controls("cmd_Confirmar"), Button).PerformClick()
            ElseIf Janela.Text = "Certificado(s) Digital(is) disponível(is)" Then
                Dim Lista As ListBox = CType(Janela.Controls("lst_Certificados"), ListBox)
                Lista.SelectedIndex = Lista.Items.IndexOf(If(Certificado, ""))
                CType(Janela.Controls(If(Certificado Is Nothing, "cmd_Cancelar", "cmd_OK")), Button).PerformClick()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Relogio.Stop()
        Relogio.Dispose()
    End Sub

End Class

''' <summary>
''' Starts the DSFNET stand-in (stubs/ServidorDSFNET) on a free port of 127.0.0.1, with the proxy
''' user "proxy" and password "segredo", and keeps the operations it received.
''' </summary>
Public Class Servidor
    Implements IDisposable

    Public ReadOnly Porta As Integer
    Private ReadOnly Processo As Process
    Private ReadOnly Saida As New Text.StringBuilder

    Public Sub New()
        Dim Livre As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Livre.Start()
        Porta = CType(Livre.LocalEndpoint, Net.IPEndPoint).Port
        Livre.Stop()
        Dim Inicio As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServidorDSFNET.exe") & """ " & Porta & " proxy segredo") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Processo = Process.Start(Inicio)
        AddHandler Processo.OutputDataReceived, Sub(s, e)
                                                     SyncLock Saida
                                                         Saida.AppendLine(e.Data)
                                                     End SyncLock
                                                 End Sub
        Processo.BeginOutputReadLine()
        Processo.BeginErrorReadLine()
        Do Until Recebido().Contains("ouvindo")
        Loop
    End Sub

    Public ReadOnly Property URL As String
        Get
            Return "http://127.0.0.1:" & Porta & "/WsNFe2/LoteRps.jws"
        End Get
    End Property

    ''' <summary>What the stand-in printed since the last call: one line per operation answered.</summary>
    Public Function Recebido() As String
        Threading.Thread.Sleep(200)
        SyncLock Saida
            Recebido = Saida.ToString()
            Saida.Clear()
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Processo.Kill()
    End Sub

End Class

''' <summary>
''' Keeps an expired certificate (2020 to 2021, key usage digitalSignature, no private key) in the
''' current user's MY store while it lives.
''' </summary>
Public Class Vencido
    Implements IDisposable

    Public Const Assunto As String = "CN=EMPRESA VENCIDA, O=Empresa Teste, C=BR"
    Private ReadOnly Certificado As New X509Certificate2(Convert.FromBase64String(
        "MIICBjCCAW+gAwIBAgIBATANBgkqhkiG9w0BAQsFADA/MQswCQYDVQQGEwJCUjEWMBQGA1UECgwNRW1wcmVzYSBUZXN0ZTEYMBYGA1UEAwwPRU1QUkVTQSBWRU5DSURBMB4XDTIwMDEwMTAwMDAwMFoXDTIxMDEwMTAwMDAwMFowPzELMAkGA1UEBhMCQlIxFjAUBgNVBAoMDUVtcHJlc2EgVGVzdGUxGDAWBgNVBAMMD0VNUFJFU0EgVkVOQ0lEQTCBnzANBgkqhkiG9w0BAQEFAAOBjQAwgYkCgYEA4YQ6gMWcDLRKlMdH94yIropiwJ9qPLCkDf984rgfXzljOewF/Jmmhc82gaYKJSBj8ljouAtICxetj4lw1YUNGK9zl5D6DVj2y5uPM3zk1iwiuKX88FEBE8l8kYSsRWKmpOuKD0IbJVSv4apdz2aZwTzLScwKdDT2ZXxs8axBUQUCAwEAAaMSMBAwDgYDVR0PAQH/BAQDAgeAMA0GCSqGSIb3DQEBCwUAA4GBALOZ/DPddx0x8zE9ipeWhBHt31kj26H/lvSs7vXLv8TzVryHn4/T6oZKWfvCwITHpIuib8Jnzm94YVjebnfRG6gDRDUOjiay8XguKDdi59nu2asZZmCZMEVN0pXapzLDxuEp7i3B1VB7lQMkBSxUGeKC2giQkqvbggCsof2Jjpp5"))

    Public Sub New()
        Using Store As X509Store = Abrir()
            Store.Add(Certificado)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Using Store As X509Store = Abrir()
            Store.Remove(Certificado)
        End Using
    End Sub

    Private Shared Function Abrir() As X509Store
        Abrir = New X509Store("MY", StoreLocation.CurrentUser)
        Abrir.Open(OpenFlags.ReadWrite)
    End Function

End Class

<CollectionDefinition("Servidor")>
Public Class ColecaoServidor
    Implements ICollectionFixture(Of Servidor)
End Class

''' <summary>
''' The host's (ERP's) part: sets the component up as the ERP does, and writes the batch the ERP
''' generates.
''' </summary>
Public Module Host

    Public Const Certificado As String = "CN=EMPRESA TESTE LTDA:12345678000199, O=Empresa Teste, C=BR"
    Public Const CNPJ As String = "12345678000199"
    Public ReadOnly Pasta As String = AppDomain.CurrentDomain.BaseDirectory

    Public Function Preparar(ByVal Servico As String, ByVal Documento As String, Optional ByVal URL As String = "", Optional ByVal Lote As String = "1", Optional ByVal Codigo As String = "") As obleTra_Metodos
        Dim Metodos As New obleTra_Metodos
        Metodos.Set_Software_NFSE("DSFNET")
        Metodos.Set_Servico(Servico)
        Metodos.Set_URL_Envio(URL)
        Metodos.Set_URL_Consulta(URL)
        Metodos.Set_URL_Cancelamento(URL)
        Metodos.Set_CNPJ(CNPJ)
        Metodos.Set_Nr_Documento(Documento)
        Metodos.Set_Nr_Lote_NFSe(Lote)
        Metodos.Set_Nr_Codigo_Verificacao_NFSe(Codigo)
        Metodos.Set_Codigo_Cidade_NFSE("6291")
        Metodos.Set_Nr_Inscricao_Municipal("123456")
        Metodos.Set_Nome_Certificado(Certificado)
        Return Metodos
    End Function

    ''' <summary>A DSFNET batch with one RPS per number, as the ERP writes it.</summary>
    Public Function Lote(ByVal ParamArray Numeros() As String) As String
        Dim Rps As String = String.Join("", Numeros.Select(Function(N) "<RPS id=""rps" & N & """><InscricaoMunicipalPrestador>123456</InscricaoMunicipalPrestador><NumeroRPS>" & N & "</NumeroRPS></RPS>"))
        Return "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf &
            "<ns1:ReqEnvioLoteRPS xmlns:ns1=""http://localhost:8080/WsNFe2/lote"" xmlns:tipos=""http://localhost:8080/WsNFe2/tp"">" &
            "<Cabecalho><CodCidade>6291</CodCidade><CPFCNPJRemetente>" & CNPJ & "</CPFCNPJRemetente><transacao>true</transacao><Versao>1</Versao></Cabecalho>" &
            "<Lote Id=""lote:1"">" & Rps & "</Lote></ns1:ReqEnvioLoteRPS>"
    End Function

    Public Function Gerar(ByVal Documento As String, ByVal Conteudo As String) As String
        Gerar = Path.Combine(Pasta, "NFSe", "Geradas", CNPJ & "_" & Documento & ".xml")
        File.WriteAllText(Gerar, Conteudo)
    End Function

    ''' <summary>The file that Assinar_XML and Assinar_Elementos_XML write under NFSe/Subpasta.</summary>
    Public Function Assinado(ByVal Subpasta As String, ByVal Documento As String) As String
        Return Path.Combine(Pasta, "NFSe", Subpasta, CNPJ & "_" & Documento & "_.xml")
    End Function

    ''' <summary>The text of the first element of that name in the XML, or Nothing.</summary>
    Public Function Valor(ByVal Xml As String, ByVal Elemento As String) As String
        Dim Documento As New XmlDocument
        Documento.LoadXml(Xml)
        Dim Achados As XmlNodeList = Documento.GetElementsByTagName(Elemento)
        Return If(Achados.Count = 0, Nothing, Achados(0).InnerText)
    End Function

    ''' <summary>Whether the Signature element checks against the certificate in its KeyInfo.</summary>
    Public Function Valida(ByVal Documento As XmlDocument, ByVal Assinatura As XmlElement) As Boolean
        Dim Verificador As New SignedXml(Documento)
        Verificador.LoadXml(Assinatura)
        Return Verificador.CheckSignature()
    End Function

End Module
