' Drives the example program's Main in-process with the same argument lists a user would type
' (gerar, assinar, assinar-nfce, validar, gerar-mdfe, validar-mdfe), and also calls the validator,
' signer and certificate classes directly. The class fixture builds one CertificadoTeste for all
' tests here and hands it to each instance, whose serial selects the signing certificate. Each
' test instance gets its own temporary folder, deleted in Dispose. Gera runs a generating command
' and takes the written file's path from its output, and Assina signs that file into a fixed name
' in the same folder, so a test chains generate, sign, then load and check.
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Threading
Imports Exemplo

''' <summary>
''' The jobs of GALNEVO as the example program drives them (generate, sign, sign NFC-e, validate),
''' and the error paths the code checks.
''' </summary>
Public Class GALNEVOTestes
    Implements IClassFixture(Of CertificadoTeste), IDisposable

    ''' <summary>
    ''' Access key of the note generated from Dados/nfe.txt; the tests expect it in the output file
    ''' name and, prefixed with "NFe", in the infNFe Id.
    ''' </summary>
    Private Const ChaveNFe As String = "35250111222333000181550010000015011123456781"
    Private ReadOnly _cert As CertificadoTeste
    Private ReadOnly _pasta As String = Path.Combine(Path.GetTempPath(), "galnevo-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Test output folder, which holds the Dados inputs and the Schemas folder the validators read.
    ''' </summary>
    Private ReadOnly _base As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly _schemas As String

    Public Sub New(ByVal cert As CertificadoTeste)
        _cert = cert
        Directory.CreateDirectory(_pasta)
        _schemas = Path.Combine(_base, "Schemas")
        ' Amounts in the generated XML are still asserted with a dot separator (for example
        ' "4.32") under this culture.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-BR")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_pasta, True)
    End Sub

    ''' <summary>Runs the example with these arguments; gives its exit code and what it wrote.</summary>
    Private Function Executa(ParamArray args As String()) As (Codigo As Integer, Saida As String, Erro As String)
        ' Both streams are captured so a failing assertion can show what the program wrote to
        ' stderr.
        Dim saida As New StringWriter, erro As New StringWriter
        Dim o = Console.Out, e = Console.Error
        Console.SetOut(saida) : Console.SetError(erro)
        Try
            ' Tuple items are evaluated left to right, so Main finishes before the writers are
            ' read and the text is complete.
            Return (Programa.Main(args), saida.ToString(), erro.ToString())
        Finally
            ' Restores the console even when Main throws, so later tests write to the real console
            ' again.
            Console.SetOut(o) : Console.SetError(e)
        End Try
    End Function

    Private Function Dado(ByVal nome As String) As String
        Return Path.Combine(_base, "Dados", nome)
    End Function

    Private Function Gera(ByVal roteiro As String, Optional ByVal comando As String = "gerar") As String
        Dim r = Executa(comando, Dado(roteiro), _pasta)
        Assert.True(r.Codigo = 0, r.Erro)
        ' The program's last non-empty output line is the path of the file it wrote. Splitting on
        ' LF alone leaves a trailing CR on CRLF output, which Trim removes.
        Return r.Saida.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Last().Trim()
    End Function

    Private Function Assina(ByVal xml As String, ByVal tag As String) As String
        Dim saida As String = Path.Combine(_pasta, "assinado.xml")
        ' Every call writes to the same assinado.xml, so a second Assina in one test overwrites
        ' the first result.
        Dim r = Executa("assinar", xml, _cert.Serial, saida, tag)
        Assert.True(r.Codigo = 0, r.Erro)
        Return saida
    End Function

    Private Shared Function Carrega(ByVal arquivo As String) As XmlDocument
        ' Whitespace is kept because the signature's digest covers the exact text of the signed
        ' element; dropping it would make CheckSignature fail.
        Dim d As New XmlDocument With {.PreserveWhitespace = True}
        d.Load(arquivo)
        Return d
    End Function

    Private Shared Function Texto(ByVal d As XmlDocument, ByVal tag As String, Optional ByVal i As Integer = 0) As String
        ' Takes the i-th match in document order, so index 1 reads the tag inside the second item.
        Return d.GetElementsByTagName(tag)(i).InnerText
    End Function

    Private Sub ConfereAssinatura(ByVal d As XmlDocument, ByVal id As String)
        Dim s As New SignedXml(d)
        s.LoadXml(DirectCast(d.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0), XmlElement))
        ' With True only the signature is checked against the fixture certificate's public key,
        ' not its chain.
        Assert.True(s.CheckSignature(_cert.Certificado, True))
        Assert.Equal(SignedXml.XmlDsigRSASHA1Url, s.SignedInfo.SignatureMethod)
        ' The first reference must point to the signed element by its Id, as in "#NFe" followed by
        ' the key.
        Assert.Equal("#" & id, DirectCast(s.SignedInfo.References(0), Reference).Uri)
    End Sub

    <Fact>
    Public Sub GeraNFeComDoisItensEImpostos()
        Dim arquivo As String = Gera("nfe.txt")
        Assert.Equal(Path.Combine(_pasta, ChaveNFe & "-NFe.xml"), arquivo)
        Dim d = Carrega(arquivo)
        Assert.Equal("NFe" & ChaveNFe, d.GetElementsByTagName("infNFe")(0).Attributes("Id").Value)
        Assert.Equal("1", Texto(d, "cDV"))
        Assert.Equal(2, d.GetElementsByTagName("det").Count)
        Assert.Equal("4.32", Texto(d, "vICMS", 1))
        Assert.Equal("0.41", Texto(d, "vPIS"))
        Assert.Equal("1.82", Texto(d, "vCOFINS", 1))
        Assert.Equal("2.5000000", Texto(d, "vUnCom"))
        Assert.Equal("49.00", Texto(d, "vNF"))

        ' A recipient's CPF as it is usually typed, with dots and dash.
        Dim roteiro As String = Path.Combine(_pasta, "nfe-cpf.txt")
        ' Replaces the recipient's CNPJ in the script with a punctuated CPF. The assertions below
        ' expect 123.456.789-09 to come out as 12345678909 in a CPF element, with no CNPJ element.
        File.WriteAllText(roteiro, File.ReadAllText(Dado("nfe.txt")).Replace("|44555666000199|", "|123.456.789-09|"))
        Dim dest = Carrega(Gera(roteiro)).GetElementsByTagName("dest")(0)
        Assert.Equal("12345678909", dest("CPF").InnerText)
        Assert.Null(dest("CNPJ"))
    End Sub

    <Fact>
    Public Sub AssinaNFeComOCertificadoDoSerial()
        Dim d = Carrega(Assina(Gera("nfe.txt"), "infNFe"))
        ConfereAssinatura(d, "NFe" & ChaveNFe)
        ' After signing, the shared SerialNumeros on TELVARIX_Certificado holds the serial the
        ' program was given.
        Assert.Equal(_cert.Serial, TELVARIX_Certificado.SerialNumeros)
    End Sub

    <Fact>
    Public Sub AssinaNFCeEAcrescentaOQRCode()
        Dim nfce As String = Gera("nfce.txt")
        ' The generated file is named key & "-NFe.xml", so its first 44 characters are the note's
        ' key.
        Dim chave As String = Path.GetFileName(nfce).Substring(0, 44)
        Dim saida As String = Path.Combine(_pasta, "nfce-assinada.xml")
        Dim r = Executa("assinar-nfce", nfce, _cert.Serial, saida, "SEGREDO123", "000001", "2.00")
        Assert.True(r.Codigo = 0, r.Erro)
        Dim d = Carrega(saida)
        ConfereAssinatura(d, "NFe" & chave)
        Dim dados As String = chave & "|2|2|000001"
        ' Expected hash: SHA-1 over the UTF-8 of the data followed directly by "SEGREDO123",
        ' printed as uppercase hex with the dashes removed (40 characters). The qrCode text must
        ' end with "?p=", then key|2|2|000001, then "|" and this hash.
        Dim hash As String = BitConverter.ToString(SHA1.Create().ComputeHash(Encoding.UTF8.GetBytes(dados & "SEGREDO123"))).Replace("-", "")
        Assert.EndsWith("?p=" & dados & "|" & hash, Texto(d, "qrCode"))
        ' Whitespace nodes are kept, so only element children are counted; infNFeSupl must be the
        ' root's second element.
        Assert.Equal("infNFeSupl", d.DocumentElement.ChildNodes.OfType(Of XmlElement)().ElementAt(1).LocalName)
    End Sub

    <Fact>
    Public Sub ValidaNFeAssinadaEApontaAFaltaDeAssinatura()
        Dim nfe As String = Gera("nfe.txt")
        Dim v As New TELVARIX_Validar
        ' An unsigned note fails schema validation with cStat "1", and the reason names the
        ' missing Signature; the same note signed then passes through the program.
        Assert.False(v.ValidarXml(nfe, _schemas))
        Assert.Equal("1", v.Retorno.cStat)
        Assert.Contains("Signature", v.Retorno.xMotivo)
        Dim r = Executa("validar", Assina(nfe, "infNFe"), _schemas)
        Assert.True(r.Codigo = 0, r.Erro)
    End Sub

    <Fact>
    Public Sub ValidaMDFeAssinado()
        Dim mdfe As String = Gera("mdfe.txt", "gerar-mdfe")
        Dim r = Executa("validar-mdfe", Assina(mdfe, "infMDFe"), _schemas)
        Assert.True(r.Codigo = 0, r.Erro)
    End Sub

    <Fact>
    Public Sub ValidaOPedidoDeStatusDoMDFe()
        ' The request MDFe_StatusServico writes.
        Dim xml As String = "<?xml version=""1.0"" encoding=""UTF-8""?><consStatServMDFe xmlns=""http://www.portalfiscal.inf.br/mdfe"" versao=""3.00""><tpAmb>2</tpAmb><xServ>STATUS</xServ></consStatServMDFe>"
        Dim v As New MDFe_Validar
        ' With an empty path the third argument is validated as XML text. A dropped closing tag
        ' gives cStat 999 (parse error), and an unexpected element gives "1" (schema error).
        Assert.True(v.ValidarXml("", _schemas, xml), v.Retorno.xMotivo)
        Assert.False(v.ValidarXml("", _schemas, xml.Replace("</xServ>", "")))
        Assert.Equal("999", v.Retorno.cStat)
        ' A schema error is not carried into the next validation.
        Assert.False(v.ValidarXml("", _schemas, xml.Replace("<xServ>", "<extra/><xServ>")))
        Assert.Equal("1", v.Retorno.cStat)
        ' The same validator passes again after two failures, so no earlier error remains in its
        ' state.
        Assert.True(v.ValidarXml("", _schemas, xml), v.Retorno.xMotivo)
    End Sub

    <Fact>
    Public Sub ValidarSemArquivoSemSchemaOuComXmlQuebrado()
        Dim v As New TELVARIX_Validar
        ' Each failure has its own code: 2 for a missing file, 3 for a missing schema folder, 999
        ' for XML that does not parse.
        Assert.False(v.ValidarXml(Path.Combine(_pasta, "nao-existe.xml"), _schemas))
        Assert.Equal("2", v.Retorno.cStat)
        Dim nfe As String = Gera("nfe.txt")
        Assert.False(v.ValidarXml(nfe, Path.Combine(_pasta, "sem-schemas")))
        Assert.Equal("3", v.Retorno.cStat)
        Dim quebrado As String = Path.Combine(_pasta, "quebrado.xml")
        File.WriteAllText(quebrado, File.ReadAllText(nfe).Replace("</infNFe>", ""))
        Assert.False(v.ValidarXml(quebrado, _schemas))
        Assert.Equal("999", v.Retorno.cStat)
        ' Broken before any element the validator knows: the parse error, not a missing schema.
        File.WriteAllText(quebrado, "<NFe")
        Assert.False(v.ValidarXml(quebrado, _schemas))
        Assert.Equal("999", v.Retorno.cStat)
    End Sub

    <Fact>
    Public Sub AssinarXmlQuebradoOuSemATag()
        ' Looking up the fixture's serial returns that certificate's subject string.
        Assert.Equal(_cert.Certificado.Subject, New TELVARIX_Certificado().Certificado(_cert.Serial))
        Dim a As New TELVARIX_Assinatura
        Dim quebrado As String = Path.Combine(_pasta, "quebrado.xml")
        File.WriteAllText(quebrado, "<NFe><infNFe Id=""NFe1"">")
        ' Unclosed XML yields cStat 999; a tag absent from the document is named in xMotivo. In
        ' neither case is the output file created.
        Assert.False(a.Assinar(quebrado, "infNFe", Path.Combine(_pasta, "s.xml")))
        Assert.Equal("999", a.Retorno.cStat)
        Assert.False(a.Assinar(Gera("nfe.txt"), "infEvento", Path.Combine(_pasta, "s.xml")))
        Assert.Contains("infEvento", a.Retorno.xMotivo)
        Assert.False(File.Exists(Path.Combine(_pasta, "s.xml")))
    End Sub

    <Fact>
    Public Sub SerialErradoNaoAssina()
        ' For an unknown serial the code opens the certificate dialog, which Mono lacks, then a warning
        ' box; with no display that box cannot wait for a user.
        Environment.SetEnvironmentVariable("DISPLAY", Nothing)
        ' An unknown serial makes the program exit with 1 and write "nao encontrado" to stderr,
        ' and no signed file appears.
        Dim r = Executa("assinar", Gera("nfe.txt"), "00DEADBEEF", Path.Combine(_pasta, "s.xml"))
        Assert.Equal(1, r.Codigo)
        Assert.Contains("nao encontrado", r.Erro)
        Assert.False(File.Exists(Path.Combine(_pasta, "s.xml")))
    End Sub

    <Fact>
    Public Sub GerarMDFeEmPastaInexistente()
        ' An output folder that does not exist is refused with exit code 1 and a message about the
        ' path.
        Dim r = Executa("gerar-mdfe", Dado("mdfe.txt"), Path.Combine(_pasta, "nao-existe"))
        Assert.Equal(1, r.Codigo)
        Assert.Contains("Caminho para gravar o XML", r.Erro)
    End Sub
End Class
