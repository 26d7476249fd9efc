' Prints an NFC-e consumer receipt on a serial receipt printer from an XML document, in one of two
' printer command dialects. ImprimeXML drives everything. It opens the port through Inicializa,
' which also fills the shared command-string fields for the chosen model, then loads the XML from
' a string or a file. It then prints the emitter, identification, items, totals, payments,
' additional information, access key, consumer, QR code and authorization protocol in that order,
' and every write helper uses the shared comPort. When a CFeCanc element carries a cancellation
' key, the item list is skipped and a cancelled-total line is printed instead.
Imports System.Text.Encoding
Imports System.IO.Ports
Imports System.Xml
Imports System.Text

<ComClass()>
Public Class TELVARIX_NFCE_IMPRESSAO
    ''' <summary>
    ''' Set by Inicializa and read near the end of ImprimeXML to choose between QrCodeSweda and
    ''' QrCodeDaruma.
    ''' </summary>
    Private Modimpr As eImpressora

    ''' <summary>
    ''' These command fields start empty and are filled by Inicializa for the chosen model. They are
    ''' concatenated straight into printed text, so a field that was never set adds nothing to the
    ''' output.
    ''' </summary>
    Private cCmdImpZera = ""

    Private cCmdEspacoLinha = ""

    Private cCmdPagCod = ""

    Private cCmdImpNegrito = ""

    Private cCmdImpFimNegrito = ""

    Private cCmdImpExpandido = ""

    Private cCmdImpFimExpandido = ""

    Private cCmdFonteNormal = ""

    Private cCmdFontePequena = ""

    Private cCmdFontePequenaPequena = ""

    Private cCmdAlinhadoEsquerda = ""

    Private cCmdAlinhadoCentro = ""

    Private cCmdAlinhadoDireita = ""

    Private cCmdCortaPapel = ""

    Private cCmdEspacoNormal = ""

    Private cCmdEspacoLinha55 = ""

    Private cCmdEspacoLinha35 = ""

    Private cCmdEspacoLinha20 = ""

    Private cCmdEspacoLinha21 = ""

    Private cCmdEspacoLinha75 = ""

    ''' <summary>
    ''' Item counter, reset to 1 at the start of each ImprimeXML and incremented once per det
    ''' element, so after n items it holds n + 1.
    ''' </summary>
    Private iCont As Long = 1

    ''' <summary>
    ''' Opened by Inicializa on every ImprimeXML call and closed at its end. Every write helper
    ''' assumes it is open, so Inicializa must run before any of them.
    ''' </summary>
    Private comPort As SerialPort

    Public Enum eImpressora
        Sweda = 0
        Daruma = 1
    End Enum

    ''' <summary>
    ''' Returns the port's IsOpen state after opening it. If the open fails, it shows the exception
    ''' message in a message box and returns False.
    ''' </summary>
    Private Function Inicializa(Optional ByVal PortaCom As String = "COM5", Optional ByVal PadraoImpressora As eImpressora = eImpressora.Sweda) As Boolean
        Try

            comPort = My.Computer.Ports.OpenSerialPort(PortaCom)

            Modimpr = PadraoImpressora

            ' Only the two enum values are handled. Any other value leaves every command field as
            ' it was, either empty or holding the values from an earlier call on the same
            ' instance.
            If PadraoImpressora = eImpressora.Sweda Then
                cCmdImpZera = Chr(27) & "@" '//Inicializar impressora
                cCmdEspacoLinha = Chr(27) + "3" + "5" & Chr(14) '//Espaçamento entre linhas
                cCmdPagCod = Chr(27) & Chr(116) & Chr(39) '//Página de códigos CP850
                cCmdImpNegrito = Chr(27) & "E1" '//Negrito ligado
                cCmdImpFimNegrito = Chr(27) & "E2" '//Negrito desligado
                cCmdImpExpandido = Chr(29) & "!" & Chr(16) '//expandido ligado
                cCmdImpFimExpandido = Chr(29) & "!" & Chr(0) '//expandido desligado
                cCmdFonteNormal = Chr(27) & "M0" '//Fonte Normal
                cCmdFontePequena = Chr(27) & "M1" '//Fonte Pequena
                cCmdFontePequenaPequena = Chr(27) & "M1" '//Fonte Pequena/pequena'
                cCmdAlinhadoEsquerda = Chr(27) & "a0" '//Texto Alinhado à Esquerda
                cCmdAlinhadoCentro = Chr(27) & "a1" '//Texto Alinhado ao Centro
                cCmdAlinhadoDireita = Chr(27) & "a2" '//Texto Alinhado à Direita
                cCmdCortaPapel = Chr(29) & "V1" '//Corte de papel
                cCmdEspacoNormal = Chr(27) + "3" + Chr(40) '//Espaçamento entre linhas normal
                cCmdEspacoLinha55 = Chr(27) + "3" + Chr(55) '//Espaçamento entre linhas 55
                cCmdEspacoLinha35 = Chr(27) + "3" + Chr(50) '//Espaçamento entre linhas 50
                cCmdEspacoLinha20 = Chr(27) + "3" + Chr(30) '//Espaçamento entre linhas 30
                cCmdEspacoLinha21 = Chr(27) + "3" + Chr(21) '//Espaçamento entre linhas 21
                cCmdEspacoLinha75 = Chr(27) + "3" + Chr(75) '//Espaçamento entre linhas 75
            ElseIf PadraoImpressora = eImpressora.Daruma Then
                cCmdImpZera = Chr(27) & "@" '//Inicializar impressora
                cCmdEspacoLinha = Chr(27) + "3" + Chr(40) '//Espaçamento entre linhas
                cCmdPagCod = Chr(27) & Chr(116) & Chr(39) '//Página de códigos CP850
                cCmdImpNegrito = Chr(27) & "E" '//Negrito ligado
                cCmdImpFimNegrito = Chr(27) & "F" '//Negrito desligado
                cCmdImpExpandido = Chr(27) & "W" & Chr(1) '//expandido ligado
                cCmdImpFimExpandido = Chr(27) & "W" & Chr(0) '//expandido desligado
                cCmdFonteNormal = Chr(15) '//Fonte Normal
                cCmdFontePequena = Chr(15) '//Fonte Pequena
                cCmdFontePequenaPequena = Chr(15) '//Fonte Pequena/pequena'
                cCmdAlinhadoEsquerda = Chr(27) & "j" & Chr(0) '//Texto Alinhado à Esquerda
                cCmdAlinhadoCentro = Chr(27) & "j" & Chr(1) '//Texto Alinhado ao Centro
                cCmdAlinhadoDireita = Chr(27) & "j" & Chr(2) '//Texto Alinhado à Direita
                cCmdCortaPapel = Chr(27) & "m" '//Corte de papel
                cCmdEspacoNormal = Chr(27) + "3" + Chr(40) '//Espaçamento entre linhas normal
                cCmdEspacoLinha55 = Chr(27) + "3" + Chr(55) '//Espaçamento entre linhas 55
                cCmdEspacoLinha35 = Chr(27) + "3" + Chr(50) '//Espaçamento entre linhas 50
                cCmdEspacoLinha20 = Chr(27) + "3" + Chr(30) '//Espaçamento entre linhas 30
                cCmdEspacoLinha21 = Chr(27) + "3" + Chr(21) '//Espaçamento entre linhas 21
            End If

            Inicializa = comPort.IsOpen
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Atenção")
            Inicializa = False
        End Try
    End Function

    Private Function ImprimeTexto(ByVal Texto As String) As Boolean
        Try

            ImprimeTexto = True
        Catch ex As Exception
            ImprimeTexto = False
        End Try

    End Function

    ''' <summary>
    ''' Sends four setup arrays, then the raw data bytes, then the print array. Only the data array
    ''' depends on the input.
    ''' </summary>
    Private Sub QrCodeSweda(tmpStatus As Integer, qrdata As String)
        Dim x As System.Text.Encoding = System.Text.Encoding.ASCII
        Dim pl As Integer = (qrdata.Length + 3)
        Dim pL1 As Byte = 0
        Dim pL2 As Byte = 0

        ' The data length plus 3 is split into a low byte and a high byte. For example, 100
        ' characters give pl = 103, so pL1 = 103 and pL2 = 0. For 300 characters, pl = 303, so pL1
        ' = 47 and pL2 = 1.
        pL1 = (pl And 255)
        pL2 = (pl >> 8 And 255)
        ' Test how the data is stored in QR Code.
        Dim PFn_167_171 As Byte() = {&H1D, &H28, &H6B, &H4, &H0, &H31, &H41, &H32, &H0} ' // Model 1
        Dim PFn_167_175 As Byte() = {&H1D, &H28, &H6B, &H3, &H0, &H31, &H43, &H3} ' // Module size
        Dim PFn_167_179 As Byte() = {&H1D, &H28, &H6B, &H3, &H0, &H31, &H45, &H31} ' // Error correction level
        Dim PFn_167_181 As Byte() = {&H1D, &H28, &H6B, pL1, pL2, &H31, &H50, &H30} ' // Set data
        Dim PFn_167_183 As Byte() = {&H1D, &H28, &H6B, &H3, &H0, &H31, &H51, &H30} ' // Print symbol
        comPort.Write(PFn_167_171, 0, PFn_167_171.Length)
        comPort.Write(PFn_167_175, 0, PFn_167_175.Length)
        comPort.Write(PFn_167_179, 0, PFn_167_179.Length)
        comPort.Write(PFn_167_181, 0, PFn_167_181.Length)
        ' The data goes out as a byte array rather than a string. ASCIIEncoding replaces any
        ' non-ASCII character with '?'.
        Dim encoding As ASCIIEncoding = New ASCIIEncoding()
        Dim bytes() As Byte = encoding.GetBytes(qrdata)
        comPort.Write(bytes, 0, bytes.Length)
        comPort.Write(PFn_167_183, 0, PFn_167_183.Length)

    End Sub

    ''' <summary>
    ''' Sends one header array followed by the data bytes. Unlike the Sweda path, there is no
    ''' separate print array.
    ''' </summary>
    Private Sub QrCodeDaruma(tmpStatus As Integer, qrdata As String)
        Dim x As System.Text.Encoding = System.Text.Encoding.ASCII
        Dim pl As Integer = (qrdata.Length)
        Dim pL1 As Byte = 0
        Dim pL2 As Byte = 0

        ' Only the low byte gets the +2. For 100 characters, pL1 = 102 and pL2 = 0.
        pL1 = ((pl + 2) And 255)
        pL2 = (pl >> 8 And 255)
        ' Set data
        Dim PFn_167_81 As Byte() = {&H1B, &H81, pL1, pL2, &H3, &H5}
        comPort.Write(PFn_167_81, 0, PFn_167_81.Length)
        Dim encoding As ASCIIEncoding = New ASCIIEncoding()
        Dim bytes() As Byte = encoding.GetBytes(qrdata)
        comPort.Write(bytes, 0, bytes.Length)

    End Sub

    ''' <summary>
    ''' Returns True only if every section was written. Any exception closes the port and returns
    ''' False, and whatever was already sent stays printed. Each GetElementsByTagName(...)(0) throws
    ''' when its tag is missing, so a missing required tag ends printing part-way with False.
    ''' </summary>
    Public Function ImprimeXML(ByVal CaminhaExml As String, ByVal xml As String, Optional ByVal PortaCom As String = "COM5", Optional ByVal PadraoImpressora As eImpressora = eImpressora.Sweda) As Boolean
        Dim fs As System.IO.StreamReader = Nothing

        Dim RetornoXml As String
        Dim doc As XmlNodeList
        Dim StrObs As String
        Dim sItem As String = "0.00"

        Dim dNumeroNF As String = ""
        Dim dSerie As String = ""
        Dim dAmbiente As String = ""
        Dim dDescontoPercent As String = ""
        Dim Chave As String = ""
        Dim ChaveCanc As String = ""
        Dim dTotalNota As String = ""
        Dim dCPFCNPJConsumidor As String = ""


        Try
            ' Each receipt numbers its items from 1.
            iCont = 1

            ' Inicializa can fail without throwing, for example when the port cannot be opened, so
            ' its result is checked here and the function stops before anything is written.
            If Not Inicializa(PortaCom, PadraoImpressora) Then
                ImprimeXML = False
                Exit Function
            End If

            ' An empty or whitespace-only xml argument means the document is read from the file at
            ' CaminhaExml. Otherwise the string is parsed and the path is ignored.
            If xml.Trim = "" Then
                'chama o método OpenText passando o nome do arquivo como parâmetro
                fs = System.IO.File.OpenText(CaminhaExml)

                'lê todo o conteúdo do arquivo e joga para a nossa variável
                RetornoXml = fs.ReadToEnd()

                'fecha o arquivo
                fs.Close()

            Else
                RetornoXml = xml
            End If


            Dim xmld As New XmlDocument


            ' Se deixar o documento formatado (com CRLF, TABS etc) então estes caracteres também serão considerados parte do texto.
            ' Já ouvi colegas dizendo que na leitura este caracteres são ignorados mas não é o que ocorre, são considerados parte 
            ' do texto.


            xmld.PreserveWhitespace = False
            ' Malformed XML throws here, so nothing has been printed yet when the function returns
            ' False.
            xmld.LoadXml(RetornoXml)
            Dim NumNotaFiscal = ""
            Dim Serie = ""
            Dim Ambiente = ""
            Dim DataEmissao = ""
            Dim valorDesconto = ""
            Dim valorTotalCFe = ""


            Dim qtdItemsCancelado As String
            Dim codigoItemCancelado As String


            ' GetElementsByTagName searches the whole document. A CFeCanc element anywhere marks
            ' the document as a cancellation.
            Dim listCancelamento As XmlNodeList = xmld.GetElementsByTagName("CFeCanc")

            For Each node As XmlNode In listCancelamento
                Dim elem As XmlElement = node

                If node.Name = "infNFe" Then
                    Chave = Mid(node.OuterXml, 1 + 15, 44)

                ElseIf node.Name = "CFeCanc" Then
                    If InStr(node.OuterXml, "infCFe chCanc") > 0 Then
                        ' The key is taken as 44 characters starting 18 characters after the start
                        ' of the match. That skips the 13-character search text plus the next five
                        ' characters.
                        ChaveCanc = Mid(node.OuterXml, InStr(node.OuterXml, "infCFe chCanc") + 18, 44)

                    End If
                End If
            Next

            ' With no cancellation key, Chave comes from the Id attribute of infNFe. If there are
            ' several infNFe elements, the last one wins.
            If Trim(ChaveCanc) = "" Then

                Dim listNfesCanceladas As XmlNodeList = xmld.GetElementsByTagName("infNFe")


                For Each node As XmlNode In listNfesCanceladas
                    Dim elem As XmlElement = node

                    If node.Name = "infNFe" Then
                        ' The key starts 7 characters after the start of "Id=", which skips those
                        ' three characters and the next four. For example, if "Id=" is found at
                        ' position 9, the 44-character key is read from position 16.
                        Chave = Mid(node.OuterXml, InStr(node.OuterXml, "Id=") + 7, 44)

                    End If
                Next
            Else


                Dim listNfesCanceladas As XmlNodeList = xmld.GetElementsByTagName("infNFe")


                For Each node As XmlNode In listNfesCanceladas
                    Dim elem As XmlElement = node

                    If node.Name = "infNFe" Then
                        Chave = Mid(node.OuterXml, InStr(node.OuterXml, "Id=") + 7, 44)

                    End If
                Next

                ' Swapping makes Chave hold the cancellation key, so the printed access key, the
                ' consultation URL prefix and the barcode text all come from chCanc. ChaveCanc
                ' then holds the infNFe Id and only serves as a non-empty cancellation flag.
                Dim StrAux As String

                StrAux = ChaveCanc
                ChaveCanc = Chave
                Chave = StrAux
            End If

            ' The first section is written with the line spacing from cCmdEspacoLinha, which
            ' differs between the two models.
            ResetaImpressora()

            EscreveSemPularLinha(cCmdEspacoLinha)


            doc = xmld.GetElementsByTagName("emit")
            For Each el As XmlElement In doc


                ' Each emit element prints three centred lines: the name, then street, number and
                ' city, then CNPJ and IE.
                Escreve(cCmdFontePequena & cCmdAlinhadoCentro & el.GetElementsByTagName("xNome")(0).InnerText)
                Escreve(cCmdFontePequena & cCmdAlinhadoCentro & el.GetElementsByTagName("xLgr")(0).InnerText & ", " & el.GetElementsByTagName("nro")(0).InnerText & " - " & el.GetElementsByTagName("xMun")(0).InnerText)
                Escreve(cCmdFontePequena & cCmdAlinhadoCentro & "CNPJ: " & el.GetElementsByTagName("CNPJ")(0).InnerText & "   IE: " & el.GetElementsByTagName("IE")(0).InnerText)

                RiscaLinha()
            Next

            doc = xmld.GetElementsByTagName("ide")
            For Each el As XmlElement In doc

                ' These values are kept for the footer line printed after the additional
                ' information. If several ide elements exist, the last one's values are used.
                dNumeroNF = el.GetElementsByTagName("nNF")(0).InnerText
                dSerie = el.GetElementsByTagName("serie")(0).InnerText
                dAmbiente = el.GetElementsByTagName("tpAmb")(0).InnerText

                ' The emission date is reduced to day/month/year, so the time portion of dhEmi is
                ' dropped.
                DataEmissao = Format(CDate(el.GetElementsByTagName("dhEmi")(0).InnerText), "dd/MM/yyyy")

                Escreve(cCmdFontePequenaPequena & cCmdAlinhadoCentro & "DANFE NFC-e - Documento Auxiliar ")
                Escreve(cCmdFontePequenaPequena & cCmdAlinhadoCentro & "Nota Fiscal de Consumidor Eletronico")
                ResetaImpressora()
                Escreve(cCmdAlinhadoCentro & cCmdFontePequena & "NFC-e nao permite aproveitamento de credito de ICMS")

                RiscaLinha()
            Next


            ' If no dest element exists, or it has neither tag, the consumer block later prints
            ' "Consumidor nao identificado".
            doc = xmld.GetElementsByTagName("dest")
            For Each el As XmlElement In doc

                ' Item checks only direct children, and a CNPJ takes precedence over a CPF.
                If Not (el.Item("CNPJ") Is Nothing) Then
                    dCPFCNPJConsumidor = el.GetElementsByTagName("CNPJ")(0).InnerText
                Else
                    If Not el.Item("CPF") Is Nothing Then
                        dCPFCNPJConsumidor = el.GetElementsByTagName("CPF")(0).InnerText
                    End If
                End If

            Next

            ResetaImpressora()

            ' A cancellation prints neither the item header nor the item lines, so the item count
            ' shown later is 0.
            If Trim(ChaveCanc) = "" Then
                Escreve(cCmdFontePequena & cCmdAlinhadoEsquerda & cCmdImpNegrito & "ITEM|COD   |DESCRICAO|QTD |UN |VL UN R$ |VL TOTAL R$" & cCmdImpFimNegrito)
                RiscaLinha()
            End If


            If Trim(ChaveCanc) = "" Then
                doc = xmld.GetElementsByTagName("det")
                For Each el As XmlElement In doc
                    EscreveSemPularLinha(cCmdEspacoNormal)


                    ' Each item starts with its sequence number padded to three digits, for
                    ' example 007, followed by the code and the description.
                    StrObs = cCmdFontePequena & cCmdAlinhadoEsquerda & Format(iCont, "000") & " " & el.GetElementsByTagName("cProd")(0).InnerText & " " & el.GetElementsByTagName("xProd")(0).InnerText
                    Escreve(StrObs)


                    qtdItemsCancelado = "0"
                    EscreveSemPularLinha(cCmdEspacoLinha20)

                    StrObs = el.GetElementsByTagName("qCom")(0).InnerText + " " + el.GetElementsByTagName("uCom")(0).InnerText + " x " + el.GetElementsByTagName("vUnCom")(0).InnerText + " = " + el.GetElementsByTagName("vProd")(0).InnerText
                    ' The quantity line is right-aligned to 50 columns. For example, "2 UN x 3.50
                    ' = 7.00" (18 characters) gets 32 leading spaces.
                    Escreve(cCmdFontePequena & StrObs.PadLeft(50) & cCmdEspacoLinha75)

                    ' StrObs is overwritten on each pass, so when an item has several obsFiscoDet
                    ' entries only the last one is printed.
                    Dim listObsDet As XmlNodeList = el.GetElementsByTagName("obsFiscoDet")
                    StrObs = ""
                    For Each node As XmlNode In listObsDet
                        StrObs = node.Attributes("xCampoDet").Value + " :" + node.InnerText
                    Next

                    If Trim(StrObs) <> "" Then
                        Escreve(StrObs)
                    End If


                    iCont = iCont + 1
                Next
                PadraoEspacoLinha()
                RiscaLinha()

            End If
            PadraoEspacoLinha()

            ' This is the number of items printed. For example, three det elements leave iCont at
            ' 4, which gives "3".
            codigoItemCancelado = CStr(iCont - 1)

            doc = xmld.GetElementsByTagName("total")
            For Each el As XmlElement In doc


                ' Summary rows use a 20-column label plus a 35-column right-aligned value, for 55
                ' characters in total. PadRight does not truncate, so a longer label widens the
                ' row.
                Escreve(("Qtd.Total de Itens").PadRight(20) & codigoItemCancelado.PadLeft(35))

                If Trim(ChaveCanc) = "" Then
                    ' A subtotal, discount and total are printed only when vDesc is positive.
                    ' Otherwise a single bold Total from vProd is printed.
                    If CDbl(el.GetElementsByTagName("vDesc")(0).InnerText) > 0 Then
                        StrObs = "Subtotal".PadRight(20) & el.GetElementsByTagName("vProd")(0).InnerText.PadLeft(35)
                        Escreve(StrObs)
                        StrObs = "Desconto".PadRight(20) & el.GetElementsByTagName("vDesc")(0).InnerText.PadLeft(35)
                        Escreve(StrObs)
                        StrObs = "Total".PadRight(20) & el.GetElementsByTagName("vNF")(0).InnerText.PadLeft(35)
                        Escreve(StrObs)

                    Else
                        StrObs = "Total".PadRight(20) & el.GetElementsByTagName("vProd")(0).InnerText.PadLeft(35)

                        Escreve(cCmdImpNegrito & StrObs & cCmdImpFimNegrito)
                    End If

                    ' The total comes from vNF for a sale and from vCNF for a cancellation. In the
                    ' cancellation case it is printed only in the bold cancelled line below.
                    valorTotalCFe = el.GetElementsByTagName("vNF")(0).InnerText
                Else
                    valorTotalCFe = el.GetElementsByTagName("vCNF")(0).InnerText
                End If

                If Trim(ChaveCanc) <> "" Then
                    Escreve(cCmdFontePequena & cCmdAlinhadoEsquerda & cCmdImpNegrito & "DADOS DO CUPOM FISCAL ELETRONICO CANCELADO TOTAL R$ " & valorTotalCFe & cCmdImpFimNegrito)
                End If
            Next

            ' Only the first tPag and vPag inside each pag element are read. A code that matches
            ' none of the listed values prints nothing.
            doc = xmld.GetElementsByTagName("pag")
            For Each el As XmlElement In doc

                If el.GetElementsByTagName("tPag")(0).InnerText = "01" Then
                    StrObs = "Dinheiro".PadRight(20) & el.GetElementsByTagName("vPag")(0).InnerText.PadLeft(35)
                    Escreve(StrObs)
                End If
                If el.GetElementsByTagName("tPag")(0).InnerText = "02" Then
                    StrObs = "Cheque".PadRight(20) & el.GetElementsByTagName("vPag")(0).InnerText.PadLeft(35)
                    Escreve(StrObs)
                End If
                If el.GetElementsByTagName("tPag")(0).InnerText = "03" Then
                    StrObs = "Cartao de Credito".PadRight(20) & el.GetElementsByTagName("vPag")(0).InnerText.PadLeft(35)
                    Escreve(StrObs)

                End If
                If el.GetElementsByTagName("tPag")(0).InnerText = "04" Then
                    StrObs = "Cartao de Debito".PadRight(20) & el.GetElementsByTagName("vPag")(0).InnerText.PadLeft(35)
                    Escreve(StrObs)
                End If

                If el.GetElementsByTagName("tPag")(0).InnerText = "05" Then
                    StrObs = "Credito Loja".PadRight(20) & el.GetElementsByTagName("vPag")(0).InnerText.PadLeft(35)
                    Escreve(StrObs)
                End If
                If el.GetElementsByTagName("tPag")(0).InnerText = "10" Then
                    StrObs = "Vale Alimentacao".PadRight(20) & el.GetElementsByTagName("vPag")(0).InnerText.PadLeft(35)
                    Escreve(StrObs)

                End If
                If el.GetElementsByTagName("tPag")(0).InnerText = "11" Then
                    StrObs = "Vale Refeicao".PadRight(20) & el.GetElementsByTagName("vPag")(0).InnerText.PadLeft(35)
                    Escreve(StrObs)

                End If
                If el.GetElementsByTagName("tPag")(0).InnerText = "12" Then
                    StrObs = "Vale Presente".PadRight(20) & el.GetElementsByTagName("vPag")(0).InnerText.PadLeft(35)
                    Escreve(StrObs)

                End If
                If el.GetElementsByTagName("tPag")(0).InnerText = "13" Then
                    StrObs = "Vale Combustivel".PadRight(20) & el.GetElementsByTagName("vPag")(0).InnerText.PadLeft(35)
                    Escreve(StrObs)

                End If
                If el.GetElementsByTagName("tPag")(0).InnerText = "99" Then
                    StrObs = "Outros".PadRight(20) & el.GetElementsByTagName("vPag")(0).InnerText.PadLeft(35)
                    Escreve(StrObs)
                End If
            Next

            doc = xmld.GetElementsByTagName("pgto")
            For Each el As XmlElement In doc
                ' Change is printed only when vTroco is a direct child of a pgto element.
                If Not (el.Item("vTroco") Is Nothing) Then

                    StrObs = "Troco".PadRight(20) & el.GetElementsByTagName("vTroco")(0).InnerText.PadLeft(35)
                    Escreve(StrObs)

                End If


            Next
            RiscaLinha()

            ResetaImpressora()

            doc = xmld.GetElementsByTagName("infAdic")
            For Each el As XmlElement In doc

                ' The fiscal information heading and text are printed only when infCpl is a direct
                ' child of infAdic.
                If Not (el.Item("infCpl") Is Nothing) Then

                    Escreve(cCmdEspacoLinha & cCmdFontePequena & cCmdAlinhadoCentro & cCmdImpNegrito & "INFORMACOES ADICIONAIS DE INTERESSE DO FISCO" & cCmdImpFimNegrito)
                    Escreve(el.GetElementsByTagName("infCpl")(0).InnerText)
                    RiscaLinha()


                End If


            Next

            ResetaImpressora()

            EscreveSemPularLinha(cCmdEspacoNormal)
            StrObs = cCmdFontePequena & cCmdAlinhadoCentro & "Numero: " & dNumeroNF & " Serie: " & dSerie & " Data de Emissao: " & DataEmissao & " Via Consumidor"
            Escreve(StrObs)

            ResetaImpressora()

            ' The consultation site comes from URL.BuscaURL, which is called with the first two
            ' characters of the access key, the tpAmb value and 1.
            StrObs = cCmdFontePequena & cCmdAlinhadoCentro & "Consulte pela chave de acesso em " & URL.BuscaURL(Mid(Chave, 1, 2), dAmbiente, 1).SiteConsulta
            Escreve(StrObs)

            Dim dCodigoDeBarras As String = ""
            Dim BarCount As Integer = 0

            ' A space is inserted after every fourth character. A 44-character key becomes 11
            ' groups of four, each followed by a space, including after the last group.
            For BarCust As Int16 = 0 To Chave.Length - 1
                BarCount = BarCount + 1
                dCodigoDeBarras = dCodigoDeBarras & Chave.Substring(BarCust, 1)
                If BarCount = 4 Then
                    BarCount = 0
                    dCodigoDeBarras = dCodigoDeBarras & " "
                End If
            Next

            ResetaImpressora()

            EscreveSemPularLinha(cCmdEspacoNormal)

            Escreve(cCmdFonteNormal & cCmdAlinhadoCentro & "CHAVE DE ACESSO")
            Escreve(cCmdFontePequena & cCmdAlinhadoCentro & dCodigoDeBarras)
            RiscaLinha()
            Escreve(cCmdFonteNormal & cCmdAlinhadoCentro & "CONSUMIDOR")
            ' An empty identifier can mean there was no dest element or that it had neither a CNPJ
            ' nor a CPF.
            If dCPFCNPJConsumidor.Trim = "" Then
                Escreve(cCmdFontePequena & cCmdAlinhadoCentro & "Consumidor nao identificado")
            Else
                Escreve(cCmdFontePequena & cCmdAlinhadoCentro & dCPFCNPJConsumidor)

            End If
            RiscaLinha()


            Dim qrCode As String = ""
            ' If there are several infNFeSupl elements, the last one's qrCode is used. If there
            ' are none, the QR routine is still called with empty data.
            doc = xmld.GetElementsByTagName("infNFeSupl")
            For Each el As XmlElement In doc


                qrCode = el.GetElementsByTagName("qrCode")(0).InnerText

            Next

            EscreveSemPularLinha(cCmdEspacoNormal)

            Escreve(cCmdFontePequenaPequena & cCmdAlinhadoCentro & "Consulte via leitor de QR Code")

            ' A model that is neither Sweda nor Daruma prints only the caption, with no QR code.
            If Modimpr = eImpressora.Sweda Then
                QrCodeSweda(1, qrCode)
            ElseIf Modimpr = eImpressora.Daruma Then
                QrCodeDaruma(1, qrCode)
            End If


            Dim Protocolo As String = ""
            doc = xmld.GetElementsByTagName("protNFe")
            For Each el As XmlElement In doc


                ' The "hh" pattern formats the time on a 12-hour clock with no AM/PM marker.
                Protocolo = el.GetElementsByTagName("nProt")(0).InnerText + " " + Format(CDate(el.GetElementsByTagName("dhRecbto")(0).InnerText), "dd/MM/yyyy hh:mm:ss")

            Next

            ResetaImpressora()

            If Protocolo.Trim <> "" Then
                Escreve(cCmdFontePequenaPequena & cCmdAlinhadoCentro & "Protocolo de autorizacao")
                Escreve(cCmdFontePequenaPequena & cCmdAlinhadoCentro & Protocolo)
            End If

            Dim iNum As Byte
            ' Ten empty lines are written so the last printed text feeds out before the paper-cut
            ' command.
            For iNum = 1 To 10
                PulaLinha()
            Next

            ' The cut command is sent through Escreve, so a line terminator follows it.
            Escreve(cCmdCortaPapel)

            ' The port is closed on every successful call, so the next ImprimeXML call opens it
            ' again through Inicializa.
            comPort.Close()

            xmld = Nothing

            If fs IsNot Nothing Then
                fs.Close()
            End If
            ImprimeXML = True
        Catch ex As Exception
            ' The catch block closes the port without closing fs.
            comPort.Close()
            ImprimeXML = False
        End Try

    End Function

    ''' <summary>
    ''' Writes the first 22 characters of the key as a plain text line. Mid returns fewer characters
    ''' if the key is shorter.
    ''' </summary>
    Public Sub CodeBarra128Sweda(Chave As String)
        Dim Char22 As String = Mid(Chave, 1, 22)

        Char22 = "" & Char22

        Escreve(Char22)


    End Sub

    Public Sub CodeBarra128Daruma(Chave As String)
        Dim Char22 As String = Mid(Chave, 1, 22)

        ' The first 22 characters sit between a fixed command prefix and a trailing Chr(0).
        Dim Chave2 As String = Chr(27) + "b" + Chr(5) + Chr(3) + Chr(60) + Chr(0) + Char22 & Chr(0)


        Escreve(Chave2)


    End Sub

    ''' <summary>
    ''' Sends text with no line terminator. It is used for mode commands that must apply to the
    ''' following lines.
    ''' </summary>
    Private Sub EscreveSemPularLinha(Texto As String)


        comPort.Write(Texto)

    End Sub

    ''' <summary>
    ''' Restores the model's default spacing from cCmdEspacoLinha. It is needed because RiscaLinha
    ''' and the item lines switch to other spacing values.
    ''' </summary>
    Private Sub PadraoEspacoLinha()


        comPort.Write(cCmdEspacoLinha)

    End Sub

    ''' <summary>
    ''' WriteLine appends the port's NewLine string. When PulaLinha is True, an extra empty line
    ''' follows.
    ''' </summary>
    Private Sub Escreve(Texto As String, Optional PulaLinha As Boolean = False)

        comPort.WriteLine(Texto)

        If PulaLinha = True Then
            comPort.WriteLine("")
        End If
    End Sub

    ''' <summary>
    ''' The separator is 56 dashes, sent after the spacing, small-font and centring commands.
    ''' Nothing is restored afterwards, so those modes carry over to the lines that follow.
    ''' </summary>
    Private Sub RiscaLinha()

        comPort.WriteLine(cCmdEspacoLinha21 + cCmdFontePequena + cCmdAlinhadoCentro + "--------------------------------------------------------")

    End Sub

    ''' <summary>
    ''' Sends the same fixed sequence for both models instead of using any per-model field.
    ''' ImprimeXML calls it between sections before setting the next section's modes.
    ''' </summary>
    Private Sub ResetaImpressora()
        comPort.Write("" + Chr(27) + "!" + Chr(0))

    End Sub

    Private Sub PulaLinha()
        comPort.WriteLine("")
    End Sub

End Class
