' Builds a request to invalidate a range of NFe numbers (nNFIni to nNFFin), signs it, validates it
' against the schema folder and sends it to the state web service with the loaded client
' certificate. InutilizaNFe runs the whole path in order: certificate and input checks, XML
' assembly, optional save of the request, signing by TELVARIX_Assinatura, validation by
' TELVARIX_Validar, the SOAP call and optional save of the reply. Status and messages reach the
' caller only through Retorno. Proxy is applied to the call only when its IP is filled.
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography

<Microsoft.VisualBasic.ComClass()>
Public Class TELVARIX_Inutiliza

    ''' <summary>
    ''' Replaced at the start of every InutilizaNFe call and again by the parsed reply, so it holds
    ''' only the outcome of the last call.
    ''' </summary>
    Private _Retorno As TELVARIX_RETORNOINUTILIZA
    Public Property Retorno() As TELVARIX_RETORNOINUTILIZA
        Set(ByVal value As TELVARIX_RETORNOINUTILIZA)
            Me._Retorno = value
        End Set
        Get
            Return Me._Retorno
        End Get
    End Property

    Private _proxy As TELVARIX_PROXY
    Public Property Proxy() As TELVARIX_PROXY
        Set(ByVal value As TELVARIX_PROXY)
            Me._proxy = value
        End Set
        Get
            Return Me._proxy
        End Get
    End Property



    Public Function InutilizaNFe(ByVal SalvaRetorno As String,
                                 ByVal PastaSchema As String,
                                 ByVal nfeModelo As String,
                                 ByVal nfeSerie As String,
                                 ByVal nfeNumeroInicial As String,
                                 ByVal nfeNumeroFinal As String,
                                 ByVal nfeAno As String,
                                 ByVal nfeCNPJ As String,
                                 ByVal nfeJustificativa As String,
                                 ByVal CodigoEstado As Byte,
                                 ByVal Ambiente As Util.eAmbiente,
                                 Optional ByVal ContigenciaScan As Util.TipoEmissao = Util.TipoEmissao.NORMAL,
                                 Optional ByVal VersaoAtualNfe As String = "4.00",
                                 Optional ByVal Modelo As Util.NFeNFCE = Util.NFeNFCE.NFE) As Boolean

        Dim bRes As Boolean = False
        Dim oNode As XmlElement
        Dim objAssinatura As New TELVARIX_Assinatura
        Dim objValidar As New TELVARIX_Validar
        Dim sArquivoXML As String = ""
        Dim sRetorno As String = ""


        Retorno = New TELVARIX_RETORNOINUTILIZA
        ' With no certificate subject loaded, a selection is attempted with empty arguments; if it
        ' fails the method returns False with only xMotivo set.
        If Trim(TELVARIX_Certificado.sSubject & "") = "" Then
            If Not TELVARIX_Certificado.SelecionarCertificado("", "") Then
                Retorno.xMotivo = "Verifique Certificado"
                Return bRes
            End If
        End If
        ' These early exits return the default False with xMotivo set and no cStat.
        If Ambiente <= 0 Then
            Retorno.xMotivo = "Você precisa selecionar o ambiente de consulta."
            Exit Function
        End If

        If CodigoEstado <= 0 Then
            Retorno.xMotivo = "Você precisa selecionar o estado de consulta."
            Exit Function
        End If

        ' Both folders get a trailing backslash so file names can be appended directly; an empty
        ' SalvaRetorno stays empty and turns off every file write below.
        If SalvaRetorno.Trim <> "" Then
            If Right(SalvaRetorno, 1) <> "\" Then
                SalvaRetorno &= "\"
            End If
        End If

        If PastaSchema.Trim <> "" Then
            If Right(PastaSchema, 1) <> "\" Then
                PastaSchema &= "\"
            End If
        End If


        ' The model is normalised to two digits, so "5" becomes "05"; a non-numeric value makes
        ' CDbl throw before any XML is built.
        nfeModelo = CDbl(nfeModelo).ToString("00")

        If Len(nfeAno) = 4 Then
            nfeAno = Right(nfeAno, 2)
        End If

        sArquivoXML = "<?xml version=""1.0"" encoding=""utf-8""?>"
        sArquivoXML &= "<inutNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""" & VersaoAtualNfe & """>"
        ' The Id joins "ID", cUF, year, CNPJ, two-digit model, series padded to 3 digits and both
        ' numbers padded to 9. For example, series "1" gives "001" and start "15" gives
        ' "000000015". The same sequence names the saved files.
        sArquivoXML &= "<infInut Id=""ID" & CodigoEstado & nfeAno & nfeCNPJ & nfeModelo & CDbl(nfeSerie).ToString("000") & CDbl(nfeNumeroInicial).ToString("000000000") & CDbl(nfeNumeroFinal).ToString("000000000") & """>"
        sArquivoXML &= "<tpAmb>" & Ambiente & "</tpAmb>"
        sArquivoXML &= "<xServ>INUTILIZAR</xServ>"
        sArquivoXML &= "<cUF>" & CodigoEstado & "</cUF>"
        sArquivoXML &= "<ano>" & nfeAno.Trim & "</ano>"
        sArquivoXML &= "<CNPJ>" & nfeCNPJ.Trim & "</CNPJ>"
        sArquivoXML &= "<mod>" & nfeModelo.Trim & "</mod>"
        ' The series element carries the plain integer, so "001" becomes 1 here while the Id keeps
        ' the padded form.
        sArquivoXML &= "<serie>" & Convert.ToInt16(nfeSerie.Trim) & "</serie>"
        sArquivoXML &= "<nNFIni>" & nfeNumeroInicial & "</nNFIni>"
        sArquivoXML &= "<nNFFin>" & nfeNumeroFinal & "</nNFFin>"
        ' SecurityElement.Escape replaces &, <, >, quotes and apostrophes so the free-text
        ' justification cannot break the XML.
        sArquivoXML &= "<xJust>" & System.Security.SecurityElement.Escape(nfeJustificativa.Trim) & "</xJust>"
        sArquivoXML &= "</infInut></inutNFe>"

        Dim XML As String

        If Not SalvaRetorno.Trim = "" Then
            XML = SalvaRetorno & CodigoEstado & nfeAno & nfeCNPJ & nfeModelo & CDbl(nfeSerie).ToString("000") & CDbl(nfeNumeroInicial).ToString("000000000") & CDbl(nfeNumeroFinal).ToString("000000000") & "-pedinut.xml"
        End If
        If Not SalvaRetorno.Trim = "" Then
            Util.GravarXML(XML, sArquivoXML)
        End If

        ' Assinar signs the infInut element; on success its signed string replaces sArquivoXML, so
        ' validation and the web call both use the signed text.
        If Not objAssinatura.Assinar(XML, "infInut", XML, sArquivoXML) Then
            Retorno.xMotivo = "Não assinado,verifique Certificado!!!" & vbCr & objAssinatura.Retorno.xMotivo
            Retorno.cStat = "999"
            Return bRes
        Else
            sArquivoXML = objAssinatura.vXMLStringAssinado
        End If

        If Not objValidar.ValidarXml(XML, PastaSchema, sArquivoXML) Then
            Retorno.xMotivo = objValidar.Retorno.xMotivo
            Retorno.cStat = "999"
            Return bRes
        End If

        Dim objWsProt As nfeinutilizacao4.NFeInutilizacao4 = Nothing

        Try
            objWsProt = New nfeinutilizacao4.NFeInutilizacao4

            If Modelo = Util.NFeNFCE.NFE Then
                objWsProt.Url = URL.BuscaURL(CodigoEstado, Ambiente, ContigenciaScan).UrlNfeInutilizacao
            Else
                objWsProt.Url = URL.BuscaURL(CodigoEstado, Ambiente, ContigenciaScan).NFCEInutilizacao
            End If
            If Trim(Me.Proxy.IP & "") <> "" Then
                Global.GALNEVO.Proxy.InicializaServicoProxy(objWsProt, Me.Proxy)
            End If

            ' ServicePointManager is process-wide, so this sets TLS 1.2 for every later connection
            ' in the process, not only this call.
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
            objWsProt.ClientCertificates.Add(TELVARIX_Certificado.oCertificado)
            objWsProt.Timeout = 120000
            objWsProt.InitializeLifetimeService()

            oNode = objWsProt.nfeInutilizacaoNF(Util.StringTOXml(sArquivoXML))

            objWsProt.Dispose()
            objWsProt = Nothing
        Catch ex As Exception
            Retorno.xMotivo = ex.Message
            Retorno.cStat = "999"
            Return bRes
        Finally
            If objWsProt IsNot Nothing Then objWsProt.Dispose()
        End Try

        sRetorno = oNode.OuterXml

        Retorno = Util.RetornoInutiliza(sRetorno)

        If Not SalvaRetorno.Trim = "" Then
            ' A reply with a protocol number is saved under that number; otherwise the file is
            ' named ERRO_ plus the same key used in the Id.
            If Trim(Retorno.nProt) <> "" Then
                Util.GravarXML(SalvaRetorno & Retorno.nProt & "-staInu.xml", sRetorno)
            Else
                Util.GravarXML(SalvaRetorno & "ERRO_" & CodigoEstado & nfeAno & nfeCNPJ & nfeModelo & CDbl(nfeSerie).ToString("000") & CDbl(nfeNumeroInicial).ToString("000000000") & CDbl(nfeNumeroFinal).ToString("000000000") & "-staInu.xml", sRetorno)
            End If
        End If

        ' True means a reply was received and parsed, not that the range was accepted; callers
        ' read cStat and xMotivo in Retorno for that.
        bRes = True

        Return bRes

    End Function

    ''' <summary>
    ''' Creating Proxy here keeps the Me.Proxy.IP check in InutilizaNFe from hitting a null object
    ''' when no proxy is configured.
    ''' </summary>
    Public Sub New()
        Me.Proxy = New TELVARIX_PROXY
    End Sub
End Class
