' Cancels an MDF-e by building a signed cancellation event and sending it to the MDF-e event
' reception web service. CancelaMDFe checks its inputs and the certificate, then writes the event
' XML to a temporary file. The file is signed on its infEvento element, and the signed text is
' validated against the schema folder. That signed text is posted over SOAP, and the parsed
' response is stored in Retorno. The response is saved as a protocol or error file, and an
' accepted cancellation is also combined with the event into a final file in the return folder.
Imports System.IO
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Net

<ComClass()>
Public Class MDFe_Cancelamento

    ''' <summary>
    ''' Replaced at the start of each CancelaMDFe call and later overwritten with the parsed
    ''' response, so callers read cStat and xMotivo from it after the call returns.
    ''' </summary>
    Private _Retorno As TELVARIX_RETORNOEVENTO
    Public Property Retorno() As TELVARIX_RETORNOEVENTO
        Get
            Return _Retorno
        End Get
        Set(value As TELVARIX_RETORNOEVENTO)
            _Retorno = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when the service answers with cStat 135 or 101; every early exit returns
    ''' the default False and leaves the reason in Retorno with cStat "999".
    ''' </summary>
    Function CancelaMDFe(PastaArqTemporario As String, SalvaRetorno As String, Schema As String, codEstado As Integer, chMDFe As String, nProtocolo As String, CNPJ As String, dataEvento As String,
                         Justificativa As String, Ambiente As Util.eAmbiente, Optional Contigencia As Util.TipoEmissao = Util.TipoEmissao.NORMAL,
                         Optional VersaoAtualMDFe As String = "3.00", Optional TZD As TELVARIX_DIVERSOS.eTZD = TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) As Boolean

        Dim Retorna As Boolean = False

        Dim xAssinatura As New TELVARIX_Assinatura
        Dim xValida As New MDFe_Validar

        _Retorno = New TELVARIX_RETORNOEVENTO
        ' ServicePointManager.SecurityProtocol is process-wide, so this assignment affects every
        ' later HTTP connection in the process, not only this request.
        ServicePointManager.SecurityProtocol = CType(3072, SecurityProtocolType)

        ' An unusable temporary folder is not an error here; Path.GetTempPath is used instead, and
        ' it already ends with a separator.
        If Util.VerificaDiretorio(PastaArqTemporario) = True Then
            If Microsoft.VisualBasic.Right(PastaArqTemporario.Trim, 1) <> "\" Then PastaArqTemporario += "\"
        Else
            PastaArqTemporario = Path.GetTempPath()
        End If

        If Trim(TELVARIX_Certificado.sSubject) = "" Then
            If TELVARIX_Certificado.SelecionarCertificado("", "") = False Then
                _Retorno.xMotivo = "Verifique Certificado"
                _Retorno.cStat = "999"
                Exit Function
            End If
        End If

        ' The ambiente enum is compared numerically, so zero or a negative value is rejected
        ' before any file is written.
        If Ambiente <= 0 Then
            _Retorno.cStat = "999"
            _Retorno.xMotivo = "Você precisa selecionar o ambiente de consulta."
            Exit Function
        End If

        If codEstado <= 0 Then
            _Retorno.cStat = "999"
            _Retorno.xMotivo = "Você precisa selecionar o estado de consulta."
            Exit Function
        End If

        ' Unlike the temporary folder, the return folder has no fallback, and a failed check
        ' aborts the call.
        If Util.VerificaDiretorio(SalvaRetorno) = True Then
            If SalvaRetorno.Trim <> "" Then
                If Microsoft.VisualBasic.Right(SalvaRetorno, 1) <> "\" Then SalvaRetorno += "\"
            End If
        Else
            _Retorno.xMotivo = "Informe diretorio para salvar retorno"
            _Retorno.cStat = "999"
            Exit Function
        End If

        ' The schema folder only gets a trailing backslash; its existence is not checked here.
        If Microsoft.VisualBasic.Right(Schema.Trim, 1) <> "\" Then Schema += "\"

        ' Integer 110111 is converted to text by &, so a key K gives the Id "110111K01", matching
        ' the tpEvento and nSeqEvento written below.
        Dim IdCanc As String = 110111 & chMDFe.Trim & "01"

        ' Created outside the Try, so a failure to create the file propagates to the caller
        ' instead of filling Retorno.
        Dim _xmlDoc As StreamWriter = System.IO.File.CreateText(PastaArqTemporario & IdCanc & "-pedCanc.xml")

        Dim xmlEventoAssinado As String
        Dim _Retornado As XmlElement

        Dim Canc As MDFeRecepcaoEvento.RecepcaoEvento = Nothing
        Try
            _xmlDoc.WriteLine("<?xml version=""1.0"" encoding=""utf-8""?>")
            _xmlDoc.WriteLine("<eventoMDFe xmlns=""http://www.portalfiscal.inf.br/mdfe"" versao=""" & VersaoAtualMDFe & """>")
            _xmlDoc.WriteLine("<infEvento Id=""ID" & IdCanc & """>")
            _xmlDoc.WriteLine("<cOrgao>" & codEstado & "</cOrgao>")
            _xmlDoc.WriteLine("<tpAmb>" & Ambiente & "</tpAmb>")
            _xmlDoc.WriteLine("<CNPJ>" & TELVARIX_DIVERSOS.FormataCampo(CNPJ, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 14, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</CNPJ>")
            _xmlDoc.WriteLine("<chMDFe>" & chMDFe & "</chMDFe>")
            ' Only dhEvento uses the caller's TZD; the CNPJ, nProt and xJust formatting calls
            ' always pass TZD_Brasilia.
            _xmlDoc.WriteLine("<dhEvento>" & TELVARIX_DIVERSOS.FormataCampo(dataEvento, TELVARIX_DIVERSOS.FormatarEM.DataHora, "", TZD) & "</dhEvento>")
            _xmlDoc.WriteLine("<tpEvento>110111</tpEvento>")
            _xmlDoc.WriteLine("<nSeqEvento>1</nSeqEvento>")
            _xmlDoc.WriteLine("<detEvento versaoEvento=""" & VersaoAtualMDFe & """>")
            _xmlDoc.WriteLine("<evCancMDFe>")
            _xmlDoc.WriteLine("<descEvento>Cancelamento</descEvento>")
            _xmlDoc.WriteLine("<nProt>" & TELVARIX_DIVERSOS.FormataCampo(nProtocolo, TELVARIX_DIVERSOS.FormatarEM.Texto, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</nProt>")
            ' SecurityElement.Escape turns &, <, >, quotes and apostrophes in the justification
            ' into entities so the hand-built XML stays well formed.
            _xmlDoc.WriteLine("<xJust>" & System.Security.SecurityElement.Escape(TELVARIX_DIVERSOS.FormataCampo(Justificativa, TELVARIX_DIVERSOS.FormatarEM.Texto, 255, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)) & "</xJust>")
            _xmlDoc.WriteLine("</evCancMDFe>")
            _xmlDoc.WriteLine("</detEvento>")
            _xmlDoc.WriteLine("</infEvento>")
            _xmlDoc.WriteLine("</eventoMDFe>")

            ' The writer must be closed before Assinar reads the file from disk.
            _xmlDoc.Close()

            ' An Exit Function inside the Try still runs the Finally, which calls Close on the
            ' already-closed writer and returns False.
            If xAssinatura.Assinar(PastaArqTemporario & IdCanc & "-pedCanc.xml", "infEvento", PastaArqTemporario & IdCanc & "-EventoCanc.xml", "") = False Then
                _Retorno.xMotivo = "Não assinado, verifique Certificado!!! - " & xAssinatura.Retorno.xMotivo
                _Retorno.cStat = "999"
                Exit Function
            End If

            ' The signed string held in memory, not the file, is what gets validated and sent.
            xmlEventoAssinado = xAssinatura.vXMLStringAssinado


            If xValida.ValidarXml(PastaArqTemporario & IdCanc & "-EventoCanc.xml", Schema, xmlEventoAssinado) = False Then
                _Retorno.xMotivo = xValida.Retorno.xMotivo
                _Retorno.cStat = "999"
                Exit Function
            End If

            Canc = New MDFeRecepcaoEvento.RecepcaoEvento
            ' The endpoint is chosen from Ambiente alone, while codEstado reaches the service
            ' through cUF in the header and cOrgao in the body.
            Canc.Url = BuscaURLMDfe.BuscaURL(Ambiente).MDFeRecepcaoEvento
            Dim CabMDFe As New MDFeRecepcaoEvento.mdfeCabecMsg
            CabMDFe.versaoDados = VersaoAtualMDFe
            CabMDFe.cUF = codEstado
            Canc.mdfeCabecMsgValue = CabMDFe

            Canc.ClientCertificates.Add(TELVARIX_Certificado.oCertificado)
            ' 120000 ms gives the service two minutes to answer.
            Canc.Timeout = 120000
            Canc.InitializeLifetimeService()
            _Retornado = Canc.mdfeRecepcaoEvento(Util.StringTOXml(xmlEventoAssinado))
            ' Set to Nothing after disposal so the Finally check skips a second Dispose.
            Canc.Dispose()
            Canc = Nothing
            CabMDFe = Nothing
            ' The variable is reused to hold the response XML from here on.
            xmlEventoAssinado = _Retornado.OuterXml
            _Retorno = MDFe_Util.RetornoEventoMDFe(xmlEventoAssinado)

            _Retorno.ChaveEvento = IdCanc

            ' Only cStat 135 or 101 takes the success branch; 134 and every other code go to the
            ' error branch.
            If Not (_Retorno.cStat = "135" Or _Retorno.cStat = "101") Or _Retorno.cStat = "134" Then
                Retorna = False
                Util.GravarXML(PastaArqTemporario & IdCanc & "-canErro.xml", xmlEventoAssinado)
            Else
                Retorna = True
                Util.GravarXML(PastaArqTemporario & IdCanc & "-canProt.xml", xmlEventoAssinado)
                ' The protocol file is written first because CriarXmlEventoMDFe reads it; the
                ' result is named by the MDF-e key, e.g. K-procCancMDFe.xml in SalvaRetorno.
                MDFe_Util.CriarXmlEventoMDFe(SalvaRetorno & chMDFe & "-procCancMDFe.xml", PastaArqTemporario & IdCanc & "-EventoCanc.xml", PastaArqTemporario & IdCanc & "-canProt.xml")
            End If

        Catch ex As Exception
            ' This overwrites whatever _Retorno holds, including a response that was already
            ' parsed when a later step throws.
            _Retorno.xMotivo = ex.Message
            _Retorno.cStat = "999"
            Retorna = False
        Finally
            If Canc IsNot Nothing Then Canc.Dispose()
            _xmlDoc.Close()
            _Retornado = Nothing
        End Try
        Return Retorna
    End Function
End Class
