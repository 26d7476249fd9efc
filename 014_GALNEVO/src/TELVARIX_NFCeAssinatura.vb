' Signs an NFC-e XML document with the selected certificate and appends a QR code block built from
' the signed data. Assinar loads the XML from a file or from a passed string and checks that the
' element named by strUri occurs exactly once. It then signs that element with an enveloped
' RSA-SHA1 signature, builds an infNFeSupl element holding the QR code text and the consultation
' URL, and appends both to the root. The result is stored in vXMLStringAssinado and optionally
' written to a file. Errors are reported through Retorno rather than thrown, and the Boolean
' result is True only when a signature was added.
Imports System.IO
Imports System.Xml
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
<ComClass()>
Public Class TELVARIX_NFCeAssinatura
    ''' <summary>
    ''' Replaced with a new instance at the start of each Assinar call, so it only describes the
    ''' most recent call.
    ''' </summary>
    Private _Retorno As TELVARIX_RETORNOGENERICO
    Public Property Retorno As TELVARIX_RETORNOGENERICO
        Get
            Return _Retorno
        End Get
        Set(ByVal value As TELVARIX_RETORNOGENERICO)
            _Retorno = value
        End Set
    End Property
    Private _vXMLStringAssinado As String
    Public Property vXMLStringAssinado As String
        Get
            Return _vXMLStringAssinado
        End Get
        Set(ByVal value As String)
            _vXMLStringAssinado = value
        End Set
    End Property

    ''' <summary>
    ''' After a successful Assinar this refers to the same signed document whose text is in
    ''' vXMLStringAssinado.
    ''' </summary>
    Private XMLDoc As XmlDocument
    ''' <summary>
    ''' Walks depth-first, setting the prefix on every descendant before the node itself.
    ''' </summary>
    Private Sub SetPrefix(prefix As String, node As XmlNode)
        For Each n As XmlNode In node.ChildNodes
            SetPrefix(prefix, n)
        Next
        node.Prefix = prefix
    End Sub


    ''' <summary>
    ''' strUri is matched as an element tag name, and that element's Id attribute becomes the
    ''' signature reference. CSC goes into the QR data, and Token is only appended before hashing.
    ''' </summary>
    Public Function Assinar(ByVal ArquivoXML_Assinar As String, ByVal strUri As String, PastaArqXML_Assinado As String, ByVal Token As String, ByVal CSC As String, Optional ByVal VersaoQrCode As String = "2.00", Optional ByVal xmlMontado As String = "", Optional ByVal Contigencia As Boolean = False) As Boolean

        Dim bRetorno As Boolean = False

        Retorno = New TELVARIX_RETORNOGENERICO
        Retorno.cStat = 0

        Dim SR As StreamReader = Nothing
        Dim stXML As String
        Dim chNFeCupom As String = ""
        ' A certificate is chosen only when none is loaded yet. A failed selection returns False
        ' before the Try, so the exception handling does not apply.
        If Trim(TELVARIX_Certificado.sSubject & "") = "" Then
            If Not TELVARIX_Certificado.SelecionarCertificado("", "") Then
                Retorno.xMotivo = "Verifique Certificado"
                Return False
            End If
        End If
        Try


            ' A non-blank xmlMontado takes precedence and the file path is then ignored.
            If xmlMontado.Trim = "" Then
                SR = File.OpenText(ArquivoXML_Assinar)

                stXML = SR.ReadToEnd
                SR.Close()
            Else
                stXML = xmlMontado
            End If

            Dim XDOC As New XmlDocument
            XDOC.PreserveWhitespace = False
            XDOC.LoadXml(stXML)

            Dim tagAssinatura As Integer
            ' Counting by tag name means zero or repeated matches are raised as exceptions and
            ' reported through the Catch as code 999.
            tagAssinatura = XDOC.GetElementsByTagName(strUri).Count

            If tagAssinatura = 0 Then
                Throw New Exception("A tag de assinatura " + strUri.Trim + " não existe no XML. (Código do Erro: 4)")
            ElseIf tagAssinatura > 1 Then
                Throw New Exception("A tag de assinatura " + strUri.Trim + " não é unica. (Código do Erro: 5)")
            End If

            ' An already signed document is left unchanged: the method returns False with cStat
            ' still 0 and no message.
            If XDOC.GetElementsByTagName("Signature").Count = 0 Then
                'Assinando o XML
                'Identifica o provedor de servico que sera usado na assinatura
                Dim signedXml As New SignedXml(XDOC)

                'Carrega o certificado a ser usado na assinatura
                signedXml.SigningKey = TELVARIX_Certificado.oCertificado.PrivateKey

                'Cria referencia a URI
                Dim reference As New Reference
                ' The NF-e layout takes RSA-SHA1 and a SHA-1 digest; .NET 4.7.1+ defaults to SHA-256.
                signedXml.SignedInfo.SignatureMethod = SignedXml.XmlDsigRSASHA1Url
                reference.DigestMethod = SignedXml.XmlDsigSHA1Url
                Dim xmlAttributeCollection As XmlAttributeCollection =
                XDOC.GetElementsByTagName(strUri).Item(0).Attributes

                ' For example, Id "NFe3519..." gives chNFeCupom "3519..." and reference Uri
                ' "#NFe3519...". Without an Id attribute the Uri stays unset.
                For Each xmlAttribute As XmlAttribute In xmlAttributeCollection
                    If xmlAttribute.Name = "Id" Then
                        chNFeCupom = xmlAttribute.InnerText.Replace("NFe", "")
                        reference.Uri = "#" & xmlAttribute.InnerText
                    End If
                Next

                'Adiciona tranforms
                Dim env As XmlDsigEnvelopedSignatureTransform =
                New XmlDsigEnvelopedSignatureTransform
                ' The enveloped transform keeps the Signature element out of its own digest. C14N
                ' is then applied after it, in this order.
                reference.AddTransform(env)

                Dim c14 As New XmlDsigC14NTransform
                reference.AddTransform(c14)

                signedXml.AddReference(reference)

                'Adiciona KeyInfo
                Dim keyInfo As New KeyInfo
                keyInfo.AddClause(
                New KeyInfoX509Data(TELVARIX_Certificado.oCertificado))
                signedXml.KeyInfo = keyInfo
                ' The signature must be computed before the QR code is built, because the QR data
                ' uses its DigestValue.
                signedXml.ComputeSignature()

                'Pega XML Gerado e adiciona a no XML
                Dim xmlDigitalSignature As XmlElement = signedXml.GetXml

                'Gera o QRCode Alem de inserir no corpo do XML

                Dim dataEmi As String = XDOC.GetElementsByTagName("dhEmi")(0).InnerText
                Dim cpfDest As String = ""
                'Verifica se esta enviado o cpf destinatario
                ' e pega da tag correta, pode ser CPF ou CNPJ
                Dim destinatario As XmlNodeList = XDOC.GetElementsByTagName("dest")
                ' A CNPJ child takes priority over CPF. If several dest elements exist, the last
                ' one processed wins.
                For Each noSignature As XmlNode In destinatario

                    Dim eDestinatario As XmlElement = noSignature

                    If Not eDestinatario.Item("CNPJ") Is Nothing Then
                        If Trim(eDestinatario.GetElementsByTagName("CNPJ")(0).InnerText) <> "" Then
                            If eDestinatario.GetElementsByTagName("CNPJ")(0).InnerText.Length = 14 Then
                                cpfDest = eDestinatario.GetElementsByTagName("CNPJ")(0).InnerText
                            Else
                                cpfDest = eDestinatario.GetElementsByTagName("CNPJ")(0).InnerText
                            End If
                        End If
                    Else
                        If Not eDestinatario.GetElementsByTagName("CPF")(0) Is Nothing Then
                            cpfDest = eDestinatario.GetElementsByTagName("CPF")(0).InnerText
                        Else
                            cpfDest = ""
                        End If
                    End If
                Next
                'Fim de pegar do destinatario

                Dim vICMS As String = "0.00"
                Dim totalNota As String = "0.00"
                Dim tipoEmissao As String = ""
                Dim TotalNFCe As XmlNodeList = XDOC.GetElementsByTagName("total")
                For Each noTotal As XmlNode In TotalNFCe
                    ' Reads vICMS and vNF from the first child of total. When the total element is
                    ' missing, both keep "0.00".
                    vICMS = noTotal.ChildNodes(0).Item("vICMS").InnerXml
                    totalNota = noTotal.ChildNodes(0).Item("vNF").InnerXml
                Next

                ' The Base64 DigestValue text is converted by Util.StringToHex before use in
                ' either QR layout.
                Dim digsignvalue As String = Util.StringToHex(xmlDigitalSignature.GetElementsByTagName("DigestValue")(0).InnerXml)

                Dim data As String = ""
                Dim bHash As String = ""

                ' "2.00" and "2" both select the pipe-separated layout; any other version uses the
                ' query-string layout.
                If VersaoQrCode.Replace(".00", "") = "2" Then

                    ' Reformats the date part of dhEmi to dd/MM/yyyy, then keeps only its first
                    ' two characters, so only the day of the month reaches the contingency string.
                    dataEmi = Format(CDate(Mid(dataEmi, 1, InStr(dataEmi, "T") - 1)), "dd/MM/yyyy") & " " & Mid(dataEmi, InStr(dataEmi, "T") + 1, Len(dataEmi))
                    dataEmi = Mid(dataEmi, 1, 2)

                    If Contigencia = False Then

                        ' The online form is key|version|tpAmb|CSC.
                        data = chNFeCupom.Trim() + "|" + VersaoQrCode.Replace(".00", "") + "|" + XDOC.GetElementsByTagName("tpAmb")(0).InnerText + "|" + CSC
                    Else
                        ' The contingency form also carries the emission day, the vNF total and
                        ' the hex digest before CSC.
                        data = chNFeCupom.Trim() + "|" + VersaoQrCode.Replace(".00", "") + "|" + XDOC.GetElementsByTagName("tpAmb")(0).InnerText + "|" + dataEmi + "|" + totalNota + "|" + digsignvalue + "|" + CSC
                    End If

                    ' The hash covers the trimmed data plus the token, but the token itself never
                    ' appears in the QR text.
                    Dim _HashSHA1 As String = Util.StringToSHA(data.Trim + Token.Trim)
                    data += "|" & _HashSHA1.ToUpper

                    ' The first two digits of the access key select the state's endpoints. Any "?"
                    ' is stripped from the base URL before "?p=" is added.
                    bHash = "<infNFeSupl><qrCode>" & URL.BuscaURL(Mid$(chNFeCupom, 1, 2), XDOC.GetElementsByTagName("tpAmb")(0).InnerText, 1).NFCEQRCODE.Replace("?", "") + "?p=" & data & "</qrCode>"
                    bHash = bHash & "<urlChave>" & URL.BuscaURL(Mid$(chNFeCupom, 1, 2), XDOC.GetElementsByTagName("tpAmb")(0).InnerText, 1).SiteConsulta & "</urlChave></infNFeSupl>"

                Else
                    ' This layout uses the hex-converted dhEmi rather than the reformatted date.
                    dataEmi = Util.StringToHex(XDOC.GetElementsByTagName("dhEmi")(0).InnerText)
                    'Data sem o URL
                    data = "chNFe=" & chNFeCupom.Trim() + "&nVersao=" & VersaoQrCode.Replace(".00", "") & "00" + "&tpAmb=" + XDOC.GetElementsByTagName("tpAmb")(0).InnerText
                    If cpfDest.Trim() <> "" Then data = data & "&cDest=" & cpfDest.Trim()
                    data = data + "&dhEmi=" & dataEmi
                    data = data + "&vNF=" & totalNota
                    data = data + "&vICMS=" & vICMS
                    data = data + "&digVal=" & digsignvalue
                    ' CSC is formatted to six digits, so "1" becomes "000001". A non-numeric CSC
                    ' throws here and ends in the Catch.
                    data = data + "&cIdToken=" & CDbl(CSC).ToString("000000")
                    Dim _HashSHA1 As String = Util.StringToSHA(data + Token.Trim)
                    data = data + "&cHashQRCode=" & _HashSHA1.ToUpper
                    ' CDATA keeps the "&" separators literal when the string is parsed below.
                    bHash = "<infNFeSupl><qrCode><![CDATA[" + URL.BuscaURL(Mid$(chNFeCupom, 1, 2), XDOC.GetElementsByTagName("tpAmb")(0).InnerText, 1).NFCEQRCODE + data + "]]></qrCode>"
                    bHash = bHash & "<urlChave>" & URL.BuscaURL(Mid$(chNFeCupom, 1, 2), XDOC.GetElementsByTagName("tpAmb")(0).InnerText, 1).SiteConsulta & "</urlChave></infNFeSupl>"

                End If
                ' Parsed into a separate XmlDocument so that its root node can be imported into
                ' XDOC.
                Dim No As XElement = XElement.Parse(bHash)
                Dim qrCode As New XmlDocument
                qrCode.LoadXml(No.ToString())
                Dim no2 As XmlNode
                no2 = qrCode.FirstChild

                'Grava no XML Validado
                XDOC.DocumentElement.AppendChild(XDOC.ImportNode(no2, True))
                XDOC.DocumentElement.AppendChild(XDOC.ImportNode(xmlDigitalSignature, True))
                XMLDoc = New XmlDocument
                XMLDoc.PreserveWhitespace = False
                XMLDoc = XDOC

                vXMLStringAssinado = XMLDoc.OuterXml

                If PastaArqXML_Assinado.Trim <> "" Then
                    Dim sw As StreamWriter = File.CreateText(PastaArqXML_Assinado)
                    ' Empty default-namespace declarations are removed only from the file copy;
                    ' vXMLStringAssinado still contains them.
                    sw.Write(vXMLStringAssinado.Replace(" xmlns=""""", ""))
                    sw.Close()
                End If

                'Declaro o Retorno 
                bRetorno = True

            End If
        Catch ex As Exception
            ' cStat becomes "999" only if nothing set it earlier, while xMotivo is overwritten
            ' with the exception message in every case.
            If Retorno.cStat = 0 Then
                Retorno.xMotivo = ex.Message
                Retorno.cStat = "999"
            End If
            Retorno.xMotivo = ex.Message
        Finally
            SR = Nothing
        End Try

        Return bRetorno
    End Function
    Public Sub MontaQRCODE()

    End Sub

End Class
