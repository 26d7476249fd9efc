' Checks an MDF-e XML document, given as a file path or as a string, against the XSD that matches
' its first recognized element. ValidarXml first calls TipoArquivoXML, which scans the elements,
' fills the private type fields and returns a schema file name. ValidarXml then checks that the
' document and the schema file exist and reads the whole document through a validating reader,
' while reader_ValidationEventHandler appends each schema error to cErro. The outcome is left in
' Retorno: cStat 1 with a report when errors were collected, 2 or 3 when the document or schema is
' missing, and 999 for parse failures. The type fields and cErro are instance state reset on each
' call, so overlapping calls on one instance would share them.
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography.X509Certificates

<ComClass()>
Public Class MDFe_Validar

    ''' <summary>
    ''' Replaced with a new object at each ValidarXml call; the private setter leaves callers
    ''' read-only access.
    ''' </summary>
    Dim _Retorno As TELVARIX_RETORNOGENERICO
    ''' <summary>
    ''' Buffer for the error report that ValidarXml copies into Retorno.xMotivo.
    ''' </summary>
    Dim _RetornoString As String
    Public Property Retorno() As TELVARIX_RETORNOGENERICO
        Get
            Return _Retorno
        End Get
        Private Set(value As TELVARIX_RETORNOGENERICO)
            _Retorno = value
        End Set
    End Property
    Private Property RetornoString() As String
        Get
            Return _RetornoString
        End Get
        Set(value As String)
            _RetornoString = value
        End Set
    End Property

    'Retorno com o Id do Tipo do Arquivo
    'Como o Num do Evento e o Id do Tipo de Arquivo são passados com o mesmo int, essa variável possui OS DOIS VALORES
    'Ela deve ser analisada pelo método "TipoArquivoXML", caso acho o tipo, ela retorna o mesmo
    Dim _nRetornoTipoArq As Integer
    ''' <summary>
    ''' Set by TipoArquivoXML: 0 while no known element has been seen, 999 when the file is missing
    ''' and 102 after a parse exception. ValidarXml tests only for 102.
    ''' </summary>
    Private Property nRetornoTipoArq() As Integer
        Get
            Return _nRetornoTipoArq
        End Get
        Set(value As Integer)
            _nRetornoTipoArq = value
        End Set
    End Property

    'Retorno com a Descrição do Tipo do Arquivo
    Dim _cRetornoTipoArq As String
    Private Property cRetornoTipoArq() As String
        Get
            Return _cRetornoTipoArq
        End Get
        Set(value As String)
            _cRetornoTipoArq = value
        End Set
    End Property

    'Arquivo Schema do XML
    Dim _cArquivoSchema As String
    ''' <summary>
    ''' Schema file name without a folder; it is empty when no known element was found, and
    ''' TipoArquivoXML returns it.
    ''' </summary>
    Private Property cArquivoSchema() As String
        Get
            Return _cArquivoSchema
        End Get
        Set(value As String)
            _cArquivoSchema = value
        End Set
    End Property

    'Caminho dos Arquivos de Schema
    Dim PastaSchema As String = "c:\"

    'Tags que podem ser assinadas (lista)
    Dim _TagAssinar As String    'as tags vem no seguinte formato: infNFe,infCanc,...
    Private Property TagAssinar() As String
        Get
            Return _TagAssinar
        End Get
        Set(value As String)
            _TagAssinar = value
        End Set
    End Property

    ''' <summary>
    ''' Collects schema errors from reader_ValidationEventHandler. It is cleared at the start of
    ''' ValidarXml, and any non-empty value marks the document as invalid.
    ''' </summary>
    Dim cErro As String

    ''' <summary>
    ''' The PastaSchema parameter hides the field of the same name. The result stays False unless
    ''' validation runs to the end with no errors.
    ''' </summary>
    Public Function ValidarXml(ArquivoXML_Validar As String, PastaSchema As String, Optional XMLString As String = "") As Boolean
        ValidarXml = False

        'Cria a classe que terá os objetos retorno
        Retorno = New TELVARIX_RETORNOGENERICO
        cErro = ""

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

        Dim TestarCaminhoArqXML As Boolean
        Dim strNomeArqSchema As String

        ' A non-blank path is read from disk. A blank path means the document is in XMLString; the
        ' existence test is then skipped, and the path is blanked so the report shows no file
        ' name.
        If Not ArquivoXML_Validar.Trim = "" Then
            TestarCaminhoArqXML = File.Exists(ArquivoXML_Validar)
            strNomeArqSchema = TipoArquivoXML(ArquivoXML_Validar)
        Else
            'Stream
            TestarCaminhoArqXML = True
            strNomeArqSchema = TipoArquivoXML(ArquivoXML_Validar, XMLString)
            ArquivoXML_Validar = ""
        End If

        'Removo a letra final se for uma contra-barra
        If Microsoft.VisualBasic.Right(PastaSchema, 1) = "\" Then
            ' Trimming one trailing backslash lets each later join add exactly one, so "xsd\"
            ' becomes "xsd" and then "xsd\mdfe_v3.00.xsd".
            PastaSchema = Mid(PastaSchema, 1, Len(PastaSchema) - 1)
        End If
        ' When no type was recognized, the file name is empty and the path points at the folder
        ' itself. File.Exists is then False, which gives cStat 3, or 999 after a read error.
        Dim TestarCaminhoSchema As Boolean = File.Exists(PastaSchema & "\" & strNomeArqSchema)

        ' Both checks must pass before any reader is opened; otherwise the Else branch reports a
        ' single error in a fixed order.
        If TestarCaminhoArqXML = True And TestarCaminhoSchema = True Then
            Dim srReader As StreamReader = Nothing               'Stream reader
            Dim txtReader As Xml.XmlTextReader = Nothing         'XML reader
            Dim sConfig As Xml.XmlReaderSettings                 'Configurações de leitura
            Dim xSchemaSet As Xml.Schema.XmlSchemaSet            'Conjunto de Schema
            Dim rwXML As Xml.XmlReader = Nothing

            ' The choice follows XMLString rather than the path: a non-blank string is validated
            ' from memory.
            If XMLString.Trim = "" Then
                srReader = New StreamReader(ArquivoXML_Validar)
                txtReader = New Xml.XmlTextReader(srReader)
            Else
                Dim msXml As MemoryStream = Nothing
                msXml = StringXmlToStream(XMLString)
                txtReader = New Xml.XmlTextReader(msXml)
            End If
            ' Setting the resolver to Nothing stops the reader from fetching external DTDs or
            ' entities that the document references.
            txtReader.XmlResolver = Nothing

            sConfig = New Xml.XmlReaderSettings
            sConfig.ValidationType = Xml.ValidationType.Schema
            xSchemaSet = New Xml.Schema.XmlSchemaSet()
            sConfig.Schemas = xSchemaSet

            Try
                ' Adding the schema compiles it, so a faulty XSD fails here. Only XmlException is
                ' caught below, and other exception types leave the method.
                xSchemaSet.Add("http://www.portalfiscal.inf.br/mdfe", PastaSchema & "\" & strNomeArqSchema)
                ' With a handler attached, validation errors are passed to it instead of being
                ' thrown, so reading continues and every error is collected.
                AddHandler sConfig.ValidationEventHandler, AddressOf reader_ValidationEventHandler
                rwXML = Xml.XmlReader.Create(txtReader, sConfig)

                ' Reading every node to the end is what drives validation, which is why the loop
                ' has no body.
                Do While rwXML.Read
                Loop

            Catch ex As Xml.XmlException
                ' Malformed XML stops the read here. If schema errors were collected before the
                ' failure, the block below replaces this result with cStat 1 and the report.
                Retorno.xMotivo = ex.Message
                Retorno.cStat = "999"
                'Erro no parse do xml'
            Finally
                ' rwXML is still Nothing when loading the schema failed before Create, so it is
                ' checked before closing.
                If rwXML IsNot Nothing Then rwXML.Close()
                txtReader.Close()
                srReader = Nothing
                txtReader = Nothing
                rwXML = Nothing
                sConfig = Nothing
                xSchemaSet = Nothing

            End Try
            ' Example report: a start line, the file path (blank for string input), the schema
            ' path, one "Lin:12 Col:5 Erro:..." line per error and a closing line, each ended by a
            ' carriage return.
            If Not cErro = "" Then
                Retorno.cStat = 1
                RetornoString = "Início da validação..." & Chr(13)
                RetornoString = RetornoString & "Arquivo XML: " & ArquivoXML_Validar & Chr(13)
                RetornoString = RetornoString & "Arquivo SCHEMA: " & PastaSchema & "\" & strNomeArqSchema & Chr(13)
                RetornoString = RetornoString & cErro
                RetornoString = RetornoString & Chr(13) & "...Final da validação"
                Retorno.xMotivo = RetornoString
            ElseIf Retorno.cStat <> "999" Then
                ' A document that could not be read (cStat 999) is not valid.
                ValidarXml = True
            End If
        Else
            'Verifica o erro
            If TestarCaminhoArqXML = False Then
                ' A missing document is checked first, so it hides any other cause.
                Retorno.cStat = 2
                Retorno.xMotivo = "Arquivo XML não foi encontrado"
            ElseIf nRetornoTipoArq = 102 Then
                Retorno.cStat = "999"
                Retorno.xMotivo = cRetornoTipoArq
            ElseIf TestarCaminhoSchema = False Then
                Retorno.cStat = 3
                Retorno.xMotivo = "Arquivo XSD (schema) não foi encontrado"
            End If
            ValidarXml = False
        End If

    End Function

    ''' <summary>
    ''' Runs for each validation event. It removes the MDF-e namespace text from the message so the
    ''' report names elements alone, then appends a line to cErro with the line number, column and
    ''' message.
    ''' </summary>
    Private Sub reader_ValidationEventHandler(ByVal sender As Object, ByVal e As System.Xml.Schema.ValidationEventArgs)
        Dim strErro As String
        strErro = Replace(e.Message, "O elemento 'http://www.portalfiscal.inf.br/mdfe:", "")
        strErro = Replace(strErro, "'http://www.portalfiscal.inf.br/mdfe", "")
        cErro = cErro & "Lin:" & e.Exception.LineNumber & " Col:" & e.Exception.LinePosition & " Erro:" & strErro.Trim & Chr(13)
    End Sub

    ''' <summary>
    ''' Scans elements in document order until a recognized name sets a non-zero code, then stops
    ''' and returns that schema file name. For a document whose root is enviMDFe, the first element
    ''' matches, giving code 2 and enviMDFe_v3.00.xsd. evCancMDFe and evEncMDFe set a description
    ''' and schema but leave the code at 0, so reading continues: a later recognized element
    ''' replaces them, and otherwise their schema is returned. Both mdfeProc and eventoMDFe use code
    ''' 9.
    ''' </summary>
    Private Function TipoArquivoXML(ByVal cRotaArqXML As String, Optional XMLString As String = "") As String
        Dim reader As Xml.XmlTextReader = Nothing
        ' Clears the previous result, so a document with no known element gives code 0 and an
        ' empty name.
        nRetornoTipoArq = 0
        cRetornoTipoArq = ""
        cArquivoSchema = ""
        TagAssinar = ""

        Dim Mystream As MemoryStream = Nothing

        ' A non-blank string is read from memory; otherwise the path must point to an existing
        ' file.
        If Not XMLString.Trim = "" Then
            Mystream = StringXmlToStream(XMLString)
            reader = New Xml.XmlTextReader(Mystream)
        Else
            If System.IO.File.Exists(cRotaArqXML) Then
                reader = New Xml.XmlTextReader(cRotaArqXML)
            Else
                ' The string "999" is converted to the Integer 999. ValidarXml does not test this
                ' code and reports the outcome from its own checks.
                nRetornoTipoArq = "999"
                cRetornoTipoArq = "Arquivo XML não foi encontrado"
                TipoArquivoXML = ""
                Exit Function
            End If
        End If
        ' As in ValidarXml, external resources are not resolved while the type is detected.
        reader.XmlResolver = Nothing
        Try
            While reader.Read()
                If reader.NodeType = Xml.XmlNodeType.Element Then
                    Select Case reader.Name
                        Case "MDFe"
                            nRetornoTipoArq = 1
                            cRetornoTipoArq = "XML do Manifesto Eletrônico de Documentos Fiscais"
                            cArquivoSchema = "mdfe_v3.00.xsd"
                            TagAssinar = "infMDFe"
                        Case "enviMDFe"
                            nRetornoTipoArq = 2
                            cRetornoTipoArq = "XML de Envio de Lote do Manifesto Eletrônico de Documentos Fiscais"
                            cArquivoSchema = "enviMDFe_v3.00.xsd"
                        Case "mdfeProc"
                            nRetornoTipoArq = 9
                            cRetornoTipoArq = "XML de distribuição do MDFe com protocolo de autorização anexado"
                            cArquivoSchema = "procMDFe_v3.00.xsd"
                        Case "consStatServMDFe"
                            nRetornoTipoArq = 7
                            cRetornoTipoArq = "XML de Consulta da Situação do Serviço do Manifesto Eletrônico de Documentos Fiscais"
                            cArquivoSchema = "consStatServMDFe_v3.00.xsd"
                        Case "evCancMDFe"
                            cRetornoTipoArq = "XML de distribuição do Cancelamento do MDFe com protocolo de autorização anexado"
                            cArquivoSchema = "evCancMDFe_v3.00.xsd"
                        Case "evEncMDFe"
                            cRetornoTipoArq = "XML de distribuição do Encerramento do MDFe com protocolo de autorização anexado"
                            cArquivoSchema = "evEncMDFe_v3.00.xsd"
                        Case "consSitMDFe"
                            nRetornoTipoArq = 5
                            cRetornoTipoArq = "XML de Consulta da Situação do Manifesto Eletrônico de Documentos Fiscais"
                            cArquivoSchema = "consSitMDFe_v3.00.xsd"
                        Case "consReciMDFe"
                            nRetornoTipoArq = 6
                            cRetornoTipoArq = "XML de Consulta do Recibo do Lote do Manifesto Eletrônico de Documentos Fiscais"
                            cArquivoSchema = "consReciMDFe_v3.00.xsd"
                        Case "eventoMDFe"
                            nRetornoTipoArq = 9
                            cRetornoTipoArq = "XML de solicitação de registro de evento do MDF-e"
                            cArquivoSchema = "eventoMDFe_v3.00.xsd"
                    End Select

                    ' Stopping at the first non-zero code keeps the outer match, so a nested known
                    ' element such as MDFe inside enviMDFe does not override it.
                    If Not nRetornoTipoArq = 0 Then
                        Exit While
                    End If
                End If
            End While
        Catch ex As Exception
            'Erro no parse do xml'
            nRetornoTipoArq = "102"
            ' An exception before any non-zero code yields 102 and the parser text, which
            ' ValidarXml turns into cStat 999.
            cRetornoTipoArq = ex.Message
        Finally
            If Not reader Is Nothing Then
                ' Close is skipped when the reader has already reached the Closed state.
                If Not reader.ReadState = Xml.ReadState.Closed Then
                    reader.Close()
                End If
                Mystream = Nothing
            End If
        End Try
        ' Only the file name is returned; ValidarXml adds the folder.
        TipoArquivoXML = cArquivoSchema
    End Function

End Class
