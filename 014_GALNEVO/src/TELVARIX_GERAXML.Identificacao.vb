Imports System.Text
Imports System.IO
Imports System.Windows.Forms

Imports GALNEVO.TELVARIX_DIVERSOS

Partial Public Class TELVARIX_GERAXML

    ''' <summary>
    ''' Validates the identification fields, builds the access key, creates the file and writes
    ''' everything up to the closing ide tag. The stream is left open for later sections. Any failed
    ''' check shows a message box and returns False before the file is created.
    ''' </summary>
    Public Function TELVARIX_INICIA_XML(ByVal GravaArquivoEm As String, ByVal cUF As Byte, ByVal CodNumerico As String, ByVal NumNF As String, ByVal DataHoraEmissao As String, ByVal DataHoraSaidaEntrada As String, ByVal CNPJ As String, ByVal Modelo As String, ByVal Serie As String, ByVal natOp As String, ByVal TipoNF As eTipoNota, ByVal DestinoOperacao As idDest, ByVal cMunFG As String, ByVal FormatoImpressao As eTipoImpressao, ByVal TpEmis As eTipoEmissao, ByVal IdAmbiente As eTipoAmbiente, ByVal Finalidade As eFinalidade, ByVal IndicaOperacao As IndicaOperacaoFinal, ByVal IndicadorPresenca As IndicaPresenca, ByVal Processo As eTipoProcessoAplicativo, Optional ByVal ContigenciaDataHora As String = "", Optional ByVal ContigenciaJustifica As String = "", Optional ByVal TZD As eTZD = eTZD.TZD_Brasilia, Optional ByVal Versao As String = "TELVARIX v4.00", Optional ByVal VersaoXML As String = "4.00", Optional indIntermed As String = "") As Boolean
        Dim blnRet As Boolean = False
        Try
            ' A trailing backslash is added so that concatenating the folder with the file name
            ' gives a path inside that folder.
            If Right(GravaArquivoEm.Trim, 1) <> "\" Then
                GravaArquivoEm = GravaArquivoEm & "\"
            End If

            If Not Util.VerificaDiretorio(GravaArquivoEm.Trim) Then
                MsgBox("Verifique pasta para gravar XML", vbCritical, sTitulo)
                Exit Function
            End If

            '1 - INI <ide>
            '1.1 - B02 <cUF>
            If Trim(cUF) = "" Then
                MsgBox("O campo 'CÓDIGO DO UF' do EMITENTE, deverá ser informado de forma correta. ", vbCritical, "Erro na criação de sua NF-e")
                Exit Function
            Else
                cUF = CDbl(cUF).ToString("00")
            End If

            '1.1 - B03 <cNF>
            If Trim(CodNumerico) = "" Then
                MsgBox("O campo 'CÓDIGO DA NFe', deverá ser informado de forma correta. ", vbCritical, "Erro na criação de sua NF-e")
                Exit Function
            Else
                ' Padded to eight digits, for example "1234" becomes "00001234". This padded value
                ' goes into both the access key and cNF.
                CodNumerico = CDbl(CodNumerico).ToString("00000000")
            End If

            '1.1 - B04 <natOp>
            If Trim(natOp) = "" Then
                MsgBox("O campo 'DESCRIÇÃO DA NATUREZA DA OPERAÇÂO', deverá ser informado de forma correta. ", vbCritical, "Erro na criação de sua NF-e")
                Exit Function
            Else
                natOp = TiraAcentos(natOp)
                ' Accents are removed first, then FormataCampo is called with a length of 60 for
                ' this field.
                natOp = FormataCampo(natOp, FormatarEM.Texto, 60)
            End If

            '1.1 - B06 <mod>
            If Trim(Modelo) = "" Then
                MsgBox("O campo 'MODELO DA NFe', deverá ser informado de forma correta. ", vbCritical, "Erro na criação de sua NF-e")
                Exit Function
            Else
                ' Modelo must be normalized to two digits before it is compared with "55" further
                ' down.
                Modelo = CDbl(Modelo).ToString("00")
            End If

            '1.1 - B07 <serie>
            If Trim(Serie) = "" Then
                MsgBox("O campo 'SÉRIE DA NFe', deverá ser informado de forma correta. ", vbCritical, "Erro na criação de sua NF-e")
                Exit Function
            Else
                ' The series is written without leading zeros, for example "001" becomes "1".
                Serie = CInt(Serie).ToString("0")
            End If

            '1.1 - B09 <dhEmi>
            If Trim(DataHoraEmissao) = "" Then
                MsgBox("O campo 'DATA/EMISSÃO', deverá ser informado de forma correta. ", vbCritical, "Erro na criação de sua NF-e")
                Exit Function
            Else
                ' The emission date is formatted with the time zone before the access key is built
                ' from it, so the key and dhEmi use the same value.
                DataHoraEmissao = FormataCampo(DataHoraEmissao, FormatarEM.DataHora, , TZD)
            End If

            '1.1 - B10 <dhSaiEnt>
            If Modelo = "55" Then
                If Trim(DataHoraSaidaEntrada) <> "" Then
                    DataHoraSaidaEntrada = FormataCampo(DataHoraSaidaEntrada, FormatarEM.DataHora, , TZD)
                End If
            Else
                ' Only model 55 keeps a departure/entry date. For other models the value is
                ' blanked, so no dhSaiEnt tag is written.
                DataHoraSaidaEntrada = ""
            End If

            '1.1 - B12 <cMunFG>
            If Trim(cMunFG) = "" Then
                MsgBox("O campo 'CÒDIGO DO MUNICÍPIO GERADOR DA NFe', deverá ser informado de forma correta. ", vbCritical, "Erro na criação de sua NF-e")
                Exit Function
            End If

            '1.1 - B21 <tpEmis>
            If Trim(TpEmis) = "" Then
                MsgBox("O campo 'FORMATO NORMAL OU CONTINGÊNCIA', deverá ser informado de forma correta. ", vbCritical, "Erro na criação de sua NF-e")
                Exit Function
            End If

            '1.1 - B24 <tpAmb>
            If Trim(IdAmbiente) = "" Then
                MsgBox("O campo 'PRODUÇÃO ou HOMOLOGAÇÃO', deverá ser informado de forma correta. ", vbCritical, "Erro na criação de sua NF-e")
                Exit Function
            End If

            '1.1 - B26 <procYmi>
            If Trim(Processo) = "" Then
                MsgBox("O campo 'Identificador do processo de emissão da NF-e: 0 - emissão de NF-e com aplicativo do contribuinte; 1 - emissão de NF-e avulsa pelo Fisco; 2 - emissão de NF-e avulsa, pelo contribuinte com seu certificado digital, através do site do Fisco; 3- emissão NF-e pelo contribuinte com aplicativo fornecido pelo Fisco.', deverá ser informado de forma correta. ", vbCritical, "Erro na criação de sua NF-e , USE VALOR (Zero-0) como padrão.")
                Exit Function
            End If

            '1.1 - B27 <verProc>
            If Trim(Versao) = "" Then
                MsgBox("O campo 'VERSÃO DO APLICATIVO EMISSOR DA NFe', deverá ser informado de forma correta. ", vbCritical, "Erro na criação de sua NF-e")
                Exit Function
            Else
                Versao = FormataCampo(Versao, FormatarEM.Texto, 20)
            End If

            '1.1 - H08 - <dhCont>
            If ContigenciaDataHora.Trim <> "" And IsDate(ContigenciaDataHora) Then
                ' Contingency data is used only when the date is non-empty and parses as a date.
                ' Otherwise it is ignored without any message, and no dhCont or xJust is written.
                ContigenciaDataHora = FormataCampo(ContigenciaDataHora, FormatarEM.DataHora, , TZD)

                ' Once a contingency date is accepted, a justification is required.
                If ContigenciaJustifica.Trim <> "" Then
                    ContigenciaJustifica = TiraAcentos(ContigenciaJustifica)
                Else
                    MsgBox("Informar Justificatica da contigencia", vbCritical, sTitulo)
                    Exit Function
                End If
            End If

            'Trata chave NFE
            ChaveGerada = Trim(TELVARIX_ChaveNFE(cUF, CodNumerico, DataHoraEmissao, CNPJ, Modelo, Serie, NumNF, TpEmis))
            ' An empty key stops the call before any file is created. The key is also the file
            ' name ("<key>-NFe.xml") and, with the prefix "NFe", the infNFe Id attribute.
            If ChaveGerada = "" Then
                Return False
            Else
                blnRet = True
            End If

            '2 - INI        Grupo de identificação da NF-e
            SW = File.CreateText(GravaArquivoEm & ChaveGerada & "-NFe.xml")
            '2.1 - INI      Grupo de informação da NF-e
            SW.WriteLine("<?xml version=""1.0"" encoding=""UTF-8""?>")
            ' The default namespace applies to every element written after this line.
            SW.WriteLine("<NFe xmlns=""http://www.portalfiscal.inf.br/nfe"">")
            SW.WriteLine("<infNFe Id=""NFe" & ChaveGerada & """ versao=""" & VersaoXML & """>")

            '3 - INI    Identificação da NF-e
            SW.WriteLine("<ide>")

            '3.1 - Código do UF do emitente do Documento Fiscal
            SW.WriteLine("<cUF>" & cUF & "</cUF>")

            '3.2 - Código numérico que compõe a Chave de Acesso
            SW.WriteLine("<cNF>" & CodNumerico & "</cNF>")

            '3.3 - Descrição da Natureza da Operação
            SW.WriteLine("<natOp>" & natOp & "</natOp>")

            '3.4 - Modelo do Documento Fiscal
            SW.WriteLine("<mod>" & Modelo & "</mod>")

            '3.5 - Série do Documento Fiscal
            SW.WriteLine("<serie>" & Serie & "</serie>")

            '3.6 - Número do Documento Fiscal
            SW.WriteLine("<nNF>" & NumNF & "</nNF>")

            '3.7 - Data e hora de emissão do Documento Fiscal
            SW.WriteLine("<dhEmi>" & DataHoraEmissao & "</dhEmi>")

            '3.8 - Data e hora de saída ou da entrada da mercadoria/produto
            If DataHoraSaidaEntrada.Trim <> "" Then SW.WriteLine("<dhSaiEnt>" & DataHoraSaidaEntrada & "</dhSaiEnt>")

            '3.9 - Tipo do Documento Fiscal (0 - entrada; 1 - saída)
            SW.WriteLine("<tpNF>" & TipoNF & "</tpNF>")

            '3.10 - Identificador de local de destino da operação
            SW.WriteLine("<idDest>" & DestinoOperacao & "</idDest>")

            '3.11 - Código do Município de Ocorrência do Fato Gerador
            SW.WriteLine("<cMunFG>" & cMunFG & "</cMunFG>")

            '3.13 - Formato de impressão do DANFE
            SW.WriteLine("<tpImp>" & FormatoImpressao & "</tpImp>")

            '3.13 - Forma de emissão da NF-e
            SW.WriteLine("<tpEmis>" & TpEmis & "</tpEmis>")

            '3.14 - Dígito Verificador da Chave de Acesso da NF-e
            SW.WriteLine("<cDV>" & DV & "</cDV>")

            '3.15 - Identificação do Ambiente (1-Produção, 2-Homologação)
            SW.WriteLine("<tpAmb>" & IdAmbiente & "</tpAmb>")

            '3.16 - Finalidade da emissão da NF-e (1-Normal, 2-Complementar, 3-de Ajuste, 4-Devolução de Mercadoria)
            SW.WriteLine("<finNFe>" & Finalidade & "</finNFe>")

            '3.17 - Indica operação com consumidor final(0-Normal; 1-Consumidor final)
            SW.WriteLine("<indFinal>" & IndicaOperacao & "</indFinal>")

            '3.18 - Indica presença do comprador no estabelecimento comercial no momento da operação (0-Não se aplica, 1-Operação Presencial, 2-Nao presencial (internet) e 3-Nao presencial (Telefone/Tele-atendimento))
            SW.WriteLine("<indPres>" & IndicadorPresenca & "</indPres>")

            '3.18B - 1.1 - B25a <indIntermed> - Indica se a operação tem intermediador.
            If indIntermed.Trim <> "" Then SW.WriteLine("<indIntermed>" & indIntermed & "</indIntermed>")

            '3.19 - Processo de emissão da NF-e (0-Aplicação do Contribuinte, 1-Avulsa pelo Fisco, 2-Avulsa pelo Contribuinte e 3-Contribuinte pelo Fisco)
            SW.WriteLine("<procEmi>" & Processo & "</procEmi>")

            '3.20 - Versao do aplicativo
            SW.WriteLine("<verProc>" & Versao & "</verProc>")

            '3.23 - Data e hora da entrada em contingência
            If ContigenciaDataHora.Trim <> "" And IsDate(ContigenciaDataHora) Then
                ' This condition repeats the check made during validation, so dhCont and xJust are
                ' written only when the validation accepted them.
                SW.WriteLine("<dhCont>" & FormataCampo(ContigenciaDataHora.Trim, FormatarEM.DataHora, , TZD) & "</dhCont>")
                ' Accents were already removed during validation. Here the text is also
                ' uppercased.
                SW.WriteLine("<xJust>" & ContigenciaJustifica.Trim.ToUpper & "</xJust>")
            End If

            '3.24/25/26 INI    REFERENCIADO
            '           3.24 <refECF>
            If REF_Ecf.RefECF.Count > 0 Then
                ' Each ECF reference gets its own NFref. The list is cleared after writing so the
                ' next invoice does not repeat these references.
                For X = 0 To REF_Ecf.RefECF.Count - 1
                    SW.WriteLine("<NFref>")
                    SW.WriteLine("<refECF>")
                    SW.WriteLine("<mod>" & REF_Ecf.RefECF(X).modelo & "</mod>")
                    SW.WriteLine("<nECF>" & REF_Ecf.RefECF(X).Numero_ECF.Trim & "</nECF>")
                    SW.WriteLine("<nCOO>" & REF_Ecf.RefECF(X).Numero_COO.Trim & "</nCOO>")
                    SW.WriteLine("</refECF>")
                    SW.WriteLine("</NFref>")
                Next

                'Apaga Lista
                REF_Ecf.RefECF.Clear()
            End If

            '           3.25 <refNFe> 
            '           3.26 <refNF>
            If REF_NFe.RefNFe.Count > 0 Then
                For X = 0 To REF_NFe.RefNFe.Count - 1
                    ' An NFref wrapper is opened only for an entry with an access key, or with
                    ' both a number and a CNPJ. The same test closes it at the end of the loop, so
                    ' both conditions must stay identical or the tags will not balance. Entries
                    ' that fail the test are skipped without any message.
                    If (Trim(REF_NFe.RefNFe(X).chaveacesso) <> "" Or (Trim(REF_NFe.RefNFe(X).nnf) <> "" And Trim(TiraPonto(REF_NFe.RefNFe(X).cnpj)) <> "")) Then SW.WriteLine("<NFref>")
                    ' When an access key is present it takes precedence, and the refNF fields of
                    ' that entry are ignored.
                    If Trim(REF_NFe.RefNFe(X).chaveacesso) <> "" Then
                        SW.WriteLine("<refNFe>" & Trim(REF_NFe.RefNFe(X).chaveacesso) & "</refNFe>")
                    Else
                        If (Trim(REF_NFe.RefNFe(X).nnf) <> "" And Trim(TiraPonto(REF_NFe.RefNFe(X).cnpj)) <> "") Then
                            SW.WriteLine("<refNF>")
                            SW.WriteLine("<cUF>" & REF_NFe.RefNFe(X).cUF & "</cUF>")
                            ' aamm is parsed as a date and written as two-digit year followed by
                            ' two-digit month (yyMM).
                            SW.WriteLine("<AAMM>" & Format(CDate(REF_NFe.RefNFe(X).aamm), "yyMM") & "</AAMM>")
                            SW.WriteLine("<CNPJ>" & TiraPonto(REF_NFe.RefNFe(X).cnpj) & "</CNPJ>")
                            SW.WriteLine("<mod>" & REF_NFe.RefNFe(X).mod & "</mod>")
                            SW.WriteLine("<serie>" & REF_NFe.RefNFe(X).serie & "</serie>")
                            SW.WriteLine("<nNF>" & REF_NFe.RefNFe(X).nnf & "</nNF>")
                            SW.WriteLine("</refNF>")
                        End If
                    End If
                    If (Trim(REF_NFe.RefNFe(X).chaveacesso) <> "" Or (Trim(REF_NFe.RefNFe(X).nnf) <> "" And Trim(TiraPonto(REF_NFe.RefNFe(X).cnpj)) <> "")) Then SW.WriteLine("</NFref>")
                Next

                'Apaga Lista
                REF_NFe.RefNFe.Clear()
            End If

            '           3.27 <refNFP>
            If REF_Produtor.RefProdutor.Count > 0 Then
                ' Only the first producer reference is written. The Clear below discards any
                ' others in the list.
                SW.WriteLine("<NFref>")
                SW.WriteLine("<refNFP>")
                SW.WriteLine("<cUF>" & REF_Produtor.RefProdutor(0).cUF & "</cUF>")
                SW.WriteLine("<AAMM>" & Format(CDate(REF_Produtor.RefProdutor(0).aamm), "yyMM") & "</AAMM>")
                ' CNPJ is preferred. CPF is written only when CNPJ is empty.
                If REF_Produtor.RefProdutor(0).cnpj <> "" Then
                    SW.WriteLine("<CNPJ>" & TiraPonto(REF_Produtor.RefProdutor(0).cnpj) & "</CNPJ>")
                Else
                    SW.WriteLine("<CPF>" & TiraPonto(REF_Produtor.RefProdutor(0).cpf) & "</CPF>")
                End If
                SW.WriteLine("<IE>" & TiraPonto(REF_Produtor.RefProdutor(0).ie) & "</IE>")
                SW.WriteLine("<mod>" & REF_Produtor.RefProdutor(0).mod & "</mod>")
                SW.WriteLine("<serie>" & REF_Produtor.RefProdutor(0).serie & "</serie>")
                SW.WriteLine("<nNF>" & REF_Produtor.RefProdutor(0).nnf & "</nNF>")
                SW.WriteLine("</refNFP>")
                SW.WriteLine("</NFref>")

                'Apaga Lista
                REF_Produtor.RefProdutor.Clear()
            End If
            '3.24/25/26 FIM    REFERENCIADO

            '3 - FIM    Identificação da NF-e 
            SW.WriteLine("</ide>")

            blnRet = True

        Catch Ex As Exception
            MsgBox(Ex.Message, vbCritical, sTitulo)
            ' Closing the stream here leaves the partly written file on disk.
            If SW IsNot Nothing Then SW.Close()
            blnRet = False
        End Try

        Return blnRet

    End Function

    ''' <summary>
    ''' Must run after TELVARIX_INICIA_XML and any section writers. It closes infNFe and NFe, then
    ''' closes the stream. If the stream is missing or already closed, the error is only shown in a
    ''' message box.
    ''' </summary>
    Public Sub TELVARIX_FECHA_XML()
        Try
            '2.1 - FIM      Grupo de informação da NF-e
            SW.WriteLine("</infNFe>")

            '2 - FIM        Grupo de identificação da NF-e
            SW.WriteLine("</NFe>")

            SW.Flush()
            SW.Close()

        Catch Ex As Exception
            MsgBox(Ex.Message, vbCritical, sTitulo)
        End Try
    End Sub


    ''' <summary>
    ''' Writes the export group into the stream opened by TELVARIX_INICIA_XML, so it must be called
    ''' before TELVARIX_FECHA_XML. Values are written exactly as given. xLocDespacho is optional.
    ''' Write errors are not caught here.
    ''' </summary>
    Public Function TELVARIX_Exporta(ByVal UFSaidaPais As String, ByVal xLocExporta As String, ByVal xLocDespacho As String) As Boolean
        SW.WriteLine("<exporta>")
        SW.WriteLine("<UFSaidaPais>" & UFSaidaPais & "</UFSaidaPais>")
        SW.WriteLine("<xLocExporta>" & xLocExporta & "</xLocExporta>")
        If Trim(xLocDespacho) <> "" Then SW.WriteLine("<xLocDespacho>" & xLocDespacho & "</xLocDespacho>")
        SW.WriteLine("</exporta>")
        Return True
    End Function
End Class
