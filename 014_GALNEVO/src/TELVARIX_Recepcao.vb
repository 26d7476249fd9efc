Imports System.IO
Imports System.Xml
Imports System.Net
Imports GALNEVO.Util
Imports System.Xml.Serialization
Imports System.Security.Cryptography.X509Certificates
Imports GALNEVO.NFeAutorizacao4
''' <summary>
''' Sends a signed NF-e or NFC-e batch to the authorization web service and keeps the parsed answer
''' in Retorno. Exposed to COM.
''' </summary>
<ComClass()>
Public Class TELVARIX_Recepcao

    Dim xGenerico As New TELVARIX_RETORNOGENERICO

    Private _Retorno As TELVARIX_RETORNORECEPCAO
    Private _proxy As TELVARIX_PROXY
    ''' <summary>
    ''' Held per instance, so LerRetornoLote uses the folder set by the most recent Recepcao call on
    ''' this instance.
    ''' </summary>
    Private PastaImpressao As String
#Region "Propriedades"
    Public Property Retorno As TELVARIX_RETORNORECEPCAO
        Get
            Retorno = _Retorno
        End Get
        Set(ByVal value As TELVARIX_RETORNORECEPCAO)
            _Retorno = value
        End Set
    End Property
    Public Property Proxy As TELVARIX_PROXY
        Get
            Proxy = _proxy
        End Get
        Set(ByVal value As TELVARIX_PROXY)
            _proxy = value
        End Set
    End Property
#End Region

#Region "Recepcao - Tanto produtor como as NF-e normais enviados para Ambiente Nacional"
    ''' <summary>
    ''' ws consultar lote em processamento na receita federal
    ''' </summary>
    ''' <param name="SalvaRetorno">pasta aonde o retorno vai ser salvo para consultas</param>
    ''' <param name="XMLAssinado">Arquivo que foi assinado e gravado numa pasta de envios </param>
    ''' <param name="CodigoEstado">Numero oficial que identifica Estados do brasil, caso nao saiba qual estado pode solicitar que atravez do codigo do municipio identificamos qual estado que pertence .</param>
    ''' <param name="Ambiente"> 1 Producao ou 2 Homologação </param>
    ''' <param name="Contigencia">Se nao enviado fica em branco [default 1 - Normal]! 6 Contigencia SCAN (Globais), 2 Contigencia SVC-AN(SEFAZ Virtual do Ambiente Nacional), 3 Contigencia SVC-RS(SEFAZ Virtual do Estado do Rio Grande do Sul)</param>
    ''' <param name="VersaoAtualNfe"> Baseando se no Manual de integração 6.00, caso nao seja informado o sistema vai selecionar automaticamente a versao atual </param>
    ''' <param name="indSinc">1 Para Sincrono , 0 Assincrono caso mandado vazio ele vai determinar 0 [padrao]</param>
    ''' <returns>boolean true/false </returns>
    Public Function Recepcao(ByVal SalvaRetorno As String, ByVal XMLAssinado As String, ByVal CodigoEstado As Integer, ByVal Ambiente As Util.eAmbiente, Optional ByVal Contigencia As Util.TipoEmissao = TipoEmissao.NORMAL, Optional ByVal VersaoAtualNfe As String = "4.00", Optional ByVal Modelo As Util.NFeNFCE = NFeNFCE.NFE, Optional ByVal indSinc As Integer = 0, Optional ByVal SalvaArqAutorizadoEm As String = "") As Boolean

        ' True means the call ran without an exception, even for a rejection, a missing receipt or
        ' an empty reply. False covers input checks and exceptions. Callers must read
        ' Retorno.cStat and xMotivo for the real outcome.
        Recepcao = False
        Dim XDoc As XmlElement

        Dim _LerXML As New TELVARIX_LerXML

        ' A new result object is made on each call, so every early exit still leaves a fresh
        ' Retorno holding the reason.
        Retorno = New TELVARIX_RETORNORECEPCAO()


        If Not Util.VerificaFile(XMLAssinado) Then
            Retorno.xMotivo = "Arquivo XML assinado não encontrado na pasta : " & XMLAssinado.Trim()
            ' 999 marks errors found locally, before or outside the web service answer.
            Retorno.cStat = "999"
            GoTo Final
        End If

        _LerXML.Nfe(XMLAssinado)

        ' The tpAmb inside the signed XML must match the requested environment, and this is
        ' checked before any network call.
        If Ambiente <> _LerXML.Ambiente Then
            Retorno.xMotivo = "Ambiente informado para Envio: " & Ambiente & vbCr & "Ambiente do XML Assinado: " & _LerXML.Ambiente
            Retorno.cStat = "999"
            GoTo Final
        End If

        Retorno.ChaveNFe = _LerXML.ChaveNFe

        ' A certificate is selected only when none is loaded yet. The exits for the certificate,
        ' environment and state checks set no cStat, unlike the other failures.
        If Trim(TELVARIX_Certificado.sSubject) = "" Then
            If TELVARIX_Certificado.SelecionarCertificado("", "") = False Then
                Retorno.xMotivo = "Verifique Certificado"
                GoTo Final
            End If
        End If

        If Ambiente <= 0 Then
            Retorno.xMotivo = "Você precisa selecionar o ambiente de consulta."
            GoTo Final
        End If



        If CodigoEstado <= 0 Then
            Retorno.xMotivo = "Você precisa selecionar o estado de consulta."
            GoTo Final
        End If

        ' The trailing backslash lets file names be appended directly later, for example C:\Ret
        ' becomes C:\Ret\.
        If Util.VerificaDiretorio(SalvaRetorno) Then
            If SalvaRetorno.Trim <> "" Then
                If Right(SalvaRetorno, 1) <> "\" Then
                    SalvaRetorno = SalvaRetorno + "\"
                End If
            End If
        Else
            Retorno.xMotivo = "Informe diretorio para salvar retorno"
            Retorno.cStat = "999"
            GoTo Final
        End If

        ' This is set even when empty, so an empty SalvaArqAutorizadoEm becomes "\".
        PastaImpressao = SalvaArqAutorizadoEm
        If Right(PastaImpressao, 1) <> "\" Then
            PastaImpressao = PastaImpressao + "\"
        End If


        ' The authorized output folder is required only for synchronous sending, because only then
        ' is the distribution XML built here.
        If indSinc = 1 Then
            If Util.VerificaDiretorio(Trim(SalvaArqAutorizadoEm)) Then
                If SalvaArqAutorizadoEm.Trim <> "" Then
                    If Right(SalvaArqAutorizadoEm, 1) <> "\" Then
                        SalvaArqAutorizadoEm = SalvaArqAutorizadoEm + "\"
                    End If
                End If
            Else
                Retorno.xMotivo = "Informe diretorio para salvar autorizado"
                Retorno.cStat = "999"
                GoTo Final
            End If
        End If

        ' The batch path is read back from the shared TELVARIX_LoteNFe.xSalvarLoteEm, so this read
        ' must follow GerarLoteNfe directly.
        TELVARIX_LoteNFe.GerarLoteNfe(XMLAssinado, eLote.LoteNFe, SalvaRetorno, VersaoAtualNfe, SalvaRetorno, False, indSinc)
        Dim TextoXML As String
        TextoXML = Util.XmlToString(TELVARIX_LoteNFe.xSalvarLoteEm)

        Dim cNFe As NFeAutorizacao4.NFeAutorizacao4 = Nothing
        Try
            cNFe = New NFeAutorizacao4.NFeAutorizacao4
            ' Modelo chooses between the NF-e and NFC-e endpoints, and Contigencia chooses which
            ' authorizer serves them.
            If Modelo = NFeNFCE.NFE Then
                cNFe.Url = URL.BuscaURL(Convert.ToString(CodigoEstado), Ambiente, Contigencia).UrlNfeRecepcao
            Else
                cNFe.Url = URL.BuscaURL(Convert.ToString(CodigoEstado), Ambiente, Contigencia).NFCERecepcao
            End If


            ' The proxy is applied only when an IP is given. The constructor creates Proxy, so it
            ' is not Nothing unless a caller sets it so.
            If Trim(Proxy.IP) <> "" Then
                Global.GALNEVO.Proxy.InicializaServicoProxy(cNFe, Me.Proxy)
            End If


            ' ServicePointManager is process-wide, so this forces TLS 1.2 on every later
            ' connection in the process.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            cNFe.ClientCertificates.Add(TELVARIX_Certificado.oCertificado)

            ' 120000 ms is a two minute limit. A timeout, TLS error or SOAP fault ends in the
            ' Catch with cStat 999.
            cNFe.Timeout = 120000
            cNFe.InitializeLifetimeService()
            XDoc = cNFe.nfeAutorizacaoLote(Util.StringTOXml(TextoXML))

            cNFe.Dispose()

            cNFe = Nothing
            Threading.Thread.Sleep(300)

            'Salvar o Xml de retorno da chamada acima
            TextoXML = XDoc.OuterXml

            If Trim(TextoXML) <> "" Then
                ' An asynchronous answer carries a receipt number nRec, and the answer is saved as
                ' nRec-rec.xml. Without nRec it is saved under the key with -recERRO and still
                ' returns True.
                If indSinc = 0 Then
                    'Desserializar a retorno da receita para leitura do recibo,  o retorno das consulta protocolo so funciona na versao assincrona, mas o retorno
                    'das rejeicao funciona nas duas versoes.
                    Retorno = Util.RetornoRecepcao(TextoXML)
                    If Trim(Retorno.nRec) <> "" Then
                        Util.GravarXML(SalvaRetorno + Retorno.nRec + "-rec.xml", TextoXML)
                    Else
                        'gavar retorno sem recibo
                        Util.GravarXML(SalvaRetorno + _LerXML.ChaveNFe + "-recERRO.xml", TextoXML)
                        Recepcao = True
                    End If
                Else

                    'Método Síncrono
                    Retorno = RetornoRetRecepcaoLocal(TextoXML)

                    ' On a blank status the raw answer is kept with a timestamp in its name before
                    ' parsing is tried again.
                    If Trim(Retorno.cStat) = "" Then
                        Util.GravarXML(SalvaRetorno + "-InfRecERRO_VOLTOU_BRANCO-" + Format(Date.Now, "yyyyMMddHHmmss") + ".xml", TextoXML)
                        Retorno = RetornoRetRecepcaoLocal(TextoXML)
                    End If


                    ' A SalvaRetorno made only of backslashes counts as blank, and then the answer
                    ' goes to SalvaArqAutorizadoEm.
                    If Replace(Trim(SalvaRetorno), "\", "") <> "" Then
                        If Trim(Retorno.nProt) <> "" Then
                            Util.GravarXML(SalvaRetorno + Retorno.nProt + "-InfRec.xml", TextoXML)
                        Else
                            'adicionar data e hora para nome do xml 
                            Util.GravarXML(SalvaRetorno + "-InfRecERRO-" + Format(Date.Now, "yyyyMMddHHmmss") + ".xml", TextoXML)
                        End If
                    Else
                        Util.GravarXML(SalvaArqAutorizadoEm + Retorno.nProt + "-InfRecERRO.xml", TextoXML)
                    End If

                    Threading.Thread.Sleep(100)

                    ' All four statuses return True, but LerRetornoLote builds a distribution file
                    ' only for 100, 150 and 302.
                    If Retorno.cStat = "100" Or Retorno.cStat = "150" Or Retorno.cStat = "302" Or Retorno.cStat = "110" Then
                        If Trim(Replace(SalvaArqAutorizadoEm, "\", "")) <> "" Then
                            ' This path matches the file written above only when nProt was not
                            ' blank.
                            Me.LerRetornoLote(TextoXML, XMLAssinado, SalvaRetorno + Retorno.nProt + "-InfRec.xml", indSinc)
                        End If
                        'Success 
                        Recepcao = True
                        GoTo Final
                    End If

                End If
            Else
                Retorno.xMotivo = "Erro Inexperado"
                Retorno.cStat = "999"
            End If

            ' Any other status, or an empty reply, also returns True. Retorno carries the details.
            Recepcao = True
            GoTo Final
        Catch ex As Exception
            Retorno.xMotivo = ex.Message
            Retorno.cStat = "999"
            Recepcao = False
            GoTo Final
        Finally
            If cNFe IsNot Nothing Then cNFe.Dispose()
            ' Finally runs before the jump to Final.
            XDoc = Nothing
            _LerXML = Nothing
        End Try
Final:
    End Function
#End Region

    Public Sub New()
        Proxy = New TELVARIX_PROXY
    End Sub


    ''' <summary>
    ''' Reads a synchronous answer. For batch status 104, each protNFe with status 100, 150 or 302
    ''' gets a distribution XML in PastaImpressao, and its path goes to Retorno.ArqXml. Exceptions
    ''' reach the Catch in Recepcao.
    ''' </summary>
    Private Sub LerRetornoLote(ByVal TextoXML As String, ByVal strArquivoNFe As String, ByVal NomeArquivoAutorizado As String, ByVal indSinc As Integer)

        Dim stream As MemoryStream = TELVARIX_LerXML.StringXmlToStream(TextoXML)
        Dim strChave As String
        Dim cXMLDoc As XmlDocument = New XmlDocument()
        Dim ListaRetorno As XmlNodeList
        Dim xRetorno As XmlElement

        'Autorizados 
        Dim ListaProtocolo As XmlNodeList
        Dim xProtocolo As XmlElement
        Dim ListaInfProt As XmlNodeList
        Dim xInfProt As XmlElement
        Try
            cXMLDoc.Load(stream)

            ' Lendo Elementos XML
            ' Verifica o Retorno do envio do Lote de NF-e
            ' Lista das Notas Fiscais Autorizadas, Rejeitadas e Denegadas

            ListaRetorno = cXMLDoc.GetElementsByTagName("retEnviNFe")
            'retEnviNFe
            ' Lista das Notas Autorizadas
            For Each nRetorno As Xml.XmlNode In ListaRetorno
                xRetorno = DirectCast(nRetorno, XmlElement)
                ' This expects a cStat under retEnviNFe; if none is present, indexing gives
                ' Nothing and InnerText throws.
                If xRetorno.GetElementsByTagName("cStat")(0).InnerText = "104" Then
                    ' Status
                    ' 100 - Autorizada
                    ListaProtocolo = xRetorno.GetElementsByTagName("protNFe")
                    ' Percorre varios itens do protocolo, cada Notas Fiscais do lote
                    For Each nProtocolo As Xml.XmlNode In ListaProtocolo
                        xProtocolo = DirectCast(nProtocolo, XmlElement)
                        Dim XMLAutorizado As String = xProtocolo.OuterXml
                        ' Percorre o protocolo e pega o atributo infProt
                        ListaInfProt = xProtocolo.GetElementsByTagName("infProt")
                        ' Percorre varios itens do protocolo

                        For Each aProtocolo As Xml.XmlNode In ListaInfProt
                            xInfProt = DirectCast(aProtocolo, XmlElement)
                            ' Resgata o numero da Chave da Nota Fiscal
                            strChave = xInfProt.GetElementsByTagName("chNFe")(0).InnerText
                            Dim ChaveID As String = "NFe" + xInfProt.GetElementsByTagName("chNFe")(0).InnerText
                            ' Pega o status da NF-e autorizada ou denegada
                            Dim Status As String = xInfProt.GetElementsByTagName("cStat")(0).InnerText
                            ' Pega o protocolo da NF-e autorizada ou denegada
                            ' Solicitação da Receita Federal no NT 2009.006

                            ' vou manter somente o campo 'nProt' 
                            Dim protocolo As String = ""
                            If xInfProt.GetElementsByTagName("nProt")(0) IsNot Nothing Then
                                protocolo = xInfProt.GetElementsByTagName("nProt")(0).InnerText
                            End If
                            ' Verifica a Autorização ou Denegação do Envio da NF-e
                            Select Case Status
                                Case "100" ' Autorizado o uso da NF-e
                                    ' Gravar a Nota Fiscal Autorizada para uma determinada pasta

                                    ' Gerar Arquivo de NFe autorizado da propria nota e somente uma nota
                                    Dim ServicoArquivo = New TELVARIX_GeraImpressao()
                                    ' The whole answer TextoXML and the single signed file are
                                    ' passed, not only this protNFe.
                                    ServicoArquivo.CriarXmlDistNFe(strArquivoNFe, NomeArquivoAutorizado, PastaImpressao, TextoXML, indSinc)
                                    Retorno.ArqXml = ServicoArquivo.Retorno.ArqXml
                                    ServicoArquivo = Nothing

                                Case "150" ' Autorizado o uso da NF-e, autorização fora de prazo
                                    ' Gravar a Nota Fiscal Autorizada para uma determinada pasta
                                    Dim ServicoArquivo = New TELVARIX_GeraImpressao()
                                    ServicoArquivo.CriarXmlDistNFe(strArquivoNFe, NomeArquivoAutorizado, PastaImpressao, TextoXML, indSinc)
                                    Retorno.ArqXml = ServicoArquivo.Retorno.ArqXml
                                    ServicoArquivo = Nothing

                                ' A VB Case with no statements does nothing, so 301 builds no
                                ' file.
                                Case "301" 'Uso Denegado : Irregularidade fiscal do emitente.

                                Case "302" 'Uso Denegado : Irregularidade fiscal do destinatario.
                                    ' Gravar a Nota Fiscal Autorizada para uma determinada pasta
                                    Dim ServicoArquivo = New TELVARIX_GeraImpressao()
                                    ServicoArquivo.CriarXmlDistNFe(strArquivoNFe, NomeArquivoAutorizado, PastaImpressao, TextoXML, indSinc)
                                    Retorno.ArqXml = ServicoArquivo.Retorno.ArqXml
                                    ServicoArquivo = Nothing

                                Case Else

                            End Select
                            ' Only the first infProt of each protNFe is read.
                            Exit For
                        Next
                    Next
                Else
                    ' Statuses 105 and 106 need no further action here.
                    If xRetorno.GetElementsByTagName("cStat")(0).InnerText = "105" Then
                        ' Lote em Processamento - tente novamente
                        Continue For
                    Else
                        If xRetorno.GetElementsByTagName("cStat")(0).InnerText = "106" Then
                            ' Nao foi possivel utilizar o numero do lote informado. Já utilizado anteriormente.
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Throw ex
        Finally
            ' The stream is released even when parsing fails.
            stream.Dispose()
            stream = Nothing
            cXMLDoc = Nothing
            ListaRetorno = Nothing
            xRetorno = Nothing
            ListaProtocolo = Nothing
            xProtocolo = Nothing
            ListaInfProt = Nothing
            xInfProt = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Fills a result from retEnviNFe first. Values from protNFe then overwrite cStat and xMotivo,
    ''' so callers see the per-invoice status. Only failures inside the Try turn into cStat 999.
    ''' </summary>
    Public Shared Function RetornoRetRecepcaoLocal(ByVal XML As String) As TELVARIX_RETORNORECEPCAO

        ' TextoXml vai receber uma par de tags de NFes, já processada e protocolada pela Receita
        ' ou seja, a NFe mais o nProt, a função vai selecionar a TAG e gravar o conteudo da tag na 
        ' respectiva pasta com o nome da Chave de Acesso, mais o numero de protocolo.
        ' função para retornar o protocolo de notas normais feita em 28/10/2014
        Dim XMLDoc = New XmlDocument
        Dim Gerado As TELVARIX_RETORNORECEPCAO = New TELVARIX_RETORNORECEPCAO
        XMLDoc = StringTOXml(XML)
        Dim lista As XmlNodeList
        Try

            lista = XMLDoc.GetElementsByTagName("retEnviNFe")

            ' With several matching nodes, the last one's values are kept.
            For Each nodo As XmlElement In lista
                If nodo.GetElementsByTagName("cMsg")(0) IsNot Nothing Then
                    Gerado.cMsg = nodo.GetElementsByTagName("cMsg")(0).InnerText
                End If

                'recibo nao precisa ser gravado
                If nodo.GetElementsByTagName("nRec")(0) IsNot Nothing Then
                    Gerado.nRec = nodo.GetElementsByTagName("nRec")(0).InnerText
                End If

                If nodo.GetElementsByTagName("tpAmb")(0) IsNot Nothing Then
                    Gerado.tpAmb = nodo.GetElementsByTagName("tpAmb")(0).InnerText
                End If

                If nodo.GetElementsByTagName("verAplic")(0) IsNot Nothing Then
                    Gerado.verAplic = nodo.GetElementsByTagName("verAplic")(0).InnerText
                End If

                If nodo.GetElementsByTagName("cUF")(0) IsNot Nothing Then
                    Gerado.cUF = nodo.GetElementsByTagName("cUF")(0).InnerText
                End If

                If nodo.GetElementsByTagName("xMsg")(0) IsNot Nothing Then
                    Gerado.xMsg = nodo.GetElementsByTagName("xMsg")(0).InnerText
                End If

                If nodo.GetElementsByTagName("cStat")(0) IsNot Nothing Then
                    Gerado.cStat = nodo.GetElementsByTagName("cStat")(0).InnerText
                End If

                If nodo.GetElementsByTagName("xMotivo")(0) IsNot Nothing Then
                    Gerado.xMotivo = nodo.GetElementsByTagName("xMotivo")(0).InnerText
                End If

            Next

            lista = XMLDoc.GetElementsByTagName("protNFe")

            For Each nodInfProt As XmlElement In lista
                If nodInfProt.Name = "protNFe" Then

                    If nodInfProt.GetElementsByTagName("nProt")(0) IsNot Nothing Then
                        Gerado.nProt = (nodInfProt.GetElementsByTagName("nProt")(0).InnerText)
                    End If
                    If nodInfProt.GetElementsByTagName("dhRecbto")(0) IsNot Nothing Then
                        Gerado.dhRecbto = (nodInfProt.GetElementsByTagName("dhRecbto")(0).InnerText)
                    End If

                    If nodInfProt.GetElementsByTagName("cStat")(0) IsNot Nothing Then
                        Gerado.cStat = (nodInfProt.GetElementsByTagName("cStat")(0).InnerText)
                    End If
                    If nodInfProt.GetElementsByTagName("xMotivo")(0) IsNot Nothing Then
                        Gerado.xMotivo = (nodInfProt.GetElementsByTagName("xMotivo")(0).InnerText)
                    End If

                    If nodInfProt.GetElementsByTagName("chNFe")(0) IsNot Nothing Then
                        Gerado.chNFe = (nodInfProt.GetElementsByTagName("chNFe")(0).InnerText)
                    End If

                    ' For status 204 the existing key, protocol and receipt are cut out of
                    ' xMotivo. "[chNFe:" and "[nProt:" are 7 characters long and "[nRec:" is 6, so
                    ' each offset skips its marker. It then takes 44 characters for the key and 15
                    ' each for nProt and nRec. If a marker is absent, InStr gives 0 and the cut
                    ' starts at position 7 or 6.
                    If Gerado.cStat = "204" Then
                        Gerado.nChaveDuplicidade = Mid(Gerado.xMotivo, (InStr(Gerado.xMotivo, "[chNFe:") + 7), 44)
                        Gerado.nProtDuplicidade = Mid(Gerado.xMotivo, (InStr(Gerado.xMotivo, "[nProt:") + 7), 15)
                        Gerado.nRecDuplicidade = Mid(Gerado.xMotivo, (InStr(Gerado.xMotivo, "[nRec:") + 6), 15)
                    End If
                End If
            Next

        Catch ex As Exception
            Gerado.xMotivo = ex.Message
            Gerado.cStat = "999"
        Finally
            XMLDoc = Nothing
            lista = Nothing
        End Try

        Return Gerado
    End Function

End Class
