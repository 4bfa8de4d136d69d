Option Explicit On

''' <summary>
''' Values set through obleTra_Metodos' setters and read by frm_Principal and by every
''' obleTra_Metodos instance. They are module-level, so the instance the form creates for each
''' job sees what the host set on its own instance.
''' </summary>
Module Variaveis

    Public Ds_Servico As String
    Public Ds_Software_NFSE As String
    Public Ds_Path_Arquivo_XML As String
    Public Ds_Schema As String
    Public Ds_Nome_Certificado As String
    Public Ds_URL_Envio As String
    Public Ds_URL_Consulta As String
    Public Ds_URL_Cancelamento As String
    Public Ds_Senha_NFSE As String
    Public Ds_Codigo_Cidade_NFSE As String
    Public Ds_Nome_Cidade_NFSE As String
    Public Ds_XML_Assinado As String
    Public Ds_XML_Retorno_Envio As String
    Public Ds_XML_Retorno_Consulta_Situacao As String
    Public Ds_XML_Retorno_Consulta_Lote As String
    Public Ds_XML_Retorno_Cancelamento As String
    Public Nr_CNPJ As String
    Public Nr_Documento As String
    Public Nr_Lote_NFSe As String
    Public Nr_Codigo_Verificacao_NFSe As String
    Public Nr_Protocolo_NFSe As String
    Public Nr_Inscricao_Municipal As String
    Public Nr_CPF_Responsavel As String
    Public Nr_IM_Filial As String
    Public Nr_Ambiente_NFSE As String

    Public Formulario As frm_Principal
    Public Formulario_Proxy As frm_Senha_Proxy

End Module
