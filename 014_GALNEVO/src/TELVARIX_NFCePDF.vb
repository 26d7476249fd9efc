' Reads an NFC-e invoice XML and lays it out as a narrow PDF receipt, top to bottom. It saves the
' PDF and can then open it or send it to the printer. GeraPDF draws each block in a fixed order:
' emitter, emission mode, consumer, items, totals, payments, access key, QR code, protocol and
' observations. Every block shares one vertical cursor, xlinha, and draws on the current page
' through Gra_Saida and three aligned text formatters. NovaPagina swaps in a new page, rebinds
' those objects and resets the cursor and the per-page item counters. GeraPDF closes the document
' and releases the XML at its end, so each instance can produce only one PDF.
Imports System.Xml
Imports System.Drawing.Printing
Imports System.Threading
Imports System.Drawing.Imaging
Imports System.IO
Imports Gma.QrCodeNet.Encoding
Imports Gma.QrCodeNet.Encoding.Windows.Render


''' <summary>
''' ComClass exposes the public members to COM clients; GeraPDF is the only public member here.
''' </summary>
<ComClass()>
Public Class TELVARIX_NFCePDF
    ' The fonts are found before the first XFont below is made.
    Shared Sub New()
        FontesPDF.Registra()
    End Sub

    ''' <summary>
    ''' This 0.5-point pen draws box outlines and rule lines; the hatching inside the emission-mode
    ''' box uses separate 0.2-point pens.
    ''' </summary>
    Dim pen As New System.Drawing.Pen(Brushes.Black, 0.5)
    ''' <summary>
    ''' The document, its first page and the graphics bound to that page are created with the
    ''' instance; NovaPagina replaces page and Gra_Saida, so every drawing call goes to whichever
    ''' page is current.
    ''' </summary>
    Dim Doc_VisualizarDanfe As New PdfSharp.Pdf.PdfDocument()
    Dim page As PdfSharp.Pdf.PdfPage = Doc_VisualizarDanfe.AddPage()
    Dim Gra_Saida As PdfSharp.Drawing.XGraphics = PdfSharp.Drawing.XGraphics.FromPdfPage(page)
    Dim Font5 As PdfSharp.Drawing.XFont = New PdfSharp.Drawing.XFont("Arial", 5, PdfSharp.Drawing.XFontStyle.Regular)
    Dim Font6 As PdfSharp.Drawing.XFont = New PdfSharp.Drawing.XFont("Arial", 6, PdfSharp.Drawing.XFontStyle.Regular)
    Dim Font7 As PdfSharp.Drawing.XFont = New PdfSharp.Drawing.XFont("Arial", 7, PdfSharp.Drawing.XFontStyle.Regular)
    ''' <summary>
    ''' Font8 is 8.5-point Arial Narrow and carries the emitter, consumer, protocol and observation
    ''' text.
    ''' </summary>
    Dim Font8 As PdfSharp.Drawing.XFont = New PdfSharp.Drawing.XFont("Arial Narrow", 8.5, PdfSharp.Drawing.XFontStyle.Regular)
    Dim Font10 As PdfSharp.Drawing.XFont = New PdfSharp.Drawing.XFont("Arial Narrow", 10, PdfSharp.Drawing.XFontStyle.Regular)
    ''' <summary>
    ''' GeraPDF clears this document and sets it to Nothing when it finishes, so a second GeraPDF
    ''' call on the same instance would fail at doc.Load.
    ''' </summary>
    Dim doc As New XmlDocument
    ''' <summary>
    ''' Each formatter wraps text inside a rectangle with one fixed alignment and is bound to the
    ''' Gra_Saida it was built with, so all three must be rebuilt whenever Gra_Saida changes.
    ''' </summary>
    Dim NoCentro As PdfSharp.Drawing.Layout.XTextFormatter
    Dim NaEsquerda As PdfSharp.Drawing.Layout.XTextFormatter
    Dim NaDireita As PdfSharp.Drawing.Layout.XTextFormatter
    Dim infNFeList As XmlNodeList = doc.GetElementsByTagName("infNFe")
    ''' <summary>
    ''' Counts item rows drawn on the current page and is compared with xlimite to break pages; the
    ''' totals block later reuses it as a space threshold.
    ''' </summary>
    Dim xConta = 0
    ''' <summary>
    ''' Number of items after which a new page starts; contingency mode and consumer lines each
    ''' lower it by one, and NovaPagina restores 53.
    ''' </summary>
    Dim xlimite As Integer = 53
    ''' <summary>
    ''' Vertical cursor in points on the current page; each block advances it by fixed steps before
    ''' or after drawing.
    ''' </summary>
    Dim xlinha As Integer = 1

    ''' <summary>
    ''' A non-empty ProtCancel only causes the cancelled stamp to be drawn; its text is not printed.
    ''' The output path is GravarPDFem joined directly to a name built from nNF.
    ''' </summary>
    Public Sub GeraPDF(cArquivoXML As String, Logotipo As String, MostraPDF As Boolean, Imprime As Boolean, GravarPDFem As String, Optional ProtCancel As String = "")
        Dim Msg As String = ""
        Dim MsgAdC As String = ""
        Dim UrlQRCode As String = ""
        Dim NomeArquivo As String = ""
        Dim Funcoes As New TELVARIX_DIVERSOS
        Dim Listanode As XmlNodeList

        Dim cNode As XmlElement = Nothing
        doc.Load(cArquivoXML)
        page.Orientation = PdfSharp.PageOrientation.Portrait ' Retrato
        ' 220 points is about 77.6 mm; every x position below keeps content between 6 and 211.
        page.Width = 220

        ' Carrega logotipo
        If Not Logotipo = "" Then
            ' The logo is scaled to 50 by 50 points at the top left, which is why the emitter
            ' lines start at x 55.
            Using ImgLogo As Image = Image.FromFile(Logotipo)
                Gra_Saida.DrawImage(ImgLogo, 6, xlinha, 50, 50)
            End Using
        End If

        NoCentro = New PdfSharp.Drawing.Layout.XTextFormatter(Gra_Saida)
        NoCentro.Alignment = PdfSharp.Drawing.Layout.XParagraphAlignment.Center

        NaEsquerda = New PdfSharp.Drawing.Layout.XTextFormatter(Gra_Saida)
        NaEsquerda.Alignment = PdfSharp.Drawing.Layout.XParagraphAlignment.Left

        NaDireita = New PdfSharp.Drawing.Layout.XTextFormatter(Gra_Saida)
        NaDireita.Alignment = PdfSharp.Drawing.Layout.XParagraphAlignment.Right

        Dim Lista As XmlNodeList = doc.GetElementsByTagName("infNFe")

        ' Each infNFe drives the header-to-access-key pass, but the item list, infNFeSupl and ide
        ' are searched in the whole document, not only in this element.
        For Each node As XmlNode In Lista
            Dim element As XmlElement = node
            Listanode = element.GetElementsByTagName("emit")
            For Each node1 As XmlNode In Listanode
                cNode = node1
                NoCentro.DrawString(cNode.GetElementsByTagName("xNome")(0).InnerText, Font8, Brushes.Black, New PdfSharp.Drawing.XRect(55, xlinha, 150, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                xlinha += 9
                ' The mask consumes 14 digits, and its zero placeholders keep leading zeros:
                ' "01234567000100" becomes 01.234.567/0001-00.
                Msg = "CNPJ: " & Convert.ToDouble(cNode.GetElementsByTagName("CNPJ")(0).InnerText).ToString("00\.000\.000\/0000\-00") & "    IE: " & cNode.GetElementsByTagName("IE")(0).InnerText
                NoCentro.DrawString(Msg, Font8, Brushes.Black, New PdfSharp.Drawing.XRect(55, xlinha, 150, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                xlinha += 9
                Msg = cNode.GetElementsByTagName("xLgr")(0).InnerText & ", " & cNode.GetElementsByTagName("nro")(0).InnerText & ", " & cNode.GetElementsByTagName("xBairro")(0).InnerText
                NoCentro.DrawString(Msg, Font8, Brushes.Black, New PdfSharp.Drawing.XRect(55, xlinha, 150, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                xlinha += 9
                Msg = cNode.GetElementsByTagName("xMun")(0).InnerText & "-" & cNode.GetElementsByTagName("UF")(0).InnerText
                NoCentro.DrawString(Msg, Font8, Brushes.Black, New PdfSharp.Drawing.XRect(55, xlinha, 150, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                xlinha += 9
                NoCentro.DrawString("FONE: " & cNode.GetElementsByTagName("fone")(0).InnerText, Font8, Brushes.Black, New PdfSharp.Drawing.XRect(55, xlinha, 150, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                ' With the cursor starting at 1, four 9-point steps plus this 15 put the title at
                ' y 52, just below the logo, which spans 1 to 51.
                xlinha += 15

                NoCentro.DrawString("Documento Auxiliar da  Nota Fiscal de Consumidor Eletrônica", Font8, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 204, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
            Next
            xlinha += 10

            If CDbl(element.GetElementsByTagName("tpEmis")(0).InnerText) = 9 Then
                Gra_Saida.DrawRectangle(pen, PdfSharp.Drawing.XBrushes.Transparent, New PdfSharp.Drawing.XRect(6, xlinha, 205, 20))
                For i = 1 To 20
                    Gra_Saida.DrawLine(New System.Drawing.Pen(Brushes.Black, 0.2), 6, xlinha + i, 49, xlinha + i)
                    Gra_Saida.DrawLine(New System.Drawing.Pen(Brushes.Black, 0.2), 168, xlinha + i, 211, xlinha + i)
                Next i
                xlinha += 1
                NoCentro.DrawString("EMITIDA EM CONTINGÊNCIA", Font10, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 205, 10), PdfSharp.Drawing.XStringFormats.TopLeft)
                xlinha += 9
                NoCentro.DrawString("Deve ser autorizada em até 24 horas", Font8, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 205, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                xlimite -= 1
            Else
                Gra_Saida.DrawRectangle(pen, New PdfSharp.Drawing.XRect(6, xlinha, 205, 11))
                For i = 1 To 10
                    Gra_Saida.DrawLine(New System.Drawing.Pen(Brushes.Black, 0.2), 6, xlinha + i, 69, xlinha + i)
                    Gra_Saida.DrawLine(New System.Drawing.Pen(Brushes.Black, 0.2), 149, xlinha + i, 211, xlinha + i)
                Next i
                NoCentro.DrawString("EMISSÃO ON LINE", Font8, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 205, 10), PdfSharp.Drawing.XStringFormats.TopLeft)
                xlinha += 2
            End If
            xlinha += 11     'xlinha do Consumidor

            ' Without a dest element, one "not identified" line is drawn and xlimite is left
            ' unchanged.
            If element.GetElementsByTagName("dest").Count = 0 Then
                NaEsquerda.DrawString("CONSUMIDOR: NÃO IDENTIFICADO", Font8, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 205, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
            Else
                Listanode = element.GetElementsByTagName("dest")
                For Each node1 As XmlNode In Listanode
                    cNode = node1
                    NaEsquerda.DrawString("CONSUMIDOR: " & cNode.GetElementsByTagName("xNome")(0).InnerText, Font8, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 205, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                    xlinha += 9
                    ' Item only checks direct children of dest; without a CNPJ child, CPF is read
                    ' and masked, so "12345678901" prints as 123.456.789-01.
                    If cNode.Item("CNPJ") IsNot Nothing Then
                        NaEsquerda.DrawString("CNPJ: " & Convert.ToDouble(cNode.GetElementsByTagName("CNPJ")(0).InnerText).ToString("00\.000\.000\/0000\-00"), Font8, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 205, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                    Else
                        NaEsquerda.DrawString("CPF: " & Convert.ToDouble(cNode.GetElementsByTagName("CPF")(0).InnerText).ToString("000\.000\.000\-00"), Font8, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 205, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                    End If
                    ' This leaves xlimite at 52 either way: 53 becomes 52, and 52 after
                    ' contingency stays 52.
                    xlimite -= CInt(IIf(xlimite = 52, 0, 1))
                    Msg = ""
                    ' Only the enderDest child builds the address. Presence is tested on
                    ' enderDest, but values are read with cNode.GetElementsByTagName, which
                    ' returns the first match anywhere under dest. A full address prints as "Rua
                    ' A, 10, Centro, Cidade-SP", and a missing xLgr leaves nro prefixed with a
                    ' space.
                    For Each node2 As XmlNode In cNode
                        If node2.Name = "enderDest" Then
                            If node2.Item("xLgr") IsNot Nothing Then Msg = cNode.GetElementsByTagName("xLgr")(0).InnerText
                            If node2.Item("nro") IsNot Nothing Then Msg += IIf(Msg = "", " ", ", ") & cNode.GetElementsByTagName("nro")(0).InnerText
                            If node2.Item("xBairro") IsNot Nothing Then Msg += IIf(Msg = "", "", ", ") & cNode.GetElementsByTagName("xBairro")(0).InnerText
                            If node2.Item("xMun") IsNot Nothing Then Msg += IIf(Msg = "", "", ", ") & cNode.GetElementsByTagName("xMun")(0).InnerText
                            If node2.Item("UF") IsNot Nothing Then Msg += IIf(Msg = "", "", "-") & cNode.GetElementsByTagName("UF")(0).InnerText
                            ' A non-blank address costs another item slot and 9 more points; a
                            ' blank one draws nothing.
                            If Not Msg.Trim = "" Then
                                xlimite -= 1
                                xlinha += 9
                                NaEsquerda.DrawString(Msg, Font8, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 205, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                            End If
                        End If
                    Next node2
                Next
            End If
            xlinha += 10
            Gra_Saida.DrawLine(pen, 6, xlinha, 210, xlinha)

            xlinha += 1
            ' Column headers: item at x 6, code at 21, description at 47; quantity, unit price and
            ' total are right-aligned in 40-point boxes ending at 130, 170 and 210.
            NaEsquerda.DrawString("Item", Font7, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 20, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
            NaEsquerda.DrawString("Código", Font7, Brushes.Black, New PdfSharp.Drawing.XRect(21, xlinha, 20, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
            NaEsquerda.DrawString("Descrição", Font7, Brushes.Black, New PdfSharp.Drawing.XRect(47, xlinha, 158, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
            NaDireita.DrawString("Quantidade", Font7, Brushes.Black, New PdfSharp.Drawing.XRect(90, xlinha, 40, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
            NaDireita.DrawString("Val.Unid", Font7, Brushes.Black, New PdfSharp.Drawing.XRect(130, xlinha, 40, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
            NaDireita.DrawString("Val.Total", Font7, Brushes.Black, New PdfSharp.Drawing.XRect(170, xlinha, 40, 8), PdfSharp.Drawing.XStringFormats.TopLeft)

            xlinha += 3
            ' The stamp is 200 by 90 points, placed 20 points below the header and drawn before
            ' the items, so the item text lands on top of it.
            If Not ProtCancel = "" Then Gra_Saida.DrawImage(Funcoes.CarregaImage("TELVARIX_NFE_3g.Cancelada.jpg", "resurce"), 10, xlinha + 20, 200, 90)

            Listanode = doc.GetElementsByTagName("det")
            For Each node1 As XmlNode In Listanode
                cNode = node1
                ' Each item takes two 7-point rows. The first holds the item number, the last six
                ' characters of cProd and the lowercased xProd. The second holds the quantity, the
                ' unit, the unit price and the line total.
                xlinha += 7
                xConta += 1
                NaEsquerda.DrawString(cNode.Attributes("nItem").InnerText, Font7, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 20, 7), PdfSharp.Drawing.XStringFormats.TopLeft)
                NaEsquerda.DrawString(Right(cNode.GetElementsByTagName("cProd")(0).InnerText, 6), Font7, Brushes.Black, New PdfSharp.Drawing.XRect(22, xlinha, 20, 7), PdfSharp.Drawing.XStringFormats.TopLeft)
                NaEsquerda.DrawString(LCase(cNode.GetElementsByTagName("xProd")(0).InnerText), Font7, Brushes.Black, New PdfSharp.Drawing.XRect(47, xlinha, 164, 7), PdfSharp.Drawing.XStringFormats.TopLeft)

                xlinha += 7
                ' The XML uses "." as decimal separator, so each value is read with the invariant
                ' culture, whatever the current culture is: "1.500" reads as one and a half.
                NaDireita.DrawString(Convert.ToDecimal(cNode.GetElementsByTagName("qCom")(0).InnerText, Globalization.CultureInfo.InvariantCulture).ToString("###,###,##0.000"), Font7, Brushes.Black, New PdfSharp.Drawing.XRect(70, xlinha, 50, 7), PdfSharp.Drawing.XStringFormats.TopLeft)
                ' The unit goes right-aligned in a 3-point box ending at x 123, just past the
                ' quantity box, which ends at 120.
                NaDireita.DrawString(cNode.GetElementsByTagName("uCom")(0).InnerText, Font7, Brushes.Black, New PdfSharp.Drawing.XRect(120, xlinha, 3, 7), PdfSharp.Drawing.XStringFormats.TopLeft)
                NaDireita.DrawString(Convert.ToDecimal(cNode.GetElementsByTagName("vUnCom")(0).InnerText, Globalization.CultureInfo.InvariantCulture).ToString("###,###,##0.00"), Font7, Brushes.Black, New PdfSharp.Drawing.XRect(120, xlinha, 50, 7), PdfSharp.Drawing.XStringFormats.TopLeft)
                ' The group and decimal separators in the output follow the current culture:
                ' 1234.5 prints as 1,234.50 under en-US and as 1.234,50 under pt-BR.
                NaDireita.DrawString(Convert.ToDouble(cNode.GetElementsByTagName("vProd")(0).InnerText, Globalization.CultureInfo.InvariantCulture).ToString("###,###,##0.00"), Font7, Brushes.Black, New PdfSharp.Drawing.XRect(170, xlinha, 40, 7), PdfSharp.Drawing.XStringFormats.TopLeft)

                ' The break comes right after the xlimite-th item on a page; NovaPagina sets the
                ' cursor to -8, so the next item's first row lands at -1.
                If xConta = xlimite Then
                    NovaPagina()
                End If

            Next

            xlinha += 10
            Gra_Saida.DrawLine(pen, 6, xlinha, 210, xlinha)

            Listanode = element.GetElementsByTagName("ICMSTot")
            ' xConta is reused here as a space threshold for the totals block, 48 plus 10 per
            ' tPag element; with two payments the block must have 68 points left or a new page
            ' starts.
            xConta = 48 + 10 * element.GetElementsByTagName("tPag").Count
            ' page.Height is in points, so this difference is the space left below the cursor on
            ' the current page.
            If CInt(page.Height) - xlinha < xConta Then
                NovaPagina()
                xlinha = 0
            End If
            xlinha += 2 'xlinha do ICMTOT
            For Each node1 As XmlNode In Listanode
                cNode = node1
                ' Four rows 9 points apart show vProd, vOutro, vDesc and vNF, with amounts
                ' right-aligned to x 210.
                NaEsquerda.DrawString("Valor total R$", Font7, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 100, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                NaDireita.DrawString(Convert.ToDouble(cNode.GetElementsByTagName("vProd")(0).InnerText, Globalization.CultureInfo.InvariantCulture).ToString("###,###,##0.00"), Font7, Brushes.Black, New PdfSharp.Drawing.XRect(170, xlinha, 40, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                xlinha += 9
                NaEsquerda.DrawString("Outros Valores R$", Font7, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 100, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                NaDireita.DrawString(Convert.ToDouble(cNode.GetElementsByTagName("vOutro")(0).InnerText, Globalization.CultureInfo.InvariantCulture).ToString("###,###,##0.00"), Font7, Brushes.Black, New PdfSharp.Drawing.XRect(170, xlinha, 40, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                xlinha += 9
                NaEsquerda.DrawString("Desconto R$", Font7, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 100, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                NaDireita.DrawString(Convert.ToDouble(cNode.GetElementsByTagName("vDesc")(0).InnerText, Globalization.CultureInfo.InvariantCulture).ToString("###,###,##0.00"), Font7, Brushes.Black, New PdfSharp.Drawing.XRect(170, xlinha, 40, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                xlinha += 9
                NaEsquerda.DrawString("Valor a pagar R$", Font7, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 100, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                NaDireita.DrawString(Convert.ToDouble(cNode.GetElementsByTagName("vNF")(0).InnerText, Globalization.CultureInfo.InvariantCulture).ToString("###,###,##0.00"), Font7, Brushes.Black, New PdfSharp.Drawing.XRect(170, xlinha, 40, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
            Next
            xlinha += 11
            NaEsquerda.DrawString("Forma de pagamento", Font7, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 100, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
            NaDireita.DrawString("Valores Pagos R$", Font7, Brushes.Black, New PdfSharp.Drawing.XRect(110, xlinha, 100, 8), PdfSharp.Drawing.XStringFormats.TopLeft)

            Listanode = element.GetElementsByTagName("pag")
            For Each node1 As XmlNode In Listanode
                cNode = node1
                xlinha += 10
                ' FormaPgto takes an Integer while tPag is text, so Visual Basic converts it
                ' implicitly: "03" becomes 3 and prints "Cartão de crédito", while non-numeric
                ' text throws InvalidCastException.
                NaEsquerda.DrawString(FormaPgto(cNode.GetElementsByTagName("tPag")(0).InnerText), Font7, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 100, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                NaDireita.DrawString(Convert.ToDouble(cNode.GetElementsByTagName("vPag")(0).InnerText, Globalization.CultureInfo.InvariantCulture).ToString("###,###,##0.00"), Font7, Brushes.Black, New PdfSharp.Drawing.XRect(170, xlinha, 40, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
            Next
            ' The access-key lines, QR code and protocol need about 205 points; with less room
            ' left they start on a new page.
            If CInt(page.Height) - xlinha < 205 Then NovaPagina()

            Dim Url As String = ""

            ' The last infNFeSupl wins. UrlQRCode is the text the QR code encodes, and Url stays
            ' empty when urlChave is not a direct child, in which case an empty line is still
            ' drawn.
            Listanode = doc.GetElementsByTagName("infNFeSupl")
            For Each node1 As XmlNode In Listanode
                cNode = node1
                UrlQRCode = cNode.GetElementsByTagName("qrCode")(0).InnerText
                If cNode.Item("urlChave") IsNot Nothing Then Url = cNode.GetElementsByTagName("urlChave")(0).InnerText
            Next

            Listanode = doc.GetElementsByTagName("ide")
            For Each node1 As XmlNode In Listanode
                cNode = node1
                xlinha += 12
                NoCentro.DrawString("Consulte pela chave de acesso em:", Font7, Brushes.Black, New PdfSharp.Drawing.XRect(0, xlinha, 210, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                xlinha += 11
                Msg = Url
                NoCentro.DrawString(Msg, Font5, Brushes.Black, New PdfSharp.Drawing.XRect(0, xlinha, 210, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                ' Mid is 1-based, so starting at 4 drops the first three characters of Id; a
                ' 44-digit key then prints as eleven groups of four, each followed by a space.
                Msg = Mid(element.Attributes("Id").InnerText, 4, 100)
                Dim NewChav As String = ""
                Dim Quant As Integer = 0
                For a As Short = 0 To Msg.Length - 1
                    Quant += 1
                    NewChav += Msg.Substring(a, 1)
                    If Quant = 4 Then
                        Quant = 0
                        NewChav += " "
                    End If
                Next
                xlinha += 11
                NoCentro.DrawString(NewChav, Font7, Brushes.Black, New PdfSharp.Drawing.XRect(0, xlinha, 210, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                ' In dhEmi's yyyy-MM-ddThh:mm:ss form, characters 12 to 19 are hh:mm:ss; the date
                ' part is printed separately through CDate and "dd/MM/yyyy".
                Msg = Mid(cNode.GetElementsByTagName("dhEmi")(0).InnerText, 12, 8)
                Msg = "NFCe nº " & cNode.GetElementsByTagName("nNF")(0).InnerText.PadLeft(9, "0") & "    Série" & cNode.GetElementsByTagName("serie")(0).InnerText.PadLeft(3, "0") & "    " & Format(CDate(cNode.GetElementsByTagName("dhEmi")(0).InnerText), "dd/MM/yyyy") & "    " & Msg
                xlinha += 10
                NoCentro.DrawString(Msg, Font7, Brushes.Black, New PdfSharp.Drawing.XRect(0, xlinha, 210, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                ' nNF is zero-padded to nine digits, so nNF 123 gives NFCe-000000123.PDF; with
                ' several ide elements, the last one names the file.
                NomeArquivo = "NFCe-" & cNode.GetElementsByTagName("nNF")(0).InnerText.PadLeft(9, "0") & ".PDF"
            Next
        Next

        Listanode = doc.GetElementsByTagName("infNFeSupl")

        ' The QR code uses error correction H and 5-pixel modules with a two-module quiet zone. It
        ' goes to a temporary PNG, which is reloaded as an image for PdfSharp.
        Dim xEncoder As New Gma.QrCodeNet.Encoding.QrEncoder(ErrorCorrectionLevel.H)
        Dim xQrCode As Gma.QrCodeNet.Encoding.QrCode = xEncoder.Encode(UrlQRCode)
        Dim xRenderer As New Gma.QrCodeNet.Encoding.Windows.Render.GraphicsRenderer(New Gma.QrCodeNet.Encoding.Windows.Render.FixedModuleSize(5, Gma.QrCodeNet.Encoding.Windows.Render.QuietZoneModules.Two), Brushes.Black, Brushes.White)
        Dim f As FileStream

        ' cNode here is whatever the last loop assigned, the ide node in normal flow, so nNF comes
        ' from it; the same expression builds the temp path three times and must match each time.
        f = New FileStream(Path.GetTempPath & "QRCODE" & cNode.GetElementsByTagName("nNF")(0).InnerText & ".png", FileMode.Create)
        xRenderer.WriteToStream(xQrCode.Matrix, ImageFormat.Png, f)
        f.Close()
        f.Dispose()
        f = Nothing

        xEncoder = Nothing
        xRenderer = Nothing

        xlinha += 10
        ' Using disposes the image before File.Delete runs, so the file is no longer held open
        ' when it is removed.
        Using ImgQRCode = Funcoes.CarregaImage(Path.GetTempPath & "QRCODE" & cNode.GetElementsByTagName("nNF")(0).InnerText & ".png", "Local")
            ' The QR code is drawn 130 points square, spanning x 40 to 170.
            Gra_Saida.DrawImage(ImgQRCode, 40, xlinha, 130, 130)
        End Using
        File.Delete(Path.GetTempPath & "QRCODE" & cNode.GetElementsByTagName("nNF")(0).InnerText & ".png")
        ' After this 120 plus the protocol loop's 12, the first protocol line sits 132 points
        ' below the top of the QR code, just past its 130-point height.
        xlinha += 120

        Dim ListaProt As XmlNodeList = doc.GetElementsByTagName("protNFe")
        For Each node1 As XmlNode In ListaProt
            Dim element As XmlElement = node1
            Listanode = element.GetElementsByTagName("infProt")
            For Each node2 As XmlNode In Listanode
                cNode = node2
                xlinha += 12
                ' Without a direct nProt child, only the authorization date line is drawn, at the
                ' cursor reached by the 12-point step.
                If node2.Item("nProt") IsNot Nothing Then
                    NaEsquerda.DrawString("Protocolo de Autorização:" & cNode.GetElementsByTagName("nProt")(0).InnerText, Font8, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 210, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
                    xlinha += 11
                End If

                ' The same character slice as for dhEmi: the eight characters after "T" give
                ' hh:mm:ss.
                Msg = Mid(cNode.GetElementsByTagName("dhRecbto")(0).InnerText, 12, 8)
                Msg = "Data de autorização: " & Format(CDate(cNode.GetElementsByTagName("dhRecbto")(0).InnerText), "dd/MM/yyyy") & "    " & Msg
                NaEsquerda.DrawString(Msg, Font8, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 210, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
            Next node2

        Next

        Listanode = doc.GetElementsByTagName("infAdic")
        For Each node1 As XmlNode In Listanode
            cNode = node1
            ' When several infAdic elements carry infCpl, the last one is kept.
            If cNode.Item("infCpl") IsNot Nothing Then MsgAdC = cNode.GetElementsByTagName("infCpl")(0).InnerText
        Next

        Msg = ""
        Listanode = doc.GetElementsByTagName("obsCont")
        For Each node1 As XmlNode In Listanode
            cNode = node1
            ' Entries are joined with a carriage return so the formatter starts each on its own
            ' line: "A" and "B" become "A", Cr, "B".
            Msg += IIf(Msg = "", "", ControlChars.Cr) & cNode.GetElementsByTagName("xTexto")(0).InnerText
        Next

        If Not Msg.Trim = "" Then
            xlinha += 12
            NaEsquerda.DrawString("Lei federal 12.741/12", Font8, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 210, 8), PdfSharp.Drawing.XStringFormats.TopLeft)
            xlinha += 10
            ' The box height is the larger of the character count and 12 points per entry, while
            ' the cursor advances only 12 per entry: two entries totalling 90 characters get a
            ' 90-point box and a 24-point advance.
            NaEsquerda.DrawString(Msg, Font8, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 210, Math.Max(Msg.Length, Listanode.Count * 12)), PdfSharp.Drawing.XStringFormats.TopLeft)
            xlinha += Listanode.Count * 12
        Else
            xlinha += 12
        End If

        ' The observation box height equals MsgAdC's character count in points; it is the last
        ' thing drawn before saving.
        If Not MsgAdC.Trim = "" Then NaEsquerda.DrawString("Obs.: " & MsgAdC, Font8, Brushes.Black, New PdfSharp.Drawing.XRect(6, xlinha, 210, MsgAdC.Length), PdfSharp.Drawing.XStringFormats.TopLeft)
        ' Grava em disco
        Doc_VisualizarDanfe.Save(GravarPDFem & NomeArquivo)

        ' Finaliza PDF
        page.Close()
        Gra_Saida.Dispose()
        Doc_VisualizarDanfe.Close()
        Doc_VisualizarDanfe.Dispose()
        doc.RemoveAll()
        ' Releasing the XML document here is what makes a later GeraPDF call on this instance fail
        ' at doc.Load.
        doc = Nothing
        Funcoes = Nothing

        ' Process.Start with a file path opens the PDF in the shell's associated viewer.
        ' GravarPDFem is concatenated directly with the file name, so it needs a trailing path
        ' separator to place the file inside that folder.
        If MostraPDF Then Process.Start(GravarPDFem & NomeArquivo)
        If Imprime Then ImprimeNFCe(GravarPDFem & NomeArquivo)

    End Sub

    ''' <summary>
    ''' Uses the shell PrintTo verb of the PDF's associated application, passing the default
    ''' printer's name in quotes. It waits 1.5 s, then polls in 50 ms sleeps while a 300 budget
    ''' drops by 10 each time, which gives 30 polls, about 1.5 s more. A process still running after
    ''' roughly 3 s is killed, followed by a 200 ms pause.
    ''' </summary>
    Private Sub ImprimeNFCe(ByRef NomeFile As String)
        Dim MyProcesso As New System.Diagnostics.Process
        Dim Impressora As String = New PrinterSettings().PrinterName
        Dim TempoEspera As Int32 = 300
        MyProcesso.EnableRaisingEvents = True
        MyProcesso.StartInfo.FileName = NomeFile
        MyProcesso.StartInfo.Arguments = Chr(34) & Impressora & Chr(34)
        MyProcesso.StartInfo.Verb = "PrintTo"
        MyProcesso.StartInfo.UseShellExecute = True
        MyProcesso.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        MyProcesso.StartInfo.CreateNoWindow = False
        If MyProcesso.Start() Then
            MyProcesso.WaitForExit(1500)
            While TempoEspera > 0 AndAlso Not MyProcesso.HasExited
                Thread.Sleep(50)
                TempoEspera -= 10
            End While
            If Not MyProcesso.HasExited Then
                MyProcesso.Kill()
                Thread.Sleep(200)
            End If
        End If

        MyProcesso.Close()
        MyProcesso.Dispose()
        MyProcesso = Nothing
        Impressora = Nothing
    End Sub

    ''' <summary>
    ''' Maps tPag codes to labels: 1–5 and 10–13 have their own text, and any other value prints
    ''' "Outros".
    ''' </summary>
    Private Function FormaPgto(ByRef Val As Integer) As String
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
    ''' Starts a fresh page 220 points wide, leaving its height at the document default. It rebinds
    ''' Gra_Saida and rebuilds all three formatters, because they hold the previous page's graphics.
    ''' It then resets the cursor to -8 and the item counters to 0 and 53.
    ''' </summary>
    Private Sub NovaPagina()
        page = Doc_VisualizarDanfe.AddPage()
        Gra_Saida = PdfSharp.Drawing.XGraphics.FromPdfPage(page)
        page.Width = 220
        NoCentro = New PdfSharp.Drawing.Layout.XTextFormatter(Gra_Saida)
        NoCentro.Alignment = PdfSharp.Drawing.Layout.XParagraphAlignment.Center

        NaEsquerda = New PdfSharp.Drawing.Layout.XTextFormatter(Gra_Saida)
        NaEsquerda.Alignment = PdfSharp.Drawing.Layout.XParagraphAlignment.Left

        NaDireita = New PdfSharp.Drawing.Layout.XTextFormatter(Gra_Saida)
        NaDireita.Alignment = PdfSharp.Drawing.Layout.XParagraphAlignment.Right

        xlinha = -8
        xConta = 0
        xlimite = 53
    End Sub
End Class
