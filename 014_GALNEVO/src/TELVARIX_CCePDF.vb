' Renders an NF-e correction letter event (CC-e) from an event XML file into a one-page A4 PDF,
' then optionally opens or prints it. XMLCCe stores the caller's options in Config and the
' issuer's address in dados, then walks the evento, detEvento and retEvento elements in that
' order. The first two passes only fill dados; the retEvento pass starts drawing, so the
' correction text must already be read when it runs. pdfCabeca draws the whole layout through the
' shared Gra_Saida onto the shared page and hands off to Finaliza, which saves the file, rebuilds
' it with a sheet counter, and shows or prints it. pdfCabeca disposes the graphics and Finaliza
' releases the document and page, so each instance produces a single letter.
Imports PdfSharp.Pdf
Imports System.Drawing.Printing
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Drawing.Layout
Imports System.Xml
Imports System.IO
Imports System.Drawing

''' <summary>
''' ComClass exposes the public members to COM clients, including the fields Doc_VisualizarDanfe and
''' page.
''' </summary>
<Microsoft.VisualBasic.ComClass()> _
Public Class TELVARIX_CCePDF
    ' The fonts are found before the first XFont below is made.
    Shared Sub New()
        FontesPDF.Registra()
    End Sub
    ''' <summary>
    ''' Created with the instance and given one page. Finaliza disposes it and sets it to Nothing
    ''' after saving.
    ''' </summary>
    Public Doc_VisualizarDanfe As New PdfDocument()
    Public page As PdfPage = Doc_VisualizarDanfe.AddPage()
    Private ControlaImpressao As Integer = 0
    Private ContaProdutos As Integer = 0
    Private TotalFolha As Integer = 1
    Private sContinuaComplementar As String

    ''' <summary>
    ''' Sizes are in points, the unit XGraphics uses on PDF pages.
    ''' </summary>
    Dim Font12_B As New XFont("Arial", 12, XFontStyle.Bold)
    Dim Font12 As New XFont("Arial", 12, XFontStyle.Regular)
    Dim Font6 As New XFont("Arial", 6, XFontStyle.Regular)
    Dim Font65 As New XFont("Arial", 6.5, XFontStyle.Regular)
    Dim Font6_Courier As New XFont("Courier New", 6, XFontStyle.Regular)
    Dim Font6_B As New XFont("Arial", 6, XFontStyle.Bold)
    Dim Font5 As New XFont("Arial", 5, XFontStyle.Regular)
    Dim Font5_B As New XFont("Arial", 5, XFontStyle.Bold)
    Dim Font12_S As New XFont("Arial", 12, XFontStyle.Underline)
    Dim Font8 As New XFont("Arial", 8, XFontStyle.Regular)
    Dim Font7 As New XFont("Arial", 7, XFontStyle.Regular)
    Dim Font10 As New XFont("Arial", 10, XFontStyle.Regular)
    Dim Font10_B As New XFont("Arial", 10, XFontStyle.Bold)
    Dim Font9_B As New XFont("Arial", 9, XFontStyle.Bold)
    Dim Font9_S As New XFont("Arial", 9, XFontStyle.Underline)
    Dim Font9 As New XFont("Arial", 9, XFontStyle.Regular)
    Dim Font10_S As New XFont("Arial", 10, XFontStyle.Underline)
    Dim Font8_B As New XFont("Arial", 8, XFontStyle.Bold)
    Dim Font44_B As New XFont("Arial", 44, XFontStyle.BoldItalic)
    ''' <summary>
    ''' Bound to page when the instance is built. Every draw in pdfCabeca goes through it, and
    ''' pdfCabeca's Finally disposes it, so drawing can happen only once per instance.
    ''' </summary>
    Dim Gra_Saida As XGraphics = XGraphics.FromPdfPage(page)

    ''' <summary>
    ''' Collects header values from both the parameters and the XML until pdfCabeca reads them.
    ''' XMLCCe resets it at the end.
    ''' </summary>
    Dim dados As New xCabeca
    Dim Config As New Configuracao

    ''' <summary>
    ''' Options copied from XMLCCe's parameters and read by Finaliza and ImpressaoPDF. MostraPDF
    ''' holds the Boolean as the text True or False.
    ''' </summary>
    Private Structure Configuracao
        Dim Logo As String
        Dim GravaPDF As Boolean
        Dim Gravarem As String
        Dim ImprimirDireto As Boolean
        Dim Propaganda As String
        Dim MostraPDF As String
        Dim Quantidade As Integer
        Dim ImprimeCabecalho As Boolean
        Dim NomeImpressora As String
        Dim TempoImpressao As Integer

    End Structure
    ''' <summary>
    ''' Text to print: issuer address from the parameters, event and authorization fields from the
    ''' XML, and Correcao and xUso from detEvento.
    ''' </summary>
    Private Structure xCabeca
        Dim Emitente As String
        Dim Endereco As String
        Dim Numero As String
        Dim Complemento As String
        Dim Bairro As String
        Dim Cidade As String
        Dim Estado As String
        Dim Cep As String
        Dim Fone As String
        Dim IDReferencia As String
        Dim IDCCe As String
        Dim NumeroEvento As String
        Dim DataEvento As String
        Dim CNPJ As String
        Dim Protocolo As String
        Dim CNPJCPFDestinatario As String
        Dim DataAutorizacao As String
        Dim Logo As String
        Dim ImprimeCabecalho As Boolean

        Dim Correcao As String
        Dim xUso As String

    End Structure
    ''' <summary>
    ''' xmlAutorizado is a path or URL passed to XmlDocument.Load, not XML text. The result is False
    ''' only when an exception reaches this method, such as a load or parse error or a missing
    ''' header element. Errors in drawing, saving or printing are shown in their own message boxes,
    ''' and the result is still True.
    ''' </summary>
    Public Function XMLCCe(ByVal xmlAutorizado As String, ByVal MostraPDF As Boolean, ByVal GravarPDFem As String, Optional ByVal bImprimirDireto As Boolean = False, Optional ByVal Emitente As String = "", Optional ByVal Endereco As String = "", Optional ByVal Numero As String = "", Optional ByVal Complemento As String = "", Optional ByVal Bairro As String = "", Optional ByVal Cidade As String = "", Optional ByVal Estado As String = "", Optional ByVal Cep As String = "", Optional ByVal Fone As String = "", Optional ByVal Logotipo As String = "", Optional ByVal iQuantVia As Byte = 1, Optional ByVal bImprimeCabecalho As Boolean = True, Optional ByVal lTempoCadaImpressao As Integer = 300, Optional sNomeImpressora As String = "", Optional sPropagandaRodape As String = "") As Boolean
        Dim Retorno As Boolean = False
        Try
            Dim Doc_Xml As New XmlDocument()
            Dim Lista_Node_Evento As XmlNodeList
            Dim Lista_Node_detEvento As XmlNodeList
            Dim Lista_Node_retEvento As XmlNodeList

            ' Finaliza joins the folder to the file name by plain concatenation, so a caller's
            ' folder needs its trailing separator. A blank folder falls back to the temp folder,
            ' which GetTempPath returns with a trailing separator.
            If GravarPDFem.Trim <> "" Then
                Config.GravaPDF = True
                Config.Gravarem = GravarPDFem
            Else
                Config.GravaPDF = False
                Config.Gravarem = System.IO.Path.GetTempPath
            End If

            Config.MostraPDF = MostraPDF
            Config.ImprimirDireto = bImprimirDireto

            Config.Quantidade = iQuantVia
            Config.NomeImpressora = sNomeImpressora
            Config.TempoImpressao = lTempoCadaImpressao

            'Carrega o Status
            Doc_Xml.Load(xmlAutorizado)

            Lista_Node_Evento = Doc_Xml.GetElementsByTagName("evento")
            dados.Bairro = Bairro
            dados.Numero = Numero
            dados.Cep = Cep
            dados.Cidade = Cidade
            dados.Complemento = Complemento
            dados.Emitente = Emitente
            dados.Endereco = Endereco
            dados.Estado = Estado
            dados.Fone = Fone
            dados.Logo = Logotipo
            dados.ImprimeCabecalho = bImprimeCabecalho
            For Each node As XmlNode In Lista_Node_Evento
                InformeCabeca(node)
            Next

            ' Read before retEvento because Autorizacao starts drawing and needs Correcao and xUso
            ' already set.
            Lista_Node_detEvento = Doc_Xml.GetElementsByTagName("detEvento")
            For Each node As XmlNode In Lista_Node_detEvento
                Correcao(node)
                Lista_Node_detEvento = Nothing
            Next

            ' Each infEvento child under retEvento sets the protocol and then calls pdfCabeca.
            Lista_Node_retEvento = Doc_Xml.GetElementsByTagName("retEvento")
            For Each node As XmlNode In Lista_Node_retEvento
                Autorizacao(node)
                Lista_Node_retEvento = Nothing
            Next


            Lista_Node_Evento = Nothing
            Doc_Xml = Nothing

            ' Clears the header data so nothing from this letter stays in the instance.
            dados = New xCabeca
            Retorno = True
        Catch ex As Exception
            MsgBox(ex.Message)
            Retorno = False
        End Try
        Return Retorno
    End Function

    Private Sub InformeCabeca(ByRef NodeNota As XmlNode)
        For Each node As XmlNode In NodeNota.ChildNodes
            If node.Name = "infEvento" Then
                ' Replace removes every occurrence of ID, not only the prefix. The result later
                ' becomes the PDF file name in Finaliza.
                dados.IDCCe = node.Attributes("Id").InnerText.Replace("ID", "")
                ' A missing child element makes the indexer return Nothing, so InnerXml throws.
                ' XMLCCe turns that into a False result.
                dados.CNPJ = node("CNPJ").InnerXml
                dados.IDReferencia = node("chNFe").InnerXml
                ' CDate parses with the current culture. The value is then rewritten as
                ' day/month/year with 24-hour time.
                dados.DataEvento = Format(CDate(node("dhEvento").InnerXml), "dd/MM/yyyy HH:mm:ss")
                dados.NumeroEvento = node("nSeqEvento").InnerXml
            End If
        Next
    End Sub
    Private Sub Autorizacao(ByRef NodeNotas As XmlNode)
        For Each node As XmlNode In NodeNotas.ChildNodes
            If node.Name = "infEvento" Then
                dados.Protocolo = node("nProt").InnerXml
                dados.DataAutorizacao = Format(CDate(node("dhRegEvento").InnerXml), "dd/MM/yyyy HH:mm:ss")
                pdfCabeca()
            End If
        Next
    End Sub
    ''' <summary>
    ''' If an element repeats, the last one wins. If one is missing, its field is left as it was.
    ''' </summary>
    Private Sub Correcao(ByRef NodeNotas As XmlNode)
        For Each node As XmlNode In NodeNotas.ChildNodes
            If node.Name = "xCorrecao" Then
                dados.Correcao = node.InnerText
            End If
            If node.Name = "xCondUso" Then
                dados.xUso = node.InnerText
            End If
        Next
    End Sub
    ''' <summary>
    ''' Coordinates are points from the top-left of the page. The header frame spans 3 to 591 across
    ''' and 2 to 167 down, and is split into columns by the lines at x 257 and 361.8.
    ''' </summary>
    Private Sub pdfCabeca()
        Dim p As New Pen(Brushes.Black, 0.3)
        Dim tf As New XTextFormatter(Gra_Saida)
        tf.Alignment = XParagraphAlignment.Center
        Try
            page.Orientation = PageOrientation.Portrait
            page.Size = PageSize.A4

            'Borda Cabeça 
            Gra_Saida.DrawRectangle(p, 3, 2, 588, 165)
            '----------------------------------------------------------------------------------
            '03.Identificacao do Emitente
            'Logotipo
            If Trim(dados.Logo) <> "" Then
                ' Without the printed issuer text, the logo fills the left block at 245 by 70.
                ' With the text, it shrinks to 70 by 60 at the left edge.
                If Not dados.ImprimeCabecalho Then
                    Using imgLogo As Image = Image.FromFile(dados.Logo)
                        Gra_Saida.DrawImage(imgLogo, 10, 30, 245, 70)
                    End Using
                Else
                    Using imgLogo As Image = Image.FromFile(dados.Logo)
                        Gra_Saida.DrawImage(imgLogo, 5, 40, 70, 60)
                    End Using
                End If
            End If
            Gra_Saida.DrawString("IDENTIFICAÇÃO DO EMITENTE", Font6_B, Brushes.Black, 76, 15)
            If dados.ImprimeCabecalho Then
                'Emitente
                tf.DrawString(dados.Emitente, Font12_B, Brushes.Black, New XRect(5, 20, 250, 150), XStringFormats.TopLeft)
                tf.DrawString(dados.Endereco & "," & dados.Numero & " " & dados.Complemento, Font8_B, Brushes.Black, New XRect(35, 55, 250, 150), XStringFormats.TopLeft)
                tf.DrawString(dados.Bairro & " - " & dados.Cidade & ", " & dados.Estado, Font8_B, Brushes.Black, New XRect(35, 65, 250, 150), XStringFormats.TopLeft)
                tf.DrawString(dados.Fone & " - " & dados.Cep, Font8_B, Brushes.Black, New XRect(35, 75, 250, 150), XStringFormats.TopLeft)
            End If
            Gra_Saida.DrawLine(p, 4, 114, 589, 114) 'Horizontal 05
            Gra_Saida.DrawLine(p, 257, 114, 257, 2)   'Vertical Meio

            Gra_Saida.DrawLine(p, 361.8, 140, 361.8, 2)  'Vertical DireitaPU
            Gra_Saida.DrawString("CC-e", Font10_B, Brushes.Black, 292, 15)
            Gra_Saida.DrawString("CARTA DE CORREÇÃO", Font8, Brushes.Black, 264, 25)
            Gra_Saida.DrawString("ELETRÔNICA", Font8, Brushes.Black, 284, 35)


            Gra_Saida.DrawString("Nº SEQ ENVIO:", Font8, Brushes.Black, 270, 85)
            ' Convert.ToByte limits nSeqEvento to 0 through 255; outside that it throws, and the
            ' catch below reports it. A value of 1 prints as 001.
            Gra_Saida.DrawString(Convert.ToByte(dados.NumeroEvento).ToString("000"), Font8_B, Brushes.Black, 330, 85)

            ' Code 128 set C packs two digits per symbol. The resulting image is stretched into a
            ' 225 by 36 box at the top right.
            Dim Code128 As New TELVARIX_CodigodeBarra(TELVARIX_CodigodeBarra.BCEncoding.Code128C, False)
            'Finaliza o Cabeçalho
            Gra_Saida.DrawImage(Code128.DrawBarCode(dados.IDReferencia), 365, 5, 225, 36)
            Gra_Saida.DrawLine(p, 362, 48, 590, 48)   'Horizontal 04
            Gra_Saida.DrawString("CHAVE DE ACESSO NF-e", Font6, Brushes.Black, 363, 56)
            Gra_Saida.DrawString(dados.IDReferencia, Font8_B, Brushes.Black, 377, 68)

            Gra_Saida.DrawLine(p, 362, 75, 590, 75)   'Horizontal 04
            Gra_Saida.DrawString("Consulta de autenticidade no portal nacional da NF-e", Font9, Brushes.Black, 370, 85)
            Gra_Saida.DrawString("www.nfe.fazenda.gov.br/portal", Font9_S, Brushes.Black, 415, 98)
            Gra_Saida.DrawString("ou no site da Sefaz Autorizadora", Font9, Brushes.Black, 410, 111)

            Gra_Saida.DrawLine(p, 4, 140, 590, 140)    'Horizontal 08
            Gra_Saida.DrawString("Chave Carta de Correção Eletrônica", Font6, Brushes.Black, 5, 120)
            Gra_Saida.DrawString(dados.IDCCe & " -  " & dados.DataEvento, Font9, Brushes.Black, 5, 134)
            Gra_Saida.DrawString("PROTOCOLO DE AUTORIZAÇÃO DE USO", Font6, Brushes.Black, 363, 120)
            Gra_Saida.DrawString(dados.Protocolo & "  -  " & dados.DataAutorizacao, Font9, Brushes.Black, 387, 134)

            '-- Dados da Nota
            Gra_Saida.DrawString("CARTA ELETRÔNICA", Font10, Brushes.Black, 230, 160)

            Gra_Saida.DrawRectangle(p, 3, 170, 588, 130)
            'Correção
            Dim tfcc As New XTextFormatter(Gra_Saida)
            tfcc.Alignment = XParagraphAlignment.Justify
            ' Justified text wraps within a width of 550 points.
            tfcc.DrawString(dados.Correcao, Font9, Brushes.Black, New XRect(5, 180, 550, 400), XStringFormats.TopLeft)

            Gra_Saida.DrawRectangle(p, 3, 310, 588, 130)
            'xUso
            Dim tfxUso As New XTextFormatter(Gra_Saida)
            tfxUso.Alignment = XParagraphAlignment.Justify
            tfxUso.DrawString(dados.xUso, Font9, Brushes.Black, New XRect(5, 320, 550, 300), XStringFormats.TopLeft)

            ' Called before the Finally disposes Gra_Saida, so the document is saved while the
            ' graphics are still open.
            Call Finaliza()
            tfxUso = Nothing
            tfcc = Nothing
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        Finally
            ' Runs on success and on failure, so the graphics and pen are released whether or not
            ' the file was written.
            Gra_Saida.Dispose()
            Gra_Saida = Nothing

            tf = Nothing
            p.Dispose()
            p = Nothing

        End Try

    End Sub
    
    ''' <summary>
    ''' Writes the drawn document, then reopens that file as an XPdfForm and copies each page onto a
    ''' new document stamped FOLHA n/m. The new document overwrites the same path.
    ''' </summary>
    Private Sub Finaliza()
        Dim localSave As String = Config.Gravarem
        Try
            ' Checked before anything is written. The & "" turns a Nothing id into an empty
            ' string, so the check itself cannot throw.
            If (dados.IDCCe & "").IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
                Throw New InvalidDataException("Identificador do evento inválido para nome de arquivo.")
            End If
            localSave &= dados.IDCCe & ".pdf"
            Doc_VisualizarDanfe.Save(localSave)
            Doc_VisualizarDanfe.Dispose()
            Doc_VisualizarDanfe = Nothing

            Dim Doc_Zoom As PdfDocument = New PdfDocument
            Dim gfx As XGraphics
            Dim rectDest As XRect
            Dim xPdfForm As XPdfForm = XPdfForm.FromFile(localSave)
            ' Each source page becomes one new page, drawn at full page size and shifted 2 points
            ' right and down. The stamp at 285,113 falls in the middle column of the header, so a
            ' one-page letter reads FOLHA 1/1.
            For idx As Integer = 0 To xPdfForm.PageCount - 1
                Dim paginaZoom As PdfPage = Doc_Zoom.AddPage()
                paginaZoom.Orientation = PageOrientation.Portrait
                Dim altura As Double = paginaZoom.Width
                Dim largura As Double = paginaZoom.Height
                Dim rotation As Integer = paginaZoom.Elements.GetInteger("/Rotate")
                gfx = XGraphics.FromPdfPage(paginaZoom)
                xPdfForm.PageNumber = idx + 1
                rectDest = New XRect(2, 2, altura, largura)
                gfx.DrawImage(xPdfForm, rectDest)
                gfx.DrawString("FOLHA " & idx + 1 & "/" & Int(xPdfForm.PageCount), Font10_B, Brushes.Black, 285, 113)
            Next
            Doc_Zoom.Save(localSave)
            Doc_Zoom.Dispose()
            Doc_Zoom = Nothing
            gfx = Nothing
            rectDest = Nothing
            xPdfForm = Nothing
            page.Close()
            page = Nothing
            ' CBool turns the stored True or False text back into a Boolean. Process.Start on the
            ' file path opens it with the shell's default handler.
            If CBool(Config.MostraPDF) Then
                Process.Start(localSave)
            End If
            If Config.ImprimirDireto = True Then
                ' The print wait comes from the caller's wait per copy.
                ImpressaoPDF(localSave, CByte(Config.Quantidade), Config.TempoImpressao, Config.NomeImpressora)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Atençao")
        End Try
    End Sub
    ''' <summary>
    ''' Sends the file Quant times to the shell PrintTo verb. For each copy it waits for the handler
    ''' to exit and kills it if it does not. A Quant of 0 prints nothing.
    ''' </summary>
    Private Sub ImpressaoPDF(ByVal Arquivo As String, Optional ByVal Quant As Byte = 1, Optional ByVal lTempo As Integer = 300, Optional ByVal NomeImpressora As String = "")
        Dim impressora As String
        impressora = ""
        Dim p As New Process

        Dim i As Integer

        ' A blank name falls back to the default printer, as reported by a new PrinterSettings.
        If Trim(NomeImpressora) = "" Then
            If impressora.Trim.Length = 0 Then
                impressora = (New PrinterSettings).PrinterName
            End If
        Else
            impressora = NomeImpressora
        End If

        For i = 1 To Quant
            Dim Tempo As Integer = lTempo
            p.EnableRaisingEvents = True
            p.StartInfo.FileName = Arquivo
            ' The printer name is quoted so that a name with spaces reaches the PrintTo verb as
            ' one argument.
            p.StartInfo.Arguments = """" & impressora & """"
            p.StartInfo.Verb = "PrintTo"
            p.StartInfo.UseShellExecute = True
            p.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
            p.StartInfo.CreateNoWindow = True
            If Not p.Start() Then Continue For

            ' Each pass sleeps 50 ms but subtracts only 10, so the wait is about five times
            ' lTempo. For example, 300 gives 30 passes, about 1.5 s.
            Do While Tempo > 0
                If p.HasExited = True Then
                    Exit Do
                End If
                System.Threading.Thread.Sleep(50)
                Tempo = Tempo - 10
            Loop
            ' A handler still running after the wait is killed, and a 200 ms pause follows before
            ' the next copy starts.
            If p.HasExited = False Then
                p.Kill()
                System.Threading.Thread.Sleep(200)
            End If
        Next i
        p.Close()
        p.Dispose()
    End Sub
End Class
