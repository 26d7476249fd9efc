' Sends a consMDFeNaoEnc query for one CNPJ to the MDFe web service and exposes the outcome
' through Retorno and ListaRegistro. Consulta resets both on every call and checks the environment
' and certificate. It then builds the request XML and calls the service with the selected client
' certificate. RetornoStatus parses the reply status, and only when that status is 111 does
' Consulta add one MDFe_RetornoNaoEnc per infMDFe element to ListaRegistro.
Imports System.Xml
Imports GALNEVO.Util
Imports GALNEVO.MDFE_Util


<ComClass()>
Public Class MDFe_NaoEncerrados

    Public Property Retorno() As TELVARIX_RETORNOSTATUS

    ''' <summary>
    ''' Filled only by Consulta, which replaces it with a new list at the start of each call, so a
    ''' reference taken earlier keeps the previous results.
    ''' </summary>
    Private lRegistros As ArrayList

    Public ReadOnly Property ListaRegistro() As ArrayList
        Get
            Return lRegistros
        End Get
    End Property

    ''' <summary>
    ''' Returns True when the call and parsing finish, even if the reply status is not 111. Returns
    ''' False on a missing environment, a missing certificate or any exception, with the reason in
    ''' Retorno.xMotivo.
    ''' </summary>
    Public Function Consulta(CNPJ As String, CodigoEstado As Integer, Ambiente As eAmbiente) As Boolean
        Dim bRet As Boolean = False
        lRegistros = New ArrayList
        _Retorno = New TELVARIX_RETORNOSTATUS

        ' This early exit sets only xMotivo. The certificate and exception paths also set cStat to
        ' 999.
        If Ambiente <= 0 Then
            _Retorno.xMotivo = "Você precisa selecionar o ambiente de consulta."
            Return False
        End If

        CNPJ = FormataCampo(CNPJ, FormatarEM.SemPontos, 14, eTZD.TZD_Brasilia)

        ' Opens certificate selection only when no subject is held yet. Appending an empty string
        ' turns a Nothing subject into an empty one before Trim.
        If Trim(TELVARIX_Certificado.sSubject & "") = "" AndAlso Not TELVARIX_Certificado.SelecionarCertificado("", "") Then
            _Retorno.xMotivo = "Você precisa selecionar o certificado digital para realizar a consulta de status."
            _Retorno.cStat = "999"
            Return False
        End If

        Dim XmlRetorno As XmlElement
        Dim Xml As String
        Xml = "<?xml version=""1.0"" encoding=""UTF-8""?>" &
        "<consMDFeNaoEnc  xmlns=""http://www.portalfiscal.inf.br/mdfe"" versao=""3.00"">" &
        "<tpAmb>" & Ambiente & "</tpAmb>" &
        "<xServ>CONSULTAR NÃO ENCERRADOS</xServ>" &
        "<CNPJ>" & CNPJ & "</CNPJ>" &
        "</consMDFeNaoEnc>"

        ' Process-wide setting that affects every later ServicePointManager connection, not only
        ' this call.
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

        Dim servico As MDFeConsNaoEnc.ConsNaoEnc = Nothing
        Try
            servico = New MDFeConsNaoEnc.ConsNaoEnc

            servico.Url = BuscaURLMDfe.BuscaURL(Ambiente).MDFeConsNaoEnc

            Dim cabecmdfe1 As MDFeConsNaoEnc.mdfeCabecMsg = New MDFeConsNaoEnc.mdfeCabecMsg
            cabecmdfe1.versaoDados = "3.00"
            cabecmdfe1.cUF = CodigoEstado
            servico.mdfeCabecMsgValue = cabecmdfe1

            servico.ClientCertificates.Add(TELVARIX_Certificado.oCertificado)

            servico.Timeout = 120000
            servico.InitializeLifetimeService()

            XmlRetorno = servico.mdfeConsNaoEnc(StringTOXml(Xml))

            servico.Dispose()
            servico = Nothing
            cabecmdfe1 = Nothing

            Xml = XmlRetorno.OuterXml

            _Retorno = RetornoStatus(Xml)

            System.Threading.Thread.Sleep(100)

            ' Only status 111 yields records. Any other status leaves ListaRegistro empty while
            ' Consulta still returns True.
            If _Retorno.cStat = 111 Then

                Dim xml_doc As New Xml.XmlDocument
                xml_doc.LoadXml(Xml)
                Dim lista As Xml.XmlNodeList = xml_doc.GetElementsByTagName("infMDFe")

                For Each item As Xml.XmlElement In lista
                    If item.Name = "infMDFe" Then
                        Dim MDFeEncer As New MDFe_RetornoNaoEnc
                        ' A missing chMDFe or nProt child leaves that property unset rather than
                        ' failing the whole parse.
                        If item.Item("chMDFe") IsNot Nothing Then MDFeEncer.Chave = item.Item("chMDFe").InnerText
                        If item.Item("nProt") IsNot Nothing Then MDFeEncer.Protocolo = item.Item("nProt").InnerText
                        lRegistros.Add(MDFeEncer)
                    End If
                Next
            End If
            bRet = True
        Catch ex As Exception
            ' Records already added to lRegistros before a parsing failure stay in the list.
            _Retorno.xMotivo = Err.Description
            _Retorno.cStat = "999"
            bRet = False
        Finally
            ' Covers failures before the in-Try Dispose. On success servico is already Nothing, so
            ' this does nothing.
            If servico IsNot Nothing Then servico.Dispose()
            XmlRetorno = Nothing
            Xml = Nothing
        End Try
        Return bRet
    End Function

End Class
