' Lays out and draws a one-NF-e DANFE with PDFsharp from the values the caller puts into the
' public properties and the two lists, then saves it and may open or print it. VisualizarImpressao
' calls Desenha. Desenha first measures every item to split the items into pages, then draws each
' page. Page one gets the stub, the header, recipient, installments, taxes, carrier, items, ISSQN
' and additional data; later pages get the header or a title line, then their items. All the
' section and helper methods draw through the shared field Gra and read Folha and TotalFolhas, so
' they only work while Desenha runs. The fixed offsets in TopoItensPrimeira and TopoItensSeguinte
' must stay equal to the heights the section methods return.
Imports System.IO
Imports System.Threading
Imports PdfSharp
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports PdfSharp.Drawing.Layout

''' <summary>
''' Draws the DANFE (A4 portrait) of one NF-e from the values TELVARIX_DANFE.GeraDanfe reads from
''' the authorized XML: receipt stub, issuer, DANFE box with the access-key barcode, recipient,
''' installments, tax totals, carrier, products over as many pages as they need, ISSQN and
''' additional data. VisualizarImpressao saves it as PDF and, as Configuracao says, opens it
''' through the shell and/or sends copies to the printer with the shell's "PrintTo" verb.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class TELVARIX_DANFE_IMPRIME

#Region "Dados"
    Public Class DDataeHora
        Public Property DATA_EMISSAO As String = ""
        Public Property DATA_ENTRADA_SAIDA As String = ""
        Public Property HORA_ENTRADA_SAIDA As String = ""
    End Class

    Public Class DEmitente
        Public Property NOME As String = ""
        Public Property FANTASIA As String = ""
        Public Property ENDERECO_COMPLETO As String = ""
        Public Property CPL As String = ""
        Public Property BAIRRO As String = ""
        Public Property MUNICIPIO As String = ""
        Public Property UF As String = ""
        Public Property CEP As String = ""
        Public Property TELEFONE As String = ""
        Public Property CNPJ As String = ""
        Public Property IE As String = ""
        Public Property IESUBS As String = ""
        Public Property IM As String = ""
        Public Property CRT As String = ""
    End Class

    Public Class DDestinatario
        Public Property NOME As String = ""
        Public Property CNPJ As String = ""
        Public Property ENDERECO As String = ""
        Public Property BAIRRO As String = ""
        Public Property CEP As String = ""
        Public Property MUNICIPIO As String = ""
        Public Property UF As String = ""
        Public Property TELEFONE As String = ""
        Public Property IE As String = ""
    End Class

    Public Class DTransportadora
        Public Property NOME As String = ""
        Public Property TIPO_PAGAMENTO As String = ""
        Public Property CODIGO_ANTT As String = ""
        Public Property PLACA_VEICULO As String = ""
        Public Property UF_PLACA As String = ""
        Public Property CNPJ As String = ""
        Public Property ENDERECO As String = ""
        Public Property MUNICIPIO As String = ""
        Public Property UF As String = ""
        Public Property IE As String = ""
        Public Property CEP As String = ""
        Public Property QUANTIDADE As String = ""
        Public Property ESPECIE As String = ""
        Public Property MARCA As String = ""
        Public Property NUMERO As String = ""
        Public Property PESOBRUTO As String = ""
        Public Property PESOLIQUIDO As String = ""
    End Class

    Public Class DValores
        Public Property BASE_CALCULO_ICMS As String = ""
        Public Property VALOR_ICMS As String = ""
        Public Property BASE_CALCULO_ICMS_SUBS As String = ""
        Public Property VALOR_ICMS_SUBS As String = ""
        Public Property VALOR_IMPORTO_IMPORTACAO As String = ""
        Public Property VALOR_PIS As String = ""
        Public Property VALOR_TOTAL_PRODUTOS As String = ""
        Public Property VALOR_FRETE As String = ""
        Public Property VALOR_SEGURO As String = ""
        Public Property DESCONTO As String = ""
        Public Property OUTRAS_DESPESAS As String = ""
        Public Property VALOR_IPI As String = ""
        Public Property VALOR_IPI_Devol As String = ""
        Public Property VALOR_COFINS As String = ""
        Public Property VALOR_TOTAL_NOTA As String = ""
    End Class

    Public Class DNotaSerie
        Public Property numero As String = ""
        Public Property Serie As String = ""
    End Class

    ''' <summary>LINHA1 is infCpl, LINHA2 to LINHA6 the obsCont lines, LINHA7 infAdFisco.</summary>
    Public Class DINFOCOMPLEMENTAR
        Public Property LINHA1 As String = ""
        Public Property LINHA2 As String = ""
        Public Property LINHA3 As String = ""
        Public Property LINHA4 As String = ""
        Public Property LINHA5 As String = ""
        Public Property LINHA6 As String = ""
        Public Property LINHA7 As String = ""
    End Class

    Public Class DISSQN
        Public Property VALOR_TOTAL_SERVICOS As String = ""
        Public Property BASE_CALCULO_ISSQN As String = ""
        Public Property VALOR_ISSQN As String = ""
    End Class

    ''' <summary>
    ''' GravaPDF opens the saved PDF, Gravarem is the folder it is saved in (the temporary folder
    ''' when blank), ImprimirDireto prints it. Logo is an image file; Propaganda, Site and Email go
    ''' to the foot of each page; CodigoBarraCanhoto puts the key's barcode on the receipt stub.
    ''' </summary>
    Public Class Configuracao
        Public Property Logo As String = ""
        ''' <summary>
        ''' The PDF is saved whatever this says; GravaPDF only decides whether it is then opened.
        ''' </summary>
        Public Property GravaPDF As Boolean
        Public Property Gravarem As String = ""
        Public Property ImprimirDireto As Boolean
        Public Property Propaganda As String = ""
        Public Property Site As String = ""
        Public Property Email As String = ""
        Public Property CodigoBarraCanhoto As Boolean
    End Class
#End Region

    ''' <summary>
    ''' Printed in the header, with a note appended when FinalidadeEmissao is 2, 3 or 4.
    ''' </summary>
    Public Property NaturezaOperacao As String = ""
    ''' <summary>tpNF: 0 entrada, 1 saída.</summary>
    Public Property TipoNotaFiscal As String = ""
    ''' <summary>tpAmb: 2 (homologação) prints "SEM VALOR FISCAL".</summary>
    Public Property Ambiente As String = ""
    ''' <summary>
    ''' Any value other than blank or "1" adds the contingency note, with Cont_data, above the
    ''' authenticity text.
    ''' </summary>
    Public Property TipoEmissao As String = ""
    Public Property FinalidadeEmissao As String = ""
    Public Property Cont_data As String = ""
    ''' <summary>
    ''' When not blank, this adds a line "Contingência desde &lt;Cont_data&gt;:
    ''' &lt;justification&gt;" to the additional data on page one.
    ''' </summary>
    Public Property Cont_Just As String = ""
    Public Property Data_Hora As New DDataeHora
    Public Property Identificacao_Emitente As New DEmitente
    Public Property Identificacao_Destinatario As New DDestinatario
    Public Property Identificacao_Transportadora As New DTransportadora
    Public Property NFSerie As New DNotaSerie
    Public Property Valores_Nota As New DValores
    Public Property Valores_ISSQN As New DISSQN
    Public Property InformacoesComplementares As New DINFOCOMPLEMENTAR
    Public Property ProtocoloAutorizacao As String = ""
    Public Property S_ConfiguracaoNFE As New Configuracao
    ''' <summary>
    ''' The caller fills this list, and its order is the print order; Desenha and Itens refer to the
    ''' items by their index in it.
    ''' </summary>
    Public ReadOnly Property AddProdutosDanfe As New List(Of ProdutoDanfe)
    ''' <summary>
    ''' An empty list drops the installments section, both from the drawing and from the item-start
    ''' sum.
    ''' </summary>
    Public ReadOnly Property AddDupl As New List(Of Duplicata)

    ''' <summary>Full name of the PDF saved by VisualizarImpressao.</summary>
    Public ReadOnly Property ArquivoPDF As String

    ''' <summary>
    ''' The trimmed key names the PDF, titles it, feeds the barcodes and the grouped key; when
    ''' blank, no barcode is drawn.
    ''' </summary>
    Private ReadOnly Chave As String
    Private ReadOnly SeparaItens As Boolean
    ''' <summary>
    ''' A Byte, so at most 255 copies; 0 sends nothing to the printer.
    ''' </summary>
    Private ReadOnly QuantVia As Byte
    Private ReadOnly ImprimeCabecalho As Boolean
    ''' <summary>
    ''' In ImprimePDF each 50 ms sleep takes 10 off this, so 300 allows 30 sleeps, 1.5 s, after the
    ''' first 1.5 s wait.
    ''' </summary>
    Private ReadOnly TempoCadaImpressao As Integer
    Private ReadOnly NomeImpressora As String

    ' A4 in points, with the frame from X0 to X1.
    Private Const X0 As Double = 15, X1 As Double = 580, LARGURA_UTIL As Double = X1 - X0
    ''' <summary>
    ''' Items on page one stop at 703, leaving ISSQN (2 + 9 + 21 points, down to 735) and the
    ''' additional data down to 815; the foot line sits just below 815.
    ''' </summary>
    Private Const TOPO As Double = 15, FIM_PAGINA As Double = 815, FIM_PRIMEIRA As Double = 703
    ''' <summary>
    ''' Each wrapped line of an item takes 7.5 points, with the 6-point item font.
    ''' </summary>
    Private Const ALT_LINHA_ITEM As Double = 7.5

    Private ReadOnly FonteRotulo As XFont
    Private ReadOnly FonteValor As XFont
    Private ReadOnly FonteValorN As XFont
    Private ReadOnly FonteItem As XFont
    Private ReadOnly FonteTitulo As XFont
    Private ReadOnly FonteGrande As XFont
    Private ReadOnly FonteMarca As XFont
    Private ReadOnly Caneta As New XPen(XColors.Black, 0.5)

    ''' <summary>
    ''' Gra is first a measuring context, then the graphics of each page in turn, and it is disposed
    ''' after each use.
    ''' </summary>
    Private Gra As XGraphics
    ''' <summary>
    ''' Desenha uses this field as its page loop variable, so Cabecalho and Rodape read the page
    ''' being drawn.
    ''' </summary>
    Private Folha As Integer
    Private TotalFolhas As Integer

    ''' <summary>
    ''' cChave is the 44-digit access key. bSeparaItens draws a line between items, iQuantVia is
    ''' the number of printed copies, bImprimeCabecalho repeats the issuer/DANFE header on the
    ''' following pages, lTempo is how long each print may take (tenths of the wait, as the other
    ''' printed documents count it) and sImpressora the printer (blank: the default one).
    ''' </summary>
    Public Sub New(ByVal cChave As String, ByVal bSeparaItens As Boolean, ByVal iQuantVia As Byte, ByVal bImprimeCabecalho As Boolean, ByVal lTempo As Integer, ByVal sImpressora As String)
        FontesPDF.Registra()
        ' Nothing becomes blank, so the string work below never meets a null key.
        Chave = If(cChave, "").Trim()
        SeparaItens = bSeparaItens
        QuantVia = iQuantVia
        ImprimeCabecalho = bImprimeCabecalho
        TempoCadaImpressao = lTempo
        NomeImpressora = If(sImpressora, "")
        FonteRotulo = New XFont("Arial", 5, XFontStyle.Regular)
        FonteValor = New XFont("Arial", 7.5, XFontStyle.Regular)
        FonteValorN = New XFont("Arial", 7.5, XFontStyle.Bold)
        FonteItem = New XFont("Arial", 6, XFontStyle.Regular)
        FonteTitulo = New XFont("Arial", 7, XFontStyle.Bold)
        FonteGrande = New XFont("Arial", 12, XFontStyle.Bold)
        FonteMarca = New XFont("Arial", 40, XFontStyle.Bold)
    End Sub

    ''' <summary>
    ''' Draws the DANFE, saves it as NFe[key].PDF in Configuracao.Gravarem, then shows and/or prints
    ''' it as Configuracao says.
    ''' </summary>
    Public Sub VisualizarImpressao()
        Dim Pasta As String = If(S_ConfiguracaoNFE.Gravarem, "").Trim()
        ' A blank folder falls back to the temporary folder, so a PDF is always written somewhere.
        If Pasta = "" Then Pasta = Path.GetTempPath()
        ' The name is "NFe" plus the key plus ".PDF", and an earlier file with the same name is
        ' overwritten by Save.
        _ArquivoPDF = Path.Combine(Pasta, "NFe" & Chave & ".PDF")

        Dim Documento As New PdfDocument
        Documento.Info.Title = "DANFE " & Chave
        Desenha(Documento)
        Documento.Save(_ArquivoPDF)
        Documento.Close()
        Documento.Dispose()

        ' Process.Start with a file name opens it in whatever program the shell has for PDF files.
        If S_ConfiguracaoNFE.GravaPDF Then Process.Start(_ArquivoPDF)
        ' Printing starts only after the document is saved and closed, so the printing program
        ' reads the whole file.
        If S_ConfiguracaoNFE.ImprimirDireto Then ImprimePDF(_ArquivoPDF)
    End Sub

#Region "Desenho"
    Private Sub Desenha(ByVal Documento As PdfDocument)
        ' The items are laid out first so every page can say "FOLHA n/N".
        Dim Medida As XGraphics = XGraphics.CreateMeasureContext(New XSize(595, 842), XGraphicsUnit.Point, XPageDirection.Downwards)
        ' Gra must point at the context before AlturaItem runs, because Quebra measures through
        ' Gra.
        Gra = Medida
        Dim Alturas As New List(Of Double)
        For Each Produto As ProdutoDanfe In AddProdutosDanfe
            Alturas.Add(AlturaItem(Produto))
        Next
        ' With no installments: 15 + 50 + 8 + 122 + 2 + 66 = 263, plus 9 + 40 + 9 + 60 + 9 + 14 =
        ' 404. That leaves 299 points of items on page one, 31 one-line items of 9.5 points each.
        Dim InicioItens As Double = TopoItensPrimeira()
        Dim Paginas As New List(Of List(Of Integer))
        Dim Atual As New List(Of Integer)
        Dim Y As Double = InicioItens
        Dim Limite As Double = FIM_PRIMEIRA
        For i As Integer = 0 To Alturas.Count - 1
            ' The check on Atual.Count puts an item taller than a whole page alone on its page,
            ' overflowing the limit, instead of leaving an empty page.
            If Y + Alturas(i) > Limite AndAlso Atual.Count > 0 Then
                Paginas.Add(Atual)
                Atual = New List(Of Integer)
                Y = TopoItensSeguinte()
                Limite = FIM_PAGINA
            End If
            Atual.Add(i)
            Y += Alturas(i)
        Next
        ' The last list is always added, so a note with no items still gets one page with an empty
        ' table.
        Paginas.Add(Atual)
        Medida.Dispose()

        TotalFolhas = Paginas.Count
        For Folha = 1 To TotalFolhas
            Dim Pagina As PdfPage = Documento.AddPage()
            Pagina.Size = PageSize.A4
            Pagina.Orientation = PageOrientation.Portrait
            Gra = XGraphics.FromPdfPage(Pagina)
            ' The watermark is drawn first, so everything drawn afterwards lies on top of it.
            If Ambiente = "2" Then MarcaDagua("SEM VALOR FISCAL", 430)
            If Folha = 1 Then
                Dim y1 As Double = Canhoto(TOPO)
                ' The 8 points after the stub's 50 leave room for the dashed cut line at stub top
                ' + 54.
                y1 = Cabecalho(y1 + 8)
                y1 = Destinatario(y1 + 2)
                y1 = Faturas(y1)
                y1 = Impostos(y1)
                y1 = Transportador(y1)
                Itens(y1, Paginas(0), Alturas, FIM_PRIMEIRA)
                ' ISSQN starts at 705 and returns 735, so the additional data takes 744 to 815, 71
                ' points high.
                Rodape(ISSQN(FIM_PRIMEIRA + 2))
            Else
                Dim y1 As Double = TOPO
                If ImprimeCabecalho Then
                    ' Cabecalho returns its top + 122; with the 2-point gap this is the TOPO + 122
                    ' + 2 that TopoItensSeguinte assumes.
                    y1 = Cabecalho(TOPO) + 2
                Else
                    ' Without the repeated header, a single title line still carries the number,
                    ' series and page count.
                    Texto("DANFE - NF-e Nº " & NFSerie.numero & "  SÉRIE " & NFSerie.Serie & "  FOLHA " & Folha & "/" & TotalFolhas, FonteTitulo, X0, y1, LARGURA_UTIL, 9, XParagraphAlignment.Center)
                    y1 += 12
                End If
                ' Page n draws the index list at position n - 1, with the full-page limit of 815.
                Itens(y1, Paginas(Folha - 1), Alturas, FIM_PAGINA)
                Rodape(FIM_PAGINA)
            End If
            Gra.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Each term is one section's height: stub 50, gap 8, header 122, gap 2, recipient 66, taxes 9
    ''' + 40, carrier 9 + 60, table title 9 and column heads 14.
    ''' </summary>
    Private Function TopoItensPrimeira() As Double
        Dim Y As Double = TOPO + 50 + 8 + 122 + 2 + 66
        ' Six installments fit in a row, so 7 installments take Ceiling(7/6) = 2 rows: 9 + 48
        ' points.
        If AddDupl.Count > 0 Then Y += 9 + 24 * Math.Ceiling(AddDupl.Count / 6.0)
        Return Y + 9 + 40 + 9 + 60 + 9 + 14
    End Function

    ''' <summary>
    ''' With the header repeated, items start at 15 + 124 + 23 = 162; without it, at 15 + 12 + 23 =
    ''' 50.
    ''' </summary>
    Private Function TopoItensSeguinte() As Double
        Return If(ImprimeCabecalho, TOPO + 122 + 2, TOPO + 12) + 9 + 14
    End Function

    ''' <summary>Receipt stub with the issuer, the recipient and the note number.</summary>
    Private Function Canhoto(ByVal Y As Double) As Double
        Dim d As DDestinatario = Identificacao_Destinatario
        ' 565 - 110 = 455 points for the text and the signature cells; the number box takes the
        ' 110 on the right.
        Dim Larg As Double = LARGURA_UTIL - 110
        Gra.DrawRectangle(Caneta, X0, Y, Larg, 25)
        Texto("RECEBEMOS DE " & Identificacao_Emitente.NOME & " OS PRODUTOS E/OU SERVIÇOS CONSTANTES DA NOTA FISCAL ELETRÔNICA INDICADA AO LADO. EMISSÃO: " &
              Data_Hora.DATA_EMISSAO & "  VALOR TOTAL: R$ " & Valores_Nota.VALOR_TOTAL_NOTA & "  DESTINATÁRIO: " & d.NOME & " - " & d.ENDERECO & " " & d.BAIRRO & " " & d.MUNICIPIO & "-" & d.UF,
              FonteItem, X0 + 2, Y + 2, Larg - 4, 22, XParagraphAlignment.Left)
        Campo(X0, Y + 25, 110, 25, "DATA DE RECEBIMENTO", "")
        If S_ConfiguracaoNFE.CodigoBarraCanhoto Then
            ' With the barcode, the signature cell shrinks to 455 - 110 - 150 = 195 points so a
            ' 150-point barcode cell fits at the right.
            Campo(X0 + 110, Y + 25, Larg - 110 - 150, 25, "IDENTIFICAÇÃO E ASSINATURA DO RECEBEDOR", "")
            Gra.DrawRectangle(Caneta, X0 + Larg - 150, Y + 25, 150, 25)
            CodigoBarras(X0 + Larg - 146, Y + 28, 142, 19)
        Else
            Campo(X0 + 110, Y + 25, Larg - 110, 25, "IDENTIFICAÇÃO E ASSINATURA DO RECEBEDOR", "")
        End If
        Gra.DrawRectangle(Caneta, X0 + Larg, Y, 110, 50)
        Texto("NF-e", FonteGrande, X0 + Larg, Y + 4, 110, 14, XParagraphAlignment.Center)
        Texto("Nº " & NFSerie.numero, FonteValorN, X0 + Larg, Y + 22, 110, 10, XParagraphAlignment.Center)
        Texto("SÉRIE " & NFSerie.Serie, FonteValorN, X0 + Larg, Y + 33, 110, 10, XParagraphAlignment.Center)
        ' Cut line.
        Dim Tracejado As New XPen(XColors.Black, 0.5)
        Tracejado.DashStyle = XDashStyle.Dash
        ' The cut line at Y + 54 falls inside the 8-point gap that Desenha leaves before the
        ' header.
        Gra.DrawLine(Tracejado, X0, Y + 54, X1, Y + 54)
        Return Y + 50
    End Function

    ''' <summary>Issuer, DANFE box with number and page, barcode and access key, nature, protocol, IE and CNPJ.</summary>
    Private Function Cabecalho(ByVal Y As Double) As Double
        Dim e As DEmitente = Identificacao_Emitente
        ' Issuer
        Gra.DrawRectangle(Caneta, X0, Y, 240, 80)
        Dim xTexto As Double = X0 + 4
        ' The logo is drawn only when the file exists, and the issuer's text then starts at X0 +
        ' 68 instead of X0 + 4, narrowing it.
        If Trim(S_ConfiguracaoNFE.Logo) <> "" AndAlso File.Exists(S_ConfiguracaoNFE.Logo) Then
            Dim Logo As XImage = XImage.FromFile(S_ConfiguracaoNFE.Logo)
            Gra.DrawImage(Logo, X0 + 4, Y + 12, 60, 60)
            xTexto = X0 + 68
        End If
        Texto("IDENTIFICAÇÃO DO EMITENTE", FonteRotulo, X0 + 2, Y + 1, 236, 6, XParagraphAlignment.Left)
        Texto(e.NOME, New XFont("Arial", 9, XFontStyle.Bold), xTexto, Y + 9, X0 + 236 - xTexto, 22, XParagraphAlignment.Center)
        Texto(e.ENDERECO_COMPLETO & vbLf & e.BAIRRO & " - " & e.CEP & vbLf & e.MUNICIPIO & " - " & e.UF & vbLf & "Fone: " & e.TELEFONE,
              FonteValor, xTexto, Y + 33, X0 + 236 - xTexto, 45, XParagraphAlignment.Center)

        ' DANFE box
        Dim xD As Double = X0 + 240
        ' The DANFE box runs from 255 to 350, leaving 230 points, up to 580, for the barcode and
        ' the key.
        Gra.DrawRectangle(Caneta, xD, Y, 95, 80)
        Texto("DANFE", FonteGrande, xD, Y + 3, 95, 14, XParagraphAlignment.Center)
        Texto("DOCUMENTO AUXILIAR DA NOTA FISCAL ELETRÔNICA", FonteItem, xD + 4, Y + 17, 87, 14, XParagraphAlignment.Center)
        Texto("0 - ENTRADA" & vbLf & "1 - SAÍDA", FonteItem, xD + 8, Y + 33, 50, 14, XParagraphAlignment.Left)
        Gra.DrawRectangle(Caneta, xD + 66, Y + 33, 14, 13)
        Texto(TipoNotaFiscal, FonteValorN, xD + 66, Y + 35, 14, 10, XParagraphAlignment.Center)
        ' Folha and TotalFolhas come from Desenha, so every page's header shows its own "FOLHA
        ' n/N".
        Texto("Nº " & NFSerie.numero & vbLf & "SÉRIE " & NFSerie.Serie & vbLf & "FOLHA " & Folha & "/" & TotalFolhas, FonteValorN, xD, Y + 49, 95, 30, XParagraphAlignment.Center)

        ' Barcode and key
        Dim xC As Double = xD + 95
        Dim LargC As Double = X1 - xC
        Gra.DrawRectangle(Caneta, xC, Y, LargC, 38)
        CodigoBarras(xC + 8, Y + 4, LargC - 16, 30)
        Campo(xC, Y + 38, LargC, 18, "CHAVE DE ACESSO", ChaveFormatada(), XParagraphAlignment.Center, FonteValorN)
        Gra.DrawRectangle(Caneta, xC, Y + 56, LargC, 24)
        Dim Consulta As String = "Consulta de autenticidade no portal nacional da NF-e www.nfe.fazenda.gov.br/portal ou no site da Sefaz Autorizadora"
        If TipoEmissao <> "" AndAlso TipoEmissao <> "1" Then
            Consulta = "DANFE em contingência: emitida em " & Cont_data & ". " & Consulta
        End If
        Texto(Consulta, FonteItem, xC + 4, Y + 59, LargC - 8, 20, XParagraphAlignment.Center)

        ' Nature, protocol, registrations
        Dim y2 As Double = Y + 80
        Dim Natureza As String = NaturezaOperacao
        ' Any other value, including 1 and blank, leaves the nature as given.
        Select Case FinalidadeEmissao
            Case "2" : Natureza &= " (NF-e complementar)"
            Case "3" : Natureza &= " (NF-e de ajuste)"
            Case "4" : Natureza &= " (devolução de mercadoria)"
        End Select
        Campo(X0, y2, 335, 20, "NATUREZA DA OPERAÇÃO", Natureza)
        Campo(X0 + 335, y2, LARGURA_UTIL - 335, 20, "PROTOCOLO DE AUTORIZAÇÃO DE USO", ProtocoloAutorizacao, XParagraphAlignment.Center)
        y2 += 20
        ' 565 / 3 is about 188.3 points per registration cell.
        Dim Terco As Double = LARGURA_UTIL / 3
        Campo(X0, y2, Terco, 20, "INSCRIÇÃO ESTADUAL", e.IE)
        Campo(X0 + Terco, y2, Terco, 20, "INSC. ESTADUAL DO SUBST. TRIBUTÁRIO", e.IESUBS)
        Campo(X0 + 2 * Terco, y2, Terco, 20, "CNPJ / CPF", e.CNPJ)
        ' The cells end at y2 + 20, and the 2 extra points are part of the 122 counted in
        ' TopoItensPrimeira.
        Return y2 + 22
    End Function

    Private Function Destinatario(ByVal Y As Double) As Double
        Dim d As DDestinatario = Identificacao_Destinatario
        Titulo("DESTINATÁRIO / REMETENTE", Y)
        Y += 9
        ' Each row's widths add up to 565, for example 330 + 140 + 95, and the rows are 19 points
        ' apart, as Linha draws them.
        Linha(Y, {"NOME / RAZÃO SOCIAL", "CNPJ / CPF", "DATA DA EMISSÃO"}, {d.NOME, d.CNPJ, Data_Hora.DATA_EMISSAO}, {330, 140, 95})
        Linha(Y + 19, {"ENDEREÇO", "BAIRRO / DISTRITO", "CEP", "DATA DA SAÍDA/ENTRADA"}, {d.ENDERECO, d.BAIRRO, d.CEP, Data_Hora.DATA_ENTRADA_SAIDA}, {260, 140, 70, 95})
        Linha(Y + 38, {"MUNICÍPIO", "FONE / FAX", "UF", "INSCRIÇÃO ESTADUAL", "HORA DA SAÍDA/ENTRADA"}, {d.MUNICIPIO, d.TELEFONE, d.UF, d.IE, Data_Hora.HORA_ENTRADA_SAIDA}, {220, 100, 30, 120, 95})
        Return Y + 57
    End Function

    ''' <summary>Installments, six to a row.</summary>
    Private Function Faturas(ByVal Y As Double) As Double
        ' No installments: nothing is drawn and Y comes back unchanged, matching
        ' TopoItensPrimeira.
        If AddDupl.Count = 0 Then Return Y
        Titulo("FATURA / DUPLICATAS", Y)
        Y += 9
        Dim Larg As Double = LARGURA_UTIL / 6
        For i As Integer = 0 To AddDupl.Count - 1
            Dim x As Double = X0 + (i Mod 6) * Larg
            ' Index 7 goes to column 7 Mod 6 = 1 and row 7 \ 6 = 1, the second box of the second
            ' row.
            Dim yd As Double = Y + (i \ 6) * 24
            Gra.DrawRectangle(Caneta, x, yd, Larg, 24)
            Texto("Núm.: " & AddDupl(i).nDup & vbLf & "Venc.: " & AddDupl(i).dVenc & vbLf & "Valor: R$ " & AddDupl(i).vDup, FonteItem, x + 3, yd + 2, Larg - 6, 21, XParagraphAlignment.Left)
        Next
        Return Y + 24 * Math.Ceiling(AddDupl.Count / 6.0)
    End Function

    Private Function Impostos(ByVal Y As Double) As Double
        Dim v As DValores = Valores_Nota
        Titulo("CÁLCULO DO IMPOSTO", Y)
        Y += 9
        ' Without widths, the 8 cells share 565 points, 70.625 each; the second row's 7 cells get
        ' about 80.7 each.
        Linha(Y, {"BASE DE CÁLC. DO ICMS", "VALOR DO ICMS", "BASE DE CÁLC. ICMS S.T.", "VALOR DO ICMS SUBST.", "V. IMP. IMPORTAÇÃO", "V. IPI DEVOLVIDO", "VALOR DO PIS", "V. TOTAL PRODUTOS"},
              {v.BASE_CALCULO_ICMS, v.VALOR_ICMS, v.BASE_CALCULO_ICMS_SUBS, v.VALOR_ICMS_SUBS, v.VALOR_IMPORTO_IMPORTACAO, v.VALOR_IPI_Devol, v.VALOR_PIS, v.VALOR_TOTAL_PRODUTOS}, Nothing, XParagraphAlignment.Right)
        Linha(Y + 20, {"VALOR DO FRETE", "VALOR DO SEGURO", "DESCONTO", "OUTRAS DESPESAS", "VALOR TOTAL IPI", "VALOR DA COFINS", "V. TOTAL DA NOTA"},
              {v.VALOR_FRETE, v.VALOR_SEGURO, v.DESCONTO, v.OUTRAS_DESPESAS, v.VALOR_IPI, v.VALOR_COFINS, v.VALOR_TOTAL_NOTA}, Nothing, XParagraphAlignment.Right)
        Return Y + 40
    End Function

    Private Function Transportador(ByVal Y As Double) As Double
        Dim t As DTransportadora = Identificacao_Transportadora
        Titulo("TRANSPORTADOR / VOLUMES TRANSPORTADOS", Y)
        Y += 9
        Dim Frete As String = t.TIPO_PAGAMENTO
        ' Codes other than those listed are printed as they came.
        Select Case t.TIPO_PAGAMENTO
            Case "0" : Frete = "0-Emitente"
            Case "1" : Frete = "1-Destinatário"
            Case "2" : Frete = "2-Terceiros"
            Case "3" : Frete = "3-Próprio Remetente"
            Case "4" : Frete = "4-Próprio Destinatário"
            Case "9" : Frete = "9-Sem Frete"
        End Select
        Linha(Y, {"RAZÃO SOCIAL", "FRETE POR CONTA", "CÓDIGO ANTT", "PLACA DO VEÍCULO", "UF", "CNPJ / CPF"}, {t.NOME, Frete, t.CODIGO_ANTT, t.PLACA_VEICULO, t.UF_PLACA, t.CNPJ}, {170, 90, 70, 70, 25, 140})
        ' Trim keeps a blank address or CEP from leaving a stray space.
        Linha(Y + 20, {"ENDEREÇO", "MUNICÍPIO", "UF", "INSCRIÇÃO ESTADUAL"}, {Trim(t.ENDERECO & " " & t.CEP), t.MUNICIPIO, t.UF, t.IE}, {240, 160, 25, 140})
        Linha(Y + 40, {"QUANTIDADE", "ESPÉCIE", "MARCA", "NUMERAÇÃO", "PESO BRUTO", "PESO LÍQUIDO"}, {t.QUANTIDADE, t.ESPECIE, t.MARCA, t.NUMERO, t.PESOBRUTO, t.PESOLIQUIDO}, Nothing)
        Return Y + 60
    End Function

    ' Product table: column titles and widths (565 in all).
    Private ReadOnly Colunas As String() = {"CÓDIGO", "DESCRIÇÃO DO PRODUTO / SERVIÇO", "NCM/SH", "CST", "CFOP", "UNID", "QUANT", "VALOR UNIT", "VALOR TOTAL", "B.CÁLC ICMS", "VALOR ICMS", "VALOR IPI", "ALÍQ. ICMS", "ALÍQ. IPI"}
    ''' <summary>
    ''' The widths add up to 565 and must stay in step, index by index, with Colunas and
    ''' ValoresItem.
    ''' </summary>
    Private ReadOnly Larguras As Double() = {45, 160, 35, 22, 22, 20, 35, 38, 40, 38, 33, 30, 25, 22}

    Private Function ValoresItem(ByVal p As ProdutoDanfe) As String()
        ' The CST column joins origin and CST, so "0" and "00" print as "000".
        Return {p.DCodigoProd, p.DDescricao, p.DNCM, p.DOrigem & p.DCST, p.DCFOP, p.DUNID, p.DQT, p.DVALORUNI, p.DVALORTOTAL, p.DBCALC_ICMS, p.DVALORICMS, p.DVALORIPI, p.DALIQUOTAICMS, p.DALIQUOTAIPI}
    End Function

    ''' <summary>The description column also carries the item's additional lines (infAdProd).</summary>
    Private Function LinhasItem(ByVal p As ProdutoDanfe, ByVal Coluna As Integer) As List(Of String)
        ' A null value counts as blank, so Quebra still gives one empty line.
        Dim Valor As String = If(ValoresItem(p)(Coluna), "")
        ' The 3 points taken off match the 1.5-point padding on each side that Itens uses when
        ' drawing.
        Dim Linhas As List(Of String) = Quebra(Valor, Larguras(Coluna) - 3)
        If Coluna = 1 Then
            For Each Adicional As String In {p.DLINHA1, p.DLINHA2, p.DLINHA3, p.DLINHA4}
                If Trim(Adicional) <> "" Then Linhas.AddRange(Quebra(Adicional, Larguras(Coluna) - 3))
            Next
        End If
        Return Linhas
    End Function

    Private Function AlturaItem(ByVal p As ProdutoDanfe) As Double
        Dim Maximo As Integer = 1
        For c As Integer = 0 To Colunas.Length - 1
            Maximo = Math.Max(Maximo, LinhasItem(p, c).Count)
        Next
        ' An item whose tallest column wraps to 3 lines is 3 × 7.5 + 2 = 24.5 points high.
        Return Maximo * ALT_LINHA_ITEM + 2
    End Function

    Private Sub Itens(ByVal Y As Double, ByVal Indices As List(Of Integer), ByVal Alturas As List(Of Double), ByVal Limite As Double)
        Titulo("DADOS DO PRODUTO / SERVIÇO", Y)
        Y += 9
        ' Cloned so the CSOSN label does not change the shared Colunas for later pages or later
        ' runs.
        Dim Rotulos As String() = CType(Colunas.Clone(), String())
        If Identificacao_Emitente.CRT = "1" Then Rotulos(3) = "CSOSN"
        Dim x As Double = X0
        For c As Integer = 0 To Colunas.Length - 1
            Gra.DrawRectangle(Caneta, x, Y, Larguras(c), 14)
            Texto(Rotulos(c), FonteRotulo, x + 1, Y + 2, Larguras(c) - 2, 12, XParagraphAlignment.Center)
            x += Larguras(c)
        Next
        Y += 14
        ' The frame and the column lines always reach the limit, so the table fills the rest of
        ' the page however few items it holds.
        Gra.DrawRectangle(Caneta, X0, Y, LARGURA_UTIL, Limite - Y)
        x = X0
        ' Only the 13 inner separators are drawn; the last column's right edge is the frame.
        For c As Integer = 0 To Colunas.Length - 2
            x += Larguras(c)
            Gra.DrawLine(Caneta, x, Y, x, Limite)
        Next
        For Each i As Integer In Indices
            Dim p As ProdutoDanfe = AddProdutosDanfe(i)
            x = X0
            For c As Integer = 0 To Colunas.Length - 1
                ' Code and description are left-aligned, NCM to unit centred, and the numbers from
                ' quantity on right-aligned.
                Dim Alinha As XParagraphAlignment = If(c <= 1, XParagraphAlignment.Left, If(c <= 5, XParagraphAlignment.Center, XParagraphAlignment.Right))
                Dim yl As Double = Y + 1
                For Each Parte As String In LinhasItem(p, c)
                    Texto(Parte, FonteItem, x + 1.5, yl, Larguras(c) - 3, ALT_LINHA_ITEM, Alinha)
                    yl += ALT_LINHA_ITEM
                Next
                x += Larguras(c)
            Next
            ' Y advances by the height measured in Desenha, so the drawing keeps to the page split
            ' made there.
            Y += Alturas(i)
            If SeparaItens Then Gra.DrawLine(New XPen(XColors.Gray, 0.3), X0, Y, X1, Y)
        Next
    End Sub

    Private Function ISSQN(ByVal Y As Double) As Double
        Titulo("CÁLCULO DO ISSQN", Y)
        Y += 9
        Linha(Y, {"INSCRIÇÃO MUNICIPAL", "VALOR TOTAL DOS SERVIÇOS", "BASE DE CÁLCULO DO ISSQN", "VALOR DO ISSQN"},
              {Identificacao_Emitente.IM, Valores_ISSQN.VALOR_TOTAL_SERVICOS, Valores_ISSQN.BASE_CALCULO_ISSQN, Valores_ISSQN.VALOR_ISSQN}, Nothing, XParagraphAlignment.Right)
        ' The row is 19 points high and the 2 points below it complete the 32 that Desenha allows
        ' between 703 and 735.
        Return Y + 21
    End Function

    ''' <summary>Additional data (first page only: Y is where it starts) and the foot line.</summary>
    Private Sub Rodape(ByVal Y As Double)
        ' Only the first page carries the additional data; every page gets the foot line.
        If Folha = 1 Then
            Titulo("DADOS ADICIONAIS", Y)
            Y += 9
            Dim Info As DINFOCOMPLEMENTAR = InformacoesComplementares
            Dim Linhas As New List(Of String)
            ' LINHA7 is left out here because it fills the cell reserved to the tax authority.
            For Each l As String In {Info.LINHA1, Info.LINHA2, Info.LINHA3, Info.LINHA4, Info.LINHA5, Info.LINHA6}
                If Trim(l) <> "" Then Linhas.Add(l)
            Next
            If Trim(Cont_Just) <> "" Then Linhas.Add("Contingência desde " & Cont_data & ": " & Cont_Just)
            Dim Altura As Double = FIM_PAGINA - Y
            Campo(X0, Y, 380, Altura, "INFORMAÇÕES COMPLEMENTARES", String.Join(vbLf, Linhas), XParagraphAlignment.Left, FonteItem)
            Campo(X0 + 380, Y, LARGURA_UTIL - 380, Altura, "RESERVADO AO FISCO", Info.LINHA7, XParagraphAlignment.Left, FonteItem)
        End If
        Dim Pe As New List(Of String)
        For Each l As String In {S_ConfiguracaoNFE.Propaganda, S_ConfiguracaoNFE.Site, S_ConfiguracaoNFE.Email}
            If Trim(l) <> "" Then Pe.Add(Trim(l))
        Next
        ' Blank entries are dropped and the rest joined with three spaces at 818 points; when all
        ' are blank, Texto draws nothing.
        Texto(String.Join("   ", Pe), FonteItem, X0, FIM_PAGINA + 3, LARGURA_UTIL, 8, XParagraphAlignment.Center)
    End Sub
#End Region

#Region "Auxiliares de desenho"
    Private Sub Texto(ByVal s As String, ByVal Fonte As XFont, ByVal x As Double, ByVal y As Double, ByVal l As Double, ByVal a As Double, ByVal Alinha As XParagraphAlignment)
        ' Every caller relies on this to skip blank values without checking them first.
        If String.IsNullOrEmpty(s) Then Return
        Dim tf As New XTextFormatter(Gra)
        tf.Alignment = Alinha
        tf.DrawString(s, Fonte, XBrushes.Black, New XRect(x, y, l, a), XStringFormats.TopLeft)
    End Sub

    ''' <summary>A framed cell: caption in small letters at the top, value below.</summary>
    Private Sub Campo(ByVal x As Double, ByVal y As Double, ByVal l As Double, ByVal a As Double, ByVal Rotulo As String, ByVal Valor As String, Optional ByVal Alinha As XParagraphAlignment = XParagraphAlignment.Left, Optional ByVal Fonte As XFont = Nothing)
        Gra.DrawRectangle(Caneta, x, y, l, a)
        Texto(Rotulo, FonteRotulo, x + 1.5, y + 1, l - 3, 6, XParagraphAlignment.Left)
        ' Values start 8 points down, under the 6-point caption; without a font the 7.5-point
        ' regular one is used.
        Texto(Valor, If(Fonte, FonteValor), x + 2, y + 8, l - 4, a - 8, Alinha)
    End Sub

    ''' <summary>A row of cells 19 high; without widths the cells share the frame alike.</summary>
    Private Sub Linha(ByVal y As Double, ByVal Rotulos As String(), ByVal Valores As String(), ByVal Tamanhos As Double(), Optional ByVal Alinha As XParagraphAlignment = XParagraphAlignment.Left)
        Dim x As Double = X0
        For i As Integer = 0 To Rotulos.Length - 1
            ' Without widths, Linha splits 565 evenly among the cells.
            Dim l As Double = If(Tamanhos Is Nothing, LARGURA_UTIL / Rotulos.Length, Tamanhos(i))
            Campo(x, y, l, 19, Rotulos(i), Valores(i), Alinha)
            x += l
        Next
    End Sub

    Private Sub Titulo(ByVal s As String, ByVal y As Double)
        Texto(s, FonteTitulo, X0, y + 1, LARGURA_UTIL, 8, XParagraphAlignment.Left)
    End Sub

    Private Sub MarcaDagua(ByVal s As String, ByVal y As Double)
        ' Grey at alpha 80 of 255, centred across the page width in a 60-point band around y.
        Gra.DrawString(s, FonteMarca, New XSolidBrush(XColor.FromArgb(80, 128, 128, 128)), New XRect(0, y - 30, 595, 60), XStringFormats.Center)
    End Sub

    ''' <summary>Code 128C of the access key, drawn without smoothing so the bars stay sharp.</summary>
    Private Sub CodigoBarras(ByVal x As Double, ByVal y As Double, ByVal l As Double, ByVal a As Double)
        ' Without a key there is no barcode, so the stub and header boxes stay empty.
        If Chave = "" Then Return
        Dim Barras As New TELVARIX_CodigodeBarra(TELVARIX_CodigodeBarra.BCEncoding.Code128C, False)
        Dim Imagem As XImage = ParaXImage(Barras.DrawBarCode(Chave))
        Imagem.Interpolate = False
        Gra.DrawImage(Imagem, x, y, l, a)
    End Sub

    ''' <summary>The key in groups of four digits.</summary>
    Private Function ChaveFormatada() As String
        Dim Grupos As New List(Of String)
        ' A 44-digit key gives 11 groups; a shorter key ends with a shorter group.
        For i As Integer = 0 To Chave.Length - 1 Step 4
            Grupos.Add(Chave.Substring(i, Math.Min(4, Chave.Length - i)))
        Next
        Return String.Join(" ", Grupos)
    End Function

    ''' <summary>Splits the text into lines that fit the width in the item font; explicit line breaks are kept.</summary>
    Private Function Quebra(ByVal s As String, ByVal Largura As Double) As List(Of String)
        Dim Linhas As New List(Of String)
        ' Removing CR first lets both CRLF and LF mark a break.
        For Each Paragrafo As String In If(s, "").Replace(vbCr, "").Split(CChar(vbLf))
            Dim Atual As String = ""
            For Each Palavra As String In Paragrafo.Split(" "c)
                Dim Tentativa As String = If(Atual = "", Palavra, Atual & " " & Palavra)
                If Gra.MeasureString(Tentativa, FonteItem).Width <= Largura Then
                    Atual = Tentativa
                Else
                    If Atual <> "" Then Linhas.Add(Atual)
                    Atual = Palavra
                    ' A word wider than the column is cut where it stops fitting.
                    While Atual.Length > 1 AndAlso Gra.MeasureString(Atual, FonteItem).Width > Largura
                        Dim n As Integer = Atual.Length - 1
                        ' n never drops below 1, so each piece has at least one character and the
                        ' loop always ends, even when one character is too wide.
                        While n > 1 AndAlso Gra.MeasureString(Atual.Substring(0, n), FonteItem).Width > Largura
                            n -= 1
                        End While
                        Linhas.Add(Atual.Substring(0, n))
                        Atual = Atual.Substring(n)
                    End While
                End If
            Next
            ' The line being built is always added, so an empty paragraph gives an empty line and
            ' an empty text gives one line.
            Linhas.Add(Atual)
        Next
        ' Trailing empty lines are dropped, but one line always stays, so every item is at least
        ' one line high.
        While Linhas.Count > 1 AndAlso Linhas(Linhas.Count - 1) = ""
            Linhas.RemoveAt(Linhas.Count - 1)
        End While
        Return Linhas
    End Function
#End Region

    ''' <summary>
    ''' Sends the PDF to the printer iQuantVia times through the shell's "PrintTo" verb of the
    ''' program registered for PDF files (blank printer name: the default printer), waiting up to
    ''' the delay given for each copy before the viewer is closed.
    ''' </summary>
    Private Sub ImprimePDF(ByVal Arquivo As String)
        ' A blank printer name resolves to the default printer, whose name PrinterSettings gives.
        Dim Impressora As String = If(Trim(NomeImpressora) = "", New System.Drawing.Printing.PrinterSettings().PrinterName, NomeImpressora)
        For Via As Integer = 1 To QuantVia
            Dim Proc As New Process
            Proc.StartInfo.FileName = Arquivo
            ' The printer name is quoted so a name with spaces reaches the program as one
            ' argument.
            Proc.StartInfo.Arguments = Chr(34) & Impressora & Chr(34)
            Proc.StartInfo.Verb = "PrintTo"
            Proc.StartInfo.UseShellExecute = True
            Proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            If Proc.Start() Then
                ' Each copy first gets 1.5 s, then the extra time set by TempoCadaImpressao.
                Proc.WaitForExit(1500)
                Dim Espera As Integer = TempoCadaImpressao
                While Espera > 0 AndAlso Not Proc.HasExited
                    Thread.Sleep(50)
                    Espera -= 10
                End While
                ' A printing program still open after the wait is killed, so the next copy starts
                ' a new one.
                If Not Proc.HasExited Then Proc.Kill()
            End If
            Proc.Dispose()
        Next
    End Sub

End Class
