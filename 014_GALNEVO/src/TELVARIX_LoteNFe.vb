' Assembles signed NFe documents or event files into one batch XML and writes it to disk, with a
' persistent batch counter for each batch kind. All state lives in Shared fields. The
' five-argument GerarLoteNfe stores kind, version, folders and counter file name, then calls the
' list overload. That overload checks that each file opens, takes and saves the next number, then
' runs IniciarLoteNfe, InserirNFeLote and EncerrarLoteNfe in that order. The helpers read these
' fields, so they work only after the setup overload, and one batch must finish before another
' starts.
Imports System.IO
Imports System.Xml

<System.Runtime.InteropServices.ComVisible(False)>
Public Class TELVARIX_LoteNFe

    ''' <summary>
    ''' Path of the counter file, chosen from the batch kind in the setup overload.
    ''' </summary>
    Public Shared vArqXmlLote As String
    ''' <summary>
    ''' Batch text under construction, begun by IniciarLoteNfe and extended by InserirNFeLote.
    ''' </summary>
    Public Shared strXMLLoteNfe As String
    Public Shared xLote As Util.eLote
    Public Shared cVersaoDados As String
    ''' <summary>
    ''' Output folder on entry; after EncerrarLoteNfe it holds the full path of the written batch
    ''' file.
    ''' </summary>
    Public Shared xSalvarLoteEm As String
    Public Shared sLoteEm As String


    Public Shared Function GerarLoteNfe(ByVal lstArquivosNFe As List(Of String), ByVal bVoltaLote As Boolean, ByVal indSinc As Integer)
        Try
            Dim ArquivoDisponivelParaLeitura As Boolean = False
            ' With bVoltaLote set, no file is checked or written: the call only steps the stored
            ' counter back.
            If Not bVoltaLote Then
                For i As Integer = 0 To lstArquivosNFe.Count() - 1
                    ArquivoDisponivelParaLeitura = False
                    ' File.Open throws IOException when a file is missing or locked, and that
                    ' leaves the method, so reaching the check below means every listed file
                    ' opened.
                    Using stream As FileStream = File.Open(lstArquivosNFe(i), FileMode.Open, FileAccess.ReadWrite, FileShare.Write)
                        stream.Close()
                        ArquivoDisponivelParaLeitura = True
                    End Using
                Next
            Else
                ArquivoDisponivelParaLeitura = True
            End If

            If ArquivoDisponivelParaLeitura = True Then
                ' ProximoNumeroLote saves the number before the batch is built, so a later failure
                ' still consumes it.
                Dim intNumeroLote As Integer = ProximoNumeroLote(bVoltaLote)
                If Not bVoltaLote Then
                    IniciarLoteNfe(intNumeroLote, indSinc)
                    For x As Integer = 0 To lstArquivosNFe.Count() - 1
                        InserirNFeLote(lstArquivosNFe(x))
                    Next
                    EncerrarLoteNfe(intNumeroLote)
                End If
            End If
        Catch ioEx As IOException
            Throw ioEx
        Catch ex As Exception
            Throw ex

        End Try
        Return 1
    End Function


    ''' <summary>
    ''' bVoltaLote defaults to Nothing, which is False for a Boolean; when True the file argument is
    ''' ignored.
    ''' </summary>
    Public Shared Function GerarLoteNfe(ByVal strArquivoNfe As String, ByVal Lote As Util.eLote, ByVal SalvarLoteEm As String, ByVal Versao As String, ByVal eLoteEM As String, Optional ByVal bVoltaLote As Boolean = Nothing, Optional ByVal indSinc As Integer = 0)
        Dim lstArquivosNFe As New List(Of String)

        xLote = Lote

        If Not bVoltaLote Then
            lstArquivosNFe.Add(strArquivoNfe)
        End If

        cVersaoDados = Versao
        xSalvarLoteEm = SalvarLoteEm
        sLoteEm = eLoteEM

        ' A kind outside these four leaves vArqXmlLote at the value from a previous call.
        If xLote = Util.eLote.LoteNFe Then
            vArqXmlLote = sLoteEm & "NumLote.xml"
        ElseIf xLote = Util.eLote.LoteCCe Then
            vArqXmlLote = sLoteEm & "NumLoteCCe.xml"
        ElseIf xLote = Util.eLote.LoteCan Then
            vArqXmlLote = sLoteEm & "NumLoteCan.xml"
        ElseIf xLote = Util.eLote.LoteManif Then
            vArqXmlLote = sLoteEm & "NumLoteManif.xml"
        End If

        Try
            GerarLoteNfe(lstArquivosNFe, bVoltaLote, indSinc)
        Catch ex As Exception
            Throw ex

        End Try

        Return 1
    End Function


    Public Shared Function IniciarLoteNfe(ByVal intNumeroLote As Integer, ByVal indSinc As Integer)
        ' NFe and CCe batches write idLote unpadded, while cancel and manifest batches pad it to
        ' 15 digits (7 becomes "000000000000007"); event headers leave envEvento and evento open
        ' for the inserted text.
        If xLote = Util.eLote.LoteNFe Then
            strXMLLoteNfe = "<?xml version=""1.0""?>"
            strXMLLoteNfe &= "<enviNFe xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""" & cVersaoDados & """>"
            strXMLLoteNfe &= "<idLote>" & intNumeroLote.ToString() & "</idLote>"
            strXMLLoteNfe &= "<indSinc>" & indSinc & "</indSinc>"

        ElseIf xLote = Util.eLote.LoteCCe Then
            strXMLLoteNfe = "<?xml version=""1.0"" encoding=""utf-8""?>"

            strXMLLoteNfe &= "<envEvento versao=""" & cVersaoDados & """ xmlns=""http://www.portalfiscal.inf.br/nfe"">"
            strXMLLoteNfe &= "<idLote>" & intNumeroLote & "</idLote>"
            strXMLLoteNfe &= "<evento versao=""" & cVersaoDados & """ xmlns=""http://www.portalfiscal.inf.br/nfe"">"
        ElseIf xLote = Util.eLote.LoteCan Then
            strXMLLoteNfe = "<?xml version=""1.0"" encoding=""utf-8""?>"
            strXMLLoteNfe &= "<envEvento xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""" & cVersaoDados & """>"
            strXMLLoteNfe &= "<idLote>" & intNumeroLote.ToString("000000000000000") & "</idLote>"
            strXMLLoteNfe &= "<evento xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""" & cVersaoDados & """>"

        ElseIf xLote = Util.eLote.LoteManif Then
            strXMLLoteNfe = "<?xml version=""1.0"" encoding=""utf-8""?>"
            strXMLLoteNfe &= "<envEvento xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""" & cVersaoDados & """>"
            strXMLLoteNfe &= "<idLote>" & intNumeroLote.ToString("000000000000000") & "</idLote>"
            strXMLLoteNfe &= "<evento xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""" & cVersaoDados & """>"
        End If

        Return strXMLLoteNfe
    End Function


    Public Shared Function InserirNFeLote(ByVal strArquivoNfe As String)
        Dim strNfe As String
        Dim intPosicao As Integer
        Dim intTamanho As Integer

        Try
            strNfe = Util.XmlToString(strArquivoNfe)

            If xLote = Util.eLote.LoteNFe Then
                ' Everything from the first "<NFe" (or "<infEvento" for events) to the end of the
                ' file is appended, followed by the root closing tag; if the marker is absent
                ' IndexOf gives -1 and Substring throws.
                intPosicao = strNfe.IndexOf("<NFe")
                intTamanho = strNfe.Length - intPosicao
                strXMLLoteNfe &= strNfe.Substring(intPosicao, intTamanho) & "</enviNFe>"
            ElseIf xLote = Util.eLote.LoteCCe Then
                intPosicao = strNfe.IndexOf("<infEvento")
                intTamanho = strNfe.Length - intPosicao
                strXMLLoteNfe &= strNfe.Substring(intPosicao, intTamanho) & "</envEvento>"
            ElseIf xLote = Util.eLote.LoteCan Then
                intPosicao = strNfe.IndexOf("<infEvento")
                intTamanho = strNfe.Length - intPosicao
                strXMLLoteNfe &= strNfe.Substring(intPosicao, intTamanho) & "</envEvento>"
            ElseIf xLote = Util.eLote.LoteManif Then
                intPosicao = strNfe.IndexOf("<infEvento")
                intTamanho = strNfe.Length - intPosicao
                strXMLLoteNfe &= strNfe.Substring(intPosicao, intTamanho) & "</envEvento>"
            End If

        Catch ex As Exception
            Throw ex
        End Try

        Return strXMLLoteNfe
    End Function

    Public Shared Function EncerrarLoteNfe(ByVal intNumeroLote As Integer)
        Dim strLoteFull As String = ""

        If xLote = Util.eLote.LoteNFe Then
            ' Files are named by the 15-digit padded number plus a kind suffix, e.g. batch 42
            ' gives "000000000000042-env-lot.xml".
            strLoteFull = xSalvarLoteEm & intNumeroLote.ToString("000000000000000") & "-env-lot.xml"
        ElseIf xLote = Util.eLote.LoteCCe Then
            strLoteFull = xSalvarLoteEm & intNumeroLote.ToString("000000000000000") & "-env-lotCCe.xml"
        ElseIf xLote = Util.eLote.LoteCan Then
            strLoteFull = xSalvarLoteEm & intNumeroLote.ToString("000000000000000") & "-env-lotCan.xml"
        ElseIf xLote = Util.eLote.LoteManif Then
            strLoteFull = xSalvarLoteEm & intNumeroLote.ToString("000000000000000") & "-env-lotManif.xml"
        End If

        Dim streamTxt As StreamWriter = Nothing
        Try
            streamTxt = File.CreateText(strLoteFull)
            streamTxt.Write(strXMLLoteNfe)
            streamTxt.Close()
        Catch ioEx As IOException
            Throw ioEx
        Catch ex As Exception
            Throw ex
        Finally
            ' This runs even when the write fails, so xSalvarLoteEm always ends as the attempted
            ' path and only the setup overload resets it.
            xSalvarLoteEm = strLoteFull
            If streamTxt IsNot Nothing Then
                streamTxt.Close()
            End If
        End Try

        Return 1
    End Function

    ''' <summary>
    ''' Without a counter file the number starts at 1. Going forward uses the stored value plus one
    ''' (41 gives 42); going back subtracts one (41 gives 40), and a stored value below 1 gives 0.
    ''' </summary>
    Public Shared Function ProximoNumeroLote(ByVal bVoltaLote As Boolean) As Integer
        Dim xTxtReader As XmlTextReader
        Dim intNumeroLote As Integer = 1

        If File.Exists(vArqXmlLote) Then
            xTxtReader = New XmlTextReader(vArqXmlLote)
            Do While xTxtReader.Read
                If xTxtReader.NodeType = XmlNodeType.Element Then
                    If xTxtReader.Name = "UltimoLoteEnviado" Then
                        ' Read moves from the element to its text node, whose Value is the stored
                        ' number; a non-numeric value makes Convert.ToInt32 throw.
                        xTxtReader.Read()
                        If bVoltaLote = False Then
                            intNumeroLote = Convert.ToInt32(xTxtReader.Value) + 1
                        Else
                            If Convert.ToInt32(xTxtReader.Value) >= 1 Then
                                intNumeroLote = Convert.ToInt32(xTxtReader.Value) - 1
                            Else
                                intNumeroLote = 0
                            End If

                        End If
                        Exit Do
                    End If
                End If
            Loop
            xTxtReader.Close()
        End If

        ' The result is written back on every call, so each forward call advances the counter even
        ' if no batch follows.
        SalvarNumeroLoteUtilizado(intNumeroLote)

        Return intNumeroLote
    End Function

    Public Shared Function SalvarNumeroLoteUtilizado(ByVal intNumeroLote As Integer)
        Dim xmlCfgWriter As XmlWriter
        Dim xmlCfgSettings As New XmlWriterSettings
        Dim xmlUTF8 As New System.Text.UTF8Encoding(False)

        ' UTF-8 without a byte-order mark; Indent with empty IndentChars puts each element on its
        ' own line without leading spaces, and the file is overwritten each time.
        xmlCfgSettings.Encoding = xmlUTF8
        xmlCfgSettings.Indent = True
        xmlCfgSettings.IndentChars = ""
        xmlCfgSettings.NewLineOnAttributes = False
        xmlCfgSettings.OmitXmlDeclaration = False
        xmlCfgWriter = XmlWriter.Create(vArqXmlLote, xmlCfgSettings)
        xmlCfgWriter.WriteStartDocument()
        xmlCfgWriter.WriteStartElement("DadosLoteNfe")
        xmlCfgWriter.WriteElementString("UltimoLoteEnviado", intNumeroLote.ToString)
        xmlCfgWriter.WriteEndElement()
        xmlCfgWriter.WriteEndDocument()
        xmlCfgWriter.Flush()
        xmlCfgWriter.Close()

        Return 1
    End Function

End Class
