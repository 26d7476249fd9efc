' Writes the emitter block (emit), the recipient block (dest) and the autXML list of an NF-e XML,
' line by line, to the class's shared writer SW, so each call must come at the point in the
' document where its block belongs. The two main functions first check and normalize their
' parameters with the helper routines FormataCampo, TiraPonto, TiraAcentos and TiraBranco. On the
' first blank required field they show a MsgBox and return False. Otherwise they write their tags
' in a fixed order and return True. The autXML list needs three calls in order:
' TELVARIX_Obter_XML_Abre, then TELVARIX_Obter_XML once per entry, then TELVARIX_Obter_XML_Fecha.
Imports System.IO

Partial Public Class TELVARIX_GERAXML

    ' Classes para montar o XML *************************************************************************************
    Public Function TELVARIX_Emitente(ByVal CNPJ As String, ByVal Nome As String, ByVal Fantasia As String,
                                  ByVal Logradouro As String, ByVal Numero As String,
                                  ByVal Complemento As String, ByVal Bairro As String,
                                  ByVal CodMunicipio As String,
                                  ByVal Municipio As String,
                                  ByVal UF As String, ByVal CEP As String, ByVal Telefone As String,
                                  ByVal IE As String, ByVal IEst As String, ByVal IM As String, ByVal CNAE As String,
                                  ByVal CRT As CRT_RegimeTributario,
                                  Optional ByVal CodPais As String = "1058",
                                  Optional ByVal NomePais As String = "BRASIL"
                                  ) As Boolean
        ' The result starts as False, so every Exit Function and every caught exception returns
        ' False; only reaching the end of the Try sets True.
        TELVARIX_Emitente = False
        Try

            ' Teste os Campos que não podem ser nulos
            If Trim(CNPJ) = "" Then
                MsgBox("O campo 'CÓDIGO DO CNPJ' do EMITENTE, deverá ser informado de forma correta. ",
                       vbCritical, "Erro na criação de sua NF-e")
                Exit Function
            End If
            ' CNPJ is only trimmed. Unlike CEP and IE, it does not go through TiraPonto, so it is
            ' written exactly as the caller typed it, minus the surrounding spaces.
            CNPJ = CStr(Trim(CNPJ))

            If Trim(Nome) = "" Then
                MsgBox("O campo 'NOME' do EMITENTE, deverá ser informado de forma correta. ",
                       MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Function
            End If
            ' FormataCampo runs before TiraAcentos here, while Complemento below uses the opposite
            ' order.
            Nome = CStr(FormataCampo(Nome, FormatarEM.Texto, 120, eTZD.TZD_Brasilia)) 'ANT 60
            Nome = CStr(TiraAcentos(Nome))

            ' Fantasia is optional; when it is blank it is left unformatted and the xFant tag is
            ' omitted further down.
            If Trim(Fantasia) = "" Then
                ' Não Ativo.
            Else
                Fantasia = CStr(FormataCampo(Fantasia, FormatarEM.Texto, 60, eTZD.TZD_Brasilia))
            End If

            If Trim(Logradouro) = "" Then
                MsgBox("O campo 'LOGRADOURO' do EMITENTE, deverá ser informado de forma correta. ",
                       MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Function
            End If
            Logradouro = CStr(FormataCampo(Logradouro, FormatarEM.Texto, 120, eTZD.TZD_Brasilia))

            ' A blank number becomes the literal "S/N", so the nro tag is always written.
            If Trim(Numero) = "" Then
                ' Em caso de ausencia colocar 'S/N'
                Numero = "S/N"
            Else
                Numero = CStr(FormataCampo(Numero, FormatarEM.Texto, 60, eTZD.TZD_Brasilia))
            End If

            ' Complemento is optional; when it is blank it is not formatted, and xCpl is written
            ' later only when the value is not an empty string.
            If Trim(Complemento) <> "" Then
                Complemento = Trim(CStr(TiraAcentos(Complemento)))
                Complemento = CStr(FormataCampo(Complemento, FormatarEM.Texto, 60, eTZD.TZD_Brasilia))
            End If

            If Trim(Bairro) = "" Then
                MsgBox("O campo 'BAIRRO' do EMITENTE, deverá ser informado de forma correta. ",
                       MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Function
            End If
            Bairro = CStr(FormataCampo(Bairro, FormatarEM.Texto, 120, eTZD.TZD_Brasilia))

            If Trim(CodMunicipio) = "" Then
                MsgBox("O campo 'CÓDIGO DO MUNICÍPIO' do EMITENTE, deverá ser informado de forma correta. ",
                       MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Function
            Else
                ' The municipality code is required and is passed through FormataCampo with 7.
                ' Unlike the recipient's code, it is not passed through TiraPonto.
                CodMunicipio = CStr(FormataCampo(CodMunicipio, FormatarEM.Texto, 7, eTZD.TZD_Brasilia)) 'ANT 7
            End If


            If Trim(Municipio) = "" Then
                MsgBox("O campo 'NOME DO MUNICÍPIO' do EMITENTE, deverá ser informado de forma correta. ",
                       MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Function
            End If
            Municipio = CStr(FormataCampo(Municipio, FormatarEM.Texto, 120, eTZD.TZD_Brasilia))

            If Trim(UF) = "" Then
                MsgBox("O campo 'SIGLA DO UF' do EMITENTE, deverá ser informado de forma correta. ",
                       MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Function
            End If
            UF = CStr(FormataCampo(UF, FormatarEM.Texto, 2, eTZD.TZD_Brasilia))

            'CEP -  8 digitos
            If Len(Trim(CEP)) < 8 Then
                MsgBox("O campo 'CEP' do EMITENTE, deverá ser informado de forma correta. ",
                       MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Function
            Else
                If Trim(CEP) <> "" Then
                    CEP = CStr(TiraPonto(CEP))
                    CEP = CStr(FormataCampo(CEP, FormatarEM.Texto, 8, eTZD.TZD_Brasilia))
                End If
            End If

            ' The defaults "1058" and "BRASIL" fill cPais and xPais. A caller that passes ""
            ' explicitly makes the code skip that field and omit its tag.
            If (Trim(CodPais) <> "") Then
                CodPais = CStr(FormataCampo(CodPais, FormatarEM.Texto, 4, eTZD.TZD_Brasilia))
            End If

            If (Trim(NomePais) <> "") Then
                NomePais = CStr(FormataCampo(NomePais, FormatarEM.Texto, 60, eTZD.TZD_Brasilia))
            End If

            ' The phone goes through TiraPonto, then TiraAcentos, then TiraBranco, and only then
            ' through FormataCampo.
            If Trim(Telefone) <> "" Then
                Telefone = CStr(TiraBranco(TiraAcentos(TiraPonto(Telefone))))
                Telefone = CStr(FormataCampo(Telefone, FormatarEM.Texto, 14, eTZD.TZD_Brasilia))
            End If

            ' IE is required. It is passed to FormataCampo with 13, whereas the recipient's IE
            ' uses 14.
            If Trim(IE) = "" Then
                MsgBox("O campo 'INSCRIÇÃO ESTADUAL' do EMITENTE, deverá ser informado de forma correta. ",
                       MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Function
            Else
                IE = CStr(TiraPonto(IE))
                IE = CStr(FormataCampo(IE, FormatarEM.Texto, 13, eTZD.TZD_Brasilia)) 'Ant 14
            End If

            If Trim(IEst) <> "" Then
                IEst = CStr(FormataCampo(IEst, FormatarEM.Texto, 14, eTZD.TZD_Brasilia))
            End If


            ' IM and CNAE are handled as a pair. CNAE is formatted and written only when IM is not
            ' blank, so a CNAE given without an IM is dropped.
            If Trim(IM) <> "" Then
                IM = CStr(FormataCampo(IM, FormatarEM.Texto, 15, eTZD.TZD_Brasilia))
                CNAE = CStr(FormataCampo(CNAE, FormatarEM.Texto, 7, eTZD.TZD_Brasilia)) ' ANT 7
            End If

            ' The tag order written from here on is fixed; reordering these lines changes the
            ' element order in the output.
            SW.WriteLine("<emit>")
            SW.WriteLine("<CNPJ>" & CNPJ & "</CNPJ>")
            SW.WriteLine("<xNome>" & Nome & "</xNome>")

            If Trim(Fantasia) <> "" Then
                SW.WriteLine("<xFant>" & Fantasia & "</xFant>")
            End If

            SW.WriteLine("<enderEmit>")

            SW.WriteLine("<xLgr>" & Logradouro & "</xLgr>")
            SW.WriteLine("<nro>" & Numero & "</nro>")

            If Complemento <> "" Then
                SW.WriteLine("<xCpl>" & Complemento & "</xCpl>")
            End If

            SW.WriteLine("<xBairro>" & Bairro & "</xBairro>")
            SW.WriteLine("<cMun>" & CodMunicipio & "</cMun>") ' Gravar codigo do Municipio.
            SW.WriteLine("<xMun>" & Municipio & "</xMun>")
            SW.WriteLine("<UF>" & UF & "</UF>")
            If Trim(CEP) <> "" Then
                SW.WriteLine("<CEP>" & CEP & "</CEP>")
            End If
            If Trim(CodPais) <> "" Then
                SW.WriteLine("<cPais>" & CodPais & "</cPais>")
            End If
            If Trim(NomePais) <> "" Then
                SW.WriteLine("<xPais>" & NomePais & "</xPais>")
            End If
            If Telefone <> "" Then
                SW.WriteLine("<fone>" & Telefone & "</fone>")
            End If
            SW.WriteLine("</enderEmit>")
            SW.WriteLine("<IE>" & IE & "</IE>")
            If IEst <> "" Then
                SW.WriteLine("<IEST>" & IEst & "</IEST>")
            End If
            If IM <> "" Then
                SW.WriteLine("<IM>" & IM & "</IM>")
                SW.WriteLine("<CNAE>" & CNAE & "</CNAE>")
            End If

            ' Concatenating the enum with & writes its underlying numeric value, not the member
            ' name.
            SW.WriteLine("<CRT>" & CRT & "</CRT>")
            SW.WriteLine("</emit>")

            TELVARIX_Emitente = True

        Catch ex As Exception
            ' Any exception, including one raised by SW or a helper, is shown and the result stays
            ' False. Tags already written to SW before the failure remain in the output.
            MsgBox("Erro Destinatario " & ex.Message, vbCritical, sTitulo)
        End Try

    End Function
    ''' <summary>
    ''' Checks and normalizes the recipient's data and writes the dest element. Unlike the emitter
    ''' function, only the contributor IE rule and a short idEstrangeiro stop it. Blank names and
    ''' address fields are accepted and control which tags are omitted.
    ''' </summary>
    Public Function TELVARIX_Destinatario(ByVal CNPJCPF As String, ByVal Nome As String,
             ByVal Logradouro As String, ByVal numero As String, ByVal Complemento As String, ByVal Bairro As String,
             ByVal CodMunicipio As String,
             ByVal Municipio As String, ByVal UF As String, ByVal CEP As String, ByVal Telefone As String,
                                      ByVal IndicadorIEDest As indIEDest,
             ByVal IE As String, ByVal Suframa As String, ByVal InscricaoMunicipal As String, ByVal Email As String,
                                      Optional ByVal idEstrangeiro As String = "",
                                      Optional ByVal CodPais As String = "1058",
                                      Optional ByVal NomePais As String = "BRASIL"
                                      ) As Boolean
        TELVARIX_Destinatario = False
        Try

            ' O P-ICM01 - Erro de Schema validação (Schema / DTD)
            If IndicadorIEDest = indIEDest.ContribuinteICMS Then
                If IE.Trim = "" Or IE.Trim = "ISENTO" Then
                    MsgBox("IndicadorIEDest : " & CStr(IndicadorIEDest) & " é necessário informar a IE do destinatario", vbCritical, sTitulo)
                    Exit Function
                End If

            End If

            ' Teste os Campos que não podem ser nulos
            CNPJCPF = Trim(CStr(TiraPonto(TiraAcentos(CNPJCPF))))


            ' The foreign id is formatted and stripped of accents before the length check. A
            ' trimmed result shorter than 5 characters, such as "AB12", rejects the recipient.
            If (Trim(idEstrangeiro) <> "") Then
                idEstrangeiro = CStr(FormataCampo(idEstrangeiro, FormatarEM.Texto, 20, eTZD.TZD_Brasilia))
                idEstrangeiro = CStr(TiraAcentos(idEstrangeiro))
                If Len(Trim(idEstrangeiro)) < 5 Then
                    MsgBox("Identificação do Estrangeiro,Informar minimo 5 caracteres", vbCritical, sTitulo)
                    Exit Function
                End If
            End If

            ' Here a blank Nome is accepted and left as is. Later, xNome is skipped when Nome is
            ' blank, and the whole enderDest block is skipped when Logradouro is blank.
            If Trim(Nome) = "" Then
                ' P-ICM02 
            Else
                Nome = CStr(FormataCampo(Nome, FormatarEM.Texto, 120, eTZD.TZD_Brasilia)) ' ANT 50
                Nome = CStr(TiraAcentos(Nome))
            End If

            If Trim(Logradouro) = "" Then
                ' P-ICM02 
            Else
                Logradouro = CStr(FormataCampo(Logradouro, FormatarEM.Texto, 120, eTZD.TZD_Brasilia)) ' ANT 34
                Logradouro = CStr(TiraAcentos(Logradouro))
            End If

            ' TiraPonto runs before the blank test, so a value that TiraPonto reduces to an empty
            ' string also becomes "S/N".
            If TiraPonto(Trim(numero)) = "" Then
                ' Em caso de ausencia colocar 'S/N'
                numero = "S/N"
            Else
                numero = CStr(TiraPonto(numero))
                numero = CStr(FormataCampo(numero, FormatarEM.Texto, 60, eTZD.TZD_Brasilia)) ' ANT 7
            End If

            If Trim(Complemento) <> "" Then
                Complemento = CStr(FormataCampo(Complemento, FormatarEM.Texto, 60, eTZD.TZD_Brasilia))
                Complemento = CStr(TiraAcentos(Complemento))
            End If

            If Trim(Bairro) = "" Then
                'P - ICM02
            Else
                Bairro = CStr(FormataCampo(Bairro, FormatarEM.Texto, 120, eTZD.TZD_Brasilia)) ' ANT 30
                Bairro = CStr(TiraAcentos(Bairro))
            End If

            If Trim(CodMunicipio) = "" Then
                'P - ICM02
            Else
                ' The code is formatted first and then passed through TiraPonto, which is the
                ' opposite of the order used for CEP and CodPais.
                CodMunicipio = CStr(FormataCampo(CodMunicipio, FormatarEM.Texto, 7, eTZD.TZD_Brasilia)) ' ANT 7
                CodMunicipio = CStr(TiraPonto(CodMunicipio))
            End If

            If Trim(Municipio) = "" Then
                'P - ICM02
            Else
                Municipio = CStr(TiraAcentos(Municipio))
                Municipio = CStr(FormataCampo(Municipio, FormatarEM.Texto, 120, eTZD.TZD_Brasilia)) ' ANT 30
            End If

            If Trim(UF) = "" Then
                'P - ICM02
            Else
                UF = CStr(FormataCampo(UF, FormatarEM.Texto, 2, eTZD.TZD_Brasilia))
            End If

            ' A blank CEP is accepted here. The CEP tag inside enderDest is still written, even
            ' when it is empty.
            If Trim(CEP) = "" Then
                'P - ICM02
            Else
                CEP = CStr(TiraPonto(CEP))
                CEP = CStr(FormataCampo(CEP, FormatarEM.Texto, 8, eTZD.TZD_Brasilia))
            End If


            If Trim(CodPais) <> "" Then
                CodPais = CStr(TiraPonto(CodPais))
                CodPais = CStr(FormataCampo(CodPais, FormatarEM.Texto, 4, eTZD.TZD_Brasilia))
            End If


            If Trim(NomePais) <> "" Then
                NomePais = CStr(TiraAcentos(NomePais))
                NomePais = CStr(FormataCampo(NomePais, FormatarEM.Texto, 60, eTZD.TZD_Brasilia))
            End If


            If Trim(Telefone) <> "" Then
                Telefone = CStr(TiraBranco(TiraAcentos(TiraPonto(Telefone))))
                Telefone = CStr(FormataCampo(Telefone, FormatarEM.Texto, 14, eTZD.TZD_Brasilia))
            End If

            ' IE is upper-cased only after the contributor check at the top. That check has
            ' already run on the original text.
            If Trim(IE) = "" Then
            Else
                IE = CStr(TiraPonto(IE))
                IE = CStr(FormataCampo(IE, FormatarEM.Texto, 14, eTZD.TZD_Brasilia))
                IE = UCase(IE)
            End If

            If Trim(Suframa) <> "" Then
                Suframa = CStr(TiraPonto(Suframa))
                Suframa = CStr(FormataCampo(Suframa, FormatarEM.Texto, 9, eTZD.TZD_Brasilia))
            End If

            If Trim(Email) <> "" Then
                Email = CStr(TiraAcentos(Email.Trim))
                Email = CStr(FormataCampo(Email, FormatarEM.Texto, 60, eTZD.TZD_Brasilia))
            End If

            ' From here on, values are only written. All rejections have already happened, so a
            ' False result after this point can only come from an exception.
            SW.WriteLine("<dest>")

            ' A UF of "EX" selects the foreign id and ignores CNPJCPF; a blank foreign id gives an
            ' empty idEstrangeiro element. For any other UF, the length decides the tag: 14 digits
            ' give CNPJ, while 11 digits, or an empty string, give CPF.
            If UF.Trim = "EX" Then
                If (Trim(idEstrangeiro) <> "") Then
                    SW.WriteLine("<idEstrangeiro>" & Trim(idEstrangeiro) & "</idEstrangeiro>")
                Else
                    SW.WriteLine("<idEstrangeiro/>")

                End If
            Else
                If Len(CNPJCPF) > 11 Then
                    SW.WriteLine("<CNPJ>" & CNPJCPF & "</CNPJ>")
                Else
                    SW.WriteLine("<CPF>" & CNPJCPF & "</CPF>")
                End If
            End If

            If Not (Nome.Trim = "") Then SW.WriteLine("<xNome>" & Nome & "</xNome>")

            ' The address block depends only on Logradouro. Inside it, xBairro, cMun, xMun, UF and
            ' CEP are written even when they are blank.
            If Not (Logradouro.Trim = "") Then

                SW.WriteLine("<enderDest>")
                SW.WriteLine("<xLgr>" & Logradouro & "</xLgr>")
                SW.WriteLine("<nro>" & numero & "</nro>")

                If Complemento <> "" Then
                    SW.WriteLine("<xCpl>" & Complemento & "</xCpl>")
                End If

                SW.WriteLine("<xBairro>" & Bairro & "</xBairro>")

                SW.WriteLine("<cMun>" & CodMunicipio & "</cMun>")

                SW.WriteLine("<xMun>" & Municipio & "</xMun>") 'Gravar nome do municipio.

                SW.WriteLine("<UF>" & UF & "</UF>")

                SW.WriteLine("<CEP>" & CEP & "</CEP>")

                If (CodPais <> "") Then SW.WriteLine("<cPais>" & CodPais & "</cPais>")
                If (NomePais <> "") Then SW.WriteLine("<xPais>" & NomePais & "</xPais>")
                If Telefone <> "" Then SW.WriteLine("<fone>" & Telefone & "</fone>")
                SW.WriteLine("</enderDest>")
            End If

            'M05 - opção dos 3 tipos de contribuintes
            SW.WriteLine("<indIEDest>" & CStr(IndicadorIEDest) & "</indIEDest>")
            ' The IE tag is written only for a contributor whose IE is numeric. An IE supplied for
            ' any other indicator is never written.
            If IndicadorIEDest = indIEDest.ContribuinteICMS Then If IsNumeric(IE) Then SW.WriteLine("<IE>" & IE.Trim & "</IE>")
            If Not (Suframa.Trim = "") Then SW.WriteLine("<ISUF>" & Suframa & "</ISUF>")

            ' InscricaoMunicipal is written as given: it is not formatted or trimmed, and it is
            ' only tested for blankness.
            If Trim(InscricaoMunicipal) <> "" Then SW.WriteLine("<IM>" & InscricaoMunicipal & "</IM>")
            If Not (Email.Trim = "") Then SW.WriteLine("<email>" & Email & "</email>")
            SW.WriteLine("</dest>")

            TELVARIX_Destinatario = True

        Catch ex As Exception
            ' Any exception is shown and the result stays False. Tags already written to SW, such
            ' as the opening dest tag, remain.
            MsgBox("Erro Destinatario " & ex.Message, vbCritical, sTitulo)

        End Try

    End Function


    ''' <summary>
    ''' Opens the authorized-download list. Call this before any TELVARIX_Obter_XML and close it
    ''' with TELVARIX_Obter_XML_Fecha.
    ''' </summary>
    Public Sub TELVARIX_Obter_XML_Abre()
        SW.WriteLine("<autXML>")
    End Sub
    ''' <summary>
    ''' Writes one CPF or CNPJ entry. It must sit between TELVARIX_Obter_XML_Abre and
    ''' TELVARIX_Obter_XML_Fecha so that the entry lands inside autXML.
    ''' </summary>
    Public Function TELVARIX_Obter_XML(ByVal CNPJCPF As String) As Boolean
        TELVARIX_Obter_XML = False
        Try
            ' A value of 11 characters after Trim and TiraPonto becomes a CPF; for example,
            ' "12345678901" gives CPF. Anything else, including "12345678000199" or an empty
            ' string, becomes a CNPJ.
            If Len(TiraPonto(Trim(CNPJCPF))) = 11 Then
                SW.WriteLine("<CPF>" & TiraPonto(CNPJCPF).Trim & "</CPF>")
            Else
                SW.WriteLine("<CNPJ>" & TiraPonto(CNPJCPF).Trim & "</CNPJ>")
            End If
            TELVARIX_Obter_XML = True

        Catch ex As Exception
            ' The error is shown without a title and the result stays False. The caller must
            ' decide whether to continue, since the autXML list remains open.
            MsgBox(ex.Message, vbCritical)
            Exit Function

        End Try

    End Function

    ''' <summary>
    ''' Closes the list opened by TELVARIX_Obter_XML_Abre. Calling it without the opening call
    ''' leaves an unmatched tag.
    ''' </summary>
    Public Sub TELVARIX_Obter_XML_Fecha()
        SW.WriteLine("</autXML>")
    End Sub

End Class
