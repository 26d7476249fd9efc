' Wraps an already signed MDF-e file in an enviMDFe batch envelope, saves that envelope and sends
' it to the authorisation reception web service, keeping the parsed reply in Retorno. Recepcao
' first checks the input file, certificate, environment, state and output folder. It then reads
' the signed XML, cuts it from the first "<MDFe " tag to the end, and places it after a fixed
' idLote of 1. MDFe_Util.RetornoRecepcaoMDFe parses the reply, which is saved under the receipt
' number nRec when one is returned and as an error file otherwise. The Boolean result tells
' whether the exchange finished without an exception, not whether the batch was accepted.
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
Public Class MDFe_Envio

    ''' <summary>
    ''' Recepcao replaces this with a new object at the start of each call and then with the parsed
    ''' service answer.
    ''' </summary>
    Private _Retorno As TELVARIX_RETORNORECEPCAO

    ''' <summary>
    ''' Retorno   Representa o retorno dos eventos possivel cancelado, erro..
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Retorno() As TELVARIX_RETORNORECEPCAO
        Get
            Return _Retorno
        End Get
        Set(ByVal value As TELVARIX_RETORNORECEPCAO)
            _Retorno = value
        End Set
    End Property

    Public Function Recepcao(ByVal SalvaRetorno As String, _
                              ByVal XMLAssinado As String, _
                              ByVal CodigoEstado As Integer, _
                              ByVal Ambiente As Util.eAmbiente, _
                              ByVal nMDFe As String, _
                              Optional ByVal VersaoAtualMDFe As String = "3.00") As Boolean
        Dim Retorno_XML As Boolean = False 'Representa retorno Xml True ou Falso
        Retorno = New TELVARIX_RETORNORECEPCAO
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 ' Forca o uso do TLS1.2
        'Validacoes
        ' 1 Verificar XMLAssinado
        If Not Util.VerificaFile(XMLAssinado) Then
            Retorno.xMotivo = "Arquivo XML assinado não encontrado na pasta : " + XMLAssinado.Trim
            Retorno.cStat = "999"
            Exit Function
        End If
        If Trim(TELVARIX_Certificado.sSubject & "") = "" Then
            If Not TELVARIX_Certificado.SelecionarCertificado("", "") Then
                ' Carrega Certificado
                Retorno.xMotivo = "Verifique Certificado"
                Retorno.cStat = "999"
                Exit Function
            End If
        End If
        '  3 ambiente - Verificar se esta informado ambiente para consulta'
        If Ambiente <= 0 Then
            Retorno.cStat = "999"
            Retorno.xMotivo = "Você precisa selecionar o ambiente de consulta."
            Exit Function
        End If
        If CodigoEstado <= 0 Then
            Retorno.cStat = "999"
            Retorno.xMotivo = "Você precisa selecionar o estado de consulta."
            Exit Function
        Else
            ' The output folder must pass the check; a trailing backslash is added so file names
            ' can be appended.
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
        Dim xmlDoc As XmlElement
        Dim wsproxy As MDFeAutorizacao.Recepcao = Nothing
        Try
            Dim sXml As String
            Dim sXMLAss As String
            Dim Estrutura As String
            sXMLAss = Util.XmlToString(XMLAssinado)
            'Carrega o cabeçalho 
            Estrutura = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & "?>"
            ' The namespace and versao attribute come from VersaoAtualMDFe, which must match the
            ' version of the signed MDFe being wrapped.
            Estrutura += "<enviMDFe xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/mdfe" & Chr(34) & " versao=" & Chr(34) + VersaoAtualMDFe + Chr(34) & ">"

            'Carrega Codigo do Lote
            Estrutura = Estrutura & "<idLote>1</idLote>"
            'Obtem a assinarura no xml'
            Dim X As Integer = sXMLAss.IndexOf("<MDFe ")
            Dim tamanho As Integer = sXMLAss.Length - X
            'Carrega MDFe
            Estrutura = Estrutura & sXMLAss.Substring(X, tamanho)
            'Carrega Rodape
            Estrutura += "</enviMDFe>"
            'Grava arquivo no disco rigido'
            Dim SalvarXML As String = SalvaRetorno & CType(nMDFe, Int64).ToString("000000000000000") & "-envLotMDFe.xml"
            ' The file name comes from nMDFe converted to Int64 and padded to 15 digits, so 123
            ' gives 000000000000123-envLotMDFe.xml. A non-numeric nMDFe throws on that conversion
            ' before anything is sent.
            Dim ArquivoXMl As StreamWriter = System.IO.File.CreateText(SalvarXML)
            ArquivoXMl.Write(Estrutura)
            ArquivoXMl.Close()
            sXml = Estrutura
            wsproxy = New MDFeAutorizacao.Recepcao
            Dim CabecMsg As New MDFeAutorizacao.mdfeCabecMsg
            ' The endpoint depends only on Ambiente; CodigoEstado goes into the header's cUF.
            wsproxy.Url = BuscaURLMDfe.BuscaURL(Ambiente).MDFeRecepcao
            CabecMsg.versaoDados = VersaoAtualMDFe
            CabecMsg.cUF = CStr(CodigoEstado)

            wsproxy.mdfeCabecMsgValue = CabecMsg
            wsproxy.ClientCertificates.Add(TELVARIX_Certificado.oCertificado)
            wsproxy.Timeout = 120000
            wsproxy.InitializeLifetimeService()
            ' The request body is the whole saved envelope, converted by StringTOXml.
            xmlDoc = wsproxy.mdfeRecepcaoLote(Util.StringTOXml(sXml))
            wsproxy.Dispose()
            wsproxy = Nothing
            CabecMsg = Nothing
            ' These 50 ms pauses only delay the thread; no value depends on them.
            Thread.Sleep(50)
            sXml = xmlDoc.OuterXml
            Thread.Sleep(50)
            If Trim(sXml & "") <> "" Then
                Retorno = MDFe_Util.RetornoRecepcaoMDFe(sXml)
                ' A reply with nRec is saved as {nRec}-rec.xml. Without one, it is saved as
                ' -recERRO.xml under nMDFe as given, unpadded.
                If Trim(Retorno.nRec & "") <> "" Then
                    Util.GravarXML(SalvaRetorno & Retorno.nRec & "-rec.xml", sXml)
                Else
                    Util.GravarXML(SalvaRetorno & nMDFe & "-recERRO.xml", sXml)
                    Retorno_XML = True
                End If
            Else
                Retorno.xMotivo = "Erro Inexperado"
                Retorno.cStat = "999"
            End If
            Thread.Sleep(50)
            ' Reached whenever the call and parsing did not throw, so True also covers rejections
            ' and empty replies; callers must check Retorno.cStat.
            Retorno_XML = True
        Catch ex As Exception
            Retorno.xMotivo = ex.Message
            Retorno.cStat = "999"
            Retorno_XML = False
            ' Exit Function here returns False, and the Finally block still disposes the client if
            ' it was not already released.
            Exit Function
        Finally
            If wsproxy IsNot Nothing Then wsproxy.Dispose()
            xmlDoc = Nothing
        End Try
        Return Retorno_XML
    End Function

End Class
