' Queries a taxpayer's registration status by state registration (IE) or CNPJ through a SOAP web
' service, using a client certificate on the connection. ConsultaCadastro validates its inputs,
' makes sure a certificate is loaded, builds a ConsCad request and sends it to the URL chosen for
' the state, environment and emission type. It then parses the reply into Retorno and writes the
' raw reply to disk. The Proxy property is applied only when its IP is non-blank, and it is reset
' to a new instance after every call that reaches the service step, so a proxy must be set again
' before each such query.
Imports System.Xml

<ComClass()>
Public Class TELVARIX_ConsultaCadastro
    Private _Retorno As TELVARIX_RETORNO
    Public Property Retorno() As TELVARIX_RETORNO
        Get
            Return _Retorno
        End Get
        Set(ByVal value As TELVARIX_RETORNO)
            _Retorno = value
        End Set
    End Property

    Private _proxy As TELVARIX_PROXY
    Public Property Proxy() As TELVARIX_PROXY
        Get
            Return _proxy
        End Get
        Set(ByVal value As TELVARIX_PROXY)
            _proxy = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when the request, the parse and the file write all succeed. On a
    ''' validation failure it returns False with only xMotivo set, and on any exception cStat
    ''' becomes "999" with the error description.
    ''' </summary>
    Public Function ConsultaCadastro(ByVal SalvaRetorno As String, ByVal IE As String, ByVal CNPJ As String, ByVal CodigoEstado As Byte, ByVal Ambiente As eAmbiente, Optional ByVal ContigenciaScan As TipoEmissao = TipoEmissao.NORMAL, Optional ByVal VersaoAtualNfe As String = "2.00") As Boolean
        Dim Result As Boolean = False

        ' Retorno is replaced on every call, so results from a previous query never remain in it.
        Retorno = New TELVARIX_RETORNO

        If Ambiente <= 0 Then
            Retorno.xMotivo = "Você precisa selecionar o ambiente de consulta."
            Exit Function
        End If

        If CodigoEstado <= 0 Then
            Retorno.xMotivo = "Você precisa selecionar o estado de consulta."
            Exit Function
        End If

        ' SelecionarCertificado is called with empty arguments only when no certificate subject is
        ' loaded yet; otherwise the shared certificate state is reused.
        If Trim(TELVARIX_Certificado.sSubject) = "" Then
            If TELVARIX_Certificado.SelecionarCertificado("", "") = False Then
                Retorno.xMotivo = "Verifique Certificado"
                Exit Function
            End If
        End If

        ' A trailing backslash is added so the file name below can be appended directly; a blank
        ' path stays blank.
        If Trim(SalvaRetorno) <> "" Then
            If Right(SalvaRetorno, 1) <> "\" Then SalvaRetorno = SalvaRetorno & "\"
        End If

        Dim BubleXML As String = ""
        Dim XmlDoc As XmlElement

        ' IE takes precedence: when it is non-empty the CNPJ argument is ignored, e.g. IE "123"
        ' with CNPJ "456" sends only <IE>123</IE>.
        If Len(IE) > 0 Then
            BubleXML = ("" + ("<?xml version=""1.0"" encoding=""UTF-8""?><ConsCad xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""" & VersaoAtualNfe & """>" +
                              ("<infCons>" + ("<xServ>CONS-CAD</xServ>" +
                                              ("<UF>" & ConverteEstado(CodigoEstado) & "</UF>" +
                                               ("<IE>" & IE & "</IE>" +
                                                        ("</infCons>" & "</ConsCad>")))))))
        Else
            BubleXML = ("" + ("<?xml version=""1.0"" encoding=""UTF-8""?><ConsCad xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""" & VersaoAtualNfe & """>" +
                              ("<infCons>" + ("<xServ>CONS-CAD</xServ>" +
                                              ("<UF>" & ConverteEstado(CodigoEstado) & "</UF>" +
                                               ("<CNPJ>" & CNPJ & "</CNPJ>" +
                                                        ("</infCons>" & "</ConsCad>")))))))
        End If


        Dim Servico As GALNEVO.cadconsultacadastro4.CadConsultaCadastro4 = Nothing
        Try
            Servico = New GALNEVO.cadconsultacadastro4.CadConsultaCadastro4()
            ' The endpoint depends on the state code (passed as its decimal string), the
            ' environment and the contingency emission type.
            Servico.Url = URL.BuscaURL(Convert.ToString(CodigoEstado), Ambiente, ContigenciaScan).UrlNfeConsultaCadastro

            If Trim(Proxy.IP) <> "" Then
                GALNEVO.Proxy.InicializaServicoProxy(Servico, Proxy)
            End If

            ' This sets TLS 1.2 process-wide through ServicePointManager, so it also affects other
            ' connections in the same process.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            Servico.ClientCertificates.Add(TELVARIX_Certificado.oCertificado)
            ' The timeout is in milliseconds: 120000 is two minutes.
            Servico.Timeout = 120000
            Servico.InitializeLifetimeService()

            ' Aqui carregamos o XML do corpo da requisição
            XmlDoc = Servico.consultaCadastro(StringTOXml(BubleXML))
            Servico.Dispose()
            ' Setting the variable to Nothing keeps the Finally block from disposing the service a
            ' second time.
            Servico = Nothing

            BubleXML = ""
            BubleXML = XmlDoc.OuterXml
            Retorno = LerReciboConsulta(BubleXML)

            If Trim(IE) <> "" Then
                ' The file is named after the IE or the CNPJ, e.g. "C:\ret\" and IE "123" give
                ' C:\ret\123-sitCad.xml.
                GravarXML(SalvaRetorno & IE & "-sitCad.xml", BubleXML)
            Else
                GravarXML(SalvaRetorno & CNPJ & "-sitCad.xml", BubleXML)
            End If

            Result = True
        Catch ex As Exception
            ' If the exception comes from the file write, this updates the Retorno already filled
            ' in by LerReciboConsulta.
            Retorno.cStat = "999"
            Retorno.xMotivo = Err.Description
        Finally
            If Servico IsNot Nothing Then
                Servico.Dispose()
                Servico = Nothing
            End If
            XmlDoc = Nothing
            Proxy = New TELVARIX_PROXY()
            BubleXML = ""
        End Try

        Return Result
    End Function

    Public Sub New()
        ' Starting with a non-null Proxy lets ConsultaCadastro read Proxy.IP without a null check.
        Proxy = New TELVARIX_PROXY()
    End Sub

End Class
