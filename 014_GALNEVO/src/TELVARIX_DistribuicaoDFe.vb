' Asks the NF-e distribution web service for documents concerning one CNPJ or CPF and stores what
' comes back. DistribuicaoDFeXML writes a distDFeInt request file, reloads it as XML and hands its
' text to Recepcao, which uses the chosen client certificate, calls the service, saves the raw
' reply and passes it to leRetorno. leRetorno fills RetornoCabecalho from the reply header; each
' docZip is then unzipped by DescompactaDocumento, named by LerReciboConsulta and saved in the
' folder held in xCaminho. Entries pile up in Retorno across calls unless the caller replaces the
' list, and leRetorno can also be called alone on a saved reply.
Imports System.Xml
Imports System.IO

<ComClass()> _
Public Class TELVARIX_DistribuicaoDFe
    Private ArquivoGerado As String
    ''' <summary>
    ''' Folder for unpacked documents: DistribuicaoDFeXML sets it, leRetorno overwrites it with its
    ''' own argument, and DescompactaDocumento reads it, so it must be set before any document is
    ''' saved.
    ''' </summary>
    Private xCaminho As String
    ''' <summary>
    ''' LerReciboConsulta adds one TELVARIX_RETORNODIST here per document it reads, before that
    ''' document's file is written.
    ''' </summary>
    Private reto As New ArrayList
    Private _RetornoCabecalho As New RETORNODISTCABECA
    Property Retorno() As ArrayList
        Get
            Return reto
        End Get

        Set(ByVal value As ArrayList)
            reto = value
        End Set

    End Property
    Property RetornoCabecalho() As RETORNODISTCABECA
        Get
            Return _RetornoCabecalho
        End Get

        Set(ByVal value As RETORNODISTCABECA)
            _RetornoCabecalho = value
        End Set

    End Property
    ''' <summary>
    ''' A non-blank chNFe gives consChNFe; otherwise a non-blank ultNSU, or a blank NSU, gives
    ''' distNSU; only a blank ultNSU with a non-blank NSU gives consNSU. So ultNSU "" with NSU ""
    ''' asks distNSU from 000000000000000, ultNSU "" with NSU "123" asks consNSU 000000000000123,
    ''' and ultNSU "50" with NSU "123" asks distNSU 000000000000050.
    ''' </summary>
    Function DistribuicaoDFeXML(ByVal CaminhoGeraArquivo As String, ByVal tpAmb As Util.eAmbiente, ByVal CNPJCPF As String, _
                                Optional ByVal CodigoEstadoAutor As String = "", Optional ByVal ultNSU As String = "", _
                                Optional ByVal NSU As String = "", Optional ByVal chNFe As String = "", Optional ByVal VersaoEvento As String = "1.01") As Boolean
        DistribuicaoDFeXML = False
        If CaminhoGeraArquivo.Trim = "" Then
            MsgBox("Informe Caminho para gravar arquivo", MsgBoxStyle.Information, "Atenção")
            Return False
        End If
        If Right(CaminhoGeraArquivo.Trim, 1) <> "\" Then
            CaminhoGeraArquivo += "\"
        End If
        xCaminho = CaminhoGeraArquivo
        ' The timestamp has one-second resolution and File.CreateText replaces an existing file,
        ' so two requests for the same CNPJCPF in the same second share one file.
        ArquivoGerado = CaminhoGeraArquivo + CNPJCPF + Format(DateTime.Now, "yyyyMMddTHHmmss") + "-Consulta.xml"

        ' Created before the Try, so a bad folder or file name raises to the caller instead of
        ' showing a message.
        Dim arquivo As StreamWriter = File.CreateText(ArquivoGerado)

        Try

            arquivo.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
            arquivo.WriteLine("<distDFeInt versao=""" + VersaoEvento.Trim + """ xmlns=""http://www.portalfiscal.inf.br/nfe"">")
            ' Concatenating the enum writes its numeric value.
            arquivo.WriteLine("<tpAmb>" & tpAmb & "</tpAmb>")
            If CodigoEstadoAutor <> "" Then
                arquivo.WriteLine("<cUFAutor>" + CodigoEstadoAutor + "</cUFAutor>")
            End If
            ' Exactly 14 characters after trimming means CNPJ; any other length, blank included,
            ' is written as CPF, and the untrimmed value goes into the tag.
            If Len(Trim(CNPJCPF)) = 14 Then
                arquivo.WriteLine("<CNPJ>" + CNPJCPF + "</CNPJ>")
            Else
                arquivo.WriteLine("<CPF>" + CNPJCPF + "</CPF>")
            End If
            If Trim(chNFe) <> "" Then
                arquivo.WriteLine("<consChNFe>")
                arquivo.WriteLine("<chNFe>" + Trim(chNFe) + "</chNFe>")
                arquivo.WriteLine("</consChNFe>")
            Else
                If (Trim(ultNSU) <> "" Or Trim(NSU) = "") Then
                    If ultNSU.Trim = "" Then
                        ultNSU = "000000000000000"
                    End If
                    arquivo.WriteLine("<distNSU>")
                    ' CDbl parses the text and the format pads it to 15 digits, so "123" becomes
                    ' 000000000000123; text that is not a number throws, and the Catch turns that
                    ' into a message and False.
                    arquivo.WriteLine("<ultNSU>" + CDbl(ultNSU).ToString("000000000000000") + "</ultNSU>")
                    arquivo.WriteLine("</distNSU>")
                Else
                    If NSU.Trim = "" Then
                        NSU = "000000000000000"
                    End If
                    arquivo.WriteLine("<consNSU>")
                    arquivo.WriteLine("<NSU>" + CDbl(NSU).ToString("000000000000000") + "</NSU>")
                    arquivo.WriteLine("</consNSU>")
                End If
            End If
            arquivo.WriteLine("</distDFeInt>")
            ' Closed before the reload so the text is flushed; XmlDocument.Load then rejects a
            ' request that is not well-formed.
            arquivo.Close()

            Dim documento As New XmlDocument
            documento.Load(ArquivoGerado)

            DistribuicaoDFeXML = Me.Recepcao(CaminhoGeraArquivo, documento.InnerXml, tpAmb, CaminhoGeraArquivo, CNPJCPF)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Atenção")
            arquivo.Close()
            DistribuicaoDFeXML = False
        End Try

    End Function
    ''' <summary>
    ''' Returns the default False when no certificate is chosen, when the call or saving throws, or
    ''' when leRetorno reports a failure; True only after all of these succeed.
    ''' </summary>
    Private Function Recepcao(ByVal SalvaRetorno As String, ByVal ArqXML As String, _
                              ByVal Ambiente As Util.eAmbiente, ByVal SalvarXMLAutorizadoEm As String, _
                              ByVal CNPJCPF As String) As Boolean

        ' A certificate is asked for only while no subject is stored, so later calls reuse the one
        ' already chosen.
        If TELVARIX_Certificado.sSubject = "" Then
            If Not TELVARIX_Certificado.SelecionarCertificado("", "") Then
                Exit Function
            End If
        End If

        If Right(SalvaRetorno, 1) <> "\" Then
            SalvaRetorno = SalvaRetorno + "\"
        End If
        If Right(SalvarXMLAutorizadoEm, 1) <> "\" Then
            SalvarXMLAutorizadoEm = SalvarXMLAutorizadoEm + "\"
        End If
        Dim _xmlString As String = ArqXML

        Dim connection As NFeDistribuicaoDFe.NFeDistribuicaoDFe = Nothing
        Try

            connection = New NFeDistribuicaoDFe.NFeDistribuicaoDFe
            connection.Url = URL.BuscaURL("", Ambiente, 99).Distribuicao
            connection.ClientCertificates.Add(TELVARIX_Certificado.oCertificado)
            connection.Timeout = 120000 ' 2 minutos
            connection.InitializeLifetimeService()

            Dim xmlResult As XmlElement = connection.nfeDistDFeInteresse(Util.StringTOXml(_xmlString))
            connection.Dispose()
            System.Threading.Thread.Sleep(200)
            _xmlString = xmlResult.OuterXml
            ' The raw reply is written before it is parsed, so it is kept even when reading it
            ' fails.
            Util.GravarXML(SalvaRetorno + CNPJCPF + Format(DateTime.Now, "yyyyMMddTHHmmss") + "-Retorno.xml", _xmlString)

            ' Documents are saved under xCaminho, set by the caller, not under SalvaRetorno. A
            ' reply that could not be read, or a document in it that could not be saved, makes
            ' Recepcao return False; the other documents are saved and listed.
            If Not leRetorno(_xmlString, "", xCaminho) Then Exit Function


            Recepcao = True
        Catch ex As Exception
            MsgBox("Erro de conexão na recepção...!!!" & Chr(13) & ex.Message)
        Finally
            If connection IsNot Nothing Then connection.Dispose()
        End Try

    End Function

    Private Function StringXmlToStream(ByVal strXml As String) As MemoryStream
        Dim staXML(strXml.Length - 1) As Byte
        ' UTF8Encoding keeps every character, such as accented letters, in the parsed document.
        Dim encoding As New System.Text.UTF8Encoding()
        staXML = encoding.GetBytes(strXml)
        Dim memoriaStream As New MemoryStream(staXML)
        memoriaStream.Seek(0, SeekOrigin.Begin)
        Return memoriaStream
    End Function
    ''' <summary>
    ''' dados(name) looks only at the document's direct children, where the root is the only
    ''' element, so each test passes unless the root has that name, and each value comes from the
    ''' first matching element anywhere. A missing element makes (0) return Nothing and throws:
    ''' values read before it stay set, later ones keep their old values, and False is returned.
    ''' </summary>
    Private Function leRetornoCabeca(ByVal dados As XmlDocument) As Boolean
        Try
            If dados("cStat") Is Nothing Then
                RetornoCabecalho.cStat = dados.GetElementsByTagName("cStat")(0).InnerText
            End If
            If dados("dhResp") Is Nothing Then
                RetornoCabecalho.dhResp = dados.GetElementsByTagName("dhResp")(0).InnerText
            End If
            If dados("maxNSU") Is Nothing Then
                RetornoCabecalho.maxNSU = dados.GetElementsByTagName("maxNSU")(0).InnerText
            End If
            If dados("tpAmb") Is Nothing Then
                RetornoCabecalho.tpAmb = dados.GetElementsByTagName("tpAmb")(0).InnerText
            End If
            If dados("ultNSU") Is Nothing Then
                RetornoCabecalho.ultNSU = dados.GetElementsByTagName("ultNSU")(0).InnerText
            End If
            If dados("verAplic") Is Nothing Then
                RetornoCabecalho.verAplic = dados.GetElementsByTagName("verAplic")(0).InnerText
            End If
            If dados("xMotivo") Is Nothing Then
                RetornoCabecalho.xMotivo = dados.GetElementsByTagName("xMotivo")(0).InnerText
            End If

            leRetornoCabeca = True
        Catch ex As Exception
            leRetornoCabeca = False
        End Try
    End Function
    ''' <summary>
    ''' Reads the reply from the file at ArquivoXMl when that is non-blank, otherwise from the XML
    ''' text, and resets xCaminho to GravaArquivoEm, where the documents then go.
    ''' </summary>
    Function leRetorno(XML As String, ArquivoXMl As String, GravaArquivoEm As String) As Boolean
        Dim doc As XmlDocument = New XmlDocument
        Dim e As XmlElement
        Dim InfoReto As XmlNodeList
        Dim ms As MemoryStream = Nothing
        Dim todosGravados As Boolean = True
        Try
            If Right(GravaArquivoEm.Trim, 1) <> "\" Then
                GravaArquivoEm = GravaArquivoEm + "\"
            End If
            xCaminho = GravaArquivoEm
            If ArquivoXMl.Trim = "" Then
                ms = StringXmlToStream(XML)
                doc.Load(ms)
            Else
                doc.Load(ArquivoXMl)
            End If

            ' The result is not checked, so documents are still processed when a header element is
            ' missing.
            leRetornoCabeca(doc)

            Dim eLoteDist As XmlNodeList = doc.GetElementsByTagName("loteDistDFeInt")
            For Each e In eLoteDist
                ' Each docZip holds base64, gzip-compressed XML. Bad base64 throws before the Try
                ' in DescompactaDocumento and stops this loop, so later documents are skipped and
                ' False is returned. A document that fails after decoding is not saved, the loop
                ' goes on, and False is returned at the end.
                InfoReto = e.GetElementsByTagName("docZip")
                For Each rEpt As XmlElement In InfoReto
                    Console.WriteLine(rEpt.InnerXml)
                    If Not DescompactaDocumento(rEpt.InnerXml) Then todosGravados = False
                Next
            Next

            leRetorno = todosGravados
        Catch ex As Exception
            leRetorno = False
        End Try
    End Function
    ''' <summary>
    ''' Decodes and unzips one document and saves it under a name built from its key. Any failure
    ''' after decoding returns False.
    ''' </summary>
    Private Function DescompactaDocumento(testo As String) As Boolean
        Dim destr As String
        Dim myStr As Byte() = System.Convert.FromBase64String(testo)
        Try
            Using ms = New MemoryStream(myStr)
                Using zipStream = New System.IO.Compression.GZipStream(ms, System.IO.Compression.CompressionMode.Decompress)
                    Using reader = New StreamReader(zipStream)
                        destr = reader.ReadToEnd()
                        ' The name is the folder, the key and -DistInf.xml; a document of none of
                        ' the four kinds gives an empty key, so all such documents get the same
                        ' name.
                        Dim arquivoDist As String = xCaminho + LerReciboConsulta(destr) + "-DistInf.xml"
                        ' The key comes from the reply and may hold path text: a key of ..\x
                        ' resolves above xCaminho and one of sub\x into a subfolder, both fail
                        ' ArquivoDentroDaPasta, the throw is caught below and the function returns
                        ' False.
                        If Not ArquivoDentroDaPasta(xCaminho, arquivoDist) Then
                            Throw New IOException("Nome de arquivo inválido: " + arquivoDist)
                        End If
                        Util.GravarXML(arquivoDist, destr)
                        ' Reached only after the write; any exception skips it and the default
                        ' False is returned.
                        DescompactaDocumento = True
                    End Using

                End Using
            End Using
        Catch ex As Exception

        End Try


    End Function
    ''' <summary>
    ''' Both paths are made full first, so .. parts are resolved. The separator added to the folder
    ''' stops C:\Dist from prefix-matching C:\Distant\a.xml, and the second test admits only files
    ''' directly in the folder, ignoring case. GetFullPath throws on some malformed names, which
    ''' DescompactaDocumento turns into False.
    ''' </summary>
    Private Function ArquivoDentroDaPasta(pasta As String, arquivo As String) As Boolean
        Dim pastaCompleta As String = Path.GetFullPath(pasta)
        If Not pastaCompleta.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            pastaCompleta += Path.DirectorySeparatorChar
        End If
        Dim arquivoCompleto As String = Path.GetFullPath(arquivo)
        Return arquivoCompleto.StartsWith(pastaCompleta, StringComparison.OrdinalIgnoreCase) AndAlso _
               Path.GetDirectoryName(arquivoCompleto).TrimEnd(Path.DirectorySeparatorChar).Equals(pastaCompleta.TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase)
    End Function
    ''' <summary>
    ''' Fills one entry, adds it to Retorno and returns its key. resNFe is tried first, then
    ''' retEvento, then resEvento, then protNFe, and the first kind giving a non-blank key wins.
    ''' resNFe gives chNFe, retEvento gives tpEvento + chNFe + nSeqEvento, resEvento gives chNFe +
    ''' nProt, and the protNFe of a full NF-e (nfeProc) gives its chNFe.
    ''' </summary>
    Private Function LerReciboConsulta(ArqRecibo As String) As String
        Dim ms As MemoryStream = StringXmlToStream(ArqRecibo)
        Dim doc As XmlDocument
        Dim InfoReto As XmlNodeList
        Dim e As XmlElement
        ' One object is shared by all four stages, so a later stage overwrites only the fields it
        ' sets and keeps the rest from earlier stages.
        Dim ret As TELVARIX_RETORNODIST

        Try
            doc = New XmlDocument
            doc.Load(ms)

            InfoReto = doc.GetElementsByTagName("resNFe")
            Dim A As New TELVARIX_RETORNODIST
            ret = A

            For Each rEpt As XmlNode In InfoReto
                e = rEpt
                ' A missing child element makes this throw, and the error reaches
                ' DescompactaDocumento, which drops the document unsaved. With several matches, the
                ' last one's values are kept.
                ret.chNFe = e.GetElementsByTagName("chNFe")(0).InnerText
                ' If takes CNPJ when present, else CPF; with neither, .InnerText throws.
                ret.CNPJ = If(e.GetElementsByTagName("CNPJ")(0), e.GetElementsByTagName("CPF")(0)).InnerText
                ret.cSitNFe = e.GetElementsByTagName("cSitNFe")(0).InnerText
                ret.dhEmi = e.GetElementsByTagName("dhEmi")(0).InnerText
                ret.dhRecbto = e.GetElementsByTagName("dhRecbto")(0).InnerText
                ret.digVal = e.GetElementsByTagName("digVal")(0).InnerText
                ret.IE = e.GetElementsByTagName("IE")(0).InnerText
                ret.nProt = e.GetElementsByTagName("nProt")(0).InnerText
                ret.tpNF = e.GetElementsByTagName("tpNF")(0).InnerText
                ret.vNF = e.GetElementsByTagName("vNF")(0).InnerText
                ret.xNome = e.GetElementsByTagName("xNome")(0).InnerText
                ret.Evento = "NFE"
            Next

            ' & "" turns Nothing into an empty string so Trim works on an unset key.
            If Trim(ret.chNFe & "") <> "" Then
                reto.Add(ret)
                Return ret.chNFe
            End If

            InfoReto = doc.GetElementsByTagName("retEvento")
            For Each rEpt As XmlNode In InfoReto
                e = rEpt
                ret.chNFe = e.GetElementsByTagName("tpEvento")(0).InnerText + e.GetElementsByTagName("chNFe")(0).InnerText + e.GetElementsByTagName("nSeqEvento")(0).InnerText
                ret.CNPJ = If(e.GetElementsByTagName("CNPJDest")(0), e.GetElementsByTagName("CPFDest")(0)).InnerText
                ret.dhRecbto = e.GetElementsByTagName("dhRegEvento")(0).InnerText
                ret.Evento = e.GetElementsByTagName("xEvento")(0).InnerText
            Next

            If Trim(ret.chNFe & "") <> "" Then
                reto.Add(ret)
                Return ret.chNFe
            End If

            InfoReto = doc.GetElementsByTagName("resEvento")
            For Each rEpt As XmlNode In InfoReto
                e = rEpt
                ret.chNFe = e.GetElementsByTagName("chNFe")(0).InnerText + e.GetElementsByTagName("nProt")(0).InnerText
                ret.nProt = e.GetElementsByTagName("nProt")(0).InnerText
                ret.Evento = e.GetElementsByTagName("xEvento")(0).InnerText
            Next

            ' This loop runs even after resEvento has set a key, and any protNFe match replaces
            ' that key.
            For Each rEpt As XmlElement In doc.GetElementsByTagName("protNFe")
                ret.chNFe = rEpt.GetElementsByTagName("chNFe")(0).InnerText
            Next

            ' Added even when no stage set a key.
            reto.Add(ret)

            Return ret.chNFe

        Catch ex As Exception
            Throw ex
        End Try

    End Function
End Class
