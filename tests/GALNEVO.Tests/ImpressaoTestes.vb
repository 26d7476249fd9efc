' Exercises the library's printed outputs and the e-mail sender by calling their classes directly
' and then inspecting what reached the outside. PDFs are turned back into text with pdftotext
' through Executa, which fails the test on any nonzero exit code. Pages are counted with PdfSharp.
' Printer tests run helper scripts found under the stubs folder that Repositorio locates: one
' reports the folder where the installed queue's PDFs appear, and one captures the bytes sent to a
' pseudo-terminal. The e-mail test talks to the nested ServidorSmtp, whose recorded envelope and
' message are compared. Each test instance works in its own temporary folder and culture, and both
' are put back in Dispose.
Imports System.Diagnostics
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports PdfSharp.Pdf.IO

''' <summary>
''' The printed documents and the e-mail: DANFE (one and several pages), NFC-e, CC-e and DAMDFE PDFs
''' read back with pdftotext; the receipt on the installed printer (a CUPS queue printing to PDF)
''' and on the serial printer (the bytes that reach the pseudo-terminal); the message an SMTP server
''' receives.
''' </summary>
Public Class ImpressaoTestes
    Implements IDisposable

    Private ReadOnly _pasta As String = Path.Combine(Path.GetTempPath(), "galnevo-impressao-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Captured before the constructor changes it, so Dispose can put the thread's culture back for
    ''' the next test.
    ''' </summary>
    Private ReadOnly _cultura As CultureInfo = Thread.CurrentThread.CurrentCulture

    Public Sub New()
        Directory.CreateDirectory(_pasta)
        ' The library reads numbers and dates as a Brazilian installation does.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-BR")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Thread.CurrentThread.CurrentCulture = _cultura
        Directory.Delete(_pasta, True)
    End Sub

    Private Shared Function Dados(ByVal nome As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dados", nome)
    End Function

    Private Shared Function Executa(ByVal programa As String, ByVal argumentos As String) As String
        ' Output is read fully before WaitForExit, so a child that fills its pipe is not left
        ' waiting.
        Dim p As New ProcessStartInfo(programa, argumentos) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using proc As Process = Process.Start(p)
            Dim saida As String = proc.StandardOutput.ReadToEnd()
            Dim erro As String = proc.StandardError.ReadToEnd()
            proc.WaitForExit()
            ' The assertion message carries the command line, stderr and stdout, so a failing tool
            ' shows why.
            Assert.True(proc.ExitCode = 0, programa & " " & argumentos & ": " & erro & saida)
            Return saida
        End Using
    End Function

    Private Shared Function Texto(ByVal pdf As String, Optional ByVal pagina As Integer = 0) As String
        ' Page 0 means the whole document; otherwise -f and -l both name the same page. For
        ' example, page 2 gives "-f 2 -l 2 ".
        Dim paginas As String = If(pagina > 0, "-f " & pagina & " -l " & pagina & " ", "")
        ' -layout keeps each printed line's columns together so phrases can be matched whole; "-"
        ' sends the text to stdout, which Executa returns.
        Return Executa("pdftotext", "-layout " & paginas & """" & pdf & """ -")
    End Function

    Private Shared Function Paginas(ByVal pdf As String) As Integer
        Using d = PdfReader.Open(pdf, PdfDocumentOpenMode.Import)
            Return d.PageCount
        End Using
    End Function

    Private Shared Function Repositorio() As String
        Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' Walks up from the test output folder to the first ancestor that holds a stubs folder,
        ' taken as the repository root for the helper scripts.
        While Not Directory.Exists(Path.Combine(d.FullName, "stubs"))
            d = d.Parent
        End While
        Return d.FullName
    End Function

    <Fact>
    Public Sub DanfeDeUmaPaginaTemOsBlocosDaNota()
        Call New GALNEVO.TELVARIX_DANFE().GeraDanfe(Dados("nfeProc.xml"), "", False, _pasta, False)

        ' The PDF is named after the note's key in nfeProc.xml, in upper-case extension.
        Dim pdf As String = Path.Combine(_pasta, "NFe35261211222333000181550010000001231123456780.PDF")
        Assert.Equal(1, Paginas(pdf))
        Dim t As String = Texto(pdf)
        For Each esperado As String In {"GALNEVO COMERCIO DE TESTES LTDA", "3526 1211 2223 3300 0181 5500 1000 0001 2311 2345 6780",
                                        "Nº 000.000.123", "FOLHA 1/1", "VENDA DE MERCADORIA", "135260000012345", "04.252.011/0001-10",
                                        "PARAFUSO SEXTAVADO ACO INOX 10MM", "LOTE 42 VALIDADE 12/2030", "ARRUELA LISA ZINCADA",
                                        "Venc.: 15/02/2027", "101,25", "TRANSPORTES RAPIDOS LTDA", "0-Emitente",
                                        "PEDIDO 7788", "Vendedor=MARIA", "REGIME NORMAL", "SEM VALOR FISCAL"}
            Assert.Contains(esperado, t)
        Next
    End Sub

    <Fact>
    Public Sub DanfeComMuitosItensContinuaNasFolhasSeguintes()
        ' 80 items: the note's two and 78 copies of the second one with their own code and text.
        Dim xml As New XmlDocument()
        xml.Load(Dados("nfeProc.xml"))
        Dim det As XmlElement = CType(xml.GetElementsByTagName("det")(1), XmlElement)
        ' Each copy is inserted directly after item 2. Counting down therefore ends in ascending
        ' order: 80 goes in first, then 79 lands before it, and so on, leaving 2, 3, 4, … 80.
        For i As Integer = 80 To 3 Step -1
            Dim copia As XmlElement = CType(det.CloneNode(True), XmlElement)
            copia.SetAttribute("nItem", i.ToString())
            ' A distinct code and name per copy, so each item can be found on exactly one page.
            copia.GetElementsByTagName("cProd")(0).InnerText = "P" & i.ToString("000")
            copia.GetElementsByTagName("xProd")(0).InnerText = "PRODUTO NUMERO " & i
            det.ParentNode.InsertAfter(copia, det)
        Next
        Dim entrada As String = Path.Combine(_pasta, "nfe80.xml")
        xml.Save(entrada)

        Call New GALNEVO.TELVARIX_DANFE().GeraDanfe(entrada, "", False, _pasta, False)

        Dim pdf As String = Path.Combine(_pasta, "NFe35261211222333000181550010000001231123456780.PDF")
        ' The 80 items must fill exactly two pages, with page 1 holding the header blocks and the
        ' first items.
        Assert.Equal(2, Paginas(pdf))
        Dim primeira As String = Texto(pdf, 1), segunda As String = Texto(pdf, 2)
        Assert.Contains("FOLHA 1/2", primeira)
        Assert.Contains("PRODUTO NUMERO 3", primeira)
        ' The ISSQN block is expected on the first page, before the continuation.
        Assert.Contains("CÁLCULO DO ISSQN", primeira)
        Assert.Contains("FOLHA 2/2", segunda)
        Assert.Contains("PRODUTO NUMERO 80", segunda)
        Assert.DoesNotContain("PRODUTO NUMERO 80", primeira)
        ' Every item stands on exactly one page.
        For i As Integer = 3 To 80
            ' The word boundary keeps "PRODUTO NUMERO 3" from also matching "PRODUTO NUMERO 30" to
            ' "PRODUTO NUMERO 39".
            Dim nome As String = "PRODUTO NUMERO " & i & "\b"
            ' Xor fails both when an item is missing and when it is printed on both pages.
            Assert.True(Regex.IsMatch(primeira, nome) Xor Regex.IsMatch(segunda, nome), nome)
        Next
    End Sub

    <Fact>
    Public Sub NFCeEmPdfComQRCodeEProtocolo()
        ' This generator is given the folder with a trailing separator, unlike GeraDanfe above.
        Call New GALNEVO.TELVARIX_NFCePDF().GeraPDF(Dados("nfceProc.xml"), "", False, False, _pasta & Path.DirectorySeparatorChar)

        Dim t As String = Texto(Path.Combine(_pasta, "NFCe-000000045.PDF"))
        For Each esperado As String In {"PADARIA GALNEVO LTDA", "CPF: 123.456.789-09", "pao frances kg", "0,750KG", "Valor a pagar R$",
                                        "Dinheiro", "3526 1211 2223 3300 0181 6500 1000 0000 4511 2345 6700", "Protocolo de Autorização:135260000067890"}
            Assert.Contains(esperado, t)
        Next
        Dim info As String = Executa("pdfimages", "-list """ & Path.Combine(_pasta, "NFCe-000000045.PDF") & """")
        ' pdfimages lists the embedded images; at least one line mentioning "image" must appear,
        ' expected to be the QR code.
        Assert.True(info.Split(CChar(vbLf)).Count(Function(l) l.Contains("image")) >= 1, info)
    End Sub

    <Fact>
    Public Sub CartaDeCorrecaoEmPdf()
        Assert.True(New GALNEVO.TELVARIX_CCePDF().XMLCCe(Dados("cceProc.xml"), False, _pasta & Path.DirectorySeparatorChar, False, "GALNEVO COMERCIO DE TESTES LTDA", "RUA DAS FLORES", "123"))

        Dim t As String = Texto(Path.Combine(_pasta, "1101103526121122233300018155001000000123112345678001.pdf"))
        For Each esperado As String In {"CARTA DE CORREÇÃO", "GALNEVO COMERCIO DE TESTES LTDA", "35261211222333000181550010000001231123456780",
                                        "ONDE SE LE PESO BRUTO 13,000 LEIA-SE PESO BRUTO 13,500", "135260000077777", "FOLHA 1/1", "Nº SEQ ENVIO: 001",
                                        "RUA DAS FLORES,123"}
            Assert.Contains(esperado, t)
        Next
    End Sub

    <Fact>
    Public Sub DamdfeCanceladoComProtocoloDado()
        ' After saving, GeraPDF hands the file to the shell to open, which Mono cannot do here.
        Try
            ' Only Win32Exception is caught, so any other failure during generation still fails
            ' the test.
            Call New GALNEVO.MDFe_GeraPDF().GeraPDF(Dados("mdfeProc.xml"), "", True, _pasta, "935260000009999", GALNEVO.MDFe_Util.eTipoEmissaoMDFe.Cancelamento)
        Catch ex As ComponentModel.Win32Exception
        End Try

        Dim t As String = Texto(Path.Combine(_pasta, "MDFe35261211222333000181580010000000071123456782.PDF"))
        For Each esperado As String In {"DAMDFE", "GALNEVO TRANSPORTES LTDA", "3526 1211 2223 3300 0181 5800 1000 0000 0711 2345 6782",
                                        "PROTOCOLO DE CANCELAMENTO", "935260000009999", "ABC1D23", "CARLOS MOTORISTA",
                                        "35261211222333000181550010000001231123456780", "CARGA FRAGIL"}
            Assert.Contains(esperado, t)
        Next
    End Sub

    <Fact>
    Public Sub ReciboNaImpressoraInstalada()
        ' The script's trimmed output is the folder where the queue's PDFs appear, polled below.
        Dim saida As String = Executa("sh", """" & Path.Combine(Repositorio(), "stubs", "ImpressoraRecibo", "impressora-recibo.sh") & """ Recibo").Trim()
        ' cups-pdf names the file after the job and writes over an older one of the same name.
        Dim inicio As Date = Date.UtcNow.AddSeconds(-1)

        Call New GALNEVO.TELVARIX_IMPRESSAOINSTALADA().Impressao(Dados("nfceProc.xml"), "Recibo")

        Dim novo As String = Nothing
        Dim limite As Date = Date.Now.AddSeconds(60)
        ' Polls every half second for up to 60 seconds, taking the first non-empty PDF written
        ' since the start; an empty file may still be in the middle of being written.
        While novo Is Nothing AndAlso Date.Now < limite
            Thread.Sleep(500)
            If Directory.Exists(saida) Then novo = Directory.GetFiles(saida, "*.pdf").FirstOrDefault(Function(f) File.GetLastWriteTimeUtc(f) >= inicio AndAlso New FileInfo(f).Length > 0)
        End While
        Assert.NotNull(novo)
        ' Gives the writer another moment to finish the file before pdftotext reads it.
        Thread.Sleep(500)
        Dim t As String = Texto(novo)
        ' Deleting the file keeps it from being taken as new output by a later run in the same
        ' folder.
        File.Delete(novo)
        For Each esperado As String In {"PADARIA GALNEVO LTDA", "0.7500 KG x 16.00 = 12.00", "2.0000 UN x 5.50 = 11.00", "VOLTE SEMPRE", "CHAVE DE ACESSO",
                                        "3526 1211 2223 3300 0181 6500 1000 0000 4511 2345 6700", "12345678909", "135260000067890"}
            Assert.Contains(esperado, t)
        Next
    End Sub

    <Fact>
    Public Sub ReciboNaImpressoraSerialSweda()
        Dim porta As String = Path.Combine(_pasta, "ttyImpressora"), bytes As String = Path.Combine(_pasta, "recibo.bin")
        Dim exemplo As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Exemplo.exe")
        ' Every argument is wrapped in double quotes so paths with spaces reach sh whole. The
        ' script gets the port and capture paths, then the command line that runs the example's
        ' recibo-serial job against that port.
        Executa("sh", String.Join(" ", {Path.Combine(Repositorio(), "stubs", "ImpressoraSerial", "impressora-serial.sh"), porta, bytes,
                                         "mono", exemplo, "recibo-serial", Dados("nfceProc.xml"), porta, "sweda"}.Select(Function(a) """" & a & """")))

        ' Code page 28591 maps each byte to the character with the same value, so control bytes
        ' compare one to one with the ChrW values below.
        Dim recebido As String = Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(bytes))
        Dim qr As String = "https://www.homologacao.nfce.fazenda.sp.gov.br/qrcode?p=35261211222333000181650010000000451123456700|2|2|1|ABCDEF0123456789"
        Assert.StartsWith(ChrW(27) & "!" & ChrW(0) & ChrW(27) & "35" & ChrW(14), recebido)
        Assert.Contains(ChrW(27) & "M1" & ChrW(27) & "a1PADARIA GALNEVO LTDA" & vbLf, recebido)
        Assert.Contains("0.7500 KG x 16.00 = 12.00", recebido)
        Assert.Contains(ChrW(27) & "E1Total", recebido)
        ' QR code: model, module size, error level, then the data with its length + 3, then print.
        Assert.Contains(ChrW(&H1D) & "(k" & ChrW(qr.Length + 3) & ChrW(0) & "1P0" & qr & ChrW(&H1D) & "(k" & ChrW(3) & ChrW(0) & "1Q0", recebido)
        Assert.Contains("135260000067890", recebido)
        Assert.EndsWith(ChrW(&H1D) & "V1" & vbLf, recebido)

        ' With a discount, the subtotal, the discount and the note's total are printed.
        Dim comDesconto As String = Path.Combine(_pasta, "nfceDesconto.xml")
        ' The discount is raised from 0.00 to 1.00 and the total lowered from 23.00 to 22.00, so
        ' the note stays consistent.
        File.WriteAllText(comDesconto, File.ReadAllText(Dados("nfceProc.xml")).Replace("<vDesc>0.00</vDesc>", "<vDesc>1.00</vDesc>").Replace("<vNF>23.00</vNF>", "<vNF>22.00</vNF>"))
        Executa("sh", String.Join(" ", {Path.Combine(Repositorio(), "stubs", "ImpressoraSerial", "impressora-serial.sh"), porta, bytes,
                                         "mono", exemplo, "recibo-serial", comDesconto, porta, "sweda"}.Select(Function(a) """" & a & """")))
        recebido = Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(bytes))
        ' Each summary line has the label left-aligned in 20 columns and the amount right-aligned
        ' in 35. For example, "Desconto" is followed by 12 spaces, then 31 spaces and "1.00".
        Assert.Contains("Desconto".PadRight(20) & "1.00".PadLeft(35), recebido)
        Assert.Contains("Total".PadRight(20) & "22.00".PadLeft(35), recebido)
    End Sub

    <Fact>
    Public Sub EmailComAnexosChegaAoServidor()
        Using smtp As New ServidorSmtp()
            Dim email As New GALNEVO.TELVARIX_EnviaEmail With {
                .Remetente = "nfe@galnevo.example", .Destinatario = "cliente@destino.example", .Destinatario_CC = "copia@destino.example",
                .Titulo = "NF-e 123", .TituloCorpo = "Segue o XML da NF-e.", .SMTP = "127.0.0.1", .Porta = smtp.Porta.ToString(),
                .UserName = "nfe@galnevo.example", .PasswUserName = "segredo",
                .Anexo1 = Dados("nfeProc.xml"), .Anexo2 = Dados("cceProc.xml"), .Anexo3 = Path.Combine(_pasta, "nao-existe.pdf")}

            ' Anexo3 names a file that does not exist; sending must still succeed with the other
            ' two attachments.
            Assert.True(email.EnviaEmail(), email.RetornoProcesso)

            Dim m As String = smtp.Mensagem()
            Assert.Equal({"nfe@galnevo.example"}, smtp.Remetentes.ToArray())
            ' To and CC both arrive as RCPT commands; they are sorted so the order the client
            ' sends them in does not matter.
            Assert.Equal({"cliente@destino.example", "copia@destino.example"}, smtp.Destinos.OrderBy(Function(a) a).ToArray())
            Assert.Contains("Subject: NF-e 123", m)
            Assert.Contains("Segue o XML da NF-e.", m)
            ' Two attachment parts, one per existing file; the missing third file adds none.
            Assert.Equal(2, Regex.Matches(m, "content-disposition: attachment", RegexOptions.IgnoreCase).Count)
            ' Each file arrives whole (base64, lines joined).
            Dim corpo As String = m.Replace(vbCrLf, "")
            Assert.Contains(Convert.ToBase64String(File.ReadAllBytes(Dados("nfeProc.xml"))), corpo)
            Assert.Contains(Convert.ToBase64String(File.ReadAllBytes(Dados("cceProc.xml"))), corpo)
        End Using
    End Sub

    <Fact>
    Public Sub EmailSemServidorDevolveFalsoEAMensagem()
        Dim email As New GALNEVO.TELVARIX_EnviaEmail With {
            .Remetente = "nfe@galnevo.example", .Destinatario = "cliente@destino.example", .Titulo = "NF-e 123", .TituloCorpo = "x",
            .SMTP = "127.0.0.1", .Porta = "1", .UserName = "u", .PasswUserName = "s"}
        ' Nothing is expected to listen on loopback port 1, so sending fails and returns False
        ' with the fixed message at the start of RetornoProcesso.
        Assert.False(email.EnviaEmail(5000))
        Assert.StartsWith("Ocorreram problemas no envio do e-mail.", email.RetornoProcesso)
    End Sub

    ''' <summary>
    ''' The test's SMTP server on loopback: answers one conversation as a plain server does (no
    ''' authentication offered) and keeps the envelope and the message. netDumbster drops the
    ''' connection on the attachment parts Mono writes without a Content-ID.
    ''' </summary>
    Private Class ServidorSmtp
        Implements IDisposable
        ''' <summary>
        ''' Port 0 lets the system pick a free port, read back after Start so the client can be
        ''' pointed at it.
        ''' </summary>
        Private ReadOnly _escuta As New TcpListener(IPAddress.Loopback, 0)
        Private ReadOnly _tarefa As Task
        Private _mensagem As String
        Public ReadOnly Remetentes As New List(Of String), Destinos As New List(Of String)
        Public ReadOnly Property Porta As Integer

        Public Sub New()
            _escuta.Start()
            Porta = CType(_escuta.LocalEndpoint, IPEndPoint).Port
            ' The conversation runs on a background task so the test thread can send meanwhile.
            _tarefa = Task.Run(AddressOf Atende)
        End Sub

        ''' <summary>
        ''' Serves a single connection. Every command except QUIT, including EHLO, gets a bare "250
        ''' ok", so the client is offered no extensions.
        ''' </summary>
        Private Sub Atende()
            Using cliente As TcpClient = _escuta.AcceptTcpClient()
                Dim leitor As New StreamReader(cliente.GetStream(), Encoding.ASCII)
                Dim escritor As New StreamWriter(cliente.GetStream(), Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
                escritor.WriteLine("220 teste")
                Do
                    Dim linha As String = leitor.ReadLine()
                    If linha Is Nothing Then Exit Do
                    Dim comando As String = linha.ToUpperInvariant()
                    If comando.StartsWith("MAIL FROM:") Then
                        ' Skips the 10 characters of "MAIL FROM:" and strips spaces and angle
                        ' brackets. For example, "MAIL FROM:<a@b>" gives "a@b"; the next branch
                        ' does the same after the 8 characters of "RCPT TO:".
                        Remetentes.Add(linha.Substring(10).Trim(" "c, "<"c, ">"c))
                    ElseIf comando.StartsWith("RCPT TO:") Then
                        Destinos.Add(linha.Substring(8).Trim(" "c, "<"c, ">"c))
                    ElseIf comando = "DATA" Then
                        escritor.WriteLine("354 fim com .")
                        Dim texto As New StringBuilder
                        Dim l As String = leitor.ReadLine()
                        ' The message ends at a line holding only "."; a leading ".." loses one
                        ' dot, undoing the client's dot-stuffing.
                        While l IsNot Nothing AndAlso l <> "."
                            texto.Append(If(l.StartsWith(".."), l.Substring(1), l)).Append(vbCrLf)
                            l = leitor.ReadLine()
                        End While
                        _mensagem = texto.ToString()
                    ElseIf comando = "QUIT" Then
                        escritor.WriteLine("221 fim")
                        Exit Do
                    End If
                    ' Also sent after the message data, as the reply to its closing dot.
                    escritor.WriteLine("250 ok")
                Loop
            End Using
        End Sub

        Public Function Mensagem() As String
            ' Waits up to ten seconds for the conversation to end. If it has not reached DATA by
            ' then, the result is Nothing.
            _tarefa.Wait(10000)
            Return _mensagem
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stopping the listener frees the port for later tests.
            _escuta.Stop()
        End Sub
    End Class

End Class
