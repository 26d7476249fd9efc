' Builds, signs and sends a correction-letter event for an issued electronic invoice, and writes
' the processed event file when the reply accepts it. TELVARIX_EnviaCCe writes the event XML into
' a temporary folder and has TELVARIX_Assinatura sign the infEvento element. It then wraps the
' event in a batch through TELVARIX_LoteNFe, posts the batch to the state's event endpoint using
' the shared certificate from TELVARIX_Certificado, and parses the reply into Retorno. On an
' accepted status it passes the batch file and the saved reply to TELVARIX_CCe_CriaXMLAprovado,
' which joins the evento element and the retEvento element into one procEventoNFe document. A
' certificate must already be selected in TELVARIX_Certificado before a send.
Imports System.Runtime.InteropServices
Imports System.Xml
Imports GALNEVO.Util
Imports GALNEVO.TELVARIX_DIVERSOS

''' <summary>
''' Exposed to COM through the interface ComClass generates. COM clients create it through the
''' parameterless constructor below.
''' </summary>
<ComClass()>
Public Class TELVARIX_CCe

    ''' <summary>
    ''' Replaced by a new instance at the start of each send, so it only describes the most recent
    ''' call; cStat "999" marks failures detected locally rather than reported by the service.
    ''' </summary>
    Private _Retorno As TELVARIX_RETORNOEVENTO
    ''' <summary>
    ''' Holds an empty TELVARIX_PROXY from the constructor onward; it is applied to the web-service
    ''' client only when its IP is non-blank.
    ''' </summary>
    Private _proxy As TELVARIX_PROXY

    ''' <summary>
    ''' Acesso as propriedades de RetornoEvento
    ''' </summary>
    Property Retorno As TELVARIX_RETORNOEVENTO
        Get
            Retorno = _Retorno
        End Get
        Set(value As TELVARIX_RETORNOEVENTO)
            _Retorno = value
        End Set
    End Property

    ''' <summary>
    ''' Informações sobre o Proxy
    ''' </summary>
    Property Proxy As TELVARIX_PROXY
        Get
            Proxy = _proxy
        End Get
        Set(value As TELVARIX_PROXY)
            _proxy = value
        End Set
    End Property

    ''' <summary>
    ''' Creating the proxy object here means Proxy is non-null on a fresh instance, which the IP
    ''' check in TELVARIX_EnviaCCe depends on.
    ''' </summary>
    Public Sub New()
        Proxy = New TELVARIX_PROXY
    End Sub

    ''' <summary>
    ''' TELVARIX_EnviaCCe - Envia Carta de correção para SEFAZ
    ''' </summary>
    ''' <param name="PastaArqTemporario">Pasta para criação de arquivo temporário.</param>
    ''' <param name="ChaveNotaEmitida">Recebe o valor da Id da NotaFiscal</param>
    ''' <param name="CodigoEvento">Código do Evento (110110 para Carta de Correção)</param>
    ''' <param name="Contigencia">Informar se esta em Contigência</param>
    ''' <param name="CNPJ_CPF">CNPJ de quem esta enviando a CCe</param>
    ''' <param name="CodigoEstado">Codigo do Estado</param>
    ''' <param name="DataHora">string com a Data e Hora do Evento</param>
    ''' <param name="Modelo">Modelo da Nota Fiscal eletonica do Evento (NFe ou NFCe)</param>
    Function TELVARIX_EnviaCCe(ByVal PastaArqTemporario As String,
                           ByRef SalvarXMLAutorizadoEm As String,
                           ByVal Ambiente As eAmbiente,
                           ByVal CodigoEstado As Byte,
                           ByVal CNPJ_CPF As String,
                           ByVal ChaveNotaEmitida As String,
                           ByVal DataHora As String,
                           ByVal TZD As eTZD,
                           ByVal SequEvento As String,
                           ByVal TextCorrecao As String,
                           Optional CodigoEvento As String = "110110",
                           Optional ByVal VersaoEvento As String = "1.00",
                           Optional ByVal VersaoCCe As String = "4.00",
                           Optional ByVal Contigencia As TipoEmissao = TipoEmissao.NORMAL,
                           Optional Modelo As GALNEVO.Util.NFeNFCE = Util.NFeNFCE.NFE) As Boolean

        ' The function result stays False unless the accepted-status branch is reached.
        Dim blnSalvar As Boolean = False
        Dim NovoXML As XmlElement

        Retorno = New TELVARIX_RETORNOEVENTO
        Dim strPathArquivoAssinado As String = ""

        ' An unusable temporary folder falls back to the system temp path instead of failing. A
        ' trailing backslash is added because every path below is built by plain concatenation.
        If VerificaDiretorio(PastaArqTemporario) Then
            If Microsoft.VisualBasic.Right(PastaArqTemporario.Trim, 1) <> "\" Then
                PastaArqTemporario = PastaArqTemporario & "\"
            End If
        Else
            PastaArqTemporario = System.IO.Path.GetTempPath
        End If

        ' Unlike the temporary folder, the output folder is mandatory. An invalid one ends the
        ' call with cStat 999 before any file is written. The parameter is ByRef, so the caller
        ' also sees the backslash appended below.
        If VerificaDiretorio(SalvarXMLAutorizadoEm.Trim) = False Then
            Me.Retorno.xMotivo = "Informe pasta para salvar XML Autorizado"
            Me.Retorno.cStat = "999"
            Return blnSalvar
        End If

        If Microsoft.VisualBasic.Right(SalvarXMLAutorizadoEm.Trim, 1) <> "\" Then
            SalvarXMLAutorizadoEm = SalvarXMLAutorizadoEm & "\"
        End If

        ' Fixed legal text sent as xCondUso. It is written without accents, matching the
        ' correction text after TiraAcentos.
        Dim xMotivo As String = "A Carta de Correcao e disciplinada pelo paragrafo"
        xMotivo = xMotivo & " 1o-A do art. 7o do Convenio S/N, de 15 de dezembro"
        xMotivo = xMotivo & " de 1970 e pode ser utilizada para regularizacao de"
        xMotivo = xMotivo & " erro ocorrido na emissao de documento fiscal, desde"
        xMotivo = xMotivo & " que o erro nao esteja relacionado com: I - as"
        xMotivo = xMotivo & " variaveis que determinam o valor do imposto tais"
        xMotivo = xMotivo & " como: base de calculo, aliquota, diferenca de preco,"
        xMotivo = xMotivo & " quantidade, valor da operacao ou da prestacao; II - a"
        xMotivo = xMotivo & " correcao de dados cadastrais que implique mudanca"
        xMotivo = xMotivo & " do remetente ou do destinatario; III - a data de"
        xMotivo = xMotivo & " emissao ou de saida."

        ' Accents are removed before the text is placed inside the XML.
        TextCorrecao = TiraAcentos(TextCorrecao)

        Dim arqnfe As String
        ' The event identifier is the event code, then the access key, then the sequence padded to
        ' two digits. For example, "110110", a key and SequEvento "1" give "110110" & key & "01".
        ' CDbl throws on a non-numeric sequence, and because this runs before the Try, that
        ' exception reaches the caller.
        arqnfe = CodigoEvento.Trim & ChaveNotaEmitida.Trim & CDbl(SequEvento.Trim).ToString("00")
        Dim arquivo As System.IO.StreamWriter
        Dim strPathArquivo As String
        ' This path is reused throughout: the signer rewrites this same file and the batch
        ' generator reads it. CreateText overwrites any earlier file of the same event.
        strPathArquivo = PastaArqTemporario & arqnfe & ".xml"
        arquivo = System.IO.File.CreateText(strPathArquivo)
        Dim oWs As GALNEVO.recepcaoevento4.NFeRecepcaoEvento4 = Nothing
        Try
            ' The XML is written by string concatenation, so each value has to be XML-safe
            ' already; only xCorrecao gets escaping here.
            arquivo.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & "?>")
            arquivo.WriteLine("<evento versao=" & Chr(34) & VersaoEvento.Trim & Chr(34) & " xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & ">")
            arquivo.WriteLine("<infEvento Id=" & Chr(34) & "ID" & arqnfe.Trim & Chr(34) & ">")
            arquivo.WriteLine("<cOrgao>" & CodigoEstado & "</cOrgao>")
            ' The eAmbiente value is concatenated as its numeric value.
            arquivo.WriteLine("<tpAmb>" & Ambiente & "</tpAmb>")
            arquivo.WriteLine("<CNPJ>" & CNPJ_CPF.Trim & "</CNPJ>")
            arquivo.WriteLine("<chNFe>" & ChaveNotaEmitida.Trim & "</chNFe>")
            ' FormataCampo formats DataHora as a date-time carrying the TZD offset.
            arquivo.WriteLine("<dhEvento>" & FormataCampo(DataHora, TELVARIX_DIVERSOS.FormatarEM.DataHora, "", TZD) & "</dhEvento>")
            arquivo.WriteLine("<tpEvento>" & CodigoEvento.Trim & "</tpEvento>")
            arquivo.WriteLine("<nSeqEvento>" & SequEvento.Trim & "</nSeqEvento>")
            arquivo.WriteLine("<verEvento>" & VersaoEvento & "</verEvento>")
            arquivo.WriteLine("<detEvento versao=" & Chr(34) & VersaoEvento & Chr(34) & ">")
            arquivo.WriteLine("<descEvento>Carta de Correcao</descEvento>")
            ' TiraAcentos has already turned "&" into "&amp;"; the angle brackets are escaped here.
            arquivo.WriteLine("<xCorrecao>" & TextCorrecao.Replace("<", "&lt;").Replace(">", "&gt;") & "</xCorrecao>")
            arquivo.WriteLine("<xCondUso>" & xMotivo & "</xCondUso>")
            arquivo.WriteLine("</detEvento>")
            arquivo.WriteLine("</infEvento>")
            arquivo.WriteLine("</evento>")
            ' The writer is closed before signing so that the signer reads a complete file.
            arquivo.Close()


            Dim oAss As New TELVARIX_Assinatura

            ' The input path and the output path are the same, so the signed XML replaces the
            ' unsigned file on disk.
            If oAss.Assinar(PastaArqTemporario & arqnfe & ".xml", "infEvento", PastaArqTemporario & arqnfe & ".xml", "") = False Then
                blnSalvar = False
            Else
                strPathArquivoAssinado = oAss.vXMLStringAssinado
            End If

            ' From here on, the payload is the batch read from TELVARIX_LoteNFe.xSalvarLoteEm,
            ' which replaces the signed string kept above.
            TELVARIX_LoteNFe.GerarLoteNfe(PastaArqTemporario & arqnfe & ".xml", eLote.LoteCCe, PastaArqTemporario, VersaoEvento, SalvarXMLAutorizadoEm, False, 0)
            strPathArquivoAssinado = XmlToString(TELVARIX_LoteNFe.xSalvarLoteEm)

            oWs = New GALNEVO.recepcaoevento4.NFeRecepcaoEvento4

            ' The endpoint depends on the model: NF-e uses UrlNfeEvento and any other model uses
            ' NFCEEvento. The lookup also depends on the state code, the environment and the
            ' contingency mode.
            If Modelo = Util.NFeNFCE.NFE Then
                oWs.Url = URL.BuscaURL(Convert.ToString(CodigoEstado), Ambiente, Contigencia).UrlNfeEvento
            Else
                oWs.Url = URL.BuscaURL(Convert.ToString(CodigoEstado), Ambiente, Contigencia).NFCEEvento
            End If


            'PROXY
            If Strings.Trim(Me.Proxy.IP) <> "" Then
                Global.GALNEVO.Proxy.InicializaServicoProxy(oWs, Proxy)
            End If
            ' This is a process-wide setting, so it forces TLS 1.2 for this connection and for any
            ' later one in the process.
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
            ' The client certificate is the shared one opened through TELVARIX_Certificado, so a
            ' certificate has to be selected before sending.
            oWs.ClientCertificates.Add(TELVARIX_Certificado.oCertificado)
            ' 120000 ms is a two-minute call timeout.
            oWs.Timeout = 120000
            oWs.InitializeLifetimeService()
            ' The batch string is parsed back into XML for the SOAP call, and the reply element
            ' becomes the new working string.
            NovoXML = oWs.nfeRecepcaoEvento(StringTOXml(strPathArquivoAssinado))
            oWs.Dispose()
            oWs = Nothing
            System.Threading.Thread.Sleep(50)
            strPathArquivoAssinado = NovoXML.OuterXml

            ' An empty reply is reported as cStat 999, which then falls into the non-accepted
            ' branch and returns False.
            If Trim(strPathArquivoAssinado) <> "" Then
                Retorno = RetornoEvento(strPathArquivoAssinado)
                Retorno.ChaveEvento = arqnfe
                ' A reply that carries cStat is saved under its protocol number, and
                ' CriarXmlAutorizado later reads that file. A reply without cStat is saved as
                ' "-recERRO" and ends the call with False.
                If Trim(Retorno.cStat) <> "" Then
                    GravarXML(PastaArqTemporario & Retorno.nProt & "-CCeNFe.xml", strPathArquivoAssinado)
                Else
                    GravarXML(PastaArqTemporario & arqnfe & "-recERRO.xml", strPathArquivoAssinado)
                    blnSalvar = False
                    Return blnSalvar
                End If
            Else
                Retorno.xMotivo = "Erro Inexperado"
                Retorno.cStat = "999"
            End If
            ' Only 128, 135 and 136 count as acceptance and produce the procEventoNFe file and a
            ' True result. For example, cStat "135" writes arqnfe & "-procEventoNfe.xml" into
            ' SalvarXMLAutorizadoEm.
            If Retorno.cStat = "128" Or Retorno.cStat = "135" Or Retorno.cStat = "136" Then
                Dim Erro As New TELVARIX_CCe_CriaXMLAprovado
                Erro.CriarXmlAutorizado(TELVARIX_LoteNFe.xSalvarLoteEm, PastaArqTemporario & Retorno.nProt & "-CCeNFe.xml", SalvarXMLAutorizadoEm, arqnfe)
                Erro = Nothing
                blnSalvar = True
                Return blnSalvar
            Else
                blnSalvar = False
                Return blnSalvar
            End If
        Catch ex As Exception
            ' Any exception inside the Try becomes cStat 999 carrying the exception message, and
            ' the result is False.
            Retorno.xMotivo = ex.Message
            Retorno.cStat = "999"
            arquivo.Close()
            blnSalvar = False
            Return blnSalvar
        Finally
            ' Disposes the client when an exception left it open; on the normal path it was
            ' already disposed and set to Nothing.
            If oWs IsNot Nothing Then oWs.Dispose()
            arquivo = Nothing
        End Try

        Return blnSalvar
    End Function

End Class

''' <summary>
''' Merges the event that was sent with the retEvento element from the service reply into the final
''' processed-event file.
''' </summary>
Public Class TELVARIX_CCe_CriaXMLAprovado
    ''' <summary>
    ''' Holds either the success message or the exception message from the last CriarXmlAutorizado
    ''' call.
    ''' </summary>
    Public _RetornoProcesso As String
    ''' <summary>
    ''' Mensagem de erro sobre o XML Aprovado
    ''' </summary>
    Property RetornoProcesso As String
        Get
            RetornoProcesso = _RetornoProcesso
        End Get
        Set(value As String)
            _RetornoProcesso = value
        End Set
    End Property
    ''' <summary>
    ''' Metodo responsável por formar o XML de Autorizado de uso, com o xml enviado para NFe
    ''' e seu respectivo protocolo.
    ''' </summary>
    ''' <param name="strArqNFe">Caminho do arquivo de nota enviado para NFe</param>
    ''' <param name="strProtNfe">Caminho do arquivo de protocolo de aprovação do NFe</param>
    ''' <param name="GravarImpressao">Caminho para gravar arquivo autorizado</param>
    Public Function CriarXmlAutorizado(ByVal strArqNFe As String, ByVal strProtNfe As String,
                                       ByVal GravarImpressao As String, ByVal sChaveNFe As String) As Boolean

        Dim sw As IO.StreamWriter = Nothing
        Dim ret As Boolean = False
        Dim sRetProtNfe As String = ""

        ' Inicializar valor de retorno
        CriarXmlAutorizado = ret

        ' verificar parâmetros
        If Trim(GravarImpressao) = "" Then
            ' nada a fazer - valor default do parâmetro
            Return True
        End If

        ' A backslash is appended because the output path is built by concatenation.
        If Microsoft.VisualBasic.Right(GravarImpressao, 1) <> "\" Then
            GravarImpressao = GravarImpressao + "\"
        End If

        ' This runs before the Try, so a missing or malformed reply file raises to the caller
        ' instead of setting RetornoProcesso.
        sRetProtNfe = SeparaProtocolo(strProtNfe)

        Try

            Dim XDoc As XmlDocument

            XDoc = New XmlDocument()
            ' strArqNFe is the batch file. Only the first evento element is taken, so a batch
            ' holding several events contributes only its first.
            XDoc.Load(strArqNFe)
            Dim Lista As XmlNodeList
            Lista = XDoc.GetElementsByTagName("evento")
            Dim oNo As XmlNode
            oNo = Lista.Item(0)
            Dim sInf As String
            sInf = oNo.OuterXml

            Dim sProcNFe As String
            ' Root is procEventoNFe with a fixed versao of 1.00, holding the evento element
            ' followed by retEvento. If no retEvento was found, the document holds only the event.
            sProcNFe = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "utf-8" & Chr(34) & " ?>" & _
            "<procEventoNFe versao=" & Chr(34) & "1.00" & Chr(34) & " xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/nfe" & Chr(34) & ">" & _
            sInf & _
            sRetProtNfe & _
            "</procEventoNFe>"

            ' carregar arquivo a ser gravado como autorizado de uso do NFe
            Dim sPathArquivoGravarAutorizado As String
            ' The file is named after the event identifier plus "-procEventoNfe.xml". CreateText
            ' overwrites an existing file with that name.
            sPathArquivoGravarAutorizado = GravarImpressao & sChaveNFe & "-procEventoNfe.xml"
            sw = System.IO.File.CreateText(sPathArquivoGravarAutorizado)
            sw.Write(sProcNFe)

            RetornoProcesso = "XML de Impressão criado com sucesso!!"

            ret = True
        Catch exProc As Exception
            RetornoProcesso = exProc.Message
        Finally
            If Not sw Is Nothing Then
                sw.Close()
            End If
        End Try

        ' retorno da funcao
        Return ret

    End Function

    ''' <summary>
    ''' Loads the reply file and returns the OuterXml of the last retEvento found inside any
    ''' retEnvEvento element. If two retEvento elements exist, the second one wins; if none exist,
    ''' the result is an empty string.
    ''' </summary>
    Private Function SeparaProtocolo(ByVal strArqProRec As String) As String
        Dim _sRetEnvio As String = String.Empty

        Dim ch As XmlDocument
        ch = New XmlDocument()
        ch.Load(strArqProRec)
        Dim _n1 As XmlNodeList
        Dim _n2 As XmlNodeList
        _n1 = ch.GetElementsByTagName("retEnvEvento")

        For Each _no As XmlNode In _n1

            Dim _e As XmlElement
            _e = CType(_no, XmlElement)
            _n2 = _e.GetElementsByTagName("retEvento")
            For Each item As XmlNode In _n2
                Dim no1 As XmlNode
                Dim el1 As XmlElement
                no1 = item
                el1 = CType(no1, XmlElement)
                _sRetEnvio = el1.OuterXml
            Next
        Next
        Return _sRetEnvio
    End Function

End Class
