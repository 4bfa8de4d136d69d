' Prepares, signs, validates and sends NFS-e XML request files through a COM-visible class whose
' inputs live in instance fields filled by the Set_* methods. An XML_* builder writes a request
' under the NFSe folder and sets Ds_Path_Arquivo_XML. Assinar_XML signs that file with a
' certificate from the current user's MY store. A WS_* method then reads the signed copy back,
' sends it through nfse_DSFNET.LoteRpsService and passes the reply to Ler_XML_RetornoWS, which
' writes Nr_Lote_NFSe and Nr_Codigo_Verificacao_NFSe for the next builders to embed. Every branch
' keys on Ds_Software_NFSE, and only "DSFNET" reaches the service.
Imports System
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Schema
Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.Net
Imports System.Xml.Serialization

''' <summary>
''' Serves only as a container for the nested obleTra_Metodos class and the obleTra_Interface it
''' implements; it declares no members of its own.
''' </summary>
Public Class obleTra

    ''' <summary>
    ''' ClassInterfaceType.None exposes only obleTra_Interface to COM. Public members missing
    ''' from it, such as Busca_X509, Get_SHA1_Hash, Ler_XML_RetornoWS and the XML_* builders,
    ''' cannot be called by COM clients.
    ''' </summary>
    <ClassInterface(ClassInterfaceType.None)> _
    <Guid("A9BE68E9-2102-4344-B98E-D979302FF690")> _
    Public Class obleTra_Metodos
        Implements obleTra_Interface 'Interface com os métodos na COM

#Region "Variáveis Globais e Chamadas da COM"

        ''' <summary>
        ''' Shared, so one count serves every instance in the process; ValidationHandler is a Shared
        ''' handler and can reach only shared state. ValidaXml sets it back to zero before each run,
        ''' so the count always describes the latest validation.
        ''' </summary>
        Shared ErrorsCount As Integer = 0
        ''' <summary>
        ''' Collects one line per schema event in the form "Linha: n    Posição: m  -  message"
        ''' followed by a carriage return. ValidaXml clears it at the start and shows it in the
        ''' failure box at the end.
        ''' </summary>
        Shared ErrorMessage As String = ""
        '============================================================================================
        'DEFINIÇÃO DO CONSTRUTOR DA CLASSE DE MÉTDOS
        '============================================================================================
        Public Sub New()
            ' The constructor clears two reply fields, creates the main form that every later
            ' method writes status text into, and makes sure the eight working folders under NFSe
            ' next to the executable exist. Later methods write into Assinadas, Canceladas and
            ' Lotes without checking for the folder first, so those writes rely on this step. A
            ' failure here is only reported through Trata_Erros; the object is still created.
            Ds_XML_Retorno_Envio = ""
            Ds_XML_Retorno_Cancelamento = ""
            Try
                ' The form is created before the folder checks, so a folder failure in the same
                ' Try still leaves Formulario available to Inicializa_Metodo_NFSE and to the
                ' status label that the other methods update.
                Formulario = New frm_Principal
                'FORMULÁRIOS DA SOLUÇÃO A INSTANCIAR
                If Not IO.Directory.Exists(My.Application.Info.DirectoryPath & "\NFSe\Assinadas") Then
                    ' CreateDirectory also builds any missing parent, so on a fresh install this
                    ' first call creates the NFSe folder together with Assinadas.
                    IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\NFSe\Assinadas")
                End If
                If Not IO.Directory.Exists(My.Application.Info.DirectoryPath & "\NFSe\Canceladas") Then
                    IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\NFSe\Canceladas")
                End If
                If Not IO.Directory.Exists(My.Application.Info.DirectoryPath & "\NFSe\Distribuicao") Then
                    IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\NFSe\Distribuicao")
                End If
                If Not IO.Directory.Exists(My.Application.Info.DirectoryPath & "\NFSe\Enviadas") Then
                    IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\NFSe\Enviadas")
                End If
                If Not IO.Directory.Exists(My.Application.Info.DirectoryPath & "\NFSe\Geradas") Then
                    IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\NFSe\Geradas")
                End If
                If Not IO.Directory.Exists(My.Application.Info.DirectoryPath & "\NFSe\Inutilizadas") Then
                    IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\NFSe\Inutilizadas")
                End If
                If Not IO.Directory.Exists(My.Application.Info.DirectoryPath & "\NFSe\Lotes") Then
                    ' Lotes receives the copy of the signed batch that WS_Enviar makes and then
                    ' sends.
                    IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\NFSe\Lotes")
                End If
                If Not IO.Directory.Exists(My.Application.Info.DirectoryPath & "\NFSe\Validacao") Then
                    IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\NFSe\Validacao")
                End If
            Catch oException As Exception
                ' MethodBase.GetCurrentMethod().Name adds the runtime name of the running method
                ' (".ctor" for a constructor) to the message, the same pattern every catch in this
                ' class uses to show where a report came from.
                Trata_Erros(oException.Message & vbNewLine & "Natureza do Evento: " & MethodBase.GetCurrentMethod().Name, "")
            End Try
        End Sub

        '========================================================================================
        'DEFINIÇÃO DOS MÉTODOS PÚBLICOS QUE INICIALIZA OS FORMULÁRIOS
        '========================================================================================
        Public Sub Inicializa_Metodo_NFSE() Implements obleTra_Interface.Inicializa_Metodo_NFSE
            'FORMULÁRIOS
            Formulario.ShowDialog()  'NÃO DESTRUIR
        End Sub


#End Region

#Region "Apresentação dos Getters and Setters Configuração da NFS-e do Cliente"

        '========================================================================================
        'DEFINIÇÃO DOS GETTERS AND SETTER COMPLEMENTARES PARA OS MÉTODOS PÚBLICOS
        '========================================================================================
        Public Sub Set_Software_NFSE(ByVal _Ds_Software_NFSE As String) Implements obleTra_Interface.Set_Software_NFSE
            ' The value is stored before the folder step, and every Select in this class compares
            ' it with the exact upper-case texts using the default binary comparison, so "dsfnet"
            ' in lower case would match none of them and take each Case Else or empty path.
            Ds_Software_NFSE = _Ds_Software_NFSE
            ' Only a known module gets its schema folder; an unknown value is stored without any
            ' error here, and ValidaXml and the XML_* builders report it later as not configured.
            Select Case Ds_Software_NFSE
                Case Is = "FLY-NOTA"
                    If Not IO.Directory.Exists(My.Application.Info.DirectoryPath & "\NFSe\Schemas\FlyNota") Then
                        ' Windows paths ignore case, so this FlyNota folder is the same one
                        ' ValidaXml reads as "flynota".
                        IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\NFSe\Schemas\FlyNota")
                    End If
                Case Is = "BOA-NOTA"
                    If Not IO.Directory.Exists(My.Application.Info.DirectoryPath & "\NFSe\Schemas\BoaNota") Then
                        IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\NFSe\Schemas\BoaNota")
                    End If
                Case Is = "GINFES"
                    If Not IO.Directory.Exists(My.Application.Info.DirectoryPath & "\NFSe\Schemas\Ginfes") Then
                        IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\NFSe\Schemas\Ginfes")
                    End If
                Case Is = "ISSNET"
                    If Not IO.Directory.Exists(My.Application.Info.DirectoryPath & "\NFSe\Schemas\IssNet") Then
                        IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\NFSe\Schemas\IssNet")
                    End If
                Case Is = "NOTACONTROL"
                    If Not IO.Directory.Exists(My.Application.Info.DirectoryPath & "\NFSe\Schemas\NotaControl") Then
                        IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\NFSe\Schemas\NotaControl")
                    End If
                Case Is = "DSFNET"
                    If Not IO.Directory.Exists(My.Application.Info.DirectoryPath & "\NFSe\Schemas\DSFNET") Then
                        ' ValidaXml looks in this folder for ReqEnvioLoteRPS.xsd,
                        ' ReqConsultaLote.xsd and ReqCancelamentoNFSe.xsd; this method only
                        ' creates the folder and puts no schema files in it.
                        IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\NFSe\Schemas\DSFNET")
                    End If
            End Select
        End Sub

#End Region

#Region "Apresentação dos Getters and Setters da Integração da NFS-e"

        ''' <summary>
        ''' Returns Ds_XML_Assinado as stored; Assinar_XML and Assinar_Elementos_XML hand back their
        ''' signed text as return values and do not set this field.
        ''' </summary>
        Public Function Get_XML_Assinado() As String Implements obleTra_Interface.Get_XML_Assinado
            Get_XML_Assinado = Ds_XML_Assinado
        End Function

        ''' <summary>
        ''' The constructor sets Ds_XML_Retorno_Envio to an empty string, so before any other
        ''' assignment this returns "" rather than Nothing.
        ''' </summary>
        Public Function Get_XML_Retorno_Envio() As String Implements obleTra_Interface.Get_XML_Retorno_Envio
            Get_XML_Retorno_Envio = Ds_XML_Retorno_Envio
        End Function

        ''' <summary>
        ''' The constructor clears only the Envio and Cancelamento reply fields, not this one or the
        ''' lot reply below.
        ''' </summary>
        Public Function Get_XML_Retorno_Consulta_Situacao() As String Implements obleTra_Interface.Get_XML_Retorno_Consulta_Situacao
            Get_XML_Retorno_Consulta_Situacao = Ds_XML_Retorno_Consulta_Situacao
        End Function

        Public Function Get_XML_Retorno_Consulta_Lote() As String Implements obleTra_Interface.Get_XML_Retorno_Consulta_Lote
            Get_XML_Retorno_Consulta_Lote = Ds_XML_Retorno_Consulta_Lote
        End Function

        Public Function Get_XML_Retorno_Cancelamento() As String Implements obleTra_Interface.Get_XML_Retorno_Cancelamento
            Get_XML_Retorno_Cancelamento = Ds_XML_Retorno_Cancelamento
        End Function

        ''' <summary>
        ''' Nr_Documento forms half of every per-document file name, Nr_CNPJ &amp; "_" &amp;
        ''' Nr_Documento &amp; "_.xml", and becomes NumeroNota and the nota Id in the cancellation
        ''' and RPS query requests, so it must be set before signing, sending or building those.
        ''' </summary>
        Public Sub Set_Nr_Documento(ByVal _Nr_Documento As String) Implements obleTra_Interface.Set_Nr_Documento
            Nr_Documento = _Nr_Documento
        End Sub

        ''' <summary>
        ''' Nr_Lote_NFSe feeds NumeroLote and the "lote:" Id in the query and cancellation requests.
        ''' Ler_XML_RetornoWS overwrites it with the NumeroLote of an Envio reply, so a value set
        ''' here lasts only until the next parsed send reply.
        ''' </summary>
        Public Sub Set_Nr_Lote_NFSe(ByVal _Nr_Lote_NFSe As String) Implements obleTra_Interface.Set_Nr_Lote_NFSe
            Nr_Lote_NFSe = _Nr_Lote_NFSe
        End Sub

        ''' <summary>
        ''' Ler_XML_RetornoWS replaces this value with the CodigoVerificacao found in a
        ''' ConsultaSituacao reply; the cancellation and RPS query builders write whichever value is
        ''' current as CodigoVerificacao.
        ''' </summary>
        Public Sub Set_Nr_Codigo_Verificacao_NFSe(ByVal _Nr_Codigo_Verificacao_NFSe As String) Implements obleTra_Interface.Set_Nr_Codigo_Verificacao_NFSe
            Nr_Codigo_Verificacao_NFSe = _Nr_Codigo_Verificacao_NFSe
        End Sub

        Public Sub Set_Nr_Protocolo_NFSe(ByVal _Nr_Protocolo_NFSe As String) Implements obleTra_Interface.Set_Nr_Protocolo_NFSe
            Nr_Protocolo_NFSe = _Nr_Protocolo_NFSe
        End Sub

        ''' <summary>
        ''' Written as InscricaoMunicipalPrestador in the cancellation and RPS query requests.
        ''' </summary>
        Public Sub Set_Nr_Inscricao_Municipal(ByVal _Nr_Inscricao_Municipal As String) Implements obleTra_Interface.Set_Nr_Inscricao_Municipal
            Nr_Inscricao_Municipal = _Nr_Inscricao_Municipal
        End Sub

        ''' <summary>
        ''' Only the exact one-space text " " makes Busca_X509 and each WS_* method show the
        ''' certificate picker; any other text, an empty one included, goes to a search by subject
        ''' distinguished name.
        ''' </summary>
        Public Sub Set_Nome_Certificado(ByVal _Ds_Nome_Certificado As String) Implements obleTra_Interface.Set_Nome_Certificado
            Ds_Nome_Certificado = _Ds_Nome_Certificado
        End Sub

        ''' <summary>
        ''' The value may carry punctuation; the XML_* builders strip '.', '/' and '-' and store the
        ''' result back into Nr_CNPJ, so a file name built before a builder runs can differ from one
        ''' built after it for the same company.
        ''' </summary>
        Public Sub Set_CNPJ(ByVal _Nr_CNPJ As String) Implements obleTra_Interface.Set_CNPJ
            Nr_CNPJ = _Nr_CNPJ
        End Sub

        ''' <summary>
        ''' Ds_Servico selects the schema file in ValidaXml and the reply branch in
        ''' Ler_XML_RetornoWS; the values those methods test are "Envio", "ConsultaSituacao",
        ''' "ConsultaLote" and "Cancelamento".
        ''' </summary>
        Public Sub Set_Servico(ByVal _Ds_Servico As String) Implements obleTra_Interface.Set_Servico
            Ds_Servico = _Ds_Servico
        End Sub

        ''' <summary>
        ''' ValidaXml rebuilds Ds_Schema from the module and service and clears it afterwards, so a
        ''' path set here is not the one the validator reads.
        ''' </summary>
        Public Sub Set_Schema(ByVal _Ds_Schema As String) Implements obleTra_Interface.Set_Schema
            Ds_Schema = _Ds_Schema
        End Sub

        ''' <summary>
        ''' An empty URL makes WS_Enviar stop with a message before any proxy, certificate or
        ''' network work.
        ''' </summary>
        Public Sub Set_URL_Envio(ByVal _Ds_URL_Envio As String) Implements obleTra_Interface.Set_URL_Envio
            Ds_URL_Envio = _Ds_URL_Envio
        End Sub

        ''' <summary>
        ''' Shared by WS_Consulta_Lote_RPS, WS_Consulta_Situacao and WS_Consulta_Lote; an empty
        ''' value stops each of them with a message before the service is called.
        ''' </summary>
        Public Sub Set_URL_Consulta(ByVal _Ds_URL_Consulta As String) Implements obleTra_Interface.Set_URL_Consulta
            Ds_URL_Consulta = _Ds_URL_Consulta
        End Sub

        ''' <summary>
        ''' Read only by WS_Cancela, which sets it as the service address just before calling
        ''' cancelar.
        ''' </summary>
        Public Sub Set_URL_Cancelamento(ByVal _Ds_URL_Cancelamento As String) Implements obleTra_Interface.Set_URL_Cancelamento
            Ds_URL_Cancelamento = _Ds_URL_Cancelamento
        End Sub

        Public Sub Set_CPF_Responsavel(ByVal _Nr_CPF_Responsavel As String) Implements obleTra_Interface.Set_CPF_Responsavel
            Nr_CPF_Responsavel = _Nr_CPF_Responsavel
        End Sub

        Public Sub Set_Senha_NFSE(ByVal _Ds_Senha_NFSE As String) Implements obleTra_Interface.Set_Senha_NFSE
            Ds_Senha_NFSE = _Ds_Senha_NFSE
        End Sub

        ''' <summary>
        ''' Written as CodCidade in the header of every request the XML_* builders produce.
        ''' </summary>
        Public Sub Set_Codigo_Cidade_NFSE(ByVal _Ds_Codigo_Cidade_NFSE As String) Implements obleTra_Interface.Set_Codigo_Cidade_NFSE
            Ds_Codigo_Cidade_NFSE = _Ds_Codigo_Cidade_NFSE
        End Sub

        Public Sub Set_Nome_Cidade_NFSE(ByVal _Ds_Nome_Cidade_NFSE As String) Implements obleTra_Interface.Set_Nome_Cidade_NFSE
            Ds_Nome_Cidade_NFSE = _Ds_Nome_Cidade_NFSE
        End Sub

        Public Sub Set_IM_Filial(ByVal _Nr_IM_Filial As String) Implements obleTra_Interface.Set_IM_Filial
            Nr_IM_Filial = _Nr_IM_Filial
        End Sub

        Public Sub Set_Ambiente_NFSe(ByVal _Nr_Ambiente_NFSE As String) Implements obleTra_Interface.Set_Ambiente_NFSe
            Nr_Ambiente_NFSE = _Nr_Ambiente_NFSE
        End Sub


#End Region

#Region "Funções privadas e públicas complementares"


#End Region
#Region "Criptografado e Codificações da NFS-e"

        ''' <summary>
        ''' Returns the lowercase hex SHA-1 of the ASCII bytes of the text: the 20 hash bytes give
        ''' 40 characters, two per byte, so byte 10 becomes "0a" and 255 becomes "ff". ASCII
        ''' encoding turns each non-ASCII character into '?', so texts differing only in such
        ''' characters hash alike. On an exception the message goes to Trata_Erros and the function
        ''' returns Nothing, the default value of a String function.
        ''' </summary>
        Public Function Get_SHA1_Hash(ByVal strToHash As String) As String
            Try
                Dim sha1Obj As New System.Security.Cryptography.SHA1CryptoServiceProvider
                Dim bytesToHash() As Byte
                bytesToHash = System.Text.Encoding.ASCII.GetBytes(strToHash)
                bytesToHash = sha1Obj.ComputeHash(bytesToHash)
                Dim strResult As String = ""
                For Each b As Byte In bytesToHash
                    ' The "x2" format pads each byte to two digits; without the padding a byte
                    ' below 16 would add a single character and every later digit would shift.
                    strResult += b.ToString("x2")
                Next
                Return strResult
            Catch oException As Exception
                Trata_Erros(oException.Message & vbNewLine & "Natureza do Evento: " & MethodBase.GetCurrentMethod().Name, "")
            End Try
        End Function

        ''' <summary>
        ''' Hashes the UTF-8 bytes of Key with SHA-1 and returns them as Base64: 20 bytes make 28
        ''' characters, the last one a single '=' pad because 20 = 6 × 3 + 2. Unlike Get_SHA1_Hash,
        ''' non-ASCII characters keep their own bytes, and the output is Base64 rather than hex.
        ''' </summary>
        Private Function Get_SHA1_Hash_Base_64(ByVal Key As String) As String
            Dim SHA1obj As New SHA1CryptoServiceProvider
            Dim ComputeHash As Byte()
            Dim SHA1Ret As String


            ' The return value of ComputeHash is not kept; the Hash property of the same object
            ' holds the result of that last computation, and the next line reads it from there.
            SHA1obj.ComputeHash(System.Text.Encoding.UTF8.GetBytes(Key.ToCharArray))
            ComputeHash = SHA1obj.Hash

            SHA1Ret = Convert.ToBase64String(ComputeHash)

            Return SHA1Ret
        End Function

#End Region

#Region "Funções e Métodos Privados da NFS-e"


#End Region

#Region "Funções para Geração do Arquivo de Configuração SCHEMA XSD"


        '========================================================================================
        'DEFINIÇÃO DO EVENTO DO VALIDADOR XML
        '========================================================================================
        Public Shared Sub ValidationHandler(ByVal sender As Object, ByVal args As ValidationEventArgs)
            'TRATAMENTO DAS MENSAGENS DE ERRO
            ErrorMessage = ErrorMessage & "Linha: " & CStr(args.Exception.LineNumber) & "    Posição: " & CStr(args.Exception.LinePosition) & "  -  " & args.Message & vbCr
            ' Every event raised by the validator adds one, warnings as well as errors, and
            ' ValidaXml fails on any count above zero, so a schema warning rejects the file just
            ' as an error does.
            ErrorsCount += 1
        End Sub

        '========================================================================================
        'DEFINIÇÃO DO MÉTODO DE VALIDAÇÃO DE SCHEMA DA NFE COM XML
        '========================================================================================
        Public Function ValidaXml() As Boolean Implements obleTra_Interface.ValidaXml
            ' Validates the file at Ds_Path_Arquivo_XML against a schema chosen by module and
            ' service, returning True only when reading the whole document raised no validation
            ' event. The file is read into memory first and validated from that text, so the path
            ' must already be set, usually by an XML_* builder. Results are shown in message
            ' boxes, not returned; any exception also shows a box and gives False.
            Dim Ds_Namespace As String, _
                    fsXmlDocumento As StreamReader, _
                    Conteudo As String
            'PREPARA ARQUIVO
            Dim Reader As XmlTextReader = Nothing
            Dim Collection As XmlSchemaCollection = Nothing
            Dim Validator As XmlValidatingReader = Nothing
            'INICIALIZA VARIÁVEIS GLOBAIS DA VALIDAÇÃO
            Try
                ' DoEvents lets the form repaint the new status text before the blocking file and
                ' schema work starts; the same pair of lines precedes each long step in this
                ' class.
                Formulario.st_Status.Text = "Aguarde... Validando Schema Arquivo NFS-e."
                Windows.Forms.Application.DoEvents()
                ' The shared text and count are reset for each run, because the Shared handler
                ' only appends to them.
                ErrorMessage = ""
                ErrorsCount = 0
                '========================================================================================
                'DEFINIÇÃO DE ARQUIVOS PARA O VALIDADOR DO SCHEMA DA NFE
                '========================================================================================
                'CARREGA ARQUIVO XML
                fsXmlDocumento = IO.File.OpenText(Ds_Path_Arquivo_XML)
                Conteudo = fsXmlDocumento.ReadToEnd()
                fsXmlDocumento.Close()
                'INICIALIZA VARIÁVEIS PARA GERAÇÃO DO SCHEMA DE VALIDAÇÃO DA NFE
                Reader = Nothing
                Collection = Nothing
                Validator = Nothing
                Ds_Namespace = ""
                ' Ds_Schema now starts at the Schemas folder next to the executable and the two
                ' Selects add the rest. Example: module "DSFNET" with service "Envio" gives
                ' ...\NFSe\Schemas\dsfnet\ReqEnvioLoteRPS.xsd.
                Ds_Schema = My.Application.Info.DirectoryPath & "\NFSe\Schemas"
                ' For the five modules other than "DSFNET" the inner Selects assign nothing, so
                ' Ds_Namespace stays empty and their path ends in the module folder followed by
                ' "\.xsd".
                Select Case Ds_Software_NFSE
                    Case Is = "FLY-NOTA"
                        Select Case Ds_Servico
                            Case Is = "Envio"
                            Case Is = "ConsultaSituacao"
                            Case Is = "ConsultaLote"
                            Case Is = "Cancelamento"
                        End Select
                        Ds_Schema = Ds_Schema & "\flynota" & "\" & Ds_Namespace & ".xsd"
                    Case Is = "BOA-NOTA"
                        Select Case Ds_Servico
                            Case Is = "Envio"
                            Case Is = "ConsultaSituacao"
                            Case Is = "ConsultaLote"
                            Case Is = "Cancelamento"
                        End Select
                        Ds_Schema = Ds_Schema & "\boanota" & "\" & Ds_Namespace & ".xsd"
                    Case Is = "GINFES"
                        Select Case Ds_Servico
                            Case Is = "Envio"
                            Case Is = "ConsultaSituacao"
                            Case Is = "ConsultaLote"
                            Case Is = "Cancelamento"
                        End Select
                        Ds_Schema = Ds_Schema & "\ginfes" & "\" & Ds_Namespace & ".xsd"
                    Case Is = "ISSNET"
                        Select Case Ds_Servico
                            Case Is = "Envio"
                            Case Is = "ConsultaSituacao"
                            Case Is = "ConsultaLote"
                            Case Is = "Cancelamento"
                        End Select
                        Ds_Schema = Ds_Schema & "\issnet" & "\" & Ds_Namespace & ".xsd"
                    Case Is = "NOTACONTROL"
                        Select Case Ds_Servico
                            Case Is = "Envio"
                            Case Is = "ConsultaSituacao"
                            Case Is = "ConsultaLote"
                            Case Is = "Cancelamento"
                        End Select
                        Ds_Schema = Ds_Schema & "\notacontrol" & "\" & Ds_Namespace & ".xsd"
                    Case Is = "DSFNET"
                        Select Case Ds_Servico
                            Case Is = "Envio"
                                ' "ConsultaSituacao" and "ConsultaLote" both use
                                ' ReqConsultaLote.xsd, which fits the XML_Consulta builders
                                ' writing the same ReqConsultaLote root for both services.
                                Ds_Namespace = "ReqEnvioLoteRPS"
                            Case Is = "ConsultaSituacao"
                                Ds_Namespace = "ReqConsultaLote"
                            Case Is = "ConsultaLote"
                                Ds_Namespace = "ReqConsultaLote"
                            Case Is = "Cancelamento"
                                Ds_Namespace = "ReqCancelamentoNFSe"
                        End Select
                        Ds_Schema = Ds_Schema & "\dsfnet" & "\" & Ds_Namespace & ".xsd"
                    ' An unknown module returns False here before any schema is opened, so the
                    ' Finally block finds Reader still Nothing and closes nothing.
                    Case Else
                        MsgBox("Módulo de Recepção da NFS-e não Configurado no Cadastro da Filial!", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                        Return False
                End Select
                '========================================================================================
                'DEFINIÇÃO DO VALIDADOR E AS OPÇÕES DE VALIDAÇÃO
                '========================================================================================
                Reader = New XmlTextReader(Ds_Schema)
                ' The XmlTextReader is built on the schema file path; a missing file raises an
                ' exception that the catch below reports as a validation failure.
                Collection = New XmlSchemaCollection
                ' The second Select registers the schema under a namespace text fixed per module;
                ' "NOTACONTROL" uses the same text as "ISSNET".
                Select Case Ds_Software_NFSE
                    Case Is = "FLY-NOTA"
                        Collection.Add("http://www.betha.com.br/e-nota-contribuinte-ws", Reader)
                    Case Is = "BOA-NOTA"
                        Collection.Add("http://isscuritiba.curitiba.pr.gov.br/iss/nfse.xsd", Reader)
                    Case Is = "GINFES"
                        Collection.Add("http://www.ginfes.com.br/servico_enviar_lote_rps_envio_v03.xsd", Reader)
                    Case Is = "ISSNET"
                        Collection.Add("http://www.issnetonline.com.br/webserviceabrasf/vsd/servico_enviar_lote_rps_envio.xsd", Reader)
                    Case Is = "NOTACONTROL"
                        Collection.Add("http://www.issnetonline.com.br/webserviceabrasf/vsd/servico_enviar_lote_rps_envio.xsd", Reader)
                    Case Is = "DSFNET"
                        Collection.Add("http://localhost:8080/WsNFe2/lote", Reader)
                    Case Else
                        MsgBox("Módulo de Recepção da NFS-e não Configurado no Cadastro da Filial!", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                        Return False
                End Select
                'CARREGA O XML COM VALIDAÇÃO
                Validator = New XmlValidatingReader(Conteudo, XmlNodeType.Document, Nothing)
                ' XmlNodeType.Document tells the validating reader that the string holds a whole
                ' document, and the Nothing context supplies no base URI or name table; the
                ' collection then gives it the one schema for that namespace.
                Validator.Schemas.Add(Collection)
                ' Schema validation happens only as nodes are read, so the empty While loop below
                ' exists purely to drive Read to the end of the document.
                Validator.ValidationType = ValidationType.Schema
                ' The handler has to be attached before the first Read; without a handler the
                ' first validation error would be thrown as an exception instead of being
                ' collected.
                AddHandler Validator.ValidationEventHandler, _
                    AddressOf obleTra.obleTra_Metodos.ValidationHandler
                '========================================================================================
                'CARREGA AS "regras" PARA VALIDAÇÃO DO XML DA NFE
                '========================================================================================
                While Validator.Read
                End While
                '========================================================================================
                'ANALISE DE GERACAO DE LOG DE ERROS DE VALIDAÇÃO DO XML
                '========================================================================================
                Ds_Schema = String.Empty
                ' Ds_Schema was cleared just before this, so no later call sees the derived path;
                ' the validator is closed before the results are shown.
                Validator.Close()
                ' Example: two events give a box reading "TOTAL DE ERROS: 2" followed by both
                ' "Linha: …" lines, and the function returns False.
                If ErrorsCount > 0 Then
                    MsgBox("FALHA NA VALIDAÇÃO DA NFS-e" & Chr(13) & Chr(13) & Chr(13) & _
                           "TOTAL DE ERROS: " & ErrorsCount & Chr(13) & _
                           ErrorMessage, MsgBoxStyle.Critical, My.Application.Info.Title)
                    Return False
                End If
                Return True
            Catch oException As Exception
                MsgBox("FALHA NA VALIDAÇÃO DA NFS-e" & vbNewLine & "Descrição da Falha: " & oException.Message, MsgBoxStyle.Critical, My.Application.Info.Title)
                Return False
            Finally
                ' The schema file is released on every path.
                If Reader IsNot Nothing Then Reader.Close()
            End Try
        End Function

#End Region

#Region "Funções para os Certificados X509 e Assinatura do Arquivo XML Lote da NFS-e"

        '========================================================================================
        'DEFINIÇÃO DA FUNÇÃO PARA BUSCA DO CERTIFICADO X509
        '========================================================================================
        Public Function Busca_X509() As X509Certificate2
            ' Returns a certificate from the current user's MY store, picked by the user when
            ' Ds_Nome_Certificado is " " or found by subject distinguished name otherwise. When
            ' nothing is picked or found, or any exception occurs, it returns the new empty
            ' X509Certificate2 created here, so callers receive an object and never Nothing.
            Dim oX509 As New X509Certificate2, _
                Ar_Certificates As X509Certificate2Collection, _
                Ar_CertificatesV As X509Certificate2Collection, _
                Ar_CertificatesVP As X509Certificate2Collection, _
                Ar_SelectedCert As X509Certificate2Collection
            Try
                Formulario.st_Status.Text = "Aguarde... Buscando Arquivo Digital X509."
                Windows.Forms.Application.DoEvents()
                '========================================================================================
                'DEFINIÇÃO DO OBJETO DE CERTIFICADO X5009 DA NFE (ACESSO - File(Arquivo) - Add Remove Snap-in... - Certificate)
                '========================================================================================
                Dim store As New X509Store("MY", StoreLocation.CurrentUser)
                store.Open(OpenFlags.OpenExistingOnly) 'Open the X.509 certificate store.
                Ar_Certificates = New X509Certificate2Collection(store.Certificates)
                ' FindByTimeValid with Date.Now drops certificates that are expired or not yet
                ' valid; validOnly False means no chain or trust check is made at this point.
                Ar_CertificatesV = New X509Certificate2Collection(Ar_Certificates.Find(X509FindType.FindByTimeValid, Date.Now, False))
                ' The picker and the name search both use this list: the time-valid certificates
                ' whose key usage includes DigitalSignature.
                Ar_CertificatesVP = New X509Certificate2Collection(Ar_CertificatesV.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False))

                ' The test is an exact comparison with one space; two spaces or an empty string go
                ' to the name search.
                If Ds_Nome_Certificado = " " Then
                    ' SingleSelection returns at most one certificate; cancelling the dialog
                    ' returns an empty collection, which leaves the empty certificate in place.
                    Ar_SelectedCert = New X509Certificate2Collection(X509Certificate2UI.SelectFromCollection(Ar_CertificatesVP, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no aplicativo", X509SelectionFlag.SingleSelection))

                    If Ar_SelectedCert.Count = 0 Then '0: quer dizer que não achou certificado com issuer desejado
                        oX509.Reset()
                    Else
                        oX509 = Ar_SelectedCert.Item(0)
                    End If
                Else
                    ' FindBySubjectDistinguishedName needs the full distinguished name text rather
                    ' than a part of it, and when several certificates share that name the first
                    ' one is taken.
                    Dim certCollection2 As X509Certificate2Collection = _
                        New X509Certificate2Collection(Ar_CertificatesVP.Find(X509FindType.FindBySubjectDistinguishedName, Ds_Nome_Certificado, False))

                    If certCollection2.Count = 0 Then '0: quer dizer que não achou certificado com issuer desejado
                        oX509.Reset()
                    Else
                        oX509 = certCollection2.Item(0)
                    End If
                End If
                ' The store is closed and the status set back to "Pronto." on this normal path
                ' only.
                store.Close()
                Formulario.st_Status.Text = "Pronto."
                Return oX509
            Catch Exception As Exception
                ' Any exception, a failure to open the store included, returns the empty
                ' certificate without a message, so callers must notice the empty result
                ' themselves.
                Return oX509
            End Try
        End Function

        ''' <summary>
        ''' Always shows the picker over the time-valid signing certificates, whatever
        ''' Ds_Nome_Certificado holds, and returns the picked certificate's subject distinguished
        ''' name. That text has the form the name branch of Busca_X509 and the WS_* methods search
        ''' with, so it can be stored through Set_Nome_Certificado. It returns "" for no pick, and
        ''' on an exception it returns the exception message itself as the result.
        ''' </summary>
        Public Function Busca_Nome_X509() As String Implements obleTra_Interface.Busca_Nome_X509
            Dim oX509 As New X509Certificate2, _
                Ar_Certificates As X509Certificate2Collection, _
                Ar_CertificatesV As X509Certificate2Collection, _
                Ar_CertificatesVP As X509Certificate2Collection, _
                Ar_SelectedCert As X509Certificate2Collection
            Try
                Formulario.st_Status.Text = "Aguarde... Buscando Certificado Digital."
                Windows.Forms.Application.DoEvents()
                '========================================================================================
                'DEFINIÇÃO DO OBJETO DE CERTIFICADO X5009 DA NFE (ACESSO - File(Arquivo) - Add Remove Snap-in... - Certificate)
                '========================================================================================
                Dim store As New X509Store("MY", StoreLocation.CurrentUser)
                store.Open(OpenFlags.OpenExistingOnly) 'Open the X.509 certificate store.
                Ar_Certificates = store.Certificates

                Ar_CertificatesV = Ar_Certificates.Find(X509FindType.FindByTimeValid, Date.Now, False)

                Ar_CertificatesVP = Ar_CertificatesV.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False)
                Ar_SelectedCert = X509Certificate2UI.SelectFromCollection(Ar_CertificatesVP, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no aplicativo", X509SelectionFlag.SingleSelection)

                Formulario.st_Status.Text = "Pronto."
                Windows.Forms.Application.DoEvents()
                If Ar_SelectedCert.Count = 0 Then
                    oX509.Reset()
                    Busca_Nome_X509 = ""
                Else
                    oX509 = Ar_SelectedCert.Item(0)
                    ' SubjectName.Name gives the distinguished name as one string, the same form
                    ' FindBySubjectDistinguishedName compares against.
                    Busca_Nome_X509 = oX509.SubjectName.Name
                End If
            Catch Exception As Exception
                Return Exception.Message
            End Try
        End Function

        '========================================================================================
        'DEFINIÇÃO DA FUNÇÃO PARA ASSINATURA DO ARQUIVO XML LOTE GERADO PARA ENVIO DA NFS-e
        '========================================================================================
        Public Function Assinar_Elementos_XML(ByVal Ds_Diretorio_Assinadas As String, ByVal ParentElementName As String, ByVal ElementName As String, ByVal Cd_Referencia As Integer) As String Implements obleTra_Interface.Assinar_Elementos_XML
            ' Signs each ParentElementName element separately: inside each one it takes the last
            ' descendant named ElementName, references it by its id attribute and appends a
            ' Signature to that parent, so one document can carry several signatures. It reads
            ' Ds_Path_Arquivo_XML, writes the result to
            ' NFSe\<Ds_Diretorio_Assinadas>\<Nr_CNPJ>_<Nr_Documento>_.xml and returns the signed
            ' text, or "" after any message or error.
            Dim oX509 As New X509Certificate2, _
                fsXmlDocumento As StreamReader, _
                fsXmlAssinado As StreamWriter, _
                ConteudoXMLAssinar As String = "", _
                Id_XMLAssinar As String = "", _
                SubjetName As String
            Try
                '========================================================================================
                'CARREGAR ARQUIVO XML PARA SER ASSINADO
                '========================================================================================
                If Cd_Referencia = 0 Then
                    ' Cd_Referencia 0 and 1 load the same file and differ only in the message
                    ' text; any other value leaves the content empty, and the LoadXml below then
                    ' throws, so the method returns "" through the catch.
                    If Not IO.File.Exists(Ds_Path_Arquivo_XML) Then
                        MsgBox("Arquivo XML de Envio a ser Assinado [" & Ds_Path_Arquivo_XML & "] não existe.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                        Return ""
                    End If
                    fsXmlDocumento = IO.File.OpenText(Ds_Path_Arquivo_XML)
                    ConteudoXMLAssinar = fsXmlDocumento.ReadToEnd()
                    fsXmlDocumento.Close()
                End If
                '========================================================================================
                'CARREGAR ARQUIVO XML PARA SER ASSINADO
                '========================================================================================
                If Cd_Referencia = 1 Then
                    If Not IO.File.Exists(Ds_Path_Arquivo_XML) Then
                        MsgBox("Arquivo XML de Cancelamento a ser Assinado [" & Ds_Path_Arquivo_XML & "] não existe.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                        Return ""
                    End If
                    fsXmlDocumento = IO.File.OpenText(Ds_Path_Arquivo_XML)
                    ConteudoXMLAssinar = fsXmlDocumento.ReadToEnd()
                    fsXmlDocumento.Close()
                End If
                '========================================================================================
                'ANALISE E CARREGAR IDENTIFICADOR DO ARQUIVO XML
                '========================================================================================
                Select Case Ds_Software_NFSE
                    Case Is = "FLY-NOTA"
                        ' XML attribute names are case-sensitive, so the module decides between
                        ' "Id" and "id"; a module outside these six leaves Id_XMLAssinar empty,
                        ' GetNamedItem finds nothing and reading Value throws. "NOTACONTROL" and
                        ' "DSFNET" use "id" here but "nfd" and "Id" in Assinar_XML.
                        Id_XMLAssinar = "Id"
                    Case Is = "BOA-NOTA"
                        Id_XMLAssinar = "id"
                    Case Is = "GINFES"
                        Id_XMLAssinar = "Id"
                    Case Is = "ISSNET"
                        Id_XMLAssinar = "id"
                    Case Is = "NOTACONTROL"
                        Id_XMLAssinar = "id"
                    Case Is = "DSFNET"
                        Id_XMLAssinar = "id"
                End Select
                '========================================================================================
                'BUSCA DO ARQUIVO DIGITAL X509, SENHA E SUBJETNAME
                '========================================================================================
                oX509 = Busca_X509()
                ' Busca_X509 may show the picker, so signing can wait here on the user's choice.
                SubjetName = ""
                If IsDBNull(oX509) Then
                    Return ""
                End If
                SubjetName = oX509.Subject.ToString()
                '========================================================================================
                'VALIDA CERTIFICADO X509 PARA UTILIZAÇÃO
                '========================================================================================
                Dim store As New X509Store("MY", StoreLocation.CurrentUser)
                store.Open(OpenFlags.OpenExistingOnly)
                Dim Ar_Certificates = New X509Certificate2Collection(store.Certificates)
                ' The chosen certificate's subject is searched again in the whole MY store,
                ' without the time and key-usage filters Busca_X509 applied; no match stops
                ' signing with a message and an empty result.
                Dim Ar_SelectedCert = New X509Certificate2Collection(Ar_Certificates.Find(X509FindType.FindBySubjectDistinguishedName, SubjetName, False))
                If Ar_SelectedCert.Count = 0 Then '0: quer dizer que não achou certificado com issuer desejado
                    MsgBox("Problemas no certificado digital", MsgBoxStyle.Critical, My.Application.Info.Title)
                    Return ""
                End If

                '========================================================================================
                'PREPARA ARQUIVO XML A SER ASSINADO
                '========================================================================================
                Dim myDoc As New XmlDocument
                ' Mid is 1-based, so parsing starts at the 39th character of the file text and the
                ' first 38 characters are left out; Assinar_XML loads the whole text instead. Text
                ' shorter than 39 characters becomes an empty string, and LoadXml then throws into
                ' the catch.
                myDoc.LoadXml(Mid(ConteudoXMLAssinar, 39, Len(ConteudoXMLAssinar)))

                '========================================================================================
                'PREPARA OBJETO CERTIFICADO DIGITAL PARA ASSINATURA
                '========================================================================================
                Dim KeyInfo As New KeyInfo
                ' The private key is assigned to an RSACryptoServiceProvider variable, so the
                ' certificate must carry an accessible RSA key of that provider type; otherwise
                ' this line or ComputeSignature throws and the method returns "".
                Dim chavePrivada As RSACryptoServiceProvider = oX509.PrivateKey
                ' KeyInfoX509Data embeds the certificate in the signature's KeyInfo; the same
                ' KeyInfo object is reused for every signature made in the loop below.
                KeyInfo.AddClause(New KeyInfoX509Data(oX509))

                ' GetElementsByTagName matches the qualified name, prefix included, so a
                ' ParentElementName without the prefix the document uses finds nothing, no
                ' signature is added, and the unsigned document is still written and returned.
                For Each Node As XmlElement In myDoc.GetElementsByTagName(ParentElementName)
                    '========================================================================================
                    'PREENCHE OBJETOS DO XML PARA ASSINATURA DO CONTEÚDO
                    '========================================================================================
                    Dim Element As XmlElement = Node.GetElementsByTagName(ElementName).Item(Node.GetElementsByTagName(ElementName).Count - 1)
                    Dim Valor_Id As String = Element.Attributes.GetNamedItem(Id_XMLAssinar).Value
                    ' SignedXml resolves a "#value" reference by searching for attributes named
                    ' Id, id or ID, so the value read here is found again when the signature is
                    ' computed.
                    Dim sig As New SignedXml(Element)
                    sig.SigningKey = chavePrivada
                    sig.KeyInfo = KeyInfo
                    Dim rf As New Reference
                    ' Example: an element carrying id="lote:7" gives the reference Uri "#lote:7".
                    rf.Uri = "#" & Valor_Id
                    ' The enveloped transform leaves the Signature element out of the digest,
                    ' which is what allows it to be appended inside the signed content afterwards;
                    ' C14N without comments then fixes the exact text that is hashed.
                    rf.AddTransform(New XmlDsigEnvelopedSignatureTransform())
                    rf.AddTransform(New XmlDsigC14NTransform(False))
                    sig.AddReference(rf)
                    ' ComputeSignature digests the referenced element and signs it with the
                    ' private key; GetXml then returns the Signature in a separate document, which
                    ' is why the append below imports it first.
                    sig.ComputeSignature()
                    '========================================================================================
                    'ADICIONA A ASSINATURA AO CONTEUDO GERADO PARA ENVIO
                    '========================================================================================
                    Node.AppendChild(myDoc.ImportNode(sig.GetXml(), True))
                Next

                '========================================================================================
                'GRAVA CONTEUDO DA ASSINATURA DO NODO NO CONTEÚDO GERADO PARA ENVIO DO XML
                '========================================================================================
                If IO.File.Exists(My.Application.Info.DirectoryPath & "\NFSe\" & Ds_Diretorio_Assinadas & "\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml") Then
                    ' Any earlier signed file for the same CNPJ and document is replaced. The
                    ' folder under NFSe is the one given by Ds_Diretorio_Assinadas.
                    IO.File.Delete(My.Application.Info.DirectoryPath & "\NFSe\" & Ds_Diretorio_Assinadas & "\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml")
                End If
                ' The target folder must already exist; only the constructor creates folders, and
                ' only its eight fixed ones. Example: "Assinadas", Nr_CNPJ "12345678000199" and
                ' Nr_Documento "15" give ...\NFSe\Assinadas\12345678000199_15_.xml, the file
                ' WS_Enviar reads.
                fsXmlAssinado = IO.File.CreateText(My.Application.Info.DirectoryPath & "\NFSe\" & Ds_Diretorio_Assinadas & "\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml")
                ' CreateText writes UTF-8, and WriteLine adds a line break after the XML text; the
                ' returned string below has no such break.
                fsXmlAssinado.WriteLine(myDoc.OuterXml)
                fsXmlAssinado.Close()

                Return myDoc.OuterXml

            Catch Exception As Exception
                Trata_Erros(Exception.Message & vbNewLine & "Natureza do Evento: " & MethodBase.GetCurrentMethod().Name, "")
                Return ""
            End Try
        End Function

        '========================================================================================
        'DEFINIÇÃO DA FUNÇÃO PARA ASSINATURA DO ARQUIVO XML LOTE GERADO PARA ENVIO DA NFS-e
        '========================================================================================
        Public Function Assinar_XML(ByVal Ds_Diretorio_Assinadas As String, ByVal Cd_Referencia As Integer) As String Implements obleTra_Interface.Assinar_XML
            ' Puts one enveloped signature on the whole document: it finds the Elemento_Assinatura
            ' element inside Elemento_Raiz for the module and request kind, references it by its
            ' id and appends the Signature as the last child of the root. It reads
            ' Ds_Path_Arquivo_XML, writes
            ' NFSe\<Ds_Diretorio_Assinadas>\<Nr_CNPJ>_<Nr_Documento>_.xml and returns the signed
            ' text, or "" after any message or exception.
            Try
                '========================================================================================
                'VALIDA CERTIFICADO X509 PARA UTILIZAÇÃO
                '========================================================================================
                Dim oX509 As New X509Certificate2
                Dim ConteudoXMLAssinar As String = "", _
                    Elemento_Raiz As String = "", _
                    Elemento_Assinatura As String = "", _
                     Id_XMLAssinar As String = ""
                Dim fsXmlDocumento As StreamReader = Nothing
                Dim fsXmlAssinado As StreamWriter = Nothing
                '========================================================================================
                'CARREGAR ARQUIVO XML PARA SER ASSINADO
                '========================================================================================
                If Cd_Referencia = 0 Then
                    ' Cd_Referencia picks the element pair: 0 for a send batch, 1 for a
                    ' cancellation request. Any other value loads nothing, and LoadXml on the
                    ' empty text throws into the catch.
                    If Not IO.File.Exists(Ds_Path_Arquivo_XML) Then
                        MsgBox("Arquivo XML de Envio a ser Assinado [" & Ds_Path_Arquivo_XML & "] não existe.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                        Return ""
                    End If
                    fsXmlDocumento = IO.File.OpenText(Ds_Path_Arquivo_XML)
                    ConteudoXMLAssinar = fsXmlDocumento.ReadToEnd()
                    fsXmlDocumento.Close()
                    Select Case Ds_Software_NFSE
                        Case Is = "FLY-NOTA"
                            ' Example for a send batch: module "GINFES" looks for LoteRps inside
                            ' EnviarLoteRpsEnvio, while "DSFNET" looks for Lote inside
                            ' ReqEnvioLoteRPS.
                            Elemento_Raiz = "EnviarLoteRpsEnvio"
                            Elemento_Assinatura = "LoteRps"
                        Case Is = "BOA-NOTA"
                            Elemento_Raiz = "EnviarLoteRpsEnvio"
                            Elemento_Assinatura = "LoteRps"
                        Case Is = "GINFES"
                            Elemento_Raiz = "EnviarLoteRpsEnvio"
                            Elemento_Assinatura = "LoteRps"
                        Case Is = "ISSNET"
                            Elemento_Raiz = "EnviarLoteRpsEnvio"
                            Elemento_Assinatura = "LoteRps"
                        ' "NOTACONTROL" leaves both element names empty, so no root is found and
                        ' the reference Uri stays empty.
                        Case Is = "NOTACONTROL"
                        Case Is = "DSFNET"
                            Elemento_Raiz = "ReqEnvioLoteRPS"
                            Elemento_Assinatura = "Lote"
                    End Select
                End If
                '========================================================================================
                'CARREGAR ARQUIVO XML PARA SER ASSINADO
                '========================================================================================
                If Cd_Referencia = 1 Then
                    If Not IO.File.Exists(Ds_Path_Arquivo_XML) Then
                        MsgBox("Arquivo XML de Cancelamento a ser Assinado [" & Ds_Path_Arquivo_XML & "] não existe.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                        Return ""
                    End If
                    fsXmlDocumento = IO.File.OpenText(Ds_Path_Arquivo_XML)
                    ConteudoXMLAssinar = fsXmlDocumento.ReadToEnd()
                    fsXmlDocumento.Close()
                    Select Case Ds_Software_NFSE
                        Case Is = "FLY-NOTA"
                            ' For the first four modules a cancellation is signed on
                            ' InfPedidoCancelamento inside Pedido, the same pair for each of them.
                            Elemento_Raiz = "Pedido"
                            Elemento_Assinatura = "InfPedidoCancelamento"
                        Case Is = "BOA-NOTA"
                            Elemento_Raiz = "Pedido"
                            Elemento_Assinatura = "InfPedidoCancelamento"
                        Case Is = "GINFES"
                            Elemento_Raiz = "Pedido"
                            Elemento_Assinatura = "InfPedidoCancelamento"
                        Case Is = "ISSNET"
                            Elemento_Raiz = "Pedido"
                            Elemento_Assinatura = "InfPedidoCancelamento"
                        Case Is = "NOTACONTROL"
                        Case Is = "DSFNET"
                            Elemento_Raiz = "ReqCancelamentoNFSe "
                            Elemento_Assinatura = "Lote"
                    End Select
                End If
                '========================================================================================
                'ANALISE E CARREGAR IDENTIFICADOR DO ARQUIVO XML
                '========================================================================================
                Select Case Ds_Software_NFSE
                    Case Is = "FLY-NOTA"
                        Id_XMLAssinar = "Id"
                    Case Is = "BOA-NOTA"
                        Id_XMLAssinar = "id"
                    Case Is = "GINFES"
                        Id_XMLAssinar = "Id"
                    Case Is = "ISSNET"
                        Id_XMLAssinar = "id"
                    Case Is = "NOTACONTROL"
                        ' Id_XMLAssinar names the attribute read from the found element; its value
                        ' becomes the reference target.
                        Id_XMLAssinar = "nfd"
                    Case Is = "DSFNET"
                        Id_XMLAssinar = "Id"
                End Select
                '========================================================================================
                'BUSCA DO ARQUIVO DIGITAL X509, SENHA E SUBJETNAME
                '========================================================================================
                Formulario.st_Status.Text = "Aguarde... Assinando Arquivo XML."
                Windows.Forms.Application.DoEvents()
                ' The status text is set before Busca_X509, because that call may open the picker
                ' and leave the user waiting.
                oX509 = Busca_X509()
                Dim SubjetName = ""
                If IsDBNull(oX509) Then
                    Return ""
                End If
                SubjetName = oX509.Subject.ToString()
                '========================================================================================
                'VALIDA CERTIFICADO X509 PARA UTILIZAÇÃO
                '========================================================================================
                Dim store As New X509Store("MY", StoreLocation.CurrentUser)
                store.Open(OpenFlags.OpenExistingOnly)
                Dim Ar_Certificates = New X509Certificate2Collection(store.Certificates)
                ' As in Assinar_Elementos_XML, the subject is searched again in the whole store;
                ' no match ends signing with a message and "".
                Dim Ar_SelectedCert = New X509Certificate2Collection(Ar_Certificates.Find(X509FindType.FindBySubjectDistinguishedName, SubjetName, False))
                If Ar_SelectedCert.Count = 0 Then '0: quer dizer que não achou certificado com issuer desejado
                    MsgBox("Problemas no certificado digital", MsgBoxStyle.Critical, My.Application.Info.Title)
                    Return ""
                End If

                '========================================================================================
                'PREPARA ARQUIVO XML A SER ASSINADO
                '========================================================================================
                Dim myDoc As New XmlDocument
                Dim chavePrivada As RSACryptoServiceProvider
                Dim KeyInfo As New KeyInfo

                ' The whole file text is parsed here, declaration included.
                myDoc.LoadXml(ConteudoXMLAssinar)

                '========================================================================================
                'PREPARA OBJETO CERTIFICADO DIGITAL PARA ASSINATURA
                '========================================================================================
                chavePrivada = oX509.PrivateKey
                KeyInfo.AddClause(New KeyInfoX509Data(oX509))
                '========================================================================================
                'BUSCA POR ELEMENTO PARA ASSINATURA DO ARQUIVO
                '========================================================================================
                Dim sig As New SignedXml(myDoc)
                ' The SignedXml is bound to the whole document, so the reference below is resolved
                ' against all of myDoc and the signing key and KeyInfo apply to the single
                ' signature made.
                sig.SigningKey = chavePrivada
                sig.KeyInfo = KeyInfo

                Dim Ds_Elemento As String = ""
                ' When several Elemento_Raiz elements exist, each pass overwrites Ds_Elemento, so
                ' only the last one's id is referenced and one element is signed.
                For Each Node As XmlElement In myDoc.GetElementsByTagName(Elemento_Raiz)
                    '========================================================================================
                    'PREENCHE OBJETOS DO XML PARA ASSINATURA DO CONTEÚDO
                    '========================================================================================
                    Dim Element As XmlElement = Node.GetElementsByTagName(Elemento_Assinatura).Item(Node.GetElementsByTagName(Elemento_Assinatura).Count - 1)
                    Dim Valor_Id As String = Element.Attributes.GetNamedItem(Id_XMLAssinar).Value
                    Ds_Elemento = "#" & Valor_Id
                Next

                Dim rf As New Reference
                ' An empty Uri, left when no root element was found, refers to the whole document
                ' in XML signatures, so the signature then covers the entire document apart from
                ' itself.
                rf.Uri = Ds_Elemento
                rf.AddTransform(New XmlDsigEnvelopedSignatureTransform())
                rf.AddTransform(New XmlDsigC14NTransform(False))
                sig.AddReference(rf)
                sig.ComputeSignature()

                Dim xmlAssinatura As XmlElement
                xmlAssinatura = sig.GetXml()
                ' The Signature goes under the document element rather than inside the signed
                ' element as in Assinar_Elementos_XML; the enveloped transform keeps it out of the
                ' digest either way.
                myDoc.DocumentElement.AppendChild(myDoc.ImportNode(xmlAssinatura, True))

                '=======================================================================================
                'GRAVA CONTEUDO DA ASSINATURA DO NODO NO CONTEÚDO GERADO PARA ENVIO DO XML
                '========================================================================================
                If Cd_Referencia = 0 Then
                    ' Both branches write the same path pattern and differ only in the status
                    ' text; a Cd_Referencia other than 0 or 1 never reaches here, because LoadXml
                    ' failed earlier.
                    Formulario.st_Status.Text = "Aguarde... Gravando XML Assinado."
                    Windows.Forms.Application.DoEvents()
                    If IO.File.Exists(My.Application.Info.DirectoryPath & "\NFSe\" & Ds_Diretorio_Assinadas & "\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml") Then
                        IO.File.Delete(My.Application.Info.DirectoryPath & "\NFSe\" & Ds_Diretorio_Assinadas & "\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml")
                    End If
                    fsXmlAssinado = IO.File.CreateText(My.Application.Info.DirectoryPath & "\NFSe\" & Ds_Diretorio_Assinadas & "\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml")
                    fsXmlAssinado.WriteLine(myDoc.OuterXml)
                    fsXmlAssinado.Close()
                End If
                '========================================================================================
                'GRAVA CONTEUDO DA ASSINATURA DO NODO NO CONTEÚDO GERADO PARA ENVIO DO XML
                '========================================================================================
                If Cd_Referencia = 1 Then
                    Formulario.st_Status.Text = "Aguarde... Gravando XML de Cancelamento Assinado."
                    Windows.Forms.Application.DoEvents()
                    If IO.File.Exists(My.Application.Info.DirectoryPath & "\NFSe\" & Ds_Diretorio_Assinadas & "\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml") Then
                        IO.File.Delete(My.Application.Info.DirectoryPath & "\NFSe\" & Ds_Diretorio_Assinadas & "\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml")
                    End If
                    fsXmlAssinado = IO.File.CreateText(My.Application.Info.DirectoryPath & "\NFSe\" & Ds_Diretorio_Assinadas & "\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml")
                    fsXmlAssinado.WriteLine(myDoc.OuterXml)
                    fsXmlAssinado.Close()
                End If
                Formulario.st_Status.Text = "Pronto."
                Return myDoc.OuterXml
            Catch Exception As Exception
                Trata_Erros(Exception.Message & vbNewLine & "Natureza do Evento: " & MethodBase.GetCurrentMethod().Name, "")
                Return ""
            End Try
        End Function


#End Region

#Region "Funções para Integração com NFS-e Remoto"

        '========================================================================================
        'DEFINIÇÃO DA FUNÇÃO PARA ENVIO DA NFS-E REMOTO DO ARQUIVO XML
        '========================================================================================
        Public Function WS_Enviar() As String Implements obleTra_Interface.WS_Enviar
            ' Sends NFSe\Assinadas\<Nr_CNPJ>_<Nr_Documento>_.xml, so a signing call with
            ' "Assinadas" and the same Nr_CNPJ and Nr_Documento must come first. It copies the
            ' text to NFSe\Lotes, reads it back, sets a proxy from the user's Internet settings
            ' when one is on, selects a certificate like Busca_X509 and, for "DSFNET", calls
            ' enviar at Ds_URL_Envio. The reply comes back through Ler_XML_RetornoWS; other
            ' modules return "". Exceptions before the Try reach the caller.
            Dim oX509 As New X509Certificate2, _
                    fsXmlDocumento As StreamReader, _
                    fsXmlAssinado As StreamWriter, _
                    ConteudoXMLAssinar As String = "", _
                    Ds_Resposta_WS As String = ""
            ' The service object is created for every module, but only the "DSFNET" branches give
            ' it a proxy, a certificate and an address and then call it.
            Dim oDSF As New nfse_DSFNET.LoteRpsService
            '========================================================================================
            '1- CARREGAR ARQUIVO XML ASSINADO PARA SER ENVIADO
            '========================================================================================
            If Not IO.File.Exists(My.Application.Info.DirectoryPath & "\NFSe\Assinadas\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml") Then
                MsgBox("Arquivo [ XML Assinado ] para Envio da NFSe não existe.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                Return ""
            End If
            Formulario.st_Status.Text = "Aguarde... Verificando XML Assinado."
            Windows.Forms.Application.DoEvents()
            '========================================================================================
            'CARREGAR ARQUIVO XML STRINGDOCUMENT
            '========================================================================================
            fsXmlDocumento = IO.File.OpenText(My.Application.Info.DirectoryPath & "\NFSe\Assinadas\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml")
            ConteudoXMLAssinar = fsXmlDocumento.ReadToEnd()
            fsXmlDocumento.Close()
            '========================================================================================
            'GRAVA ARQUIVO XML PARA ENVIO
            '========================================================================================
            Formulario.st_Status.Text = "Aguarde... Gerando Arquivo Lote."
            Windows.Forms.Application.DoEvents()
            ' The Lotes copy replaces any earlier one for the same CNPJ and document, and it is
            ' this copy, read back below, whose text is sent.
            If IO.File.Exists(My.Application.Info.DirectoryPath & "\NFSe\Lotes\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml") Then
                IO.File.Delete(My.Application.Info.DirectoryPath & "\NFSe\Lotes\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml")
            End If
            ' A StreamWriter opened on a path writes UTF-8 without a byte order mark, and Write
            ' adds no line break, so the copy holds exactly the text just read.
            fsXmlAssinado = New StreamWriter(My.Application.Info.DirectoryPath & "\NFSe\Lotes\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml")
            fsXmlAssinado.Write(ConteudoXMLAssinar)
            fsXmlAssinado.Close()
            '========================================================================================
            '2- VERIFICAÇÃO DE CONSISTÊNCIA DO ARQUIVO DE ENVIO
            '========================================================================================
            If Not IO.File.Exists(My.Application.Info.DirectoryPath & "\NFSe\Lotes\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml") Then
                MsgBox("Arquivo [ XML Assinado ] para Envio da NFSe não existe.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                Return ""
            End If
            Formulario.st_Status.Text = "Aguarde... Carregando Dados do Lote XML."
            Windows.Forms.Application.DoEvents()
            '========================================================================================
            'CARREGAR ARQUIVO XML STRINGDOCUMENT
            '========================================================================================
            fsXmlDocumento = IO.File.OpenText(My.Application.Info.DirectoryPath & "\NFSe\Lotes\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml")
            ConteudoXMLAssinar = fsXmlDocumento.ReadToEnd()
            fsXmlDocumento.Close()
            '========================================================================================
            'CONFERE CONTEÚDO DO XML
            '========================================================================================
            If Len(ConteudoXMLAssinar) <= 0 Then
                ' The text of an empty file has length 0, so an empty signed file stops the send
                ' here with a message.
                MsgBox("Arquivo [ XML de Dados ] para Envio da NFSe sem Informação.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                Return ""
            End If

            ' The URL check comes after the Lotes copy, so a missing URL still leaves the copy on
            ' disk.
            If Ds_URL_Envio = "" Then
                MsgBox("URL NFS-e Não Disponível para Envio!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                Return ""
            End If

            'PARA QUAIS APLICAÇÕES VAMOS ENVIAR
            Dim oReg As Microsoft.Win32.RegistryKey
            ' OpenSubKey with False opens the current user's Internet settings read-only;
            ' ProxyEnable equal to 1 means the system proxy is switched on for this user.
            oReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings", False)
            If oReg.GetValue("ProxyEnable") = 1 Then
                Dim strProxy As String, aProxy As String()
                Dim strServer As String, iPort As Integer
                ' ProxyServer text of the form name:port splits on ':' into two parts, so a value
                ' ending in ":3128" gives iPort 3128. A value with no port has only one part,
                ' aProxy(1) throws, and since this is outside the Try the exception reaches the
                ' caller.
                strProxy = oReg.GetValue("ProxyServer")
                aProxy = Split(strProxy, ":")
                strServer = aProxy(0)
                iPort = CType(aProxy(1), Integer)
                'Obtendo credencial caso servidor proxy exija autenticação.
                Formulario_Proxy = New frm_Senha_Proxy
                ' The credentials dialog opens on every send while the proxy is on, and whatever
                ' text is in its user and password boxes when it closes becomes the proxy
                ' credential, with an empty domain.
                Formulario_Proxy.ShowDialog()
                Dim cred As NetworkCredential = New NetworkCredential(Formulario_Proxy.txt_Usuario.Text, Formulario_Proxy.txt_Senha.Text, "")
                'Setando dados do servidor proxy e credenciais.
                Dim ProxyNecessario As WebProxy = New WebProxy(strServer, iPort)
                ProxyNecessario.Credentials = cred
                Select Case Ds_Software_NFSE
                    Case Is = "FLY-NOTA"
                    Case Is = "BOA-NOTA"
                    Case Is = "GINFES"
                    Case Is = "ISSNET"
                    Case Is = "NOTACONTROL"
                    Case Is = "DSFNET"
                        ' Only the "DSFNET" service object receives the proxy; for the other
                        ' modules the proxy is built and not used.
                        oDSF.Proxy = ProxyNecessario
                End Select
            End If
            Try
                Formulario.st_Status.Text = "Aguarde... WebService de Envio NF-e."
                Windows.Forms.Application.DoEvents()
                '========================================================================================
                'SELECIONA O CERTIFICADO DIGITAL
                '========================================================================================
                Dim store As New X509Store("MY", StoreLocation.CurrentUser)
                ' These lines repeat the store search of Busca_X509 inline rather than calling it,
                ' and each WS_* method has its own copy, so a change to certificate selection must
                ' be made in every one of them.
                store.Open(OpenFlags.OpenExistingOnly)
                Dim Ar_Certificates = New X509Certificate2Collection(store.Certificates)
                Dim Ar_CertificatesV = New X509Certificate2Collection(Ar_Certificates.Find(X509FindType.FindByTimeValid, Date.Now, False))
                Dim Ar_CertificatesVP = New X509Certificate2Collection(Ar_CertificatesV.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False))
                If Ds_Nome_Certificado = " " Then
                    Dim collection = X509Certificate2UI.SelectFromCollection(Ar_CertificatesVP, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no aplicativo", X509SelectionFlag.SingleSelection)
                    ' With no selection a message is shown and the result stays "", since the
                    ' service is called only in the branch where a certificate exists.
                    If collection.Count = 0 Then '0: quer dizer que não achou certificado com issuer desejado
                        MsgBox("Nenhum Certificado Selecionado.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                        oX509.Reset()
                    Else
                        oX509 = collection.Item(0)
                        Select Case Ds_Software_NFSE
                            Case Is = "FLY-NOTA"
                            Case Is = "BOA-NOTA"
                            Case Is = "GINFES"
                            Case Is = "ISSNET"
                            Case Is = "NOTACONTROL"
                            Case Is = "DSFNET"
                                ' The certificate goes into ClientCertificates for the TLS
                                ' connection, and Url is set just before the call so the request
                                ' goes to the configured address.
                                oDSF.ClientCertificates.Add(oX509)
                                oDSF.Url = Ds_URL_Envio
                                ' The raw reply goes through Ler_XML_RetornoWS, which saves and
                                ' parses it and returns the same text, or "" if saving or parsing
                                ' failed.
                                Ds_Resposta_WS = Ler_XML_RetornoWS(oDSF.enviar(ConteudoXMLAssinar))
                        End Select
                    End If
                Else
                    Dim certCollection2 As X509Certificate2Collection = _
                        Ar_CertificatesVP.Find(X509FindType.FindBySubjectDistinguishedName, Ds_Nome_Certificado, False)
                    If certCollection2.Count = 0 Then '0: quer dizer que não achou certificado com issuer desejado
                        MsgBox("Nenhum certificado válido foi encontrado com o " & _
                                "Ds_Nome_Certificado informado: " & Ds_Nome_Certificado & " Atenção", _
                                MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                        oX509.Reset()
                    Else
                        oX509 = certCollection2.Item(0)
                        Select Case Ds_Software_NFSE
                            Case Is = "FLY-NOTA"
                            Case Is = "BOA-NOTA"
                            Case Is = "GINFES"
                            Case Is = "ISSNET"
                            Case Is = "NOTACONTROL"
                            Case Is = "DSFNET"
                                oDSF.ClientCertificates.Add(oX509)
                                oDSF.Url = Ds_URL_Envio
                                Ds_Resposta_WS = Ler_XML_RetornoWS(oDSF.enviar(ConteudoXMLAssinar))
                        End Select
                    End If
                    store.Close()
                End If
                Formulario.st_Status.Text = "Pronto."
                WS_Enviar = Ds_Resposta_WS
            Catch Exception As Exception
                Try
                    ' fsXmlAssinado was already closed before the Try; closing it again is wrapped
                    ' so that any error from it is ignored and the original exception is the one
                    ' reported.
                    fsXmlAssinado.Close()
                Catch Exception_Arquivo As Exception
                End Try
                Trata_Erros(Exception.Message & vbNewLine & "Natureza do Evento: " & MethodBase.GetCurrentMethod().Name, "")
                WS_Enviar = ""
            End Try
        End Function

        ''' <summary>
        ''' Sends NFSe\consSitNFSe.xml, the file the XML_Consulta_* builders write, to
        ''' consultarNFSeRps at Ds_URL_Consulta, with the same proxy and certificate steps as
        ''' WS_Enviar. Nothing on this path signs the file; it goes out as the builder wrote it. All
        ''' three query methods read this one file, so the builder run most recently decides which
        ''' request goes out, and XML_Consulta_NFSE_Lote_RPS must be the last one before this call.
        ''' </summary>
        Public Function WS_Consulta_Lote_RPS() As String Implements obleTra_Interface.WS_Consulta_Lote_RPS
            Dim oX509 As New X509Certificate2, _
                    fsXmlDocumento As StreamReader, _
                    fsXmlAssinado As StreamWriter, _
                    ConteudoXMLAssinar As String = "", _
                    Ds_Resposta_WS As String = ""
            Dim oDSF As New nfse_DSFNET.LoteRpsService
            '========================================================================================
            '1- CARREGAR ARQUIVO XML ASSINADO PARA SER ENVIADO
            '========================================================================================
            If Not IO.File.Exists(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml") Then
                MsgBox("Arquivo [ XML Assinado ] para Envio da NFSe não existe.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                Return ""
            End If
            Formulario.st_Status.Text = "Aguarde... Verificando XML Assinado."
            Windows.Forms.Application.DoEvents()
            '========================================================================================
            'CARREGAR ARQUIVO XML STRINGDOCUMENT
            '========================================================================================
            fsXmlDocumento = IO.File.OpenText(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml")
            ConteudoXMLAssinar = fsXmlDocumento.ReadToEnd()
            fsXmlDocumento.Close()
            '========================================================================================
            'GRAVA ARQUIVO XML PARA ENVIO
            '========================================================================================
            Formulario.st_Status.Text = "Aguarde... Gerando Arquivo Lote."
            Windows.Forms.Application.DoEvents()
            ' The file is deleted and rewritten with the text just read, so its content is
            ' unchanged but it is recreated as UTF-8 without a byte order mark.
            If IO.File.Exists(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml") Then
                IO.File.Delete(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml")
            End If
            fsXmlAssinado = New StreamWriter(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml")
            fsXmlAssinado.Write(ConteudoXMLAssinar)
            fsXmlAssinado.Close()
            '========================================================================================
            '2- VERIFICAÇÃO DE CONSISTÊNCIA DO ARQUIVO DE ENVIO
            '========================================================================================
            If Not IO.File.Exists(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml") Then
                MsgBox("Arquivo [ XML Assinado ] para Envio da NFSe não existe.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                Return ""
            End If
            Formulario.st_Status.Text = "Aguarde... Carregando Dados do Lote XML."
            Windows.Forms.Application.DoEvents()
            '========================================================================================
            'CARREGAR ARQUIVO XML STRINGDOCUMENT
            '========================================================================================
            fsXmlDocumento = IO.File.OpenText(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml")
            ConteudoXMLAssinar = fsXmlDocumento.ReadToEnd()
            fsXmlDocumento.Close()
            '========================================================================================
            'CONFERE CONTEÚDO DO XML
            '========================================================================================
            If Len(ConteudoXMLAssinar) <= 0 Then
                MsgBox("Arquivo [ XML de Dados ] para Envio da NFSe sem Informação.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                Return ""
            End If
            ' The consultation URL is shared with the other two query methods.
            If Ds_URL_Consulta = "" Then
                MsgBox("URL NFS-e Não Disponível para Envio!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                Return ""
            End If
            'PARA QUAIS APLICAÇÕES VAMOS ENVIAR
            Dim oReg As Microsoft.Win32.RegistryKey
            oReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings", False)
            If oReg.GetValue("ProxyEnable") = 1 Then
                Dim strProxy As String, aProxy As String()
                Dim strServer As String, iPort As Integer
                strProxy = oReg.GetValue("ProxyServer")
                aProxy = Split(strProxy, ":")
                strServer = aProxy(0)
                iPort = CType(aProxy(1), Integer)
                'Obtendo credencial caso servidor proxy exija autenticação.
                Formulario_Proxy = New frm_Senha_Proxy
                Formulario_Proxy.ShowDialog()
                Dim cred As NetworkCredential = New NetworkCredential(Formulario_Proxy.txt_Usuario.Text, Formulario_Proxy.txt_Senha.Text, "")
                'Setando dados do servidor proxy e credenciais.
                Dim ProxyNecessario As WebProxy = New WebProxy(strServer, iPort)
                ProxyNecessario.Credentials = cred
                Select Case Ds_Software_NFSE
                    Case Is = "FLY-NOTA"
                    Case Is = "BOA-NOTA"
                    Case Is = "GINFES"
                    Case Is = "ISSNET"
                    Case Is = "NOTACONTROL"
                    Case Is = "DSFNET"
                        oDSF.Proxy = ProxyNecessario
                End Select
            End If
            Try
                Formulario.st_Status.Text = "Aguarde... WebService de Envio NF-e."
                Windows.Forms.Application.DoEvents()
                '========================================================================================
                'SELECIONA O CERTIFICADO DIGITAL
                '========================================================================================
                Dim store As New X509Store("MY", StoreLocation.CurrentUser)
                store.Open(OpenFlags.OpenExistingOnly)
                Dim Ar_Certificates = New X509Certificate2Collection(store.Certificates)
                Dim Ar_CertificatesV = New X509Certificate2Collection(Ar_Certificates.Find(X509FindType.FindByTimeValid, Date.Now, False))
                Dim Ar_CertificatesVP = New X509Certificate2Collection(Ar_CertificatesV.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False))
                If Ds_Nome_Certificado = " " Then
                    Dim collection = X509Certificate2UI.SelectFromCollection(Ar_CertificatesVP, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no aplicativo", X509SelectionFlag.SingleSelection)
                    If collection.Count = 0 Then '0: quer dizer que não achou certificado com issuer desejado
                        MsgBox("Nenhum Certificado Selecionado.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                        oX509.Reset()
                    Else
                        oX509 = collection.Item(0)
                        Select Case Ds_Software_NFSE
                            Case Is = "FLY-NOTA"
                            Case Is = "BOA-NOTA"
                            Case Is = "GINFES"
                            Case Is = "ISSNET"
                            Case Is = "NOTACONTROL"
                            Case Is = "DSFNET"
                                oDSF.ClientCertificates.Add(oX509)
                                oDSF.Url = Ds_URL_Consulta
                                ' consultarNFSeRps is what sets this method apart from
                                ' WS_Consulta_Situacao and WS_Consulta_Lote, which both call
                                ' consultarLote.
                                Ds_Resposta_WS = Ler_XML_RetornoWS(oDSF.consultarNFSeRps(ConteudoXMLAssinar))
                        End Select
                    End If
                Else
                    Dim certCollection2 As X509Certificate2Collection = _
                        Ar_CertificatesVP.Find(X509FindType.FindBySubjectDistinguishedName, Ds_Nome_Certificado, False)
                    If certCollection2.Count = 0 Then '0: quer dizer que não achou certificado com issuer desejado
                        MsgBox("Nenhum certificado válido foi encontrado com o " & _
                                "Ds_Nome_Certificado informado: " & Ds_Nome_Certificado & " Atenção", _
                                MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                        oX509.Reset()
                    Else
                        oX509 = certCollection2.Item(0)
                        Select Case Ds_Software_NFSE
                            Case Is = "FLY-NOTA"
                            Case Is = "BOA-NOTA"
                            Case Is = "GINFES"
                            Case Is = "ISSNET"
                            Case Is = "NOTACONTROL"
                            Case Is = "DSFNET"
                                oDSF.ClientCertificates.Add(oX509)
                                oDSF.Url = Ds_URL_Consulta
                                Ds_Resposta_WS = Ler_XML_RetornoWS(oDSF.consultarNFSeRps(ConteudoXMLAssinar))
                        End Select
                    End If
                    store.Close()
                End If
                Formulario.st_Status.Text = "Pronto."
                WS_Consulta_Lote_RPS = Ds_Resposta_WS
            Catch Exception As Exception
                Try
                    ' If closing the writer fails, the method returns "" at once and the original
                    ' exception is not passed to Trata_Erros.
                    fsXmlAssinado.Close()
                Catch Exception_Arquivo As Exception
                    WS_Consulta_Lote_RPS = ""
                    Exit Function
                End Try
                Trata_Erros(Exception.Message & vbNewLine & "Natureza do Evento: " & MethodBase.GetCurrentMethod().Name, "")
                WS_Consulta_Lote_RPS = ""
            End Try
            ' Returns whatever the function name holds: the reply on success or "" after an error.
            Return WS_Consulta_Lote_RPS
        End Function

        ''' <summary>
        ''' Same steps as WS_Consulta_Lote_RPS on the same NFSe\consSitNFSe.xml, but the service
        ''' call is consultarLote. Ler_XML_RetornoWS picks its branch from Ds_Servico, so with
        ''' Ds_Servico "ConsultaSituacao" a CodigoVerificacao element in the reply replaces
        ''' Nr_Codigo_Verificacao_NFSe, which XML_Cancelar_RPS and XML_Consulta_NFSE_Lote_RPS later
        ''' write into their requests.
        ''' </summary>
        Public Function WS_Consulta_Situacao() As String Implements obleTra_Interface.WS_Consulta_Situacao
            Dim oX509 As New X509Certificate2, _
                    fsXmlDocumento As StreamReader, _
                    fsXmlAssinado As StreamWriter, _
                    ConteudoXMLAssinar As String = "", _
                    Ds_Resposta_WS As String = ""
            Dim oDSF As New nfse_DSFNET.LoteRpsService
            '========================================================================================
            '1- CARREGAR ARQUIVO XML ASSINADO PARA SER ENVIADO
            '========================================================================================
            If Not IO.File.Exists(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml") Then
                MsgBox("Arquivo [ XML Assinado ] para Envio da NFSe não existe.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                Return ""
            End If
            Formulario.st_Status.Text = "Aguarde... Verificando XML Assinado."
            Windows.Forms.Application.DoEvents()
            '========================================================================================
            'CARREGAR ARQUIVO XML STRINGDOCUMENT
            '========================================================================================
            fsXmlDocumento = IO.File.OpenText(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml")
            ConteudoXMLAssinar = fsXmlDocumento.ReadToEnd()
            fsXmlDocumento.Close()
            '========================================================================================
            'GRAVA ARQUIVO XML PARA ENVIO
            '========================================================================================
            Formulario.st_Status.Text = "Aguarde... Gerando Arquivo Lote."
            Windows.Forms.Application.DoEvents()
            If IO.File.Exists(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml") Then
                IO.File.Delete(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml")
            End If
            fsXmlAssinado = New StreamWriter(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml")
            fsXmlAssinado.Write(ConteudoXMLAssinar)
            fsXmlAssinado.Close()
            '========================================================================================
            '2- VERIFICAÇÃO DE CONSISTÊNCIA DO ARQUIVO DE ENVIO
            '========================================================================================
            If Not IO.File.Exists(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml") Then
                MsgBox("Arquivo [ XML Assinado ] para Envio da NFSe não existe.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                Return ""
            End If
            Formulario.st_Status.Text = "Aguarde... Carregando Dados do Lote XML."
            Windows.Forms.Application.DoEvents()
            '========================================================================================
            'CARREGAR ARQUIVO XML STRINGDOCUMENT
            '========================================================================================
            fsXmlDocumento = IO.File.OpenText(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml")
            ConteudoXMLAssinar = fsXmlDocumento.ReadToEnd()
            fsXmlDocumento.Close()
            '========================================================================================
            'CONFERE CONTEÚDO DO XML
            '========================================================================================
            If Len(ConteudoXMLAssinar) <= 0 Then
                MsgBox("Arquivo [ XML de Dados ] para Envio da NFSe sem Informação.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                Return ""
            End If
            If Ds_URL_Consulta = "" Then
                MsgBox("URL NFS-e Não Disponível para Envio!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                Return ""
            End If
            'PARA QUAIS APLICAÇÕES VAMOS ENVIAR
            Dim oReg As Microsoft.Win32.RegistryKey
            oReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings", False)
            If oReg.GetValue("ProxyEnable") = 1 Then
                Dim strProxy As String, aProxy As String()
                Dim strServer As String, iPort As Integer
                strProxy = oReg.GetValue("ProxyServer")
                aProxy = Split(strProxy, ":")
                strServer = aProxy(0)
                iPort = CType(aProxy(1), Integer)
                'Obtendo credencial caso servidor proxy exija autenticação.
                Formulario_Proxy = New frm_Senha_Proxy
                Formulario_Proxy.ShowDialog()
                Dim cred As NetworkCredential = New NetworkCredential(Formulario_Proxy.txt_Usuario.Text, Formulario_Proxy.txt_Senha.Text, "")
                'Setando dados do servidor proxy e credenciais.
                Dim ProxyNecessario As WebProxy = New WebProxy(strServer, iPort)
                ProxyNecessario.Credentials = cred
                Select Case Ds_Software_NFSE
                    Case Is = "FLY-NOTA"
                    Case Is = "BOA-NOTA"
                    Case Is = "GINFES"
                    Case Is = "ISSNET"
                    Case Is = "NOTACONTROL"
                    Case Is = "DSFNET"
                        oDSF.Proxy = ProxyNecessario
                End Select
            End If
            Try
                Formulario.st_Status.Text = "Aguarde... WebService de Envio NF-e."
                Windows.Forms.Application.DoEvents()
                '========================================================================================
                'SELECIONA O CERTIFICADO DIGITAL
                '========================================================================================
                Dim store As New X509Store("MY", StoreLocation.CurrentUser)
                store.Open(OpenFlags.OpenExistingOnly)
                Dim Ar_Certificates = New X509Certificate2Collection(store.Certificates)
                Dim Ar_CertificatesV = New X509Certificate2Collection(Ar_Certificates.Find(X509FindType.FindByTimeValid, Date.Now, False))
                Dim Ar_CertificatesVP = New X509Certificate2Collection(Ar_CertificatesV.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False))
                If Ds_Nome_Certificado = " " Then
                    Dim collection = X509Certificate2UI.SelectFromCollection(Ar_CertificatesVP, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no aplicativo", X509SelectionFlag.SingleSelection)
                    If collection.Count = 0 Then '0: quer dizer que não achou certificado com issuer desejado
                        MsgBox("Nenhum Certificado Selecionado.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                        oX509.Reset()
                    Else
                        oX509 = collection.Item(0)
                        Select Case Ds_Software_NFSE
                            Case Is = "FLY-NOTA"
                            Case Is = "BOA-NOTA"
                            Case Is = "GINFES"
                            Case Is = "ISSNET"
                            Case Is = "NOTACONTROL"
                            Case Is = "DSFNET"
                                oDSF.ClientCertificates.Add(oX509)
                                oDSF.Url = Ds_URL_Consulta
                                ' The call sends the unsigned ReqConsultaLote text as read from
                                ' the shared query file.
                                Ds_Resposta_WS = Ler_XML_RetornoWS(oDSF.consultarLote(ConteudoXMLAssinar))

                        End Select
                    End If
                Else
                    Dim certCollection2 As X509Certificate2Collection = _
                        Ar_CertificatesVP.Find(X509FindType.FindBySubjectDistinguishedName, Ds_Nome_Certificado, False)
                    If certCollection2.Count = 0 Then '0: quer dizer que não achou certificado com issuer desejado
                        MsgBox("Nenhum certificado válido foi encontrado com o " & _
                                "Ds_Nome_Certificado informado: " & Ds_Nome_Certificado & " Atenção", _
                                MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                        oX509.Reset()
                    Else
                        oX509 = certCollection2.Item(0)
                        Select Case Ds_Software_NFSE
                            Case Is = "FLY-NOTA"
                            Case Is = "BOA-NOTA"
                            Case Is = "GINFES"
                            Case Is = "ISSNET"
                            Case Is = "NOTACONTROL"
                            Case Is = "DSFNET"
                                oDSF.ClientCertificates.Add(oX509)
                                oDSF.Url = Ds_URL_Consulta
                                Ds_Resposta_WS = Ler_XML_RetornoWS(oDSF.consultarLote(ConteudoXMLAssinar))
                        End Select
                    End If
                    store.Close()
                End If
                Formulario.st_Status.Text = "Pronto."
                WS_Consulta_Situacao = Ds_Resposta_WS
            Catch Exception As Exception
                Try
                    fsXmlAssinado.Close()
                Catch Exception_Arquivo As Exception
                    ' Exit Try leaves only the inner block; Trata_Erros below still reports the
                    ' original exception.
                    Exit Try
                End Try
                Trata_Erros(Exception.Message & vbNewLine & "Natureza do Evento: " & MethodBase.GetCurrentMethod().Name, "")
                WS_Consulta_Situacao = ""
            End Try
        End Function

        ''' <summary>
        ''' Identical in steps and service call to WS_Consulta_Situacao; the two differ only in the
        ''' name reported to Trata_Erros, so what the reply parsing extracts depends on Ds_Servico,
        ''' not on which of the two methods is called.
        ''' </summary>
        Public Function WS_Consulta_Lote() As String Implements obleTra_Interface.WS_Consulta_Lote
            Dim oX509 As New X509Certificate2, _
                    fsXmlDocumento As StreamReader, _
                    fsXmlAssinado As StreamWriter, _
                    ConteudoXMLAssinar As String = "", _
                    Ds_Resposta_WS As String = ""
            Dim oDSF As New nfse_DSFNET.LoteRpsService
            '========================================================================================
            '1- CARREGAR ARQUIVO XML ASSINADO PARA SER ENVIADO
            '========================================================================================
            If Not IO.File.Exists(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml") Then
                MsgBox("Arquivo [ XML Assinado ] para Envio da NFSe não existe.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                Return ""
            End If
            Formulario.st_Status.Text = "Aguarde... Verificando XML Assinado."
            Windows.Forms.Application.DoEvents()
            '========================================================================================
            'CARREGAR ARQUIVO XML STRINGDOCUMENT
            '========================================================================================
            fsXmlDocumento = IO.File.OpenText(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml")
            ConteudoXMLAssinar = fsXmlDocumento.ReadToEnd()
            fsXmlDocumento.Close()
            '========================================================================================
            'GRAVA ARQUIVO XML PARA ENVIO
            '========================================================================================
            Formulario.st_Status.Text = "Aguarde... Gerando Arquivo Lote."
            Windows.Forms.Application.DoEvents()
            If IO.File.Exists(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml") Then
                IO.File.Delete(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml")
            End If
            fsXmlAssinado = New StreamWriter(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml")
            fsXmlAssinado.Write(ConteudoXMLAssinar)
            fsXmlAssinado.Close()
            '========================================================================================
            '2- VERIFICAÇÃO DE CONSISTÊNCIA DO ARQUIVO DE ENVIO
            '========================================================================================
            If Not IO.File.Exists(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml") Then
                MsgBox("Arquivo [ XML Assinado ] para Envio da NFSe não existe.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                Return ""
            End If
            Formulario.st_Status.Text = "Aguarde... Carregando Dados do Lote XML."
            Windows.Forms.Application.DoEvents()
            '========================================================================================
            'CARREGAR ARQUIVO XML STRINGDOCUMENT
            '========================================================================================
            fsXmlDocumento = IO.File.OpenText(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml")
            ConteudoXMLAssinar = fsXmlDocumento.ReadToEnd()
            fsXmlDocumento.Close()
            '========================================================================================
            'CONFERE CONTEÚDO DO XML
            '========================================================================================
            If Len(ConteudoXMLAssinar) <= 0 Then
                MsgBox("Arquivo [ XML de Dados ] para Envio da NFSe sem Informação.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                Return ""
            End If
            If Ds_URL_Consulta = "" Then
                MsgBox("URL NFS-e Não Disponível para Envio!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                Return ""
            End If
            'PARA QUAIS APLICAÇÕES VAMOS ENVIAR
            Dim oReg As Microsoft.Win32.RegistryKey
            oReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings", False)
            If oReg.GetValue("ProxyEnable") = 1 Then
                Dim strProxy As String, aProxy As String()
                Dim strServer As String, iPort As Integer
                strProxy = oReg.GetValue("ProxyServer")
                aProxy = Split(strProxy, ":")
                strServer = aProxy(0)
                iPort = CType(aProxy(1), Integer)
                'Obtendo credencial caso servidor proxy exija autenticação.
                Formulario_Proxy = New frm_Senha_Proxy
                Formulario_Proxy.ShowDialog()
                Dim cred As NetworkCredential = New NetworkCredential(Formulario_Proxy.txt_Usuario.Text, Formulario_Proxy.txt_Senha.Text, "")
                'Setando dados do servidor proxy e credenciais.
                Dim ProxyNecessario As WebProxy = New WebProxy(strServer, iPort)
                ProxyNecessario.Credentials = cred
                Select Case Ds_Software_NFSE
                    Case Is = "FLY-NOTA"
                    Case Is = "BOA-NOTA"
                    Case Is = "GINFES"
                    Case Is = "ISSNET"
                    Case Is = "NOTACONTROL"
                    Case Is = "DSFNET"
                        oDSF.Proxy = ProxyNecessario
                End Select
            End If
            Try
                Formulario.st_Status.Text = "Aguarde... WebService de Envio NF-e."
                Windows.Forms.Application.DoEvents()
                '========================================================================================
                'SELECIONA O CERTIFICADO DIGITAL
                '========================================================================================
                Dim store As New X509Store("MY", StoreLocation.CurrentUser)
                store.Open(OpenFlags.OpenExistingOnly)
                Dim Ar_Certificates = New X509Certificate2Collection(store.Certificates)
                Dim Ar_CertificatesV = New X509Certificate2Collection(Ar_Certificates.Find(X509FindType.FindByTimeValid, Date.Now, False))
                Dim Ar_CertificatesVP = New X509Certificate2Collection(Ar_CertificatesV.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False))
                If Ds_Nome_Certificado = " " Then
                    Dim collection = X509Certificate2UI.SelectFromCollection(Ar_CertificatesVP, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no aplicativo", X509SelectionFlag.SingleSelection)
                    If collection.Count = 0 Then '0: quer dizer que não achou certificado com issuer desejado
                        MsgBox("Nenhum Certificado Selecionado.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                        oX509.Reset()
                    Else
                        oX509 = collection.Item(0)
                        Select Case Ds_Software_NFSE
                            Case Is = "FLY-NOTA"
                            Case Is = "BOA-NOTA"
                            Case Is = "GINFES"
                            Case Is = "ISSNET"
                            Case Is = "NOTACONTROL"
                            Case Is = "DSFNET"
                                oDSF.ClientCertificates.Add(oX509)
                                oDSF.Url = Ds_URL_Consulta
                                ' With Ds_Servico "ConsultaLote" the reply is saved and returned,
                                ' but Ler_XML_RetornoWS has no branch for that value and extracts
                                ' nothing from it.
                                Ds_Resposta_WS = Ler_XML_RetornoWS(oDSF.consultarLote(ConteudoXMLAssinar))
                        End Select
                    End If
                Else
                    Dim certCollection2 As X509Certificate2Collection = _
                        Ar_CertificatesVP.Find(X509FindType.FindBySubjectDistinguishedName, Ds_Nome_Certificado, False)
                    If certCollection2.Count = 0 Then '0: quer dizer que não achou certificado com issuer desejado
                        MsgBox("Nenhum certificado válido foi encontrado com o " & _
                                "Ds_Nome_Certificado informado: " & Ds_Nome_Certificado & " Atenção", _
                                MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                        oX509.Reset()
                    Else
                        oX509 = certCollection2.Item(0)
                        Select Case Ds_Software_NFSE
                            Case Is = "FLY-NOTA"
                            Case Is = "BOA-NOTA"
                            Case Is = "GINFES"
                            Case Is = "ISSNET"
                            Case Is = "NOTACONTROL"
                            Case Is = "DSFNET"
                                oDSF.ClientCertificates.Add(oX509)
                                oDSF.Url = Ds_URL_Consulta
                                Ds_Resposta_WS = Ler_XML_RetornoWS(oDSF.consultarLote(ConteudoXMLAssinar))
                        End Select
                    End If
                    store.Close()
                End If
                Formulario.st_Status.Text = "Pronto."
                WS_Consulta_Lote = Ds_Resposta_WS
            Catch Exception As Exception
                Try
                    fsXmlAssinado.Close()
                Catch Exception_Arquivo As Exception
                End Try
                Trata_Erros(Exception.Message & vbNewLine & "Natureza do Evento: " & MethodBase.GetCurrentMethod().Name, "")
                WS_Consulta_Lote = ""
            End Try
        End Function

        ''' <summary>
        ''' Sends NFSe\Canceladas\&lt;Nr_CNPJ&gt;_&lt;Nr_Documento&gt;_.xml, the signed request that
        ''' XML_Cancelar_RPS produces, to cancelar at Ds_URL_Cancelamento. Unlike WS_Enviar it makes
        ''' no Lotes copy and sends the file text directly; proxy and certificate handling match the
        ''' other WS_* methods. Nr_CNPJ must already be in the stripped form the builder stored, or
        ''' the file name will not match.
        ''' </summary>
        Public Function WS_Cancela() As String Implements obleTra_Interface.WS_Cancela
            Dim oX509 As New X509Certificate2, _
                    fsXmlDocumento As StreamReader, _
                    ConteudoXMLAssinar As String = "", _
                    Ds_Resposta_WS As String = ""
            Dim oDSF As New nfse_DSFNET.LoteRpsService
            '========================================================================================
            '1- CARREGAR ARQUIVO XML ASSINADO PARA SER ENVIADO
            '========================================================================================
            If Not IO.File.Exists(My.Application.Info.DirectoryPath & "\NFSe\Canceladas\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml") Then
                MsgBox("Arquivo [ XML Assinado ] para Envio da NFSe não existe.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                Return ""
            End If
            Formulario.st_Status.Text = "Aguarde... Verificando XML Assinado."
            Windows.Forms.Application.DoEvents()
            '========================================================================================
            'CARREGAR ARQUIVO XML STRINGDOCUMENT
            '========================================================================================
            fsXmlDocumento = IO.File.OpenText(My.Application.Info.DirectoryPath & "\NFSe\Canceladas\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml")
            ConteudoXMLAssinar = fsXmlDocumento.ReadToEnd()
            fsXmlDocumento.Close()
            '========================================================================================
            'CONFERE CONTEÚDO DO XML
            '========================================================================================
            If Len(ConteudoXMLAssinar) <= 0 Then
                MsgBox("Arquivo [ XML de Dados ] para Envio da NFSe sem Informação.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                Return ""
            End If
            ' Only the cancellation URL is checked here; the send and consultation URLs play no
            ' part in this method.
            If Ds_URL_Cancelamento = "" Then
                MsgBox("URL NFS-e Não Disponível para Envio!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                Return ""
            End If
            'PARA QUAIS APLICAÇÕES VAMOS ENVIAR
            Dim oReg As Microsoft.Win32.RegistryKey
            oReg = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Internet Settings", False)
            If oReg.GetValue("ProxyEnable") = 1 Then
                Dim strProxy As String, aProxy As String()
                Dim strServer As String, iPort As Integer
                strProxy = oReg.GetValue("ProxyServer")
                aProxy = Split(strProxy, ":")
                strServer = aProxy(0)
                iPort = CType(aProxy(1), Integer)
                'Obtendo credencial caso servidor proxy exija autenticação.
                Formulario_Proxy = New frm_Senha_Proxy
                Formulario_Proxy.ShowDialog()
                Dim cred As NetworkCredential = New NetworkCredential(Formulario_Proxy.txt_Usuario.Text, Formulario_Proxy.txt_Senha.Text, "")
                'Setando dados do servidor proxy e credenciais.
                Dim ProxyNecessario As WebProxy = New WebProxy(strServer, iPort)
                ProxyNecessario.Credentials = cred
                Select Case Ds_Software_NFSE
                    Case Is = "FLY-NOTA"
                    Case Is = "BOA-NOTA"
                    Case Is = "GINFES"
                    Case Is = "ISSNET"
                    Case Is = "NOTACONTROL"
                    Case Is = "DSFNET"
                        oDSF.Proxy = ProxyNecessario
                End Select
            End If
            Try
                Formulario.st_Status.Text = "Aguarde... WebService de Envio NF-e."
                Windows.Forms.Application.DoEvents()
                '========================================================================================
                'SELECIONA O CERTIFICADO DIGITAL
                '========================================================================================
                Dim store As New X509Store("MY", StoreLocation.CurrentUser)
                store.Open(OpenFlags.OpenExistingOnly)
                Dim Ar_Certificates = New X509Certificate2Collection(store.Certificates)
                Dim Ar_CertificatesV = New X509Certificate2Collection(Ar_Certificates.Find(X509FindType.FindByTimeValid, Date.Now, False))
                Dim Ar_CertificatesVP = New X509Certificate2Collection(Ar_CertificatesV.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, False))
                If Ds_Nome_Certificado = " " Then
                    Dim collection = X509Certificate2UI.SelectFromCollection(Ar_CertificatesVP, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no aplicativo", X509SelectionFlag.SingleSelection)
                    If collection.Count = 0 Then '0: quer dizer que não achou certificado com issuer desejado
                        MsgBox("Nenhum Certificado Selecionado.", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                        oX509.Reset()
                    Else
                        oX509 = collection.Item(0)
                        Select Case Ds_Software_NFSE
                            Case Is = "FLY-NOTA"
                            Case Is = "BOA-NOTA"
                            Case Is = "GINFES"
                            Case Is = "ISSNET"
                            Case Is = "NOTACONTROL"
                            Case Is = "DSFNET"
                                oDSF.ClientCertificates.Add(oX509)
                                oDSF.Url = Ds_URL_Cancelamento
                                Ds_Resposta_WS = Ler_XML_RetornoWS(oDSF.cancelar(ConteudoXMLAssinar))
                        End Select
                    End If
                Else
                    Dim certCollection2 As X509Certificate2Collection = _
                        Ar_CertificatesVP.Find(X509FindType.FindBySubjectDistinguishedName, Ds_Nome_Certificado, False)
                    If certCollection2.Count = 0 Then '0: quer dizer que não achou certificado com issuer desejado
                        MsgBox("Nenhum certificado válido foi encontrado com o " & _
                                "Ds_Nome_Certificado informado: " & Ds_Nome_Certificado & " Atenção", _
                                MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, My.Application.Info.Title)
                        oX509.Reset()
                    Else
                        oX509 = certCollection2.Item(0)
                        Select Case Ds_Software_NFSE
                            Case Is = "FLY-NOTA"
                            Case Is = "BOA-NOTA"
                            Case Is = "GINFES"
                            Case Is = "ISSNET"
                            Case Is = "NOTACONTROL"
                            Case Is = "DSFNET"
                                oDSF.ClientCertificates.Add(oX509)
                                oDSF.Url = Ds_URL_Cancelamento
                                Ds_Resposta_WS = Ler_XML_RetornoWS(oDSF.cancelar(ConteudoXMLAssinar))
                        End Select
                    End If
                    store.Close()
                End If
                Formulario.st_Status.Text = "Pronto."
                WS_Cancela = Ds_Resposta_WS
            Catch Exception As Exception
                ' Exceptions inside the Try are reported through Trata_Erros and give ""; this
                ' method has no writer to close.
                Trata_Erros(Exception.Message & vbNewLine & "Natureza do Evento: " & MethodBase.GetCurrentMethod().Name, "")
                WS_Cancela = ""
            End Try
        End Function

#End Region

#Region "Funções para Leitura e Gravação de Retorno da NFS-e"

        ''' <summary>
        ''' Saves a service reply to NFSe\Retorno_WS.xml, parses it back from that file and returns
        ''' the reply text unchanged, or "" if anything throws. For "DSFNET" replies containing "xml
        ''' version=" it walks every node and, by Ds_Servico, copies NumeroLote into Nr_Lote_NFSe
        ''' (Envio) or CodigoVerificacao into Nr_Codigo_Verificacao_NFSe (ConsultaSituacao). These
        ''' fields stay on the instance and feed the next XML_* builder. Other replies are saved and
        ''' returned without being read.
        ''' </summary>
        Public Function Ler_XML_RetornoWS(ByVal Ds_Resposta_WS As String) As String
            Dim fsXmlAssinado As StreamWriter, _
                oReader As XmlTextReader, _
                Ds_Documento As String, _
                Ds_Link As String = "", _
                Ds_Data As String, _
                Ds_Sucesso_Ws As String = "false", _
                Ds_MSG_WS As String

            ' Starting from "" makes the catch path return an empty string rather than Nothing.
            Ler_XML_RetornoWS = ""
            Try
                Ds_MSG_WS = ""
                Ds_Link = ""
                Select Case Ds_Software_NFSE
                    Case Is = "FLY-NOTA"
                    Case Is = "BOA-NOTA"
                    Case Is = "GINFES"
                    Case Is = "ISSNET"
                    Case Is = "NOTACONTROL"
                    Case Is = "DSFNET"
                End Select
                '========================================================================================
                'GRAVA CONTEÚDO DO XML COM RESPOSTA DO SERVIDOR REMOTO DA NFS-E
                '========================================================================================
                fsXmlAssinado = IO.File.CreateText(My.Application.Info.DirectoryPath & "\NFSe\Retorno_WS.xml")
                fsXmlAssinado.Write(Ds_Resposta_WS)
                fsXmlAssinado.Close()
                '========================================================================================
                'IMPROVISO RECONHECIMENTO GINFES
                '========================================================================================
                Threading.Thread.Sleep(200)
                '========================================================================================
                'PREPARA LEITURA DE RETORNO
                '========================================================================================
                oReader = New XmlTextReader(My.Application.Info.DirectoryPath & "\NFSe\Retorno_WS.xml")
                ' XmlResolver set to Nothing stops the reader from fetching any external DTD or
                ' entity the reply refers to; parsing works from the saved file, so it sees
                ' exactly the text written above.
                oReader.XmlResolver = Nothing
                Dim Ds_Codigo As String = "", _
                    Ds_Descricao As String = ""

                Select Case Ds_Software_NFSE
                    Case Is = "FLY-NOTA"
                    Case Is = "BOA-NOTA"
                    Case Is = "GINFES"
                    Case Is = "ISSNET"
                    Case Is = "NOTACONTROL"
                    Case Is = "DSFNET"
                        ' The substring test is the only check that the reply is XML; a reply
                        ' without "xml version=" is skipped by the parser and still returned as
                        ' text.
                        If Ds_Resposta_WS.IndexOf("xml version=") >= 0 Then
                            While (oReader.Read())
                                If oReader.Name = "RecepcionarLoteRpsResponse" Then
                                    Ds_Documento = "RecepcionarLoteRpsResponse"
                                End If
                                If oReader.Name = "ConsultarSituacaoLoteRpsResponse" Then
                                    Ds_Documento = "ConsultarSituacaoLoteRpsResponse"
                                End If
                                If oReader.Name = "ConsultarNfsePorRpsResponse" Then
                                    Ds_Documento = "ConsultarNfsePorRpsResponse"
                                End If
                                If oReader.Name = "CancelarNfseResponse" Then
                                    Ds_Documento = "CancelarNfseResponse"
                                End If
                                If oReader.Name = "ConsultarLoteRpsResponse" Then
                                    Ds_Documento = "ConsultarLoteRpsResponse"
                                End If
                                ' The branch below is chosen from Ds_Servico on every node,
                                ' whatever element name was seen just above.
                                Ds_Documento = Ds_Servico
                                Select Case Ds_Documento
                                    Case Is = "Envio"
                                        Formulario.st_Status.Text = "Aguarde... Lendo Retorno de Envio da NF-e."
                                        Windows.Forms.Application.DoEvents()
                                        ' Each test fires only when the current node's name
                                        ' matches, so one pass picks up each listed element
                                        ' wherever it sits in the tree; ReadElementString returns
                                        ' the element's text and moves the reader past its end
                                        ' tag.
                                        If oReader.Name = "Sucesso" Then
                                            Ds_Sucesso_Ws = oReader.ReadElementString("Sucesso")
                                        End If
                                        If oReader.Name = "NumeroLote" Then
                                            Formulario.st_Status.Text = "Aguarde... Gravando Lote de Retorno da NFS-e."
                                            Windows.Forms.Application.DoEvents()
                                            ' This replaces the lot number on the instance; the
                                            ' next XML_Consulta_* or XML_Cancelar_RPS call writes
                                            ' it as NumeroLote and inside the "lote:" Id.
                                            Nr_Lote_NFSe = oReader.ReadElementString("NumeroLote")
                                        End If
                                        If oReader.Name = "DataEnvioLote" Then
                                            Formulario.st_Status.Text = "Aguarde... Gravando Data e Hora de Retorno do Protocolo da NFS-e."
                                            Windows.Forms.Application.DoEvents()
                                            Ds_Data = oReader.ReadElementString("DataEnvioLote")
                                            ' CDate parses the text by the current culture's
                                            ' rules, and the result is rebuilt as yyyy-MM-dd, a
                                            ' literal T, then HH:mm:ss; text CDate cannot read
                                            ' throws and ends the whole parse in the catch, so the
                                            ' function returns "".
                                            Ds_Data = Format(CDate(Ds_Data), "yyyy-MM-dd") & "T" & Format(CDate(Ds_Data), "HH:mm:ss")
                                        End If
                                        If oReader.Name = "Codigo" Then
                                            Ds_Codigo = oReader.ReadElementString("Codigo")
                                            ' Codes and descriptions are joined pairwise as "code
                                            ' - description" plus a carriage return, so Codigo
                                            ' "203" then Descricao "Erro" give "203 - Erro" and a
                                            ' CR.
                                            Ds_MSG_WS = Ds_MSG_WS & Ds_Codigo & " - "
                                        End If
                                        If oReader.Name = "Descricao" Then
                                            Ds_Descricao = oReader.ReadElementString("Descricao")
                                            Ds_MSG_WS = Ds_MSG_WS & Ds_Descricao & Chr(13)
                                        End If
                                    Case Is = "ConsultaSituacao"
                                        Formulario.st_Status.Text = "Aguarde... Lendo Retorno de Envio da NF-e."
                                        Windows.Forms.Application.DoEvents()
                                        If oReader.Name = "Sucesso" Then
                                            Ds_Sucesso_Ws = oReader.ReadElementString("Sucesso")
                                        End If
                                        If oReader.Name = "CodigoVerificacao" Then
                                            Formulario.st_Status.Text = "Aguarde... Gravando Código de Verificação da NFS-e."
                                            Windows.Forms.Application.DoEvents()
                                            ' The verification code read here is what
                                            ' XML_Cancelar_RPS and XML_Consulta_NFSE_Lote_RPS
                                            ' write as CodigoVerificacao.
                                            Nr_Codigo_Verificacao_NFSe = oReader.ReadElementString("CodigoVerificacao")
                                        End If
                                        If oReader.Name = "Codigo" Then
                                            Ds_Codigo = oReader.ReadElementString("Codigo")
                                            Ds_MSG_WS = Ds_MSG_WS & Ds_Codigo & " - "
                                        End If
                                        If oReader.Name = "Descricao" Then
                                            Ds_Descricao = oReader.ReadElementString("Descricao")
                                            Ds_MSG_WS = Ds_MSG_WS & Ds_Descricao & Chr(13)
                                        End If
                                    Case Is = "Cancelamento"
                                        Formulario.st_Status.Text = "Aguarde... Lendo Retorno de Envio da NF-e."
                                        Windows.Forms.Application.DoEvents()
                                        If oReader.Name = "Sucesso" Then
                                            Ds_Sucesso_Ws = oReader.ReadElementString("Sucesso")
                                            If Ds_Sucesso_Ws = "true" Then

                                            End If
                                        End If
                                        If oReader.Name = "Codigo" Then
                                            Ds_Codigo = oReader.ReadElementString("Codigo")
                                            Ds_MSG_WS = Ds_MSG_WS & Ds_Codigo & " - "
                                        End If
                                        If oReader.Name = "Descricao" Then
                                            Ds_Descricao = oReader.ReadElementString("Descricao")
                                            Ds_MSG_WS = Ds_MSG_WS & Ds_Descricao & Chr(13)
                                        End If
                                End Select
                            End While
                        End If
                End Select

                If Ds_Documento = "Link" Then
                    If Trim(Ds_Link) <> "" Then
                        Diagnostics.Process.Start(Ds_Link)
                    End If
                End If

                ' After an exception, the catch below closes the reader instead.
                oReader.Close()
                ' Callers receive the raw reply, not the extracted values; those are left in the
                ' instance fields.
                Ler_XML_RetornoWS = Ds_Resposta_WS

            Catch Exception As Exception
                ' The reader can still be Nothing when the exception came before it was created,
                ' for example when Retorno_WS.xml could not be written.
                If oReader IsNot Nothing Then oReader.Close()
                Trata_Erros(Exception.Message & vbNewLine & "Natureza do Evento: " & MethodBase.GetCurrentMethod().Name, "")
                Ler_XML_RetornoWS = ""
            End Try
        End Function


#End Region

#Region "Funções para Gerar Arquivo de Cancelamento da NFS-e"

        ''' <summary>
        ''' Builds the DSFNET cancellation request in NFSe\Canceladas and signs it. The request
        ''' uses Nr_Lote_NFSe, Nr_Documento, Nr_Inscricao_Municipal and
        ''' Nr_Codigo_Verificacao_NFSe as they stand on the instance. The other modules only
        ''' delete the old files and return. This method is not part of obleTra_Interface, so COM
        ''' clients cannot call it.
        ''' </summary>
        Public Sub XML_Cancelar_RPS()
            Dim fsXmlAssinado As XmlTextWriter
            Dim Motivo As String = ""
            Try
                '========================================================================================
                'PREPARA OBJETO PARA GRAVAR ELEMENTOS DO XML INICIAL
                '========================================================================================
                Formulario.st_Status.Text = "Aguarde... Gerando Arquivo Cancelamento NFS-e."
                Windows.Forms.Application.DoEvents()
                ' Nr_CNPJ keeps the stripped form for every later call. For example,
                ' "12.345.678/0001-99" becomes "12345678000199". It is stripped before any
                ' path below is built from it.
                Nr_CNPJ = Replace(Nr_CNPJ, ".", "")
                ' The three Replace calls run in sequence on the stored value, so running the
                ' builder twice leaves the already stripped value unchanged.
                Nr_CNPJ = Replace(Nr_CNPJ, "/", "")
                Nr_CNPJ = Replace(Nr_CNPJ, "-", "")
                ' Both the rps_elemento_ file and the plain cancellation file are deleted before
                ' the module check, so even a module that returns at once leaves no earlier
                ' cancellation file for WS_Cancela to send.
                If IO.File.Exists(My.Application.Info.DirectoryPath & "\NFSe\Canceladas\" & "rps_elemento_" & Nr_CNPJ & "_" & Nr_Documento & "_.xml") Then
                    IO.File.Delete(My.Application.Info.DirectoryPath & "\NFSe\Canceladas\" & "rps_elemento_" & Nr_CNPJ & "_" & Nr_Documento & "_.xml")
                End If
                If IO.File.Exists(My.Application.Info.DirectoryPath & "\NFSe\Canceladas\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml") Then
                    IO.File.Delete(My.Application.Info.DirectoryPath & "\NFSe\Canceladas\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml")
                End If
                Select Case Ds_Software_NFSE
                    Case Is = "FLY-NOTA"
                        Return
                    Case Is = "BOA-NOTA"
                        Return
                    Case Is = "GINFES"
                        Return
                    Case Is = "ISSNET"
                        Return
                    Case Is = "NOTACONTROL"
                        Return
                    Case Is = "DSFNET"
                        ' InputBox waits for the reason text; an empty or all-space reason stops
                        ' before any file is written, and because the old files were already
                        ' deleted, a later WS_Cancela finds nothing to send.
                        Motivo = InputBox("Digite o Motivo do Cancelamento da NF-e : ", "Motivo Cancelamento", "")
                        If Trim(Motivo) = "" Then
                            MsgBox("Motivo de Cancelamento Inválido!")
                            Return
                        End If
                        ' XmlTextWriter with UTF-8 writes a declaration naming that encoding when
                        ' WriteStartDocument runs.
                        fsXmlAssinado = New XmlTextWriter(My.Application.Info.DirectoryPath & "\NFSe\Canceladas\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml", System.Text.Encoding.UTF8)
                        fsXmlAssinado.WriteStartDocument()
                        '=================================================================================================
                        'PREPARA O MONTAGEM DO XML DE CANCELAMENTO A SER ENVIADO PARA O WEBSERVICE
                        '=================================================================================================
                        fsXmlAssinado.WriteStartElement("ns1", "ReqCancelamentoNFSe", "http://localhost:8080/WsNFe2/lote")
                        ' The tipos and xsi declarations are written as plain attributes, so the
                        ' writer emits them exactly as given.
                        fsXmlAssinado.WriteAttributeString("xmlns:tipos", "http://localhost:8080/WsNFe2/tp")
                        fsXmlAssinado.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
                        fsXmlAssinado.WriteAttributeString("xsi:schemaLocation", "http://localhost:8080/WsNFe2/lote http://localhost:8080/WsNFe2/xsd/ReqCancelamentoNFSe.xsd")
                        fsXmlAssinado.WriteStartElement("Cabecalho")
                        fsXmlAssinado.WriteElementString("CodCidade", Ds_Codigo_Cidade_NFSE)          'Código da Cidade
                        fsXmlAssinado.WriteElementString("CPFCNPJRemetente", Nr_CNPJ)
                        ' transacao and Versao are fixed texts; only CodCidade and
                        ' CPFCNPJRemetente vary in this header.
                        fsXmlAssinado.WriteElementString("transacao", "true")
                        fsXmlAssinado.WriteElementString("Versao", "1")
                        fsXmlAssinado.WriteEndElement()
                        fsXmlAssinado.WriteStartElement("Lote")
                        ' Example: Nr_Lote_NFSe "42" gives Id "lote:42" on Lote, and Nr_Documento
                        ' "15" gives Id "nota:15" on Nota.
                        fsXmlAssinado.WriteAttributeString("Id", "lote:" & Nr_Lote_NFSe)
                        fsXmlAssinado.WriteStartElement("Nota")
                        If Not IsDBNull(Nr_Documento) Then
                            fsXmlAssinado.WriteAttributeString("Id", "nota:" & Nr_Documento)
                        Else
                            fsXmlAssinado.WriteAttributeString("Id", "nota:" & "1")
                        End If
                        fsXmlAssinado.WriteElementString("InscricaoMunicipalPrestador", Nr_Inscricao_Municipal)          'Inscrição Municipal do Prestador
                        If Not IsDBNull(Nr_Documento) Then
                            fsXmlAssinado.WriteElementString("NumeroNota", Nr_Documento)
                            fsXmlAssinado.WriteElementString("CodigoVerificacao", Nr_Codigo_Verificacao_NFSe)
                        Else
                            fsXmlAssinado.WriteElementString("NumeroNota", "1")
                            fsXmlAssinado.WriteElementString("CodigoVerificacao", "1")
                        End If
                        fsXmlAssinado.WriteElementString("MotivoCancelamento", Motivo)
                        fsXmlAssinado.WriteEndElement()
                        fsXmlAssinado.WriteEndElement()
                        ' The three EndElement calls close Nota, Lote and the root, in that order.
                        fsXmlAssinado.WriteEndElement()
                        fsXmlAssinado.Close()
                        ' ========================================================================================
                        'ASSINA DOCUMENTO CANCELAMENTO
                        ' ========================================================================================
                        Ds_Path_Arquivo_XML = My.Application.Info.DirectoryPath & "\NFSe\Canceladas\" & Nr_CNPJ & "_" & Nr_Documento & "_.xml"
                        ' Assinar_XML reads Ds_Path_Arquivo_XML and writes the signed text to
                        ' NFSe\Canceladas under the same file name. That replaces the unsigned
                        ' request just written here, and that file is the one WS_Cancela
                        ' sends.
                        Assinar_XML("Canceladas", 1)
                    ' This case matches only that exact spelling, accented letter included, and
                    ' shows the same message as Case Else.
                    Case Is = "NÃO CONFIGURADO"
                        MsgBox("Módulo de Recepção da NFS-e não Configurado no Cadastro da Filial!", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                    Case Else
                        MsgBox("Módulo de Recepção da NFS-e não Configurado no Cadastro da Filial!", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                End Select
            Catch Exception As Exception
                Trata_Erros(Exception.Message & vbNewLine & "Natureza do Evento: " & MethodBase.GetCurrentMethod().Name, "")
            End Try
        End Sub


#End Region

#Region "Funções para Gerar Arquivo de Consulta da NFS-e"


        ''' <summary>
        ''' Writes the DSFNET ReqConsultaLote request to NFSe\consSitNFSe.xml. That is the file
        ''' all three WS_Consulta_* methods send. It carries only the header, with NumeroLote
        ''' from Nr_Lote_NFSe. It is not part of obleTra_Interface.
        ''' </summary>
        Public Sub XML_Consulta_NFSE_Situacao()
            Dim fsXmlAssinado As XmlTextWriter
            Try
                '========================================================================================
                'PREPARA OBJETO PARA GRAVAR ELEMENTOS DO XML INICIAL
                '========================================================================================
                Ds_Path_Arquivo_XML = My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml"
                ' The path set just above now points at the query file for every module, including
                ' those that return early, so later ValidaXml or signing calls read this path.
                Formulario.st_Status.Text = "Aguarde... Gerando Arquivo Consulta NFS-e."
                Windows.Forms.Application.DoEvents()
                ' The file is deleted for every module, so after a module that returns below, the
                ' WS_Consulta_* methods stop with their "não existe" message.
                If IO.File.Exists(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml") Then
                    IO.File.Delete(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml")
                End If
                Select Case Ds_Software_NFSE
                    Case Is = "FLY-NOTA"
                        Return
                    Case Is = "BOA-NOTA"
                        Return
                    Case Is = "GINFES"
                        Return
                    Case Is = "ISSNET"
                        Return
                    Case Is = "NOTACONTROL"
                        Return
                    Case Is = "DSFNET"
                        fsXmlAssinado = New XmlTextWriter(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml", System.Text.Encoding.UTF8)
                        fsXmlAssinado.WriteStartDocument()
                        ' Stripping happens after the file is opened but before CPFCNPJRemetente
                        ' is written, and the stripped value stays in Nr_CNPJ for later file
                        ' names.
                        Nr_CNPJ = Replace(Nr_CNPJ, ".", "")
                        Nr_CNPJ = Replace(Nr_CNPJ, "/", "")
                        Nr_CNPJ = Replace(Nr_CNPJ, "-", "")
                        '=================================================================================================
                        'PREPARA O MONTAGEM DO XML DE CONSULTA A SER ENVIADO PARA O WEBSERVICE
                        '=================================================================================================
                        fsXmlAssinado.WriteStartElement("ns1", "ReqConsultaLote", "http://localhost:8080/WsNFe2/lote")
                        ' Unlike the cancellation request, this one has no Lote element and no
                        ' transacao flag; NumeroLote in the header is all that identifies the
                        ' query.
                        fsXmlAssinado.WriteAttributeString("xmlns:tipos", "http://localhost:8080/WsNFe2/tp")
                        fsXmlAssinado.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
                        fsXmlAssinado.WriteAttributeString("xsi:schemaLocation", "http://localhost:8080/WsNFe2/lote http://localhost:8080/WsNFe2/xsd/ReqConsultaLote.xsd")
                        fsXmlAssinado.WriteStartElement("Cabecalho")
                        fsXmlAssinado.WriteElementString("CodCidade", Ds_Codigo_Cidade_NFSE)          'Código da Cidade
                        fsXmlAssinado.WriteElementString("CPFCNPJRemetente", Nr_CNPJ)
                        fsXmlAssinado.WriteElementString("Versao", "1")
                        ' The value is whatever is on the instance: the NumeroLote of the last
                        ' parsed send reply or the last Set_Nr_Lote_NFSe value, whichever came
                        ' later.
                        fsXmlAssinado.WriteElementString("NumeroLote", Nr_Lote_NFSe)
                        fsXmlAssinado.WriteEndElement()
                        fsXmlAssinado.WriteEndElement()
                        ' No signing follows; the WS_Consulta_* methods send this file as written.
                        fsXmlAssinado.Close()
                    Case Is = "NÃO CONFIGURADO"
                        MsgBox("Módulo de Recepção da NFS-e não Configurado no Cadastro da Filial!", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                    Case Else
                        MsgBox("Módulo de Recepção da NFS-e não Configurado no Cadastro da Filial!", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                End Select
            Catch Exception As Exception
                Trata_Erros(Exception.Message & vbNewLine & "Natureza do Evento: " & MethodBase.GetCurrentMethod().Name, "")
            End Try
        End Sub

        ''' <summary>
        ''' Produces the same ReqConsultaLote document as XML_Consulta_NFSE_Situacao, in the
        ''' same shared file. It is not part of obleTra_Interface.
        ''' </summary>
        Public Sub XML_Consulta_NFSE_Lote()
            Dim fsXmlAssinado As XmlTextWriter
            Try
                '========================================================================================
                'PREPARA OBJETO PARA GRAVAR ELEMENTOS DO XML INICIAL
                '========================================================================================
                Ds_Path_Arquivo_XML = My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml"
                ' Because this shares consSitNFSe.xml with the other two builders, calling it
                ' replaces any RPS query written earlier.
                Formulario.st_Status.Text = "Aguarde... Gerando Arquivo Consulta NFS-e."
                Windows.Forms.Application.DoEvents()
                If IO.File.Exists(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml") Then
                    IO.File.Delete(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml")
                End If
                Select Case Ds_Software_NFSE
                    Case Is = "FLY-NOTA"
                        Return
                    Case Is = "BOA-NOTA"
                        Return
                    Case Is = "GINFES"
                        Return
                    Case Is = "ISSNET"
                        Return
                    Case Is = "NOTACONTROL"
                        Return
                    Case Is = "DSFNET"
                        fsXmlAssinado = New XmlTextWriter(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml", System.Text.Encoding.UTF8)
                        fsXmlAssinado.WriteStartDocument()
                        ' As in the other builders, the stripped CNPJ is stored back and used for
                        ' every later file name.
                        Nr_CNPJ = Replace(Nr_CNPJ, ".", "")
                        Nr_CNPJ = Replace(Nr_CNPJ, "/", "")
                        Nr_CNPJ = Replace(Nr_CNPJ, "-", "")
                        '=================================================================================================
                        'PREPARA O MONTAGEM DO XML DE CONSULTA A SER ENVIADO PARA O WEBSERVICE
                        '=================================================================================================
                        fsXmlAssinado.WriteStartElement("ns1", "ReqConsultaLote", "http://localhost:8080/WsNFe2/lote")
                        fsXmlAssinado.WriteAttributeString("xmlns:tipos", "http://localhost:8080/WsNFe2/tp")
                        fsXmlAssinado.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
                        fsXmlAssinado.WriteAttributeString("xsi:schemaLocation", "http://localhost:8080/WsNFe2/lote http://localhost:8080/WsNFe2/xsd/ReqConsultaLote.xsd")
                        fsXmlAssinado.WriteStartElement("Cabecalho")
                        fsXmlAssinado.WriteElementString("CodCidade", Ds_Codigo_Cidade_NFSE)          'Código da Cidade
                        fsXmlAssinado.WriteElementString("CPFCNPJRemetente", Nr_CNPJ)
                        fsXmlAssinado.WriteElementString("Versao", "1")
                        fsXmlAssinado.WriteElementString("NumeroLote", Nr_Lote_NFSe)
                        fsXmlAssinado.WriteEndElement()
                        fsXmlAssinado.WriteEndElement()
                        fsXmlAssinado.Close()
                    Case Is = "NÃO CONFIGURADO"
                        MsgBox("Módulo de Recepção da NFS-e não Configurado no Cadastro da Filial!", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                    Case Else
                        MsgBox("Módulo de Recepção da NFS-e não Configurado no Cadastro da Filial!", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                End Select
            Catch Exception As Exception
                Trata_Erros(Exception.Message & vbNewLine & "Natureza do Evento: " & MethodBase.GetCurrentMethod().Name, "")
            End Try
        End Sub

        ''' <summary>
        ''' Writes a ReqConsultaNFSeRPS request to the shared NFSe\consSitNFSe.xml, which
        ''' WS_Consulta_Lote_RPS sends. Besides the header, it carries a Lote element with the
        ''' NotaConsulta data. It is not part of obleTra_Interface.
        ''' </summary>
        Public Sub XML_Consulta_NFSE_Lote_RPS()
            Dim fsXmlAssinado As XmlTextWriter
            Try
                '========================================================================================
                'PREPARA OBJETO PARA GRAVAR ELEMENTOS DO XML INICIAL
                '========================================================================================
                Ds_Path_Arquivo_XML = My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml"
                Formulario.st_Status.Text = "Aguarde... Gerando Arquivo Consulta NFS-e."
                Windows.Forms.Application.DoEvents()
                If IO.File.Exists(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml") Then
                    IO.File.Delete(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml")
                End If
                Select Case Ds_Software_NFSE
                    Case Is = "FLY-NOTA"
                        Return
                    Case Is = "BOA-NOTA"
                        Return
                    Case Is = "GINFES"
                        Return
                    Case Is = "ISSNET"
                        Return
                    Case Is = "NOTACONTROL"
                        Return
                    Case Is = "DSFNET"
                        fsXmlAssinado = New XmlTextWriter(My.Application.Info.DirectoryPath & "\NFSe\consSitNFSe.xml", System.Text.Encoding.UTF8)
                        fsXmlAssinado.WriteStartDocument()
                        Nr_CNPJ = Replace(Nr_CNPJ, ".", "")
                        Nr_CNPJ = Replace(Nr_CNPJ, "/", "")
                        Nr_CNPJ = Replace(Nr_CNPJ, "-", "")
                        '=================================================================================================
                        'PREPARA O MONTAGEM DO XML DE CONSULTA A SER ENVIADO PARA O WEBSERVICE
                        '=================================================================================================
                        fsXmlAssinado.WriteStartElement("ns1", "ReqConsultaNFSeRPS", "http://localhost:8080/WsNFe2/lote")
                        ' The root is ReqConsultaNFSeRPS with its own schema location; the header
                        ' repeats NumeroLote, and a Lote element with the note data follows.
                        fsXmlAssinado.WriteAttributeString("xmlns:tipos", "http://localhost:8080/WsNFe2/tp")
                        fsXmlAssinado.WriteAttributeString("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
                        fsXmlAssinado.WriteAttributeString("xsi:schemaLocation", "http://localhost:8080/WsNFe2/lote http://localhost:8080/WsNFe2/xsd/ReqConsultaNFSeRPS.xsd")
                        fsXmlAssinado.WriteStartElement("Cabecalho")
                        fsXmlAssinado.WriteElementString("CodCidade", Ds_Codigo_Cidade_NFSE)          'Código da Cidade
                        fsXmlAssinado.WriteElementString("CPFCNPJRemetente", Nr_CNPJ)
                        fsXmlAssinado.WriteElementString("Versao", "1")
                        fsXmlAssinado.WriteElementString("NumeroLote", Nr_Lote_NFSe)
                        fsXmlAssinado.WriteEndElement()
                        fsXmlAssinado.WriteStartElement("Lote")
                        ' Example: Nr_Lote_NFSe "42" and Nr_Documento "15" give Lote Id "lote:42"
                        ' and NotaConsulta Id "lote:15", since both Ids use the "lote:" prefix.
                        fsXmlAssinado.WriteAttributeString("Id", "lote:" & Nr_Lote_NFSe)
                        fsXmlAssinado.WriteStartElement("NotaConsulta")
                        If Not IsDBNull(Nr_Documento) Then
                            fsXmlAssinado.WriteAttributeString("Id", "lote:" & Nr_Documento)
                        Else
                            fsXmlAssinado.WriteAttributeString("Id", "lote:" & "1")
                        End If
                        fsXmlAssinado.WriteElementString("InscricaoMunicipalPrestador", Nr_Inscricao_Municipal)          'Inscrição Municipal do Prestador
                        If Not IsDBNull(Nr_Documento) Then
                            fsXmlAssinado.WriteElementString("NumeroNota", Nr_Documento)
                            ' The verification code from a parsed ConsultaSituacao reply, or from
                            ' Set_Nr_Codigo_Verificacao_NFSe, must already be on the instance when
                            ' this runs.
                            fsXmlAssinado.WriteElementString("CodigoVerificacao", Nr_Codigo_Verificacao_NFSe)
                        Else
                            fsXmlAssinado.WriteElementString("NumeroNota", "1")
                            fsXmlAssinado.WriteElementString("CodigoVerificacao", "1")
                        End If
                        fsXmlAssinado.WriteEndElement()
                        fsXmlAssinado.WriteEndElement()
                        fsXmlAssinado.WriteEndElement()
                        fsXmlAssinado.Close()
                    Case Is = "NÃO CONFIGURADO"
                        MsgBox("Módulo de Recepção da NFS-e não Configurado no Cadastro da Filial!", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                    Case Else
                        MsgBox("Módulo de Recepção da NFS-e não Configurado no Cadastro da Filial!", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                End Select
            Catch Exception As Exception
                Trata_Erros(Exception.Message & vbNewLine & "Natureza do Evento: " & MethodBase.GetCurrentMethod().Name, "")
            End Try
        End Sub

#End Region


    End Class

    ''' <summary>
    ''' InterfaceIsDual lets COM clients call these members through the vtable or by name through
    ''' IDispatch; early-bound clients depend on the member order, so new members go at the end and
    ''' existing ones keep their place and signature.
    ''' </summary>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)> _
    <Guid("FF41A7CA-C976-4395-95CA-2BE6140E9FA6")> _
    Public Interface obleTra_Interface
        ''' <summary>
        ''' Returns the picked certificate's distinguished name, "" for no pick, or an exception
        ''' message.
        ''' </summary>
        Function Busca_Nome_X509() As String
        Function Assinar_Elementos_XML(ByVal Ds_Diretorio_Assinadas As String, ByVal ParentElementName As String, ByVal ElementName As String, ByVal Cd_Referencia As Integer) As String
        Function Assinar_XML(ByVal Ds_Diretorio_Assinadas As String, ByVal Cd_Referencia As Integer) As String
        ''' <summary>
        ''' Validates the file at Ds_Path_Arquivo_XML; errors appear as message boxes and only the
        ''' Boolean comes back.
        ''' </summary>
        Function ValidaXml() As Boolean
        ''' <summary>
        ''' Needs the signed file under NFSe\Assinadas for the current Nr_CNPJ and Nr_Documento.
        ''' </summary>
        Function WS_Enviar() As String
        Function WS_Consulta_Lote_RPS() As String
        Function WS_Consulta_Situacao() As String
        Function WS_Consulta_Lote() As String
        ''' <summary>
        ''' Needs the signed cancellation file under NFSe\Canceladas for the current Nr_CNPJ and
        ''' Nr_Documento.
        ''' </summary>
        Function WS_Cancela() As String
        ''' <summary>
        ''' Shows the main form modally; the call returns only when the form closes.
        ''' </summary>
        Sub Inicializa_Metodo_NFSE()
        Sub Set_Software_NFSE(ByVal _Ds_Software_NFSE As String)
        Sub Set_Servico(ByVal _Ds_Servico As String)
        Sub Set_Schema(ByVal _Ds_Schema As String)
        Sub Set_URL_Envio(ByVal _Ds_URL_Envio As String)
        Sub Set_URL_Consulta(ByVal _Ds_URL_Consulta As String)
        Sub Set_URL_Cancelamento(ByVal _Ds_URL_Cancelamento As String)
        Sub Set_CPF_Responsavel(ByVal _Nr_CPF_Responsavel As String)
        Sub Set_Senha_NFSE(ByVal _Ds_Senha_NFSE As String)
        Sub Set_Codigo_Cidade_NFSE(ByVal _Ds_Codigo_Cidade_NFSE As String)
        Sub Set_Nome_Cidade_NFSE(ByVal _Ds_Nome_Cidade_NFSE As String)
        Sub Set_IM_Filial(ByVal _Nr_IM_Filial As String)
        Sub Set_Ambiente_NFSe(ByVal _Nr_Ambiente_NFSE As String)
        Sub Set_Nr_Documento(ByVal _Nr_Documento As String)
        Sub Set_Nr_Lote_NFSe(ByVal _Nr_Lote_NFSe As String)
        Sub Set_Nr_Codigo_Verificacao_NFSe(ByVal _Nr_Codigo_Verificacao_NFSe As String)
        Sub Set_Nr_Protocolo_NFSe(ByVal _Nr_Protocolo_NFSe As String)
        Sub Set_Nr_Inscricao_Municipal(ByVal _Nr_Inscricao_Municipal As String)
        ''' <summary>
        ''' One space opens the picker in Busca_X509 and the WS_* methods; any other text is a
        ''' subject distinguished name to search for.
        ''' </summary>
        Sub Set_Nome_Certificado(ByVal _Ds_Nome_Certificado As String)
        Sub Set_CNPJ(ByVal _Nr_CNPJ As String)
        ''' <summary>
        ''' These getters return stored fields; the WS_* methods return their replies directly and
        ''' do not set them.
        ''' </summary>
        Function Get_XML_Retorno_Envio() As String
        Function Get_XML_Retorno_Consulta_Lote() As String
        Function Get_XML_Retorno_Consulta_Situacao() As String
        Function Get_XML_Retorno_Cancelamento() As String
        Function Get_XML_Assinado() As String
    End Interface
End Class
