' Gathers MDF-e helpers used by the other classes. It holds the enumerations of codes used when
' building documents, three parsers that turn a response XML string into a TELVARIX_* result
' object, and a routine that joins a signed event file and its response file into one
' procEventoMDFe file. Each parser converts the string with StringTOXml, looks up fixed tag names
' with GetElementsByTagName and copies their inner text into the result. A missing tag leaves its
' field as created, and an exception during the lookups becomes cStat 999 with the exception text.
' The joining routine reports failure through the shared xMensagem property instead of throwing.
Imports System.IO
''' <summary>
''' ComVisible(False) keeps this class and its shared members out of the COM interface that the
''' ComClass types beside it expose.
''' </summary>
<Global.System.Runtime.InteropServices.ComVisible(False)>
Public Class MDFe_Util


    ''' <summary>
    ''' Backing field for xMensagem. Because it is Shared, one value serves every caller in the
    ''' process: each failure in CriarXmlEventoMDFe overwrites it, and a success does not clear it.
    ''' </summary>
    Shared _Mensagem As String
    Shared Property xMensagem() As String
        Get
            xMensagem = _Mensagem
        End Get
        Set(value As String)
            _Mensagem = value
        End Set
    End Property

    ''' <summary>
    ''' Every enum below gives each member an explicit value, so reordering or inserting members
    ''' never renumbers the existing ones.
    ''' </summary>
    Public Enum eModalMDFe
        Rodoviario = 1
        Aereo = 2
        Aquaviario = 3
        Ferroviario = 4
    End Enum
    Public Enum eTipoRod
        Truck = 1
        Toco = 2
        CavaloMecanico = 3
        VAN = 4
        Utilitario = 5
        Outros = 6
    End Enum
    Public Enum eTipoCar
        NaoAplicavel = 0
        Aberta = 1
        Fechada_Bau = 2
        Granelera = 3
        PortaContainer = 4
        Sider = 5
    End Enum
    Public Enum eTipoEmissaoMDFe
        Normal = 1
        Contingencia = 2
        Encerramento = 3
        Cancelamento = 4
    End Enum
    Public Enum eTipoUnTransp
        Rodoviario_Tracao = 1
        Rodoviario_Reboque = 2
        Navio = 3
        Balsa = 4
        Aeronave = 5
        Vagao = 6
        Outros = 7
    End Enum
    Public Enum eTipoUnCarga
        Container = 1
        ULD = 2
        Pallet = 3
        Outros = 4
    End Enum

    Public Enum eTipoEmitente
        PrestadorServico = 1
        NaoPrestadorServico_CargaPropria = 2
        PrestadorServicoCTeGlobalizado = 3
    End Enum

    Public Enum eRespSeg
        Emitente = 1
        Contratante = 2
    End Enum

    Public Enum eTipoTransp
        Nenhum = 0
        ETC = 1
        TAC = 2
        CTC = 3
    End Enum

    Public Enum eTipoProp
        Agregado = 0
        Independente = 1
        Outros = 2
        Nenhum = 3
    End Enum


    ''' <summary>
    ''' Declared As Integer and holds six-digit values, unlike the small sequential codes in the
    ''' other enums.
    ''' </summary>
    Public Enum eTipoEvento As Integer
        Cancelamento = 110111
        Encerramento = 110112
        InclusaoCondutor = 110114
        RegistroPassagem = 310620
    End Enum

    Public Enum eUnid
        KG = 1
        TON = 2
    End Enum
    ''' <summary>
    ''' Reads a lot-submission response. Header fields come from each retEnviMDFe element and
    ''' receipt fields from each infRec element. GetElementsByTagName searches all descendants, so
    ''' each field takes the first match at any depth, and when several retEnviMDFe elements exist
    ''' the last one's values win. The (0) indexer yields Nothing for an empty list, which is what
    ''' the guard on each field tests.
    ''' </summary>
    Shared Function RetornoRecepcaoMDFe(XML As String) As TELVARIX_RETORNORECEPCAO
        Dim v_XmlDoc As New System.Xml.XmlDocument
        Dim v_Retorno As New TELVARIX_RETORNORECEPCAO

        ' This conversion sits before the Try, so an exception from StringTOXml leaves the
        ' function instead of becoming cStat 999.
        v_XmlDoc = StringTOXml(XML)

        Dim docNodes As System.Xml.XmlNodeList

        Try
            docNodes = v_XmlDoc.GetElementsByTagName("retEnviMDFe")
            For Each docElement As System.Xml.XmlElement In docNodes
                If Not docElement.GetElementsByTagName("tpAmb")(0) Is Nothing Then
                    v_Retorno.tpAmb = docElement.GetElementsByTagName("tpAmb").Item(0).InnerText
                End If
                If Not docElement.GetElementsByTagName("cUF")(0) Is Nothing Then
                    v_Retorno.cUF = docElement.GetElementsByTagName("cUF").Item(0).InnerText
                End If
                If Not docElement.GetElementsByTagName("verAplic")(0) Is Nothing Then
                    v_Retorno.verAplic = docElement.GetElementsByTagName("verAplic").Item(0).InnerText
                End If
                If Not docElement.GetElementsByTagName("cStat")(0) Is Nothing Then
                    v_Retorno.cStat = docElement.GetElementsByTagName("cStat").Item(0).InnerText
                End If
                If Not docElement.GetElementsByTagName("xMotivo")(0) Is Nothing Then
                    v_Retorno.xMotivo = docElement.GetElementsByTagName("xMotivo").Item(0).InnerText
                End If
            Next

            docNodes = v_XmlDoc.GetElementsByTagName("infRec")
            For Each docElement As System.Xml.XmlElement In docNodes
                If Not docElement.GetElementsByTagName("nRec")(0) Is Nothing Then
                    v_Retorno.nRec = docElement.GetElementsByTagName("nRec").Item(0).InnerText
                End If
                If Not docElement.GetElementsByTagName("dhRecbto")(0) Is Nothing Then
                    v_Retorno.dhRecbto = docElement.GetElementsByTagName("dhRecbto").Item(0).InnerText
                End If
                If Not docElement.GetElementsByTagName("tMed")(0) Is Nothing Then
                    v_Retorno.tMed = docElement.GetElementsByTagName("tMed").Item(0).InnerText
                End If
            Next
        Catch ex As Exception
            ' A failure partway keeps the fields filled so far, marks the result with cStat 999
            ' and replaces any xMotivo already read with the exception text.
            v_Retorno.xMotivo = ex.Message
            v_Retorno.cStat = "999"
        Finally
            v_XmlDoc = Nothing
            docNodes = Nothing
        End Try
        Return v_Retorno
    End Function

    ''' <summary>
    ''' Reads a receipt query response in two passes: first the retConsReciMDFe header, then each
    ''' protMDFe protocol. The header's xMotivo goes to cMsg, while the protocol's cStat and xMotivo
    ''' overwrite cStat and xMotivo, so the protocol status wins when present. For example, when the
    ''' header's own cStat comes first with 104 and protMDFe holds 100, the result has cStat 100 and
    ''' the header message stays in cMsg. With several protMDFe elements, the last one fills the
    ''' protocol fields.
    ''' </summary>
    Shared Function RetornoReciboMDFe(XML As String) As TELVARIX_RETORNORETRECEPCAO
        Dim v_XmlDoc As New System.Xml.XmlDocument
        Dim v_Retorno As New TELVARIX_RETORNORETRECEPCAO

        v_XmlDoc = StringTOXml(XML)

        Dim docNodes As System.Xml.XmlNodeList

        Try

            docNodes = v_XmlDoc.GetElementsByTagName("retConsReciMDFe")
            For Each docElement As System.Xml.XmlElement In docNodes
                If Not docElement.GetElementsByTagName("tpAmb")(0) Is Nothing Then
                    v_Retorno.tpAmb = docElement.GetElementsByTagName("tpAmb").Item(0).InnerText
                End If
                If Not docElement.GetElementsByTagName("verAplic")(0) Is Nothing Then
                    v_Retorno.verAplic = docElement.GetElementsByTagName("verAplic").Item(0).InnerText
                End If
                If Not docElement.GetElementsByTagName("nRec")(0) Is Nothing Then
                    v_Retorno.nRec = docElement.GetElementsByTagName("nRec").Item(0).InnerText
                End If
                If Not docElement.GetElementsByTagName("cStat")(0) Is Nothing Then
                    v_Retorno.cStat = docElement.GetElementsByTagName("cStat").Item(0).InnerText
                End If
                If Not docElement.GetElementsByTagName("xMotivo")(0) Is Nothing Then
                    v_Retorno.cMsg = docElement.GetElementsByTagName("xMotivo").Item(0).InnerText
                End If
                If Not docElement.GetElementsByTagName("cUF")(0) Is Nothing Then
                    v_Retorno.cUF = docElement.GetElementsByTagName("cUF").Item(0).InnerText
                End If
            Next

            docNodes = v_XmlDoc.GetElementsByTagName("protMDFe")
            For Each docElement As System.Xml.XmlElement In docNodes
                If docElement.Name = "protMDFe" Then
                    If Not docElement.GetElementsByTagName("chMDFe")(0) Is Nothing Then
                        ' The chMDFe text is stored in the result's chNFe field, so callers read
                        ' the access key from there.
                        v_Retorno.chNFe = docElement.GetElementsByTagName("chMDFe").Item(0).InnerText
                    End If
                    If Not docElement.GetElementsByTagName("dhRecbto")(0) Is Nothing Then
                        v_Retorno.dhRecbto = docElement.GetElementsByTagName("dhRecbto").Item(0).InnerText
                    End If
                    If Not docElement.GetElementsByTagName("cStat")(0) Is Nothing Then
                        v_Retorno.cStat = docElement.GetElementsByTagName("cStat").Item(0).InnerText
                    End If
                    If Not docElement.GetElementsByTagName("xMotivo")(0) Is Nothing Then
                        v_Retorno.xMotivo = docElement.GetElementsByTagName("xMotivo").Item(0).InnerText
                    End If
                    If Not docElement.GetElementsByTagName("nProt")(0) Is Nothing Then
                        v_Retorno.nProt = docElement.GetElementsByTagName("nProt").Item(0).InnerText
                    End If
                End If
            Next

        Catch ex As Exception
            v_Retorno.xMotivo = ex.Message
            v_Retorno.cStat = "999"
        Finally
            v_XmlDoc = Nothing
            docNodes = Nothing
        End Try
        Return v_Retorno
    End Function

    ''' <summary>
    ''' Reads an event registration response from each retEventoMDFe element, taking the first
    ''' matching descendant for each tag. Field names differ from tag names in two places: cOrgao
    ''' fills cUF and chMDFe fills chNFe. Errors follow the same pattern as the other parsers: cStat
    ''' 999 with the exception message.
    ''' </summary>
    Shared Function RetornoEventoMDFe(XML As String) As TELVARIX_RETORNOEVENTO
        Dim v_XmlDoc As New System.Xml.XmlDocument
        Dim v_Retorno As New TELVARIX_RETORNOEVENTO

        v_XmlDoc = StringTOXml(XML)

        Dim docNodes As System.Xml.XmlNodeList

        Try

            docNodes = v_XmlDoc.GetElementsByTagName("retEventoMDFe")

            For Each docElement As System.Xml.XmlElement In docNodes
                If Not docElement.GetElementsByTagName("tpAmb")(0) Is Nothing Then
                    v_Retorno.tpAmb = docElement.GetElementsByTagName("tpAmb").Item(0).InnerText
                End If
                If Not docElement.GetElementsByTagName("verAplic")(0) Is Nothing Then
                    v_Retorno.verAplic = docElement.GetElementsByTagName("verAplic").Item(0).InnerText
                End If
                If Not docElement.GetElementsByTagName("cOrgao")(0) Is Nothing Then
                    v_Retorno.cUF = docElement.GetElementsByTagName("cOrgao").Item(0).InnerText
                End If
                If Not docElement.GetElementsByTagName("cStat")(0) Is Nothing Then
                    v_Retorno.cStat = docElement.GetElementsByTagName("cStat").Item(0).InnerText
                End If
                If Not docElement.GetElementsByTagName("xMotivo")(0) Is Nothing Then
                    v_Retorno.xMotivo = docElement.GetElementsByTagName("xMotivo").Item(0).InnerText
                End If
                If Not docElement.GetElementsByTagName("chMDFe")(0) Is Nothing Then
                    v_Retorno.chNFe = docElement.GetElementsByTagName("chMDFe").Item(0).InnerText
                End If
                If Not docElement.GetElementsByTagName("tpEvento")(0) Is Nothing Then
                    v_Retorno.tpEvento = docElement.GetElementsByTagName("tpEvento").Item(0).InnerText
                End If
                If Not docElement.GetElementsByTagName("xEvento")(0) Is Nothing Then
                    v_Retorno.xEvento = docElement.GetElementsByTagName("xEvento").Item(0).InnerText
                End If
                If Not docElement.GetElementsByTagName("nSeqEvento")(0) Is Nothing Then
                    v_Retorno.nSeqEvento = docElement.GetElementsByTagName("nSeqEvento").Item(0).InnerText
                End If
                If Not docElement.GetElementsByTagName("dhRegEvento")(0) Is Nothing Then
                    v_Retorno.dhRegEvento = docElement.GetElementsByTagName("dhRegEvento").Item(0).InnerText
                End If
                If Not docElement.GetElementsByTagName("nProt")(0) Is Nothing Then
                    v_Retorno.nProt = docElement.GetElementsByTagName("nProt").Item(0).InnerText
                End If
            Next
        Catch ex As Exception
            v_Retorno.xMotivo = ex.Message
            v_Retorno.cStat = "999"
        Finally
            v_XmlDoc = Nothing
            docNodes = Nothing
        End Try
        Return v_Retorno
    End Function

    ''' <summary>
    ''' Writes the procEventoMDFe file to strNomeArqProcMDFe by wrapping the signed event from
    ''' ArqAssinado followed by the response from ArqRetorno. The signed document's first child node
    ''' is removed, so the signed file must begin with its XML declaration, or its root element
    ''' would be dropped instead. The response document's OuterXml is appended as loaded. The
    ''' function returns True once the text has been written, and False with xMensagem set on any
    ''' exception.
    ''' </summary>
    Shared Function CriarXmlEventoMDFe(strNomeArqProcMDFe As String, ArqAssinado As String, ByVal ArqRetorno As String) As Boolean
        CriarXmlEventoMDFe = False
        Dim xArquivoCP As IO.StreamWriter = Nothing

        Try
            Dim cXmlAsss As String = String.Empty
            Dim XDocAss As New System.Xml.XmlDocument
            'Carrego o evento assinado
            XDocAss.Load(ArqAssinado)
            'Remove a declaração do XML
            XDocAss.RemoveChild(XDocAss.ChildNodes(0))
            'Atribuo para o XML transmitido o XML assinado
            cXmlAsss = XDocAss.OuterXml

            Dim cXmlTRansm As String = String.Empty
            Dim XDocTra As New System.Xml.XmlDocument
            'Carrego o XML de retorno
            XDocTra.Load(ArqRetorno)
            'Converte para string
            cXmlTRansm = XDocTra.OuterXml
            'Cola uma string na outra
            Dim strXMLProcCCE As String = "<?xml version=" + ChrW(34) + "1.0" + ChrW(34) + " encoding=" + ChrW(34) + "utf-8" + ChrW(34) + " ?>" + _
                                           "<procEventoMDFe xmlns=" + ChrW(34) + "http://www.portalfiscal.inf.br/mdfe" + ChrW(34) + " versao=" + ChrW(34) + "3.00" + ChrW(34) + ">" + _
                                           cXmlAsss + _
                                           cXmlTRansm + _
                                           "</procEventoMDFe>"

            'Grava a string em arquivo
            xArquivoCP = System.IO.File.CreateText(strNomeArqProcMDFe)
            ' File.CreateText overwrites an existing file and writes UTF-8; the text is flushed to
            ' disk when the writer is closed in Finally.
            xArquivoCP.Write(strXMLProcCCE)

            CriarXmlEventoMDFe = True

        Catch ex As Exception
            CriarXmlEventoMDFe = False
            ' The prefix shows readers of the shared message which helper produced it.
            xMensagem = "MDFe_UTIL - " & ex.Message
        Finally
            ' Closing here releases the output file on both paths. If Write threw, a partial or
            ' empty file may remain on disk.
            If Not xArquivoCP Is Nothing Then
                xArquivoCP.Close()
            End If
        End Try

    End Function
End Class
