' Runs the example's NF-e commands in-process through Programa.Main against the SEFAZ service
' named by SEFAZ_URL. It checks exit codes, printed lines, and the XML files left in the ret and
' aut folders. Assinada generates and signs an NF-e under a random number. Autorizada sends it in
' a synchronous lot and returns its key, protocol and file, and most tests start from it.
' NFeRecebida posts documents straight to the service's /documentos address so that distribution
' has something to return. Each instance runs under pt-BR culture in its own temporary folder,
' which Dispose deletes.
Imports System.Globalization
Imports System.Threading
Imports Exemplo

''' <summary>
''' The NF-e web service jobs as the example drives them, against the SEFAZ stand-in (SEFAZ_URL),
''' and the rejection paths the code handles. Each test makes NF-e of its own numbers.
''' </summary>
Public Class WebServicesTestes
    Implements IClassFixture(Of CertificadoTeste), IDisposable

    Private Const Emitente As String = "11222333000181"
    Private Const Destinatario As String = "44555666000199"
    Private ReadOnly _cert As CertificadoTeste
    Private ReadOnly _pasta As String = Path.Combine(Path.GetTempPath(), "galnevo-ws-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _ret As String, _aut As String
    ''' <summary>
    ''' Shared, so every test in the class draws invoice numbers, ranges and recipients from one
    ''' sequence.
    ''' </summary>
    Private Shared ReadOnly _sorteio As New Random()

    Public Sub New(ByVal cert As CertificadoTeste)
        _cert = cert
        _ret = Path.Combine(_pasta, "ret")
        _aut = Path.Combine(_pasta, "aut")
        Directory.CreateDirectory(_ret)
        Directory.CreateDirectory(_aut)
        ' The jobs run under Brazilian number and date formats on any machine.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-BR")
        ' Stops in the constructor when SEFAZ_URL is unset, instead of failing later inside a job.
        Assert.False(String.IsNullOrEmpty(Environment.GetEnvironmentVariable("SEFAZ_URL")), "SEFAZ_URL")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_pasta, True)
    End Sub

    Private Function Executa(ParamArray args As String()) As (Codigo As Integer, Saida As String)
        Dim saida As New StringWriter
        Dim o = Console.Out, e = Console.Error
        ' Both streams go to one writer, so the printed fields and any error text end up in Saida
        ' together.
        Console.SetOut(saida) : Console.SetError(saida)
        Try
            Return (Programa.Main(args), saida.ToString())
        Finally
            Console.SetOut(o) : Console.SetError(e)
        End Try
    End Function

    Private Shared Function Linha(ByVal saida As String, ByVal inicio As String) As String
        ' Returns the rest of the first line that starts with the prefix, trimmed. For example,
        ' "Protocolo: 135000000000001" with "Protocolo:" gives "135000000000001". First throws
        ' when no line matches.
        Return saida.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).First(Function(l) l.StartsWith(inicio)).Substring(inicio.Length).Trim()
    End Function

    ''' <summary>A signed NF-e of a new number (the test data's roteiro), as the example makes it.</summary>
    Private Function Assinada() As String
        Dim roteiro As String = Path.Combine(_pasta, "nfe.txt")
        Dim numero As Integer = _sorteio.Next(100000, 999999999)
        ' Replaces both numbers of the template line. For numero 123456789: 123456789 Mod 99999999
        ' = 23456790, so the line gets "|23456790|123456789|". Numbers below 99999999 keep their
        ' value, padded to 8 digits.
        File.WriteAllText(roteiro, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dados", "nfe.txt")).Replace("|12345678|1501|", "|" & (numero Mod 99999999).ToString("00000000") & "|" & numero & "|"))
        Dim r = Executa("gerar", roteiro, _pasta)
        Assert.True(r.Codigo = 0, r.Saida)
        ' The last printed line is the generated file. Its signed copy goes into _pasta with
        ' "-NFe" replaced by "-assinada".
        Dim assinado As String = Path.Combine(_pasta, Path.GetFileName(r.Saida.Trim().Split({vbLf}, StringSplitOptions.None).Last().Trim()).Replace("-NFe", "-assinada"))
        r = Executa("assinar", r.Saida.Trim().Split({vbLf}, StringSplitOptions.None).Last().Trim(), _cert.Serial, assinado, "infNFe")
        Assert.True(r.Codigo = 0, r.Saida)
        Return assinado
    End Function

    ''' <summary>An NF-e sent in a synchronous lot and authorized: its key, protocol and signed file.</summary>
    Private Function Autorizada() As (Chave As String, Protocolo As String, Arquivo As String)
        Dim arquivo As String = Assinada()
        ' "1" asks for a synchronous lot, and the asynchronous test passes "0". An empty
        ' authorized folder is passed in that case.
        Dim r = Executa("enviar", _cert.Serial, arquivo, _ret, _aut, "1")
        Assert.True(r.Codigo = 0, r.Saida)
        ' In synchronous mode, the protocol is the last space-separated token of the "Recibo:"
        ' line. The asynchronous test takes the first token as the receipt.
        Return (Path.GetFileName(arquivo).Substring(0, 44), Linha(r.Saida, "Recibo:").Split(" "c).Last(), arquivo)
    End Function

    Private Shared Function Carrega(ByVal arquivo As String) As XmlDocument
        Dim d As New XmlDocument
        d.Load(arquivo)
        Return d
    End Function

    <Fact>
    Public Sub EnviaLoteSincronoEGravaORetornoEONfeProc()
        Dim nota = Autorizada()
        ' The protocol is 15 digits and starts with 1.
        Assert.Matches("^1\d{14}$", nota.Protocolo)
        ' The reply holds more than one cStat; the second one must be 100.
        Assert.Equal("100", Carrega(Path.Combine(_ret, nota.Protocolo & "-InfRec.xml")).GetElementsByTagName("cStat")(1).InnerText)
        Dim proc = Carrega(Path.Combine(_aut, nota.Chave & "-procNFe.xml"))
        Assert.Equal("nfeProc", proc.DocumentElement.LocalName)
        Assert.Equal(nota.Protocolo, proc.GetElementsByTagName("nProt")(0).InnerText)
        Assert.Equal("NFe" & nota.Chave, DirectCast(proc.GetElementsByTagName("infNFe")(0), XmlElement).GetAttribute("Id"))
    End Sub

    <Fact>
    Public Sub MontaONfeProcDoRetornoSincrono()
        Dim nota = Autorizada()
        Dim pasta As String = Path.Combine(_pasta, "impressao")
        Directory.CreateDirectory(pasta)
        ' procnfe joins the signed file with the saved reply into a key-procNFe.xml in the given
        ' folder.
        Dim r = Executa("procnfe", nota.Arquivo, Path.Combine(_ret, nota.Protocolo & "-InfRec.xml"), pasta, "1")
        Assert.True(r.Codigo = 0, r.Saida)
        Dim proc = Carrega(Path.Combine(pasta, nota.Chave & "-procNFe.xml"))
        Assert.Equal("100", proc.GetElementsByTagName("protNFe")(0).Item("infProt").Item("cStat").InnerText)

        ' A reply that also carries another invoice's protocol, after this one's.
        Dim lote = Carrega(Path.Combine(_ret, nota.Protocolo & "-InfRec.xml"))
        Dim outro As XmlElement = CType(lote.GetElementsByTagName("protNFe")(0).CloneNode(True), XmlElement)
        ' Changes the key's character at index 25 to 9, or to 8 when it is already 9, so the
        ' cloned protocol belongs to a different key.
        outro("infProt")("chNFe").InnerText = nota.Chave.Substring(0, 25) & If(nota.Chave(25) = "9"c, "8", "9") & nota.Chave.Substring(26)
        outro("infProt")("nProt").InnerText = "135999999999999"
        lote.GetElementsByTagName("protNFe")(0).ParentNode.AppendChild(outro)
        lote.Save(Path.Combine(_pasta, "lote.xml"))
        r = Executa("procnfe", nota.Arquivo, Path.Combine(_pasta, "lote.xml"), pasta, "1")
        Assert.True(r.Codigo = 0, r.Saida)
        ' Even with a second protNFe after its own, the built nfeProc must carry this invoice's
        ' protocol.
        Assert.Equal(nota.Protocolo, Carrega(Path.Combine(pasta, nota.Chave & "-procNFe.xml")).GetElementsByTagName("nProt")(0).InnerText)
    End Sub

    <Fact>
    Public Sub EnviaLoteAssincronoEGravaORecibo()
        Dim r = Executa("enviar", _cert.Serial, Assinada(), _ret, "", "0")
        Assert.True(r.Codigo = 0, r.Saida)
        Dim recibo As String = Linha(r.Saida, "Recibo:").Split(" "c)(0)
        ' The receipt starts with 35 and has 15 digits.
        Assert.Matches("^35\d{13}$", recibo)
        Assert.Equal("103", Carrega(Path.Combine(_ret, recibo & "-rec.xml")).GetElementsByTagName("cStat")(0).InnerText)
    End Sub

    <Fact>
    Public Sub LoteComAssinaturaQueNaoConfereERejeitado()
        Dim arquivo As String = Assinada()
        ' Editing the recipient's name after signing makes the signature fail to match, and the
        ' lot is rejected with 297.
        File.WriteAllText(arquivo, File.ReadAllText(arquivo).Replace("CLIENTE TESTE SA", "CLIENTE ALTERADO SA"))
        Dim chave As String = Path.GetFileName(arquivo).Substring(0, 44)

        Dim r = Executa("enviar", _cert.Serial, arquivo, _ret, _aut, "1")
        Assert.Equal(1, r.Codigo)
        Assert.Contains("cStat 297", r.Saida)
        Assert.Single(Directory.GetFiles(_ret, "-InfRecERRO-*.xml"))
        Assert.False(File.Exists(Path.Combine(_aut, chave & "-procNFe.xml")))

        r = Executa("enviar", _cert.Serial, arquivo, _ret, "", "0")
        Assert.Contains("cStat 297", r.Saida)
        ' In asynchronous mode the rejection is saved under the key as key-recERRO.xml.
        Assert.True(File.Exists(Path.Combine(_ret, chave & "-recERRO.xml")))
    End Sub

    <Fact>
    Public Sub EnderecoQueNaoRespondeDaCStat999()
        Dim arquivo As String = Assinada()
        Dim sefaz As String = Environment.GetEnvironmentVariable("SEFAZ_URL")
        ' A local port that does not answer. The job must report cStat 999 with exit code 1, and
        ' Finally restores the address.
        Environment.SetEnvironmentVariable("SEFAZ_URL", "http://127.0.0.1:9")
        Try
            Dim r = Executa("enviar", _cert.Serial, arquivo, _ret, _aut, "1")
            Assert.Equal(1, r.Codigo)
            Assert.Contains("cStat 999", r.Saida)
        Finally
            Environment.SetEnvironmentVariable("SEFAZ_URL", sefaz)
        End Try
    End Sub

    <Fact>
    Public Sub ConsultaPelaChave()
        Dim nota = Autorizada()
        Dim r = Executa("consultar", _cert.Serial, nota.Chave, _ret)
        Assert.True(r.Codigo = 0, r.Saida)
        Assert.Contains("cStat 100", r.Saida)
        Assert.Equal(nota.Protocolo, Linha(r.Saida, "Protocolo:"))
        ' The consultation reply is saved under the key.
        Assert.True(File.Exists(Path.Combine(_ret, nota.Chave & "-sitNFe.xml")))
    End Sub

    <Fact>
    Public Sub CancelaEAConsultaMostraCancelada()
        Dim nota = Autorizada()
        Dim r = Executa("cancelar", _cert.Serial, nota.Chave, nota.Protocolo, _ret, _aut, "CANCELAMENTO POR ERRO DE DIGITACAO")
        Assert.True(r.Codigo = 0, r.Saida)
        ' The event file is named after event type "110111", the key and sequence "01".
        Dim proc = Carrega(Path.Combine(_aut, "110111" & nota.Chave & "01-procEventoNfe.xml"))
        Assert.Equal("135", proc.GetElementsByTagName("retEvento")(0).Item("infEvento").Item("cStat").InnerText)
        ' After the cancellation, consulting the key shows cStat 101 instead of 100.
        Assert.Contains("cStat 101", Executa("consultar", _cert.Serial, nota.Chave, _ret).Saida)
    End Sub

    <Fact>
    Public Sub CancelamentoRejeitadoGravaOErroEDevolveONumeroDoLote()
        Dim nota = Autorizada()
        ' A protocol that does not belong to the invoice gets 222. The error file is written under
        ' the event Id, and the cancellation lot counter file holds 0.
        Dim r = Executa("cancelar", _cert.Serial, nota.Chave, "135999999999999", _ret, _aut, "CANCELAMENTO POR ERRO DE DIGITACAO")
        Assert.Equal(1, r.Codigo)
        Assert.Contains("cStat 222", r.Saida)
        Assert.True(File.Exists(Path.Combine(_ret, "110111" & nota.Chave & "01-sit-can_ERRO.xml")))
        Assert.Equal("0", Carrega(Path.Combine(_ret, "NumLoteCan.xml")).DocumentElement.InnerText)
    End Sub

    <Fact>
    Public Sub EnviaCartaDeCorrecao()
        Dim nota = Autorizada()
        Dim r = Executa("cce", _cert.Serial, nota.Chave, _ret, _aut, "ENDERECO DE ENTREGA: RUA B, 20")
        Assert.True(r.Codigo = 0, r.Saida)
        Dim proc = Carrega(Path.Combine(_aut, "110110" & nota.Chave & "01-procEventoNfe.xml"))
        Assert.Equal("ENDERECO DE ENTREGA: RUA B, 20", proc.GetElementsByTagName("xCorrecao")(0).InnerText)
        Assert.Equal(Linha(r.Saida, "Protocolo:"), proc.GetElementsByTagName("nProt")(0).InnerText)

        ' Angle brackets and an ampersand in the correction go as text.
        r = Executa("cce", _cert.Serial, nota.Chave, _ret, _aut, "ITEM 1 <CAIXA> & TAMPA", "2")
        Assert.True(r.Codigo = 0, r.Saida)
        Assert.Equal("ITEM 1 <CAIXA> & TAMPA", Carrega(Path.Combine(_aut, "110110" & nota.Chave & "02-procEventoNfe.xml")).GetElementsByTagName("xCorrecao")(0).InnerText)
    End Sub

    <Fact>
    Public Sub InutilizaUmaFaixa()
        ' The range ends at inicio + 2; at most 900000001, still nine digits.
        Dim inicio As Integer = _sorteio.Next(1000000, 900000000)
        Dim r = Executa("inutilizar", _cert.Serial, _ret, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schemas"), "35", Emitente, "55", "1",
                        inicio.ToString(), (inicio + 2).ToString(), "2025", "NUMERACAO PULADA POR FALHA NO SISTEMA")
        Assert.True(r.Codigo = 0, r.Saida)
        ' The reply is saved under the protocol printed by the job.
        Dim ret = Carrega(Path.Combine(_ret, Linha(r.Saida, "Protocolo:") & "-staInu.xml"))
        Assert.Equal((inicio + 2).ToString(), ret.GetElementsByTagName("nNFFin")(0).InnerText)
    End Sub

    <Fact>
    Public Sub ConsultaOCadastroDoEmitente()
        Autorizada()
        Dim r = Executa("cadastro", _cert.Serial, _ret, "35", Emitente)
        Assert.True(r.Codigo = 0, r.Saida)
        Assert.Equal("EMPRESA EXEMPLO LTDA", Linha(r.Saida, "Nome:"))
        Assert.True(File.Exists(Path.Combine(_ret, Emitente & "-sitCad.xml")))
    End Sub

    <Fact>
    Public Sub DistribuicaoPelaChaveDescompactaODocumento()
        Dim nota = Autorizada()
        ' With the key as the last argument, distribution returns that single document, saved as
        ' key-DistInf.xml.
        Dim r = Executa("distribuicao", _cert.Serial, _ret, Destinatario, "", "", nota.Chave)
        Assert.True(r.Codigo = 0, r.Saida)
        Assert.Contains("cStat 138", r.Saida)
        Assert.Equal(nota.Protocolo, Carrega(Path.Combine(_ret, nota.Chave & "-DistInf.xml")).GetElementsByTagName("nProt")(0).InnerText)
    End Sub

    ''' <summary>An NF-e of the emitter for the recipient, handed to the stand-in as the SEFAZ holds it; its key.</summary>
    Private Shared Function NFeRecebida(ByVal destinatario As String, Optional ByVal emitenteCPF As String = "") As String
        ' Builds a 44-character key: 2 + 4 (yyMM) + 14 (emitter) + 5 + 9 random digits + 1 + 8
        ' random digits + 1. The random parts keep keys from repeating across runs.
        Dim chave As String = "35" & Date.Now.ToString("yyMM") & Emitente & "55001" & _sorteio.Next(100000000, 999999999) & "1" & _sorteio.Next(10000000, 99999999) & "0"
        Dim agora As String = Date.Now.ToString("yyyy-MM-ddTHH:mm:sszzz")
        Using w As New Net.WebClient()
            ' TrimEnd avoids a double slash when SEFAZ_URL already ends with one.
            w.UploadString(Environment.GetEnvironmentVariable("SEFAZ_URL").TrimEnd("/"c) & "/documentos",
                $"<nfeProc xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""4.00""><NFe><infNFe Id=""NFe{chave}"" versao=""4.00""><ide><tpNF>1</tpNF><dhEmi>{agora}</dhEmi></ide>" &
                $"<emit>{If(emitenteCPF = "", $"<CNPJ>{Emitente}</CNPJ>", $"<CPF>{emitenteCPF}</CPF>")}<xNome>EMITENTE</xNome><IE>1</IE></emit><dest><CNPJ>{destinatario}</CNPJ></dest><total><ICMSTot><vNF>10.00</vNF></ICMSTot></total></infNFe></NFe>" &
                $"<protNFe versao=""4.00""><infProt><chNFe>{chave}</chNFe><dhRecbto>{agora}</dhRecbto><nProt>135000000000001</nProt><digVal>AAAA</digVal><cStat>100</cStat></infProt></protNFe></nfeProc>")
        End Using
        Return chave
    End Function

    <Fact>
    Public Sub DistribuicaoGravaResumoEventoENFeCompletaSobASuaChave()
        ' A random 14-character recipient, "9" + 8 digits + "00019", so the query returns only
        ' this test's documents.
        Dim destinatario As String = "9" & _sorteio.Next(10000000, 99999999) & "00019"
        Dim ciente As String = NFeRecebida(destinatario), outra As String = NFeRecebida(destinatario)
        Dim doProdutor As String = NFeRecebida(destinatario, "12345678909")
        ' Only the first document gets a manifest (ciencia) before distribution is queried.
        Assert.Equal(0, Executa("manifesto", _cert.Serial, _ret, _aut, ciente, destinatario, "ciencia").Codigo)

        Dim r = Executa("distribuicao", _cert.Serial, _ret, destinatario, "0")

        Assert.True(r.Codigo = 0, r.Saida)
        Assert.Contains("cStat 138", r.Saida)
        ' An issuer with a CPF (a rural producer) is saved and listed like the others.
        Assert.Equal("12345678909", Carrega(Path.Combine(_ret, doProdutor & "-DistInf.xml")).GetElementsByTagName("CPF")(0).InnerText)
        Assert.Equal("nfeProc", Carrega(Path.Combine(_ret, ciente & "-DistInf.xml")).DocumentElement.LocalName)
        ' The document with a manifest comes as a full nfeProc and the others as resNFe. The
        ' manifest event is saved under "210210" + key + "1".
        Assert.Equal("resNFe", Carrega(Path.Combine(_ret, outra & "-DistInf.xml")).DocumentElement.LocalName)
        Assert.Equal("procEventoNFe", Carrega(Path.Combine(_ret, "210210" & ciente & "1-DistInf.xml")).DocumentElement.LocalName)
        ' No document may be saved under an empty key.
        Assert.False(File.Exists(Path.Combine(_ret, "-DistInf.xml")))
    End Sub

    <Fact>
    Public Sub ManifestoDoDestinatario()
        Dim nota = Autorizada()
        ' Each pair is the manifest command and the event type expected in the file name.
        For Each tipo In {("ciencia", "210210"), ("confirmacao", "210200")}
            Dim r = Executa("manifesto", _cert.Serial, _ret, _aut, nota.Chave, Destinatario, tipo.Item1)
            Assert.True(r.Codigo = 0, r.Saida)
            Assert.True(File.Exists(Path.Combine(_aut, tipo.Item2 & nota.Chave & "01-procEventoNfe.xml")))
        Next
        Dim outra = Autorizada()
        For Each tipo In {("desconhecimento", "210220", ""), ("naorealizada", "210240", "MERCADORIA DEVOLVIDA NA PORTARIA")}
            ' Desconhecimento uses the second invoice, and naorealizada a fresh one. The third
            ' item is the justification, left empty for desconhecimento.
            Dim nova = If(tipo.Item1 = "desconhecimento", outra, Autorizada())
            Dim r = Executa("manifesto", _cert.Serial, _ret, _aut, nova.Chave, Destinatario, tipo.Item1, tipo.Item3)
            Assert.True(r.Codigo = 0, r.Saida)
            Assert.True(File.Exists(Path.Combine(_aut, tipo.Item2 & nova.Chave & "01-procEventoNfe.xml")))
        Next
    End Sub

    <Fact>
    Public Sub ManifestoRejeitadoDevolveONumeroDoLoteDoManifesto()
        Dim nota = Autorizada()
        Assert.Equal(0, Executa("manifesto", _cert.Serial, _ret, _aut, nota.Chave, Destinatario, "ciencia").Codigo)
        Dim lote As String = Carrega(Path.Combine(_ret, "NumLoteManif.xml")).DocumentElement.InnerText
        ' Repeating the same manifest is rejected with 573. The manifest lot number file must keep
        ' the value it had after the first one.
        Dim r = Executa("manifesto", _cert.Serial, _ret, _aut, nota.Chave, Destinatario, "ciencia")
        Assert.Equal(1, r.Codigo)
        Assert.Contains("cStat 573", r.Saida)
        Assert.Equal(lote, Carrega(Path.Combine(_ret, "NumLoteManif.xml")).DocumentElement.InnerText)
        ' A rejected manifest must not create the cancellation lot counter file.
        Assert.False(File.Exists(Path.Combine(_aut, "NumLoteCan.xml")))
    End Sub
End Class
