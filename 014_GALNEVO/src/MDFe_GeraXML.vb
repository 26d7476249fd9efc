' Writes an MDF-e manifest XML file one line at a time through a single StreamWriter, so the
' caller builds the document by calling the public methods in the exact order the elements must
' appear; nothing here reorders or checks that order. Inicia_XML derives the 44-character access
' key, opens a file named after it and writes the <ide> block, and Fecha_XML closes the root
' element and the writer. Repeating child records are first queued into the shared lista object by
' small Inf_ helpers and Prod_Peri, then written and cleared by the block method that owns them.
' Failures mostly come back as a False return plus text in xMensagem, but the Subs without a Try
' let exceptions reach the caller.
Imports System.IO
''' <summary>
''' ComClass exposes the public members to COM clients; inputs are plain strings, enums and optional
''' parameters, and most failures are reported as a Boolean plus the xMensagem text rather than as
''' exceptions.
''' </summary>
<ComClass()>
Public Class MDFe_GeraXML
    ''' <summary>
    ''' The one writer every block method appends to. Only Inicia_XML opens it, and only Fecha_XML
    ''' or the Catch in Inicia_XML closes it. A writer method called before a successful Inicia_XML
    ''' finds it Nothing: the Functions catch the resulting exception into xMensagem, while the Subs
    ''' let it propagate.
    ''' </summary>
    Dim SW As StreamWriter
    Private sTitulo As String = "Atenção"
    ''' <summary>
    ''' Queue of child records filled by the Inf_ helpers and Prod_Peri and drained by Inicia_XML,
    ''' Inf_MunDescarga, Inf_ANTT and Veic_Tracao. Each list is cleared right after it is written,
    ''' so records must be queued just before the block that emits them and are never written twice.
    ''' </summary>
    Dim lista As New MDFe_Propriedade
    ''' <summary>
    ''' Copied from the Inicia_XML argument; Inf_MunDescarga reads it to choose between the CT-e
    ''' queue and the NF-e queue.
    ''' </summary>
    Dim tpEmit As MDFe_Util.eTipoEmitente

    ''' <summary>
    ''' Full 44-character key from the last Inicia_XML call; it is also the file name stem, the Id
    ''' attribute and the QR code parameter.
    ''' </summary>
    Private sChaveGerada As String
    ''' <summary>
    ''' Single check digit produced by ChaveMDFe and written as &lt;cDV&gt;.
    ''' </summary>
    Private sChaveGeradaDV As String
    ''' <summary>
    ''' Only ever assigned on errors and never reset here, so it can still hold an earlier message
    ''' after a later call succeeds; the Boolean result is the signal to check.
    ''' </summary>
    Private _Mensagem As String
    ''' <summary>
    ''' Text form of the tpAmb enum, saved by Inicia_XML because Fecha_XML takes no environment
    ''' argument but needs it for the QR code URL.
    ''' </summary>
    Dim AmbienteQrCode As String
 
    ''' <summary>
    ''' Private wrapper over sChaveGeradaDV. ChaveMDFe writes it and Inicia_XML reads it for
    ''' &lt;cDV&gt; in the same call.
    ''' </summary>
    Private Property DV() As String
        Get
            Return sChaveGeradaDV
        End Get
        Set(ByVal value As String)
            sChaveGeradaDV = value
        End Set
    End Property
    ''' <summary>
    ''' Error text read by the caller after a method returns False, or after Fecha_XML, which
    ''' returns nothing.
    ''' </summary>
    Public Property xMensagem() As String
        Get
            Return _Mensagem
        End Get
        Set(ByVal Valor As String)
            _Mensagem = Valor
        End Set
    End Property

    ''' <summary>
    ''' Builds the key by concatenating the fixed-width fields into 43 characters, appending the
    ''' digit from TELVARIX_DIVERSOS.Calculo_DV11, and accepting the result only when it is exactly
    ''' 44 long. Returns "" on any failure, which Inicia_XML treats as fatal.
    ''' </summary>
    Private Function ChaveMDFe(codigoUF As String, DataEmissao As String, CNPJ As String, Modelo As Integer, Serie As String, NumeroMDFe As String, FormaEmissao As MDFe_Util.eTipoEmissaoMDFe, CodNumerico As String) As String
        Dim Resultado As String = ""
        ' These conversions run outside the Try, so a non-numeric serie or number throws out to
        ' the Catch in Inicia_XML. Example: serie "1" becomes "001" and number "123" becomes
        ' "000000123". The arguments are ByVal, so the padded text stays local and Inicia_XML
        ' still writes the caller's original text in <serie> and <nMDF>.
        Serie = CDbl(Serie).ToString("000")
        NumeroMDFe = CDbl(NumeroMDFe).ToString("000000000")

        '04 cUF 2 N´úmero da Unidade da Federação do emitente (Tabela do IBGE)
        '06 AAMM 4 Ano e Mês de emissão do MDF-e
        '20 CNPJ 14 CNPJ do emitente do MDF-e
        '22 mod 2 Modelo do Documento Fiscal ( 58 – MDF-e )
        '25 serie 3 Série do MDF-e (series previstas de 1 a 889)
        '34 nMDF 9 Número do MDF-e
        '35 tpEmis 1 Forma de emissão do MDF-e Versão 1.00 Pag. 4 2
        '43 cMDF 8 Código Numérico
        '44 cDV 1 DV- Digito Verificarlor

        Dim sChave, DV As String
        Try
            ' Field widths are 2+4+14+2+3+9+1+8 = 43. The enum is concatenated as its number, and
            ' yyMM takes only year and month from the date. Trim removes outer spaces only, so a
            ' field of the wrong width survives until the length check below.
            sChave = Trim(codigoUF & Format((CDate(DataEmissao)), "yyMM") & CNPJ.Trim() & Modelo & Serie & NumeroMDFe & FormaEmissao & CodNumerico)
            ' The check digit is computed over the 43-character body and appended, making 44.
            DV = TELVARIX_DIVERSOS.Calculo_DV11(sChave)

            Resultado = sChave & DV
            ' The property is set before the length check, so it keeps a digit even when the key
            ' is rejected; Inicia_XML stops on the empty key anyway.
            Me.DV = DV
            ' The length is the only validation of the key. For example, a three-character UF code
            ' gives 45 characters, so the key is discarded and "" is returned.
            If Len(Resultado) <> 44 Then
                Me.xMensagem = "MDFe_GeraXML - Erro ao gerar a chave de acesso."
                Resultado = ""
            End If
        Catch ex As Exception
            ' When the date conversion or the digit calculation throws, Resultado is still "", so
            ' the caller receives the same empty result as for a bad length.
            Me.xMensagem = "MDFe_GeraXML - Erro ao gerar a chave de acesso. " & ex.Message
        End Try

        Return Resultado

    End Function


    ''' <summary>
    ''' Public so the caller can read the key, and so the output file name, after Inicia_XML.
    ''' Fecha_XML reads it again to build the QR code.
    ''' </summary>
    Public Property ChaveGerada() As String
        Get
            Return sChaveGerada
        End Get
        Set(ByVal value As String)
            sChaveGerada = value
        End Set
    End Property


    ''' <summary>
    ''' Must be the first writing call. Inf_MunCarrega and Inf_Percurso have to be queued before it
    ''' because their lists are written here. Returns False when the folder check fails, when the
    ''' key comes back empty, or on any exception; in the first two cases no file is created.
    ''' </summary>
    Public Function Inicia_XML(ByVal GravaArquivoEm As String,
                        ByVal codigoUF As String, ByVal codigoMDFe As String, ByVal CNPJ As String,
                        ByVal tpEmitente As MDFe_Util.eTipoEmitente, ByVal serie As String, ByVal numeroMDFe As String,
                        ByVal dhEmissao As String, ByVal tpEmis As MDFe_Util.eTipoEmissaoMDFe,
                        ByVal tpAmb As TELVARIX_DIVERSOS.eTipoAmbiente, ByVal procEmissao As TELVARIX_DIVERSOS.eTipoProcessoAplicativo,
                        ByVal UFIni As String, ByVal UFFim As String, ByVal modal As MDFe_Util.eModalMDFe, Optional ByVal dhIniViagem As String = "",
                        Optional ByVal versaoXML As String = "QUARAVIO 3.0", Optional ByVal tpTransp As MDFe_Util.eTipoTransp = MDFe_Util.eTipoTransp.Nenhum,
                        Optional ByVal TZD As TELVARIX_DIVERSOS.eTZD = TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) As Boolean
        Dim bRetorno As Boolean = False
        Try
            ' Leaves before anything is opened, so the function returns False and SW stays
            ' Nothing.
            If Util.VerificaDiretorio(GravaArquivoEm) = False Then
                bRetorno = False
                Me.xMensagem = "MDFe_GeraXML - Caminho para gravar o XML inválido."
                Exit Function
            End If
            bRetorno = True

            ' Guarantees a trailing separator before the file name is appended; for example
            ' "C:\out" becomes "C:\out\".
            If Right(GravaArquivoEm.Trim(), 1) <> "\" Then
                GravaArquivoEm &= "\"
            End If
            ' Keeps the environment as text for the QR code written later by Fecha_XML.
            AmbienteQrCode = tpAmb
            ' The CNPJ is normalized once here and used only for the key; Emitente formats its own
            ' CNPJ argument separately.
            CNPJ = TELVARIX_DIVERSOS.TiraPonto(TELVARIX_DIVERSOS.FormataCampo(CNPJ, TELVARIX_DIVERSOS.FormatarEM.Texto, 14, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia))
            ' A blank series becomes "0", which ChaveMDFe pads to "000" in the key, while <serie>
            ' receives "0".
            serie = IIf(Trim(serie) <> "", serie, "0")
            ' Pads the numeric code to 8 digits (for example "1234" becomes "00001234"). The same
            ' padded value feeds both the key and <cMDF>, so the two always agree. Non-numeric
            ' text throws into the Catch.
            codigoMDFe = CDbl(codigoMDFe).ToString("00000000")

            ' Model 58 is fixed here and written again as <mod>58</mod> below, so the key and the
            ' tag use the same model.
            Me.ChaveGerada = Trim(ChaveMDFe(codigoUF, dhEmissao, CNPJ, 58, serie, numeroMDFe, tpEmis, codigoMDFe))

            ' An empty key stops the method before the file is created, so no output file exists
            ' for that call.
            If Trim(Me.ChaveGerada) = "" Then
                bRetorno = False
                Me.xMensagem = "MDFe_GeraXML - Erro ao gerar chave de acesso."
                Exit Function
            End If

            bRetorno = True

            ' Stored for Inf_MunDescarga, which is called later on the same instance.
            tpEmit = tpEmitente

            ' File name is key plus "-mdfe.xml". File.CreateText overwrites an existing file with
            ' the same name, so generating the same key again replaces the earlier output.
            SW = File.CreateText(Trim(GravaArquivoEm) & Trim(Me.ChaveGerada) & "-mdfe.xml")
            SW.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & "?>")
            SW.WriteLine("<MDFe xmlns=" & Chr(34) & "http://www.portalfiscal.inf.br/mdfe" & Chr(34) & ">")
            ' The Id attribute is "MDFe" followed by the key, the same key used in the file name
            ' and the QR code.
            SW.WriteLine("<infMDFe Id=" & Chr(34) & "MDFe" & Trim(Me.ChaveGerada) & Chr(34) & " versao=" & Chr(34) & "3.00" & Chr(34) & ">")
            SW.WriteLine("<ide>")
            If Trim(codigoUF) <> "" Then
                SW.WriteLine("<cUF>" & codigoUF & "</cUF>")
            End If
            If Trim(tpAmb) <> "" Then
                SW.WriteLine("<tpAmb>" & tpAmb & "</tpAmb>")
            End If
            SW.WriteLine("<tpEmit>" & tpEmit & "</tpEmit>")
            ' Trim turns the enum into its numeric text, which is compared with 0, so the tag
            ' appears only for a non-zero transport type.
            If Trim(tpTransp) <> 0 Then
                SW.WriteLine("<tpTransp>" & tpTransp & "</tpTransp>")
            End If
            SW.WriteLine("<mod>58</mod>")
            SW.WriteLine("<serie>" & serie & "</serie>")
            ' Written exactly as received; the nine-digit padding happened only inside ChaveMDFe.
            SW.WriteLine("<nMDF>" & numeroMDFe & "</nMDF>")
            SW.WriteLine("<cMDF>" & codigoMDFe & "</cMDF>")

            ' Reads the digit set by ChaveMDFe during this same call.
            If Trim(Me.DV) <> "" Then
                SW.WriteLine("<cDV>" & Me.DV.Trim & "</cDV>")
            End If

            If Trim(modal) <> "" Then
                SW.WriteLine("<modal>" & modal & "</modal>")
            End If

            If Trim(dhEmissao) <> "" Then
                ' The emission date uses the caller's TZD, while the other FormataCampo calls in
                ' this class pass TZD_Brasilia.
                SW.WriteLine("<dhEmi>" & TELVARIX_DIVERSOS.FormataCampo(dhEmissao, TELVARIX_DIVERSOS.FormatarEM.DataHora, "", TZD) & "</dhEmi>")
            End If

            SW.WriteLine("<tpEmis>" & tpEmis & "</tpEmis>")
            SW.WriteLine("<procEmi>" & procEmissao & "</procEmi>")

            If Trim(versaoXML) <> "" Then
                SW.WriteLine("<verProc>" & TELVARIX_DIVERSOS.FormataCampo(versaoXML, TELVARIX_DIVERSOS.FormatarEM.Texto, 20, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</verProc>")
            End If
            If Trim(UFIni) <> "" Then
                SW.WriteLine("<UFIni>" & TELVARIX_DIVERSOS.FormataCampo(UFIni, TELVARIX_DIVERSOS.FormatarEM.Texto, 2, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</UFIni>")
            End If
            If Trim(UFFim) <> "" Then
                SW.WriteLine("<UFFim>" & TELVARIX_DIVERSOS.FormataCampo(UFFim, TELVARIX_DIVERSOS.FormatarEM.Texto, 2, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</UFFim>")
            End If

            ' Writes every loading municipality queued by Inf_MunCarrega, in order, then clears
            ' the list. Municipalities queued after this call are not lost but would be written by
            ' the next Inicia_XML call on the same instance.
            If lista.infoMunCarrega.Count > 0 Then
                For I As Integer = 0 To lista.infoMunCarrega.Count - 1
                    SW.WriteLine("<infMunCarrega>")
                    SW.WriteLine("<cMunCarrega>" & lista.infoMunCarrega(I).cMunCarrega & "</cMunCarrega>")
                    SW.WriteLine("<xMunCarrega>" & lista.infoMunCarrega(I).xMunCarrega & "</xMunCarrega>")
                    SW.WriteLine("</infMunCarrega>")
                Next
                lista.infoMunCarrega.Clear()
            End If
            ' Same drain-and-clear pattern for route states. The start time was already formatted
            ' by Inf_Percurso and is written only when it is non-empty.
            If lista.infoPercurso.Count > 0 Then
                For I As Integer = 0 To lista.infoPercurso.Count - 1
                    SW.WriteLine("<infPercurso>")

                    SW.WriteLine("<UFPer>" & lista.infoPercurso(I).UFPer & "</UFPer>")
                    If Trim(lista.infoPercurso(I).dhIniViagem) <> "" Then
                        SW.WriteLine("<dhIniViagem>" & lista.infoPercurso(I).dhIniViagem & "</dhIniViagem>")
                    End If

                    SW.WriteLine("</infPercurso>")
                Next
                lista.infoPercurso.Clear()
            End If


            SW.WriteLine("</ide>")
            bRetorno = True
        Catch ex As Exception
            ' Closing the writer releases the file, but the partly written file stays on disk, and
            ' SW still refers to the closed writer, so later writer calls fail.
            bRetorno = False
            Me.xMensagem = "MDFe_GeraXML - Erro ao iniciar XML. " & ex.Message
            If IsNothing(SW) = False Then
                SW.Close()
            End If
        End Try

        Return bRetorno
    End Function

    ''' <summary>
    ''' Only queues the record; nothing is written until Inicia_XML. Code and name are passed
    ''' through FormataCampo with limits of 7 and 60.
    ''' </summary>
    Public Sub Inf_MunCarrega(ByVal cMunCarrega As String, ByVal xMunCarrega As String)
        Dim reg As New Info_MunCarrega

        reg.cMunCarrega = TELVARIX_DIVERSOS.FormataCampo(cMunCarrega, TELVARIX_DIVERSOS.FormatarEM.Texto, 7, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
        reg.xMunCarrega = TELVARIX_DIVERSOS.FormataCampo(xMunCarrega, TELVARIX_DIVERSOS.FormatarEM.Texto, 60, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
        lista.infoMunCarrega.Add(reg)

    End Sub

    ''' <summary>
    ''' Queues one route state for Inicia_XML. The start time is formatted with the given TZD only
    ''' when supplied; otherwise the field keeps its default.
    ''' </summary>
    Public Sub Inf_Percurso(ByVal UFPer As String,
                            Optional ByVal dhIniViagem As String = "",
                            Optional ByVal TZD As TELVARIX_DIVERSOS.eTZD = TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
        Dim reg As New Info_Percurso


        reg.UFPer = TELVARIX_DIVERSOS.FormataCampo(UFPer, TELVARIX_DIVERSOS.FormatarEM.Texto, 2, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
        If Trim(dhIniViagem) <> "" Then
            reg.dhIniViagem = TELVARIX_DIVERSOS.FormataCampo(dhIniViagem, TELVARIX_DIVERSOS.FormatarEM.DataHora, "", TZD)
        End If
        lista.infoPercurso.Add(reg)

    End Sub

    ''' <summary>
    ''' Writes one &lt;infMunDescarga&gt; at the current writer position and drains the document
    ''' queues into it. For each unloading municipality, its documents, units, seals and dangerous
    ''' goods have to be queued immediately before this call.
    ''' </summary>
    Public Sub Inf_MunDescarga(ByVal cMunDescarga As String, ByVal xMunDescarga As String)
        SW.WriteLine("<infMunDescarga>")
        ' An empty code or name only drops that child tag; the surrounding element is still
        ' written.
        If Trim(cMunDescarga) <> "" Then
            SW.WriteLine("<cMunDescarga>" & TELVARIX_DIVERSOS.FormataCampo(cMunDescarga, TELVARIX_DIVERSOS.FormatarEM.Texto, 7, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</cMunDescarga>")
        End If
        If Trim(xMunDescarga) <> "" Then
            SW.WriteLine("<xMunDescarga>" & TELVARIX_DIVERSOS.FormataCampo(xMunDescarga, TELVARIX_DIVERSOS.FormatarEM.Texto, 60, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</xMunDescarga>")
        End If
        ' A PrestadorServico emitter drains the CT-e queue and any other emitter type drains the
        ' NF-e queue; the queue not chosen is left untouched for later calls.
        If tpEmit = MDFe_Util.eTipoEmitente.PrestadorServico Then
            If lista.infoCTe.Count > 0 Then
                For I As Integer = 0 To lista.infoCTe.Count - 1
                    SW.WriteLine("<infCTe>")
                    SW.WriteLine("<chCTe>" & lista.infoCTe.Item(I).chCTe & "</chCTe>")
                    If Trim(lista.infoCTe.Item(I).SegCodBarra) <> "" Then
                        SW.WriteLine("<SegCodBarra>" & lista.infoCTe.Item(I).SegCodBarra & "</SegCodBarra>")
                    End If
                    If Trim(lista.infoCTe.Item(I).indReentrega) <> "" Then
                        SW.WriteLine("<indReentrega>" & lista.infoCTe.Item(I).indReentrega & "</indReentrega>")
                    End If

                    ' Transport units are nested in each document, but infoUnTransp is cleared
                    ' after the first document finishes its loop, so only the first document of
                    ' this call carries units. Example: with two CT-e and one unit queued, the
                    ' unit appears under the first CT-e only.
                    If lista.infoUnTransp.Count > 0 Then
                        For xx As Integer = 0 To lista.infoUnTransp.Count - 1
                            SW.WriteLine("<infUnidTransp>")
                            SW.WriteLine("<tpUnidTransp>" & lista.infoUnTransp.Item(xx).tpUnidTransp & "</tpUnidTransp>")
                            SW.WriteLine("<idUnidTransp>" & lista.infoUnTransp.Item(xx).idUnidTransp & "</idUnidTransp>")

                            ' Transport-unit seals are written under the first unit and then
                            ' cleared, so later units in the same loop get none.
                            If lista.infoLacUnTransp.Count > 0 Then
                                For xxx As Integer = 0 To lista.infoLacUnTransp.Count - 1
                                    SW.WriteLine("<lacUnidTransp>")
                                    SW.WriteLine("<nLacre>" & lista.infoLacUnTransp.Item(xxx).nLacre & "</nLacre>")
                                    SW.WriteLine("</lacUnidTransp>")
                                Next
                                lista.infoLacUnTransp.Clear()
                            End If

                            ' Cargo units follow the same rule and appear only inside the first
                            ' transport unit, because the list is cleared below.
                            If lista.infoUnCarga.Count > 0 Then
                                For xxx As Integer = 0 To lista.infoUnCarga.Count - 1
                                    SW.WriteLine("<infUnidCarga>")
                                    SW.WriteLine("<tpUnidCarga>" & lista.infoUnCarga.Item(xxx).tpUnidCarga & "</tpUnidCarga>")
                                    SW.WriteLine("<idUnidCarga>" & lista.infoUnCarga.Item(xxx).idUnidCarga & "</idUnidCarga>")

                                    ' Cargo seals appear only inside the first cargo unit for the
                                    ' same reason.
                                    If lista.infoLacUnCarga.Count > 0 Then
                                        For xxxx As Integer = 0 To lista.infoLacUnCarga.Count - 1
                                            SW.WriteLine("<lacUnidCarga>")
                                            SW.WriteLine("<nLacre>" & lista.infoLacUnCarga.Item(xxxx).nLacre & "</nLacre>")
                                            SW.WriteLine("</lacUnidCarga>")
                                        Next
                                        lista.infoLacUnCarga.Clear()
                                    End If


                                    ' The cargo unit's apportioned quantity comes after its seals,
                                    ' and only when Inf_UnidCarga stored a positive value.
                                    If Trim(lista.infoUnCarga.Item(xxx).qtdRat) <> "" Then
                                        SW.WriteLine("<qtdRat>" & lista.infoUnCarga.Item(xxx).qtdRat & "</qtdRat>")
                                    End If

                                    SW.WriteLine("</infUnidCarga>")
                                Next
                                lista.infoUnCarga.Clear()
                            End If

                            ' The transport unit's own quantity is written after its cargo units
                            ' and seals, just before the element closes.
                            If Trim(lista.infoUnTransp.Item(xx).qtdRat) <> "" Then
                                SW.WriteLine("<qtdRat>" & lista.infoUnTransp.Item(xx).qtdRat & "</qtdRat>")
                            End If

                            SW.WriteLine("</infUnidTransp>")
                        Next
                        lista.infoUnTransp.Clear()

                    End If

                    ' Dangerous products are drained under the first document of the loop and then
                    ' cleared. The optional fields are skipped when Prod_Peri left them empty.
                    If lista.infoProdPeri.Count > 0 Then
                        For xx As Integer = 0 To lista.infoProdPeri.Count - 1
                            SW.WriteLine("<peri>")
                            SW.WriteLine("<nONU>" & lista.infoProdPeri.Item(xx).nONU & "</nONU>")

                            If Trim(lista.infoProdPeri.Item(xx).xNomeAE) <> "" Then
                                SW.WriteLine("<xNomeAE>" & lista.infoProdPeri.Item(xx).xNomeAE & "</xNomeAE>")
                            End If
                            If Trim(lista.infoProdPeri.Item(xx).xClaRisco) <> "" Then
                                SW.WriteLine("<xClaRisco>" & lista.infoProdPeri.Item(xx).xClaRisco & "</xClaRisco>")
                            End If
                            If Trim(lista.infoProdPeri.Item(xx).grEmb) <> "" Then
                                SW.WriteLine("<grEmb>" & lista.infoProdPeri.Item(xx).grEmb & "</grEmb>")
                            End If

                            SW.WriteLine("<qTotProd>" & lista.infoProdPeri.Item(xx).qTotProd & "</qTotProd>")
                            If Trim(lista.infoProdPeri.Item(xx).qVolTipo) <> "" Then
                                SW.WriteLine("<qVolTipo>" & lista.infoProdPeri.Item(xx).qVolTipo & "</qVolTipo>")
                            End If
                            SW.WriteLine("</peri>")
                        Next
                        lista.infoProdPeri.Clear()
                    End If


                    SW.WriteLine("</infCTe>")
                Next
                ' Clearing here means the same CT-e records are never written under two
                ' municipalities.
                lista.infoCTe.Clear()
            End If
        Else
            ' This NF-e branch repeats the CT-e branch tag for tag, so a change to one branch
            ' usually has to be made in the other.
            If lista.infoNFe.Count > 0 Then
                For I As Integer = 0 To lista.infoNFe.Count - 1
                    SW.WriteLine("<infNFe>")
                    SW.WriteLine("<chNFe>" & lista.infoNFe.Item(I).chNFe & "</chNFe>")
                    If Trim(lista.infoNFe.Item(I).SegCodBarra) <> "" Then
                        SW.WriteLine("<SegCodBarra>" & lista.infoNFe.Item(I).SegCodBarra & "</SegCodBarra>")
                    End If
                    If Trim(lista.infoNFe.Item(I).indReentrega) <> "" Then
                        SW.WriteLine("<indReentrega>" & lista.infoNFe.Item(I).indReentrega & "</indReentrega>")
                    End If

                    If lista.infoUnTransp.Count > 0 Then
                        For xx As Integer = 0 To lista.infoUnTransp.Count - 1
                            SW.WriteLine("<infUnidTransp>")
                            SW.WriteLine("<tpUnidTransp>" & lista.infoUnTransp.Item(xx).tpUnidTransp & "</tpUnidTransp>")
                            SW.WriteLine("<idUnidTransp>" & lista.infoUnTransp.Item(xx).idUnidTransp & "</idUnidTransp>")

                            If lista.infoLacUnTransp.Count > 0 Then
                                For xxx As Integer = 0 To lista.infoLacUnTransp.Count - 1
                                    SW.WriteLine("<lacUnidTransp>")
                                    SW.WriteLine("<nLacre>" & lista.infoLacUnTransp.Item(xxx).nLacre & "</nLacre>")
                                    SW.WriteLine("</lacUnidTransp>")
                                Next
                                lista.infoLacUnTransp.Clear()
                            End If

                            If lista.infoUnCarga.Count > 0 Then
                                For xxx As Integer = 0 To lista.infoUnCarga.Count - 1
                                    SW.WriteLine("<infUnidCarga>")
                                    SW.WriteLine("<tpUnidCarga>" & lista.infoUnCarga.Item(xxx).tpUnidCarga & "</tpUnidCarga>")
                                    SW.WriteLine("<idUnidCarga>" & lista.infoUnCarga.Item(xxx).idUnidCarga & "</idUnidCarga>")

                                    If lista.infoLacUnCarga.Count > 0 Then
                                        For xxxx As Integer = 0 To lista.infoLacUnCarga.Count - 1
                                            SW.WriteLine("<lacUnidCarga>")
                                            SW.WriteLine("<nLacre>" & lista.infoLacUnCarga.Item(xxxx).nLacre & "</nLacre>")
                                            SW.WriteLine("</lacUnidCarga>")
                                        Next
                                        lista.infoLacUnCarga.Clear()
                                    End If


                                    If Trim(lista.infoUnCarga.Item(xxx).qtdRat) <> "" Then
                                        SW.WriteLine("<qtdRat>" & lista.infoUnCarga.Item(xxx).qtdRat & "</qtdRat>")
                                    End If

                                    SW.WriteLine("</infUnidCarga>")
                                Next
                                lista.infoUnCarga.Clear()
                            End If

                            If Trim(lista.infoUnTransp.Item(xx).qtdRat) <> "" Then
                                SW.WriteLine("<qtdRat>" & lista.infoUnTransp.Item(xx).qtdRat & "</qtdRat>")
                            End If

                            SW.WriteLine("</infUnidTransp>")
                        Next
                        lista.infoUnTransp.Clear()

                    End If

                    If lista.infoProdPeri.Count > 0 Then
                        For xx As Integer = 0 To lista.infoProdPeri.Count - 1
                            SW.WriteLine("<peri>")
                            SW.WriteLine("<nONU>" & lista.infoProdPeri.Item(xx).nONU & "</nONU>")

                            If Trim(lista.infoProdPeri.Item(xx).xNomeAE) <> "" Then
                                SW.WriteLine("<xNomeAE>" & lista.infoProdPeri.Item(xx).xNomeAE & "</xNomeAE>")
                            End If
                            If Trim(lista.infoProdPeri.Item(xx).xClaRisco) <> "" Then
                                SW.WriteLine("<xClaRisco>" & lista.infoProdPeri.Item(xx).xClaRisco & "</xClaRisco>")
                            End If
                            If Trim(lista.infoProdPeri.Item(xx).grEmb) <> "" Then
                                SW.WriteLine("<grEmb>" & lista.infoProdPeri.Item(xx).grEmb & "</grEmb>")
                            End If

                            SW.WriteLine("<qTotProd>" & lista.infoProdPeri.Item(xx).qTotProd & "</qTotProd>")
                            If Trim(lista.infoProdPeri.Item(xx).qVolTipo) <> "" Then
                                SW.WriteLine("<qVolTipo>" & lista.infoProdPeri.Item(xx).qVolTipo & "</qVolTipo>")
                            End If
                            SW.WriteLine("</peri>")
                        Next
                        lista.infoProdPeri.Clear()
                    End If


                    SW.WriteLine("</infNFe>")
                Next
                lista.infoNFe.Clear()
            End If
        End If


        ' The closing tag is always written, even when both queues were empty.
        SW.WriteLine("</infMunDescarga>")

    End Sub

    ''' <summary>
    ''' Writes &lt;emit&gt; and its address directly, so it belongs right after Inicia_XML. Every
    ''' tag is skipped when its argument trims to empty. Returns False and sets xMensagem on an
    ''' exception.
    ''' </summary>
    Public Function Emitente(ByVal CNPJ As String, ByVal IE As String, ByVal Razao As String, ByVal Logradouro As String, ByVal Numero As String, ByVal Bairro As String,
                             ByVal UF As String, ByVal CodMunicipio As String, ByVal Municipio As String, ByVal CEP As String,
                             Optional ByVal Telefone As String = "", Optional ByVal Fantasia As String = "", Optional ByVal Email As String = "", Optional ByVal Complemento As String = "") As Boolean
        Dim bRetorno As Boolean = False
        ' Runs before the Try, so an exception from removing accents propagates to the caller
        ' instead of becoming a False return.
        Razao = TELVARIX_DIVERSOS.TiraAcentos(Razao)
        Try
            SW.WriteLine("<emit>")
            If Trim(CNPJ) <> "" Then
                ' CNPJ and the other numeric identifiers use SemPontos with a width limit, while
                ' the names use Texto.
                SW.WriteLine("<CNPJ>" & TELVARIX_DIVERSOS.FormataCampo(CNPJ, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 14, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</CNPJ>")
            End If

            If Trim(IE) <> "" Then
                SW.WriteLine("<IE>" & TELVARIX_DIVERSOS.FormataCampo(IE, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 14, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</IE>")
            End If
            If Trim(Razao) <> "" Then
                SW.WriteLine("<xNome>" & TELVARIX_DIVERSOS.FormataCampo(Razao, TELVARIX_DIVERSOS.FormatarEM.Texto, 60, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</xNome>")
            End If

            If Trim(Fantasia) <> "" Then
                SW.WriteLine("<xFant>" & TELVARIX_DIVERSOS.FormataCampo(Fantasia, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 60, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</xFant>")
            End If

            SW.WriteLine("<enderEmit>")
            If Trim(Logradouro) <> "" Then
                SW.WriteLine("<xLgr>" & TELVARIX_DIVERSOS.FormataCampo(Logradouro, TELVARIX_DIVERSOS.FormatarEM.Texto, 60, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</xLgr>")
            End If
            If Trim(Numero) <> "" Then
                SW.WriteLine("<nro>" & TELVARIX_DIVERSOS.FormataCampo(Numero, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 60, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</nro>")
            End If

            If Trim(Complemento) <> "" Then
                SW.WriteLine("<xCpl>" & TELVARIX_DIVERSOS.FormataCampo(Complemento, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 60, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</xCpl>")
            End If

            If Trim(Bairro) <> "" Then
                SW.WriteLine("<xBairro>" & TELVARIX_DIVERSOS.FormataCampo(Bairro, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 60, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</xBairro>")
            End If
            If Trim(CodMunicipio) <> "" Then
                SW.WriteLine("<cMun>" & TELVARIX_DIVERSOS.FormataCampo(CodMunicipio, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 7, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</cMun>")
            End If
            If Trim(Municipio) <> "" Then
                SW.WriteLine("<xMun>" & TELVARIX_DIVERSOS.FormataCampo(Municipio, TELVARIX_DIVERSOS.FormatarEM.Texto, 60, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</xMun>")
            End If
            If Trim(CEP) <> "" Then
                SW.WriteLine("<CEP>" & TELVARIX_DIVERSOS.FormataCampo(CEP, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 8, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</CEP>")
            End If
            If Trim(UF) <> "" Then
                SW.WriteLine("<UF>" & TELVARIX_DIVERSOS.FormataCampo(UF, TELVARIX_DIVERSOS.FormatarEM.Texto, 2, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</UF>")
            End If

            If Trim(Telefone) <> "" Then
                SW.WriteLine("<fone>" & TELVARIX_DIVERSOS.FormataCampo(Telefone, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 14, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</fone>")
            End If
            If Trim(Email) <> "" Then
                ' The email is trimmed, lowercased and cut to 60 characters with Left, without
                ' going through FormataCampo.
                SW.WriteLine("<email>" & Left(Email.Trim.ToLower, 60) & "</email>")
            End If
            SW.WriteLine("</enderEmit>")
            SW.WriteLine("</emit>")
            bRetorno = True

        Catch ex As Exception
            Me.xMensagem = "MDFe_GeraXML - Erro ao iniciar Emitente. " & ex.Message
        End Try

        Return bRetorno

    End Function

    ''' <summary>
    ''' Writes &lt;infANTT&gt; and drains the CIOT, toll and contractor queues, so Inf_CIOT,
    ''' Inf_Disp and Inf_Contratante must be called before it. Each queue is cleared once it has
    ''' been written.
    ''' </summary>
    Public Function Inf_ANTT(ByVal RNTRC As String) As Boolean
        Dim bRetorno As Boolean = False
        Try
            SW.WriteLine("<infANTT>")
            If Trim(RNTRC) <> "" Then
                ' Pads the RNTRC to 8 digits (for example "1234567" becomes "01234567").
                ' Non-numeric text throws after <infANTT> has already been written, leaving that
                ' element unclosed in the file while the method returns False.
                RNTRC = CDbl(RNTRC).ToString("00000000")
                SW.WriteLine("<RNTRC>" & RNTRC & "</RNTRC>")
            End If
            If lista.infoCIOT.Count > 0 Then
                For I As Integer = 0 To lista.infoCIOT.Count - 1
                    SW.WriteLine("<infCIOT>")
                    SW.WriteLine("<CIOT>" & lista.infoCIOT(I).CIOT & "</CIOT>")
                    ' More than 11 characters is treated as a CNPJ and anything else as a CPF;
                    ' Inf_CIOT already stripped punctuation, so the length reflects digits.
                    If Len(lista.infoCIOT(I).CNPJCPF) > 11 Then
                        SW.WriteLine("<CNPJ>" & lista.infoCIOT(I).CNPJCPF & "</CNPJ>")
                    Else
                        SW.WriteLine("<CPF>" & lista.infoCIOT(I).CNPJCPF & "</CPF>")
                    End If
                    SW.WriteLine("</infCIOT>")
                Next
                lista.infoCIOT.Clear()
            End If

            ' The <valePed> wrapper is written only when at least one toll entry is queued, so an
            ' empty queue leaves no empty wrapper.
            If lista.infoDisp.Count > 0 Then

                SW.WriteLine("<valePed>")
                For I As Integer = 0 To lista.infoDisp.Count - 1
                    SW.WriteLine("<disp>")
                    SW.WriteLine("<CNPJForn>" & lista.infoDisp(I).CNPJForn & "</CNPJForn>")
                    If Len(lista.infoDisp(I).CNPJCPF) > 11 Then
                        SW.WriteLine("<CNPJPg>" & lista.infoDisp(I).CNPJCPF & "</CNPJPg>")
                    Else
                        SW.WriteLine("<CPFPg>" & lista.infoDisp(I).CNPJCPF & "</CPFPg>")
                    End If
                    SW.WriteLine("<nCompra>" & lista.infoDisp(I).nCompra & "</nCompra>")
                    SW.WriteLine("<vValePed>" & lista.infoDisp(I).vValePed & "</vValePed>")
                    SW.WriteLine("</disp>")
                Next
                lista.infoDisp.Clear()
                SW.WriteLine("</valePed>")
            End If

            If lista.infoContrat.Count > 0 Then
                For I As Integer = 0 To lista.infoContrat.Count - 1
                    SW.WriteLine("<infContratante>")
                    If Len(lista.infoContrat(I).CNPJCPF) > 11 Then
                        SW.WriteLine("<CNPJ>" & lista.infoContrat(I).CNPJCPF & "</CNPJ>")
                    Else
                        SW.WriteLine("<CPF>" & lista.infoContrat(I).CNPJCPF & "</CPF>")
                    End If
                    SW.WriteLine("</infContratante>")
                Next
                lista.infoContrat.Clear()
            End If
            SW.WriteLine("</infANTT>")
            bRetorno = True
        Catch ex As Exception

            Me.xMensagem = "MDFe_GeraXML - Erro ao iniciar InfANTT. " & ex.Message
        End Try
        Return bRetorno
    End Function

    ''' <summary>
    ''' Writes &lt;veicTracao&gt; directly and drains the driver queue, so Inf_Condutor has to be
    ''' called for each driver before it. Returns False and sets xMensagem on an exception, possibly
    ''' after part of the element has been written.
    ''' </summary>
    Public Function Veic_Tracao(ByVal placa As String, ByVal tara As String, ByVal tipoRodado As MDFe_Util.eTipoRod,
                                ByVal tipoCarroceria As MDFe_Util.eTipoCar, ByVal UF_veic As String,
                                Optional ByVal codInterno As String = "", Optional ByVal Renavam As String = "", Optional ByVal capKG As String = "0",
                                Optional ByVal capM3 As String = "0", Optional ByVal CNPJCPF As String = "", Optional ByVal RNTRC As String = "",
                                Optional ByVal xNome As String = "", Optional ByVal IE As String = "", Optional ByVal UF As String = "",
                                Optional ByVal tipoProp As MDFe_Util.eTipoProp = MDFe_Util.eTipoProp.Nenhum) As Boolean

        Dim bRetorno As Boolean = False
        Try
            SW.WriteLine("<veicTracao>")
            If Trim(codInterno) <> "" Then
                SW.WriteLine("<cInt>" & TELVARIX_DIVERSOS.FormataCampo(codInterno, TELVARIX_DIVERSOS.FormatarEM.Texto, 10, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</cInt>")
            End If

            If Trim(placa) <> "" Then
                SW.WriteLine("<placa>" & TELVARIX_DIVERSOS.FormataCampo(placa, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 7, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</placa>")
            End If
            If Trim(Renavam) <> "" Then
                SW.WriteLine("<RENAVAM>" & TELVARIX_DIVERSOS.FormataCampo(Renavam, TELVARIX_DIVERSOS.FormatarEM.Texto, 11, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</RENAVAM>")
            End If
            If Trim(tara) <> "" Then
                SW.WriteLine("<tara>" & tara & "</tara>")
            End If

            ' Only text that trims to exactly "0" suppresses the tag; an empty string or "0.00"
            ' still writes it. capM3 below follows the same rule.
            If Trim(capKG) <> "0" Then
                SW.WriteLine("<capKG>" & capKG & "</capKG>")
            End If

            If Trim(capM3) <> "0" Then
                SW.WriteLine("<capM3>" & capM3 & "</capM3>")
            End If

            ' The owner block is written only when an owner CNPJ or CPF is given.
            If Trim(CNPJCPF) <> "" Then
                SW.WriteLine("<prop>")

                CNPJCPF = TELVARIX_DIVERSOS.FormataCampo(CNPJCPF, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 14, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                If Len(CNPJCPF) > 11 Then
                    SW.WriteLine("<CNPJ>" & CNPJCPF & "</CNPJ>")
                Else
                    SW.WriteLine("<CPF>" & CNPJCPF & "</CPF>")
                End If
                ' When an RNTRC is given it is padded to 8 digits; when it is empty, an empty
                ' <RNTRC> tag is still written.
                If Trim(RNTRC) <> "" Then
                    RNTRC = CDbl(RNTRC).ToString("00000000")
                End If

                SW.WriteLine("<RNTRC>" & RNTRC & "</RNTRC>")
                If Trim(xNome) <> "" Then
                    SW.WriteLine("<xNome>" & TELVARIX_DIVERSOS.FormataCampo(xNome, TELVARIX_DIVERSOS.FormatarEM.Texto, 60, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</xNome>")
                End If
                ' IE is always written inside the owner block, even when empty.
                SW.WriteLine("<IE>" & TELVARIX_DIVERSOS.FormataCampo(IE, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 14, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</IE>")
                If Trim(UF) <> "" Then
                    SW.WriteLine("<UF>" & TELVARIX_DIVERSOS.FormataCampo(UF, TELVARIX_DIVERSOS.FormatarEM.Texto, 2, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</UF>")
                End If
                ' The tag appears only for enum values below Nenhum, so the default Nenhum omits
                ' it.
                If tipoProp < MDFe_Util.eTipoProp.Nenhum Then
                    SW.WriteLine("<tpProp>" & tipoProp & "</tpProp>")
                End If

                SW.WriteLine("</prop>")
            End If

            ' Each queued driver becomes one <condutor> with name and CPF, already formatted by
            ' Inf_Condutor; the queue is then cleared.
            If lista.infoCondutor.Count > 0 Then
                For I As Integer = 0 To lista.infoCondutor.Count - 1
                    SW.WriteLine("<condutor>")
                    SW.WriteLine("<xNome>" & lista.infoCondutor(I).xNome & "</xNome>")
                    SW.WriteLine("<CPF>" & lista.infoCondutor(I).CPF & "</CPF>")
                    SW.WriteLine("</condutor>")
                Next
                lista.infoCondutor.Clear()
            End If

            ' The literal "0" prefix turns the enum number into two digits, for example 1 becomes
            ' "01"; a value with two digits would become three characters. tpCar on the next line
            ' works the same way.
            SW.WriteLine("<tpRod>" & "0" & tipoRodado & "</tpRod>")
            SW.WriteLine("<tpCar>" & "0" & tipoCarroceria & "</tpCar>")
            If Trim(UF_veic) <> "" Then
                SW.WriteLine("<UF>" & TELVARIX_DIVERSOS.FormataCampo(UF_veic, TELVARIX_DIVERSOS.FormatarEM.Texto, 2, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</UF>")
            End If
            SW.WriteLine("</veicTracao>")
            bRetorno = True
        Catch ex As Exception
            Me.xMensagem = "MDFe_GeraXML - Erro ao iniciar Veiculo Tracao. " & ex.Message
        End Try
        Return bRetorno
    End Function

    ''' <summary>
    ''' Same layout as Veic_Tracao without drivers or tpRod. capKG is required here and is written
    ''' whenever it is non-empty.
    ''' </summary>
    Public Function Veic_Reboque(ByVal placa As String, ByVal tara As String, ByVal capKG As String, ByVal tpCarroceria As MDFe_Util.eTipoCar,
                                  ByVal UF_veic As String, Optional ByVal codInterno As String = "", Optional ByVal Renavam As String = "",
                                  Optional ByVal capM3 As String = "0", Optional ByVal CNPJCPF As String = "", Optional ByVal RNTRC As String = "",
                                  Optional ByVal xNome As String = "", Optional ByVal IE As String = "", Optional ByVal UF As String = "",
                                  Optional ByVal tipoProp As MDFe_Util.eTipoProp = MDFe_Util.eTipoProp.Nenhum) As Boolean

        Dim bRetorno As Boolean = False
        Try
            SW.WriteLine("<veicReboque>")
            If Trim(codInterno) <> "" Then
                SW.WriteLine("<cInt>" & TELVARIX_DIVERSOS.FormataCampo(codInterno, TELVARIX_DIVERSOS.FormatarEM.Texto, 10, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</cInt>")
            End If

            If Trim(placa) <> "" Then
                SW.WriteLine("<placa>" & TELVARIX_DIVERSOS.FormataCampo(placa, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 7, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</placa>")
            End If
            If Trim(Renavam) <> "" Then
                SW.WriteLine("<RENAVAM>" & TELVARIX_DIVERSOS.FormataCampo(Renavam, TELVARIX_DIVERSOS.FormatarEM.Texto, 11, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</RENAVAM>")
            End If
            If Trim(tara) <> "" Then
                SW.WriteLine("<tara>" & tara & "</tara>")
            End If

            If Trim(capKG) <> "" Then
                SW.WriteLine("<capKG>" & capKG & "</capKG>")
            End If

            If Trim(capM3) <> "0" Then
                SW.WriteLine("<capM3>" & capM3 & "</capM3>")
            End If

            If Trim(CNPJCPF) <> "" Then
                SW.WriteLine("<prop>")

                CNPJCPF = TELVARIX_DIVERSOS.FormataCampo(CNPJCPF, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 14, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                ' The conversion runs whenever an owner is given, even when RNTRC is empty. Empty
                ' or non-numeric text then throws after <veicReboque> and <prop> have been
                ' written, and the method returns False with xMensagem set.
                RNTRC = CDbl(RNTRC).ToString("00000000")
                If Len(CNPJCPF) > 11 Then
                    SW.WriteLine("<CNPJ>" & CNPJCPF & "</CNPJ>")
                Else
                    SW.WriteLine("<CPF>" & CNPJCPF & "</CPF>")
                End If
                SW.WriteLine("<RNTRC>" & RNTRC & "</RNTRC>")
                If Trim(xNome) <> "" Then
                    SW.WriteLine("<xNome>" & TELVARIX_DIVERSOS.FormataCampo(xNome, TELVARIX_DIVERSOS.FormatarEM.Texto, 60, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</xNome>")
                End If
                SW.WriteLine("<IE>" & TELVARIX_DIVERSOS.FormataCampo(IE, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 14, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</IE>")
                If Trim(UF) <> "" Then
                    SW.WriteLine("<UF>" & TELVARIX_DIVERSOS.FormataCampo(UF, TELVARIX_DIVERSOS.FormatarEM.Texto, 2, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</UF>")
                End If
                If tipoProp < MDFe_Util.eTipoProp.Nenhum Then
                    SW.WriteLine("<tpProp>" & tipoProp & "</tpProp>")
                End If

                SW.WriteLine("</prop>")
            End If
            ' Same "0" prefix as in Veic_Tracao, for example 2 becomes "02".
            SW.WriteLine("<tpCar>" & "0" & tpCarroceria & "</tpCar>")
            If Trim(UF_veic) <> "" Then
                SW.WriteLine("<UF>" & TELVARIX_DIVERSOS.FormataCampo(UF_veic, TELVARIX_DIVERSOS.FormatarEM.Texto, 2, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</UF>")
            End If
            SW.WriteLine("</veicReboque>")

            bRetorno = True
        Catch ex As Exception
            Me.xMensagem = "MDFe_GeraXML - Erro ao iniciar Veiculo Reboque. " & ex.Message
        End Try
        Return bRetorno

    End Function

    ''' <summary>
    ''' Writes one &lt;lacRodo&gt; per call; an empty number still writes the wrapper with no child.
    ''' </summary>
    Public Sub Lacres_Rodo(ByVal nLacre As String)

        SW.WriteLine("<lacRodo>")
        If Trim(nLacre) <> "" Then
            SW.WriteLine("<nLacre>" & TELVARIX_DIVERSOS.FormataCampo(nLacre, TELVARIX_DIVERSOS.FormatarEM.Texto, 20, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</nLacre>")
        End If
        SW.WriteLine("</lacRodo>")
    End Sub

    ''' <summary>
    ''' Queues a driver for the next Veic_Tracao. The name is limited to 60 characters and the CPF
    ''' goes through SemPontos with 11.
    ''' </summary>
    Public Sub Inf_Condutor(ByVal xNome As String, ByVal CPF As String)
        Dim cond As New info_Condutor
        cond.xNome = TELVARIX_DIVERSOS.FormataCampo(xNome, TELVARIX_DIVERSOS.FormatarEM.Texto, 60, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
        cond.CPF = TELVARIX_DIVERSOS.FormataCampo(CPF, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 11, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
        lista.infoCondutor.Add(cond)
    End Sub

    ''' <summary>
    ''' Queues a CIOT for Inf_ANTT. The code is padded to 12 digits, for example "123" becomes
    ''' "000000000123"; an empty code leaves the field at its default.
    ''' </summary>
    Public Sub Inf_CIOT(ByVal CIOT As String, ByVal CNPJCPF As String)
        Dim reg As New info_CIOT
        If Trim(CIOT) <> "" Then
            CIOT = CDbl(CIOT).ToString("000000000000")
            reg.CIOT = CIOT
        End If

        CNPJCPF = TELVARIX_DIVERSOS.FormataCampo(CNPJCPF, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 14, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
        reg.CNPJCPF = CNPJCPF

        lista.infoCIOT.Add(reg)
    End Sub

    ''' <summary>
    ''' Queues one toll entry for Inf_ANTT.
    ''' </summary>
    Public Sub Inf_Disp(ByVal CNPJForn As String, ByVal CNPJCPF_Pg As String, ByVal nCompra As String, ByVal vValePed As String)
        Dim reg As New info_Disp
        If Trim(vValePed) <> "" Then
            ' The grouped format uses the current culture's separators, and CDbl then parses the
            ' text back under the same culture, so the positive check compares the rounded value.
            vValePed = CDbl(vValePed).ToString("###,###,##0.00")
            If CDbl(vValePed) > 0 Then
                vValePed = TELVARIX_DIVERSOS.FormataCampo(vValePed, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                reg.vValePed = vValePed
            End If
        Else
            vValePed = "0.00"
        End If

        reg.CNPJForn = TELVARIX_DIVERSOS.FormataCampo(CNPJForn, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 14, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
        reg.CNPJCPF = TELVARIX_DIVERSOS.FormataCampo(CNPJCPF_Pg, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 14, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
        reg.nCompra = TELVARIX_DIVERSOS.FormataCampo(nCompra, TELVARIX_DIVERSOS.FormatarEM.Texto, 20, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
        ' This assignment overwrites the one inside the If. The stored value is the FormataCampo
        ' result for a positive amount, the grouped format text for zero or negative, and "0.00"
        ' for empty input.
        reg.vValePed = vValePed
        lista.infoDisp.Add(reg)
    End Sub

    ''' <summary>
    ''' Queues a contractor for Inf_ANTT; the CNPJ or CPF choice is made there by length.
    ''' </summary>
    Public Sub Inf_Contratante(ByVal CNPJCPF As String)
        Dim reg As New info_Contratante

        CNPJCPF = TELVARIX_DIVERSOS.FormataCampo(CNPJCPF, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 14, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
        reg.CNPJCPF = CNPJCPF
        lista.infoContrat.Add(reg)
    End Sub

    ''' <summary>
    ''' Queues a CT-e for Inf_MunDescarga. The key goes through FormataCampo with 44, and the
    ''' optional fields are set only when given, so the writer can skip their tags.
    ''' </summary>
    Public Sub Inf_CTe(ByVal chaveCTe As String, Optional ByVal SegCodBarra As String = "",
                       Optional ByVal indReentrega As String = "")
        Dim reg As New Info_CTe

        reg.chCTe = TELVARIX_DIVERSOS.FormataCampo(chaveCTe, TELVARIX_DIVERSOS.FormatarEM.Texto, 44, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)

        If Trim(SegCodBarra) <> "" Then
            reg.SegCodBarra = TELVARIX_DIVERSOS.FormataCampo(SegCodBarra, TELVARIX_DIVERSOS.FormatarEM.Texto, 36, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
        End If
        If Trim(indReentrega) <> "" Then
            reg.indReentrega = TELVARIX_DIVERSOS.FormataCampo(indReentrega, TELVARIX_DIVERSOS.FormatarEM.Texto, 1, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
        End If

        lista.infoCTe.Add(reg)
    End Sub

    ''' <summary>
    ''' Queues an NF-e for the non-PrestadorServico branch of Inf_MunDescarga, with the same rules
    ''' as Inf_CTe.
    ''' </summary>
    Public Sub Inf_NFe(ByVal chaveNFe As String, Optional ByVal SegCodBarra As String = "",
                       Optional ByVal indReentrega As String = "")
        Dim reg As New info_NFe

        reg.chNFe = TELVARIX_DIVERSOS.FormataCampo(chaveNFe, TELVARIX_DIVERSOS.FormatarEM.Texto, 44, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)

        If Trim(SegCodBarra) <> "" Then
            reg.SegCodBarra = TELVARIX_DIVERSOS.FormataCampo(SegCodBarra, TELVARIX_DIVERSOS.FormatarEM.Texto, 36, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
        End If
        If Trim(indReentrega) <> "" Then
            reg.indReentrega = TELVARIX_DIVERSOS.FormataCampo(indReentrega, TELVARIX_DIVERSOS.FormatarEM.Texto, 1, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
        End If

        lista.infoNFe.Add(reg)
    End Sub

    ''' <summary>
    ''' Queues a transport unit. The apportioned quantity is kept only when it is positive and goes
    ''' through FormataCampo with a limit of 6.
    ''' </summary>
    Public Sub Inf_UnidTransp(ByVal tpUnidTransp As MDFe_Util.eTipoUnTransp, ByVal idUnidTransp As String, Optional ByVal qtdRat As String = "")
        Dim reg As New info_UnidTransp
        reg.tpUnidTransp = tpUnidTransp

        If Trim(idUnidTransp) <> "" Then
            reg.idUnidTransp = TELVARIX_DIVERSOS.FormataCampo(idUnidTransp, TELVARIX_DIVERSOS.FormatarEM.Texto, 20, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
        End If
        If Trim(qtdRat) <> "" Then
            qtdRat = CDbl(qtdRat).ToString("###,###,##0.00")
            If CDbl(qtdRat) > 0 Then
                qtdRat = TELVARIX_DIVERSOS.FormataCampo(qtdRat, TELVARIX_DIVERSOS.FormatarEM.Valor, 6, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                reg.qtdRat = qtdRat
            End If
        End If
        lista.infoUnTransp.Add(reg)


    End Sub

    ''' <summary>
    ''' The seal number is stored as given, with no FormataCampo call, unlike Lacres_Rodo and
    ''' Lacres_MDFe.
    ''' </summary>
    Public Sub Inf_LacUnTransp(ByVal nLacre As String)
        Dim reg As New info_LacUnidTransp
        reg.nLacre = nLacre
        lista.infoLacUnTransp.Add(reg)
    End Sub

    ''' <summary>
    ''' Queues a cargo unit. Its quantity is kept only when positive, with a FormataCampo limit of
    ''' 5.
    ''' </summary>
    Public Sub Inf_UnidCarga(ByVal tpUnidCarga As MDFe_Util.eTipoUnCarga, ByVal idUnidCarga As String, Optional ByVal qtdRat As String = "")
        Dim reg As New info_UnidCarga
        reg.tpUnidCarga = tpUnidCarga
        If Trim(idUnidCarga) <> "" Then
            reg.idUnidCarga = TELVARIX_DIVERSOS.FormataCampo(idUnidCarga, TELVARIX_DIVERSOS.FormatarEM.Texto, 20, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
        End If

        If Trim(qtdRat) <> "" Then
            qtdRat = CDbl(qtdRat).ToString("###,###,##0.00")
            If CDbl(qtdRat) > 0 Then
                qtdRat = TELVARIX_DIVERSOS.FormataCampo(qtdRat, TELVARIX_DIVERSOS.FormatarEM.Valor, 5, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                reg.qtdRat = qtdRat
            End If
        End If
        lista.infoUnCarga.Add(reg)

    End Sub

    ''' <summary>
    ''' Queues a cargo-unit seal exactly as given; Inf_MunDescarga writes it under the first cargo
    ''' unit.
    ''' </summary>
    Public Sub Inf_LacUnCarga(ByVal nLacre As String)
        Dim reg As New info_LacUnidCarga
        reg.nLacre = nLacre
        lista.infoLacUnCarga.Add(reg)
    End Sub

    ''' <summary>
    ''' Queues a dangerous product for Inf_MunDescarga. There is no Try, so a non-numeric quantity
    ''' or UN number throws to the caller.
    ''' </summary>
    Public Sub Prod_Peri(ByVal nONU As String, ByVal qTotProd As String, Optional ByVal xNomeEmbProd As String = "", Optional ByVal xClassRisco As String = "",
                         Optional ByVal grupoEmb As String = "", Optional ByVal qVolTipo As String = "")

        If Trim(qTotProd) <> "" Then
            qTotProd = CDbl(qTotProd).ToString("###,###,##0.00")
            If CDbl(qTotProd) > 0 Then
                qTotProd = TELVARIX_DIVERSOS.FormataCampo(qTotProd, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
        Else
            ' An empty total becomes "0.00"; a zero or negative value keeps its grouped format
            ' text instead of the FormataCampo result.
            qTotProd = "0.00"
        End If

        Dim reg As New info_ProdPeri
        ' The UN number is padded to 4 digits, for example "12" becomes "0012"; an empty value
        ' makes CDbl throw.
        reg.nONU = CDbl(nONU).ToString("0000")
        If Trim(xNomeEmbProd) <> "" Then
            reg.xNomeAE = xNomeEmbProd
        End If
        If Trim(xClassRisco) <> "" Then
            reg.xClaRisco = xClassRisco
        End If

        If Trim(grupoEmb) <> "" Then
            reg.grEmb = grupoEmb
        End If

        reg.qTotProd = qTotProd
        If Trim(qVolTipo) <> "" Then
            qVolTipo = CDbl(qVolTipo).ToString("###,###,##0.00")
            If CDbl(qVolTipo) > 0 Then
                reg.qVolTipo = TELVARIX_DIVERSOS.FormataCampo(qVolTipo, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If

        End If

        lista.infoProdPeri.Add(reg)

    End Sub

    ''' <summary>
    ''' Writes the insurance block only when the responsible-party enum is greater than zero.
    ''' Otherwise nothing is written and the method still returns True.
    ''' </summary>
    Public Function Seguro(ByVal respSeguro As MDFe_Util.eRespSeg, ByVal CNPJCPF_Resp As String,
                           ByVal nomeSeguradora As String, ByVal CNPJ_Seguradora As String,
                           ByVal numApolice As String, ByVal numAver As String) As Boolean
        Dim bRetorno As Boolean = False
        Try
            CNPJCPF_Resp = TELVARIX_DIVERSOS.FormataCampo(CNPJCPF_Resp, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 14, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            CNPJ_Seguradora = TELVARIX_DIVERSOS.FormataCampo(CNPJ_Seguradora, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 14, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)

            ' Trim turns the enum into numeric text, which CDbl converts back to a number for the
            ' comparison.
            If CDbl(Trim(respSeguro)) > 0 Then
                SW.WriteLine("<seg>")
                SW.WriteLine("<infResp>")

                SW.WriteLine("<respSeg>" & respSeguro & "</respSeg>")
                ' A formatted CNPJ or CPF longer than 11 characters goes into <CNPJ>, anything
                ' shorter into <CPF>.
                If Len(CNPJCPF_Resp) > 11 Then
                    SW.WriteLine("<CNPJ>" & CNPJCPF_Resp & "</CNPJ>")
                Else
                    SW.WriteLine("<CPF>" & CNPJCPF_Resp & "</CPF>")
                End If
                SW.WriteLine("</infResp>")
                SW.WriteLine("<infSeg>")

                ' The insurer name is limited to 30 characters, and its CNPJ is always written,
                ' even when empty.
                SW.WriteLine("<xSeg>" & TELVARIX_DIVERSOS.FormataCampo(nomeSeguradora, TELVARIX_DIVERSOS.FormatarEM.Texto, 30, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</xSeg>")
                SW.WriteLine("<CNPJ>" & CNPJ_Seguradora & "</CNPJ>")
                SW.WriteLine("</infSeg>")

                If Trim(numApolice) <> "" Then
                    SW.WriteLine("<nApol>" & TELVARIX_DIVERSOS.FormataCampo(numApolice, TELVARIX_DIVERSOS.FormatarEM.Texto, 20, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</nApol>")
                End If
                If Trim(numAver) <> "" Then
                    SW.WriteLine("<nAver>" & TELVARIX_DIVERSOS.FormataCampo(numAver, TELVARIX_DIVERSOS.FormatarEM.Texto, 40, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</nAver>")
                End If
                SW.WriteLine("</seg>")
            End If

            bRetorno = True
        Catch ex As Exception
            Me.xMensagem = "MDFe_GeraXML - Erro ao iniciar Seguro. " & ex.Message
        End Try
        Return bRetorno

    End Function

    ''' <summary>
    ''' Writes &lt;tot&gt;. An Integer converted to text is never empty, so qCTe and qNFe are always
    ''' written, including "0", while qMDFe appears only when greater than zero.
    ''' </summary>
    Public Function Total(ByVal valorCarga As String, ByVal cUnid As MDFe_Util.eUnid, ByVal qtdCarga As String, Optional ByVal qtdCTe As Integer = 0, Optional ByVal qtdNFe As Integer = 0, Optional ByVal qMDFe As Integer = 0) As Boolean
        Dim bRetorno As Boolean = False
        Try
            If Trim(valorCarga) <> "" Then
                valorCarga = CDbl(valorCarga).ToString("###,###,##0.00")
                If CDbl(valorCarga) > 0 Then
                    valorCarga = TELVARIX_DIVERSOS.FormataCampo(valorCarga, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                End If
            Else
                valorCarga = "0.00"
            End If

            If Trim(qtdCarga) <> "" Then
                ' The cargo quantity is formatted with four decimals, but an empty value falls
                ' back to "0.00" with two.
                qtdCarga = CDbl(qtdCarga).ToString("###,###,##0.0000")
                If CDbl(qtdCarga) > 0 Then
                    qtdCarga = TELVARIX_DIVERSOS.FormataCampo(qtdCarga, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                End If
            Else
                qtdCarga = "0.00"
            End If
            SW.WriteLine("<tot>")
            If Trim(qtdCTe) <> "" Then
                SW.WriteLine("<qCTe>" & TELVARIX_DIVERSOS.FormataCampo(qtdCTe, TELVARIX_DIVERSOS.FormatarEM.Texto, 6, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</qCTe>")
            End If

            If Trim(qtdNFe) <> "" Then
                SW.WriteLine("<qNFe>" & TELVARIX_DIVERSOS.FormataCampo(qtdNFe, TELVARIX_DIVERSOS.FormatarEM.Texto, 6, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</qNFe>")
            End If
            If CDbl(Trim(qMDFe)) > 0 Then
                SW.WriteLine("<qMDFe>" & TELVARIX_DIVERSOS.FormataCampo(qMDFe, TELVARIX_DIVERSOS.FormatarEM.Texto, 6, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</qMDFe>")
            End If
            SW.WriteLine("<vCarga>" & valorCarga & "</vCarga>")
            ' Written only for a non-zero unit, with the same "0" prefix, for example 1 becomes
            ' "01".
            If CDbl(Trim(cUnid)) <> 0 Then
                SW.WriteLine("<cUnid>" & "0" & cUnid & "</cUnid>")
            End If

            SW.WriteLine("<qCarga>" & qtdCarga & "</qCarga>")
            SW.WriteLine("</tot>")
            bRetorno = True
        Catch ex As Exception
            Me.xMensagem = "MDFe_GeraXML - Erro ao iniciar Total. " & ex.Message
        End Try
        Return bRetorno
    End Function

    ''' <summary>
    ''' Writes one &lt;lacres&gt; per call; the seal number is limited to 60 characters, and an
    ''' empty value leaves an empty wrapper.
    ''' </summary>
    Public Sub Lacres_MDFe(ByVal nLacre As String)

        SW.WriteLine("<lacres>")
        If Trim(nLacre) <> "" Then
            SW.WriteLine("<nLacre>" & TELVARIX_DIVERSOS.FormataCampo(nLacre, TELVARIX_DIVERSOS.FormatarEM.Texto, 60, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</nLacre>")
        End If
        SW.WriteLine("</lacres>")
    End Sub

    ''' <summary>
    ''' Writes one authorized party. More than 11 characters after SemPontos means CNPJ, otherwise
    ''' CPF.
    ''' </summary>
    Public Sub AutoXML(ByVal CNPJCPF As String)
        SW.WriteLine("<autXML>")
        CNPJCPF = TELVARIX_DIVERSOS.FormataCampo(CNPJCPF, TELVARIX_DIVERSOS.FormatarEM.SemPontos, 14, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
        If Len(CNPJCPF) > 11 Then
            SW.WriteLine("<CNPJ>" & CNPJCPF & "</CNPJ>")
        Else
            SW.WriteLine("<CPF>" & CNPJCPF & "</CPF>")
        End If
        SW.WriteLine("</autXML>")
    End Sub

    ''' <summary>
    ''' Writes &lt;infAdic&gt; with limits of 2000 and 5000 characters; with both texts empty, an
    ''' empty wrapper is still written.
    ''' </summary>
    Public Function Informacao_Add(ByVal infAdFisco As String, ByVal infoCompl As String) As Boolean
        Dim bRetorno As Boolean = False
        Try
            SW.WriteLine("<infAdic>")

            If Trim(infAdFisco) <> "" Then
                SW.WriteLine("<infAdFisco>" & TELVARIX_DIVERSOS.FormataCampo(infAdFisco, TELVARIX_DIVERSOS.FormatarEM.Texto, 2000, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</infAdFisco>")
            End If
            If Trim(infoCompl) <> "" Then
                SW.WriteLine("<infCpl>" & TELVARIX_DIVERSOS.FormataCampo(infoCompl, TELVARIX_DIVERSOS.FormatarEM.Texto, 5000, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia) & "</infCpl>")
            End If
            SW.WriteLine("</infAdic>")
            bRetorno = True
        Catch ex As Exception
            Me.xMensagem = "MDFe_GeraXML - Erro ao iniciar Informação Adicional. " & ex.Message
        End Try
        Return bRetorno
    End Function

    ''' <summary>
    ''' Only opens the element; the caller has to pair it with InfDoc_Fecha and place the
    ''' Inf_MunDescarga calls in between.
    ''' </summary>
    Public Sub InfDoc_Abre()
        SW.WriteLine("<infDoc>")
    End Sub

    Public Sub InfDoc_Fecha()
        SW.WriteLine("</infDoc>")
    End Sub


    ''' <summary>
    ''' The modal version is 3.00, the same as the versao attribute of infMDFe; InfoModal_Fecha has
    ''' to close it.
    ''' </summary>
    Public Sub InfoModal_Abre()
        SW.WriteLine("<infModal versaoModal=" & Chr(34) & "3.00" & Chr(34) & ">")
    End Sub

    Public Sub InfoModal_Fecha()
        SW.WriteLine("</infModal>")
    End Sub

    ''' <summary>
    ''' Opens the road modal; the ANTT, vehicle and Lacres_Rodo calls belong between this and
    ''' InfRodo_Fecha.
    ''' </summary>
    Public Sub InfRodo_Abre()
        SW.WriteLine("<rodo>")
    End Sub

    Public Sub InfRodo_Fecha()
        SW.WriteLine("</rodo>")
    End Sub

    ''' <summary>
    ''' Must be the last call. It closes infMDFe, optionally adds the supplementary QR code block,
    ''' closes the root and then flushes and closes the writer. Errors go only to xMensagem because
    ''' the method returns nothing.
    ''' </summary>
    Public Sub Fecha_XML(Optional ByVal geraQrcodeConsulta As Boolean = False)

        Try
            SW.WriteLine("</infMDFe>")
            If geraQrcodeConsulta Then
                SW.WriteLine("<infMDFeSupl>")
                ' The URL combines ChaveGerada and AmbienteQrCode from this instance's Inicia_XML;
                ' CDATA lets the "&" stay literal without escaping.
                SW.WriteLine("<qrCodMDFe><![CDATA[https://dfe-portal.svrs.rs.gov.br/mdfe/QRCode?chMDFe=" & Me.ChaveGerada.Trim & "&tpAmb=" & AmbienteQrCode & "]]></qrCodMDFe>")
                SW.WriteLine("</infMDFeSupl>")
            End If

            SW.WriteLine("</MDFe>")
            ' Flush runs before Close so buffered lines reach the file.
            SW.Flush()
            If IsNothing(SW) = False Then
                SW.Close()
            End If
        Catch ex As Exception
            Me.xMensagem = "MDFe_GeraXML - Erro ao fechar XML. " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Writes the same &lt;autXML&gt; element as AutoXML, but with a different rule: exactly 11
    ''' characters after removing punctuation means CPF, any other length means CNPJ. Errors open a
    ''' message box and do not set xMensagem.
    ''' </summary>
    Public Function Obter_Download_XML(ByVal CNPJCPF As String) As Boolean
        Dim bRetorno As Boolean = False
        Try
            SW.WriteLine("<autXML>")
            If Len(TELVARIX_DIVERSOS.TiraPonto(Trim(CNPJCPF))) = 11 Then
                SW.WriteLine("<CPF>" & TELVARIX_DIVERSOS.TiraPonto(CNPJCPF).Trim & "</CPF>")
            Else
                SW.WriteLine("<CNPJ>" & TELVARIX_DIVERSOS.TiraPonto(CNPJCPF).Trim & "</CNPJ>")
            End If
            SW.WriteLine("</autXML>")
            bRetorno = True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

        Return bRetorno

    End Function

    ''' <summary>
    ''' Writes the technical contact block with only trimming and punctuation removal, with no
    ''' length limits. Any exception, such as a Nothing argument, opens a message box and returns
    ''' False.
    ''' </summary>
    Public Function infRespTec(CNPJ As String, xContato As String, email As String, fone As String) As Boolean
        Try
            SW.WriteLine("<infRespTec>")
            SW.WriteLine("<CNPJ>" & TELVARIX_DIVERSOS.TiraPonto(CNPJ).Trim & "</CNPJ>")
            SW.WriteLine("<xContato>" & xContato.Trim & "</xContato>")
            SW.WriteLine("<email>" & email.Trim & "</email>")
            SW.WriteLine("<fone>" & TELVARIX_DIVERSOS.TiraPonto(fone).Trim & "</fone>")
            SW.WriteLine("</infRespTec>")
            Return True

        Catch ex As Exception
            MsgBox(ex.Message, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes a minimal &lt;seg&gt; holding only the responsible party. There is no Try, so a
    ''' missing writer or a Nothing argument throws to the caller; otherwise it always returns True.
    ''' </summary>
    Public Function Seg(respSeg As String) As Boolean
        SW.WriteLine("<seg>")
        SW.WriteLine("<infResp>")
        SW.WriteLine("<respSeg>" & respSeg.Trim & "</respSeg>")
        SW.WriteLine("</infResp>")
        SW.WriteLine("</seg>")
        Return True

    End Function
End Class
