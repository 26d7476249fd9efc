' Builds, signs and sends a cancellation event for an issued note, then records the reply. The
' event XML is written to a temporary file, its infEvento element is signed through
' TELVARIX_Assinatura, and TELVARIX_LoteNFe wraps the signed file in a batch. The batch is posted
' to an event web service whose URL depends on state, environment, emission type and model. The
' reply is parsed into Retorno: status 135 or 155 saves the protocol and the authorized XML, and
' any other status saves an error file.
Imports System.Xml
Imports System.Web.Services.Protocols
<Microsoft.VisualBasic.ComClass()> Public Class TELVARIX_Cancelamento

#Region "Methods"
    ''' <summary>
    ''' Retorno is replaced with a new instance at the start of each call, so the result of an
    ''' earlier call is lost.
    ''' </summary>
    Public _Retorno As TELVARIX_RETORNOEVENTO
    Public Property Retorno() As TELVARIX_RETORNOEVENTO
        Get
            Return _Retorno
        End Get
        Set(ByVal value As TELVARIX_RETORNOEVENTO)
            _Retorno = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Starts as a new TELVARIX_PROXY; a blank IP means no proxy is applied to the web service
    ''' client.
    ''' </summary>
    Private _proxy As New TELVARIX_PROXY
    Public Property Proxy() As TELVARIX_PROXY
        Get
            Return _proxy
        End Get
        Set(ByVal value As TELVARIX_PROXY)
            _proxy = value
        End Set
    End Property
    ''' <summary>
    ''' Returns True only when the service answers 135 or 155. Checks on the inputs fail with cStat
    ''' 999 and a message in Retorno, and an error while writing the event file also returns False.
    ''' DataHora is formatted through TELVARIX_DIVERSOS.FormataCampo using TZD.
    ''' </summary>
    Public Function TELVARIX_Cancelamento(ByVal PastaArqTemporario As String, ByVal SalvarAutorizado_XML_Em As String, ByVal Schema As String, ByVal Ambiente As Util.eAmbiente, ByVal CodigoEstado As Byte, ByVal CNPJ_CPF As String, ByVal ChaveNotaEmitida As String, ByVal DataHora As String, ByVal SequEvento As String, ByVal Justificativa As String, ByVal NumeroProtocoloAutorizacao As String, Optional ByVal CodigoEvento As String = "110111", Optional ByVal VersaoEvento As String = "1.00", Optional ByVal Contigencia As Util.TipoEmissao = Util.TipoEmissao.NORMAL, Optional ByVal TZD As TELVARIX_DIVERSOS.eTZD = TELVARIX_DIVERSOS.eTZD.TZD_Brasilia, Optional ByVal Modelo As Util.NFeNFCE = Util.NFeNFCE.NFE) As Boolean
        Dim assinar As New TELVARIX_Assinatura
        Dim oValidar As New TELVARIX_Validar
        Dim strXMLRetornoEnvio As String
        Dim XMLRetornoConsulta As Xml.XmlElement
        TELVARIX_Cancelamento = False
        Retorno = New TELVARIX_RETORNOEVENTO
        ' An existing temp folder gets a trailing backslash; a missing one falls back to the
        ' system temp path, which already ends with a separator.
        If Util.VerificaDiretorio(PastaArqTemporario) = True Then
            If Not Microsoft.VisualBasic.Right(PastaArqTemporario.Trim, 1) = "\" Then
                PastaArqTemporario = PastaArqTemporario & "\"
            End If
        Else
            PastaArqTemporario = System.IO.Path.GetTempPath
        End If


        ' Ambiente and CodigoEstado must be positive; an unselected value of zero stops here with
        ' cStat 999 before any file is written.
        If Ambiente <= 0 Then
            Retorno.xMotivo = "Você precisa selecionar o ambiente de Cancelamento."
            Retorno.cStat = "999"
            Exit Function
        End If
        If CodigoEstado <= 0 Then
            Retorno.xMotivo = "Você precisa selecionar o estado de Cancelamento."
            Retorno.cStat = "999"
            Exit Function
        End If


        If SalvarAutorizado_XML_Em.Trim = "" Then
            Retorno.xMotivo = "Informe Caminho para salvar arquivo de Retorno"
            Retorno.cStat = "999"
            Return False
        End If
        ' Trailing separators are ensured for all three folders so the paths below can be built by
        ' plain concatenation, e.g. "temp" becomes "temp\".
        If Not Microsoft.VisualBasic.Right(PastaArqTemporario.Trim, 1) = "\" Then
            PastaArqTemporario = PastaArqTemporario + "\"
        End If
        If Not Microsoft.VisualBasic.Right(SalvarAutorizado_XML_Em.Trim, 1) = "\" Then
            SalvarAutorizado_XML_Em = SalvarAutorizado_XML_Em + "\"
        End If
        If Not Microsoft.VisualBasic.Right(Schema.Trim, 1) = "\" Then
            Schema = Schema + "\"
        End If


        ' The id joins the event code, the key and the sequence padded to two digits: code 110111,
        ' key K and SequEvento "1" give 110111K01. This conversion runs outside any Try, so
        ' non-numeric SequEvento throws to the caller.
        Dim id As String = CodigoEvento.Trim + ChaveNotaEmitida.Trim + CDbl(SequEvento.Trim).ToString("00")

        ' The unsigned event goes to <id>-ped-can.xml in the temp folder, replacing any earlier
        ' file of that name.
        Dim tra As System.IO.StreamWriter = System.IO.File.CreateText(PastaArqTemporario & id & "-ped-can.xml")

        Try

            ' The justification is escaped, so markup characters such as & or < in it are written
            ' as plain text.
            tra.WriteLine("<evento versao=" & Chr(34) & VersaoEvento.Trim & Chr(34) & " xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & ">")
            ' The Id attribute is the id prefixed with ID, and the signer builds its reference URI
            ' from this attribute.
            tra.WriteLine("<infEvento Id=" & Chr(34) & "ID" & id.Trim & Chr(34) & ">")
            tra.WriteLine("<cOrgao>" & CodigoEstado & "</cOrgao>")
            tra.WriteLine("<tpAmb>" & Ambiente & "</tpAmb>")
            tra.WriteLine("<CNPJ>" + CNPJ_CPF.Trim + "</CNPJ>")
            tra.WriteLine("<chNFe>" + ChaveNotaEmitida.Trim + "</chNFe>")
            tra.WriteLine("<dhEvento>" & TELVARIX_DIVERSOS.FormataCampo(DataHora, TELVARIX_DIVERSOS.FormatarEM.DataHora, "", TZD) & "</dhEvento>")
            tra.WriteLine("<tpEvento>" & CodigoEvento.Trim & "</tpEvento>")
            ' nSeqEvento is written unpadded, so "01" becomes 1, unlike the two-digit form inside
            ' the id.
            tra.WriteLine("<nSeqEvento>" & CInt(SequEvento.Trim) & "</nSeqEvento>")
            tra.WriteLine("<verEvento>" & VersaoEvento & "</verEvento>")
            tra.WriteLine("<detEvento versao=" & Chr(34) & VersaoEvento & Chr(34) & ">")
            tra.WriteLine("<descEvento>" & "Cancelamento" & "</descEvento>")
            tra.WriteLine("<nProt>" & NumeroProtocoloAutorizacao.Trim & "</nProt>")
            tra.WriteLine("<xJust>" & System.Security.SecurityElement.Escape(Justificativa.Trim) & "</xJust>")
            tra.WriteLine("</detEvento>")
            tra.WriteLine("</infEvento>")
            tra.WriteLine("</evento>")
            tra.Close()


        Catch e As Exception
            Retorno.xMotivo = e.Message
            Retorno.cStat = "999"
            tra.Close()
            Return False
        Finally
            tra = Nothing
        End Try

        ' A certificate is selected if none is loaded; failure stops with cStat 999 and leaves the
        ' unsigned file on disk.
        If Trim(TELVARIX_Certificado.sSubject) = "" Then
            If Not TELVARIX_Certificado.SelecionarCertificado("", "") = True Then
                Retorno.xMotivo = "Verifique Certificado!!"
                Retorno.cStat = "999"
                Exit Function
            End If
        End If

        ' Signing reads the -ped-can file and writes the signed copy to <id>-Eventocan.xml; on
        ' failure the signer's own reason is appended to xMotivo.
        If Not assinar.Assinar(PastaArqTemporario & id & "-ped-can.xml", "infEvento", PastaArqTemporario & id & "-Eventocan.xml") Then

            Retorno.xMotivo = "Não assinado,verifique Certificado!!! - " & assinar.Retorno.xMotivo
            Retorno.cStat = "999"
            Exit Function
        End If

        ' The batch path is read back from TELVARIX_LoteNFe.xSalvarLoteEm, shared state that the
        ' success branch below reads again when building the authorized XML.
        TELVARIX_LoteNFe.GerarLoteNfe(PastaArqTemporario & id & "-Eventocan.xml", Util.eLote.LoteCan, PastaArqTemporario, "1.00", PastaArqTemporario, False, 0)
        strXMLRetornoEnvio = Util.XmlToString(TELVARIX_LoteNFe.xSalvarLoteEm)
        Dim CNFE As GALNEVO.recepcaoevento4.NFeRecepcaoEvento4 = Nothing

        Try

            CNFE = New GALNEVO.recepcaoevento4.NFeRecepcaoEvento4
            If Trim(Proxy.IP) <> "" Then
                GALNEVO.Proxy.InicializaServicoProxy(CNFE, Proxy)
            End If

            ' NF-e uses the UrlNfeEvento address and any other model uses NFCECancelamento, both
            ' looked up by state, environment and emission type.
            If Modelo = Util.NFeNFCE.NFE Then
                CNFE.Url = URL.BuscaURL(CodigoEstado, CStr(Ambiente), Contigencia).UrlNfeEvento
            Else
                CNFE.Url = URL.BuscaURL(CodigoEstado, CStr(Ambiente), Contigencia).NFCECancelamento
            End If


            CNFE.ClientCertificates.Add(TELVARIX_Certificado.oCertificado)
            ' The timeout is 120000 ms, two minutes, and TLS 1.2 is set process-wide through
            ' ServicePointManager before the call.
            CNFE.Timeout = 120000
            CNFE.InitializeLifetimeService()
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            XMLRetornoConsulta = CNFE.nfeRecepcaoEvento(Util.StringTOXml(strXMLRetornoEnvio))
            CNFE.Dispose()
            CNFE = Nothing
            strXMLRetornoEnvio = XMLRetornoConsulta.OuterXml
            Retorno = Util.RetornoEvento(strXMLRetornoEnvio)
            Retorno.ChaveEvento = id
            ' Any status other than 135 and 155 is a failure: the batch is generated again with
            ' its boolean argument True, and the reply is saved as -sit-can_ERRO.xml.
            If Retorno.cStat <> "135" And Retorno.cStat <> "155" Then
                TELVARIX_Cancelamento = False
                TELVARIX_LoteNFe.GerarLoteNfe(PastaArqTemporario & id & "-Eventocan.xml", Util.eLote.LoteCan, PastaArqTemporario, "1.00", PastaArqTemporario, True, 0)
                Util.GravarXML(PastaArqTemporario & id & "-sit-can_ERRO.xml", strXMLRetornoEnvio)
            Else
                TELVARIX_Cancelamento = True
                ' On success the reply is saved as -canProt.xml and combined with the batch file
                ' into the authorized XML under SalvarAutorizado_XML_Em, named from id.
                Util.GravarXML(PastaArqTemporario & id & "-canProt.xml", strXMLRetornoEnvio)
                Util.CriarXmlAutorizado(TELVARIX_LoteNFe.xSalvarLoteEm, PastaArqTemporario & id & "-canProt.xml", SalvarAutorizado_XML_Em, id)
            End If

        Catch ex As Exception
            ' Any exception from the call or from handling the reply regenerates the batch with
            ' the True argument and reports Err.Description with cStat 999.
            TELVARIX_LoteNFe.GerarLoteNfe(PastaArqTemporario & id & "-Eventocan.xml", Util.eLote.LoteCan, PastaArqTemporario, "1.00", PastaArqTemporario, True, 0)
            Retorno.xMotivo = Err.Description
            Retorno.cStat = "999"
            TELVARIX_Cancelamento = False
            Exit Function
        Finally
            ' CNFE is set to Nothing after the normal Dispose, so this disposes it only when an
            ' exception skipped that step.
            If CNFE IsNot Nothing Then
                CNFE.Dispose()
            End If
            XMLRetornoConsulta = Nothing
            assinar = Nothing
            oValidar = Nothing
            ' Proxy is emptied after every send, so a proxy must be set again before reusing this
            ' instance.
            Proxy = New TELVARIX_PROXY
        End Try


    End Function

End Class
