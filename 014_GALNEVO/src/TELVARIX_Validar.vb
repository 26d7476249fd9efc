Imports System.Xml
Imports System.Xml.Schema
Imports System.IO
''' <summary>
''' Checks an XML document, given as a file path or as a string, against an XSD file chosen from the
''' first recognised element name in the document. ValidarXml first calls TipoArquivoXML, which
''' scans the elements and sets the private type code, description and schema file name. ValidarXml
''' then checks that the XML and the schema exist and reads the whole document through a validating
''' reader, while reader_ValidationEventHandler collects every schema message into cErro. The
''' outcome goes into a fresh Retorno object and the Boolean result. cErro and the type fields are
''' instance state reset on each call, so calls on one object must not overlap.
''' </summary>
<ComClass()>
Public Class TELVARIX_Validar

    Private _Retorno As TELVARIX_RETORNOGENERICO
    ''' <summary>
    ''' A new object is made at the start of every ValidarXml call, so a reference kept from an
    ''' earlier call still shows that call's outcome; only this class can set it.
    ''' </summary>
    Public Property Retorno As TELVARIX_RETORNOGENERICO
        Get
            Return _Retorno
        End Get
        Private Set(ByVal value As TELVARIX_RETORNOGENERICO)
            _Retorno = value
        End Set
    End Property
    Private Property RetornoString As String
    ''' <summary>
    ''' Type code from TipoArquivoXML: 0 when no name matched, 102 after a read exception, 999 when
    ''' the file was not found.
    ''' </summary>
    Private Property nRetornoTipoArq As Integer
    Private Property cRetornoTipoArq As String
    ''' <summary>
    ''' Schema file name picked by TipoArquivoXML; it is empty when no name matched or when the XML
    ''' could not be found or read.
    ''' </summary>
    Private Property cArquivoSchema As String
    Private PastaSchema As String = "c:\"
    Private Property TagAssinar As String

    '------------------------------------------------------------------------------

    Public Function ValidarXml(ByVal ArquivoXML_Validar As String, ByVal PastaSchema As String, Optional ByVal XMLString As String = "") As Boolean
        Dim bValidado As Boolean
        bValidado = False
        'Objetos de leitura de XML e do XSD (schema)        
        Dim tr As StreamReader = Nothing
        Dim xtr As XmlTextReader = Nothing
        Dim xrs As XmlReaderSettings
        Dim Schema As XmlSchemaSet
        Dim xvr As XmlReader
        Retorno = New TELVARIX_RETORNOGENERICO
        Dim bXML_Existe As Boolean
        Dim cRotaArqXSD As String
        ' A non-blank path takes precedence: the type is detected from the file even if XMLString
        ' is also passed, although the read below then uses XMLString.
        If ArquivoXML_Validar.Trim() <> "" Then
            bXML_Existe = File.Exists(ArquivoXML_Validar)
            cRotaArqXSD = TipoArquivoXML(ArquivoXML_Validar)
        Else
            ' With no path the string is taken to exist; if it is blank too, TipoArquivoXML finds
            ' no file and returns an empty schema name, so the local XSD check below fails.
            bXML_Existe = True
            cRotaArqXSD = TipoArquivoXML(ArquivoXML_Validar, XMLString)
            ArquivoXML_Validar = ""
        End If
        Dim bXSD_Existe As Boolean
        If InStr(PastaSchema, "www.") = 0 Then
            'Se a pasta do SCHEMA não for na Internet...
            If Right(PastaSchema, 1) = "\" Then
                PastaSchema = Mid(PastaSchema, 1, Len(PastaSchema) - 1)
            End If
            ' When no type is recognised, cRotaArqXSD is "" and this path names the folder itself.
            ' File.Exists reports False for a folder, so the call ends with cStat 3, or 999 after a
            ' read error.
            bXSD_Existe = File.Exists(PastaSchema & "\" & cRotaArqXSD)
        Else
            'Se a pasta do SCHEMA Começar com (www)
            bXSD_Existe = True
            'Tem Schema na internet
        End If
        ' Cleared before the handler is attached, so messages from an earlier call on this object
        ' are not reported again.
        cErro = ""
        If bXML_Existe = True AndAlso bXSD_Existe = True Then
            If XMLString.Trim() = "" Then
                tr = New StreamReader(ArquivoXML_Validar)
                xtr = New XmlTextReader(tr)
            Else
                Dim oStream As System.IO.MemoryStream = Nothing
                oStream = Util.StringXmlToStream(XMLString)
                xtr = New XmlTextReader(oStream)
            End If
            Try
                ' Stops the reader from fetching external DTDs or entities while it parses.
                xtr.XmlResolver = Nothing
                xrs = New XmlReaderSettings
                xrs.ValidationType = ValidationType.Schema
                'Carrega o Schema
                Schema = New XmlSchemaSet
                xrs.Schemas = Schema
                ' Every schema is added under one fixed target namespace, whichever file was
                ' picked.
                Schema.Add("http://www.portalfiscal.inf.br/nfe", PastaSchema & "\" & cRotaArqXSD)
                'AddHandler para manipular os eventos de erros quando a validação for realizada ao ValidarXsd
                AddHandler xrs.ValidationEventHandler, AddressOf reader_ValidationEventHandler
                ' Because a ValidationEventHandler is attached, schema errors go to
                ' reader_ValidationEventHandler instead of being thrown, so the loop below reads
                ' to the end and collects them all; a malformed document still raises
                ' XmlException.
                xvr = XmlReader.Create(xtr, xrs)
                'Lê o Arquivo XML
                Do While xvr.Read()
                Loop
            Catch oXMLException As System.Xml.XmlException
                ' Keeps the parser's message and marks the result 999; if schema messages were
                ' gathered before the break, the branch below overwrites this with cStat 1.
                Retorno.xMotivo = oXMLException.Message
                Retorno.cStat = "999"
            Finally
                If xvr IsNot Nothing Then xvr.Close()
                xtr.Close()
                tr = Nothing
                xtr = Nothing
                xvr = Nothing
                xrs = Nothing
                Schema = Nothing
            End Try

            ' Any collected schema message makes the result invalid with cStat 1. xMotivo then
            ' gets a report with the XML path, the schema path and one line per message, separated
            ' by carriage returns.
            If cErro <> "" Then
                Retorno.cStat = "1"
                RetornoString = "Início da validação..." & Chr(13)
                RetornoString = RetornoString & "Arquivo XML: " & ArquivoXML_Validar & Chr(13)
                RetornoString = RetornoString & "Arquivo SCHEMA: " & PastaSchema & "\" & cRotaArqXSD & Chr(13)
                RetornoString = RetornoString & cErro
                RetornoString = RetornoString & Chr(13) & "...Final da validação"
                Retorno.xMotivo = RetornoString
            ElseIf Retorno.cStat <> "999" Then
                ' A document that could not be read (cStat 999) is not valid.
                bValidado = True
            End If
        Else
            ' Checked in this order, so a missing XML file (cStat 2) is reported before a read
            ' error (999 with the exception text), and both are reported before a missing schema
            ' (3).
            If bXML_Existe = False Then
                Retorno.cStat = 2
                Retorno.xMotivo = "Arquivo XML não foi encontrato"
            ElseIf nRetornoTipoArq = 102 Then
                Retorno.cStat = "999"
                Retorno.xMotivo = cRetornoTipoArq
            ElseIf bXSD_Existe = False Then
                Retorno.cStat = 3
                Retorno.xMotivo = "Arquivo XSD (schema) não foi encontrato"
            End If
            bValidado = False
        End If
        ' True only when the document was read to the end and no schema message was collected.
        ValidarXml = bValidado
    End Function

    '----------------------------------------------------------------------------
    Private cErro As String
    ''' <summary>
    ''' Called by the validating reader once for each schema error. It appends a line such as
    ''' "Lin:12 Col:5 Erro:..." to cErro, taking the line and column from the exception.
    ''' </summary>
    Private Sub reader_ValidationEventHandler(ByVal sender As Object, ByVal e As System.Xml.Schema.ValidationEventArgs)
        Dim xErro As String
        ' The first Replace removes the element prefix wording up to the colon, and the second
        ' removes any other quoted namespace, which shortens the message.
        xErro = Replace(e.Message, "O elemento 'http://www.portalfiscal.inf.br/nfe:", "")
        xErro = Replace(xErro, "'http://www.portalfiscal.inf.br/nfe", "")
        cErro = cErro & "Lin:" & e.Exception.LineNumber & " Col:" & e.Exception.LinePosition & " Erro:" & xErro.Trim & Chr(13)
    End Sub

    ''' <summary>
    ''' Scans elements in document order and stops at the first whose name is in the table below,
    ''' returning its schema file name and setting the type code, description and TagAssinar.
    ''' Matching is exact and case-sensitive on the qualified name, so a prefixed element such as
    ''' "nfe:NFe" is not recognised. Example: a batch whose root is enviNFe and which holds NFe
    ''' elements stops at enviNFe, returns enviNFe_v4.00.xsd and leaves TagAssinar empty.
    ''' </summary>
    Private Function TipoArquivoXML(ByVal cRotaArqXML As String, Optional ByVal XMLString As String = "") As String
        Dim XmlTextReader As XmlTextReader = Nothing
        ' Reset first, so nothing from an earlier call survives for a document that matches no
        ' name.
        nRetornoTipoArq = 0
        cRetornoTipoArq = ""
        cArquivoSchema = ""
        TagAssinar = ""
        Dim oStream As System.IO.MemoryStream = Nothing
        If XMLString.Trim() <> "" Then
            oStream = Util.StringXmlToStream(XMLString)
            XmlTextReader = New XmlTextReader(oStream)
        Else
            If File.Exists(cRotaArqXML) Then
                XmlTextReader = New XmlTextReader(cRotaArqXML)
            Else
                ' The string "999" is converted to the integer field, and the early return leaves
                ' the schema name empty.
                nRetornoTipoArq = "999"
                cRetornoTipoArq = "Arquivo XML não foi encontrado"
                Return ""
            End If
        End If
        XmlTextReader.XmlResolver = Nothing
        Try
            ' Elements with other names are skipped, so a root with an unknown name still leads to
            ' a known descendant.
            Do While XmlTextReader.Read()
                If XmlTextReader.NodeType = XmlNodeType.Element Then
                    Select Case XmlTextReader.Name
                        Case "nfeProc"
                            nRetornoTipoArq = 9
                            cRetornoTipoArq = "XML de distribuição da NFe com protocolo de autorização anexado"
                            cArquivoSchema = "procNFe_v4.00.xsd"
                        Case "procCancNFe"
                            nRetornoTipoArq = 10
                            cRetornoTipoArq = "XML de distribuição do Cancelamento da NFe com protocolo de autorização anexado"
                            cArquivoSchema = "procCancNFe_v4.00.xsd"
                        Case "procInutNFe"
                            nRetornoTipoArq = 11
                            cRetornoTipoArq = "XML de distribuição de Inutilização de Números de NFe com protocolo de autorização anexado"
                            cArquivoSchema = "procInutNFe_v4.00.xsd"
                        Case "NFe"
                            nRetornoTipoArq = 1
                            cRetornoTipoArq = "XML de Nota Fiscal Eletrônica"
                            cArquivoSchema = "nfe_v4.00.xsd"
                            ' Only NFe, cancNFe and inutNFe set TagAssinar; every other type
                            ' leaves it empty.
                            TagAssinar = "infNFe"
                        Case "enviNFe"
                            nRetornoTipoArq = 2
                            cRetornoTipoArq = "XML de Envio de Lote de Notas Fiscais Eletrônicas"
                            cArquivoSchema = "enviNFe_v4.00.xsd"
                        Case "cancNFe"
                            nRetornoTipoArq = 3
                            cRetornoTipoArq = "XML de Cancelamento de Nota Fiscal Eletrônica"
                            cArquivoSchema = "cancNFe_v4.00.xsd"
                            TagAssinar = "infCanc"
                        Case "inutNFe"
                            nRetornoTipoArq = 4
                            cRetornoTipoArq = "XML de Inutilização de Numerações de Notas Fiscais Eletrônicas"
                            cArquivoSchema = "inutNFe_v4.00.xsd"
                            TagAssinar = "infInut"
                        Case "consSitNFe"
                            nRetornoTipoArq = 5
                            cRetornoTipoArq = "XML de Consulta da Situação da Nota Fiscal Eletrônica"
                            cArquivoSchema = "consSitNFe_v4.00.xsd"
                        Case "consReciNFe"
                            nRetornoTipoArq = 6
                            cRetornoTipoArq = "XML de Consulta do Recibo do Lote de Notas Fiscais Eletrônicas"
                            cArquivoSchema = "consReciNfe_v4.00.xsd"
                        Case "consStatServ"
                            nRetornoTipoArq = 7
                            cRetornoTipoArq = "XML de Consulta da Situação do Serviço da Nota Fiscal Eletrônica"
                            cArquivoSchema = "consStatServ_v4.00.xsd"
                        Case "ConsCad"
                            nRetornoTipoArq = 8
                            cRetornoTipoArq = "XML de Consulta do Cadastro do Contribuinte"
                            cArquivoSchema = "consCad_v4.00.xsd"
                        Case "infEvento"
                            nRetornoTipoArq = 9
                            cRetornoTipoArq = "XML de CCe"
                            cArquivoSchema = "CCe_v1.00.xsd"
                    End Select
                    ' Leaving at the first match means a later element cannot overwrite the
                    ' result. It also means no read can fail after a match, so code 102 always
                    ' comes with an empty schema name.
                    If nRetornoTipoArq <> 0 Then Exit Do
                End If
            Loop
        Catch ex As System.Exception
            ' Any parse failure becomes code 102 with the exception text, which ValidarXml reports
            ' as cStat 999.
            nRetornoTipoArq = 102
            cRetornoTipoArq = ex.Message
        Finally
            If Not XmlTextReader Is Nothing Then
                If Not XmlTextReader.ReadState = ReadState.Closed Then
                    XmlTextReader.Close()
                End If
                oStream = Nothing
            End If
        End Try
        ' An empty name also comes back when the document parsed cleanly but had no matching
        ' element; the type code is then 0.
        Return cArquivoSchema
    End Function
End Class
