' Queries the status of an NF-e or NFC-e by its access key through the protocol-consultation web
' service. ConsultaNFe validates the environment and state and makes sure a certificate is loaded.
' It then builds a consSitNFe request, picks the NF-e or NFC-e endpoint from Modelo, parses the
' reply with RetornoConsulta into Retorno, and saves the raw XML only when a directory is given.
' Unlike the registration query, Proxy is never reset here, so a configured proxy stays in effect
' for later queries.
Imports System.Xml
Imports System.Threading

<ComClass()>
Public Class TELVARIX_ConsultaNFe
    Private _Retorno As TELVARIX_RETORNOCONSULTANFE
    Public Property Retorno() As TELVARIX_RETORNOCONSULTANFE
        Get
            Return _Retorno
        End Get
        Set(ByVal value As TELVARIX_RETORNOCONSULTANFE)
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
    ''' Returns True only after the reply is parsed and, if requested, saved. Validation failures
    ''' return False with only xMotivo set. SalvaRetorno must not be Nothing, because .Trim() is
    ''' called on it before the Try block.
    ''' </summary>
    Public Function ConsultaNFe(ByVal SalvaRetorno As String, ByVal ChaveNFe As String, ByVal CodigoEstado As Integer, ByVal Ambiente As eAmbiente, Optional ByVal ContigenciaScan As TipoEmissao = TipoEmissao.NORMAL, Optional ByVal VersaoAtualNfe As String = "4.00", Optional ByVal Modelo As NFeNFCE = NFeNFCE.NFE) As Boolean
        Dim Result As Boolean = False

        Retorno = New TELVARIX_RETORNOCONSULTANFE

        If Ambiente <= 0 Then
            Retorno.xMotivo = "Você precisa selecionar o ambiente de consulta."
            Exit Function
        End If

        If CodigoEstado <= 0 Then
            Retorno.xMotivo = "Você precisa selecionar o estado de consulta."
            Exit Function
        End If

        If Trim(TELVARIX_Certificado.sSubject) = "" Then
            If TELVARIX_Certificado.SelecionarCertificado("", "") = False Then
                Retorno.xMotivo = "Verifique Certificado"
                Exit Function
            End If
        End If

        If SalvaRetorno.Trim() <> "" Then
            If Right(SalvaRetorno, 1) <> "\" Then SalvaRetorno = SalvaRetorno & "\"
        End If

        Dim BubleXML As String = ""
        Dim XmlDoc As XmlElement
        Dim Servico As GALNEVO.NFeConsultaProtocolo4.NFeConsultaProtocolo4 = Nothing

        ' Concatenating the enum writes its numeric value, e.g. an Ambiente of value 2 gives
        ' <tpAmb>2</tpAmb>.
        BubleXML =
            "<?xml version=""1.0"" encoding=""UTF-8""?><consSitNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""" & VersaoAtualNfe & """>" +
            "<tpAmb>" & Ambiente & "</tpAmb>" +
            "<xServ>CONSULTAR</xServ>" +
            "<chNFe>" & ChaveNFe & "</chNFe>" +
             "</consSitNFe>"

        Try
            Servico = New GALNEVO.NFeConsultaProtocolo4.NFeConsultaProtocolo4

            ' Any Modelo other than NFE uses the NFC-e endpoint.
            If Modelo = NFeNFCE.NFE Then
                Servico.Url = URL.BuscaURL(Convert.ToString(CodigoEstado), Ambiente, ContigenciaScan).UrlNfeConsultaProtocolo
            Else
                Servico.Url = URL.BuscaURL(Convert.ToString(CodigoEstado), Ambiente, ContigenciaScan).NFCEConsultaProtocolo
            End If

            If Trim(Proxy.IP) <> "" Then
                GALNEVO.Proxy.InicializaServicoProxy(Servico, Proxy)
            End If

            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            Servico.ClientCertificates.Add(TELVARIX_Certificado.oCertificado)
            Servico.Timeout = 120000
            Servico.InitializeLifetimeService()

            ' Aqui carregamos o XML do corpo da requisição
            XmlDoc = Servico.nfeConsultaNF(StringTOXml(BubleXML))
            Servico.Dispose()
            Servico = Nothing

            BubleXML = XmlDoc.OuterXml
            ' This adds a fixed one-second delay to every successful query before parsing.
            Thread.Sleep(1000)
            Retorno = RetornoConsulta(BubleXML)

            ' The reply is saved only when a directory was given, named after the key, e.g.
            ' "<dir>\<chave>-sitNFe.xml".
            If SalvaRetorno.Trim() <> "" Then
                GravarXML(SalvaRetorno & ChaveNFe & "-sitNFe.xml", BubleXML)
            End If

            Result = True
        Catch ex As Exception
            ' If the exception comes from the file write, this updates the Retorno already
            ' returned by RetornoConsulta.
            Retorno.cStat = "999"
            Retorno.xMotivo = Err.Description
        Finally
            ' After a successful call Servico is already Nothing, so this dispose only runs when
            ' an exception interrupted the call.
            If Servico IsNot Nothing Then Servico.Dispose()
            XmlDoc = Nothing
            BubleXML = ""
        End Try

        Return Result
    End Function


    Public Sub New()
        ' Starting with a non-null Proxy lets ConsultaNFe read Proxy.IP without a null check.
        Proxy = New TELVARIX_PROXY()
    End Sub

End Class
