Imports System.IO
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Enums and helpers shared by the NF-e, NFC-e and MDF-e classes: XML file and string
''' conversions, the readers of the SEFAZ replies and the codes of the states.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Partial Public Module Util

    Public Enum eAmbiente
        Producao = 1
        Homologacao = 2
    End Enum

    ''' <summary>
    ''' Same numbers as tpEmis; BuscaURL reads 1 (normal), 6 (SVC-AN) and 7 (SVC-RS).
    ''' </summary>
    Public Enum TipoEmissao
        NORMAL = 1
        CONTINGENCIA_FS = 2
        CONTINGENCIA_SCAN = 3
        CONTINGENCIA_DPEC = 4
        CONTINGENCIA_FSDA = 5
        CONTINGENCIA_SVCAN = 6
        CONTINGENCIA_SVCRS = 7
        CONTINGENCIA_OFFLINE = 9
    End Enum

    Public Enum NFeNFCE
        NFE = 55
        NFCE = 65
    End Enum

    Public Enum eLote
        LoteNFe = 1
        LoteCCe = 2
        LoteCan = 3
        LoteManif = 4
    End Enum

    ''' <summary>
    ''' Payment method (tPag), written with two digits.
    ''' </summary>
    Public Enum cMP
        Dinheiro = 1
        Cheque = 2
        CartaoCredito = 3
        CartaoDebito = 4
        CreditoLoja = 5
        ValeAlimentacao = 10
        ValeRefeicao = 11
        ValePresente = 12
        ValeCombustivel = 13
        BoletoBancario = 15
        DepositoBancario = 16
        PIX = 17
        TransferenciaBancaria = 18
        ProgramaFidelidade = 19
        SemPagamento = 90
        Outros = 99
    End Enum

    ''' <summary>
    ''' tpIntegra of the card group; NaoUsar leaves the group out.
    ''' </summary>
    Public Enum CartaoIntegrado
        NaoUsar = 0
        Integrado = 1
        NaoIntegrado = 2
    End Enum

    Public Enum TipoLogo
        Vertical = 1
        Horizontal = 2
    End Enum

    ''' <summary>
    ''' Loads an XML text into a document (the form the web service proxies take).
    ''' </summary>
    Public Function StringTOXml(ByVal XML As String) As XmlDocument
        Dim doc As New XmlDocument
        doc.LoadXml(XML)
        Return doc
    End Function

    ''' <summary>
    ''' Reads an XML file and returns its text without the XML declaration.
    ''' </summary>
    Public Function XmlToString(ByVal Arquivo As String) As String
        Dim doc As New XmlDocument
        doc.Load(Arquivo)
        If doc.FirstChild IsNot Nothing AndAlso doc.FirstChild.NodeType = XmlNodeType.XmlDeclaration Then
            doc.RemoveChild(doc.FirstChild)
        End If
        Return doc.OuterXml
    End Function

    Public Function StringXmlToStream(ByVal strXml As String) As MemoryStream
        Return TELVARIX_LerXML.StringXmlToStream(strXml)
    End Function

    ''' <summary>
    ''' Writes the XML text to the file, creating or overwriting it (UTF-8 without BOM).
    ''' </summary>
    Public Sub GravarXML(ByVal Arquivo As String, ByVal XML As String)
        File.WriteAllText(Arquivo, XML, New UTF8Encoding(False))
    End Sub

    Public Function VerificaDiretorio(ByVal Pasta As String) As Boolean
        Return Trim(Pasta & "") <> "" AndAlso Directory.Exists(Pasta)
    End Function

    Public Function VerificaFile(ByVal Arquivo As String) As Boolean
        Return Trim(Arquivo & "") <> "" AndAlso File.Exists(Arquivo)
    End Function

    ''' <summary>
    ''' Each character of the text as two lower-case hex digits.
    ''' </summary>
    Public Function StringToHex(ByVal Texto As String) As String
        Dim sb As New StringBuilder
        For Each b As Byte In Encoding.UTF8.GetBytes(Texto)
            sb.Append(b.ToString("x2"))
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' SHA-1 of the text as hex digits.
    ''' </summary>
    Public Function StringToSHA(ByVal Texto As String) As String
        Using sha As SHA1 = SHA1.Create()
            Dim sb As New StringBuilder
            For Each b As Byte In sha.ComputeHash(Encoding.UTF8.GetBytes(Texto))
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString
        End Using
    End Function

    ''' <summary>
    ''' Number of decimals the value carries (at most 10).
    ''' </summary>
    Public Function QuantidadeCasasDecimais(ByVal Valor As Decimal) As Integer
        Dim casas As Integer = 0
        Valor = Math.Abs(Valor)
        While casas < 10 AndAlso Valor <> Decimal.Truncate(Valor)
            Valor *= 10D
            casas += 1
        End While
        Return casas
    End Function

    ''' <summary>
    ''' Text of the first element with this name, or "" when there is none.
    ''' </summary>
    Private Function Tag(ByVal no As XmlNode, ByVal Nome As String) As String
        Dim lista As XmlNodeList
        If TypeOf no Is XmlDocument Then
            lista = DirectCast(no, XmlDocument).GetElementsByTagName(Nome)
        Else
            lista = DirectCast(no, XmlElement).GetElementsByTagName(Nome)
        End If
        If lista.Count = 0 Then Return ""
        Return lista(0).InnerText
    End Function

    ''' <summary>
    ''' Reads retEnviNFe (asynchronous lot): the receipt in infRec, or the rejection.
    ''' </summary>
    Public Function RetornoRecepcao(ByVal XML As String) As TELVARIX_RETORNORECEPCAO
        Dim r As New TELVARIX_RETORNORECEPCAO
        Try
            Dim doc As XmlDocument = StringTOXml(XML)
            r.tpAmb = Tag(doc, "tpAmb")
            r.verAplic = Tag(doc, "verAplic")
            r.cStat = Tag(doc, "cStat")
            r.xMotivo = Tag(doc, "xMotivo")
            r.cUF = Tag(doc, "cUF")
            r.dhRecbto = Tag(doc, "dhRecbto")
            r.nRec = Tag(doc, "nRec")
            r.tMed = Tag(doc, "tMed")
            r.ChaveNFe = Tag(doc, "chNFe")
        Catch ex As Exception
            r.xMotivo = ex.Message
            r.cStat = "999"
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Reads retEnvEvento: the lot status, then the retEvento's (it overwrites cStat and xMotivo).
    ''' </summary>
    Public Function RetornoEvento(ByVal XML As String) As TELVARIX_RETORNOEVENTO
        Dim r As New TELVARIX_RETORNOEVENTO
        Try
            Dim doc As XmlDocument = StringTOXml(XML)
            r.tpAmb = Tag(doc, "tpAmb")
            r.verAplic = Tag(doc, "verAplic")
            r.cUF = Tag(doc, "cOrgao")
            r.cStat = Tag(doc, "cStat")
            r.xMotivo = Tag(doc, "xMotivo")
            Dim ev As XmlNodeList = doc.GetElementsByTagName("infEvento")
            If ev.Count > 0 Then
                Dim e As XmlElement = DirectCast(ev(0), XmlElement)
                r.ID = e.GetAttribute("Id")
                r.cStat = Tag(e, "cStat")
                r.xMotivo = Tag(e, "xMotivo")
                r.chNFe = Tag(e, "chNFe")
                r.tpEvento = Tag(e, "tpEvento")
                r.xEvento = Tag(e, "xEvento")
                r.nSeqEvento = Tag(e, "nSeqEvento")
                r.CNPJDest = Tag(e, "CNPJDest")
                r.emailDest = Tag(e, "emailDest")
                r.dhRegEvento = Tag(e, "dhRegEvento")
                r.nProt = Tag(e, "nProt")
            End If
        Catch ex As Exception
            r.xMotivo = ex.Message
            r.cStat = "999"
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Reads retInutNFe.
    ''' </summary>
    Public Function RetornoInutiliza(ByVal XML As String) As TELVARIX_RETORNOINUTILIZA
        Dim r As New TELVARIX_RETORNOINUTILIZA
        Try
            Dim doc As XmlDocument = StringTOXml(XML)
            Dim inf As XmlNodeList = doc.GetElementsByTagName("infInut")
            If inf.Count > 0 Then r.ID = DirectCast(inf(0), XmlElement).GetAttribute("Id")
            r.tpAmb = Tag(doc, "tpAmb")
            r.verAplic = Tag(doc, "verAplic")
            r.cStat = Tag(doc, "cStat")
            r.xMotivo = Tag(doc, "xMotivo")
            r.cUF = Tag(doc, "cUF")
            r.ano = Tag(doc, "ano")
            r.CNPJ = Tag(doc, "CNPJ")
            r.modelo = Tag(doc, "mod")
            r.serie = Tag(doc, "serie")
            r.nNFIni = Tag(doc, "nNFIni")
            r.nNFFin = Tag(doc, "nNFFin")
            r.dhRecbto = Tag(doc, "dhRecbto")
            r.nProt = Tag(doc, "nProt")
        Catch ex As Exception
            r.xMotivo = ex.Message
            r.cStat = "999"
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Reads retConsSitNFe; the protocol's values (protNFe) are those of the NF-e.
    ''' </summary>
    Public Function RetornoConsulta(ByVal XML As String) As TELVARIX_RETORNOCONSULTANFE
        Dim r As New TELVARIX_RETORNOCONSULTANFE
        Try
            Dim doc As XmlDocument = StringTOXml(XML)
            r.tpAmb = Tag(doc, "tpAmb")
            r.verAplic = Tag(doc, "verAplic")
            r.cStat = Tag(doc, "cStat")
            r.xMotivo = Tag(doc, "xMotivo")
            r.cUF = Tag(doc, "cUF")
            r.DataConsulta = Tag(doc, "dhRecbto")
            r.ChaveNFe = Tag(doc, "chNFe")
            Dim prot As XmlNodeList = doc.GetElementsByTagName("infProt")
            If prot.Count > 0 Then
                Dim p As XmlElement = DirectCast(prot(0), XmlElement)
                r.ID = p.GetAttribute("Id")
                r.dhRecbto = Tag(p, "dhRecbto")
                r.nProt = Tag(p, "nProt")
            End If
        Catch ex As Exception
            r.xMotivo = ex.Message
            r.cStat = "999"
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Reads a service status reply (retConsStatServ, retConsStatServMDFe, retConsMDFeNaoEnc).
    ''' </summary>
    Public Function RetornoStatus(ByVal XML As String) As TELVARIX_RETORNOSTATUS
        Dim r As New TELVARIX_RETORNOSTATUS
        Try
            Dim doc As XmlDocument = StringTOXml(XML)
            r.tpAmb = Tag(doc, "tpAmb")
            r.verAplic = Tag(doc, "verAplic")
            r.cStat = Tag(doc, "cStat")
            r.xMotivo = Tag(doc, "xMotivo")
            r.cUF = Tag(doc, "cUF")
            r.dhRecbto = Tag(doc, "dhRecbto")
            r.tMed = Tag(doc, "tMed")
            r.dhRetorno = Tag(doc, "dhRetorno")
            r.xObs = Tag(doc, "xObs")
        Catch ex As Exception
            r.xMotivo = ex.Message
            r.cStat = "999"
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Reads retConsCad (consulta cadastro): status, date and the first taxpayer's IE and CNPJ.
    ''' </summary>
    Public Function LerReciboConsulta(ByVal XML As String) As TELVARIX_RETORNO
        Dim r As New TELVARIX_RETORNO
        Try
            Dim doc As XmlDocument = StringTOXml(XML)
            r.cStat = Tag(doc, "cStat")
            r.xMotivo = Tag(doc, "xMotivo")
            r.DataConsulta = Tag(doc, "dhCons")
            Dim cad As XmlNodeList = doc.GetElementsByTagName("infCad")
            If cad.Count > 0 Then
                r.CNPJDest = Tag(cad(0), "CNPJ")
                r.xObs = Tag(cad(0), "xNome")
            End If
        Catch ex As Exception
            r.xMotivo = ex.Message
            r.cStat = "999"
        End Try
        Return r
    End Function

    ''' <summary>
    ''' State code (IBGE) to its abbreviation; an unknown code gives "".
    ''' </summary>
    Public Function ConverteEstado(ByVal CodigoEstado As Integer) As String
        Select Case CodigoEstado
            Case 11 : Return "RO"
            Case 12 : Return "AC"
            Case 13 : Return "AM"
            Case 14 : Return "RR"
            Case 15 : Return "PA"
            Case 16 : Return "AP"
            Case 17 : Return "TO"
            Case 21 : Return "MA"
            Case 22 : Return "PI"
            Case 23 : Return "CE"
            Case 24 : Return "RN"
            Case 25 : Return "PB"
            Case 26 : Return "PE"
            Case 27 : Return "AL"
            Case 28 : Return "SE"
            Case 29 : Return "BA"
            Case 31 : Return "MG"
            Case 32 : Return "ES"
            Case 33 : Return "RJ"
            Case 35 : Return "SP"
            Case 41 : Return "PR"
            Case 42 : Return "SC"
            Case 43 : Return "RS"
            Case 50 : Return "MS"
            Case 51 : Return "MT"
            Case 52 : Return "GO"
            Case 53 : Return "DF"
            Case Else : Return ""
        End Select
    End Function

End Module
