' Builds, signs, validates and sends the closing event (tpEvento 110112) for an MDF-e, and reports
' the service's answer through Retorno. EncerraMDFe first checks the folders, certificate,
' environment and state code. It then writes the raw event to a temporary file, has
' TELVARIX_Assinatura sign infEvento into -EventoEnc.xml, and validates it against the schema
' folder. The signed text goes to the event reception web service, and MDFe_Util.RetornoEventoMDFe
' parses the reply. The reply is saved as -encProt.xml or -encErro.xml; an accepted reply is also
' merged with the signed event into {chMDFe}-procEncMDFe.xml under SalvaRetorno. The Boolean
' result is True only for cStat 135.
Imports System.Xml
Imports MessagingToolkit.QRCode.Codec
Imports System.Drawing.Drawing2D
Imports System.IO
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports System.Xml.Schema


<ComClass()> _
Public Class MDFe_Encerramento

    ''' <summary>
    ''' Backing field for Retorno, shared by calls on the same instance. EncerraMDFe resets it at
    ''' the start and replaces it with the parsed reply once the service answers.
    ''' </summary>
    Private _Retorno As TELVARIX_RETORNOEVENTO

    Public Property Retorno() As TELVARIX_RETORNOEVENTO
        Get
            Return _Retorno
        End Get
        Set(ByVal value As TELVARIX_RETORNOEVENTO)
            _Retorno = value
        End Set
    End Property

    'grava arquivo {chMDFe}-procEncMDFe.xml Se for autorizado é criado este arquivo
    'encProt.xml    Se for autorizado é gravado este arquivo com o retorno de aceito
    '-encErro.xml   Se for negado, gravo este arquivo com o retorno de erro
    '-EventoEnc.xml Grava evento assinado para consulta posterior.
    Public Function EncerraMDFe(ByVal PastaArqTemporario As String, ByVal SalvaRetorno As String, ByVal Schema As String, _
                                  ByVal codEstado As Integer, ByVal chMDFe As String, _
                                  ByVal nProtocolo As String, ByVal CNPJ As String, _
                                  ByVal dataEvento As String, ByVal dataEnc As String, _
                                  ByVal codUF As Integer, ByVal codMun As String, _
                                  ByVal Ambiente As Util.eAmbiente, _
                                  Optional ByVal Contigencia As Util.TipoEmissao = Util.TipoEmissao.NORMAL, _
                                  Optional ByVal VersaoAtualMDFe As String = "3.00", _
                                  Optional ByVal TZD As TELVARIX_DIVERSOS.eTZD = TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) As Boolean

        ' Each early exit below returns False, the function's default value, with cStat 999 and a
        ' reason left in Retorno.
        Dim oAssinatura As New TELVARIX_Assinatura
        Dim oValidar As New MDFe_Validar

        Retorno = New TELVARIX_RETORNOEVENTO
        Dim xmlDoc As XmlElement
        Dim Retorno_XML As Boolean = False
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 ' Forca o uso do TLS1.2

        'Verificar se diretorio existe
        If Util.VerificaDiretorio(PastaArqTemporario) Then
            ' A folder that fails the check falls back to the system temp path; a usable one gets
            ' a trailing backslash so names can be appended.
            If Right(PastaArqTemporario.Trim, 1) <> "\" Then PastaArqTemporario = PastaArqTemporario + "\"
        Else
            PastaArqTemporario = System.IO.Path.GetTempPath
        End If
        ' The certificate is selected only when TELVARIX_Certificado holds no subject yet. Its
        ' oCertificado is later added to the web service client.
        If Trim(TELVARIX_Certificado.sSubject & "") = "" Then
            If Not TELVARIX_Certificado.SelecionarCertificado("", "") Then
                ' Carrega Certificado
                Retorno.xMotivo = "Verifique Certificado"
                Retorno.cStat = "999"
                Exit Function
            End If
        End If
        'Validacoes
        ' 1 ambiente - Verificar se esta informado ambiente para consulta'
        If Ambiente <= 0 Then
            Retorno.cStat = "999"
            Retorno.xMotivo = "Você precisa selecionar o ambiente de consulta."
            Exit Function

        End If
        '2 codEstado - Estado onde será realizado o Envio do Enventro
        If codEstado <= 0 Then
            Retorno.cStat = "999"
            Retorno.xMotivo = "Você precisa selecionar o estado de consulta."
            Exit Function

        Else
            ' The output folder has no fallback, so a failed check ends the call with cStat 999.
            If Util.VerificaDiretorio(SalvaRetorno) Then
                If SalvaRetorno.Trim <> "" Then
                    If Right(SalvaRetorno, 1) <> "\" Then SalvaRetorno = SalvaRetorno + "\"
                End If
            Else
                Retorno.xMotivo = "Informe diretorio para salvar retorno"
                Retorno.cStat = "999"
                Exit Function
            End If
        End If
        ' Schema is passed to ValidarXml as a folder path ending in a backslash.
        If Right(Schema.Trim, 1) <> "\" Then Schema = Schema + "\"

        Dim XMLAss As String
        Dim xmlEvento As XmlElement

        'Monta Evento de Encerramento--------------------------------------------------------------------------'
        Dim idevento As String
        ' The suffix is fixed at 01 and nSeqEvento at 1, so each closing request for the same key
        ' yields the same Id. It also reuses the same temporary file names, so for a key K the Id
        ' is always 110112 + K + 01.
        idevento = "110112" & chMDFe.Trim & "01"
        'tpEvento + chDfe + la posição do evento
        Dim ArquivoGrava As StreamWriter
        ' Opened outside the Try, so a failure creating this file propagates to the caller as an
        ' exception.
        ArquivoGrava = System.IO.File.CreateText(PastaArqTemporario + idevento + "-pedEnc.xml")
        Dim ws As MDFeRecepcaoEvento.RecepcaoEvento = Nothing
        Try
            ArquivoGrava.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
            ArquivoGrava.WriteLine("<eventoMDFe xmlns=""http://www.portalfiscal.inf.br/mdfe"" versao=""" + VersaoAtualMDFe + """>")
            ArquivoGrava.WriteLine("<infEvento Id=""ID" & idevento & """>")
            ' cOrgao and the SOAP header use codEstado, while cUF inside evEncMDFe uses the
            ' separate codUF argument.
            ArquivoGrava.WriteLine("<cOrgao>" & codEstado & "</cOrgao>")
            ArquivoGrava.WriteLine("<tpAmb>" & Ambiente & "</tpAmb>")
            ArquivoGrava.WriteLine("<CNPJ>" & TELVARIX_DIVERSOS.FormataCampo(CNPJ, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 14, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</CNPJ>")
            ArquivoGrava.WriteLine("<chMDFe>" & chMDFe & "</chMDFe>")
            ArquivoGrava.WriteLine("<dhEvento>" & TELVARIX_DIVERSOS.FormataCampo(dataEvento, TELVARIX_DIVERSOS.FormatarEM.DataHora, "", TZD) & "</dhEvento>")
            ArquivoGrava.WriteLine("<tpEvento>110112</tpEvento>")

            ArquivoGrava.WriteLine("<nSeqEvento>1</nSeqEvento>")
            ArquivoGrava.WriteLine("<detEvento versaoEvento=""" + VersaoAtualMDFe + """>")
            ArquivoGrava.WriteLine("<evEncMDFe>")
            ArquivoGrava.WriteLine("<descEvento>Encerramento</descEvento>")

            ' nProt is passed through FormataCampo as text limited to 15, and dtEnc as a date-only
            ' value rather than the date-time format used for dhEvento.
            ArquivoGrava.WriteLine("<nProt>" & TELVARIX_DIVERSOS.FormataCampo(nProtocolo, TELVARIX_DIVERSOS.FormatarEM.Texto, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</nProt>")
            ArquivoGrava.WriteLine("<dtEnc>" & TELVARIX_DIVERSOS.FormataCampo(dataEnc, TELVARIX_DIVERSOS.FormatarEM.Data, "", TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</dtEnc>")


            ArquivoGrava.WriteLine("<cUF>" & codUF & "</cUF>")
            ' cMun is formatted as text limited to 7, not as a number.
            ArquivoGrava.WriteLine("<cMun>" & TELVARIX_DIVERSOS.FormataCampo(codMun, TELVARIX_DIVERSOS.FormatarEM.Texto, 7, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</cMun>")

            ArquivoGrava.WriteLine("</evEncMDFe>")
            ArquivoGrava.WriteLine("</detEvento>")
            ArquivoGrava.WriteLine("</infEvento>")
            ArquivoGrava.WriteLine("</eventoMDFe>")

            ' Closing flushes the text to disk before Assinar opens the file.
            ArquivoGrava.Close()
            ' Assinar signs infEvento into -EventoEnc.xml and exposes the same signed text through
            ' vXMLStringAssinado, which is validated and sent.
            If oAssinatura.Assinar(PastaArqTemporario + idevento + "-pedEnc.xml", "infEvento", PastaArqTemporario + idevento + "-EventoEnc.xml", "") = False Then
                Retorno.xMotivo = "Não assinado, verifique Certificado!!! - " + oAssinatura.Retorno.xMotivo
                Retorno.cStat = "999"
                Exit Function
            Else
                XMLAss = oAssinatura.vXMLStringAssinado
            End If
            ' Validation runs before the web service is contacted, so a schema error never reaches
            ' the network.
            If oValidar.ValidarXml(PastaArqTemporario + idevento + "-EventoEnc.xml", Schema, XMLAss) = False Then
                Retorno.xMotivo = oValidar.Retorno.xMotivo
                Retorno.cStat = "999"
                Exit Function
            End If
            ws = New MDFeRecepcaoEvento.RecepcaoEvento
            Dim Cabec As New MDFeRecepcaoEvento.mdfeCabecMsg
            ' The endpoint is chosen by Ambiente alone; codEstado is sent only as cUF in the
            ' header.
            ws.Url = BuscaURLMDfe.BuscaURL(Ambiente).MDFeRecepcaoEvento
            Cabec.cUF = CStr(codEstado)
            Cabec.versaoDados = VersaoAtualMDFe


            ws.mdfeCabecMsgValue = Cabec
            ws.ClientCertificates.Add(TELVARIX_Certificado.oCertificado)
            ' 120000 ms gives the service two minutes.
            ws.Timeout = 120000
            ws.InitializeLifetimeService()
            xmlEvento = ws.mdfeRecepcaoEvento(Util.StringTOXml(XMLAss))


            ' Clearing ws lets the Finally block skip a second disposal.
            ws.Dispose()
            ws = Nothing
            Cabec = Nothing

            Dim RetornoEvento As String = xmlEvento.OuterXml
            ' Retorno becomes the parsed reply; ChaveEvento is set to idevento without the ID
            ' prefix.
            Retorno = MDFe_Util.RetornoEventoMDFe(RetornoEvento)
            Retorno.ChaveEvento = idevento
            ' Only cStat 135 reaches the success branch. 134, 132 and every other code are saved
            ' to -encErro.xml and return False.
            If Retorno.cStat <> "135" Or Retorno.cStat = "134" Or Retorno.cStat = "132" Then
                Retorno_XML = False
                Util.GravarXML(PastaArqTemporario + idevento + "-encErro.xml", RetornoEvento)
            Else
                Retorno_XML = True
                Util.GravarXML(PastaArqTemporario + idevento + "-encProt.xml", RetornoEvento)
                ' The proc file name uses only chMDFe, and it is built from the signed event file
                ' and the accepted reply file.
                MDFe_Util.CriarXmlEventoMDFe(SalvaRetorno + chMDFe + "-procEncMDFe.xml", PastaArqTemporario + idevento + "-EventoEnc.xml", PastaArqTemporario + idevento + "-encProt.xml")
            End If
        Catch ex As Exception
            ' Exceptions from signing, validation, the call or parsing set cStat 999 on the
            ' current Retorno and make the result False.
            Retorno.xMotivo = ex.Message
            Retorno.cStat = "999"
            Retorno_XML = False
        Finally
            If ws IsNot Nothing Then ws.Dispose()
            ' A second Close on the writer is harmless, and it releases the file if writing failed
            ' before the explicit close.
            ArquivoGrava.Close()
            xmlDoc = Nothing
        End Try
        Return Retorno_XML
    End Function

End Class
