' Builds the DAMDFE PDF for an MDF-e XML file and then opens it or sends it to a printer. GeraPDF
' loads the XML into the shared XmlDocument and draws every block onto the one page held in the
' fields: the issuer header, the barcode and QR code, the protocol, the trip data, the vehicle and
' drivers, the toll vouchers, the cargo documents and the notes. Each block is placed by absolute
' coordinates plus a running y value. GeraPDF then saves, closes and disposes the document and
' sets the XmlDocument to Nothing, so an instance can serve only one call. ImpressaoPDF prints the
' saved file through the shell.
Imports System
Imports System.Xml
Imports System.IO
Imports System.Drawing
Imports PdfSharp
Imports PdfSharp.Pdf
Imports PdfSharp.Drawing
Imports PdfSharp.Drawing.Layout
Imports System.Threading
Imports System.Linq
Imports GALNEVO.MDFe_Util
Imports GALNEVO.Util

''' <summary>
''' ComClass exposes the public members, here GeraPDF, to COM clients as well as to .NET callers.
''' </summary>
<Microsoft.VisualBasic.ComClass()>
Public Class MDFe_GeraPDF
    ' The fonts are found before the first XFont below is made.
    Shared Sub New()
        FontesPDF.Registra()
    End Sub

    ''' <summary>
    ''' Set once for each infMDFe element, so the save after the loop uses the name built from the
    ''' last one.
    ''' </summary>
    Private NomePDF As String
    ''' <summary>
    ''' This one thin pen draws every border and divider on the page.
    ''' </summary>
    Private pen As New Pen(Brushes.Black, 0.3)
    ''' <summary>
    ''' The document, its one page and the graphics on that page are created with the instance, and
    ''' every drawing call in GeraPDF goes to this single page.
    ''' </summary>
    Private Doc_VisualizarDanfe As New PdfDocument
    Private page As PdfPage = Doc_VisualizarDanfe.AddPage

    Private Gra_Saida As XGraphics = XGraphics.FromPdfPage(page)
    ''' <summary>
    ''' Each font is created once per instance and reused by every DrawString; the number in the
    ''' name is the size in points.
    ''' </summary>
    Private Font5 As New XFont("Times New Roman", 5, XFontStyle.Regular)
    Private Font5_B As New XFont("Times New Roman", 5, XFontStyle.Bold)
    Private Font6 As New XFont("Times New Roman", 6, XFontStyle.Regular)
    Private Font6_5 As New XFont("Times New Roman", 6.5, XFontStyle.Regular)
    Private Font6_B As New XFont("Times New Roman", 6, XFontStyle.Bold)
    Private Font7 As New XFont("Times New Roman", 7, XFontStyle.Regular)
    Private Font7_B As New XFont("Times New Roman", 7, XFontStyle.Bold)
    Private Font8 As New XFont("Times New Roman", 8, XFontStyle.Regular)
    Private Font8_5 As New XFont("Times New Roman", 8.5, XFontStyle.Regular)
    Private Font8_B As New XFont("Times New Roman", 8, XFontStyle.Bold)
    Private Font9_B As New XFont("Times New Roman", 9, XFontStyle.Bold)
    Private Font9_S As New XFont("Times New Roman", 9, XFontStyle.Strikeout)
    Private Font9 As New XFont("Times New Roman", 9, XFontStyle.Regular)
    Private Font10_S As New XFont("Times New Roman", 10, XFontStyle.Strikeout)
    Private Font10_B As New XFont("Times New Roman", 10, XFontStyle.Bold)
    Private Font10 As New XFont("Times New Roman", 10, XFontStyle.Regular)
    Private Font12_B As New XFont("Times New Roman", 12, XFontStyle.Bold)
    Private Font12 As New XFont("Times New Roman", 12, XFontStyle.Regular)
    Private Font12_S As New XFont("Times New Roman", 12, XFontStyle.Strikeout)
    Private Font44_B As New XFont("Times New Roman", 44, XFontStyle.BoldItalic)
    Private doc As New XmlDocument
    Private NoCentro As XTextFormatter
    Private NaEsquerda As XTextFormatter
    Private NaDireita As XTextFormatter
    Private Justificado As XTextFormatter   'Texto Justificado

    ''' <summary>
    ''' GetElementsByTagName returns a live list, so taking it from the still-empty document here
    ''' still yields the infMDFe elements once GeraPDF has loaded the file.
    ''' </summary>
    Private infMDFeList As XmlNodeList = doc.GetElementsByTagName("infMDFe")
    Private NodeList As XmlNodeList = Nothing
    Private ideElemento As XmlElement = Nothing
    ''' <summary>
    ''' Scratch fields shared by the drawing steps: xTexto holds whichever text is being built,
    ''' nChave the spaced access key, xLinha the running y in points and i the row cap counter.
    ''' </summary>
    Private xTexto As String
    Private nChave As String
    Private xLinha As Integer
    Private LinhaAux As Integer
    ''' <summary>
    ''' ImpressaoPDF's For loop declares no local, so it also counts with this field.
    ''' </summary>
    Private i As Integer

    ''' <summary>
    ''' cArquivoXML is the XML path, Logotipo an image path or blank, and GravarPDFem the output
    ''' folder. A non-blank numeroProt is printed instead of the protocol read from the XML.
    ''' tipoProt chooses the watermark and tipoLogo the header layout. Quant, lTempo and
    ''' NomeImpressora are passed to ImpressaoPDF when MostraPDF is False.
    ''' </summary>
    Public Sub GeraPDF(cArquivoXML As String, Logotipo As String, MostraPDF As Boolean, GravarPDFem As String, Optional numeroProt As String = "",
                       Optional tipoProt As eTipoEmissaoMDFe = eTipoEmissaoMDFe.Normal, Optional tipoLogo As Util.TipoLogo = Util.TipoLogo.Vertical,
                       Optional Quant As Byte = 1, Optional lTempo As Integer = 500, Optional NomeImpressora As String = "")

        ' Stays empty unless an infProt element with nProt is found, and is printed empty
        ' otherwise.
        Dim xProt As String = ""

        ' A missing file or malformed XML throws here, before anything is drawn or saved.
        doc.Load(cArquivoXML)   'Carrega Documento XML
        ' Used only to reload the QR code PNG from the temp folder.
        Dim JC As New TELVARIX_DIVERSOS()

        Dim DataSaida As XmlElement

        'PARAMETROS DO DOCUMENTO
        page.Orientation = PageOrientation.Portrait
        page.Size = PageSize.A4

        ' XTextFormatter wraps text inside the given rectangle, and alignment comes from each
        ' formatter's Alignment property; the TopLeft format passed in every call only anchors the
        ' rectangle.
        Justificado = New XTextFormatter(Gra_Saida)
        Justificado.Alignment = XParagraphAlignment.Justify

        NoCentro = New XTextFormatter(Gra_Saida)
        NoCentro.Alignment = XParagraphAlignment.Center

        NaEsquerda = New XTextFormatter(Gra_Saida)
        NaEsquerda.Alignment = XParagraphAlignment.Left

        NaDireita = New XTextFormatter(Gra_Saida)
        NaDireita.Alignment = XParagraphAlignment.Right

        ' Each infMDFe element is drawn onto the same page, using the same fixed coordinates.
        For Each itemMDFE As XmlNode In infMDFeList
            DataSaida = DirectCast(itemMDFE, XmlElement)

            ' Makes sure the folder ends in a backslash before the file name is appended, e.g.
            ' "C:\pdf" becomes "C:\pdf\".
            If Right(GravarPDFem, 1) <> "\" Then GravarPDFem &= "\"
            ' Mid from position 5 drops the first four characters of the Id. For Id "MDFe123",
            ' xTexto becomes "123" and the file becomes "<folder>\MDFe123.PDF".
            xTexto = Mid(DataSaida.Attributes("Id").InnerText, 5, 255)
            NomePDF = GravarPDFem & "MDFe" & xTexto & ".PDF"

            ' Splits the key into blocks of four separated by two spaces, e.g. "12345678" gives
            ' "1234  5678  ", with the spaces also trailing the last full block.
            Dim cont As Integer = 0
            For X As Int16 = 0 To xTexto.Length - 1
                cont += 1

                nChave = nChave + xTexto.Substring(X, 1)
                If cont = 4 Then
                    cont = 0
                    nChave = nChave + "  "
                End If
            Next

            ' Outer border of the page, from (2,2) to (590,829).
            Gra_Saida.DrawRectangle(pen, 2, 2, 588, 827)

            '++++++++++++++++++++++++++
            '+++++++++  EMITENTE  +++++
            '++++++++++++++++++++++++++

            'NOme, Endereço do Emitente
            NodeList = DataSaida.GetElementsByTagName("emit")
            For Each itemEmitente As XmlNode In NodeList
                ideElemento = CType(itemEmitente, XmlElement)

                ' The CNPJ is converted to a number and formatted with a mask whose zero
                ' placeholders restore leading zeros, e.g. "12345678000199" becomes
                ' "12.345.678/0001-99".
                Dim Razao As String = ideElemento.GetElementsByTagName("xNome")(0).InnerText
                xTexto = "CNPJ: " & Convert.ToDouble(ideElemento.GetElementsByTagName("CNPJ")(0).InnerText).ToString("00\.000\.000\/0000\-00") & "    IE: " & ideElemento.GetElementsByTagName("IE")(0).InnerText & vbCr &
                         ideElemento.GetElementsByTagName("xLgr")(0).InnerText & ", " & ideElemento.GetElementsByTagName("nro")(0).InnerText & " - " & vbCr &
                         ideElemento.GetElementsByTagName("xBairro")(0).InnerText & vbCr &
                         ideElemento.GetElementsByTagName("xMun")(0).InnerText & "-" & ideElemento.GetElementsByTagName("UF")(0).InnerText & vbCr &
                         "CEP: "
                ' CEP is optional; when present, "80000000" becomes "80000-000", and when absent
                ' only the "CEP: " label stays.
                If ideElemento.GetElementsByTagName("CEP").Count > 0 Then
                    xTexto &= Convert.ToDouble(ideElemento.GetElementsByTagName("CEP")(0).InnerText).ToString("00000\-000")
                End If
                xTexto &= vbCr & "FONE: "
                If ideElemento.GetElementsByTagName("fone").Count > 0 Then
                    ' A 10-digit phone gets a four-digit prefix, e.g. "4133334444" becomes "(41)
                    ' 3333-4444"; any other length uses the five-digit mask, e.g. "(41)
                    ' 93333-4444".
                    xTexto += IIf(ideElemento.GetElementsByTagName("fone")(0).InnerText.Length = 10, Convert.ToDouble(ideElemento.GetElementsByTagName("fone")(0).InnerText).ToString("\(00\) 0000\-0000"), Convert.ToDouble(ideElemento.GetElementsByTagName("fone")(0).InnerText).ToString("\(00\) 00000\-0000"))
                End If

                ' The horizontal layout puts a 250x50 logo at the top with the name and address
                ' centred below it; the vertical layout puts a 90x90 logo on the left with the
                ' text to its right.
                If tipoLogo = Util.TipoLogo.Horizontal Then
                    If Trim(Logotipo) <> "" Then
                        Using imgLogo As Image = Image.FromFile(Logotipo)
                            Gra_Saida.DrawImage(imgLogo, 5, 5, 250, 50)
                        End Using
                    End If
                    NoCentro.DrawString(Razao, Font8_B, Brushes.Black, New XRect(5, 56, 250, 10), XStringFormats.TopLeft)
                    ' The rectangle height is the text's character count, so longer text gets a
                    ' taller box to wrap into.
                    NoCentro.DrawString(xTexto, Font7, Brushes.Black, New XRect(5, 65, 250, xTexto.Length), XStringFormats.TopLeft)
                Else
                    If Trim(Logotipo) <> "" Then
                        Using imgLogo As Image = Image.FromFile(Logotipo)
                            Gra_Saida.DrawImage(imgLogo, 5, 20, 90, 90)
                        End Using
                    End If
                    NoCentro.DrawString(Razao, Font8_B, Brushes.Black, New XRect(10, 10, 250, Razao.Length), XStringFormats.TopLeft)
                    NaEsquerda.DrawString(xTexto, Font7, Brushes.Black, New XRect(100, 40, 250, xTexto.Length), XStringFormats.TopLeft)
                End If
            Next

            'LINHA vertical depois DAMDFE
            Gra_Saida.DrawLine(pen, 272, 116, 272, 2)

            ' The header column right of x=272 starts with the title at y=4 and the subtitle at
            ' y=6.
            xLinha = 4
            NaEsquerda.DrawString("DAMDFE", Font12_B, Brushes.Black, New XRect(280, xLinha, 200, 8), XStringFormats.TopLeft)
            xLinha += 2
            NaEsquerda.DrawString("Documento Auxiliar de Manifesto Eletrônico de Documentos Fiscais", Font8_5, Brushes.Black, New XRect(345, xLinha, 300, 8), XStringFormats.TopLeft)
            Gra_Saida.DrawLine(pen, 272, 20, 590, 20)

            'EMITIR CODIGO DE BARRA
            Dim EAN As New TELVARIX_CodigodeBarra(TELVARIX_CodigodeBarra.BCEncoding.Code128C, False)
            ' Code128C packs digits two per bar pattern, so the 44-digit-style numeric key after
            ' the "MDFe" prefix fits a 290x40 image.
            EAN.BarWidth = 2
            xTexto = Mid(DataSaida.Attributes("Id").InnerText, 5, 100)
            Gra_Saida.DrawImage(EAN.DrawBarCode(xTexto), 275, 25, 290, 40)
            Gra_Saida.DrawLine(pen, 272, 68, 515, 68)

            ' Divider at x=515 separates the barcode and key from the QR code box on its right.
            Gra_Saida.DrawLine(pen, 515, 92, 515, 20)
            ' ------------------------
            xLinha += 64
            ' xLinha is 70 here (4+2+64), and the key itself goes at 78.
            NaEsquerda.DrawString("CHAVE DE ACESSO", Font7, Brushes.Black, New XRect(280, xLinha, 100, 8), XStringFormats.TopLeft)
            xLinha += 8
            NoCentro.DrawString(nChave, Font8_B, Brushes.Black, New XRect(245, xLinha, 300, 8), XStringFormats.TopLeft)

            Gra_Saida.DrawLine(pen, 272, 92, 590, 92)

            '----------------
            'Qrcode
            '----------------
            Dim link As String = ""
            ' If several infMDFeSupl elements exist, the last one's qrCodMDFe wins; if none
            ' exists, link stays empty.
            NodeList = doc.GetElementsByTagName("infMDFeSupl")
            For Each itemSupl As XmlNode In NodeList
                ideElemento = CType(itemSupl, XmlElement)
                link = ideElemento.GetElementsByTagName("qrCodMDFe")(0).InnerText
            Next

            'QRCODE
            Dim qrEncoder As Gma.QrCodeNet.Encoding.QrEncoder = New Gma.QrCodeNet.Encoding.QrEncoder(Gma.QrCodeNet.Encoding.ErrorCorrectionLevel.H)
            Dim qrCode As Gma.QrCodeNet.Encoding.QrCode = qrEncoder.Encode(link)
            ' Each QR module is 5 pixels, with a quiet zone two modules wide around the matrix.
            Dim renderer As New Gma.QrCodeNet.Encoding.Windows.Render.GraphicsRenderer(New Gma.QrCodeNet.Encoding.Windows.Render.FixedModuleSize(5, Gma.QrCodeNet.Encoding.Windows.Render.QuietZoneModules.Two), Brushes.Black, Brushes.White)
            ' The QR code round-trips through a temp PNG named after the key. The stream must be
            ' closed before the file is reloaded, and the Using block disposes the image before
            ' the file is deleted.
            Dim fsQRCode As New System.IO.FileStream(System.IO.Path.GetTempPath() & "QRCODE" & nChave & ".png", FileMode.Create)
            renderer.WriteToStream(qrCode.Matrix, System.Drawing.Imaging.ImageFormat.Png, fsQRCode)
            fsQRCode.Close()
            fsQRCode.Dispose()
            fsQRCode = Nothing
            qrEncoder = Nothing
            renderer = Nothing
            Using imgQRCode = JC.CarregaImage(System.IO.Path.GetTempPath() & "QRCODE" & nChave & ".png", "Local")
                ' Fits the 70x70 QR code into the box bounded by x=515..590 and y=20..92.
                Gra_Saida.DrawImage(imgQRCode, 517, 21, 70, 70)
            End Using
            File.Delete(System.IO.Path.GetTempPath() & "QRCODE" & nChave & ".png")

            'CASO DE Cancelamento
            Select Case tipoProt
                Case eTipoEmissaoMDFe.Cancelamento
                    Using stream5 As Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("TELVARIX_NFE_3g.Cancelada.jpg")
                        Using Gbitmap_1 As Bitmap = New Bitmap(stream5)
                            Gra_Saida.DrawImage(Gbitmap_1, 90, 320, 400, 250)
                        End Using
                    End Using
                    xTexto = "PROTOCOLO DE CANCELAMENTO"
                Case eTipoEmissaoMDFe.Encerramento
                    Using stream5 As Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("TELVARIX_NFE_3g.Encerrada.jpg")
                        Using Gbitmap_1 As Bitmap = New Bitmap(stream5)
                            Gra_Saida.DrawImage(Gbitmap_1, 90, 320, 400, 250)
                        End Using
                    End Using
                    xTexto = "PROTOCOLO DE ENCERRAMENTO"
                Case eTipoEmissaoMDFe.Contingencia
                    NoCentro.DrawString("EM CONTIGÊNCIA", Font44_B, Brushes.LightBlue, New XRect(85, 380, 450, 150), XStringFormats.TopLeft)
                    xTexto = "PROTOCOLO DE AUTORIZAÇÃO DE USO"
                    ' Prefixing the notice makes numeroProt non-blank, so a contingency print
                    ' always takes the first branch of the check below.
                    numeroProt = "Impressão em Contigência. Obrigatória a autorização em 168 horas após esta emissão " & numeroProt
                Case Else
                    xTexto = "PROTOCOLO DE AUTORIZAÇÃO DE USO"
            End Select

            ' A caller-supplied protocol is printed as given; otherwise the protocol is read from
            ' infProt in the XML.
            If Trim(numeroProt) <> "" Then
                ' Both branches add 15 and then 9 to the 78 left by the key, so the protocol value
                ' lands at y=102 either way.
                xLinha += 15
                NaEsquerda.DrawString(xTexto, Font7, Brushes.Black, New XRect(280, xLinha, 200, 8), XStringFormats.TopLeft)
                xLinha += 9
                If tipoProt = eTipoEmissaoMDFe.Contingencia Then
                    ' The longer contingency text is left-aligned in a smaller font, 2 points
                    ' lower.
                    NaEsquerda.DrawString(numeroProt, Font7, Brushes.Black, New XRect(280, xLinha + 2, 310, 8), XStringFormats.TopLeft)
                Else
                    NoCentro.DrawString(numeroProt, Font9, Brushes.Black, New XRect(280, xLinha, 310, 8), XStringFormats.TopLeft)
                End If
            Else
                'Protocolo de Autorizacao de uso
                Dim infProt = doc.GetElementsByTagName("infProt")
                If infProt.Count > 0 Then
                    For Each itemProt As XmlNode In infProt
                        Dim Protocolo As XmlElement = CType(itemProt, XmlElement)

                        'DATA HORA AUTORIZAÇÃO DE USO DA MDFE
                        Dim xData As String = Protocolo.GetElementsByTagName("dhRecbto")(0).InnerText
                        ' Turns "yyyy-MM-ddThh:mm:ss..." into "dd/MM/yyyy hh:mm:ss...": the part
                        ' before "T" is parsed as a date and reformatted, and everything after
                        ' "T", including any offset, is kept as written.
                        xData = Format(CDate(Mid(xData, 1, InStr(xData, "T") - 1)), "dd/MM/yyyy") & " " & Mid(xData, InStr(xData, "T") + 1, Len(xData))
                        'NO CASO DE CONTINGENCIA NAO TEM O xProt
                        If Protocolo.Item("nProt") IsNot Nothing Then
                            xProt = Protocolo.GetElementsByTagName("nProt")(0).InnerText & " " & xData
                        End If

                        ' tpAmb "2" adds the test-environment watermark for each protocol found.
                        If DataSaida.GetElementsByTagName("tpAmb")(0).InnerText = "2" Then
                            NoCentro.DrawString("SEM VALOR FISCAL EM HOMOLOGAÇÃO", Font44_B, Brushes.LightBlue, New XRect(65, 380, 450, 300), XStringFormats.TopLeft)
                        End If
                    Next
                    infProt = Nothing
                Else
                    ' Without infProt, the page is stamped as having no fiscal value, with the
                    ' homologation wording when tpAmb is "2".
                    If DataSaida.GetElementsByTagName("tpAmb")(0).InnerText = "2" Then
                        NoCentro.DrawString("SEM VALOR FISCAL EM HOMOLOGAÇÃO", Font44_B, Brushes.LightBlue, New XRect(65, 380, 450, 300), XStringFormats.TopLeft)
                    Else
                        NoCentro.DrawString("SEM VALOR FISCAL", Font44_B, Brushes.LightBlue, New XRect(85, 380, 450, 150), XStringFormats.TopLeft)
                    End If
                End If

                xLinha += 15
                NaEsquerda.DrawString(xTexto, Font7, Brushes.Black, New XRect(280, xLinha, 200, 8), XStringFormats.TopLeft)
                xLinha += 9
                NoCentro.DrawString(xProt, Font9, Brushes.Black, New XRect(280, xLinha, 300, 8), XStringFormats.TopLeft)
            End If

            '++++++++++++++++++++++++++
            '+++++++++  DADOS  +++++++++
            '++++++++++++++++++++++++++

            ' Box
            Gra_Saida.DrawLine(pen, 2, 116, 590, 116)

            ' The previous block always leaves xLinha at 102, so the labels of the row between
            ' y=116 and y=141 go at 118 and the values at 128.
            xLinha += 16
            NoCentro.DrawString("MODELO", Font7, Brushes.Black, New XRect(9, xLinha, 50, 8), XStringFormats.TopLeft)
            Gra_Saida.DrawLine(pen, 65, 116, 65, 141)
            NoCentro.DrawString("SÉRIE", Font7, Brushes.Black, New XRect(72, xLinha, 50, 8), XStringFormats.TopLeft)
            Gra_Saida.DrawLine(pen, 128, 116, 128, 141)
            NoCentro.DrawString("NÚMERO", Font7, Brushes.Black, New XRect(134, xLinha, 50, 8), XStringFormats.TopLeft)
            Gra_Saida.DrawLine(pen, 188, 116, 188, 141)
            NoCentro.DrawString("FOLHA", Font7, Brushes.Black, New XRect(186, xLinha, 55, 8), XStringFormats.TopLeft)
            Gra_Saida.DrawLine(pen, 238, 116, 238, 141)
            NoCentro.DrawString("DATA E HORA DE EMISSÃO", Font7, Brushes.Black, New XRect(240, xLinha, 140, 8), XStringFormats.TopLeft)
            Gra_Saida.DrawLine(pen, 378, 116, 378, 141)
            NoCentro.DrawString("UF DE CARREGAMENTO", Font7, Brushes.Black, New XRect(378, xLinha, 100, 8), XStringFormats.TopLeft)
            Gra_Saida.DrawLine(pen, 480, 116, 480, 141)
            NoCentro.DrawString("UF DE DESCARREGAMENTO", Font7, Brushes.Black, New XRect(480, xLinha, 110, 8), XStringFormats.TopLeft)
            Gra_Saida.DrawLine(pen, 2, 141, 590, 141)

            xLinha += 10
            NoCentro.DrawString(DataSaida.GetElementsByTagName("mod")(0).InnerText, Font7, Brushes.Black, New XRect(9, xLinha, 50, 8), XStringFormats.TopLeft)
            ' serie is padded to 3 digits. nMDF is padded to 8 digits: 1234 becomes "00.001.234".
            NoCentro.DrawString(Convert.ToDouble(DataSaida.GetElementsByTagName("serie")(0).InnerText).ToString("000"), Font7, Brushes.Black, New XRect(72, xLinha, 50, 8), XStringFormats.TopLeft)
            NoCentro.DrawString(Convert.ToDouble(DataSaida.GetElementsByTagName("nMDF")(0).InnerText).ToString("00\.000\.000"), Font7, Brushes.Black, New XRect(134, xLinha, 50, 8), XStringFormats.TopLeft)
            ' Sheet number is fixed because everything is drawn on a single page.
            NoCentro.DrawString("1 / 1", Font7, Brushes.Black, New XRect(186, xLinha, 55, 8), XStringFormats.TopLeft)
            ' Convert.ToDateTime shifts a value that carries an offset to the machine's local time
            ' before it is formatted.
            NoCentro.DrawString(Convert.ToDateTime(DataSaida.GetElementsByTagName("dhEmi")(0).InnerText).ToString("dd/MM/yyyy HH:mm:ss"), Font7, Brushes.Black, New XRect(240, xLinha, 140, 8), XStringFormats.TopLeft)
            NoCentro.DrawString(DataSaida.GetElementsByTagName("UFIni")(0).InnerText, Font7, Brushes.Black, New XRect(378, xLinha, 100, 8), XStringFormats.TopLeft)
            NoCentro.DrawString(DataSaida.GetElementsByTagName("UFFim")(0).InnerText, Font7, Brushes.Black, New XRect(480, xLinha, 110, 8), XStringFormats.TopLeft)

            xLinha += 15
            NoCentro.DrawString("MODAL RODOVIÁRIO DE CARGA", Font8_B, Brushes.Black, New XRect(9, xLinha, 575, 8), XStringFormats.TopLeft)

            Gra_Saida.DrawLine(pen, 2, 156, 590, 156)
            ' Labels at 158 and values at 168, inside the row from y=156 to y=181.
            xLinha += 15
            NaEsquerda.DrawString("QTD. CT-e", Font7, Brushes.Black, New XRect(9, xLinha, 50, 8), XStringFormats.TopLeft)
            Gra_Saida.DrawLine(pen, 58, 156, 58, 181)
            NaEsquerda.DrawString("QTD. NF-e", Font7, Brushes.Black, New XRect(65, xLinha, 50, 8), XStringFormats.TopLeft)
            Gra_Saida.DrawLine(pen, 114, 156, 114, 181)
            NaEsquerda.DrawString("PESO TOTAL", Font7, Brushes.Black, New XRect(122, xLinha, 50, 8), XStringFormats.TopLeft)
            Gra_Saida.DrawLine(pen, 188, 156, 188, 181)
            NaEsquerda.DrawString("VALOR TOTAL", Font7, Brushes.Black, New XRect(194, xLinha, 55, 8), XStringFormats.TopLeft)
            Gra_Saida.DrawLine(pen, 272, 156, 272, 307)

            xLinha += 10
            ' Document counts are optional and leave the cell blank when absent.
            If DataSaida.GetElementsByTagName("qCTe").Count > 0 Then
                NoCentro.DrawString(DataSaida.GetElementsByTagName("qCTe")(0).InnerText, Font7, Brushes.Black, New XRect(9, xLinha, 40, 8), XStringFormats.TopLeft)
            End If
            If DataSaida.GetElementsByTagName("qNFe").Count > 0 Then
                NoCentro.DrawString(DataSaida.GetElementsByTagName("qNFe")(0).InnerText, Font7, Brushes.Black, New XRect(67, xLinha, 40, 8), XStringFormats.TopLeft)
            End If

            ' Unit code "01" shows KG; any other code shows TON.
            xTexto = DataSaida.GetElementsByTagName("cUnid")(0).InnerText
            If xTexto = "01" Then
                xTexto = "KG"
            Else
                xTexto = "TON"
            End If
            ' The XML's dot decimals are read with the invariant culture, whatever the current
            ' culture is.
            NaDireita.DrawString(Convert.ToDouble(DataSaida.GetElementsByTagName("qCarga")(0).InnerText, Globalization.CultureInfo.InvariantCulture).ToString("###,###,##0.0000") & "/" & xTexto, Font7, Brushes.Black, New XRect(122, xLinha, 60, 8), XStringFormats.TopLeft)
            ' vCarga "2500" prints as "2.500,00" under a comma-decimal culture.
            NaDireita.DrawString(Convert.ToDouble(DataSaida.GetElementsByTagName("vCarga")(0).InnerText, Globalization.CultureInfo.InvariantCulture).ToString("###,###,##0.00"), Font7, Brushes.Black, New XRect(194, xLinha, 72, 8), XStringFormats.TopLeft)

            'VEICULO
            '------
            Gra_Saida.DrawLine(pen, 2, 181, 590, 181)
            ' Section headers at 183; column labels follow at 194 and values at 203.
            xLinha += 15
            NaEsquerda.DrawString("VEÍCULO", Font5_B, Brushes.Black, New XRect(9, xLinha, 100, 8), XStringFormats.TopLeft)
            NaEsquerda.DrawString("CONDUTOR", Font5_B, Brushes.Black, New XRect(280, xLinha, 350, 8), XStringFormats.TopLeft)
            Gra_Saida.DrawLine(pen, 2, 192, 590, 192)
            xLinha += 11
            NaEsquerda.DrawString("PLACA", Font7, Brushes.Black, New XRect(9, xLinha, 100, 8), XStringFormats.TopLeft)
            Gra_Saida.DrawLine(pen, 135, 192, 135, 216)
            NaEsquerda.DrawString("RNTRC", Font7, Brushes.Black, New XRect(142, xLinha, 100, 8), XStringFormats.TopLeft)
            NaEsquerda.DrawString("CPF", Font7, Brushes.Black, New XRect(280, xLinha, 100, 8), XStringFormats.TopLeft)
            Gra_Saida.DrawLine(pen, 362, 192, 362, 307)
            NaEsquerda.DrawString("NOME", Font7, Brushes.Black, New XRect(370, xLinha, 100, 8), XStringFormats.TopLeft)

            Gra_Saida.DrawLine(pen, 2, 216, 272, 216)
            xLinha += 9
            If DataSaida.GetElementsByTagName("placa").Count > 0 Then
                NoCentro.DrawString(DataSaida.GetElementsByTagName("placa")(0).InnerText, Font7, Brushes.Black, New XRect(9, xLinha, 119, 8), XStringFormats.TopLeft)
            End If
            If DataSaida.GetElementsByTagName("RNTRC").Count > 0 Then
                NoCentro.DrawString(DataSaida.GetElementsByTagName("RNTRC")(0).InnerText, Font7, Brushes.Black, New XRect(142, xLinha, 123, 8), XStringFormats.TopLeft)
            End If

            ' Drivers use their own y counter starting at 203 in the right column. The cap of 10
            ' rows at 10 points each puts the last row at 293, inside the box that ends at 307.
            Dim aLinha As Integer = xLinha
            Dim cond = doc.GetElementsByTagName("condutor")
            i = 1
            For Each itemcond As XmlNode In cond
                Dim condManif As XmlElement = CType(itemcond, XmlElement)
                ' i grows only when a row is drawn, so drivers after the tenth are skipped.
                If Not i > 10 Then
                    ' CPF "12345678901" prints as "123.456.789-01".
                    NaEsquerda.DrawString(Convert.ToDouble(condManif.GetElementsByTagName("CPF")(0).InnerText).ToString("000\.000\.000\-00"), Font7, Brushes.Black, New XRect(280, aLinha, 300, 8), XStringFormats.TopLeft)
                    NaEsquerda.DrawString(condManif.GetElementsByTagName("xNome")(0).InnerText, Font7, Brushes.Black, New XRect(370, aLinha, 220, 8), XStringFormats.TopLeft)
                    aLinha += 10
                    i += 1
                End If
            Next
            cond = Nothing

            ' Toll voucher header at 218 and its column labels at 230.
            xLinha += 15
            NaEsquerda.DrawString("VALE PEDÁGIO (S)", Font5_B, Brushes.Black, New XRect(9, xLinha, 100, 8), XStringFormats.TopLeft)
            Gra_Saida.DrawLine(pen, 2, 228, 272, 228)

            xLinha += 12
            NaEsquerda.DrawString("CNPJ RESPONSÁVEL", Font7, Brushes.Black, New XRect(9, xLinha, 100, 8), XStringFormats.TopLeft)
            Gra_Saida.DrawLine(pen, 90, 228, 90, 307)
            NaEsquerda.DrawString("CNPJ FORNECEDORA", Font7, Brushes.Black, New XRect(95, xLinha, 100, 8), XStringFormats.TopLeft)
            Gra_Saida.DrawLine(pen, 180, 228, 180, 307)
            NaEsquerda.DrawString("NRO. COMPROVANTE", Font7, Brushes.Black, New XRect(185, xLinha, 100, 8), XStringFormats.TopLeft)

            ' Up to 6 voucher rows, 10 points apart, fill y=240..290 above the line at 307.
            Dim disp = doc.GetElementsByTagName("disp")
            i = 1
            For Each itemDisp As XmlNode In disp
                Dim Disp1 As XmlElement = CType(itemDisp, XmlElement)
                If Not i > 6 Then
                    xLinha += 10
                    NaEsquerda.DrawString(Convert.ToDouble(Disp1.GetElementsByTagName("CNPJPg")(0).InnerText).ToString("00\.000\.000\/0000\-00"), Font7, Brushes.Black, New XRect(9, xLinha, 300, 8), XStringFormats.TopLeft)
                    NaEsquerda.DrawString(Convert.ToDouble(Disp1.GetElementsByTagName("CNPJForn")(0).InnerText).ToString("00\.000\.000\/0000\-00"), Font7, Brushes.Black, New XRect(95, xLinha, 300, 8), XStringFormats.TopLeft)
                    NaEsquerda.DrawString(Disp1.GetElementsByTagName("nCompra")(0).InnerText, Font7, Brushes.Black, New XRect(185, xLinha, 100, 8), XStringFormats.TopLeft)
                    i += 1
                End If
            Next
            cond = Nothing

            '++++++++++++++++++++++++++
            '+++++++++  COMPOSIÇÃO DA CARGA  +++++
            '++++++++++++++++++++++++++

            ' Box
            Gra_Saida.DrawLine(pen, 2, 307, 590, 307)
            ' Reset to an absolute y because the voucher rows above vary in number.
            xLinha = 309
            NoCentro.DrawString("INFORMAÇÕES DA COMPOSIÇÃO DA CARGA", Font8_B, Brushes.Black, New XRect(9, xLinha, 575, 8), XStringFormats.TopLeft)
            Gra_Saida.DrawLine(pen, 2, 320, 590, 320)

            xLinha += 15
            NaEsquerda.DrawString("INFORMAÇÕES DOS DOCUMENTOS FISCAIS VINCULADOS AO MDF-e", Font5_B, Brushes.Black, New XRect(9, xLinha, 400, 8), XStringFormats.TopLeft)
            Gra_Saida.DrawLine(pen, 230, 320, 230, 740)

            NaEsquerda.DrawString("IDENTIFICAÇÃO DE UNIDADE DE TRANSPORTE", Font5_B, Brushes.Black, New XRect(240, xLinha, 400, 8), XStringFormats.TopLeft)
            Gra_Saida.DrawLine(pen, 410, 320, 410, 740)

            NaEsquerda.DrawString("IDENTIFICAÇÃO DE UNIDADE DE CARGA", Font5_B, Brushes.Black, New XRect(420, xLinha, 400, 8), XStringFormats.TopLeft)
            '----------
            Gra_Saida.DrawLine(pen, 2, 333, 590, 333)
            xLinha += 5
            ' BLOCO1 (329) is the shared starting y for the three columns of the cargo section, so
            ' each column advances its own counter from it.
            Dim BLOCO1 As Integer = xLinha


            Dim infNFe = doc.GetElementsByTagName("infNFe")
            ' NF-e keys are listed when any exist; otherwise CT-e keys are listed instead. The cap
            ' of 40 rows, 10 points apart, ends at 729, above the line at 740.
            If infNFe.Count > 0 Then
                i = 1
                For Each itemDisp As XmlNode In infNFe
                    Dim xml As XmlElement = CType(itemDisp, XmlElement)
                    If Not i > 40 Then
                        xLinha += 10
                        NaEsquerda.DrawString("NFE                      " & xml.GetElementsByTagName("chNFe")(0).InnerText, Font6, Brushes.Black, New XRect(9, xLinha, 300, 8), XStringFormats.TopLeft)
                        i += 1
                    End If
                Next
                infNFe = Nothing
            Else
                Dim infCTe = doc.GetElementsByTagName("infCTe")
                i = 1
                For Each itemDisp As XmlNode In infCTe
                    Dim xml As XmlElement = CType(itemDisp, XmlElement)
                    If Not i > 40 Then
                        xLinha += 10
                        NaEsquerda.DrawString("CTE                    " & xml.GetElementsByTagName("chCTe")(0).InnerText, Font6, Brushes.Black, New XRect(9, xLinha, 300, 8), XStringFormats.TopLeft)
                        i += 1
                    End If
                Next
                infCTe = Nothing
            End If

            ' Transport units fill the middle column, at most 20 rows from BLOCO1.
            i = 1
            aLinha = BLOCO1
            Dim infUnidTransp = doc.GetElementsByTagName("infUnidTransp")
            For Each itemDisp As XmlNode In infUnidTransp
                Dim xml As XmlElement = CType(itemDisp, XmlElement)
                ' A type code outside 1–7 matches no case and leaves xTexto with its previous
                ' text.
                Select Case xml.GetElementsByTagName("tpUnidTransp")(0).InnerText
                    Case "1" : xTexto = "1 - RODOVIÁRIO TRAÇÃO"
                    Case "2" : xTexto = "2 - RODOVIÁRIO REBOQUE"
                    Case "3" : xTexto = "3 - NAVIO"
                    Case "4" : xTexto = "4 - BALSA"
                    Case "5" : xTexto = "5 - AERONAVE"
                    Case "6" : xTexto = "6 - VAGÃO"
                    Case "7" : xTexto = "7 - OUTROS"
                End Select
                If Not i > 20 Then
                    aLinha += 10
                    NaEsquerda.DrawString(xTexto, Font6, Brushes.Black, New XRect(240, aLinha, 300, 8), XStringFormats.TopLeft)
                    NaEsquerda.DrawString(xml.GetElementsByTagName("idUnidTransp")(0).InnerText, Font6, Brushes.Black, New XRect(360, aLinha, 300, 8), XStringFormats.TopLeft)
                    i += 1
                End If
            Next
            infUnidTransp = Nothing

            ' Cargo units fill the right column in the same way; a type code outside 1–4 also
            ' leaves xTexto unchanged.
            i = 1
            aLinha = BLOCO1
            Dim infUnidCarga = doc.GetElementsByTagName("infUnidCarga")
            For Each itemDisp As XmlNode In infUnidCarga
                Dim xml As XmlElement = CType(itemDisp, XmlElement)
                Select Case xml.GetElementsByTagName("tpUnidCarga")(0).InnerText
                    Case "1" : xTexto = "1 - CONTAINER"
                    Case "2" : xTexto = "2 - ULD"
                    Case "3" : xTexto = "3 - PALLET"
                    Case "4" : xTexto = "4 - OUTROS"
                End Select
                If Not i > 20 Then
                    aLinha += 10
                    NaEsquerda.DrawString(xTexto, Font6, Brushes.Black, New XRect(420, aLinha, 300, 8), XStringFormats.TopLeft)
                    NaEsquerda.DrawString(xml.GetElementsByTagName("idUnidCarga")(0).InnerText, Font6, Brushes.Black, New XRect(540, aLinha, 300, 8), XStringFormats.TopLeft)
                    i += 1
                End If
            Next
            infUnidCarga = Nothing

            Gra_Saida.DrawLine(pen, 2, 740, 590, 740)
            ' Notes start below the line at 740, whatever the length of the columns above.
            xLinha = 744

            NaEsquerda.DrawString("OBSERVAÇÕES", Font5_B, Brushes.Black, New XRect(9, xLinha, 100, 8), XStringFormats.TopLeft)

            ' Fiscal and complementary notes from every infAdic are joined one per line, and Trim
            ' drops the final line break.
            xTexto = ""
            NodeList = doc.GetElementsByTagName("infAdic")
            For Each itemAd As XmlNode In NodeList
                ideElemento = CType(itemAd, XmlElement)
                If ideElemento.Item("infAdFisco") IsNot Nothing Then
                    xTexto &= ideElemento.GetElementsByTagName("infAdFisco")(0).InnerText & vbCrLf
                End If
                If ideElemento.Item("infCpl") IsNot Nothing Then
                    xTexto &= ideElemento.GetElementsByTagName("infCpl")(0).InnerText & vbCrLf
                End If
            Next
            xLinha += 8
            Justificado.DrawString(xTexto.Trim, Font6, Brushes.Black, New XRect(9, xLinha, 575, 115), XStringFormats.TopLeft)
            NaEsquerda.DrawString("", Font6_B, Brushes.Black, New XRect(9, 832, 500, 8), XStringFormats.TopLeft)

        Next


        ' Saving comes after all elements are drawn and before the graphics and document are
        ' disposed.
        Doc_VisualizarDanfe.Save(NomePDF)
        page.Close()
        Gra_Saida.Dispose()

        Doc_VisualizarDanfe.Close()
        Doc_VisualizarDanfe.Dispose()

        ' After this the instance's XmlDocument is gone, so GeraPDF cannot run again on the same
        ' instance.
        doc.RemoveAll()
        doc = Nothing

        ' Either opens the PDF with the shell's default handler or prints it.
        If MostraPDF = True Then
            Process.Start(NomePDF)
        Else
            ImpressaoPDF(NomePDF, Quant, lTempo, NomeImpressora)
        End If
    End Sub

    ''' <summary>
    ''' Prints the file through the shell's PrintTo verb, using the default printer when no name is
    ''' given, and repeats this Quant times.
    ''' </summary>
    Private Sub ImpressaoPDF(Arquivo As String, Optional Quant As Byte = 1, Optional lTempo As Integer = 300, Optional NomeImpressora As String = "")
        Dim Impres As String = ""
        Dim ProcImprimir As New Process()

        If Trim(NomeImpressora) = "" Then
            If Impres.Trim.Length = 0 Then
                Impres = New System.Drawing.Printing.PrinterSettings().PrinterName
            End If
        Else
            Impres = NomeImpressora
        End If

        ' A Quant of 0 prints nothing.
        For i = 1 To Quant
            Dim lCont As Integer = lTempo
            ProcImprimir.EnableRaisingEvents = True

            ProcImprimir.StartInfo.FileName = Arquivo
            ' The printer name is quoted so names with spaces reach the handler as one argument.
            ProcImprimir.StartInfo.Arguments = """" & Impres & """"

            ProcImprimir.StartInfo.Verb = "PrintTo"
            ProcImprimir.StartInfo.UseShellExecute = True
            ProcImprimir.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
            ProcImprimir.StartInfo.CreateNoWindow = False
            ' Start returns False when no new process is started, and that copy then skips the
            ' waiting.
            If Not ProcImprimir.Start() Then Continue For
            ' After the initial 1.5-second wait, each poll sleeps 50 ms but subtracts only 10 from
            ' lCont. With lTempo 500 that allows 50 polls, about 2.5 seconds more.
            ProcImprimir.WaitForExit(1500)

            While lCont > 0 AndAlso ProcImprimir.HasExited = False
                Thread.Sleep(50)
                lCont = lCont - 10
            End While

            ' A handler still running after the wait is killed so the next copy can start.
            If ProcImprimir.HasExited = False Then
                ProcImprimir.Kill()
                Thread.Sleep(200)
            End If
        Next i
        ProcImprimir.Close()
        ProcImprimir.Dispose()
        ProcImprimir = Nothing
    End Sub

End Class
