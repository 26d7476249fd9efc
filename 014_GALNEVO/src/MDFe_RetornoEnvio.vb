' Fetches the processing result for a submitted MDFe receipt and, when it reports authorization,
' writes the mdfeProc file. RetRecepcao validates its inputs and optionally saves the request. It
' then calls the service with the client certificate, stores the parsed reply in Retorno and saves
' the raw reply to disk. On cStat 100 it hands that saved file to LerRetornoLote, which requires
' batch status 104 and an infProt status of 100. CriarXmlMDFeAutorizado then joins the signed MDFe
' with the protMDFe from MDFeSeparaProtocolo. PastaGravacao and xChaveMDFe carry the folder and
' key to that last step, so RetRecepcao must set them first.
Imports GALNEVO.Util
Imports GALNEVO.MDFE_Util
Imports System.IO
Imports System.Xml
Imports GALNEVO.MDFeRetAutorizacao

<ComClass()>
Public Class MDFe_RetornoEnvio

    ''' <summary>
    ''' Public field backing Retorno, so callers can read or replace the result through either name.
    ''' </summary>
    Public xRetorno As TELVARIX_RETORNORETRECEPCAO
    ''' <summary>
    ''' Shared by every instance, so the folder set by the latest RetRecepcao call is the one
    ''' CriarXmlMDFeAutorizado writes to.
    ''' </summary>
    Private Shared PastaGravacao As String
    Private xChaveMDFe As String

    Public Property Retorno() As TELVARIX_RETORNORETRECEPCAO
        Get
            Return xRetorno
        End Get
        Set(value As TELVARIX_RETORNORETRECEPCAO)
            xRetorno = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True once a non-empty reply arrives, rejections included. Each early validation exit
    ''' returns the function's default False, with cStat 999 on every exit except the
    ''' missing-reply-folder case, which is not an exit.
    ''' </summary>
    Public Function RetRecepcao(SalvaRetorno As String, SalvaArqAutorizadoEm As String, XMLAssinado As String,
                                    NumRecibo As String, CodigoEstado As Byte, Ambiente As eAmbiente,
                                    ChaveXML As String, Optional VersaoAtualMDFe As String = "3.00") As Boolean
        Retorno = New TELVARIX_RETORNORETRECEPCAO
        System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        xChaveMDFe = ChaveXML

        'Verifique  a existância do arquivo Assinado
        If Not VerificaFile(XMLAssinado) Then
            Retorno.xMotivo = "Arquivo Assinado: " & XMLAssinado & ", não localizado na pasta!"
            Retorno.cStat = "999"

            Exit Function
        End If

        If Trim(TELVARIX_Certificado.sSubject & "") = "" Then
            If Not TELVARIX_Certificado.SelecionarCertificado("", "") Then
                Retorno.cStat = "999"
                Retorno.xMotivo = "Verifique Certificado!"
                Exit Function
            End If
        End If

        If Ambiente <= 0 Then
            Retorno.cStat = "999"
            Retorno.xMotivo = "Você precisa selecionar o ambiente de consulta."
            Exit Function
        End If

        If CodigoEstado <= 0 Then
            Retorno.cStat = "999"
            Retorno.xMotivo = "Você precisa selecionar o estado de consulta."
            Exit Function

        End If

        ' A missing reply folder is not fatal. The request is then not saved, and the reply goes
        ' to PastaGravacao under the ERRO name.
        If Not VerificaDiretorio(SalvaRetorno) Then
            SalvaRetorno = ""
        End If

        If Not VerificaDiretorio(SalvaArqAutorizadoEm) Then
            Retorno.xMotivo = "Informe Caminho para salvar arquivo Autorizado."
            Retorno.cStat = "999"
            Exit Function
        End If

        If SalvaRetorno.Trim <> "" Then
            ' The trailing backslash lets plain concatenation build paths below. For example, ret
            ' becomes ret\ and the request lands at ret\<NumRecibo>-pedInfRec.xml.
            If Right(SalvaRetorno, 1) <> "\" Then SalvaRetorno = SalvaRetorno & "\"
        End If

        PastaGravacao = SalvaArqAutorizadoEm

        If Right(PastaGravacao, 1) <> "\" Then PastaGravacao = PastaGravacao & "\"

        'Grava arquivo de envio na solicitação
        Dim Xml As String
        Dim XmlRetorno As XmlElement
        ' The receipt is trimmed inside the XML, but file names use NumRecibo as passed.
        Xml = "<?xml version=""1.0"" encoding=""UTF-8""?>" &
           "<consReciMDFe xmlns=""http://www.portalfiscal.inf.br/mdfe"" versao=""" & VersaoAtualMDFe & """><tpAmb>" & Ambiente & "</tpAmb><nRec>" & NumRecibo.Trim & "</nRec></consReciMDFe>"

        Dim arquivoNFEConsultaRecibo As String = ""

        If SalvaRetorno.Trim <> "" Then
            arquivoNFEConsultaRecibo = SalvaRetorno & NumRecibo & "-pedInfRec.xml"
            GravarXML(arquivoNFEConsultaRecibo, Xml)
        End If

        Dim servico As MDFeRetAutorizacao.RetRecepcao = Nothing
        Try

            servico = New MDFeRetAutorizacao.RetRecepcao

            servico.Url = BuscaURLMDfe.BuscaURL(Ambiente).MDFeRetRecepcao
            Dim cabecmdfe1 As MDFeRetAutorizacao.mdfeCabecMsg = New MDFeRetAutorizacao.mdfeCabecMsg
            cabecmdfe1.versaoDados = VersaoAtualMDFe
            cabecmdfe1.cUF = CodigoEstado

            servico.mdfeCabecMsgValue = cabecmdfe1

            servico.ClientCertificates.Add(TELVARIX_Certificado.oCertificado)
            servico.Timeout = 120000
            servico.InitializeLifetimeService()

            XmlRetorno = servico.mdfeRetRecepcao(StringTOXml(Xml))

            servico.Dispose()
            servico = Nothing
            cabecmdfe1 = Nothing

            System.Threading.Thread.Sleep(100)

            Xml = XmlRetorno.OuterXml

            If Trim(Xml & "") <> "" Then
                RetRecepcao = True

                Retorno = RetornoReciboMDFe(Xml)

                System.Threading.Thread.Sleep(50)

                ' Removing backslashes makes a folder made only of separators count as empty. With
                ' a reply folder the file name uses nProt when present and the receipt with an
                ' ERRO suffix otherwise.
                If Replace(Trim(SalvaRetorno), "\", "") <> "" Then
                    If Trim(Retorno.nProt & "") <> "" Then
                        GravarXML(SalvaRetorno & Retorno.nProt & "-InfRec.xml", Xml)
                    Else
                        GravarXML(SalvaRetorno & NumRecibo & "-InfRecERRO.xml", Xml)
                    End If
                Else
                    GravarXML(PastaGravacao & NumRecibo & "-InfRecERRO.xml", Xml)
                End If
            End If
            System.Threading.Thread.Sleep(50)
            ' cStat here is the value RetornoReciboMDFe placed in Retorno. If the reply was empty
            ' it is whatever the new object from the start of the call holds.
            If Retorno.cStat = "100" Then
                'Gravar o arquivo final autorizado.
                If Trim(Replace(SalvaArqAutorizadoEm, "\", "")) <> "" Then
                    ' Rebuilds the path of the reply file saved above so LerRetornoLote can read
                    ' it back. It picks the nProt-named file when a reply folder exists and the
                    ' ERRO-named file in PastaGravacao otherwise.
                    LerRetornoLote(XMLAssinado, If(SalvaRetorno <> "", SalvaRetorno & Retorno.nProt & "-InfRec.xml", PastaGravacao & NumRecibo & "-InfRecERRO.xml"))
                End If
                ' True is returned even if CriarXmlMDFeAutorizado recorded 999 in Retorno, so
                ' callers need to check cStat as well.
                RetRecepcao = True
                Exit Function
            End If
            System.Threading.Thread.Sleep(50)

        Catch ex As Exception
            ' Also receives exceptions rethrown by LerRetornoLote, overwriting a cStat of 100 and
            ' returning False.
            Retorno.xMotivo = Err.Description
            Retorno.cStat = "999"
            RetRecepcao = False
            Exit Function
        Finally
            If servico IsNot Nothing Then servico.Dispose()
            XmlRetorno = Nothing
            Xml = Nothing
        End Try

        Return RetRecepcao
    End Function
    ''' <summary>
    ''' Walks each retConsReciMDFe in the saved reply. For each protMDFe only the first infProt is
    ''' read because of the Exit For. Indexing a missing cStat, nRec or chMDFe yields Nothing, and
    ''' the following InnerText throws.
    ''' </summary>
    Private Sub LerRetornoLote(xmlAssindo As String, ArquivoAutorizado As String)
        Dim xChave As String
        Dim xmlDoc = New XmlDocument()
        Dim ListaRetorno As XmlNodeList
        Dim elemRetorno As XmlElement
        Dim ListaDoc As XmlNodeList
        Dim element As XmlElement
        Dim Lista2 As XmlNodeList
        Dim elementRet As XmlElement
        Try
            xmlDoc.Load(ArquivoAutorizado)

            ListaRetorno = xmlDoc.GetElementsByTagName("retConsReciMDFe")

            For Each MunCarrega As XmlNode In ListaRetorno
                elemRetorno = MunCarrega

                ' GetElementsByTagName searches all descendants, so index 0 is the first cStat in
                ' document order. That is the batch one only if it precedes those inside protMDFe.
                If elemRetorno.GetElementsByTagName("cStat")(0).InnerText = "104" Then

                    Dim Nrec As String = elemRetorno.GetElementsByTagName("nRec")(0).InnerText

                    ListaDoc = elemRetorno.GetElementsByTagName("protMDFe")
                    For Each MunCarrega1 As XmlNode In ListaDoc
                        element = MunCarrega1
                        Dim protDoc As String = element.OuterXml

                        Lista2 = element.GetElementsByTagName("infProt")

                        For Each mun1 As XmlNode In Lista2
                            elementRet = mun1

                            xChave = elementRet.GetElementsByTagName("chMDFe")(0).InnerText

                            Dim Id As String = "MDFe" + elementRet.GetElementsByTagName("chMDFe")(0).InnerText
                            Dim Status As String = elementRet.GetElementsByTagName("cStat")(0).InnerText
                            Dim Protocolo As String = ""

                            ' The XmlNodeList indexer returns Nothing past the end instead of
                            ' throwing, so a missing nProt leaves Protocolo empty.
                            If Not elementRet.GetElementsByTagName("nProt")(0) Is Nothing Then
                                Protocolo = elementRet.GetElementsByTagName("nProt")(0).InnerText
                            End If

                            ' The whole reply file path is passed on, and CriarXmlMDFeAutorizado
                            ' re-reads the file to extract the protocol.
                            If Status = "100" Then
                                'Salva NFe Autorizada.
                                CriarXmlMDFeAutorizado(xmlAssindo, ArquivoAutorizado)
                            End If
                            Exit For
                        Next

                    Next

                End If

            Next

        Catch ex As Exception
            ' Throw ex restarts the stack trace here before RetRecepcao's Catch records the
            ' message.
            Throw ex
        Finally
            xmlDoc = Nothing
            ListaRetorno = Nothing
            elemRetorno = Nothing
            ListaDoc = Nothing
            element = Nothing
            Lista2 = Nothing
            elementRet = Nothing


        End Try

    End Sub

    ''' <summary>
    ''' Wraps the signed MDFe element and its protMDFe in one mdfeProc root. The file is named from
    ''' ChaveXML, not from the chMDFe in the reply.
    ''' </summary>
    Private Sub CriarXmlMDFeAutorizado(ArqAssinado As String, ArqAutorizado As String)
        Dim tw As StreamWriter = Nothing
        Dim ArquivoNFE As String
        Dim ArquivoNFEFinal As String
        Dim ArquivoNFETESTE As String
        Dim ProtNFE As String

        ' Get the response
        ProtNFE = MDFeSeparaProtocolo(ArqAutorizado)

        ' MDFeSeparaProtocolo runs before this Try, so a failure reading the reply file propagates
        ' up through LerRetornoLote instead of being recorded here.
        Try
            Dim xmlDoc = New XmlDocument
            xmlDoc.Load(ArqAssinado)


            Dim ListaNFE As XmlNodeList
            ListaNFE = xmlDoc.GetElementsByTagName("MDFe")


            Dim NodeRetorno As XmlNode
            ' Only the first MDFe element is used. If there is none, NodeRetorno is Nothing, and
            ' the OuterXml access throws into the Catch, which records 999.
            NodeRetorno = ListaNFE(0)

            ArquivoNFE = NodeRetorno.OuterXml

            ' The envelope carries versao 3.00 whatever VersaoAtualMDFe was. An empty ProtNFE
            ' yields an envelope holding only the MDFe.
            ArquivoNFETESTE = "<?xml version=""1.0"" encoding=""utf-8"" ?>" &
                    "<mdfeProc xmlns=""http://www.portalfiscal.inf.br/mdfe"" versao=""3.00"">" & ArquivoNFE & ProtNFE & "</mdfeProc>"

            ArquivoNFEFinal = PastaGravacao & xChaveMDFe & "-procMDFe.xml"

            ' CreateText overwrites an existing file of that name. Closing tw in Finally flushes
            ' the text even if a later step fails.
            tw = System.IO.File.CreateText(ArquivoNFEFinal)
            tw.Write(ArquivoNFETESTE)

            Retorno.ArqXml = ArquivoNFETESTE


        Catch ex As Exception

            Retorno.xMotivo = ex.Message
            Retorno.cStat = "999"

        Finally
            If tw IsNot Nothing Then
                tw.Close()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Returns the outer XML of the last protMDFe across all retConsReciMDFe elements, since each
    ''' pass overwrites vProt, or String.Empty if there is none. Load errors are not caught here.
    ''' </summary>
    Private Function MDFeSeparaProtocolo(strArqProRec As String) As String


        Dim vProt As String = String.Empty
        Dim xmlRetRecDoc = New XmlDocument
        xmlRetRecDoc.Load(strArqProRec)
        Dim nodelistProtNFe As XmlNodeList
        nodelistProtNFe = xmlRetRecDoc.GetElementsByTagName("retConsReciMDFe")

        For Each nodePrNFe1 As XmlNode In nodelistProtNFe
            Dim XmlElementProt As XmlElement
            XmlElementProt = nodePrNFe1

            Dim ListaProtMDfe As XmlNodeList
            ListaProtMDfe = XmlElementProt.GetElementsByTagName("protMDFe")

            For Each Prot As XmlNode In ListaProtMDfe

                Dim XmlElementRetProt As XmlElement
                XmlElementRetProt = Prot
                vProt = XmlElementRetProt.OuterXml
            Next
        Next

        Return vProt

    End Function

End Class
