' Turns an NF-e XML file into DANFE documents through TELVARIX_DANFE_IMPRIME_2, one per infNFe
' element found. GeraDanfe loads the file and, for each infNFe, reads several sections into holder
' objects: identification, issuer, recipient, carrier, totals, ISSQN, items, authorization
' protocol, additional information, instalments and observations. It then attaches those holders
' to a newly built TELVARIX_DANFE_IMPRIME_2 and calls VisualizarImpressao. The holders are created
' once per call and reused for every infNFe, so between notes only the fields a step resets or
' finds in the XML change. Amounts are copied as text with the decimal point turned into a comma,
' and dates are reformatted to day/month/year.
Imports System.Xml


''' <summary>
''' ComClass exposes the class and its public members to COM clients, so they can create it and call
''' GeraDanfe.
''' </summary>
<ComClass()>
Public Class TELVARIX_DANFE_2

    ''' <summary>
    ''' COM creation goes through this public parameterless constructor; it sets no state, so each
    ''' GeraDanfe call works only from its own arguments.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Loads the XML file and, for each infNFe element, builds one TELVARIX_DANFE_IMPRIME_2 and
    ''' calls VisualizarImpressao on it. iQuantVia is a Byte, so the copy count is limited to 0–255.
    ''' </summary>
    Public Sub GeraDanfe(cArquivoXML As String, Logotipo As String, MostraPDF As Boolean, GravarPDFem As String, bImprimirDireto As Boolean, Optional bSeparaItens_com_Linha As Boolean = False, Optional iQuantVia As Byte = 1, Optional bImprimeCabecalho As Boolean = True, Optional lTempoCadaImpressao As Integer = 300, Optional sNomeImpressora As String = "", Optional sPropagandaRodape As String = "", Optional Site As String = "", Optional Email As String = "")
        ' oNota is assigned only inside the ide loop, so each infNFe needs an ide child before the
        ' later steps write to it; without one, those steps act on the previous note's object or
        ' on Nothing.
        Dim oNota As TELVARIX_DANFE_IMPRIME_2 = Nothing
        ' These holders are built once and shared by every infNFe the loop visits; a field that a
        ' later step sets only when its tag is present keeps the value it had for the previous
        ' note.
        Dim _DataeHora As TELVARIX_DANFE_IMPRIME_2.DDataeHora = New TELVARIX_DANFE_IMPRIME_2.DDataeHora
        Dim _Emitente As TELVARIX_DANFE_IMPRIME_2.DEmitente = New TELVARIX_DANFE_IMPRIME_2.DEmitente
        Dim _Destinatario As TELVARIX_DANFE_IMPRIME_2.DDestinatario = New TELVARIX_DANFE_IMPRIME_2.DDestinatario
        Dim _Transportadora As TELVARIX_DANFE_IMPRIME_2.DTransportadora = New TELVARIX_DANFE_IMPRIME_2.DTransportadora
        Dim _Valores As TELVARIX_DANFE_IMPRIME_2.DValores = New TELVARIX_DANFE_IMPRIME_2.DValores
        Dim _DNotaSerie As TELVARIX_DANFE_IMPRIME_2.DNotaSerie = New TELVARIX_DANFE_IMPRIME_2.DNotaSerie
        ' Replaced by a new ProdutoDanfe for every det below, so each item added to a note is a
        ' separate object.
        Dim _oProduto As New ProdutoDanfe
        Dim _oInformacao As TELVARIX_DANFE_IMPRIME_2.DINFOCOMPLEMENTAR = New TELVARIX_DANFE_IMPRIME_2.DINFOCOMPLEMENTAR
        ' Replaced by a new Duplicata for every accepted dup, for the same reason as the product
        ' object.
        Dim _Duplicata As New Duplicata
        Dim _Configuracao As New TELVARIX_DANFE_IMPRIME_2.Configuracao
        Dim _Issqn As TELVARIX_DANFE_IMPRIME_2.DISSQN = New TELVARIX_DANFE_IMPRIME_2.DISSQN

        ' ISSQN totals start empty once per call, not once per note, because the ISSQNtot step
        ' below only overwrites a field when its tag exists.
        _Issqn.BASE_CALCULO_ISSQN = ""
        _Issqn.VALOR_ISSQN = ""
        _Issqn.VALOR_TOTAL_SERVICOS = ""

        Dim sImpressora As String

        Dim arquivoXML As New XmlDocument
        Dim nLocalXML As XmlNodeList

        ' MostraPDF feeds GravaPDF and GravarPDFem feeds Gravarem; this one settings object is
        ' handed to every note in the file.
        _Configuracao.Logo = Logotipo
        _Configuracao.GravaPDF = MostraPDF
        _Configuracao.Gravarem = GravarPDFem
        _Configuracao.ImprimirDireto = bImprimirDireto
        _Configuracao.Propaganda = sPropagandaRodape
        _Configuracao.Site = Site
        _Configuracao.Email = Email

        If Trim(sNomeImpressora) <> "" Then
            sImpressora = sNomeImpressora
        End If

        ' Load reads the whole file into memory, so a missing file or malformed XML throws here
        ' before any note is built.
        arquivoXML.Load(cArquivoXML)

        ' GetElementsByTagName searches the whole document at any depth, so a wrapped note or a
        ' file holding several notes yields one pass, and one DANFE, per infNFe; an empty list
        ' prints nothing.
        nLocalXML = arquivoXML.GetElementsByTagName("infNFe")

        For Each nodeInfNFe As XmlNode In nLocalXML
            ' Every later lookup is scoped to this element, except the protocol search, which runs
            ' over the whole document.
            Dim _element As Xml.XmlElement = nodeInfNFe

            'obtem dados da NFe
            Dim _ide As XmlNodeList = _element.GetElementsByTagName("ide")
            For Each node1 As XmlNode In _ide
                Dim element1 As Xml.XmlElement = node1 'node1 = internalIdentification
                ' Mid(Id, 4, 255) drops the first three characters of the Id attribute and keeps
                ' the rest as the key, so a 47-character Id gives its last 44 characters. The
                ' protocol match below recomputes the same expression, so the two must stay in
                ' step.
                oNota = New TELVARIX_DANFE_IMPRIME_2(Mid(_element.Attributes("Id").InnerText, 4, 255), bSeparaItens_com_Linha, iQuantVia, bImprimeCabecalho, lTempoCadaImpressao, sNomeImpressora)

                ' natOp, tpNF, tpAmb, tpEmis and finNFe are read without checks: when a tag is
                ' missing, the list indexer returns Nothing and InnerText throws
                ' NullReferenceException.
                oNota.NaturezaOperacao = element1.GetElementsByTagName("natOp")(0).InnerText
                oNota.TipoNotaFiscal = element1.GetElementsByTagName("tpNF")(0).InnerText
                oNota.Ambiente = element1.GetElementsByTagName("tpAmb")(0).InnerText
                oNota.TipoEmissao = element1.GetElementsByTagName("tpEmis")(0).InnerText
                oNota.FinalidadeEmissao = element1.GetElementsByTagName("finNFe")(0).InnerText

                ' The element1(...) indexer looks only at direct children of ide; when dhCont is
                ' present, the contingency time and justification are filled, and xJust is then
                ' required.
                If element1("dhCont") IsNot Nothing Then 'VERIFICA NODE dhCont
                    oNota.Cont_data = element1.GetElementsByTagName("dhCont")(0).InnerText
                    ' Keeps the text after the first T, then cuts before the first hyphen, so a
                    ' value ending in T10:15:00-03:00 gives 10:15:00. With no hyphen after the T,
                    ' InStr returns 0 and Mid gets length -1, which throws ArgumentException.
                    oNota.Cont_data = Mid(oNota.Cont_data, InStr(oNota.Cont_data, "T") + 1)
                    oNota.Cont_data = Mid(oNota.Cont_data, 1, InStr(oNota.Cont_data, "-") - 1)
                    ' CDate parses the date part again from the full original text, and that date
                    ' is placed before the time cut out above.
                    oNota.Cont_data = Format(CDate(element1.GetElementsByTagName("dhCont")(0).InnerText), "dd/MM/yyyy") & " " & oNota.Cont_data
                    oNota.Cont_Just = element1.GetElementsByTagName("xJust")(0).InnerText
                End If

                ' The date-time tag is preferred over the date-only tag; either one is reduced to
                ' dd/MM/yyyy, and with neither the field is an empty string.
                If element1("dhSaiEnt") IsNot Nothing Then 'VERIFICA NODE dhSaiEnt
                    _DataeHora.DATA_ENTRADA_SAIDA = element1.GetElementsByTagName("dhSaiEnt")(0).InnerText
                    _DataeHora.DATA_ENTRADA_SAIDA = Format(CDate(_DataeHora.DATA_ENTRADA_SAIDA), "dd/MM/yyyy")

                ElseIf element1("dSaiEnt") IsNot Nothing Then 'VERIFICA NODE dSaiEnt
                    _DataeHora.DATA_ENTRADA_SAIDA = element1.GetElementsByTagName("dSaiEnt")(0).InnerText
                    _DataeHora.DATA_ENTRADA_SAIDA = Format(CDate(_DataeHora.DATA_ENTRADA_SAIDA), "dd/MM/yyyy")
                Else
                    _DataeHora.DATA_ENTRADA_SAIDA = ""
                End If


                ' Emission date follows the same preference, dhEmi before dEmi, with the same
                ' dd/MM/yyyy output and empty fallback.
                If element1("dhEmi") IsNot Nothing Then 'VERIFICA NODE dhEmi
                    _DataeHora.DATA_EMISSAO = element1.GetElementsByTagName("dhEmi")(0).InnerText
                    _DataeHora.DATA_EMISSAO = Format(CDate(_DataeHora.DATA_EMISSAO), "dd/MM/yyyy")
                ElseIf element1("dEmi") IsNot Nothing Then 'VERIFICA NODE dEmi
                    _DataeHora.DATA_EMISSAO = element1.GetElementsByTagName("dEmi")(0).InnerText
                    _DataeHora.DATA_EMISSAO = Format(CDate(_DataeHora.DATA_EMISSAO), "dd/MM/yyyy")
                Else
                    _DataeHora.DATA_EMISSAO = ""
                End If


                'HORA
                If element1("dhSaiEnt") IsNot Nothing Then 'VERIFICA NODE dhSaiEnt
                    ' The time is taken only from dhSaiEnt, using the same T and hyphen cut as the
                    ' contingency time, so a note carrying only dSaiEnt prints a date with an
                    ' empty time.
                    _DataeHora.HORA_ENTRADA_SAIDA = element1.GetElementsByTagName("dhSaiEnt")(0).InnerText
                    _DataeHora.HORA_ENTRADA_SAIDA = Mid(_DataeHora.HORA_ENTRADA_SAIDA, InStr(_DataeHora.HORA_ENTRADA_SAIDA, "T") + 1)
                    _DataeHora.HORA_ENTRADA_SAIDA = Mid(_DataeHora.HORA_ENTRADA_SAIDA, 1, InStr(_DataeHora.HORA_ENTRADA_SAIDA, "-") - 1)
                Else
                    _DataeHora.HORA_ENTRADA_SAIDA = ""
                End If
                'Número e Série da nota fiscal
                _DNotaSerie.numero = element1.GetElementsByTagName("nNF")(0).InnerText
                ' Pads the number to nine digits, then adds a dot after every third character
                ' while the index is below 8, so 1234 becomes 000001234 and then 000.001.234. The
                ' index test stops a dot after the ninth digit. A longer number is not cut:
                ' 1234567890 gives 123.456.7890.
                _DNotaSerie.numero = _DNotaSerie.numero.ToString.PadLeft(9, "0"c)
                Dim contador As Integer = 0
                Dim strigAux As String = ""
                For ix As Integer = 0 To _DNotaSerie.numero.Length - 1
                    contador = contador + 1
                    strigAux += _DNotaSerie.numero.Substring(ix, 1)
                    If ix < 8 Then
                        If contador = 3 Then
                            contador = 0
                            strigAux += "."
                        End If
                    End If
                Next
                _DNotaSerie.numero = strigAux
                _DNotaSerie.Serie = element1.GetElementsByTagName("serie")(0).InnerText

            Next
            _ide = Nothing

            'obtem dados do emitente
            Dim emit As XmlNodeList = _element.GetElementsByTagName("emit")
            For Each node1 As XmlNode In emit
                Dim element2 As Xml.XmlElement = node1

                ' GetElementsByTagName on emit searches all descendants and takes the first match,
                ' so xNome, xMun, UF, CNPJ, CEP and xBairro must each exist somewhere under emit
                ' or the read throws.
                _Emitente.NOME = element2.GetElementsByTagName("xNome")(0).InnerText
                'Nome Fantasia
                If element2("xFant") IsNot Nothing Then
                    _Emitente.FANTASIA = element2.GetElementsByTagName("xFant")(0).InnerText
                Else
                    _Emitente.FANTASIA = ""
                End If

                _Emitente.MUNICIPIO = element2.GetElementsByTagName("xMun")(0).InnerText
                _Emitente.UF = element2.GetElementsByTagName("UF")(0).InnerText
                _Emitente.CNPJ = element2.GetElementsByTagName("CNPJ")(0).InnerText
                ' A 14-digit CNPJ is parsed as a number and printed again with the escaped
                ' punctuation. 01234567000189 parses to 1234567000189 and prints as
                ' 01.234.567/0001-89, with the 0 placeholders restoring the leading zero. Any
                ' other length uses three dot-separated groups padded to at least nine digits.
                If _Emitente.CNPJ.Length = 14 Then
                    _Emitente.CNPJ = Convert.ToDouble(_Emitente.CNPJ).ToString("00\.000\.000\/0000\-00")
                Else
                    _Emitente.CNPJ = Convert.ToDouble(_Emitente.CNPJ).ToString("000\.000\.000")
                End If
                ' CEP 01234567 parses to 1234567 and prints as 01234-567; the leading format zero
                ' restores the dropped digit, and the hyphen is a literal.
                _Emitente.CEP = Convert.ToDouble(element2.GetElementsByTagName("CEP")(0).InnerText).ToString("00000-000")


                'IE
                If element2("IE") IsNot Nothing Then
                    _Emitente.IE = element2.GetElementsByTagName("IE")(0).InnerText
                Else
                    _Emitente.IE = ""
                End If
                _Emitente.IESUBS = ""
                'IM
                If element2("IM") IsNot Nothing Then
                    _Emitente.IM = element2.GetElementsByTagName("IM")(0).InnerText
                Else
                    _Emitente.IM = ""
                End If
                _Emitente.TELEFONE = ""

                'CÓDIGO CRT
                If element2("CRT") IsNot Nothing Then
                    _Emitente.CRT = element2.GetElementsByTagName("CRT")(0).InnerText
                End If

                ' Scans the direct children of emit and stops at the first enderEmit. The xCpl and
                ' fone presence checks use enderEmit, but the values are read with descendant
                ' searches from emit, which return the first match anywhere under emit.
                For Each sNode2 As XmlNode In element2
                    If sNode2.Name = "enderEmit" Then
                        If sNode2("xCpl") Is Nothing Then
                            ' The issuer address joins street and number with a comma, while the
                            ' recipient address below uses a space. CPL is written only when xCpl
                            ' exists, so otherwise it keeps what an earlier note set.
                            _Emitente.ENDERECO_COMPLETO = element2.GetElementsByTagName("xLgr")(0).InnerText & "," & element2.GetElementsByTagName("nro")(0).InnerText
                        Else
                            _Emitente.ENDERECO_COMPLETO = element2.GetElementsByTagName("xLgr")(0).InnerText & "," & element2.GetElementsByTagName("nro")(0).InnerText & " " & element2.GetElementsByTagName("xCpl")(0).InnerText
                            _Emitente.CPL = element2.GetElementsByTagName("xCpl")(0).InnerText
                        End If
                        If sNode2("fone") IsNot Nothing Then
                            _Emitente.TELEFONE = element2.GetElementsByTagName("fone")(0).InnerText
                        Else
                            _Emitente.TELEFONE = ""
                        End If

                        Exit For
                    End If
                Next

                _Emitente.BAIRRO = element2.GetElementsByTagName("xBairro")(0).InnerText
                _Emitente.MUNICIPIO = element2.GetElementsByTagName("xMun")(0).InnerText


            Next
            emit = Nothing

            'obtem dados do destinatário
            Dim dest As XmlNodeList = _element.GetElementsByTagName("dest")
            For Each node1 As XmlNode In dest
                Dim element3 As Xml.XmlElement = node1

                ' A CNPJ child takes precedence. A non-blank one is formatted as for the issuer
                ' and a blank one leaves the field empty. Only without a CNPJ child is the CPF
                ' copied, unformatted, into the same CNPJ field, or an empty string when no CPF
                ' exists.
                If element3("CNPJ") IsNot Nothing Then
                    If Trim(element3.GetElementsByTagName("CNPJ")(0).InnerText) <> "" Then
                        If element3.GetElementsByTagName("CNPJ")(0).InnerText.Length = 14 Then
                            _Destinatario.CNPJ = Convert.ToDouble(element3.GetElementsByTagName("CNPJ")(0).InnerText).ToString("00\.000\.000\/0000\-00")
                        Else
                            _Destinatario.CNPJ = Convert.ToDouble(element3.GetElementsByTagName("CNPJ")(0).InnerText).ToString("000\.000\.000")
                        End If
                    Else
                        _Destinatario.CNPJ = ""
                    End If
                Else
                    If element3.GetElementsByTagName("CPF")(0) IsNot Nothing Then
                        _Destinatario.CNPJ = element3.GetElementsByTagName("CPF")(0).InnerText
                    Else
                        _Destinatario.CNPJ = ""
                    End If
                End If

                _Destinatario.NOME = element3.GetElementsByTagName("xNome")(0).InnerText

                ' Unlike for the issuer, a missing CEP is tolerated and leaves an empty string; a
                ' present one gets the same 00000-000 layout.
                If element3.GetElementsByTagName("CEP")(0) IsNot Nothing Then
                    _Destinatario.CEP = Convert.ToDouble(element3.GetElementsByTagName("CEP")(0).InnerText).ToString("00000-000")
                Else
                    _Destinatario.CEP = ""
                End If

                _Destinatario.BAIRRO = element3.GetElementsByTagName("xBairro")(0).InnerText

                If element3("IE") IsNot Nothing Then
                    _Destinatario.IE = element3.GetElementsByTagName("IE")(0).InnerText
                Else
                    _Destinatario.IE = ""
                End If

                _Destinatario.TELEFONE = ""
                ' Same first-match scan as for the issuer, over enderDest. TELEFONE is cleared
                ' just before it, so a recipient without enderDest prints no phone.
                For Each sNode3 As XmlNode In element3
                    If sNode3.Name = "enderDest" Then
                        If sNode3("xCpl") Is Nothing Then
                            _Destinatario.ENDERECO = element3.GetElementsByTagName("xLgr")(0).InnerText & " " & element3.GetElementsByTagName("nro")(0).InnerText
                        Else
                            _Destinatario.ENDERECO = element3.GetElementsByTagName("xLgr")(0).InnerText & " " & element3.GetElementsByTagName("nro")(0).InnerText & " " & element3.GetElementsByTagName("xCpl")(0).InnerText
                        End If

                        If sNode3("fone") IsNot Nothing Then
                            _Destinatario.TELEFONE = element3.GetElementsByTagName("fone")(0).InnerText
                        Else
                            _Destinatario.TELEFONE = ""
                        End If
                        Exit For
                    End If
                Next
                ' UF and xMun are read without checks and may come from any depth under dest.
                _Destinatario.UF = element3.GetElementsByTagName("UF")(0).InnerText
                _Destinatario.MUNICIPIO = element3.GetElementsByTagName("xMun")(0).InnerText


            Next
            dest = Nothing

            ' The carrier holder is cleared for every note, so a note without transporta,
            ' veicTransp or vol shows blanks instead of the previous note's carrier.
            ' TIPO_PAGAMENTO is not in this list and changes only when a later modFrete is found.
            _Transportadora.NOME = ""
            _Transportadora.QUANTIDADE = ""
            _Transportadora.MARCA = ""
            _Transportadora.ESPECIE = ""
            _Transportadora.PESOBRUTO = ""
            _Transportadora.PESOLIQUIDO = ""
            _Transportadora.CEP = ""
            _Transportadora.CNPJ = ""
            _Transportadora.CODIGO_ANTT = ""
            _Transportadora.ENDERECO = ""
            _Transportadora.IE = ""
            _Transportadora.MUNICIPIO = ""
            _Transportadora.NUMERO = ""
            _Transportadora.PLACA_VEICULO = ""
            _Transportadora.QUANTIDADE = ""
            _Transportadora.UF = ""
            _Transportadora.UF_PLACA = ""

            Dim transp As XmlNodeList = _element.GetElementsByTagName("transp")
            ' With several transp elements, the last one carrying modFrete decides the freight
            ' mode.
            For Each node1 As XmlNode In transp
                Dim element5 As Xml.XmlElement = node1

                'MODALIDADE PAGAMENTO
                If element5("modFrete") IsNot Nothing Then
                    _Transportadora.TIPO_PAGAMENTO = element5.GetElementsByTagName("modFrete")(0).InnerText
                End If
            Next

            'Dados da transportadora
            Dim transporta As XmlNodeList = _element.GetElementsByTagName("transporta")
            ' Each optional carrier field falls back to an empty string; CNPJ is preferred over
            ' CPF, and both land in the CNPJ field. The CEP is copied as read, without the mask
            ' used for the issuer and recipient.
            For Each node1 As XmlNode In transporta
                Dim element4 As Xml.XmlElement = node1

                'CEP
                If element4("CEP") IsNot Nothing Then
                    _Transportadora.CEP = element4.GetElementsByTagName("CEP")(0).InnerText
                Else
                    _Transportadora.CEP = ""
                End If

                'CNPJ - CPF
                If element4("CNPJ") IsNot Nothing Then
                    _Transportadora.CNPJ = element4.GetElementsByTagName("CNPJ")(0).InnerText
                Else
                    If element4("CPF") IsNot Nothing Then
                        _Transportadora.CNPJ = element4.GetElementsByTagName("CPF")(0).InnerText
                    Else
                        _Transportadora.CNPJ = ""
                    End If
                End If

                _Transportadora.CODIGO_ANTT = ""

                'ENDEREÇO
                If element4("xEnder") IsNot Nothing Then
                    _Transportadora.ENDERECO = element4.GetElementsByTagName("xEnder")(0).InnerText
                Else
                    _Transportadora.ENDERECO = ""
                End If

                'IE
                If element4("IE") IsNot Nothing Then
                    _Transportadora.IE = element4.GetElementsByTagName("IE")(0).InnerText
                Else
                    _Transportadora.IE = ""
                End If

                'Municipio
                If element4("xMun") IsNot Nothing Then
                    _Transportadora.MUNICIPIO = element4.GetElementsByTagName("xMun")(0).InnerText
                Else
                    _Transportadora.MUNICIPIO = ""
                End If

                'Nome
                If element4("xNome") IsNot Nothing Then
                    _Transportadora.NOME = element4.GetElementsByTagName("xNome")(0).InnerText
                Else
                    _Transportadora.NOME = ""
                End If

                'Volumes
                If element4("nVol") IsNot Nothing Then
                    _Transportadora.NUMERO = element4.GetElementsByTagName("nVol")(0).InnerText
                Else
                    _Transportadora.NUMERO = ""
                End If

                'IE
                If element4("IE") IsNot Nothing Then
                    _Transportadora.IE = element4.GetElementsByTagName("IE")(0).InnerText
                Else
                    _Transportadora.IE = ""
                End If

                'UF
                If element4("UF") IsNot Nothing Then
                    _Transportadora.UF = element4.GetElementsByTagName("UF")(0).InnerText
                Else
                    _Transportadora.UF = ""
                End If
            Next
            transp = Nothing

            'Dados da transportadora e placa de veículos
            Dim veicTransp As XmlNodeList = _element.GetElementsByTagName("veicTransp")
            ' The vehicle's own UF is stored as the plate's state, separate from the carrier's UF
            ' read above.
            For Each node1 As XmlNode In veicTransp
                Dim element4 As Xml.XmlElement = node1

                'Placa
                If element4("placa") IsNot Nothing Then
                    _Transportadora.PLACA_VEICULO = element4.GetElementsByTagName("placa")(0).InnerText
                Else
                    _Transportadora.PLACA_VEICULO = ""
                End If


                'UF Placa
                If element4("UF") IsNot Nothing Then
                    _Transportadora.UF_PLACA = element4.GetElementsByTagName("UF")(0).InnerText
                Else
                    _Transportadora.UF_PLACA = ""
                End If

            Next
            veicTransp = Nothing

            'Dados da transportadora Peso, Marca, Espécie
            Dim xVol As XmlNodeList = _element.GetElementsByTagName("vol")
            ' Fields are overwritten only when their tag exists, so with several vol elements each
            ' field shows the last vol that carried it, and absent ones keep the blank from the
            ' reset.
            For Each node1 As XmlNode In xVol
                Dim element4 As Xml.XmlElement = node1

                If element4("qVol") IsNot Nothing Then
                    _Transportadora.QUANTIDADE = element4.GetElementsByTagName("qVol")(0).InnerText
                End If

                If element4("marca") IsNot Nothing Then
                    _Transportadora.MARCA = element4.GetElementsByTagName("marca")(0).InnerText
                End If

                If element4("esp") IsNot Nothing Then
                    _Transportadora.ESPECIE = element4.GetElementsByTagName("esp")(0).InnerText
                End If

                If element4("pesoB") IsNot Nothing Then
                    _Transportadora.PESOBRUTO = element4.GetElementsByTagName("pesoB")(0).InnerText.Replace(".", ",")
                End If

                If element4("pesoL") IsNot Nothing Then
                    _Transportadora.PESOLIQUIDO = element4.GetElementsByTagName("pesoL")(0).InnerText.Replace(".", ",")
                End If

            Next
            xVol = Nothing

            ' All fourteen ICMSTot amounts are read without checks. Each is copied as text with
            ' its decimal point turned into a comma for display, so 1234.50 becomes 1234,50.
            Dim total As XmlNodeList = _element.GetElementsByTagName("ICMSTot")
            For Each node1 As XmlNode In total
                Dim element7 As Xml.XmlElement = node1


                _Valores.BASE_CALCULO_ICMS = element7.GetElementsByTagName("vBC")(0).InnerText.Replace(".", ",")
                _Valores.BASE_CALCULO_ICMS_SUBS = element7.GetElementsByTagName("vBCST")(0).InnerText.Replace(".", ",")
                _Valores.DESCONTO = element7.GetElementsByTagName("vDesc")(0).InnerText.Replace(".", ",")
                _Valores.OUTRAS_DESPESAS = element7.GetElementsByTagName("vOutro")(0).InnerText.Replace(".", ",")
                _Valores.VALOR_FRETE = element7.GetElementsByTagName("vFrete")(0).InnerText.Replace(".", ",")
                _Valores.VALOR_ICMS = element7.GetElementsByTagName("vICMS")(0).InnerText.Replace(".", ",")
                _Valores.VALOR_ICMS_SUBS = element7.GetElementsByTagName("vST")(0).InnerText.Replace(".", ",")
                _Valores.VALOR_IPI = element7.GetElementsByTagName("vIPI")(0).InnerText.Replace(".", ",")
                _Valores.VALOR_SEGURO = element7.GetElementsByTagName("vSeg")(0).InnerText.Replace(".", ",")
                _Valores.VALOR_TOTAL_NOTA = element7.GetElementsByTagName("vNF")(0).InnerText.Replace(".", ",")
                _Valores.VALOR_TOTAL_PRODUTOS = element7.GetElementsByTagName("vProd")(0).InnerText.Replace(".", ",")
                _Valores.VALOR_IMPORTO_IMPORTACAO = element7.GetElementsByTagName("vII")(0).InnerText.Replace(".", ",")
                _Valores.VALOR_PIS = element7.GetElementsByTagName("vPIS")(0).InnerText.Replace(".", ",")
                _Valores.VALOR_COFINS = element7.GetElementsByTagName("vCOFINS")(0).InnerText.Replace(".", ",")

            Next
            total = Nothing


            'Dados de ISSQN
            Dim sTotalIssqn As XmlNodeList = _element.GetElementsByTagName("ISSQNtot")
            ' ISSQN fields change only when present; with no ISSQNtot they keep the empty strings
            ' set before the outer loop, or an earlier note's values.
            For Each node1 As XmlNode In sTotalIssqn
                Dim element8 As Xml.XmlElement = node1

                If element8("vBC") IsNot Nothing Then
                    _Issqn.BASE_CALCULO_ISSQN = element8.GetElementsByTagName("vBC")(0).InnerText.Replace(".", ",")
                End If

                If element8("vISS") IsNot Nothing Then
                    _Issqn.VALOR_ISSQN = element8.GetElementsByTagName("vISS")(0).InnerText.Replace(".", ",")
                End If

                If element8("vServ") IsNot Nothing Then
                    _Issqn.VALOR_TOTAL_SERVICOS = element8.GetElementsByTagName("vServ")(0).InnerText.Replace(".", ",")
                End If
            Next
            sTotalIssqn = Nothing

            ' Items, notes, instalments and observations are taken from the current infNFe; the
            ' protocol is taken from the whole document and matched to this note by key.
            Dim det As XmlNodeList = _element.GetElementsByTagName("det")
            For Each Node1 As XmlNode In det
                Dim element6 As Xml.XmlElement = Node1

                ' A fresh product object per det keeps each added item independent. cProd, xProd,
                ' cEAN, uCom, qCom, vUnCom and vProd are required, while NCM, genero and CFOP fall
                ' back to an empty string.
                _oProduto = New ProdutoDanfe
                _oProduto.DCodigoProd = element6.GetElementsByTagName("cProd")(0).InnerText
                _oProduto.DDescricao = element6.GetElementsByTagName("xProd")(0).InnerText

                If element6.GetElementsByTagName("NCM")(0) IsNot Nothing Then
                    _oProduto.DNCM = element6.GetElementsByTagName("NCM")(0).InnerText
                Else
                    _oProduto.DNCM = ""
                End If

                _oProduto.CODEBARRA = element6.GetElementsByTagName("cEAN")(0).InnerText
                If element6.GetElementsByTagName("genero")(0) IsNot Nothing Then
                    _oProduto.GENERO = element6.GetElementsByTagName("genero")(0).InnerText

                Else
                    _oProduto.GENERO = ""
                End If

                If element6.GetElementsByTagName("CFOP")(0) IsNot Nothing Then
                    _oProduto.DCFOP = element6.GetElementsByTagName("CFOP")(0).InnerText
                Else
                    _oProduto.DCFOP = ""
                End If


                _oProduto.DUNID = element6.GetElementsByTagName("uCom")(0).InnerText
                _oProduto.DQT = element6.GetElementsByTagName("qCom")(0).InnerText.Replace(".", ",")

                ' The unit price is parsed from its comma form, which Convert.ToDecimal reads as a
                ' decimal separator only under a culture that uses a comma. It is rounded to the
                ' number of places Util.QuantidadeCasasDecimais returns for the same text.
                _oProduto.DVALORUNI = Math.Round(Convert.ToDecimal(element6.GetElementsByTagName("vUnCom")(0).InnerText.Replace(".", ",")), Util.QuantidadeCasasDecimais(element6.GetElementsByTagName("vUnCom")(0).InnerText.Replace(".", ",")))
                _oProduto.DVALORTOTAL = element6.GetElementsByTagName("vProd")(0).InnerText.Replace(".", ",")

                ' element6(...) checks only direct children of det; the values set here are
                ' starting points that the ICMS group below can replace with its own base, value
                ' and rate.
                If element6("vBC") IsNot Nothing Then
                    _oProduto.DBCALC_ICMS = element6.GetElementsByTagName("vBC")(0).InnerText.Replace(".", ",")
                Else
                    _oProduto.DBCALC_ICMS = "0.00"
                End If

                If element6("vICMS") IsNot Nothing Then
                    _oProduto.DVALORICMS = element6.GetElementsByTagName("vICMS")(0).InnerText.Replace(".", ",")
                Else
                    _oProduto.DVALORICMS = "0.00"
                End If

                If element6("vIPI") IsNot Nothing Then
                    _oProduto.DVALORIPI = element6.GetElementsByTagName("vIPI")(0).InnerText.Replace(".", ",")
                Else
                    _oProduto.DVALORIPI = "0,00"
                End If


                ' The ICMS rate starts at zero and is replaced by ICMS00, ICMS10, ICMS20 and
                ' ICMS70, by ICMS90 when pICMS exists, and by the name-read groups. The IPI rate
                ' is replaced only by an IPITrib pIPI.
                _oProduto.DALIQUOTAIPI = "0,00"
                _oProduto.DALIQUOTAICMS = "0.00"


                ' The discount test looks at the first child of det, but the amount comes from the
                ' first vDesc anywhere under det. It is stored as a percentage of the item total,
                ' so vDesc 5.00 on vProd 200.00 gives 5 / 200 * 100 = 2.5.
                If element6.ChildNodes(0)("vDesc") IsNot Nothing Then
                    _oProduto.DESCONTO = element6.GetElementsByTagName("vDesc")(0).InnerText.Replace(".", ",")
                    _oProduto.DESCONTO = Math.Round(CType(_oProduto.DESCONTO, Double) / CType(_oProduto.DVALORTOTAL, Double) * 100, 2)
                Else
                    _oProduto.DESCONTO = "0.00"
                End If

                Dim oNodeIPI As XmlNodeList

                ' Walks imposto's direct children, and only the ICMS block is decoded here; IPI is
                ' handled after this loop from the IPI elements themselves.
                For Each iNodeDet As XmlNode In element6
                    If (iNodeDet.Name = "imposto") Then
                        For Each node9 As XmlNode In iNodeDet
                            If (node9.Name = "ICMS") Then
                                ' The name of the group inside ICMS picks the case. Most cases
                                ' read children by position, so they depend on child order: for
                                ' ICMS00, index 0 is the origin, 1 the CST, 3 the base, 4 the rate
                                ' and 5 the value. ICMS20 and ICMS70 move base, rate and value to
                                ' 4, 5 and 6.
                                Select Case node9.ChildNodes(0).Name
                                    Case "ICMS00" ' tributada integralmente
                                        _oProduto.DCST = node9.ChildNodes.Item(0).ChildNodes(1).InnerText
                                        _oProduto.DALIQUOTAICMS = node9.ChildNodes.Item(0).ChildNodes(4).InnerText.Replace(".", ",")
                                        _oProduto.DVALORICMS = node9.ChildNodes.Item(0).ChildNodes(5).InnerText.Replace(".", ",")
                                        _oProduto.DBCALC_ICMS = node9.ChildNodes.Item(0).ChildNodes(3).InnerText.Replace(".", ",")
                                        _oProduto.DOrigem = node9.ChildNodes.Item(0).ChildNodes(0).InnerText

                                    Case "ICMS10" '	tributada com cobrança do ICMS por substituição tributária
                                        ' ICMS10 is read by element name, so its child order does
                                        ' not matter, but CST, pICMS, vICMS, vBC and orig must all
                                        ' be present.
                                        _oProduto.DCST = node9.ChildNodes(0)("CST").InnerXml
                                        _oProduto.DALIQUOTAICMS = node9.ChildNodes(0)("pICMS").InnerXml.Replace(".", ",")
                                        _oProduto.DVALORICMS = node9.ChildNodes(0)("vICMS").InnerXml.Replace(".", ",")
                                        _oProduto.DBCALC_ICMS = node9.ChildNodes(0)("vBC").InnerXml.Replace(".", ",")
                                        _oProduto.DOrigem = node9.ChildNodes(0)("orig").InnerXml.Replace(".", ",")

                                    Case "ICMS20" ' com redução da base de cálculo
                                        _oProduto.DCST = node9.ChildNodes.Item(0).ChildNodes(1).InnerText
                                        _oProduto.DALIQUOTAICMS = node9.ChildNodes.Item(0).ChildNodes(5).InnerText.Replace(".", ",")
                                        _oProduto.DVALORICMS = node9.ChildNodes.Item(0).ChildNodes(6).InnerText.Replace(".", ",")
                                        _oProduto.DBCALC_ICMS = node9.ChildNodes.Item(0).ChildNodes(4).InnerText.Replace(".", ",")
                                        _oProduto.DOrigem = node9.ChildNodes.Item(0).ChildNodes(0).InnerText

                                    Case "ICMS30" 'técnica com cobrança do ICMS por substituição tributária
                                        ' ICMS30, ICMS40, ICMS51 and ICMS60 set only CST and
                                        ' origin, so rate, value and base keep the values set
                                        ' before this loop.
                                        _oProduto.DCST = node9.ChildNodes.Item(0).ChildNodes(1).InnerText
                                        _oProduto.DOrigem = node9.ChildNodes.Item(0).ChildNodes(0).InnerText

                                    Case "ICMS40" ' Técnica: Isenta ; Não-tributada ; Suspensão.
                                        _oProduto.DCST = node9.ChildNodes.Item(0).ChildNodes(1).InnerText
                                        _oProduto.DOrigem = node9.ChildNodes.Item(0).ChildNodes(0).InnerText

                                    Case "ICMS51" ' Técnica: Diferimento
                                        _oProduto.DCST = node9.ChildNodes.Item(0).ChildNodes(1).InnerText
                                        _oProduto.DOrigem = node9.ChildNodes.Item(0).ChildNodes(0).InnerText

                                    Case "ICMS60" ' Técnica: Cobrado Substituição Tributária Anteriormente
                                        _oProduto.DCST = node9.ChildNodes.Item(0).ChildNodes(1).InnerText
                                        _oProduto.DOrigem = node9.ChildNodes.Item(0).ChildNodes(0).InnerText

                                    Case "ICMS70" 'Com redução da base de cálculo e cobrança do ICMS por substituição tributária.
                                        _oProduto.DCST = node9.ChildNodes.Item(0).ChildNodes(1).InnerText
                                        _oProduto.DALIQUOTAICMS = node9.ChildNodes.Item(0).ChildNodes(5).InnerText.Replace(".", ",")
                                        _oProduto.DVALORICMS = node9.ChildNodes.Item(0).ChildNodes(6).InnerText.Replace(".", ",")
                                        _oProduto.DBCALC_ICMS = node9.ChildNodes.Item(0).ChildNodes(4).InnerText.Replace(".", ",")
                                        _oProduto.DOrigem = node9.ChildNodes.Item(0).ChildNodes(0).InnerText

                                    Case "ICMS90" 'Outras (Técnica)
                                        _oProduto.DCST = node9.ChildNodes.Item(0).ChildNodes(1).InnerText
                                        _oProduto.DOrigem = node9.ChildNodes.Item(0).ChildNodes(0).InnerText
                                        ' ICMS90 checks each optional tag by name but reads by
                                        ' position: 4 for the rate, 5 for the value and 3 for the
                                        ' base.
                                        If node9.ChildNodes(0)("pICMS") IsNot Nothing Then
                                            _oProduto.DALIQUOTAICMS = node9.ChildNodes.Item(0).ChildNodes(4).InnerText.Replace(".", ",")
                                        End If
                                        If node9.ChildNodes(0)("vICMS") IsNot Nothing Then
                                            _oProduto.DVALORICMS = node9.ChildNodes.Item(0).ChildNodes(5).InnerText.Replace(".", ",")
                                        End If
                                        If node9.ChildNodes(0)("vBC") IsNot Nothing Then
                                            _oProduto.DBCALC_ICMS = node9.ChildNodes.Item(0).ChildNodes(3).InnerText.Replace(".", ",")
                                        End If
                                    Case Else
                                        ' Any other group is read by name, with CSOSN as the code.
                                        ' Rate, value and base get a zero default when absent,
                                        ' while CSOSN and orig are required.
                                        _oProduto.DCST = node9.ChildNodes(0)("CSOSN").InnerXml

                                        If node9.ChildNodes(0)("pICMS") IsNot Nothing Then
                                            _oProduto.DALIQUOTAICMS = node9.ChildNodes(0)("pICMS").InnerXml
                                        Else
                                            _oProduto.DALIQUOTAICMS = "0.00"
                                        End If

                                        If node9.ChildNodes(0)("vICMS") IsNot Nothing Then
                                            _oProduto.DVALORICMS = node9.ChildNodes(0)("vICMS").InnerXml.Replace(".", ",")
                                        Else
                                            _oProduto.DVALORICMS = "0.00"
                                        End If

                                        If node9.ChildNodes(0)("vBC") IsNot Nothing Then
                                            _oProduto.DBCALC_ICMS = node9.ChildNodes(0)("vBC").InnerXml.Replace(".", ",")
                                        Else
                                            _oProduto.DBCALC_ICMS = "0.00"
                                        End If


                                        _oProduto.DOrigem = node9.ChildNodes(0)("orig").InnerXml.Replace(".", ",")

                                End Select

                            ElseIf node9.Name = "IPI" Then
                            End If


                        Next

                    End If
                Next
                'Verifica se o campo qUnidade está sendo enviado - UTILIZADO PARA VERIFICAR SE HOUVE PROBLEMA COM IMPRESSÃO DO IPI
                If element6("qUnid") IsNot Nothing Then
                    ' This blank is set before the IPI loop, so a pIPI found there still replaces
                    ' it.
                    _oProduto.DALIQUOTAIPI = ""
                End If

                ' The item's additional text goes to the first description line; the other two
                ' lines are always blank.
                If element6("infAdProd") IsNot Nothing Then
                    _oProduto.DLINHA1 = element6.GetElementsByTagName("infAdProd")(0).InnerText
                Else
                    _oProduto.DLINHA1 = ""
                End If
                _oProduto.DLINHA2 = ""
                _oProduto.DLINHA3 = ""

                ' GetElementsByTagName returns every IPI element under det. Within each one, only
                ' IPITrib children set rate and value, and each only when its own tag exists.
                oNodeIPI = element6.GetElementsByTagName("IPI")

                For Each node4 As Xml.XmlElement In oNodeIPI
                    If node4.Name = "IPI" Then
                        For Each item As Xml.XmlNode In node4.ChildNodes
                            If (item.Name = "IPITrib") Then
                                If item("pIPI") IsNot Nothing Then
                                    _oProduto.DALIQUOTAIPI = item("pIPI").InnerText.Replace(".", ",")
                                End If

                                If (item("vIPI") IsNot Nothing) Then
                                    _oProduto.DVALORIPI = item("vIPI").InnerText.Replace(".", ",")
                                End If
                            End If
                        Next
                    End If
                Next
                ' Items are added one per det, in the order the det elements appear in the
                ' document.
                oNota.AddProdutosDanfe.Add(_oProduto)
            Next

            'Dados protocolo de autorizacao
            oNota.ProtocoloAutorizacao = ""
            ' The protocol starts empty. Only infProt elements whose chNFe matches this note's key
            ' are used, and among those the last one wins.
            det = Nothing

            Dim infProt As XmlNodeList = arquivoXML.GetElementsByTagName("infProt")
            For Each node As XmlNode In infProt
                ' sProtocolo is reset for each infProt, so two elements' parts are never mixed. It
                ' holds nProt, a space and dhRecbto; with only dhRecbto present, the text starts
                ' with a space.
                Dim sProtocolo As String = ""

                Dim element15 As Xml.XmlElement = node
                ' An infProt without chNFe is not skipped, so it is used for whichever note is
                ' being built.
                If element15("chNFe") IsNot Nothing AndAlso element15("chNFe").InnerText <> Mid(_element.Attributes("Id").InnerText, 4, 255) Then Continue For

                If element15("nProt") IsNot Nothing Then
                    sProtocolo = element15.GetElementsByTagName("nProt")(0).InnerText
                End If

                If element15("dhRecbto") IsNot Nothing Then
                    sProtocolo &= " " & element15.GetElementsByTagName("dhRecbto")(0).InnerText
                End If

                oNota.ProtocoloAutorizacao = sProtocolo

            Next
            infProt = Nothing

            'INFORMAÇÕES COMPLEMENTARES 
            _oInformacao.LINHA1 = ""
            ' LINHA1 and LINHA7 are cleared for each note before infAdic fills them from infCpl
            ' and infAdFisco.
            _oInformacao.LINHA7 = ""

            Dim infAdic As XmlNodeList = _element.GetElementsByTagName("infAdic")
            For Each node As XmlNode In infAdic
                Dim element16 As Xml.XmlElement = node


                If element16("infCpl") IsNot Nothing Then
                    _oInformacao.LINHA1 = element16.GetElementsByTagName("infCpl")(0).InnerText
                End If

                If element16("infAdFisco") IsNot Nothing Then
                    _oInformacao.LINHA7 = element16.GetElementsByTagName("infAdFisco")(0).InnerText
                End If
            Next
            infAdic = Nothing

            'Cobrança e Duplicatas
            Dim duplicDesc As XmlNodeList = _element.GetElementsByTagName("dup")

            For Each node1 As XmlNode In duplicDesc
                Dim element3 As Xml.XmlElement = node1

                If element3("dVenc") IsNot Nothing Then
                    ' Only instalments with a dVenc are considered, and at most twelve are added,
                    ' since the check passes while the list holds 11 or fewer entries. The due
                    ' date is reformatted to dd/MM/yyyy, and vDup is required and copied without
                    ' changing its decimal point.
                    If Not oNota.AddDupl.Count > 11 Then
                        _Duplicata = New Duplicata
                        _Duplicata.dVenc = Format(CDate(element3.GetElementsByTagName("dVenc")(0).InnerText), "dd/MM/yyyy")

                        If element3("nDup") IsNot Nothing Then
                            _Duplicata.nDup = element3.GetElementsByTagName("nDup")(0).InnerText
                        Else
                            _Duplicata.nDup = ""
                        End If

                        _Duplicata.vDup = element3.GetElementsByTagName("vDup")(0).InnerText

                        oNota.AddDupl.Add(_Duplicata)
                    End If
                End If
            Next
            duplicDesc = Nothing

            Dim xObs As XmlNodeList = _element.GetElementsByTagName("obsCont")
            ' The counter starts at 2 because observations fill LINHA2 through LINHA6: the first
            ' five obsCont elements land there in order, and any further ones are counted but not
            ' stored.
            Dim iObsCont As Byte = 2
            _oInformacao.LINHA2 = ""
            _oInformacao.LINHA3 = ""
            _oInformacao.LINHA4 = ""
            _oInformacao.LINHA5 = ""
            _oInformacao.LINHA6 = ""

            For Each node As XmlNode In xObs
                Dim element3 As Xml.XmlElement = node

                If iObsCont = 2 Then
                    ' Each line is the xCampo attribute with double quotes removed, an equals sign
                    ' and the xTexto text, so xCampo Pedido with xTexto 123 gives Pedido=123. Both
                    ' xCampo and xTexto are required.
                    _oInformacao.LINHA2 = Replace(element3.Attributes("xCampo").Value, Chr(34), "") & "=" & element3.GetElementsByTagName("xTexto")(0).InnerText
                ElseIf iObsCont = 3 Then
                    _oInformacao.LINHA3 = Replace(element3.Attributes("xCampo").Value, Chr(34), "") & "=" & element3.GetElementsByTagName("xTexto")(0).InnerText
                ElseIf iObsCont = 4 Then
                    _oInformacao.LINHA4 = Replace(element3.Attributes("xCampo").Value, Chr(34), "") & "=" & element3.GetElementsByTagName("xTexto")(0).InnerText
                ElseIf iObsCont = 5 Then
                    _oInformacao.LINHA5 = Replace(element3.Attributes("xCampo").Value, Chr(34), "") & "=" & element3.GetElementsByTagName("xTexto")(0).InnerText
                ElseIf iObsCont = 6 Then
                    _oInformacao.LINHA6 = Replace(element3.Attributes("xCampo").Value, Chr(34), "") & "=" & element3.GetElementsByTagName("xTexto")(0).InnerText

                End If

                iObsCont = iObsCont + 1

            Next
            xObs = Nothing

            ' The holders are attached only after every section is read. VisualizarImpressao then
            ' renders this note before the loop moves on to the next infNFe.
            oNota.Identificacao_Emitente = _Emitente
            oNota.Identificacao_Destinatario = _Destinatario
            oNota.Data_Hora = _DataeHora
            oNota.Valores_Nota = _Valores
            oNota.Identificacao_Transportadora = _Transportadora
            oNota.NFSerie = _DNotaSerie
            oNota.InformacoesComplementares = _oInformacao
            oNota.Valores_ISSQN = _Issqn
            oNota.S_ConfiguracaoNFE = _Configuracao


            oNota.VisualizarImpressao()

            _element = Nothing

        Next

        ' Runs once after all notes. RemoveAll empties the loaded XML tree, and the remaining
        ' references are released.
        arquivoXML.RemoveAll()
        arquivoXML = Nothing
        nLocalXML = Nothing
        oNota = Nothing
        _DataeHora = Nothing
        _Emitente = Nothing
        _Destinatario = Nothing
        _Transportadora = Nothing
        _Valores = Nothing
        _DNotaSerie = Nothing
        _oProduto = Nothing
        _oInformacao = Nothing
        _Duplicata = Nothing
        _Configuracao = Nothing
        _Issqn = Nothing

    End Sub

End Class
