' Builds, signs and sends NF-e recipient manifestation events, then saves the service's answer.
' ManifestoXML checks the inputs, maps the event type to its code and writes the event XML to a
' file. It then hands off to Envia, which signs the file, wraps it in a lot and posts it to the
' event reception service. ManifestoXML shares two things with Envia: the output folder for the
' authorized file, kept in xCaminho, and the event Id, kept in ArquivoGerado. Both methods report
' their result in Retorno, but input errors in ManifestoXML are shown with MsgBox instead.
Imports System.IO
Imports MessagingToolkit.QRCode.Codec
Imports MessagingToolkit
Imports System.Xml
Imports System.Text

<ComClass()>
Public Class TELVARIX_Manifesto

    ''' <summary>
    ''' Set by ManifestoXML and read by Envia when building the authorized file, so Envia depends on
    ''' ManifestoXML having run first.
    ''' </summary>
    Private xCaminho As String

    Public RetornoProcesso As String
    Private _ArquivoGerado As String

    ''' <summary>
    ''' Holds the event Id, which is the base name of every file this class writes for the event.
    ''' </summary>
    Public Property ArquivoGerado As String
        Get
            Return _ArquivoGerado
        End Get
        Set(value As String)
            _ArquivoGerado = value
        End Set
    End Property

    Public _Retorno As TELVARIX_RETORNOEVENTO

    ''' <summary>
    ''' Retorno da operação do manifesto do destinatario
    ''' </summary>
    Public Property Retorno() As TELVARIX_RETORNOEVENTO
        Get
            Return _Retorno
        End Get
        Set(value As TELVARIX_RETORNOEVENTO)
            _Retorno = value
        End Set
    End Property

    ''' <summary>
    ''' The shared fields are declared without a type, so they are Object values holding code
    ''' strings; ToString yields the code text used in the Id and tpEvento.
    ''' </summary>
    Public Structure eTipoEventoRecep
        Public Shared ConfirmacaoOperacao = "210200"
        Public Shared CienciaOperacao = "210210"
        Public Shared DesconhecimentoOperacao = "210220"
        Public Shared OperacaoNaoRealizada = "210240"
    End Structure

    Public Enum eIndicadorNFeConsultada As Integer
        TodasNFe = 0
        SomenteSemManifestacaoDest = 1
        IdemSemCienciaOperacao = 2
    End Enum

    ''' <summary>
    ''' Passed to FormataCampo when formatting dhEvento.
    ''' </summary>
    Public Enum eTZD As Integer
        TZD_FernadoNoronha = 1
        TZD_Brasilia = 2
        TZD_HorarioVerao = 3
        TZD_Manaus = 4
    End Enum

    ''' <summary>
    ''' The If chain in ManifestoXML maps each value to the matching code in eTipoEventoRecep.
    ''' </summary>
    Public Enum eTipoEvento As Integer
        ConfirmacaoOperacao = 1
        CienciaOperacao = 2
        DesconhecimentoOperacao = 3
        OperacaoNaoRealizada = 4
    End Enum

    Public Enum eindicadorEmissorNFe As Integer
        TodasEmitentesRemetentes = 0
        SomenteNFeSemTransferenciaFilial = 1
    End Enum

    ''' <summary>
    ''' Input problems show a MsgBox and return False; otherwise the result is whatever Envia
    ''' returns.
    ''' </summary>
    Function ManifestoXML(CaminhoGeraArquivo As String, CaminhoGeraArquivoAut As String, CodigoEstado As Byte, tpAmb As Util.eAmbiente, CNPJ_CPF As String, ChNFe As String,
                      DataHora As String, TZD As eTZD, tpEvento As eTipoEvento, nSequEvento As String, JustificativaOperacaoNaoRealizada As String, Optional VersaoEvento As String = "1.00") As Boolean
        Dim tpevento_ As String = ""
        Dim descEvento As String = ""
        ' Checked before Retorno is reset, so on an empty path Retorno still holds the previous
        ' call's result.
        If CaminhoGeraArquivo.Trim = "" Then
            MsgBox("Informe Caminho para gravar arquivo", vbInformation, "Atenção")
            Return False
        End If

        Retorno = New TELVARIX_RETORNOEVENTO

        If Microsoft.VisualBasic.Right(CaminhoGeraArquivo.Trim, 1) <> "\" Then
            CaminhoGeraArquivo = CaminhoGeraArquivo + "\"
        End If

        ' CaminhoGeraArquivoAut is not checked for emptiness; an empty value becomes "\".
        If Microsoft.VisualBasic.Right(CaminhoGeraArquivoAut.Trim, 1) <> "\" Then
            CaminhoGeraArquivoAut = CaminhoGeraArquivoAut + "\"
        End If

        xCaminho = CaminhoGeraArquivoAut

        ' A value outside 1 to 4 leaves tpevento_ and descEvento empty, so the Id starts directly
        ' with the key.
        If tpEvento = TELVARIX_Manifesto.eTipoEvento.CienciaOperacao Then
            tpevento_ = eTipoEventoRecep.CienciaOperacao.ToString
            descEvento = "Ciencia da Operacao"
        ElseIf tpEvento = TELVARIX_Manifesto.eTipoEvento.ConfirmacaoOperacao Then
            tpevento_ = eTipoEventoRecep.ConfirmacaoOperacao.ToString
            descEvento = "Confirmacao da Operacao"
        ElseIf tpEvento = TELVARIX_Manifesto.eTipoEvento.DesconhecimentoOperacao Then
            tpevento_ = eTipoEventoRecep.DesconhecimentoOperacao.ToString
            descEvento = "Desconhecimento da Operacao"
        ElseIf tpEvento = TELVARIX_Manifesto.eTipoEvento.OperacaoNaoRealizada Then
            tpevento_ = eTipoEventoRecep.OperacaoNaoRealizada.ToString
            descEvento = "Operacao nao Realizada"

            ' Only this event type requires a justification, and whitespace alone is rejected.
            If JustificativaOperacaoNaoRealizada.Trim = "" Then
                MsgBox("Para Operação não Realizada,Informe justificativa", vbCritical, "Atenção")
                Return False
            End If
        End If

        ' For a ciência event, nSequEvento "1" becomes CDbl 1 formatted "00", giving "210210" +
        ' key + "01". Text that is not numeric makes CDbl throw before the Try.
        Dim IdCanc As String = tpevento_.ToString + ChNFe.Trim + CDbl(nSequEvento.Trim).ToString("00")

        ' Created outside the Try, like the Id above, so failures here reach the caller.
        Dim _xmlDoc As StreamWriter = System.IO.File.CreateText(CaminhoGeraArquivo + IdCanc + "-pedManif.xml")
        Try 'monta arquivo
            _xmlDoc.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
            _xmlDoc.WriteLine("<evento versao=""" + VersaoEvento.Trim + """ xmlns=""http://www.portalfiscal.inf.br/nfe"">")
            _xmlDoc.WriteLine("<infEvento Id=""ID" + IdCanc.Trim + """>")
            _xmlDoc.WriteLine("<cOrgao>" & CodigoEstado & "</cOrgao>")
            _xmlDoc.WriteLine("<tpAmb>" & tpAmb & "</tpAmb>")

            ' The trimmed length decides the tag: 14 digits give CNPJ and 11 give CPF. Punctuation
            ' is counted, so "123.456.789-01" (14 characters) is written as CNPJ.
            If Len(CNPJ_CPF.Trim) > 12 Then
                _xmlDoc.WriteLine("<CNPJ>" + CNPJ_CPF.Trim + "</CNPJ>")
            Else
                _xmlDoc.WriteLine("<CPF>" + CNPJ_CPF.Trim + "</CPF>")
            End If

            _xmlDoc.WriteLine("<chNFe>" + ChNFe.Trim + "</chNFe>")
            _xmlDoc.WriteLine("<dhEvento>" + TELVARIX_DIVERSOS.FormataCampo(DataHora, TELVARIX_DIVERSOS.FormatarEM.DataHora, "", TZD) + "</dhEvento>")
            _xmlDoc.WriteLine("<tpEvento>" + tpevento_.ToString + "</tpEvento>")
            ' The element keeps the caller's text unpadded, so "1" is written here while the Id
            ' ends in "01".
            _xmlDoc.WriteLine("<nSeqEvento>" + nSequEvento.Trim + "</nSeqEvento>")
            _xmlDoc.WriteLine("<verEvento>" + VersaoEvento + "</verEvento>")
            _xmlDoc.WriteLine("<detEvento versao=""" + VersaoEvento + """>")
            _xmlDoc.WriteLine("<descEvento>" + descEvento.Trim + "</descEvento>")

            If tpEvento = TELVARIX_Manifesto.eTipoEvento.OperacaoNaoRealizada Then
                ' The justification is escaped with SecurityElement.Escape and written only for
                ' OperacaoNaoRealizada.
                _xmlDoc.WriteLine("<xJust>" + System.Security.SecurityElement.Escape(JustificativaOperacaoNaoRealizada.Trim) + "</xJust>")
            End If

            _xmlDoc.WriteLine("</detEvento>")
            _xmlDoc.WriteLine("</infEvento>")
            _xmlDoc.WriteLine("</evento>")
            ' The file must be closed before Envia reads it for signing.
            _xmlDoc.Close()

            ArquivoGerado = IdCanc

            ' Exceptions thrown by Envia before its own Try, such as during signing or lot
            ' generation, land in the Catch below.
            Return Envia(CaminhoGeraArquivo, ArquivoGerado, VersaoEvento, CodigoEstado, tpAmb)

        Catch ex As Exception
            ' This path reports only by MsgBox and does not set Retorno.
            MsgBox(ex.Message(), vbCritical, "Atenção")
            _xmlDoc.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only for cStat 135 or 155; early exits return the default False and set cStat
    ''' "999" in Retorno.
    ''' </summary>
    Private Function Envia(PastaArqTemporario As String, Arquivo As String, VersaoEvento As String, CodigoEstado As Byte, Ambiente As Util.eAmbiente) As Boolean

        Dim Resultado As Boolean = False
        Dim xAssinatura As New TELVARIX_Assinatura
        Dim xValidar As New TELVARIX_Validar

        ' A certificate is selected only when none is loaded yet.
        If Trim(TELVARIX_Certificado.sSubject) = "" Then
            If TELVARIX_Certificado.SelecionarCertificado("", "") = False Then
                Retorno.xMotivo = "Verifique Certificado!!"
                Retorno.cStat = "999"
                Exit Function
            End If
        End If

        ' Signs the infEvento element and writes the signed event next to the request as
        ' -EventoManif.xml.
        If xAssinatura.Assinar(PastaArqTemporario + Arquivo + "-pedManif.xml", "infEvento", PastaArqTemporario + Arquivo + "-EventoManif.xml", "") = False Then
            Retorno.xMotivo = "Não assinado,verifique Certificado!!! - " & xAssinatura.Retorno.xMotivo
            Retorno.cStat = "999"
            Exit Function
        End If

        ' The lot is built from the signed file with a final argument of False. The lot text is
        ' then read from the shared TELVARIX_LoteNFe.xSalvarLoteEm, so it reflects the value that
        ' call left there.
        TELVARIX_LoteNFe.GerarLoteNfe(PastaArqTemporario + Arquivo + "-EventoManif.xml", Util.eLote.LoteManif, PastaArqTemporario, "1.00", PastaArqTemporario, False, 0)

        Dim u As XmlElement
        Dim LoteString As String = Util.XmlToString(TELVARIX_LoteNFe.xSalvarLoteEm)

        Dim NFeManifes As NFeManifesto.NFeRecepcaoEvento4 = Nothing
        Try
            NFeManifes = New NFeManifesto.NFeRecepcaoEvento4
            NFeManifes.Url = URL.BuscaURL("", Ambiente, 99).ManifestoURL
            ' Set just before the call; it is process-wide and affects other connections too.
            System.Net.ServicePointManager.SecurityProtocol = (CType(3072, System.Net.SecurityProtocolType)) 'tls12

            NFeManifes.ClientCertificates.Add(TELVARIX_Certificado.oCertificado)
            NFeManifes.Timeout = 120000
            NFeManifes.InitializeLifetimeService()
            u = NFeManifes.nfeRecepcaoEventoNF(Util.StringTOXml(LoteString))
            NFeManifes.Dispose()
            NFeManifes = Nothing
            LoteString = u.OuterXml

            ' Retorno is replaced by the parsed response, and ChaveEvento then ties it to the
            ' event Id.
            Retorno = Util.RetornoEvento(LoteString)
            Retorno.ChaveEvento = Arquivo

            ' Any cStat other than 135 or 155 counts as a rejection.
            If Not Retorno.cStat = "135" And Not Retorno.cStat = "155" Then
                Resultado = False
                ' On rejection, the lot is regenerated with True as the final argument, and the
                ' raw response is saved as -EventoManif_ERRO.xml.
                TELVARIX_LoteNFe.GerarLoteNfe(PastaArqTemporario + Arquivo + "-EventoManif.xml", Util.eLote.LoteManif, PastaArqTemporario, "1.00", PastaArqTemporario, True, 0)
                Util.GravarXML(PastaArqTemporario + Arquivo + "-EventoManif_ERRO.xml", LoteString)
            Else
                Resultado = True
                Util.GravarXML(PastaArqTemporario + Arquivo + "-ProtManif.xml", LoteString)
                ' The authorized file goes to xCaminho, the folder that ManifestoXML took from
                ' CaminhoGeraArquivoAut.
                Util.CriarXmlAutorizado(TELVARIX_LoteNFe.xSalvarLoteEm, PastaArqTemporario + Arquivo + "-ProtManif.xml", xCaminho, Arquivo)
            End If

        Catch e As Exception
            TELVARIX_LoteNFe.GerarLoteNfe(PastaArqTemporario + Arquivo + "-EventoManif.xml", Util.eLote.LoteManif, PastaArqTemporario, "1.00", PastaArqTemporario, True, 0)
            ' Inside a Catch, Err.Description carries the caught exception's message.
            Retorno.xMotivo = Err.Description
            Retorno.cStat = "999"
            Resultado = False
        Finally
            ' Dispose is skipped when the client was already disposed and set to Nothing after a
            ' completed call.
            If NFeManifes IsNot Nothing Then NFeManifes.Dispose()
            u = Nothing
            xAssinatura = Nothing
            xValidar = Nothing
        End Try
        Return Resultado


    End Function

End Class
