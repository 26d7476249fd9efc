' These are SOAP client proxies for five MDF-e operations: lot reception, its result, events, the
' open-MDF-e query and service status. Each proxy sits in its own namespace so that each can
' declare a header class with the same name, mdfeCabecMsg, bound to its own service's XML
' namespace. Every proxy derives from ServicoSefaz and forwards to the inherited Invoke with its
' operation name. The caller fills mdfeCabecMsgValue with cUF and versaoDados before calling the
' operation method, and reads back the XmlNode it returns.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Xml.Serialization

' The MDF-e 3.00 web services (SOAP 1.2, document/literal, bare): each takes the message in
' mdfeDadosMsg and the mdfeCabecMsg header (cUF, versaoDados), both in the service's namespace.

Namespace MDFeAutorizacao
    ''' <summary>
    ''' Tying XmlType and XmlRoot to the service's Ns places the header element and its fields in
    ''' that service's namespace. Sharing the class name across namespaces works only because each
    ''' copy points at its own Ns.
    ''' </summary>
    <XmlType([Namespace]:=Recepcao.Ns), XmlRoot([Namespace]:=Recepcao.Ns, IsNullable:=False)>
    Public Class mdfeCabecMsg
        Inherits SoapHeader
        ''' <summary>
        ''' The two fields are serialized as the header's child elements cUF and versaoDados,
        ''' carried as text.
        ''' </summary>
        Public cUF As String
        Public versaoDados As String
    End Class

    ''' <summary>
    ''' The binding name and namespace identify this proxy's SOAP 1.2 port.
    ''' </summary>
    <WebServiceBinding(Name:="MDFeRecepcaoSoap12", [Namespace]:=Recepcao.Ns)>
    Public Class Recepcao
        Inherits ServicoSefaz
        ''' <summary>
        ''' Ns feeds the binding, the header, the SOAPAction and the parameter and result elements,
        ''' so changing it changes all four together.
        ''' </summary>
        Public Const Ns As String = "http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRecepcao"
        ''' <summary>
        ''' The field name must match the string in the SoapHeader attribute below. With InOut, the
        ''' header is sent from this field, and the one in the response is written back into it.
        ''' </summary>
        Public mdfeCabecMsgValue As mdfeCabecMsg

        ''' <summary>
        ''' The SOAPAction becomes Ns followed by "/mdfeRecepcaoLote". Bare style makes the
        ''' mdfeDadosMsg element the body's content directly, with no wrapper element named after
        ''' the operation.
        ''' </summary>
        <SoapHeader("mdfeCabecMsgValue", Direction:=SoapHeaderDirection.InOut)>
        <SoapDocumentMethod(Ns & "/mdfeRecepcaoLote", Use:=Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Bare)>
        Public Function mdfeRecepcaoLote(<XmlElement([Namespace]:=Ns)> ByVal mdfeDadosMsg As XmlNode) As <XmlElement("mdfeRecepcaoLoteResult", [Namespace]:=Ns)> XmlNode
            ' Invoke finds this method's attributes by the name passed, so the string must equal
            ' the method name. Index 0 of the returned array is the mdfeRecepcaoLoteResult node.
            Return CType(Invoke("mdfeRecepcaoLote", New Object() {mdfeDadosMsg})(0), XmlNode)
        End Function
    End Class
End Namespace

Namespace MDFeRetAutorizacao
    ''' <summary>
    ''' This is the same header shape, bound to the reception-result namespace.
    ''' </summary>
    <XmlType([Namespace]:=RetRecepcao.Ns), XmlRoot([Namespace]:=RetRecepcao.Ns, IsNullable:=False)>
    Public Class mdfeCabecMsg
        Inherits SoapHeader
        Public cUF As String
        Public versaoDados As String
    End Class

    ''' <summary>
    ''' This is the proxy for reading the result of an earlier lot reception.
    ''' </summary>
    <WebServiceBinding(Name:="MDFeRetRecepcaoSoap12", [Namespace]:=RetRecepcao.Ns)>
    Public Class RetRecepcao
        Inherits ServicoSefaz
        Public Const Ns As String = "http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRetRecepcao"
        Public mdfeCabecMsgValue As mdfeCabecMsg

        ''' <summary>
        ''' The SOAPAction is Ns followed by "/mdfeRetRecepcao".
        ''' </summary>
        <SoapHeader("mdfeCabecMsgValue", Direction:=SoapHeaderDirection.InOut)>
        <SoapDocumentMethod(Ns & "/mdfeRetRecepcao", Use:=Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Bare)>
        Public Function mdfeRetRecepcao(<XmlElement([Namespace]:=Ns)> ByVal mdfeDadosMsg As XmlNode) As <XmlElement("mdfeRetRecepcaoResult", [Namespace]:=Ns)> XmlNode
            ' Element 0 is the node deserialized from mdfeRetRecepcaoResult.
            Return CType(Invoke("mdfeRetRecepcao", New Object() {mdfeDadosMsg})(0), XmlNode)
        End Function
    End Class
End Namespace

Namespace MDFeRecepcaoEvento
    ''' <summary>
    ''' This is the header for the event service.
    ''' </summary>
    <XmlType([Namespace]:=RecepcaoEvento.Ns), XmlRoot([Namespace]:=RecepcaoEvento.Ns, IsNullable:=False)>
    Public Class mdfeCabecMsg
        Inherits SoapHeader
        Public cUF As String
        Public versaoDados As String
    End Class

    ''' <summary>
    ''' Cancelling, closing and adding a driver are events, so all three go through this proxy.
    ''' </summary>
    <WebServiceBinding(Name:="MDFeRecepcaoEventoSoap12", [Namespace]:=RecepcaoEvento.Ns)>
    Public Class RecepcaoEvento
        Inherits ServicoSefaz
        Public Const Ns As String = "http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeRecepcaoEvento"
        Public mdfeCabecMsgValue As mdfeCabecMsg

        ''' <summary>
        ''' The SOAPAction is Ns followed by "/mdfeRecepcaoEvento".
        ''' </summary>
        <SoapHeader("mdfeCabecMsgValue", Direction:=SoapHeaderDirection.InOut)>
        <SoapDocumentMethod(Ns & "/mdfeRecepcaoEvento", Use:=Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Bare)>
        Public Function mdfeRecepcaoEvento(<XmlElement([Namespace]:=Ns)> ByVal mdfeDadosMsg As XmlNode) As <XmlElement("mdfeRecepcaoEventoResult", [Namespace]:=Ns)> XmlNode
            ' Element 0 is the mdfeRecepcaoEventoResult node.
            Return CType(Invoke("mdfeRecepcaoEvento", New Object() {mdfeDadosMsg})(0), XmlNode)
        End Function
    End Class
End Namespace

Namespace MDFeConsNaoEnc
    ''' <summary>
    ''' This is the header for the open-MDF-e query.
    ''' </summary>
    <XmlType([Namespace]:=ConsNaoEnc.Ns), XmlRoot([Namespace]:=ConsNaoEnc.Ns, IsNullable:=False)>
    Public Class mdfeCabecMsg
        Inherits SoapHeader
        Public cUF As String
        Public versaoDados As String
    End Class

    ''' <summary>
    ''' This is the proxy that lists MDF-e documents not yet closed.
    ''' </summary>
    <WebServiceBinding(Name:="MDFeConsNaoEncSoap12", [Namespace]:=ConsNaoEnc.Ns)>
    Public Class ConsNaoEnc
        Inherits ServicoSefaz
        Public Const Ns As String = "http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeConsNaoEnc"
        Public mdfeCabecMsgValue As mdfeCabecMsg

        ''' <summary>
        ''' The SOAPAction is Ns followed by "/mdfeConsNaoEnc".
        ''' </summary>
        <SoapHeader("mdfeCabecMsgValue", Direction:=SoapHeaderDirection.InOut)>
        <SoapDocumentMethod(Ns & "/mdfeConsNaoEnc", Use:=Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Bare)>
        Public Function mdfeConsNaoEnc(<XmlElement([Namespace]:=Ns)> ByVal mdfeDadosMsg As XmlNode) As <XmlElement("mdfeConsNaoEncResult", [Namespace]:=Ns)> XmlNode
            ' Element 0 is the mdfeConsNaoEncResult node.
            Return CType(Invoke("mdfeConsNaoEnc", New Object() {mdfeDadosMsg})(0), XmlNode)
        End Function
    End Class
End Namespace

Namespace MDFeConsultaStatus
    ''' <summary>
    ''' This header refers to MDFeStatusServicoService.Ns, because this class name does not follow
    ''' the namespace name as the others do.
    ''' </summary>
    <XmlType([Namespace]:=MDFeStatusServicoService.Ns), XmlRoot([Namespace]:=MDFeStatusServicoService.Ns, IsNullable:=False)>
    Public Class mdfeCabecMsg
        Inherits SoapHeader
        Public cUF As String
        Public versaoDados As String
    End Class

    ''' <summary>
    ''' The class name differs from its namespace MDFeConsultaStatus, so callers must use this full
    ''' name.
    ''' </summary>
    <WebServiceBinding(Name:="MDFeStatusServicoSoap12", [Namespace]:=MDFeStatusServicoService.Ns)>
    Public Class MDFeStatusServicoService
        Inherits ServicoSefaz
        Public Const Ns As String = "http://www.portalfiscal.inf.br/mdfe/wsdl/MDFeStatusServico"
        Public mdfeCabecMsgValue As mdfeCabecMsg

        ''' <summary>
        ''' The operation and SOAPAction end in "mdfeStatusServicoMDF", not in the class name.
        ''' </summary>
        <SoapHeader("mdfeCabecMsgValue", Direction:=SoapHeaderDirection.InOut)>
        <SoapDocumentMethod(Ns & "/mdfeStatusServicoMDF", Use:=Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Bare)>
        Public Function mdfeStatusServicoMDF(<XmlElement([Namespace]:=Ns)> ByVal mdfeDadosMsg As XmlNode) As <XmlElement("mdfeStatusServicoMDFResult", [Namespace]:=Ns)> XmlNode
            ' Element 0 is the mdfeStatusServicoMDFResult node.
            Return CType(Invoke("mdfeStatusServicoMDF", New Object() {mdfeDadosMsg})(0), XmlNode)
        End Function
    End Class
End Namespace
