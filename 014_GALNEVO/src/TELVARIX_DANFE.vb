' Turns an NF-e XML file into one DANFE output per infNFe element. GeraDanfe loads the file and
' walks every infNFe. For each one it copies the ide, emitter, recipient, transport, totals,
' items, protocol, billing and observation data into the D-prefixed holders, hands them to a new
' TELVARIX_DANFE_IMPRIME and calls VisualizarImpressao. The printer object is created inside the
' ide loop, so ide has to be read before any item or billing entry is added to it. Most holders
' are created once per call and reused for every infNFe, so a field set only when its tag exists
' can keep the previous note's value. Amounts leave as text with the XML's dot changed to a comma,
' and dates are reformatted to day/month/year.
Imports System.Xml
Imports GALNEVO.TELVARIX_DANFE_IMPRIME

''' <summary>
''' COM-visible entry point. GeraDanfe reads an authorized NF-e XML file and passes its data to
''' TELVARIX_DANFE_IMPRIME to show, print or save as PDF.
''' </summary>
<ComClass()>
Public Class TELVARIX_DANFE

    ''' <summary>
    ''' cArquivoXML is a file path read with XmlDocument.Load. Logo, PDF, direct-print, footer,
    ''' site, e-mail and stub barcode options go into Configuracao. Item separator lines, copy
    ''' count, header, delay per print and printer name go to the TELVARIX_DANFE_IMPRIME
    ''' constructor.
    ''' </summary>
    Public Sub GeraDanfe(ByVal cArquivoXML As String, ByVal Logotipo As String, ByVal MostraPDF As Boolean, ByVal GravarPDFem As String, ByVal bImprimirDireto As Boolean, Optional bSeparaItens_com_Linha As Boolean = False, Optional iQuantVia As Byte = 1, Optional bImprimeCabecalho As Boolean = True, Optional lTempoCadaImpressao As Integer = 300, Optional sNomeImpressora As String = "", Optional sPropagandaRodape As String = "", Optional Site As String = "", Optional Email As String = "", Optional ImprimeCodigoBarraCanhoto As Boolean = False)

        ' Stays Nothing until an ide element is found. The item, protocol and billing code further
        ' down dereference it, so an infNFe with no ide ends in a NullReferenceException.
        Dim DanfePDF As TELVARIX_DANFE_IMPRIME = Nothing
        ' These holders are created once for the whole file and reused for every infNFe. Any field
        ' that is assigned only when its tag is present therefore carries over from the previous
        ' note.
        Dim DataEntradaSaida As New DDataeHora
        Dim DadosEmitente As New DEmitente
        Dim DadosDestinatario As New DDestinatario
        Dim DadosTransportador As New DTransportadora
        Dim Valores As New DValores
        Dim NotaSerie As New DNotaSerie
        ' Replaced by a fresh object for each det element below, so product fields never leak from
        ' one item to the next.
        Dim UmProduto As New ProdutoDanfe
        Dim InfoCOMPLEMENTAR As New DINFOCOMPLEMENTAR
        Dim Secao As New Duplicata
        Dim config As New Configuracao
        Dim INFOISSQN As New DISSQN
        Dim sNomeImpresso As String
        ' The ISSQN totals are blanked only here, once per call. A later note without ISSQNtot
        ' therefore shows the values from an earlier one.
        INFOISSQN.BASE_CALCULO_ISSQN = ""
        INFOISSQN.VALOR_ISSQN = ""
        INFOISSQN.VALOR_TOTAL_SERVICOS = ""

        ' Loaded with the default settings, which drop whitespace-only text between elements. The
        ' positional ChildNodes indexes in the ICMS block depend on that.
        Dim myXML As New System.Xml.XmlDocument

        ' Configuracao
        config.Logo = Logotipo
        config.GravaPDF = MostraPDF
        config.Gravarem = GravarPDFem
        config.ImprimirDireto = bImprimirDireto
        config.Propaganda = sPropagandaRodape
        config.Site = Site
        config.Email = Email
        config.CodigoBarraCanhoto = ImprimeCodigoBarraCanhoto

        ' Only the local copy depends on this blank test. The constructor below receives
        ' sNomeImpressora exactly as passed, blank or not.
        If Trim(sNomeImpressora) = "" Then
        Else
            sNomeImpresso = sNomeImpressora
        End If

        ' Corpo do DANFE
        myXML.Load(cArquivoXML)
        ' GetElementsByTagName searches the whole document at any depth. Each infNFe found,
        ' whether wrapped or not, produces its own DANFE in document order.
        Dim nodelist As XmlNodeList = myXML.GetElementsByTagName("infNFe")

        Dim xmlNode1 As XmlNode
        For Each xmlNode1 In nodelist
            Dim xmlE1 As XmlElement = CType(xmlNode1, XmlElement)

            ' A new TELVARIX_DANFE_IMPRIME is built for each ide found under this infNFe. Only the
            ' last one built receives the items, totals and protocol read below.
            Dim nodelist2 As XmlNodeList = xmlE1.GetElementsByTagName("ide")

            Dim xmlNode2 As XmlNode
            For Each xmlNode2 In nodelist2

                Dim xmlE2 As XmlElement = CType(xmlNode2, XmlElement)
                ' Mid$ with a start of 4 drops the first three characters of the Id attribute and
                ' keeps up to 255 after them. The protocol filter further down compares chNFe
                ' against this same substring. A missing Id attribute throws here.
                DanfePDF = New TELVARIX_DANFE_IMPRIME(Mid$(xmlE1.Attributes("Id").InnerText, 4, 255), bSeparaItens_com_Linha, iQuantVia, bImprimeCabecalho, lTempoCadaImpressao, sNomeImpressora)
                ' natOp, tpNF, tpAmb, tpEmis and finNFe are required. GetElementsByTagName(...)(0)
                ' yields Nothing for an absent tag, and reading InnerText on it throws.
                DanfePDF.NaturezaOperacao = xmlE2.GetElementsByTagName("natOp")(0).InnerText
                DanfePDF.TipoNotaFiscal = xmlE2.GetElementsByTagName("tpNF")(0).InnerText
                DanfePDF.Ambiente = xmlE2.GetElementsByTagName("tpAmb")(0).InnerText
                DanfePDF.TipoEmissao = xmlE2.GetElementsByTagName("tpEmis")(0).InnerText
                DanfePDF.FinalidadeEmissao = xmlE2.GetElementsByTagName("finNFe")(0).InnerText

                ' Item(name) tests only the direct children of ide, while GetElementsByTagName
                ' looks at every descendant; the same pairing is used throughout. When dhCont
                ' exists, xJust must exist too. The stored date is the full dhCont parsed by CDate
                ' and shown as dd/MM/yyyy.
                If Not xmlE2.Item("dhCont") Is Nothing Then
                    DanfePDF.Cont_data = xmlE2.GetElementsByTagName("dhCont")(0).InnerText
                    DanfePDF.Cont_data = Mid(DanfePDF.Cont_data, 1, (InStr(DanfePDF.Cont_data, "T") - 1))
                    DanfePDF.Cont_data = Format(CDate(xmlE2.GetElementsByTagName("dhCont")(0).InnerText), "dd/MM/yyyy")
                    DanfePDF.Cont_Just = xmlE2.GetElementsByTagName("xJust")(0).InnerText
                End If

                ' dhSaiEnt is preferred over dSaiEnt, and with neither the date is left empty.
                ' Either text is parsed by CDate and reformatted to dd/MM/yyyy.
                If Not xmlE2.Item("dhSaiEnt") Is Nothing Then
                    DataEntradaSaida.DATA_ENTRADA_SAIDA = xmlE2.GetElementsByTagName("dhSaiEnt")(0).InnerText
                    DataEntradaSaida.DATA_ENTRADA_SAIDA = Format(CDate(DataEntradaSaida.DATA_ENTRADA_SAIDA), "dd/MM/yyyy")
                ElseIf Not xmlE2.Item("dSaiEnt") Is Nothing Then
                    DataEntradaSaida.DATA_ENTRADA_SAIDA = xmlE2.GetElementsByTagName("dSaiEnt")(0).InnerText
                    DataEntradaSaida.DATA_ENTRADA_SAIDA = Format(CDate(DataEntradaSaida.DATA_ENTRADA_SAIDA), "dd/MM/yyyy")
                Else
                    DataEntradaSaida.DATA_ENTRADA_SAIDA = ""
                End If

                ' Same fallback for the issue date: dhEmi first, then dEmi, otherwise empty.
                If Not xmlE2.Item("dhEmi") Is Nothing Then
                    DataEntradaSaida.DATA_EMISSAO = xmlE2.GetElementsByTagName("dhEmi")(0).InnerText
                    DataEntradaSaida.DATA_EMISSAO = Format(CDate(DataEntradaSaida.DATA_EMISSAO), "dd/MM/yyyy")
                ElseIf Not xmlE2.Item("dEmi") Is Nothing Then
                    DataEntradaSaida.DATA_EMISSAO = xmlE2.GetElementsByTagName("dEmi")(0).InnerText
                    DataEntradaSaida.DATA_EMISSAO = Format(CDate(DataEntradaSaida.DATA_EMISSAO), "dd/MM/yyyy")
                Else
                    DataEntradaSaida.DATA_EMISSAO = ""
                End If

                ' The time comes only from dhSaiEnt: the text after the first T, cut before the
                ' first hyphen. A time part of 14:30:00-03:00 gives 14:30:00. If no hyphen follows
                ' the T, InStr returns 0, Mid is asked for a length of -1, and the call throws.
                If Not xmlE2.Item("dhSaiEnt") Is Nothing Then
                    DataEntradaSaida.HORA_ENTRADA_SAIDA = xmlE2.GetElementsByTagName("dhSaiEnt")(0).InnerText
                    DataEntradaSaida.HORA_ENTRADA_SAIDA = Mid(DataEntradaSaida.HORA_ENTRADA_SAIDA, (InStr(DataEntradaSaida.HORA_ENTRADA_SAIDA, "T") + 1))
                    DataEntradaSaida.HORA_ENTRADA_SAIDA = Mid(DataEntradaSaida.HORA_ENTRADA_SAIDA, 1, (InStr(DataEntradaSaida.HORA_ENTRADA_SAIDA, "-") - 1))
                Else
                    DataEntradaSaida.HORA_ENTRADA_SAIDA = ""
                End If
                NotaSerie.numero = xmlE2.GetElementsByTagName("nNF")(0).InnerText

                ' nNF is left-padded with zeros to nine characters, then a dot goes after every
                ' third character, but never after the ninth. Example: 1234 becomes 000001234,
                ' then 000.001.234. PadLeft never truncates, so a ten-digit 1234567890 gets dots
                ' only after its third and sixth characters: 123.456.7890.
                NotaSerie.numero = NotaSerie.numero.ToString().PadLeft(9, "0"c)
                Dim iContador As Integer = 0
                Dim sNotaNumero As String = ""
                For Index As Integer = 0 To NotaSerie.numero.Length - 1
                    iContador += 1
                    sNotaNumero = sNotaNumero & NotaSerie.numero.Substring(Index, 1)

                    ' Index < 8 stops a dot from trailing the last group. iContador is not reset
                    ' on the ninth character, so no character after it ever gets a dot.
                    If Index < 8 Then
                        If iContador = 3 Then
                            iContador = 0
                            sNotaNumero = sNotaNumero & "."
                        End If
                    End If

                Next
                NotaSerie.numero = sNotaNumero

                ' The series is stored exactly as it appears in the XML, without padding or
                ' grouping.
                NotaSerie.Serie = xmlE2.GetElementsByTagName("serie")(0).InnerText

            Next

            nodelist2 = Nothing

            ' Emitter data. A missing xNome, xMun, UF, CEP or xBairro throws, and so does a
            ' missing CPF when there is no CNPJ.
            Dim nodelist3 As XmlNodeList = xmlE1.GetElementsByTagName("emit")

            Dim xmlNode3 As XmlNode
            For Each xmlNode3 In nodelist3

                Dim xmlE3 As XmlElement = CType(xmlNode3, XmlElement)
                DadosEmitente.NOME = xmlE3.GetElementsByTagName("xNome")(0).InnerText
                If Not xmlE3.Item("xFant") Is Nothing Then
                    DadosEmitente.FANTASIA = xmlE3.GetElementsByTagName("xFant")(0).InnerText
                Else
                    DadosEmitente.FANTASIA = ""
                End If
                DadosEmitente.MUNICIPIO = xmlE3.GetElementsByTagName("xMun")(0).InnerText
                DadosEmitente.UF = xmlE3.GetElementsByTagName("UF")(0).InnerText
                ' This presence test searches every descendant of emit, unlike Item. The CPF
                ' fallback has no test of its own.
                If Not xmlE3.GetElementsByTagName("CNPJ")(0) Is Nothing Then
                    DadosEmitente.CNPJ = xmlE3.GetElementsByTagName("CNPJ")(0).InnerText
                Else
                    DadosEmitente.CNPJ = xmlE3.GetElementsByTagName("CPF")(0).InnerText
                End If
                If DadosEmitente.CNPJ.Length = 14 Then
                    DadosEmitente.CNPJ = Convert.ToDouble(DadosEmitente.CNPJ).ToString("00\.000\.000\/0000\-00")
                Else
                    DadosEmitente.CNPJ = Convert.ToDouble(DadosEmitente.CNPJ).ToString("000\.000\.000")
                End If
                ' CEP goes through the same number round trip: 01234567 parses to 1234567, and the
                ' 00000-000 mask restores it as 01234-567.
                DadosEmitente.CEP = Convert.ToDouble(xmlE3.GetElementsByTagName("CEP")(0).InnerText).ToString("00000-000")
                If Not xmlE3.Item("IE") Is Nothing Then
                    DadosEmitente.IE = xmlE3.GetElementsByTagName("IE")(0).InnerText
                Else
                    DadosEmitente.IE = ""
                End If
                ' Blanked on every emit, unlike CRT and CPL. Those two are written only when
                ' present and otherwise keep earlier values.
                DadosEmitente.IESUBS = ""
                If Not xmlE3.Item("IM") Is Nothing Then
                    DadosEmitente.IM = xmlE3.GetElementsByTagName("IM")(0).InnerText
                Else
                    DadosEmitente.IM = ""
                End If

                ' Blanked before the address search, so an emit without enderEmit shows no phone.
                DadosEmitente.TELEFONE = ""
                If Not xmlE3.Item("CRT") Is Nothing Then
                    DadosEmitente.CRT = xmlE3.GetElementsByTagName("CRT")(0).InnerText
                End If
                Dim xmlEnderecoEmitente As XmlNode
                ' Walks the direct children of emit to find enderEmit, but street, number and
                ' complement are then read from the first matching descendant of emit. Street and
                ' number are joined by a comma, e.g. Rua A,100 Sala 2. Without enderEmit,
                ' ENDERECO_COMPLETO keeps its earlier value.
                For Each xmlEnderecoEmitente In xmlE3
                    If xmlEnderecoEmitente.Name = "enderEmit" Then
                        If xmlEnderecoEmitente.Item("xCpl") Is Nothing Then
                            DadosEmitente.ENDERECO_COMPLETO = xmlE3.GetElementsByTagName("xLgr")(0).InnerText + "," + xmlE3.GetElementsByTagName("nro")(0).InnerText
                        Else
                            DadosEmitente.ENDERECO_COMPLETO = xmlE3.GetElementsByTagName("xLgr")(0).InnerText + "," + xmlE3.GetElementsByTagName("nro")(0).InnerText + " " + xmlE3.GetElementsByTagName("xCpl")(0).InnerText
                            DadosEmitente.CPL = xmlE3.GetElementsByTagName("xCpl")(0).InnerText
                        End If
                        If Not xmlEnderecoEmitente.Item("fone") Is Nothing Then
                            DadosEmitente.TELEFONE = xmlE3.GetElementsByTagName("fone")(0).InnerText
                        Else
                            DadosEmitente.TELEFONE = ""
                        End If
                        ' Only the first enderEmit child is used.
                        Exit For
                    End If
                Next
                ' xBairro is read from anywhere inside emit. MUNICIPIO is read a second time here,
                ' from the same tag as before.
                DadosEmitente.BAIRRO = xmlE3.GetElementsByTagName("xBairro")(0).InnerText
                DadosEmitente.MUNICIPIO = xmlE3.GetElementsByTagName("xMun")(0).InnerText
            Next

            nodelist3 = Nothing

            ' Recipient data is read like the emitter's, except that address parts are joined by
            ' spaces instead of a comma.
            Dim nodelist4 As XmlNodeList = xmlE1.GetElementsByTagName("dest")

            Dim xmlNode4 As XmlNode
            For Each xmlNode4 In nodelist4

                Dim xmlE4 As XmlElement = CType(xmlNode4, XmlElement)

                ' A direct CNPJ child is masked like the emitter's, and a blank CNPJ gives an
                ' empty field. Without one, a CPF found anywhere under dest is copied unformatted.
                ' With neither, the field is empty.
                If Not xmlE4.Item("CNPJ") Is Nothing Then
                    If Trim(xmlE4.GetElementsByTagName("CNPJ")(0).InnerText) <> "" Then
                        If xmlE4.GetElementsByTagName("CNPJ")(0).InnerText.Length = 14 Then
                            DadosDestinatario.CNPJ = Convert.ToDouble(xmlE4.GetElementsByTagName("CNPJ")(0).InnerText).ToString("00\.000\.000\/0000\-00")
                        Else
                            DadosDestinatario.CNPJ = Convert.ToDouble(xmlE4.GetElementsByTagName("CNPJ")(0).InnerText).ToString("000\.000\.000")
                        End If
                    Else
                        DadosDestinatario.CNPJ = ""
                    End If
                Else
                    If Not xmlE4.GetElementsByTagName("CPF")(0) Is Nothing Then
                        DadosDestinatario.CNPJ = xmlE4.GetElementsByTagName("CPF")(0).InnerText
                    Else
                        DadosDestinatario.CNPJ = ""
                    End If
                End If
                ' xNome, xBairro, UF and xMun are required under dest. CEP is optional and masked
                ' as 00000-000 when present.
                DadosDestinatario.NOME = xmlE4.GetElementsByTagName("xNome")(0).InnerText
                If Not xmlE4.GetElementsByTagName("CEP")(0) Is Nothing Then
                    DadosDestinatario.CEP = Convert.ToDouble(xmlE4.GetElementsByTagName("CEP")(0).InnerText).ToString("00000-000")
                Else
                    DadosDestinatario.CEP = ""
                End If

                DadosDestinatario.BAIRRO = xmlE4.GetElementsByTagName("xBairro")(0).InnerText
                If Not xmlE4.Item("IE") Is Nothing Then
                    DadosDestinatario.IE = xmlE4.GetElementsByTagName("IE")(0).InnerText
                Else
                    DadosDestinatario.IE = ""
                End If
                DadosDestinatario.TELEFONE = ""
                Dim xmlEnderecoDestinatario As XmlNode
                ' The phone is blanked first, so a dest without enderDest or without fone shows
                ' none. ENDERECO keeps the previous note's text if enderDest is missing.
                For Each xmlEnderecoDestinatario In xmlE4
                    If xmlEnderecoDestinatario.Name = "enderDest" Then
                        If xmlEnderecoDestinatario.Item("xCpl") Is Nothing Then
                            DadosDestinatario.ENDERECO = xmlE4.GetElementsByTagName("xLgr")(0).InnerText + " " + xmlE4.GetElementsByTagName("nro")(0).InnerText
                        Else
                            DadosDestinatario.ENDERECO = xmlE4.GetElementsByTagName("xLgr")(0).InnerText + " " + xmlE4.GetElementsByTagName("nro")(0).InnerText + " " + xmlE4.GetElementsByTagName("xCpl")(0).InnerText
                        End If
                        If Not xmlEnderecoDestinatario.Item("fone") Is Nothing Then
                            DadosDestinatario.TELEFONE = xmlE4.GetElementsByTagName("fone")(0).InnerText
                        Else
                            DadosDestinatario.TELEFONE = ""
                        End If
                        Exit For
                    End If
                Next
                DadosDestinatario.UF = xmlE4.GetElementsByTagName("UF")(0).InnerText
                DadosDestinatario.MUNICIPIO = xmlE4.GetElementsByTagName("xMun")(0).InnerText

            Next
            nodelist4 = Nothing

            ' Transport fields are blanked for every note before the transp, transporta,
            ' veicTransp and vol groups fill them, so they do not carry over like the other
            ' holders. TIPO_PAGAMENTO is not reset here and keeps its last value when modFrete is
            ' absent.
            DadosTransportador.NOME = ""
            DadosTransportador.QUANTIDADE = ""
            DadosTransportador.MARCA = ""

            DadosTransportador.ESPECIE = ""

            DadosTransportador.PESOBRUTO = ""
            DadosTransportador.PESOLIQUIDO = ""

            DadosTransportador.CEP = ""
            DadosTransportador.CNPJ = ""

            DadosTransportador.CODIGO_ANTT = ""
            'nenhum
            DadosTransportador.ENDERECO = ""
            DadosTransportador.IE = ""
            DadosTransportador.MUNICIPIO = ""
            DadosTransportador.NUMERO = ""
            DadosTransportador.PLACA_VEICULO = ""
            DadosTransportador.QUANTIDADE = ""
            DadosTransportador.UF = ""
            DadosTransportador.UF_PLACA = ""


            ' modFrete is copied as its raw code, and the last transp element found wins.
            Dim nodelist5 As XmlNodeList = xmlE1.GetElementsByTagName("transp")

            Dim xmlNode5 As XmlNode
            For Each xmlNode5 In nodelist5

                Dim xmlE5 As XmlElement = CType(xmlNode5, XmlElement)

                If Not xmlE5.Item("modFrete") Is Nothing Then
                    DadosTransportador.TIPO_PAGAMENTO = xmlE5.GetElementsByTagName("modFrete")(0).InnerText
                End If
            Next

            ' Carrier fields are copied as raw text, without the CNPJ or CEP masks used for the
            ' emitter and recipient. CPF fills the CNPJ field only when CNPJ is absent, and each
            ' missing tag leaves an empty field.
            Dim nodelist6 As XmlNodeList = xmlE1.GetElementsByTagName("transporta")

            Dim xmlNode6 As XmlNode
            For Each xmlNode6 In nodelist6

                Dim xmlE6 As XmlElement = CType(xmlNode6, XmlElement)

                If Not xmlE6.Item("CEP") Is Nothing Then
                    DadosTransportador.CEP = xmlE6.GetElementsByTagName("CEP")(0).InnerText
                Else
                    DadosTransportador.CEP = ""
                End If

                If Not xmlE6.Item("CNPJ") Is Nothing Then
                    DadosTransportador.CNPJ = xmlE6.GetElementsByTagName("CNPJ")(0).InnerText
                Else
                    If Not xmlE6.Item("CPF") Is Nothing Then
                        DadosTransportador.CNPJ = xmlE6.GetElementsByTagName("CPF")(0).InnerText
                    Else
                        DadosTransportador.CNPJ = ""
                    End If
                End If

                DadosTransportador.CODIGO_ANTT = ""
                'nenhum
                If Not xmlE6.Item("xEnder") Is Nothing Then
                    DadosTransportador.ENDERECO = xmlE6.GetElementsByTagName("xEnder")(0).InnerText
                Else
                    DadosTransportador.ENDERECO = ""
                End If

                If Not xmlE6.Item("IE") Is Nothing Then
                    DadosTransportador.IE = xmlE6.GetElementsByTagName("IE")(0).InnerText
                Else
                    DadosTransportador.IE = ""
                End If

                If Not xmlE6.Item("xMun") Is Nothing Then
                    DadosTransportador.MUNICIPIO = xmlE6.GetElementsByTagName("xMun")(0).InnerText
                Else
                    DadosTransportador.MUNICIPIO = ""
                End If

                If Not xmlE6.Item("xNome") Is Nothing Then
                    DadosTransportador.NOME = xmlE6.GetElementsByTagName("xNome")(0).InnerText
                Else
                    DadosTransportador.NOME = ""
                End If

                ' This nVol is overwritten by the vol loop below whenever a vol carries its own
                ' nVol, because that loop runs later.
                If Not xmlE6.Item("nVol") Is Nothing Then
                    DadosTransportador.NUMERO = xmlE6.GetElementsByTagName("nVol")(0).InnerText
                Else
                    DadosTransportador.NUMERO = ""
                End If

                If Not xmlE6.Item("IE") Is Nothing Then
                    DadosTransportador.IE = xmlE6.GetElementsByTagName("IE")(0).InnerText
                Else
                    DadosTransportador.IE = ""
                End If

                If Not xmlE6.Item("UF") Is Nothing Then
                    DadosTransportador.UF = xmlE6.GetElementsByTagName("UF")(0).InnerText
                Else
                    DadosTransportador.UF = ""
                End If

            Next
            nodelist5 = Nothing

            ' The plate and its UF come from veicTransp. With several veicTransp elements, the
            ' last one wins.
            Dim nodelist7 As XmlNodeList = xmlE1.GetElementsByTagName("veicTransp")

            Dim xmlNode7 As XmlNode
            For Each xmlNode7 In nodelist7

                Dim xmlE7 As XmlElement = CType(xmlNode7, XmlElement)

                If Not xmlE7.Item("placa") Is Nothing Then
                    DadosTransportador.PLACA_VEICULO = xmlE7.GetElementsByTagName("placa")(0).InnerText
                Else
                    DadosTransportador.PLACA_VEICULO = ""
                End If


                If Not xmlE7.Item("UF") Is Nothing Then
                    DadosTransportador.UF_PLACA = xmlE7.GetElementsByTagName("UF")(0).InnerText
                Else
                    DadosTransportador.UF_PLACA = ""
                End If

            Next
            nodelist7 = Nothing

            ' Each vol element overwrites the fields it carries, so the last volume's present
            ' values win. Weights swap the dot for a comma: 12.500 becomes 12,500.
            Dim nodelist8 As XmlNodeList = xmlE1.GetElementsByTagName("vol")

            Dim xmlNode8 As XmlNode
            For Each xmlNode8 In nodelist8

                Dim xmlE8 As XmlElement = CType(xmlNode8, XmlElement)
                If Not xmlE8.Item("qVol") Is Nothing Then
                    DadosTransportador.QUANTIDADE = xmlE8.GetElementsByTagName("qVol")(0).InnerText
                End If
                If Not xmlE8.Item("marca") Is Nothing Then
                    DadosTransportador.MARCA = xmlE8.GetElementsByTagName("marca")(0).InnerText
                End If
                If Not xmlE8.Item("esp") Is Nothing Then
                    DadosTransportador.ESPECIE = xmlE8.GetElementsByTagName("esp")(0).InnerText
                End If
                If Not xmlE8.Item("nVol") Is Nothing Then
                    DadosTransportador.NUMERO = xmlE8.GetElementsByTagName("nVol")(0).InnerText
                End If
                If Not xmlE8.Item("pesoB") Is Nothing Then
                    DadosTransportador.PESOBRUTO = xmlE8.GetElementsByTagName("pesoB")(0).InnerText.Replace(".", ",")
                End If
                If Not xmlE8.Item("pesoL") Is Nothing Then
                    DadosTransportador.PESOLIQUIDO = xmlE8.GetElementsByTagName("pesoL")(0).InnerText.Replace(".", ",")
                End If
            Next
            nodelist8 = Nothing

            ' Every total except vIPIDevol is required, and a missing tag throws. Each value keeps
            ' the XML digits with the dot swapped for a comma: 1500.00 becomes 1500,00.
            Dim nodelist9 As XmlNodeList = xmlE1.GetElementsByTagName("ICMSTot")

            Dim xmlNode9 As XmlNode
            For Each xmlNode9 In nodelist9

                Dim xmlE9 As XmlElement = CType(xmlNode9, XmlElement)

                Valores.BASE_CALCULO_ICMS = xmlE9.GetElementsByTagName("vBC")(0).InnerText.Replace(".", ",")
                Valores.BASE_CALCULO_ICMS_SUBS = xmlE9.GetElementsByTagName("vBCST")(0).InnerText.Replace(".", ",")
                Valores.DESCONTO = xmlE9.GetElementsByTagName("vDesc")(0).InnerText.Replace(".", ",")
                Valores.OUTRAS_DESPESAS = xmlE9.GetElementsByTagName("vOutro")(0).InnerText.Replace(".", ",")
                Valores.VALOR_FRETE = xmlE9.GetElementsByTagName("vFrete")(0).InnerText.Replace(".", ",")
                Valores.VALOR_ICMS = xmlE9.GetElementsByTagName("vICMS")(0).InnerText.Replace(".", ",")
                Valores.VALOR_ICMS_SUBS = xmlE9.GetElementsByTagName("vST")(0).InnerText.Replace(".", ",")
                Valores.VALOR_IPI = xmlE9.GetElementsByTagName("vIPI")(0).InnerText.Replace(".", ",")
                Valores.VALOR_SEGURO = xmlE9.GetElementsByTagName("vSeg")(0).InnerText.Replace(".", ",")
                Valores.VALOR_TOTAL_NOTA = xmlE9.GetElementsByTagName("vNF")(0).InnerText.Replace(".", ",")
                Valores.VALOR_TOTAL_PRODUTOS = xmlE9.GetElementsByTagName("vProd")(0).InnerText.Replace(".", ",")
                Valores.VALOR_IMPORTO_IMPORTACAO = xmlE9.GetElementsByTagName("vII")(0).InnerText.Replace(".", ",")
                Valores.VALOR_PIS = xmlE9.GetElementsByTagName("vPIS")(0).InnerText.Replace(".", ",")
                Valores.VALOR_COFINS = xmlE9.GetElementsByTagName("vCOFINS")(0).InnerText.Replace(".", ",")


                ' vIPIDevol is optional and defaults to the text 0,00 when absent.
                If xmlE9.Item("vIPIDevol") IsNot Nothing Then
                    Valores.VALOR_IPI_Devol = xmlE9.GetElementsByTagName("vIPIDevol")(0).InnerText.Replace(".", ",")
                Else
                    Valores.VALOR_IPI_Devol = "0,00"
                End If
            Next
            nodelist9 = Nothing

            ' ISSQN totals are overwritten only when present, starting from the blanks set once at
            ' the top.
            Dim nodelistISSQN As XmlNodeList = xmlE1.GetElementsByTagName("ISSQNtot")

            Dim xmlNodeISSQN As XmlNode
            For Each xmlNodeISSQN In nodelistISSQN

                Dim xmlISSQN As XmlElement = CType(xmlNodeISSQN, XmlElement)

                If xmlISSQN.Item("vBC") IsNot Nothing Then
                    INFOISSQN.BASE_CALCULO_ISSQN = xmlISSQN.GetElementsByTagName("vBC")(0).InnerText.Replace(".", ",")
                End If
                If xmlISSQN.Item("vISS") IsNot Nothing Then
                    INFOISSQN.VALOR_ISSQN = xmlISSQN.GetElementsByTagName("vISS")(0).InnerText.Replace(".", ",")
                End If
                If xmlISSQN.Item("vServ") IsNot Nothing Then
                    INFOISSQN.VALOR_TOTAL_SERVICOS = xmlISSQN.GetElementsByTagName("vServ")(0).InnerText.Replace(".", ",")
                End If
            Next
            nodelistISSQN = Nothing

            ' Each det produces one new ProdutoDanfe, appended to the printer's item list in
            ' document order.
            Dim nodelistProduto As XmlNodeList = xmlE1.GetElementsByTagName("det")

            Dim xmlNodeProduto As XmlNode
            For Each xmlNodeProduto In nodelistProduto

                Dim xmlPROD As XmlElement = CType(xmlNodeProduto, XmlElement)

                UmProduto = New ProdutoDanfe

                ' cProd, xProd, uCom, qCom, vUnCom and vProd are required. NCM, CFOP and genero
                ' fall back to empty, and cEAN is left unset when absent. These presence tests
                ' search every descendant of det.
                UmProduto.DCodigoProd = xmlPROD.GetElementsByTagName("cProd")(0).InnerText
                UmProduto.DDescricao = xmlPROD.GetElementsByTagName("xProd")(0).InnerText
                If Not xmlPROD.GetElementsByTagName("NCM")(0) Is Nothing Then
                    UmProduto.DNCM = xmlPROD.GetElementsByTagName("NCM")(0).InnerText
                Else
                    UmProduto.DNCM = ""
                End If

                If Not xmlPROD.GetElementsByTagName("cEAN")(0) Is Nothing Then
                    UmProduto.CODEBARRA = xmlPROD.GetElementsByTagName("cEAN")(0).InnerText
                End If

                If Not xmlPROD.GetElementsByTagName("genero")(0) Is Nothing Then
                    UmProduto.GENERO = xmlPROD.GetElementsByTagName("genero")(0).InnerText
                Else
                    UmProduto.GENERO = ""
                End If

                If Not xmlPROD.GetElementsByTagName("CFOP")(0) Is Nothing Then
                    UmProduto.DCFOP = xmlPROD.GetElementsByTagName("CFOP")(0).InnerText

                Else
                    UmProduto.DCFOP = ""
                End If

                UmProduto.DUNID = xmlPROD.GetElementsByTagName("uCom")(0).InnerText
                ' qCom keeps its XML digits with the dot swapped for a comma. Unlike vUnCom, it is
                ' not parsed or rounded.
                UmProduto.DQT = xmlPROD.GetElementsByTagName("qCom")(0).InnerText.Replace(".", ",")
                ' The XML's dot decimal is read with the invariant culture, so 10.5 in the XML is
                ' ten and a half under any culture. The value is then rounded to the number of
                ' places Util.QuantidadeCasasDecimais returns for the same value.
                UmProduto.DVALORUNI = CStr(Math.Round(Convert.ToDecimal(xmlPROD.GetElementsByTagName("vUnCom")(0).InnerText, Globalization.CultureInfo.InvariantCulture), Util.QuantidadeCasasDecimais(Convert.ToDouble(xmlPROD.GetElementsByTagName("vUnCom")(0).InnerText, Globalization.CultureInfo.InvariantCulture))))

                UmProduto.DVALORTOTAL = xmlPROD.GetElementsByTagName("vProd")(0).InnerText.Replace(".", ",")
                ' Item looks only at direct children of det. These are starting values that the
                ' ICMS and IPI blocks below overwrite when their groups carry the fields.
                If xmlPROD.Item("vBC") IsNot Nothing Then
                    UmProduto.DBCALC_ICMS = xmlPROD.GetElementsByTagName("vBC")(0).InnerText.Replace(".", ",")
                Else
                    UmProduto.DBCALC_ICMS = "0.00"
                End If

                If xmlPROD.Item("vICMS") IsNot Nothing Then
                    UmProduto.DVALORICMS = xmlPROD.GetElementsByTagName("vICMS")(0).InnerText.Replace(".", ",")
                Else
                    UmProduto.DVALORICMS = "0.00"
                End If

                If xmlPROD.Item("vIPI") IsNot Nothing Then
                    UmProduto.DVALORIPI = xmlPROD.GetElementsByTagName("vIPI")(0).InnerText.Replace(".", ",")
                Else
                    UmProduto.DVALORIPI = "0,00"
                End If
                ' IPI and ICMS rates start as zero text and are filled in only by the matching tax
                ' groups.
                UmProduto.DALIQUOTAIPI = "0,00"

                UmProduto.DALIQUOTAICMS = "0.00"


                Dim xmlNodeImpostos As XmlNode
                ' Walks imposto, then its ICMS child, and branches on the name of the ICMS
                ' element's first child.
                For Each xmlNodeImpostos In xmlPROD
                    If xmlNodeImpostos.Name = "imposto" Then

                        Dim xmlNodeICMS As XmlNode
                        For Each xmlNodeICMS In xmlNodeImpostos
                            If xmlNodeICMS.Name = "ICMS" Then
                                ' The positional branches read ChildNodes by index, so they depend
                                ' on the exact element order of each group. In ICMS00, index 0 is
                                ' orig, 1 CST, 3 vBC, 4 pICMS and 5 vICMS. In ICMS20 and ICMS70,
                                ' base, rate and value sit at 4, 5 and 6. A different order puts
                                ' other fields into these slots, and fewer children throws.
                                Select Case xmlNodeICMS.ChildNodes.Item(0).Name
                                    Case "ICMS00"
                                        UmProduto.DCST = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(1).InnerText
                                        UmProduto.DALIQUOTAICMS = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(4).InnerText.Replace(".", ",")
                                        UmProduto.DVALORICMS = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(5).InnerText.Replace(".", ",")
                                        UmProduto.DBCALC_ICMS = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(3).InnerText.Replace(".", ",")
                                        UmProduto.DOrigem = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(0).InnerText
                                    Case "ICMS10"
                                        ' ICMS10 reads by name instead of position. orig, CST,
                                        ' pICMS, vICMS and vBC must all exist, or Item returns
                                        ' Nothing and the read throws.
                                        UmProduto.DCST = xmlNodeICMS.ChildNodes(0).Item("CST").InnerXml
                                        UmProduto.DALIQUOTAICMS = xmlNodeICMS.ChildNodes(0).Item("pICMS").InnerXml.Replace(".", ",")
                                        UmProduto.DVALORICMS = xmlNodeICMS.ChildNodes(0).Item("vICMS").InnerXml.Replace(".", ",")
                                        UmProduto.DBCALC_ICMS = xmlNodeICMS.ChildNodes(0).Item("vBC").InnerXml.Replace(".", ",")
                                        UmProduto.DOrigem = xmlNodeICMS.ChildNodes(0).Item("orig").InnerXml.Replace(".", ",")
                                    Case "ICMS20"
                                        UmProduto.DCST = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(1).InnerText
                                        UmProduto.DALIQUOTAICMS = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(5).InnerText.Replace(".", ",")
                                        UmProduto.DVALORICMS = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(6).InnerText.Replace(".", ",")
                                        UmProduto.DBCALC_ICMS = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(4).InnerText.Replace(".", ",")
                                        UmProduto.DOrigem = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(0).InnerText
                                    ' ICMS30, ICMS40, ICMS51 and ICMS60 set only CST and origin.
                                    ' Rate, value and base keep the defaults or direct-child
                                    ' values set above.
                                    Case "ICMS30"
                                        UmProduto.DCST = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(1).InnerText
                                        UmProduto.DOrigem = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(0).InnerText
                                    Case "ICMS40"
                                        UmProduto.DCST = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(1).InnerText
                                        UmProduto.DOrigem = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(0).InnerText
                                    Case "ICMS51"
                                        UmProduto.DCST = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(1).InnerText
                                        UmProduto.DOrigem = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(0).InnerText
                                    Case "ICMS60"
                                        UmProduto.DCST = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(1).InnerText
                                        UmProduto.DOrigem = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(0).InnerText
                                    Case "ICMS70"
                                        UmProduto.DCST = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(1).InnerText
                                        UmProduto.DALIQUOTAICMS = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(5).InnerText.Replace(".", ",")
                                        UmProduto.DVALORICMS = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(6).InnerText.Replace(".", ",")
                                        UmProduto.DBCALC_ICMS = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(4).InnerText.Replace(".", ",")
                                        UmProduto.DOrigem = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(0).InnerText
                                    ' ICMS90 takes rate, value and base only when each is present,
                                    ' and otherwise keeps the earlier values.
                                    Case "ICMS90"

                                        UmProduto.DCST = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(1).InnerText
                                        UmProduto.DOrigem = xmlNodeICMS.ChildNodes.Item(0).ChildNodes(0).InnerText
                                        If Not xmlNodeICMS.ChildNodes(0).Item("pICMS") Is Nothing Then
                                            UmProduto.DALIQUOTAICMS = xmlNodeICMS.ChildNodes(0).Item("pICMS").InnerText.Replace(".", ",")
                                        End If

                                        If Not xmlNodeICMS.ChildNodes(0).Item("vICMS") Is Nothing Then
                                            UmProduto.DVALORICMS = xmlNodeICMS.ChildNodes(0).Item("vICMS").InnerText.Replace(".", ",")
                                        End If

                                        If Not xmlNodeICMS.ChildNodes(0).Item("vBC") Is Nothing Then
                                            UmProduto.DBCALC_ICMS = xmlNodeICMS.ChildNodes(0).Item("vBC").InnerText.Replace(".", ",")
                                        End If

                                    ' Any other group, such as one carrying CSOSN, is read by
                                    ' name. When both CSOSN and CST exist, CST wins because it is
                                    ' checked second. A missing rate, value or base becomes 0.00,
                                    ' and orig is required.
                                    Case Else

                                        If Not xmlNodeICMS.ChildNodes(0).Item("CSOSN") Is Nothing Then
                                            UmProduto.DCST = xmlNodeICMS.ChildNodes(0).Item("CSOSN").InnerXml
                                        End If

                                        If Not xmlNodeICMS.ChildNodes(0).Item("CST") Is Nothing Then
                                            UmProduto.DCST = xmlNodeICMS.ChildNodes(0).Item("CST").InnerXml
                                        End If

                                        If Not xmlNodeICMS.ChildNodes(0).Item("pICMS") Is Nothing Then
                                            UmProduto.DALIQUOTAICMS = xmlNodeICMS.ChildNodes(0).Item("pICMS").InnerXml.Replace(".", ",")
                                        Else
                                            UmProduto.DALIQUOTAICMS = "0.00"

                                        End If


                                        If Not xmlNodeICMS.ChildNodes(0).Item("vICMS") Is Nothing Then
                                            UmProduto.DVALORICMS = xmlNodeICMS.ChildNodes(0).Item("vICMS").InnerXml.Replace(".", ",")
                                        Else
                                            UmProduto.DVALORICMS = "0.00"

                                        End If

                                        If Not xmlNodeICMS.ChildNodes(0).Item("vBC") Is Nothing Then
                                            UmProduto.DBCALC_ICMS = xmlNodeICMS.ChildNodes(0).Item("vBC").InnerXml.Replace(".", ",")
                                        Else
                                            UmProduto.DBCALC_ICMS = "0.00"

                                        End If

                                        UmProduto.DOrigem = xmlNodeICMS.ChildNodes(0).Item("orig").InnerXml.Replace(".", ",")
                                End Select

                            ElseIf xmlNodeICMS.Name = "IPI" Then
                            End If
                        Next
                    End If
                Next

                ' A direct qUnid child of det clears the IPI rate text. The IPITrib block below
                ' can set it again.
                If xmlPROD.Item("qUnid") IsNot Nothing Then
                    UmProduto.DALIQUOTAIPI = ""
                End If

                ' infAdProd fills the first extra description line. DLINHA2 and DLINHA3 are always
                ' empty.
                If xmlPROD.Item("infAdProd") IsNot Nothing Then
                    UmProduto.DLINHA1 = xmlPROD.GetElementsByTagName("infAdProd")(0).InnerText
                Else
                    UmProduto.DLINHA1 = ""
                End If

                UmProduto.DLINHA2 = ""
                UmProduto.DLINHA3 = ""

                ' Every IPI element under this det is scanned. Inside each, only an IPITrib child
                ' supplies pIPI and vIPI, and those replace the earlier values. An IPI without
                ' IPITrib leaves them as set above.
                Dim nodelist20 As XmlNodeList = xmlPROD.GetElementsByTagName("IPI")
                Dim xmlPROD_IPI As XmlElement

                For Each xmlPROD_IPI In nodelist20
                    If xmlPROD_IPI.Name = "IPI" Then

                        Dim xmlNodeIPI As XmlNode
                        For Each xmlNodeIPI In xmlPROD_IPI.ChildNodes
                            If xmlNodeIPI.Name = "IPITrib" Then

                                If xmlNodeIPI.Item("pIPI") IsNot Nothing Then
                                    UmProduto.DALIQUOTAIPI = xmlNodeIPI.Item("pIPI").InnerText.Replace(".", ",")
                                End If

                                If xmlNodeIPI.Item("vIPI") IsNot Nothing Then
                                    UmProduto.DVALORIPI = xmlNodeIPI.Item("vIPI").InnerText.Replace(".", ",")
                                End If
                            End If
                        Next
                    End If
                Next
                ' Added to the object created for this note's ide, so items from earlier notes
                ' never reach it.
                DanfePDF.AddProdutosDanfe.Add(UmProduto)

            Next
            ' Cleared per note so a file without infProt prints no protocol. Only infProt elements
            ' whose chNFe is this note's key are used, and among those the last one wins. The text
            ' is nProt and dhRecbto joined by a space.
            DanfePDF.ProtocoloAutorizacao = ""
            nodelistProduto = Nothing

            ' The search spans the whole document rather than just this infNFe, since the protocol
            ' can sit outside it.
            Dim nodelistProtocolo As XmlNodeList = myXML.GetElementsByTagName("infProt")

            Dim xmlNodeProtocolo As XmlNode
            For Each xmlNodeProtocolo In nodelistProtocolo
                ' Prot restarts empty for each protocol element, so fields from a skipped or
                ' earlier element are never joined in.
                Dim Prot As String = ""
                Dim xmlProto As XmlElement = CType(xmlNodeProtocolo, XmlElement)
                ' An infProt without a chNFe child passes this filter. When nProt is absent, the
                ' text begins with the space placed before dhRecbto.
                If xmlProto.Item("chNFe") IsNot Nothing AndAlso xmlProto.Item("chNFe").InnerText <> Mid$(xmlE1.Attributes("Id").InnerText, 4, 255) Then Continue For
                If Not xmlProto.Item("nProt") Is Nothing Then
                    Prot = xmlProto.GetElementsByTagName("nProt")(0).InnerText
                End If
                If Not xmlProto.Item("dhRecbto") Is Nothing Then
                    Prot &= " " + xmlProto.GetElementsByTagName("dhRecbto")(0).InnerText
                End If

                DanfePDF.ProtocoloAutorizacao = Prot
            Next
            nodelistProtocolo = Nothing

            ' infCpl and infAdFisco fill LINHA1 and LINHA7 and are blanked per note. With several
            ' infAdic elements, the last present value wins.
            InfoCOMPLEMENTAR.LINHA1 = ""
            InfoCOMPLEMENTAR.LINHA7 = ""
            Dim nodelistCOMPLEMENTAR As XmlNodeList = xmlE1.GetElementsByTagName("infAdic")

            Dim xmlNodeCOMPLEMENTAR As XmlNode
            For Each xmlNodeCOMPLEMENTAR In nodelistCOMPLEMENTAR

                Dim xmlCOMPLEMENTAR As XmlElement = CType(xmlNodeCOMPLEMENTAR, XmlElement)

                If Not xmlCOMPLEMENTAR.Item("infCpl") Is Nothing Then
                    InfoCOMPLEMENTAR.LINHA1 = xmlCOMPLEMENTAR.GetElementsByTagName("infCpl")(0).InnerText
                End If

                If Not xmlCOMPLEMENTAR.Item("infAdFisco") Is Nothing Then
                    InfoCOMPLEMENTAR.LINHA7 = xmlCOMPLEMENTAR.GetElementsByTagName("infAdFisco")(0).InnerText
                End If
            Next
            nodelistCOMPLEMENTAR = Nothing

            ' Only dup entries with dVenc are kept, up to twelve. The count check admits an entry
            ' while at most eleven are stored, so the thirteenth and later are skipped. dVenc is
            ' reformatted to dd/MM/yyyy, and vDup keeps its XML text with the dot. nDup falls back
            ' to empty, while vDup is required.
            Dim nodelistSecao As XmlNodeList = xmlE1.GetElementsByTagName("dup")
            Dim xmlNodeSecao As XmlNode
            For Each xmlNodeSecao In nodelistSecao

                Dim xmlSecao As XmlElement = CType(xmlNodeSecao, XmlElement)

                If Not xmlSecao.Item("dVenc") Is Nothing Then
                    If DanfePDF.AddDupl.Count <= 11 Then
                        Secao = New Duplicata
                        Secao.dVenc = Format(CDate(xmlSecao.GetElementsByTagName("dVenc")(0).InnerText), "dd/MM/yyyy")
                        If Not xmlSecao.Item("nDup") Is Nothing Then
                            Secao.nDup = xmlSecao.GetElementsByTagName("nDup")(0).InnerText
                        Else
                            Secao.nDup = ""
                        End If
                        Secao.vDup = xmlSecao.GetElementsByTagName("vDup")(0).InnerText
                        DanfePDF.AddDupl.Add(Secao)
                    End If
                End If
            Next
            nodelistSecao = Nothing

            ' The first five obsCont entries fill LINHA2 to LINHA6 in order, and later ones match
            ' no branch and are dropped. Each line is xCampo with double quotes removed, an equals
            ' sign, then xTexto: Pedido and 123 give Pedido=123. Both xCampo and xTexto must
            ' exist.
            Dim nodelistObs As XmlNodeList = xmlE1.GetElementsByTagName("obsCont")
            Dim ity As Byte = 2
            InfoCOMPLEMENTAR.LINHA2 = ""
            InfoCOMPLEMENTAR.LINHA3 = ""
            InfoCOMPLEMENTAR.LINHA4 = ""
            InfoCOMPLEMENTAR.LINHA5 = ""
            InfoCOMPLEMENTAR.LINHA6 = ""
            Dim xmlNodeObs As XmlNode
            For Each xmlNodeObs In nodelistObs
                Dim xmlObs As XmlElement = CType(xmlNodeObs, XmlElement)
                ' ity starts at 2 and equals the number of the LINHA field it fills.
                If ity = 2 Then
                    InfoCOMPLEMENTAR.LINHA2 = Replace(xmlObs.Attributes("xCampo").Value, Chr(34), "") & "=" & xmlObs.GetElementsByTagName("xTexto")(0).InnerText
                ElseIf ity = 3 Then
                    InfoCOMPLEMENTAR.LINHA3 = Replace(xmlObs.Attributes("xCampo").Value, Chr(34), "") & "=" & xmlObs.GetElementsByTagName("xTexto")(0).InnerText
                ElseIf ity = 4 Then
                    InfoCOMPLEMENTAR.LINHA4 = Replace(xmlObs.Attributes("xCampo").Value, Chr(34), "") & "=" & xmlObs.GetElementsByTagName("xTexto")(0).InnerText
                ElseIf ity = 5 Then
                    InfoCOMPLEMENTAR.LINHA5 = Replace(xmlObs.Attributes("xCampo").Value, Chr(34), "") & "=" & xmlObs.GetElementsByTagName("xTexto")(0).InnerText
                ElseIf ity = 6 Then
                    InfoCOMPLEMENTAR.LINHA6 = Replace(xmlObs.Attributes("xCampo").Value, Chr(34), "") & "=" & xmlObs.GetElementsByTagName("xTexto")(0).InnerText
                End If
                ity += 1
            Next
            nodelistObs = Nothing

            ' All holders are attached only after every section of this note has been read.
            ' VisualizarImpressao then runs once per infNFe, using the Configuracao options for
            ' showing, printing or saving.
            DanfePDF.Identificacao_Emitente = DadosEmitente
            DanfePDF.Identificacao_Destinatario = DadosDestinatario
            DanfePDF.Data_Hora = DataEntradaSaida
            DanfePDF.Valores_Nota = Valores
            DanfePDF.Identificacao_Transportadora = DadosTransportador
            DanfePDF.NFSerie = NotaSerie
            DanfePDF.InformacoesComplementares = InfoCOMPLEMENTAR
            DanfePDF.Valores_ISSQN = INFOISSQN
            DanfePDF.S_ConfiguracaoNFE = config

            DanfePDF.VisualizarImpressao()

            xmlE1 = Nothing
        Next
        ' RemoveAll empties the loaded document. The assignments after it only drop references.
        myXML.RemoveAll()
        myXML = Nothing
        nodelist = Nothing

        DanfePDF = Nothing
        DataEntradaSaida = Nothing
        DadosEmitente = Nothing
        DadosDestinatario = Nothing
        DadosTransportador = Nothing
        Valores = Nothing
        NotaSerie = Nothing
        UmProduto = Nothing
        InfoCOMPLEMENTAR = Nothing
        Secao = Nothing
        config = Nothing
        INFOISSQN = Nothing
    End Sub

End Class
