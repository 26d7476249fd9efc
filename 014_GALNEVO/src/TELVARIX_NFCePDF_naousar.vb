' Builds a narrow PDF receipt from an NFC-e XML file with PdfSharp, then opens it or sends it to
' the printer if asked. GeraPDF loads the XML and draws top to bottom: issuer header, emission
' box, consumer, item rows, totals, payments, access key, QR code, protocol and notes. A vertical
' cursor held in a field (xlinha) places every element. NovaPagina swaps the page and graphics
' fields when item rows or free space run out, and resets the cursor and row counters. FormaPgto
' turns payment codes into labels, and ImprimeNFCe hands the saved file to the shell's PrintTo
' verb.
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Drawing.Layout
Imports PdfSharp.Pdf

''' <summary>
''' The ComClass attribute exposes the public members to COM clients, so GeraPDF can be called from
''' COM-based callers as well as from .NET.
''' </summary>
<ComClass()>
Public Class TELVARIX_NFCePDF_naousar
    '-------------------variaveis privadas--------------------------
    Private pen As New Pen(Brushes.Black, 0.5) 'caneta pra usar no desenho
    ''' <summary>
    ''' The document, its first page and the graphics for that page are created with the instance;
    ''' GeraPDF draws on them, and NovaPagina replaces page and Gra_Saida with a fresh page of the
    ''' same document.
    ''' </summary>
    Private Doc_VisualizarDanfe As New PdfDocument
    Private page As PdfPage = Doc_VisualizarDanfe.AddPage
    Private Gra_Saida As XGraphics = XGraphics.FromPdfPage(page)
    Private Font7 As New XFont("Arial", 7, XFontStyle.Regular)
    Private Font8 As New XFont("Arial Narrow", 8.5, XFontStyle.Regular)
    Private Font10 As New XFont("Arial Narrow", 10, XFontStyle.Regular)

    Private doc As New Xml.XmlDocument
    ''' <summary>
    ''' The three formatters are bound to the current Gra_Saida, so they must be rebuilt whenever a
    ''' new page brings a new graphics object.
    ''' </summary>
    Private NoCentro As XTextFormatter
    Private NaEsquerda As XTextFormatter
    Private NaDireita As XTextFormatter
    Private infNFeList As Xml.XmlNodeList = doc.GetElementsByTagName("infNFe")
    '------------- VARIAVEIS GLOBAIS
    Private xConta = 0
    Private xlimite As Integer = 53
    ''' <summary>
    ''' Vertical cursor in points from the top of the current page; each block adds its step to it
    ''' before or after drawing.
    ''' </summary>
    Private xlinha As Integer = 1

    ''' <summary>
    ''' Logotipo is an image path or empty, GravarPDFem is a folder prefix joined directly to the
    ''' file name, so it must end with a path separator. Because the method disposes the document
    ''' and sets doc to Nothing at the end, each instance can produce only one PDF.
    ''' </summary>
    Public Sub GeraPDF(ByVal cArquivoXML As String, ByVal Logotipo As String, ByVal MostraPDF As Boolean, ByVal Imprime As Boolean, ByVal GravarPDFem As String, Optional ByVal ProtCancel As String = "")
        Dim str As String = ""
        Dim infCpl As String = ""
        Dim sQrCode As String = ""
        Dim nFile As String = ""
        Dim infAdic As Xml.XmlNodeList
        Dim dest As Xml.XmlNodeList
        Dim DadosDest As Xml.XmlElement = Nothing
        Dim Diversos As New TELVARIX_DIVERSOS
        ' All later reads go through doc, so it must be loaded before any drawing starts.
        doc.Load(cArquivoXML)
        page.Orientation = PdfSharp.PageOrientation.Portrait
        ' Width is fixed at 220 points for a receipt-style page; the height is left at the
        ' PdfSharp default and is read back for space checks.
        page.Width = 220
        If Logotipo <> "" Then
            Using imgLogo As Image = Image.FromFile(Logotipo)
                ' The logo takes a 50x50 box at the left edge, which is why the issuer text below
                ' starts at x=55 with width 150.
                Gra_Saida.DrawImage(imgLogo, 6, xlinha, 50, 50)
            End Using
        End If
        NoCentro = New PdfSharp.Drawing.Layout.XTextFormatter(Gra_Saida)
        NoCentro.Alignment = PdfSharp.Drawing.Layout.XParagraphAlignment.Center

        NaEsquerda = New PdfSharp.Drawing.Layout.XTextFormatter(Gra_Saida)
        NaEsquerda.Alignment = PdfSharp.Drawing.Layout.XParagraphAlignment.Left

        NaDireita = New PdfSharp.Drawing.Layout.XTextFormatter(Gra_Saida)
        NaDireita.Alignment = PdfSharp.Drawing.Layout.XParagraphAlignment.Right

        ' Each infNFe element gets the full body: header, items, totals, payments and key. The QR
        ' code, protocol and notes after this loop are drawn once.
        Dim infNFeList As Xml.XmlNodeList = doc.GetElementsByTagName("infNFe")
        For Each node As Xml.XmlNode In infNFeList
            Dim x As Xml.XmlElement = node
            dest = x.GetElementsByTagName("emit")
            For Each n As Xml.XmlNode In dest
                DadosDest = n
                ' Each GetElementsByTagName(...)(0) returns Nothing when the element is absent, so
                ' reading InnerText on it raises NullReferenceException; these issuer fields are
                ' therefore required.
                NoCentro.DrawString(DadosDest.GetElementsByTagName("xNome")(0).InnerText, Font8, Brushes.Black, New XRect(55, xlinha, 150, 8), XStringFormats.TopLeft)
                xlinha += 9
                ' The CNPJ is parsed as a number and re-formatted, so leading zeros come back from
                ' the mask. Example: "01234567000189" becomes 1234567000189, then
                ' "01.234.567/0001-89".
                str = "CNPJ: " & Convert.ToDouble(DadosDest.GetElementsByTagName("CNPJ")(0).InnerText).ToString("00\.000\.000\/0000\-00") & "    IE: " & DadosDest.GetElementsByTagName("IE")(0).InnerText
                NoCentro.DrawString(str, Font8, Brushes.Black, New XRect(55, xlinha, 150, 8), XStringFormats.TopLeft)
                xlinha += 9
                str = DadosDest.GetElementsByTagName("xLgr")(0).InnerText & ", " & DadosDest.GetElementsByTagName("nro")(0).InnerText & ", " & DadosDest.GetElementsByTagName("xBairro")(0).InnerText
                NoCentro.DrawString(str, Font8, Brushes.Black, New XRect(55, xlinha, 150, 8), XStringFormats.TopLeft)
                xlinha += 9
                str = DadosDest.GetElementsByTagName("xMun")(0).InnerText & "-" & DadosDest.GetElementsByTagName("UF")(0).InnerText
                NoCentro.DrawString(str, Font8, Brushes.Black, New XRect(55, xlinha, 150, 8), XStringFormats.TopLeft)
                xlinha += 9
                NoCentro.DrawString("FONE: " & DadosDest.GetElementsByTagName("fone")(0).InnerText, Font8, Brushes.Black, New XRect(55, xlinha, 150, 8), XStringFormats.TopLeft)

                xlinha += 15
                NoCentro.DrawString("Documento Auxiliar da  Nota Fiscal de Consumidor Eletrônica", Font8, Brushes.Black, New XRect(6, xlinha, 204, 8), XStringFormats.TopLeft)
            Next    'cada dest
            xlinha += 10

            ' The string is compared with the number 9, so VB converts it to a number first; "9"
            ' and "09" both select the contingency box.
            If x.GetElementsByTagName("tpEmis")(0).InnerText = 9 Then ' emissao em contingencia
                ' A 20-point box with 20 thin horizontal lines one point apart in the left band (6
                ' to 49) and the right band (168 to 211), leaving the middle clear for the two
                ' lines of text.
                Gra_Saida.DrawRectangle(pen, XBrushes.Transparent, New XRect(6, xlinha, 205, 20))
                For i As Integer = 1 To 20
                    Gra_Saida.DrawLine(New Pen(Brushes.Black, 0.2), 6, xlinha + i, 49, xlinha + i)
                    Gra_Saida.DrawLine(New Pen(Brushes.Black, 0.2), 168, xlinha + i, 211, xlinha + i)
                Next
                xlinha += 1
                NoCentro.DrawString("EMITIDA EM CONTINGÊNCIA", Font10, Brushes.Black, New XRect(6, xlinha, 205, 10), XStringFormats.TopLeft)
                xlinha += 9
                NoCentro.DrawString("Deve ser autorizada em até 24 horas", Font8, Brushes.Black, New XRect(6, xlinha, 205, 8), XStringFormats.TopLeft)
                ' The taller contingency box leaves less room, so one fewer item row is allowed on
                ' the first page (53 becomes 52).
                xlimite -= 1
            Else
                ' Online emission uses an 11-point box hatched with 10 lines in bands 6 to 69 and
                ' 149 to 211 around the title.
                Gra_Saida.DrawRectangle(pen, New XRect(6, xlinha, 205, 11)) 'ractangulo titulo NFc
                For i As Integer = 1 To 10
                    Gra_Saida.DrawLine(New Pen(Brushes.Black, 0.2), 6, xlinha + i, 69, xlinha + i)
                    Gra_Saida.DrawLine(New Pen(Brushes.Black, 0.2), 149, xlinha + i, 211, xlinha + i)
                Next
                NoCentro.DrawString("EMISSÃO ON LINE", Font10, Brushes.Black, New XRect(6, xlinha, 205, 10), XStringFormats.TopLeft) 'titulo da nota
                xlinha += 2
            End If
            xlinha += 11
            'DESTINATARIO
            'PESSOA FISICA
            If x.GetElementsByTagName("dest").Count = 0 Then
                NaEsquerda.DrawString("CONSUMIDOR: NÃO IDENTIFICADO", Font8, Brushes.Black, New XRect(6, xlinha, 205, 8), XStringFormats.TopLeft)
            Else
                dest = x.GetElementsByTagName("dest")
                For Each n As Xml.XmlNode In dest
                    DadosDest = n
                    NaEsquerda.DrawString("CONSUMIDOR: " & DadosDest.GetElementsByTagName("xNome")(0).InnerText, Font8, Brushes.Black, New XRect(6, xlinha, 205, 8), XStringFormats.TopLeft)
                    xlinha += 9
                    ' The CNPJ mask is used when a CNPJ child exists. Otherwise a CPF must be
                    ' present and gets the mask "000.000.000-00", e.g. "01234567890" becomes
                    ' "012.345.678-90".
                    If DadosDest("CNPJ") IsNot Nothing Then
                        NaEsquerda.DrawString("CNPJ: " & Convert.ToDouble(DadosDest.GetElementsByTagName("CNPJ")(0).InnerText).ToString("00\.000\.000\/0000\-00"), Font8, Brushes.Black, New XRect(6, xlinha, 205, 8), XStringFormats.TopLeft)
                    Else
                        NaEsquerda.DrawString("CPF: " & Convert.ToDouble(DadosDest.GetElementsByTagName("CPF")(0).InnerText).ToString("000\.000\.000\-00"), Font8, Brushes.Black, New XRect(6, xlinha, 205, 8), XStringFormats.TopLeft)
                    End If
                    ' Subtracts one unless contingency already lowered the limit to 52, so xlimite
                    ' ends at 52 in both branches once a consumer is printed.
                    xlimite -= IIf(xlimite = 52, 0, 1)

                    str = ""
                    ' Walks the direct children of dest to find enderDest; each part is tested on
                    ' enderDest but read as the first matching descendant of dest.
                    For Each nn As Xml.XmlNode In DadosDest
                        If nn.Name = "enderDest" Then
                            If nn("xLgr") IsNot Nothing Then ' com ESTO eu protejo a leitura do xml, evitando erro qdo a propriedade forn não existir na NFe
                                str = DadosDest.GetElementsByTagName("xLgr")(0).InnerText
                            End If
                            If nn("nro") IsNot Nothing Then
                                ' The joiner depends on whether a street was already found: a
                                ' space when str is empty, otherwise a comma.
                                str += IIf(str = "", " ", ", ") & DadosDest.GetElementsByTagName("nro")(0).InnerText
                            End If
                            If nn("xBairro") IsNot Nothing Then
                                str += IIf(str = "", "", ", ") & DadosDest.GetElementsByTagName("xBairro")(0).InnerText
                            End If
                            If nn("xMun") IsNot Nothing Then
                                str += IIf(str = "", "", ", ") & DadosDest.GetElementsByTagName("xMun")(0).InnerText
                            End If
                            If nn("UF") IsNot Nothing Then
                                str += IIf(str = "", "", "-") & DadosDest.GetElementsByTagName("UF")(0).InnerText
                            End If
                            ' The address line is drawn only when at least one part was found, and
                            ' it costs one more item row on the page.
                            If str.Trim <> "" Then
                                xlimite -= 1
                                xlinha += 9
                                NaEsquerda.DrawString(str, Font8, Brushes.Black, New XRect(6, xlinha, 205, 8), XStringFormats.TopLeft)
                            End If
                        End If
                    Next
                Next
            End If
            xlinha += 10
            'TITULO PRODUTOS E SERVIÇOS
            Gra_Saida.DrawLine(pen, 6, xlinha, 210, xlinha) 'linha acima
            xlinha += 1
            ' Column headings; Item, Código and Descrição are left-aligned, while the three value
            ' columns are right-aligned in 40-point boxes ending at 130, 170 and 210.
            NaEsquerda.DrawString("Item", Font8, Brushes.Black, New XRect(6, xlinha, 20, 8), XStringFormats.TopLeft)
            NaEsquerda.DrawString("Código", Font8, Brushes.Black, New XRect(21, xlinha, 20, 8), XStringFormats.TopLeft)

            NaEsquerda.DrawString("Descrição", Font8, Brushes.Black, New XRect(47, xlinha, 158, 8), XStringFormats.TopLeft)

            NaDireita.DrawString("Quantidade", Font8, Brushes.Black, New XRect(90, xlinha, 40, 8), XStringFormats.TopLeft)
            NaDireita.DrawString("Val.Unid", Font8, Brushes.Black, New XRect(130, xlinha, 40, 8), XStringFormats.TopLeft)

            NaDireita.DrawString("Val.Total", Font8, Brushes.Black, New XRect(170, xlinha, 40, 8), XStringFormats.TopLeft)
            xlinha += 3
            '______________________ IMPRESSÃO ITENS PRODUTOS
            dest = doc.GetElementsByTagName("det")
            For Each n As Xml.XmlNode In dest
                DadosDest = n
                ' Each item uses two 7-point rows: number, code and description on the first,
                ' quantity, unit and prices on the second.
                xlinha += 7
                xConta += 1
                NaEsquerda.DrawString(DadosDest.Attributes.Item("nItem").InnerText, Font7, Brushes.Black, New XRect(6, xlinha, 20, 7), XStringFormats.TopLeft)
                ' Only the last six characters of the product code fit the column, e.g.
                ' "ABC1234567" prints as "234567".
                NaEsquerda.DrawString(Microsoft.VisualBasic.Right(DadosDest.GetElementsByTagName("cProd")(0).InnerText, 6), Font7, Brushes.Black, New XRect(22, xlinha, 20, 7), XStringFormats.TopLeft)
                NaEsquerda.DrawString(LCase(DadosDest.GetElementsByTagName("xProd")(0).InnerText), Font7, Brushes.Black, New XRect(47, xlinha, 164, 7), XStringFormats.TopLeft)

                xlinha += 7

                ' The XML uses a dot as decimal separator, so each value is read with the
                ' invariant culture, whatever the current culture is. Example: "1.500" is 1.5.
                ' The same holds for every value converted below.
                NaDireita.DrawString(Convert.ToDecimal(DadosDest.GetElementsByTagName("qCom")(0).InnerText, Globalization.CultureInfo.InvariantCulture).ToString("###,###,##0.000"), Font7, Brushes.Black, New XRect(70, xlinha, 50, 7), XStringFormats.TopLeft)    'quantidade
                NaDireita.DrawString(DadosDest.GetElementsByTagName("uCom")(0).InnerText, Font7, Brushes.Black, New XRect(120, xlinha, 3, 7), XStringFormats.TopLeft)    'und medida
                NaDireita.DrawString(Convert.ToDecimal(DadosDest.GetElementsByTagName("vUnCom")(0).InnerText, Globalization.CultureInfo.InvariantCulture).ToString("###,###,##0.00"), Font7, Brushes.Black, New XRect(120, xlinha, 50, 7), XStringFormats.TopLeft)    'valor unitário

                NaDireita.DrawString(Convert.ToDouble(DadosDest.GetElementsByTagName("vProd")(0).InnerText, Globalization.CultureInfo.InvariantCulture).ToString("###,###,##0.00"), Font7, Brushes.Black, New XRect(170, xlinha, 40, 7), XStringFormats.TopLeft)    'valor total
                ' When the item count on this page reaches the limit, NovaPagina starts a new page
                ' and resets xConta to 0 and xlimite to 53.
                If xConta = xlimite Then
                    NovaPagina()
                End If
            Next
            xlinha += 10
            Gra_Saida.DrawLine(pen, 6, xlinha, 210, xlinha) 'linha acima
            '___________________ IMPRESSÃO TOTAIS
            infAdic = x.GetElementsByTagName("ICMSTot")
            ' xConta is reused here as a point count: 30 minus the number of tPag elements, e.g.
            ' two payments need 28 free points before the totals start, otherwise a new page is
            ' opened.
            xConta = 30 - x.GetElementsByTagName("tPag").Count
            If CInt(page.Height) - xlinha < xConta Then
                NovaPagina()
            End If
            xlinha += 2
            ' Draws four label and value rows 9 points apart from ICMSTot: products total, other
            ' values, discount and amount due (vNF).
            For Each n As Xml.XmlNode In infAdic
                DadosDest = n
                NaEsquerda.DrawString("Valor total R$", Font8, Brushes.Black, New XRect(6, xlinha, 100, 8), XStringFormats.TopLeft)
                NaDireita.DrawString(Convert.ToDouble(DadosDest.GetElementsByTagName("vProd")(0).InnerText, Globalization.CultureInfo.InvariantCulture).ToString("###,###,##0.00"), Font8, Brushes.Black, New XRect(170, xlinha, 40, 8), XStringFormats.TopLeft)
                xlinha += 9
                NaEsquerda.DrawString("Outros Valores R$", Font8, Brushes.Black, New XRect(6, xlinha, 100, 8), XStringFormats.TopLeft)
                NaDireita.DrawString(Convert.ToDouble(DadosDest.GetElementsByTagName("vOutro")(0).InnerText, Globalization.CultureInfo.InvariantCulture).ToString("###,###,##0.00"), Font8, Brushes.Black, New XRect(170, xlinha, 40, 8), XStringFormats.TopLeft)
                xlinha += 9
                NaEsquerda.DrawString("Desconto R$", Font8, Brushes.Black, New XRect(6, xlinha, 100, 8), XStringFormats.TopLeft)
                NaDireita.DrawString(Convert.ToDouble(DadosDest.GetElementsByTagName("vDesc")(0).InnerText, Globalization.CultureInfo.InvariantCulture).ToString("###,###,##0.00"), Font8, Brushes.Black, New XRect(170, xlinha, 40, 8), XStringFormats.TopLeft)
                xlinha += 9
                NaEsquerda.DrawString("Valor a pagar R$", Font8, Brushes.Black, New XRect(6, xlinha, 100, 8), XStringFormats.TopLeft)
                NaDireita.DrawString(Convert.ToDouble(DadosDest.GetElementsByTagName("vNF")(0).InnerText, Globalization.CultureInfo.InvariantCulture).ToString("###,###,##0.00"), Font8, Brushes.Black, New XRect(170, xlinha, 40, 8), XStringFormats.TopLeft)
            Next
            xlinha += 11
            NaEsquerda.DrawString("Forma de pagamento", Font8, Brushes.Black, New XRect(6, xlinha, 100, 8), XStringFormats.TopLeft)
            NaDireita.DrawString("Valores Pagos R$", Font8, Brushes.Black, New XRect(110, xlinha, 100, 8), XStringFormats.TopLeft)
            ' One 10-point row per pag element, with the label from FormaPgto and the paid amount
            ' right-aligned.
            infAdic = x.GetElementsByTagName("pag")
            For Each n As Xml.XmlNode In infAdic
                DadosDest = n
                xlinha += 10
                NaEsquerda.DrawString(FormaPgto(DadosDest.GetElementsByTagName("tPag")(0).InnerText), Font8, Brushes.Black, New XRect(6, xlinha, 100, 8), XStringFormats.TopLeft)
                NaDireita.DrawString(Convert.ToDouble(DadosDest.GetElementsByTagName("vPag")(0).InnerText, Globalization.CultureInfo.InvariantCulture).ToString("###,###,##0.00"), Font8, Brushes.Black, New XRect(170, xlinha, 40, 8), XStringFormats.TopLeft)
            Next
            ' Moves to a new page when fewer than 184 points remain. The key text takes 54 points
            ' and the QR code drawn further down is 130 points high.
            If CInt(page.Height) - xlinha < 184 Then
                NovaPagina()
            End If
            ' The loop keeps the last qrCode found in the document; sQrCode is read again after
            ' the outer loop to build the QR image.
            infNFeList = doc.GetElementsByTagName("infNFeSupl")
            For Each nn As Xml.XmlNode In infNFeList
                DadosDest = nn
                sQrCode = DadosDest.GetElementsByTagName("qrCode")(0).InnerText
            Next
            infNFeList = doc.GetElementsByTagName("ide")
            For Each nn As Xml.XmlNode In infNFeList
                DadosDest = nn
                xlinha += 12
                NoCentro.DrawString("Consulte pela chave de acesso em:", Font8, Brushes.Black, New XRect(0, xlinha, 210, 8), XStringFormats.TopLeft)
                xlinha += 11
                ' Keeps the text of the QR content before the first "chNFe". If that marker is
                ' missing, InStr returns 0 and Mid receives a length of -1, which it rejects.
                str = Mid(sQrCode, 1, InStr(sQrCode, "chNFe") - 1)
                NoCentro.DrawString(str, Font8, Brushes.Black, New XRect(0, xlinha, 210, 8), XStringFormats.TopLeft)
                ' Drops the first three characters of the Id attribute and groups the rest in
                ' blocks of four, each followed by a space. A 44-character key prints as 11
                ' blocks.
                str = Mid(x.Attributes.Item("Id").InnerText, 4, 100)
                Dim sChave As String = ""
                Dim y As Integer = 0
                For I As Int16 = 0 To str.Length - 1
                    y += 1
                    sChave += str.Substring(I, 1)
                    If y = 4 Then
                        y = 0
                        sChave += " "
                    End If
                Next
                xlinha += 11
                NoCentro.DrawString(sChave, Font7, Brushes.Black, New XRect(0, xlinha, 210, 8), XStringFormats.TopLeft)
                ' Characters 12 to 19 of an ISO-style date-time "yyyy-MM-ddThh:mm:ss" are the
                ' hh:mm:ss part, shown after the formatted date.
                str = Mid(DadosDest.GetElementsByTagName("dhEmi")(0).InnerText, 12, 8)
                ' Number padded to nine digits and series to three, e.g. nNF "123" and serie "1"
                ' print as "000000123" and "001".
                str = "NFCe nº " & DadosDest.GetElementsByTagName("nNF")(0).InnerText.PadLeft(9, "0") & "    Série" & DadosDest.GetElementsByTagName("serie")(0).InnerText.PadLeft(3, "0") & "    " & Format(CDate(DadosDest.GetElementsByTagName("dhEmi")(0).InnerText), "dd/MM/yyyy") & "    " & str
                xlinha += 10
                NoCentro.DrawString(str, Font7, Brushes.Black, New XRect(0, xlinha, 210, 8), XStringFormats.TopLeft)
                ' File name from the padded number, e.g. "NFCe-000000123.PDF"; it is saved in
                ' GravarPDFem and reused for opening and printing.
                nFile = "NFCe-" & DadosDest.GetElementsByTagName("nNF")(0).InnerText.PadLeft(9, "0") & ".PDF"
            Next
        Next
        infNFeList = doc.GetElementsByTagName("infNFeSupl")
        ' Error correction level H; the renderer draws 5-pixel modules with a two-module quiet
        ' zone, black on white.
        Dim qrCodeEncoder As Gma.QrCodeNet.Encoding.QrEncoder = New Gma.QrCodeNet.Encoding.QrEncoder(Gma.QrCodeNet.Encoding.ErrorCorrectionLevel.H)
        Dim qrCode As Gma.QrCodeNet.Encoding.QrCode = qrCodeEncoder.Encode(sQrCode)
        Dim renderer As Gma.QrCodeNet.Encoding.Windows.Render.GraphicsRenderer = New Gma.QrCodeNet.Encoding.Windows.Render.GraphicsRenderer(New Gma.QrCodeNet.Encoding.Windows.Render.FixedModuleSize(5, Gma.QrCodeNet.Encoding.Windows.Render.QuietZoneModules.Two), Brushes.Black, Brushes.White)
        ' DadosDest still holds the ide element from the last pass of the loop above, so the temp
        ' file is named after that nNF. FileMode.Create overwrites any earlier file with the same
        ' name.
        Dim stream As FileStream = New FileStream(IO.Path.GetTempPath & "QRCODE" & DadosDest.GetElementsByTagName("nNF")(0).InnerText & ".png", FileMode.Create)
        renderer.WriteToStream(qrCode.Matrix, ImageFormat.Png, stream)
        stream.Close()
        stream.Dispose()
        stream = Nothing
        qrCodeEncoder = Nothing
        renderer = Nothing

        xlinha += 10
        ' The PNG written above is loaded back and drawn in a 130x130 box at x=40, below the key
        ' text.
        Gra_Saida.DrawImage(CType(Diversos.CarregaImage(IO.Path.GetTempPath & "QRCODE" & DadosDest.GetElementsByTagName("nNF")(0).InnerText & ".png", "Local"), Image), 40, xlinha, 130, 130)
        xlinha += 120
        '===============================================
        ' PROTOCOLOS
        '===============================================
        infNFeList = doc.GetElementsByTagName("protNFe")
        For Each node As Xml.XmlNode In infNFeList
            Dim n As Xml.XmlElement = node
            infAdic = n.GetElementsByTagName("infProt")
            For Each nn As Xml.XmlNode In infAdic
                DadosDest = nn
                xlinha += 12
                ' The protocol number is optional and adds an 11-point row only when present;
                ' dhRecbto is required and always printed.
                If nn("nProt") IsNot Nothing Then
                    NaEsquerda.DrawString("Protocolo de Autorização:" & DadosDest.GetElementsByTagName("nProt")(0).InnerText, Font8, Brushes.Black, New XRect(6, xlinha, 210, 8), XStringFormats.TopLeft)
                    xlinha += 11
                End If
                str = Mid(DadosDest.GetElementsByTagName("dhRecbto")(0).InnerText, 12, 8)
                str = "Data de autorização: " & Format(CDate(DadosDest.GetElementsByTagName("dhRecbto")(0).InnerText), "dd/MM/yyyy") & "    " & str
                NaEsquerda.DrawString(str, Font8, Brushes.Black, New XRect(6, xlinha, 210, 8), XStringFormats.TopLeft)
            Next
        Next
        '=======================================================
        ' MENSAGEM
        '=======================================================
        ' OUTRAS INFORMAÇÕES DA NOTA
        infNFeList = doc.GetElementsByTagName("infAdic")
        For Each node As Xml.XmlNode In infNFeList
            Dim n As Xml.XmlElement = node
            ' Only the last infAdic element with an infCpl child is kept; its text is printed at
            ' the very end.
            If n("infCpl") IsNot Nothing Then
                infCpl = n.GetElementsByTagName("infCpl")(0).InnerText
            End If
        Next
        '===============================================
        ' OBSERVAÇÂO CONTRIBUINTE
        '===============================================
        str = ""
        infNFeList = doc.GetElementsByTagName("obsCont")
        For Each node As Xml.XmlNode In infNFeList
            Dim n As Xml.XmlElement = node
            ' Joins every obsCont text with a carriage return, so each observation starts on its
            ' own line.
            str += IIf(str = "", "", ControlChars.Cr) & n.GetElementsByTagName("xTexto")(0).InnerText
        Next
        If str.Trim <> "" Then
            xlinha += 12
            NaEsquerda.DrawString("Lei federal 12.741/12", Font8, Brushes.Black, New XRect(6, xlinha, 210, 8), XStringFormats.TopLeft)
            xlinha += 10
            NaEsquerda.DrawString(str, Font8, Brushes.Black, New XRect(6, xlinha, 210, str.Length), XStringFormats.TopLeft)
            ' Advances 12 points per obsCont element, matching one line of text per observation.
            xlinha += infNFeList.Count * 12
        Else
            xlinha += 12
        End If

        If infCpl.Trim <> "" Then
            NaEsquerda.DrawString("Obs.: " & infCpl, Font8, Brushes.Black, New XRect(6, xlinha, 210, infCpl.Length), XStringFormats.TopLeft)
        End If
        ' Saving must come before the cleanup below, because the document and graphics are closed
        ' and disposed right after.
        Doc_VisualizarDanfe.Save(GravarPDFem & nFile)
        page.Close()
        Gra_Saida.Dispose()
        Doc_VisualizarDanfe.Close()
        Doc_VisualizarDanfe.Dispose()
        doc.RemoveAll()
        doc = Nothing
        Diversos = Nothing
        ' Opening and printing use the saved file path, not the in-memory document, which no
        ' longer exists at this point.
        If MostraPDF Then
            Process.Start(GravarPDFem & nFile)
        End If
        If Imprime Then
            ImprimeNFCe(GravarPDFem & nFile)
        End If
    End Sub

    ''' <summary>
    ''' Prints through the shell's PrintTo verb with the default printer name, quoted, as argument.
    ''' The PDF viewer registered for the file does the printing.
    ''' </summary>
    Private Sub ImprimeNFCe(ByRef NomeFile As String)
        Dim proc As New Process
        Dim printerName As String = New System.Drawing.Printing.PrinterSettings().PrinterName
        Dim nConta As Integer = 300
        proc.EnableRaisingEvents = True
        proc.StartInfo.FileName = NomeFile
        proc.StartInfo.Arguments = """" & printerName & """"

        proc.StartInfo.Verb = "PrintTo"
        proc.StartInfo.UseShellExecute = True
        proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        proc.StartInfo.CreateNoWindow = False
        proc.Start()
        ' Waits 1500 ms, then up to 30 more checks 50 ms apart (nConta drops from 300 by 10),
        ' about 3 seconds in all before the process is killed.
        proc.WaitForExit(1500)
        While nConta > 0 AndAlso Not proc.HasExited
            System.Threading.Thread.Sleep(50)
            nConta -= 10
        End While
        If Not proc.HasExited Then
            proc.Kill()
            System.Threading.Thread.Sleep(200)
        End If
        proc.Close()
        proc.Dispose()
        proc = Nothing
        printerName = Nothing
    End Sub

    ''' <summary>
    ''' Callers pass the tPag text, which VB converts to Integer, so "03" becomes 3; a non-numeric
    ''' value raises InvalidCastException. Codes not listed return "Outros".
    ''' </summary>
    Private Function FormaPgto(ByRef Val As Integer) As String
        '    01=Dinheiro
        '02=Cheque
        '03=Cartão de Crédito
        '04=Cartão de Débito
        '05=Crédito Loja
        '10=Cale Alimentação
        '11=Cale Refeição
        '12=Cale Presente
        '13 - Cale Combustível
        Select Case Val
            Case 1
                Return "Dinheiro"
            Case 2
                Return "Cheque"
            Case 3
                Return "Cartão de crédito"
            Case 4
                Return "Cartão de débito"
            Case 5
                Return "Crédito loja"
            Case 10
                Return "Cale alimentação"
            Case 11
                Return "Cale refeição"
            Case 12
                Return "Cale presente"
            Case 13
                Return "Cale combustível"
            Case Else
                Return "Outros"
        End Select
    End Function

    ''' <summary>
    ''' Adds a page to the same document, points the drawing fields at it and resets the cursor and
    ''' row counters, so everything drawn afterwards lands on the new page.
    ''' </summary>
    Private Sub NovaPagina()
        'SE ENCONTROU 30 LINHAS, PREPARA VIRADA DE PAGINA
        page = Doc_VisualizarDanfe.AddPage
        Gra_Saida = XGraphics.FromPdfPage(page)
        ' The new page gets the same 220-point width as the first one; its height stays at the
        ' default used by the space checks in GeraPDF.
        page.Width = 220
        NoCentro = New PdfSharp.Drawing.Layout.XTextFormatter(Gra_Saida)
        NoCentro.Alignment = PdfSharp.Drawing.Layout.XParagraphAlignment.Center

        NaEsquerda = New PdfSharp.Drawing.Layout.XTextFormatter(Gra_Saida)
        NaEsquerda.Alignment = PdfSharp.Drawing.Layout.XParagraphAlignment.Left

        NaDireita = New PdfSharp.Drawing.Layout.XTextFormatter(Gra_Saida)
        NaDireita.Alignment = PdfSharp.Drawing.Layout.XParagraphAlignment.Right
        ' Starts near the top because every row adds its step before drawing. The first item row
        ' lands at 8.
        xlinha = 1
        xConta = 0
        xlimite = 53
    End Sub
End Class
