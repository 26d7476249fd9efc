' Builds the distribution copy of an authorised invoice (nfeProc) by combining the NFe element of
' an invoice file with its matching protNFe from an authorisation reply, then saves it as
' "<key>-procNFe.xml" in a chosen folder. CriarXmlDistNFe reads the invoice key first and stores
' it in _ChaveNFe, and SeparaProtocolo uses that key to pick the protocol, so that order is
' required. The outcome goes into Retorno: cStat "100" with the XML on success, or "999" with the
' exception message on failure.
Imports System.Xml
Imports System.Text
Imports System.IO
Imports System.Xml.Serialization
Imports System.Security
Imports Microsoft.VisualBasic
Imports GALNEVO.TELVARIX_DIVERSOS
    <ComClass()> _
Public Class TELVARIX_GeraImpressao

    Public _Retorno As TELVARIX_RETORNOGENERICO
    ''' <summary>
    ''' Holds the key of the invoice currently being processed. It is set by CriarXmlDistNFe and
    ''' read by SeparaProtocolo.
    ''' </summary>
    Private _ChaveNFe As String = ""

    Public Sub New()
    End Sub

    Public Property Retorno() As TELVARIX_RETORNOGENERICO
        Get
            Return _Retorno
        End Get
        Set(ByVal value As TELVARIX_RETORNOGENERICO)
            _Retorno = value
        End Set
    End Property

    Function CriarXmlDistNFe(strArqNFe As String, strProtNfe As String, GravarImpressao As String, XMLStringProt As String, indSinc As Integer) As Boolean
        Dim SQLW As StreamWriter = Nothing
        Dim objNFe As GALNEVO.TELVARIX_LerXML = New TELVARIX_LerXML()
        objNFe.Nfe(strArqNFe)

        CriarXmlDistNFe = False

        _Retorno = New TELVARIX_RETORNOGENERICO()

        ' A blank folder means nothing is written: the result is True and Retorno is a fresh,
        ' empty object. The invoice has already been read at this point.
        If Trim(GravarImpressao) = "" Then
            CriarXmlDistNFe = True
            Exit Function
        Else
            ' The trailing backslash lets the file name be joined directly, so "saida" plus the
            ' key gives "saida\<key>-procNFe.xml".
            If Right(GravarImpressao, 1) <> "\" Then
                GravarImpressao = GravarImpressao & "\"
            End If
        End If

        Dim strProt As String
        _ChaveNFe = objNFe.ChaveNFe

        ' A non-empty XML string takes precedence over the reply file path. This call sits outside
        ' the Try, so load or parse errors reach the caller without setting cStat.
        If Trim(XMLStringProt) = "" Then
            strProt = SeparaProtocolo(strProtNfe, "", indSinc)
        Else
            strProt = SeparaProtocolo("", XMLStringProt, indSinc)
        End If

        Try
            Dim XMLDocument As New System.Xml.XmlDocument()

            XMLDocument.Load(strArqNFe)

            ' Only the first NFe element is used. If there is none, nfe(0) is Nothing and OuterXml
            ' throws, which ends in cStat "999".
            Dim nfe As XmlNodeList = XMLDocument.GetElementsByTagName("NFe")
            Dim no As XmlNode = nfe(0)
            Dim xml = no.OuterXml

            If Trim(strProt) = "" Then
                Throw New Exception("Protocolo da NFe não encontrado no retorno.")
            End If

            ' The NFe comes first and the protocol second, inside an nfeProc root with a fixed
            ' namespace and versao 4.00.
            Dim strXML As String = "<?xml version=""1.0"" encoding=""utf-8"" ?><nfeProc xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""4.00"">" + xml + strProt + "</nfeProc>"

            Dim strNomeArquivo As String = GravarImpressao + objNFe.ChaveNFe + "-procNFe.xml"

            ' CreateText replaces any existing file and writes UTF-8, matching the declaration.
            ' Closing in Finally flushes the content.
            SQLW = System.IO.File.CreateText(strNomeArquivo)
            SQLW.Write(strXML)

            _Retorno.ArqXml = strXML
            _Retorno.xMotivo = "XML de Impressão criado com sucesso!!"
            _Retorno.cStat = "100"
            CriarXmlDistNFe = True
        Catch ex As Exception
            _Retorno.xMotivo = ex.Message
            _Retorno.cStat = "999"
        Finally
            If SQLW IsNot Nothing Then
                SQLW.Close()
            End If
            objNFe = Nothing
        End Try
    End Function

    ''' <summary>
    ''' indSinc 0 reads retConsReciNFe replies, and any other value reads retEnviNFe. Every protNFe
    ''' is scanned and a later match overwrites an earlier one, so the last match wins.
    ''' </summary>
    Private Function SeparaProtocolo(strArqProRec As String, XMLString As String, indSinc As Integer) As String
        Dim xProt As String = String.Empty

        Dim XMLDocument As New System.Xml.XmlDocument()

        If XMLString.Trim() = "" Then
            XMLDocument.Load(strArqProRec)
        Else
            XMLDocument.LoadXml(XMLString)
        End If

        Dim Rets As XmlNodeList

        If indSinc = 0 Then
            Rets = XMLDocument.GetElementsByTagName("retConsReciNFe")
        Else
            Rets = XMLDocument.GetElementsByTagName("retEnviNFe")
        End If

        For Each Ret As XmlNode In Rets
            Dim RetElement As XmlElement = CType(Ret, XmlElement)
            Dim Prots As XmlNodeList = RetElement.GetElementsByTagName("protNFe")

            For Each Prot As XmlNode In Prots
                Dim ProtElement As XmlElement = CType(Prot, XmlElement)
                ' Only a protNFe whose chNFe matches the invoice key is taken. If none is found, an
                ' empty string is returned.
                Dim Chaves As XmlNodeList = ProtElement.GetElementsByTagName("chNFe")
                ' An empty _ChaveNFe accepts any protNFe. Otherwise the key must end with the
                ' chNFe text.
                If String.IsNullOrEmpty(_ChaveNFe) OrElse (Chaves.Count > 0 AndAlso Chaves(0).InnerText.Trim() <> "" AndAlso _ChaveNFe.Trim().EndsWith(Chaves(0).InnerText.Trim())) Then
                    xProt = ProtElement.OuterXml
                End If
            Next
        Next

        Return xProt
    End Function

End Class
