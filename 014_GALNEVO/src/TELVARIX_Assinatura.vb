' Signs XML with the X.509 certificate held by TELVARIX_Certificado, adding an enveloped XML-DSig
' signature that references the single element whose tag the caller names. Assinar loads the XML
' from a file or a string and requires exactly one matching element and no existing Signature
' element. It then computes the signature, appends it to the root, keeps the result in
' vXMLStringAssinado and can write it to a file. Errors are recorded in Retorno instead of being
' thrown, and the Boolean result reports whether a signature was added. If no certificate is
' loaded yet, one is selected first.
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography

<Microsoft.VisualBasic.ComClass()> Public Class TELVARIX_Assinatura

#Region "Methods"
    Private _Retorno As TELVARIX_RETORNOGENERICO
    Public Property Retorno() As TELVARIX_RETORNOGENERICO
        Get
            Return _Retorno
        End Get
        Set(ByVal value As TELVARIX_RETORNOGENERICO)
            _Retorno = value
        End Set
    End Property
#End Region
#Region "Atributes"
    Private _vXMLStringAssinado As String
    ''' <summary>
    ''' Set only after a successful signing, so a failed or skipped call leaves the previous value
    ''' in place.
    ''' </summary>
    Public Property vXMLStringAssinado() As String
        Get
            Return _vXMLStringAssinado
        End Get
        Set(ByVal value As String)
            _vXMLStringAssinado = value
        End Set
    End Property
    Private XMLDoc As XmlDocument
#End Region

    ''' <summary>
    ''' Returns True only when a signature was computed and appended. A non-blank xmlMontado
    ''' replaces reading ArquivoXML_Assinar. PastaArqXML_Assinado is handed to File.CreateText as
    ''' the full output path, and a blank value skips writing.
    ''' </summary>
    Public Function Assinar(ByVal ArquivoXML_Assinar As String, ByVal strUri As String, ByVal PastaArqXML_Assinado As String, Optional ByVal xmlMontado As String = "") As Boolean
        Assinar = False
        Retorno = New TELVARIX_RETORNOGENERICO
        ' cStat starts at 0 so the Catch block can tell whether any status was set before the
        ' exception.
        Retorno.cStat = 0
        Dim objarq As System.IO.StreamReader = Nothing

        ' If no subject is loaded, selection is attempted; when it fails the function returns
        ' False before touching the XML, with xMotivo set and cStat still 0.
        If Trim(TELVARIX_Certificado.sSubject) = "" Then
            If Not TELVARIX_Certificado.SelecionarCertificado("", "") = True Then
                Retorno.xMotivo = "Verifique Certificado"
                Exit Function
            End If
        End If
        Try
            Dim vXML As String
            ' A blank or whitespace-only xmlMontado means the XML is read from the file path
            ' instead.
            If xmlMontado.Trim = "" Then
                objarq = System.IO.File.OpenText(ArquivoXML_Assinar)
                vXML = objarq.ReadToEnd
                objarq.Close()
            Else
                vXML = xmlMontado
            End If
            Dim docXML As New XmlDocument()

            docXML.PreserveWhitespace = False
            docXML.LoadXml(vXML)
            ' The match count picks the path: no match throws error code 4, several matches throw
            ' code 5, and both land in Retorno through the Catch. Exactly one match continues.
            Dim UriCount As Integer = docXML.GetElementsByTagName(strUri).Count
            If UriCount = 0 Then
                Throw New Exception("A tag de assinatura " + strUri.Trim + " não existe no XML. (Código do Erro: 4)")
            ElseIf UriCount > 1 Then
                Throw New Exception("A tag de assinatura " + strUri.Trim + " não é unica. (Código do Erro: 5)")
            Else
                ' If a Signature element already exists anywhere in the document, nothing is
                ' signed and False is returned with no message in Retorno.
                If Not docXML.GetElementsByTagName("Signature").Count <> 0 Then
                    Dim SignedXML As New SignedXml(docXML)
                    SignedXML.SigningKey = TELVARIX_Certificado.oCertificado.PrivateKey

                    Dim Ref As New Reference()
                    ' The NF-e layout takes RSA-SHA1 and a SHA-1 digest; .NET 4.7.1+ defaults to SHA-256.
                    SignedXML.SignedInfo.SignatureMethod = SignedXml.XmlDsigRSASHA1Url
                    Ref.DigestMethod = SignedXml.XmlDsigSHA1Url

                    ' The Reference URI comes from the target element's Id attribute, so
                    ' Id="ID123" gives "#ID123"; without an Id attribute Ref.Uri stays unset.
                    Dim vmatrButton As XmlAttributeCollection = docXML.GetElementsByTagName(strUri).Item(0).Attributes

                    For Each atributo As XmlAttribute In vmatrButton
                        If atributo.Name = "Id" Then
                            Ref.Uri = "#" + atributo.InnerText
                        End If
                    Next

                    ' The enveloped transform keeps the signature out of its own digest, and C14N
                    ' then canonicalises the referenced content; transforms run in the order they
                    ' are added.
                    Dim tsEnveloped As XmlDsigEnvelopedSignatureTransform = New XmlDsigEnvelopedSignatureTransform()
                    Ref.AddTransform(tsEnveloped)
                    Dim tsC14NT As XmlDsigC14NTransform = New XmlDsigC14NTransform()
                    Ref.AddTransform(tsC14NT)
                    SignedXML.AddReference(Ref)
                    ' KeyInfo embeds the certificate so a verifier can take the public key from
                    ' the signed document itself.
                    Dim keyInfo As New KeyInfo()
                    keyInfo.AddClause(New KeyInfoX509Data(TELVARIX_Certificado.oCertificado))
                    SignedXML.KeyInfo = keyInfo
                    SignedXML.ComputeSignature()
                    Dim xmlDigitalSignature As XmlElement = SignedXML.GetXml()
                    ' The signature is imported and appended as the last child of the root
                    ' element, outside the referenced element.
                    docXML.DocumentElement.AppendChild(docXML.ImportNode(xmlDigitalSignature, True))
                    XMLDoc = New XmlDocument()
                    XMLDoc.PreserveWhitespace = False
                    XMLDoc = docXML

                    Me.vXMLStringAssinado = XMLDoc.OuterXml
                    Dim ArqXMLAssinado As String
                    ArqXMLAssinado = PastaArqXML_Assinado

                    ' File.CreateText overwrites any existing file at that path.
                    If Not ArqXMLAssinado.Trim = "" Then
                        Dim ArqXML_Assinado As System.IO.StreamWriter = System.IO.File.CreateText(ArqXMLAssinado)
                        ArqXML_Assinado.Write(Me.vXMLStringAssinado)
                        ArqXML_Assinado.Close()
                    End If
                    Assinar = True
                End If
            End If
        Catch e As Exception
            ' A cStat of 0 means no earlier status, so the failure is marked 999; xMotivo ends up
            ' as the exception message either way.
            If Retorno.cStat = 0 Then
                Retorno.xMotivo = e.Message
                Retorno.cStat = "999"
            End If

            Retorno.xMotivo = e.Message
        Finally
            objarq = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Signs a file in place: the same path is read and then overwritten with the signed XML. The
    ''' Function reports failure by returning False rather than throwing, and its result is
    ''' discarded here, so failures show only in Retorno.
    ''' </summary>
    Private Sub Assinar(ByVal strArqXMLAssinar As String, ByVal strUri As String)
        Try
            Assinar(strArqXMLAssinar, strUri, strArqXMLAssinar, "")

        Catch e As Exception
            Throw e
        End Try
    End Sub
End Class
