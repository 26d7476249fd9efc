' Runs the example program's MDF-e commands in-process through Programa.Main and checks what comes
' back: the exit code, the "name: value" lines it prints, and the XML files it leaves behind.
' GeraAssinado makes a signed MDF-e from the test data under a random number. Autoriza takes that
' file through mdfe-enviar and mdfe-retorno to get an authorized key and protocol, which the event
' tests then pass to Evento. Each test instance works in a temporary folder of its own with ret,
' aut and tmp subfolders, and Dispose deletes it. Tests that point SEFAZ_URL elsewhere put it back
' in a Finally block.
Imports Exemplo

''' <summary>
''' The MDF-e jobs as the example drives them against the SEFAZ stand-in (SEFAZ_URL): generate with
''' every group, send the lot, query the receipt, include a driver, close, cancel, list the open
''' MDF-e, service status; and the rejections the code handles.
''' </summary>
Public Class MDFeTestes
    Implements IClassFixture(Of CertificadoTeste), IDisposable

    Private Const CNPJ As String = "11222333000181"
    ''' <summary>
    ''' Shared across instances, so the tests in this class draw their MDF-e numbers from one
    ''' sequence instead of each seeding a new generator.
    ''' </summary>
    Private Shared ReadOnly _sorteio As New Random()
    Private ReadOnly _cert As CertificadoTeste
    ''' <summary>
    ''' The GUID suffix gives each test instance its own folder, so tests never read one another's
    ''' files.
    ''' </summary>
    Private ReadOnly _pasta As String = Path.Combine(Path.GetTempPath(), "galnevo-mdfe-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _schemas As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schemas")
    ''' <summary>
    ''' _ret collects requests and replies, _aut the authorized procMDFe files, and _tmp the event
    ''' working files such as canErro and canProt.
    ''' </summary>
    Private ReadOnly _ret, _aut, _tmp As String

    Public Sub New(ByVal cert As CertificadoTeste)
        _cert = cert
        ' CreateDirectory also creates _pasta. FullName gives the absolute path that the jobs
        ' receive as an argument.
        _ret = Directory.CreateDirectory(Path.Combine(_pasta, "ret")).FullName
        _aut = Directory.CreateDirectory(Path.Combine(_pasta, "aut")).FullName
        _tmp = Directory.CreateDirectory(Path.Combine(_pasta, "tmp")).FullName
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete removes everything the jobs wrote. xUnit builds a new instance for
        ' each test, so this cleanup runs after every test.
        Directory.Delete(_pasta, True)
    End Sub

    ''' <summary>Runs the example; gives its exit code and what it printed.</summary>
    Private Function Executa(ParamArray args As String()) As (Codigo As Integer, Saida As String)
        Dim saida As New StringWriter
        Dim o = Console.Out, e = Console.Error
        ' Out and Error share one writer, so a failure message lands in the same Saida string that
        ' the assertions show.
        Console.SetOut(saida) : Console.SetError(saida)
        Try
            Return (Programa.Main(args), saida.ToString())
        Finally
            ' Restoring the console in Finally keeps later tests' output intact even when Main
            ' throws.
            Console.SetOut(o) : Console.SetError(e)
        End Try
    End Function

    ''' <summary>A job of the example with the test certificate; gives the fields it printed.</summary>
    Private Function Job(ByVal comando As String, ParamArray args As String()) As Dictionary(Of String, String)
        ' Every job takes the command first and the test certificate's serial second; the caller's
        ' arguments follow.
        Dim r = Executa({comando, _cert.Serial}.Concat(args).ToArray())
        ' codigo and saida are seeded before parsing. Printed fields are only added when absent,
        ' so output cannot overwrite these two keys.
        Dim campos As New Dictionary(Of String, String) From {{"codigo", CStr(r.Codigo)}, {"saida", r.Saida}}
        For Each linha In r.Saida.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim i = linha.IndexOf(": ")
            ' Only the first occurrence of a field is kept. A line such as "cStat: 100" gives
            ' campos("cStat") = "100". A line without ": ", or starting with it, is skipped. Trim
            ' drops the carriage return left by splitting on LF alone.
            If i > 0 AndAlso Not campos.ContainsKey(linha.Substring(0, i)) Then campos(linha.Substring(0, i)) = linha.Substring(i + 2).Trim()
        Next
        Return campos
    End Function

    ''' <summary>Generates the full MDF-e under a number of its own (the stand-in keeps every key) and signs it.</summary>
    Private Function GeraAssinado(ByRef numero As String) As String
        ' ByRef lets the caller reuse the number for mdfe-enviar and for the nMDF check. Next
        ' excludes its upper bound, so the number falls between 1000 and 999999998.
        numero = CStr(_sorteio.Next(1000, 999999999))
        Dim roteiro As String = Path.Combine(_pasta, "roteiro.txt")
        ' The template's number 78, which appears after "|1|", is replaced by the drawn one. If
        ' the template lacked that exact text, every test would generate number 78.
        File.WriteAllText(roteiro, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Dados", "mdfe-completo.txt")).Replace("|1|78|", "|1|" & numero & "|"))
        Dim r = Executa("gerar-mdfe", roteiro, _pasta)
        Assert.True(r.Codigo = 0, r.Saida)
        ' The last printed line is the generated file's path. The signed copy keeps the same name
        ' with "-ass.xml" in place of "-mdfe.xml".
        Dim gerado As String = r.Saida.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Last().Trim()
        Dim assinado As String = gerado.Replace("-mdfe.xml", "-ass.xml")
        ' "infMDFe" names the element that assinar signs.
        r = Executa("assinar", gerado, _cert.Serial, assinado, "infMDFe")
        Assert.True(r.Codigo = 0, r.Saida)
        Return assinado
    End Function

    ''' <summary>Sends the lot and queries its receipt; gives the key and the authorization protocol.</summary>
    Private Function Autoriza() As (Chave As String, Protocolo As String)
        Dim numero As String = Nothing
        Dim assinado As String = GeraAssinado(numero)
        ' The key is the first 44 characters of the file name. The unauthorized key used at the
        ' end of the file has the same length.
        Dim chave As String = Path.GetFileName(assinado).Substring(0, 44)
        ' "35" matches the cUF the events report, and "2" matches tpAmb=2 in the QR code. The
        ' number is the one drawn by GeraAssinado.
        Dim envio = Job("mdfe-enviar", _ret, assinado, "35", "2", numero)
        ' mdfe-retorno needs the nRec printed by the send. Anything other than cStat 100 fails the
        ' test and shows the job's output.
        Dim retorno = Job("mdfe-retorno", _ret, _aut, assinado, envio("nRec"), "35", "2", chave)
        Assert.True(retorno("cStat") = "100", retorno("saida"))
        Return (chave, retorno("nProt"))
    End Function

    Private Function Evento(ByVal comando As String, ByVal chave As String, ByVal protocolo As String, ParamArray resto As String()) As Dictionary(Of String, String)
        ' Fixed argument order for every event command: tmp, ret, schemas, UF, key, protocol, CNPJ
        ' and timestamp, then the event's own arguments, then "2" last. The first test of the
        ' final case passes the same order explicitly.
        Return Job(comando, {_tmp, _ret, _schemas, "35", chave, protocolo, CNPJ, "10/01/2025 18:00:00"}.Concat(resto).Concat({"2"}).ToArray())
    End Function

    Private Shared Function Carrega(ByVal arquivo As String) As XmlDocument
        Dim d As New XmlDocument
        d.Load(arquivo)
        Return d
    End Function

    <Fact>
    Public Sub GeraMDFeComTodosOsGruposEQRCode()
        Dim numero As String = Nothing
        Dim assinado As String = GeraAssinado(numero)
        Dim d = Carrega(assinado)
        For Each grupo In {"veicReboque", "peri", "seg", "tot", "lacres", "autXML", "infAdic", "infRespTec"}
            ' Each optional group must appear exactly once in the signed MDF-e.
            Assert.True(d.GetElementsByTagName(grupo).Count = 1, grupo)
        Next
        Dim chave As String = Path.GetFileName(assinado).Substring(0, 44)
        ' The QR code URL is built from the key and tpAmb 2, so it changes with every generated
        ' number.
        Assert.Equal("https://dfe-portal.svrs.rs.gov.br/mdfe/QRCode?chMDFe=" & chave & "&tpAmb=2", d.GetElementsByTagName("qrCodMDFe")(0).InnerText)
        Assert.Equal(numero, d.GetElementsByTagName("nMDF")(0).InnerText)
        Dim r = Executa("validar-mdfe", assinado, _schemas)
        Assert.True(r.Codigo = 0, r.Saida)
    End Sub

    <Fact>
    Public Sub EnviaOLoteERecebeORecibo()
        Dim numero As String = Nothing
        Dim assinado As String = GeraAssinado(numero)
        Dim envio = Job("mdfe-enviar", _ret, assinado, "35", "2", numero)
        Assert.Equal("0", envio("codigo"))
        Assert.Equal("103", envio("cStat"))
        Assert.Equal(15, envio("nRec").Length)
        ' The lot file is named after the number padded to 15 digits. For example, 78 gives
        ' "000000000000078-envLotMDFe.xml".
        Assert.Equal("enviMDFe", Carrega(Path.Combine(_ret, CLng(numero).ToString("000000000000000") & "-envLotMDFe.xml")).DocumentElement.LocalName)
        Assert.Equal(envio("nRec"), Carrega(Path.Combine(_ret, envio("nRec") & "-rec.xml")).GetElementsByTagName("nRec")(0).InnerText)
    End Sub

    <Fact>
    Public Sub ConsultaOReciboEGravaOMDFeAutorizado()
        Dim mdfe = Autoriza()
        ' The reply is saved under the protocol, while the authorized file in _aut is saved under
        ' the key.
        Assert.True(File.Exists(Path.Combine(_ret, mdfe.Protocolo & "-InfRec.xml")))
        Dim proc As String = Path.Combine(_aut, mdfe.Chave & "-procMDFe.xml")
        Dim d = Carrega(proc)
        Assert.Equal(mdfe.Protocolo, d.GetElementsByTagName("nProt")(0).InnerText)
        Dim r = Executa("validar-mdfe", proc, _schemas)
        Assert.True(r.Codigo = 0, r.Saida)
    End Sub

    <Fact>
    Public Sub SemPastaDeRetornoOAutorizadoFicaNaPastaDosAutorizados()
        Dim numero As String = Nothing
        Dim assinado As String = GeraAssinado(numero)
        Dim chave As String = Path.GetFileName(assinado).Substring(0, 44)
        Dim envio = Job("mdfe-enviar", _ret, assinado, "35", "2", numero)
        ' With a return folder that does not exist, the job still authorizes. The InfRecERRO file
        ' and the procMDFe both land in the authorized folder.
        Dim retorno = Job("mdfe-retorno", Path.Combine(_pasta, "nao-existe"), _aut, assinado, envio("nRec"), "35", "2", chave)
        Assert.True(retorno("cStat") = "100", retorno("saida"))
        Assert.True(File.Exists(Path.Combine(_aut, envio("nRec") & "-InfRecERRO.xml")))
        Assert.Equal(retorno("nProt"), Carrega(Path.Combine(_aut, chave & "-procMDFe.xml")).GetElementsByTagName("nProt")(0).InnerText)
    End Sub

    <Fact>
    Public Sub IncluiCondutor()
        Dim mdfe = Autoriza()
        ' The last argument is the driver's sequence. It becomes the two-digit suffix of the event
        ' Id, as the second call checks with "10".
        Dim r = Evento("mdfe-condutor", mdfe.Chave, mdfe.Protocolo, "MARIA SOUZA", "98765432100", "2")
        Assert.Equal("135", r("cStat"))
        ' The event reply reports the MDF-e key in a field named chNFe.
        Assert.Equal(mdfe.Chave, r("chNFe"))
        Assert.Equal("35", r("cUF"))
        Dim proc = Carrega(Path.Combine(_ret, mdfe.Chave & "-procIncCondMDFe.xml"))
        Assert.Equal("98765432100", proc.GetElementsByTagName("CPF")(0).InnerText)
        Assert.Equal(r("nProt"), proc.GetElementsByTagName("nProt")(0).InnerText)
        ' From the tenth driver on, the sequence in the event's Id keeps its two digits.
        r = Evento("mdfe-condutor", mdfe.Chave, mdfe.Protocolo, "JOSE LIMA", "12345678909", "10")
        Assert.Equal("135", r("cStat"))
        ' Id = event type "110114" + 44-digit key + "10", that is 52 characters.
        Assert.Equal("110114" & mdfe.Chave & "10", r("ChaveEvento"))
    End Sub

    <Fact>
    Public Sub EncerraSaiDosNaoEncerradosENaoCancelaMais()
        Dim mdfe = Autoriza()
        ' Right after authorization the MDF-e must be listed as open with its key and protocol.
        Dim abertos = Job("mdfe-naoencerrados", CNPJ, "35", "2")
        Assert.Equal("111", abertos("cStat"))
        Assert.Contains("MDF-e aberto: " & mdfe.Chave & " " & mdfe.Protocolo, abertos("saida"))

        Dim r = Evento("mdfe-encerrar", mdfe.Chave, mdfe.Protocolo, "10/01/2025", "33", "3304557")
        Assert.Equal("135", r("cStat"))
        Assert.Equal("3304557", Carrega(Path.Combine(_ret, mdfe.Chave & "-procEncMDFe.xml")).GetElementsByTagName("cMun")(0).InnerText)
        ' Once closed, the key no longer appears in the open list.
        Assert.DoesNotContain(mdfe.Chave, Job("mdfe-naoencerrados", CNPJ, "35", "2")("saida"))

        ' A cancellation's Id uses event type "110111" and sequence "01". The rejection file is
        ' named after it.
        Dim idCanc As String = "110111" & mdfe.Chave & "01"
        r = Evento("mdfe-cancelar", mdfe.Chave, mdfe.Protocolo, "CANCELAMENTO POR ERRO DE DIGITACAO")
        ' Cancelling after closing is rejected: the job exits with 1, writes the error file in
        ' tmp, and writes no procCancMDFe.
        Assert.Equal("609", r("cStat"))
        Assert.Equal("1", r("codigo"))
        Assert.True(File.Exists(Path.Combine(_tmp, idCanc & "-canErro.xml")))
        Assert.False(File.Exists(Path.Combine(_ret, mdfe.Chave & "-procCancMDFe.xml")))
    End Sub

    <Fact>
    Public Sub CancelaMDFe()
        Dim mdfe = Autoriza()
        Dim r = Evento("mdfe-cancelar", mdfe.Chave, mdfe.Protocolo, "CANCELAMENTO POR ERRO DE DIGITACAO")
        Assert.Equal("135", r("cStat"))
        Dim proc = Carrega(Path.Combine(_ret, mdfe.Chave & "-procCancMDFe.xml"))
        Assert.Equal("procEventoMDFe", proc.DocumentElement.LocalName)
        ' procEventoMDFe holds more than one tpEvento; the second one is checked.
        Assert.Equal("110111", proc.GetElementsByTagName("tpEvento")(1).InnerText)
        Assert.True(File.Exists(Path.Combine(_tmp, "110111" & mdfe.Chave & "01-canProt.xml")))
    End Sub

    <Fact>
    Public Sub StatusDoServico()
        Dim r = Job("mdfe-status", _ret, "35", "2")
        Assert.Equal("0", r("codigo"))
        Assert.Equal("107", r("cStat"))
        Assert.Equal("35", r("cUF"))
        ' A fresh ret folder must end up with exactly one status reply file.
        Assert.Single(Directory.GetFiles(_ret, "*-sta.xml"))
    End Sub

    <Fact>
    Public Sub LoteRejeitadoArquivoFaltandoEEnderecoMorto()
        Dim numero As String = Nothing
        Dim assinado As String = GeraAssinado(numero)
        ' Changing xNome after signing breaks the signature. The lot is then rejected with 297 and
        ' nothing reaches the authorized folder.
        File.WriteAllText(assinado, File.ReadAllText(assinado).Replace("<xNome>EMPRESA EXEMPLO LTDA</xNome>", "<xNome>OUTRA EMPRESA</xNome>"))
        Dim envio = Job("mdfe-enviar", _ret, assinado, "35", "2", numero)
        Dim retorno = Job("mdfe-retorno", _ret, _aut, assinado, envio("nRec"), "35", "2", Path.GetFileName(assinado).Substring(0, 44))
        Assert.Equal("297", retorno("cStat"))
        Assert.True(File.Exists(Path.Combine(_ret, envio("nRec") & "-InfRecERRO.xml")))
        Assert.Empty(Directory.GetFiles(_aut))

        ' A missing input file is reported as cStat 999 with "não encontrado" rather than as an
        ' exception.
        Dim r = Job("mdfe-enviar", _ret, Path.Combine(_pasta, "nao-existe.xml"), "35", "2", numero)
        Assert.Equal("999", r("cStat"))
        Assert.Contains("não encontrado", r("xMotivo"))

        Dim sefaz As String = Environment.GetEnvironmentVariable("SEFAZ_URL")
        ' Points the service at a local port that does not answer. Finally restores the address so
        ' later tests still reach the service.
        Environment.SetEnvironmentVariable("SEFAZ_URL", "http://127.0.0.1:9")
        Try
            r = Job("mdfe-status", _ret, "35", "2")
        Finally
            Environment.SetEnvironmentVariable("SEFAZ_URL", sefaz)
        End Try
        ' An unreachable service makes the job exit with 1 and print cStat 999.
        Assert.Equal("1", r("codigo"))
        Assert.Equal("999", r("cStat"))
    End Sub

    <Fact>
    Public Sub EventoSemSchemaNaoEEnviadoEEventoDeMDFeDesconhecido()
        ' A key the service never authorized, used with a made-up protocol.
        Dim chave As String = "35250111222333000181580010000000011000000010"
        ' Without a schema folder, the event fails with 999 before it is sent, so no incCondErro
        ' file is written.
        Dim r = Job("mdfe-condutor", _tmp, _ret, Path.Combine(_pasta, "sem-schemas"), "35", chave, "935250000000001", CNPJ, "10/01/2025 18:00:00", "MARIA SOUZA", "98765432100", "1", "2")
        Assert.Equal("999", r("cStat"))
        Assert.Contains("schema", r("xMotivo"))
        Assert.False(File.Exists(Path.Combine(_tmp, "110114" & chave & "01-incCondErro.xml")))

        ' With schemas, the same event is sent and rejected with 217. The rejection is saved in
        ' tmp under the event Id, and no procIncCondMDFe is written.
        r = Evento("mdfe-condutor", chave, "935250000000001", "MARIA SOUZA", "98765432100", "1")
        Assert.Equal("217", r("cStat"))
        Assert.Equal("1", r("codigo"))
        Assert.True(File.Exists(Path.Combine(_tmp, "110114" & chave & "01-incCondErro.xml")))
        Assert.False(File.Exists(Path.Combine(_ret, chave & "-procIncCondMDFe.xml")))
    End Sub
End Class
