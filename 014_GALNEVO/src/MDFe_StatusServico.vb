Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates

<ComClass()>
Public Class MDFe_StatusServico

    Private xRetorno As TELVARIX_RETORNOSTATUS
    Dim _Certificado As TELVARIX_Certificado
    Public Property Retorno() As TELVARIX_RETORNOSTATUS
        Get
            Return xRetorno
        End Get
        Set(value As TELVARIX_RETORNOSTATUS)
            xRetorno = value
        End Set
    End Property

    Public Property InfCertificado() As TELVARIX_Certificado
        Get
            Return _Certificado
        End Get
        Set(value As TELVARIX_Certificado)
            _Certificado = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when the call and the parsing both finish. Every outcome, including the
    ''' early exits, is reported through Retorno, which is replaced with a fresh object on each
    ''' call.
    ''' </summary>
    Public Function StatusServico(SalvaRetorno As String, CodigoEstado As Byte, Ambiente As Util.eAmbiente, Optional Contigencia As Util.TipoEmissao = GALNEVO.Util.TipoEmissao.NORMAL) As Boolean

        StatusServico = False
        'Cria a classe que terá os objetos retorno
        Retorno = New TELVARIX_RETORNOSTATUS
        InfCertificado = New TELVARIX_Certificado

        ' Verifica diretório onde serão relaizados os testes
        If VerificaDiretorio(SalvaRetorno) Then
            ' An existing folder gets a trailing backslash so the file name can be appended
            ' directly. Any other value falls back to the system temp folder.
            If Not Microsoft.VisualBasic.Right(SalvaRetorno.Trim, 1) = "\" Then
                SalvaRetorno = SalvaRetorno & "\"
            End If
        Else
            SalvaRetorno = System.IO.Path.GetTempPath
        End If

        ' Zero means no environment was chosen. The function leaves before any network work, and
        ' cStat keeps its initial value.
        If Not Ambiente > 0 Then
            Retorno.xMotivo = "Você precisa selecionar o ambiente de consulta."
            Exit Function
        End If

        If Not CodigoEstado > 0 Then
            Retorno.xMotivo = "Você precisa selecionar o estado de consulta."
            Exit Function
        End If

        ' The certificate is checked on the shared TELVARIX_Certificado, not on InfCertificado. A
        ' selection prompt runs only when no subject is loaded yet.
        If Microsoft.VisualBasic.Trim(TELVARIX_Certificado.sSubject & "") = "" Then
            If Not TELVARIX_Certificado.SelecionarCertificado("", "") Then
                Retorno.xMotivo = "Verifique Certificado"
                Exit Function
            End If
        End If

        'Xml de **envio**
        Dim xmlStr As String

        'Cria o objeto que armazena o (XML) **retorno**
        Dim oRetorno As System.Xml.XmlElement

        'Escreve o XML de envio
        xmlStr = "<?xml version=" + ChrW(34) + "1.0" + ChrW(34) + " encoding=" + ChrW(34) + "UTF-8" + ChrW(34) + "?>" & _
                "<consStatServMDFe xmlns=" + ChrW(34) + "http://www.portalfiscal.inf.br/mdfe" + ChrW(34) + " versao=" + ChrW(34) + "3.00" + ChrW(34) + ">" & _
                 "<tpAmb>" + CStr(Ambiente) + "</tpAmb>" & _
                 "<xServ>STATUS</xServ>" & _
                "</consStatServMDFe>"

        ' ServicePointManager is process-wide, so this forces TLS 1.2 for every later connection
        ' in the process, not only this request.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        'Cria a conexão com o webservice da SEFAZ
        Dim oWSSefaz As MDFeConsultaStatus.MDFeStatusServicoService = Nothing
        Try

            oWSSefaz = New MDFeConsultaStatus.MDFeStatusServicoService
            ' The endpoint is chosen by environment alone; the state code travels in the SOAP
            ' header instead.
            oWSSefaz.Url = BuscaURLMDfe.BuscaURL(CStr(Ambiente)).MDFeStatusServico
            Dim myHeader As New MDFeConsultaStatus.mdfeCabecMsg
            myHeader.versaoDados = "3.00"
            myHeader.cUF = CodigoEstado
            oWSSefaz.mdfeCabecMsgValue = myHeader
            oWSSefaz.ClientCertificates.Add(TELVARIX_Certificado.oCertificado)
            ' Timeout is in milliseconds, so 120000 is two minutes.
            oWSSefaz.Timeout = 120000
            oWSSefaz.InitializeLifetimeService()
            'Faz a consulta do status do serviço
            oRetorno = oWSSefaz.mdfeStatusServicoMDF(StringTOXml(xmlStr))
            'Libera a memória do objeto oWSSefaz
            oWSSefaz.Dispose()
            oWSSefaz = Nothing
            myHeader = Nothing

            'Código do Status do Serviço, 107 = Normalidade
            xmlStr = oRetorno.OuterXml

            'Cria o objeto que armazena o arquivo de retorno
            Retorno = RetornoStatus(xmlStr)

            System.Threading.Thread.Sleep(100)

            'Grava o arquivo XML de retorno se vier nothing não tiver
            If SalvaRetorno.Trim <> "" Then
                ' File names have one-second resolution, so two replies saved within the same
                ' second overwrite each other.
                GravarXML(SalvaRetorno & Format(Date.Now, "yyyyMMddTHHmmss") & "-sta.xml", xmlStr)
            End If

            StatusServico = True

        Catch ex As Exception
            ' Any failure, including an unreadable reply, is reported as cStat "999" with the
            ' error text. Nothing is saved in that case, because the file is written only after
            ' parsing succeeds.
            Retorno.xMotivo = Err.Description
            Retorno.cStat = "999"
            StatusServico = False
        Finally
            If oWSSefaz IsNot Nothing Then oWSSefaz.Dispose()
            oRetorno = Nothing
            xmlStr = Nothing
        End Try
    End Function

End Class
