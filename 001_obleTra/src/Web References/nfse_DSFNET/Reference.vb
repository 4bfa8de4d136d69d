''' <summary>
''' Client of the city's DSFNET "LoteRps" web service (the project's web reference nfse_DSFNET).
''' Each operation sends the request XML as one string and returns the response XML as one
''' string.
''' </summary>
Namespace nfse_DSFNET

    <System.Web.Services.WebServiceBindingAttribute(Name:="LoteRpsSoapBinding", [Namespace]:="http://localhost:8080/WsNFe2/LoteRps.jws")> _
    Partial Public Class LoteRpsService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' The endpoint address is read from the application setting
        ''' obleTra_nfse_DSFNET_LoteRpsService when the client is constructed; Url can be reassigned
        ''' afterwards to reach another address.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Me.Url = My.Settings.obleTra_nfse_DSFNET_LoteRpsService
        End Sub

        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://localhost:8080/WsNFe2/LoteRps.jws", ResponseNamespace:="http://localhost:8080/WsNFe2/LoteRps.jws")> _
        Public Function enviar(ByVal mensagemXml As String) As <System.Xml.Serialization.SoapElementAttribute("enviarReturn")> String
            ' Invoke returns the response's out values, and element 0 is enviarReturn, the
            ' response XML as text; a SOAP fault comes back as an exception from Invoke, not as a
            ' string.
            Return CType(Me.Invoke("enviar", New Object() {mensagemXml})(0), String)
        End Function

        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://localhost:8080/WsNFe2/LoteRps.jws", ResponseNamespace:="http://localhost:8080/WsNFe2/LoteRps.jws")> _
        Public Function consultarLote(ByVal mensagemXml As String) As <System.Xml.Serialization.SoapElementAttribute("consultarLoteReturn")> String
            Return CType(Me.Invoke("consultarLote", New Object() {mensagemXml})(0), String)
        End Function

        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://localhost:8080/WsNFe2/LoteRps.jws", ResponseNamespace:="http://localhost:8080/WsNFe2/LoteRps.jws")> _
        Public Function consultarNFSeRps(ByVal mensagemXml As String) As <System.Xml.Serialization.SoapElementAttribute("consultarNFSeRpsReturn")> String
            ' The answer is the consultarNFSeRpsReturn element's text.
            Return CType(Me.Invoke("consultarNFSeRps", New Object() {mensagemXml})(0), String)
        End Function

        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://localhost:8080/WsNFe2/LoteRps.jws", ResponseNamespace:="http://localhost:8080/WsNFe2/LoteRps.jws")> _
        Public Function cancelar(ByVal mensagemXml As String) As <System.Xml.Serialization.SoapElementAttribute("cancelarReturn")> String
            ' Same wrapping for cancelar; the result string is the cancellation's response XML.
            Return CType(Me.Invoke("cancelar", New Object() {mensagemXml})(0), String)
        End Function

    End Class

End Namespace
