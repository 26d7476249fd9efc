' Client proxies for the SEFAZ NF-e services, one class per service, all built on ServicoSefaz and
' so speaking SOAP 1.2. Each public method passes the caller's node through Mensagem and then
' hands it to SoapHttpClientProtocol.Invoke. Invoke serializes the node as the request body and
' returns an array whose first element is the answer node. The SOAP action, element names and
' namespaces all come from the attributes built on each class's Ns. The address used is the
' proxy's Url, which the caller sets before calling and ServicoSefaz may rewrite.
Imports System.Web.Services
Imports System.Web.Services.Description
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Xml.Serialization

' The NF-e/NFC-e 4.00 web services (SOAP 1.2, document/literal): each takes its message in
' nfeDadosMsg, in the service's namespace, and answers one XML node.

Public MustInherit Class ServicoNFe
    Inherits ServicoSefaz

    ''' <summary>
    ''' The message that goes inside nfeDadosMsg: a whole document is sent as its root element.
    ''' </summary>
    Protected Shared Function Mensagem(ByVal no As XmlNode) As XmlNode
        ' An XmlDocument is replaced by its root element (enviNFe, envEvento and so on), so the
        ' message carries that element itself; any other node, Nothing included, is returned
        ' unchanged.
        If TypeOf no Is XmlDocument Then Return DirectCast(no, XmlDocument).DocumentElement
        Return no
    End Function
End Class

Namespace NFeAutorizacao4
    ''' <summary>authorization (enviNFe)</summary>
    <WebServiceBinding(Name:="NFeAutorizacao4Soap12", [Namespace]:=NFeAutorizacao4.Ns)>
    Public Class NFeAutorizacao4
        Inherits ServicoNFe
        ''' <summary>
        ''' Ns feeds the binding attribute, the SOAP action and the namespace of both the
        ''' nfeDadosMsg and the nfeResultMsg elements, so changing it changes all of them at once.
        ''' </summary>
        Public Const Ns As String = "http://www.portalfiscal.inf.br/nfe/wsdl/NFeAutorizacao4"

        ''' <summary>
        ''' Bare style puts the nfeDadosMsg element straight into the SOAP body, with no wrapper
        ''' named after the method; the action sent is Ns followed by "/nfeAutorizacaoLote".
        ''' </summary>
        <SoapDocumentMethod(Ns & "/nfeAutorizacaoLote", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Bare)>
        Public Function nfeAutorizacaoLote(<XmlElement([Namespace]:=Ns)> ByVal nfeDadosMsg As XmlNode) As <XmlElement("nfeResultMsg", [Namespace]:=Ns)> XmlNode
            ' The string given to Invoke must equal this method's name, because the framework
            ' finds the method's attributes by that name; element 0 of the results is the answer
            ' node.
            Return DirectCast(Invoke("nfeAutorizacaoLote", New Object() {Mensagem(nfeDadosMsg)})(0), XmlNode)
        End Function
    End Class
End Namespace

Namespace recepcaoevento4
    ''' <summary>the state's events: cancel, CC-e (envEvento)</summary>
    <WebServiceBinding(Name:="NFeRecepcaoEvento4Soap12", [Namespace]:=NFeRecepcaoEvento4.Ns)>
    Public Class NFeRecepcaoEvento4
        Inherits ServicoNFe
        Public Const Ns As String = "http://www.portalfiscal.inf.br/nfe/wsdl/NFeRecepcaoEvento4"

        ''' <summary>
        ''' Same pattern as the authorization call, for the state's event service; only the
        ''' namespace and the operation name differ.
        ''' </summary>
        <SoapDocumentMethod(Ns & "/nfeRecepcaoEvento", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Bare)>
        Public Function nfeRecepcaoEvento(<XmlElement([Namespace]:=Ns)> ByVal nfeDadosMsg As XmlNode) As <XmlElement("nfeResultMsg", [Namespace]:=Ns)> XmlNode
            Return DirectCast(Invoke("nfeRecepcaoEvento", New Object() {Mensagem(nfeDadosMsg)})(0), XmlNode)
        End Function
    End Class
End Namespace

Namespace NFeManifesto
    ''' <summary>the national events: the recipient's manifesto (envEvento)</summary>
    <WebServiceBinding(Name:="NFeRecepcaoEvento4Soap12", [Namespace]:=NFeRecepcaoEvento4.Ns)>
    Public Class NFeRecepcaoEvento4
        Inherits ServicoNFe
        ''' <summary>
        ''' This class has the same name and Ns as the one in recepcaoevento4, and the binding
        ''' attribute above resolves NFeRecepcaoEvento4.Ns to this constant; only the enclosing
        ''' namespace tells the two proxies apart.
        ''' </summary>
        Public Const Ns As String = "http://www.portalfiscal.inf.br/nfe/wsdl/NFeRecepcaoEvento4"

        ''' <summary>
        ''' Unlike the other operations, the answer is read from nfeRecepcaoEventoNFResult, not from
        ''' nfeResultMsg.
        ''' </summary>
        <SoapDocumentMethod(Ns & "/nfeRecepcaoEventoNF", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Bare)>
        Public Function nfeRecepcaoEventoNF(<XmlElement([Namespace]:=Ns)> ByVal nfeDadosMsg As XmlNode) As <XmlElement("nfeRecepcaoEventoNFResult", [Namespace]:=Ns)> XmlNode
            Return DirectCast(Invoke("nfeRecepcaoEventoNF", New Object() {Mensagem(nfeDadosMsg)})(0), XmlNode)
        End Function
    End Class
End Namespace

Namespace nfeinutilizacao4
    ''' <summary>number voiding (inutNFe)</summary>
    <WebServiceBinding(Name:="NFeInutilizacao4Soap12", [Namespace]:=NFeInutilizacao4.Ns)>
    Public Class NFeInutilizacao4
        Inherits ServicoNFe
        Public Const Ns As String = "http://www.portalfiscal.inf.br/nfe/wsdl/NFeInutilizacao4"

        <SoapDocumentMethod(Ns & "/nfeInutilizacaoNF", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Bare)>
        Public Function nfeInutilizacaoNF(<XmlElement([Namespace]:=Ns)> ByVal nfeDadosMsg As XmlNode) As <XmlElement("nfeResultMsg", [Namespace]:=Ns)> XmlNode
            Return DirectCast(Invoke("nfeInutilizacaoNF", New Object() {Mensagem(nfeDadosMsg)})(0), XmlNode)
        End Function
    End Class
End Namespace

Namespace NFeConsultaProtocolo4
    ''' <summary>query by key (consSitNFe)</summary>
    <WebServiceBinding(Name:="NFeConsultaProtocolo4Soap12", [Namespace]:=NFeConsultaProtocolo4.Ns)>
    Public Class NFeConsultaProtocolo4
        Inherits ServicoNFe
        Public Const Ns As String = "http://www.portalfiscal.inf.br/nfe/wsdl/NFeConsultaProtocolo4"

        <SoapDocumentMethod(Ns & "/nfeConsultaNF", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Bare)>
        Public Function nfeConsultaNF(<XmlElement([Namespace]:=Ns)> ByVal nfeDadosMsg As XmlNode) As <XmlElement("nfeResultMsg", [Namespace]:=Ns)> XmlNode
            Return DirectCast(Invoke("nfeConsultaNF", New Object() {Mensagem(nfeDadosMsg)})(0), XmlNode)
        End Function
    End Class
End Namespace

Namespace cadconsultacadastro4
    ''' <summary>taxpayer register query (ConsCad)</summary>
    <WebServiceBinding(Name:="CadConsultaCadastro4Soap12", [Namespace]:=CadConsultaCadastro4.Ns)>
    Public Class CadConsultaCadastro4
        Inherits ServicoNFe
        Public Const Ns As String = "http://www.portalfiscal.inf.br/nfe/wsdl/CadConsultaCadastro4"

        <SoapDocumentMethod(Ns & "/consultaCadastro", Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Bare)>
        Public Function consultaCadastro(<XmlElement([Namespace]:=Ns)> ByVal nfeDadosMsg As XmlNode) As <XmlElement("nfeResultMsg", [Namespace]:=Ns)> XmlNode
            Return DirectCast(Invoke("consultaCadastro", New Object() {Mensagem(nfeDadosMsg)})(0), XmlNode)
        End Function
    End Class
End Namespace

Namespace NFeDistribuicaoDFe
    ''' <summary>the national DF-e distribution (distDFeInt), wrapped in nfeDistDFeInteresse</summary>
    <WebServiceBinding(Name:="NFeDistribuicaoDFeSoap12", [Namespace]:=NFeDistribuicaoDFe.Ns)>
    Public Class NFeDistribuicaoDFe
        Inherits ServicoNFe
        Public Const Ns As String = "http://www.portalfiscal.inf.br/nfe/wsdl/NFeDistribuicaoDFe"

        ''' <summary>
        ''' Wrapped style: the body holds an nfeDistDFeInteresse element in Ns that contains
        ''' nfeDadosMsg, and the answer is read from nfeDistDFeInteresseResult inside the response
        ''' wrapper.
        ''' </summary>
        <SoapDocumentMethod(Ns & "/nfeDistDFeInteresse", RequestNamespace:=Ns, ResponseNamespace:=Ns, Use:=SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function nfeDistDFeInteresse(ByVal nfeDadosMsg As XmlNode) As <XmlElement("nfeDistDFeInteresseResult")> XmlNode
            ' As in the other proxies, a whole distDFeInt document is first reduced to its root
            ' element, which then goes inside nfeDadosMsg.
            Return DirectCast(Invoke("nfeDistDFeInteresse", New Object() {Mensagem(nfeDadosMsg)})(0), XmlNode)
        End Function
    End Class
End Namespace
