' Writes parts of an NF-e XML document, one line at a time, to the shared writer SW, which must
' already be open when any of these routines runs. TELVARIX_Total turns a set of monetary strings
' into formatted two-decimal text and emits the <total>/<ICMSTot> group. TELVARIX_Transporte emits
' the <transp> group with carrier, vehicle and volume data. The small routines add <infAdProd> and
' close an item's <imposto> and <det> elements. Elements land in the file in the order these calls
' are made, so callers must call them in document order. The Boolean functions report failure
' through a message box and a False result instead of throwing.
Imports System.IO
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows.Forms
Imports System.Xml

Partial Public Class TELVARIX_GERAXML

    ' ATENÇÂO NA CRIAÇÂO DO XML FOI UTILIZADO O BLOCO DE NOTAS DA MICROSOFT QUE USA O CONJUNTO DE CARACTERES UNICODE 


    ' *** 08/08/2017 - Inicio Alteração
    ' Clasula <total>     

    Function TELVARIX_Total(vBC As String, vICMS As String, vICMSDeson As String, vBCST As String, vST As String, vProd As String, _
                        vFrete As String, vSeg As String, VDesc As String, VII As String, vIPI As String, vPIS As String, _
                        vCOFINS As String, vOutro As String, vNF As String, vTotTrib As String, _
                        vFCPUFDest As String, vICMSUFDest As String, vICMSUFRemet As String, _
                        vFCP As String, vFCPST As String, vFCPSTRet As String, vIPIDevol As String) As Boolean
        ' Starts as False so that every early exit returns False: a missing vNF, or any exception
        ' such as CDbl failing on non-numeric text. It becomes True only at the last step.
        TELVARIX_Total = False

        'Monta a clasula <total>

        Try


            'Valor do FCP
            vFCP = Trim(vFCP)
            ' Every value field follows the same path. The text is trimmed. Non-blank text is
            ' parsed with CDbl under the current culture and printed with group separators and two
            ' decimals. Under a culture using "." for decimals, "1234.5" becomes "1,234.50". The
            ' result then goes through FormataCampo as a Valor with size 15. Text that cannot be
            ' parsed throws and is caught at the end, so nothing of <total> is written.
            If vFCP <> "" Then
                vFCP = CDbl(vFCP).ToString("###,###,##0.00")
                vFCP = TELVARIX_DIVERSOS.FormataCampo(vFCP, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                ' Blank input becomes the literal "0.00", which skips FormataCampo. The tag is
                ' still written, with a zero value.
                vFCP = "0.00"
            End If

            'Valor do FCP retido por Sub.Tribut.
            vFCPST = Trim(vFCPST)
            If vFCPST <> "" Then
                vFCPST = CDbl(vFCPST).ToString("###,###,##0.00")
                vFCPST = TELVARIX_DIVERSOS.FormataCampo(vFCPST, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vFCPST = "0.00"
            End If


            'Valor do FCP retido anteriormente por Sub.Tribut.
            vFCPSTRet = Trim(vFCPSTRet)
            If vFCPSTRet <> "" Then
                vFCPSTRet = CDbl(vFCPSTRet).ToString("###,###,##0.00")
                vFCPSTRet = TELVARIX_DIVERSOS.FormataCampo(vFCPSTRet, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vFCPSTRet = "0.00"
            End If

            'Valor do IPI devolvido
            vIPIDevol = Trim(vIPIDevol)
            If vIPIDevol <> "" Then
                vIPIDevol = CDbl(vIPIDevol).ToString("###,###,##0.00")
                vIPIDevol = TELVARIX_DIVERSOS.FormataCampo(vIPIDevol, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vIPIDevol = "0.00"
            End If


            'Valor do FCP UF Destino
            vFCPUFDest = Trim(vFCPUFDest)
            ' This is one of the three fields whose tags are guarded by a blank test further down.
            ' Because blank input is replaced with "0.00" here, that test can only skip the tag if
            ' FormataCampo returns blank text.
            If vFCPUFDest <> "" Then
                vFCPUFDest = CDbl(vFCPUFDest).ToString("###,###,##0.00")
                vFCPUFDest = TELVARIX_DIVERSOS.FormataCampo(vFCPUFDest, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vFCPUFDest = "0.00"
            End If

            'VICMS UF Destino
            vICMSUFDest = Trim(vICMSUFDest)
            If vICMSUFDest <> "" Then
                vICMSUFDest = CDbl(vICMSUFDest).ToString("###,###,##0.00")
                vICMSUFDest = TELVARIX_DIVERSOS.FormataCampo(vICMSUFDest, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vICMSUFDest = "0.00"
            End If

            'VICMS UF Remetente
            vICMSUFRemet = Trim(vICMSUFRemet)
            If vICMSUFRemet <> "" Then
                vICMSUFRemet = CDbl(vICMSUFRemet).ToString("###,###,##0.00")
                vICMSUFRemet = TELVARIX_DIVERSOS.FormataCampo(vICMSUFRemet, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vICMSUFRemet = "0.00"
            End If

            'MNT 39135 - Alterado De para formatar o valor das tags
            'Base de Calculo de ICMS	
            vBC = Trim(vBC)
            If vBC <> "" Then
                vBC = CDbl(vBC).ToString("###,###,##0.00")
                vBC = TELVARIX_DIVERSOS.FormataCampo(vBC, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vBC = "0.00"
            End If


            ' vTotTrib is the one optional total. Blank, zero or negative input leaves it as "",
            ' and then the <vTotTrib> tag is left out entirely. The comparison with 0 converts the
            ' string to a number implicitly, so non-numeric text throws here.
            vTotTrib = Trim(vTotTrib)
            If vTotTrib <> "" Then
                ' For example, "0" or "-3" gives "" and no tag, while "12.3" is formatted like the
                ' other fields.
                If vTotTrib > 0 Then
                    vTotTrib = CDbl(vTotTrib).ToString("###,###,##0.00")
                    vTotTrib = TELVARIX_DIVERSOS.FormataCampo(vTotTrib, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                Else
                    vTotTrib = ""
                End If
            Else
                vTotTrib = ""
            End If


            'Valor Total do ICMS
            vICMS = Trim(vICMS)
            If vICMS <> "" Then
                vICMS = CDbl(vICMS).ToString("###,###,##0.00")
                vICMS = TELVARIX_DIVERSOS.FormataCampo(vICMS, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vICMS = "0.00"
            End If

            'Base de Calculo de ICMS Sub.Tribut.
            vBCST = Trim(vBCST)
            If vBCST <> "" Then
                vBCST = CDbl(vBCST).ToString("###,###,##0.00")
                vBCST = TELVARIX_DIVERSOS.FormataCampo(vBCST, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vBCST = "0.00"
            End If

            'Valor Total do ICMS Sub.Tribut
            vST = Trim(vST)
            If vST <> "" Then
                vST = CDbl(vST).ToString("###,###,##0.00")
                vST = TELVARIX_DIVERSOS.FormataCampo(vST, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vST = "0.00"
            End If
            'Valor Total dos produtos
            vProd = Trim(vProd)
            If vProd <> "" Then
                vProd = CDbl(vProd).ToString("###,###,##0.00")
                vProd = TELVARIX_DIVERSOS.FormataCampo(vProd, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vProd = "0.00"
            End If
            'Valor Total do Frete
            vFrete = Trim(vFrete)
            If vFrete <> "" Then
                vFrete = CDbl(vFrete).ToString("###,###,##0.00")
                vFrete = TELVARIX_DIVERSOS.FormataCampo(vFrete, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vFrete = "0.00"
            End If
            'Valor Total do Seguro
            vSeg = Trim(vSeg)
            If vSeg <> "" Then
                vSeg = CDbl(vSeg).ToString("###,###,##0.00")
                vSeg = TELVARIX_DIVERSOS.FormataCampo(vSeg, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vSeg = "0.00"
            End If
            'Valor Total do Desconto
            VDesc = Trim(VDesc)
            If VDesc <> "" Then
                VDesc = CDbl(VDesc).ToString("###,###,##0.00")
                VDesc = TELVARIX_DIVERSOS.FormataCampo(VDesc, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                VDesc = "0.00"
            End If
            'Valor Total do II
            VII = Trim(VII)
            If VII <> "" Then
                VII = CDbl(VII).ToString("###,###,##0.00")
                VII = TELVARIX_DIVERSOS.FormataCampo(VII, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                VII = "0.00"
            End If
            'Valor Total do IPI
            vIPI = Trim(vIPI)
            If vIPI <> "" Then
                vIPI = CDbl(vIPI).ToString("###,###,##0.00")
                vIPI = TELVARIX_DIVERSOS.FormataCampo(vIPI, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vIPI = "0.00"
            End If
            'Valor Total do PIS
            vPIS = Trim(vPIS)
            If vPIS <> "" Then
                vPIS = CDbl(vPIS).ToString("###,###,##0.00")
                vPIS = TELVARIX_DIVERSOS.FormataCampo(vPIS, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vPIS = "0.00"
            End If
            'Valor Total do COFINS
            vCOFINS = Trim(vCOFINS)
            If vCOFINS <> "" Then
                vCOFINS = CDbl(vCOFINS).ToString("###,###,##0.00")
                vCOFINS = TELVARIX_DIVERSOS.FormataCampo(vCOFINS, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vCOFINS = "0.00"
            End If
            'Valor Total de Outras Despesas
            vOutro = Trim(vOutro)
            If vOutro <> "" Then
                vOutro = CDbl(vOutro).ToString("###,###,##0.00")
                vOutro = TELVARIX_DIVERSOS.FormataCampo(vOutro, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vOutro = "0.00"
            End If

            'VALOR ICMS DESONERADO
            vICMSDeson = Trim(vICMSDeson)
            If vICMSDeson <> "" Then
                vICMSDeson = CDbl(vICMSDeson).ToString("###,###,##0.00")
                vICMSDeson = TELVARIX_DIVERSOS.FormataCampo(vICMSDeson, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vICMSDeson = "0.00"
            End If

            ' vNF is the only mandatory field. It is checked last, after all the other fields have
            ' been formatted.
            vNF = Trim(vNF)
            If vNF <> "" Then
                vNF = CDbl(vNF).ToString("###,###,##0.00")
                'MNT 39135 - Alterado De para formatar o valor das tags
                vNF = TELVARIX_DIVERSOS.FormataCampo(vNF, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                ' Nothing has been written to SW at this point, so exiting here leaves the file
                ' without any <total> block and returns False.
                MsgBox("O Campo 'VALOR TOTAL DA NF-e' deverá ser informado OBRIGATÓRIAMENTE.", MsgBoxStyle.Critical, "Não será possível concluir esta NFe")
                Exit Function
            End If

            ' All parsing and formatting happens before this first write. A bad number in any
            ' field therefore aborts before the block is opened, so it cannot leave a half-written
            ' <total>.
            SW.WriteLine("<total>")
            SW.WriteLine("<ICMSTot>") ' Grupo TICMSTot
            SW.WriteLine("<vBC>" + vBC + "</vBC>")
            SW.WriteLine("<vICMS>" + vICMS + "</vICMS>")
            SW.WriteLine("<vICMSDeson>" + vICMSDeson + "</vICMSDeson>")
            ' The three UF destination/sender fields are the only ones written conditionally in
            ' this group besides vTotTrib.
            If Trim(vFCPUFDest) <> "" Then
                SW.WriteLine("<vFCPUFDest>" + vFCPUFDest + "</vFCPUFDest>")
            End If

            If Trim(vICMSUFDest) <> "" Then
                SW.WriteLine("<vICMSUFDest>" + vICMSUFDest + "</vICMSUFDest>")
            End If

            If Trim(vICMSUFRemet) <> "" Then
                SW.WriteLine("<vICMSUFRemet>" + vICMSUFRemet + "</vICMSUFRemet>")
            End If

            ' The tags are written in a fixed sequence that does not follow the parameter order.
            ' Inserting a new field means placing its WriteLine at the right position in this
            ' list.
            SW.WriteLine("<vFCP>" + vFCP + "</vFCP>")
            SW.WriteLine("<vBCST>" + vBCST + "</vBCST>")
            SW.WriteLine("<vST>" + vST + "</vST>")

            SW.WriteLine("<vFCPST>" + vFCPST + "</vFCPST>")
            SW.WriteLine("<vFCPSTRet>" + vFCPSTRet + "</vFCPSTRet>")

            SW.WriteLine("<vProd>" + vProd + "</vProd>")
            SW.WriteLine("<vFrete>" + vFrete + "</vFrete>")
            SW.WriteLine("<vSeg>" + vSeg + "</vSeg>")
            SW.WriteLine("<vDesc>" + VDesc + "</vDesc>")
            SW.WriteLine("<vII>" + VII + "</vII>")
            SW.WriteLine("<vIPI>" + vIPI + "</vIPI>")

            SW.WriteLine("<vIPIDevol>" + vIPIDevol + "</vIPIDevol>")
            SW.WriteLine("<vPIS>" + vPIS + "</vPIS>")
            SW.WriteLine("<vCOFINS>" + vCOFINS + "</vCOFINS>")
            SW.WriteLine("<vOutro>" + vOutro + "</vOutro>")
            SW.WriteLine("<vNF>" + vNF + "</vNF>")
            ' The tag appears only when vTotTrib was positive, because the earlier step emptied
            ' every other case.
            If Trim(vTotTrib) <> "" Then
                SW.WriteLine("<vTotTrib>" + vTotTrib + "</vTotTrib>")
            End If
            SW.WriteLine("</ICMSTot>")
            SW.WriteLine("</total>")

            ' This line is reached only when every tag, including the closing </total>, has been
            ' written.
            TELVARIX_Total = True
        Catch ex As Exception
            ' sTitulo is the caption shared with the other routines of this class. An exception
            ' raised during the writes can leave the block partly written while still returning
            ' False.
            MsgBox("Erro Total " + ex.Message, MsgBoxStyle.Critical, sTitulo)
        End Try
    End Function

    ' *** 08/08/2017  Fim Alteração
    Function TELVARIX_Produto_infAdProd(infAdProd As String) As Boolean
        TELVARIX_Produto_infAdProd = False

        Try
            ' Blank or whitespace-only text writes nothing and still returns True, so the element
            ' is simply optional. Non-blank text is trimmed and then passed through
            ' TiraAcentosInfo before being written.
            If Trim(infAdProd) <> "" Then
                SW.WriteLine("<infAdProd>" + TiraAcentosInfo(Trim(infAdProd)) + "</infAdProd>")
            End If
            TELVARIX_Produto_infAdProd = True
        Catch ex As Exception
            MsgBox("Erro InfAdProd " + ex.Message, MsgBoxStyle.Critical, sTitulo)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Writes only the closing tag; the matching &lt;imposto&gt; must already be open, and this
    ''' must come before TELVARIX_Produto_Fecha closes the item.
    ''' </summary>
    Sub TELVARIX_Produto_Fecha_imposto()
        SW.WriteLine("</imposto>")
    End Sub

    ''' <summary>
    ''' Closes the &lt;det&gt; item. It has to come after TELVARIX_Produto_Fecha_imposto so that
    ''' &lt;/imposto&gt; is nested inside it.
    ''' </summary>
    Sub TELVARIX_Produto_Fecha()
        SW.WriteLine("</det>")
    End Sub


    ''' <summary>
    ''' Only the freight mode is required. Every group inside &lt;transp&gt; (carrier, vehicle,
    ''' volumes) is written only when its key inputs are non-blank, so a call with just ModFrete
    ''' produces a &lt;transp&gt; holding only &lt;modFrete&gt;.
    ''' </summary>
    Function TELVARIX_Transporte(ByVal ModFrete As eModalidadeFrete, Optional ByVal CNPJCPF As String = "",
        Optional ByVal xNome As String = "",
        Optional ByVal IE As String = "",
        Optional ByVal xEnder As String = "",
        Optional ByVal xMun As String = "",
        Optional ByVal UF As String = "",
        Optional ByVal vServ As String = "",
        Optional ByVal vBCRet As String = "",
        Optional ByVal pICMSRet As String = "",
        Optional ByVal ICMSRet As String = "",
        Optional ByVal CFOP As String = "",
        Optional ByVal cMunFG As String = "",
        Optional ByVal veicPlaca As String = "",
        Optional ByVal veicUF As String = "",
        Optional ByVal veicRNTC As String = "",
        Optional ByVal PlacaReboque As String = "",
        Optional ByVal UFReboque As String = "",
        Optional ByVal RNTCReboque As String = "",
        Optional ByVal qVolumes As String = "",
        Optional ByVal Especie As String = "",
        Optional ByVal Marca As String = "",
        Optional ByVal nVolume As String = "",
        Optional ByVal PesoLiquido As String = "",
        Optional ByVal PesoBruto As String = "",
        Optional ByVal nLacre As String = "") As Boolean '*** Transportador'

        ' Stays False unless the whole <transp> element was written.
        TELVARIX_Transporte = False
        Try

            ' Accents are removed and FormataCampo is applied as Texto with size 60, only to
            ' non-blank name, address and municipality values. The other text fields are written
            ' as given.
            If Trim(xNome) <> "" Then
                xNome = TiraAcentos(xNome)
                ' *** 18/08/2017 - Inclusão de Tag de Transporte
                xNome = FormataCampo(xNome, FormatarEM.Texto, 60, eTZD.TZD_Brasilia)
            End If
            If Trim(xEnder) <> "" Then
                xEnder = TiraAcentos(xEnder)
                ' *** 18/08/2017 - Inclusão de Tag de Transporte
                xEnder = FormataCampo(xEnder, FormatarEM.Texto, 60, eTZD.TZD_Brasilia)
            End If
            If Trim(xMun) <> "" Then
                xMun = TiraAcentos(xMun)
                ' *** 18/08/2017 - Inclusão de Tag de Transporte
                xMun = FormataCampo(xMun, FormatarEM.Texto, 60, eTZD.TZD_Brasilia)
            End If

            'Monta Clasula <transp>
            SW.WriteLine("<transp>")
            ' Concatenating the enum with & writes its underlying numeric value, not its member
            ' name.
            SW.WriteLine("<modFrete>" & ModFrete & "</modFrete>")

            ' The whole <transporta> group depends on xNome. If no name is given, CNPJCPF, IE,
            ' address, municipality and UF are all dropped, even when they are filled in.
            If xNome.Trim <> "" Then
                'Monta Clasula <transporta>
                SW.WriteLine("<transporta>")
                CNPJCPF = Trim(CNPJCPF)
                ' The choice is made from length alone: more than 11 characters is written as
                ' <CNPJ>, and 11 or fewer as <CPF>. Every character counts, so a 14-digit number
                ' goes to CNPJ and an 11-digit one goes to CPF. An empty value reaches the Else
                ' branch, where the inner check keeps it from producing an empty <CPF>.
                If Len(CNPJCPF) > 11 Then
                    If CNPJCPF.Trim <> "" Then SW.WriteLine("<CNPJ>" + CNPJCPF + "</CNPJ>")
                Else
                    If CNPJCPF.Trim <> "" Then SW.WriteLine("<CPF>" + CNPJCPF + "</CPF>")
                End If
                ' This test always passes inside this block. It is kept in the same form as the
                ' neighbouring optional tags.
                If Trim(xNome) <> "" Then SW.WriteLine("<xNome>" + xNome + "</xNome>")
                If Trim(IE) <> "" Then SW.WriteLine("<IE>" + IE + "</IE>")
                If Trim(xEnder) <> "" Then SW.WriteLine("<xEnder>" + xEnder + "</xEnder>")
                If Trim(xMun) <> "" Then SW.WriteLine("<xMun>" + xMun + "</xMun>")
                If Trim(UF) <> "" Then SW.WriteLine("<UF>" + UF + "</UF>")
                SW.WriteLine("</transporta>")
            End If

            ' Modificação para Geração de NF-e 3.10 
            'Dados de Veículo                                                                      

            If veicPlaca <> "" Then

                ' The vehicle group depends on veicPlaca compared without trimming, so a value
                ' made only of spaces still opens it. The plate passes through TiraBranco. <UF> is
                ' written even when veicUF is empty, while <RNTC> is optional.
                SW.WriteLine("<veicTransp>")
                SW.WriteLine("<placa>" + TELVARIX_DIVERSOS.TiraBranco(veicPlaca) + "</placa>")
                SW.WriteLine("<UF>" + veicUF + "</UF>")
                If Trim(veicRNTC) <> "" Then
                    SW.WriteLine("<RNTC>" + veicRNTC + "</RNTC>")
                End If
                SW.WriteLine("</veicTransp>")

                'Termina Geração de NF-e 3.10 
            End If


            ' This condition opens <vol>, and the one just before </transp> closes it. Both must
            ' stay true or false together, or the XML is left unbalanced. This one runs before the
            ' weights are reformatted and tests Especie and Marca after TiraAcentos, so any change
            ' to one condition has to be mirrored in the other.
            If Trim(qVolumes) <> "" Or
                   Trim(TELVARIX_DIVERSOS.TiraAcentos(Especie)) <> "" Or
                   Trim(TELVARIX_DIVERSOS.TiraAcentos(Marca)) <> "" Or
                   Trim(nVolume) <> "" Or
                   Trim(PesoLiquido) <> "" Or
                   Trim(PesoBruto) <> "" Then
                SW.WriteLine("<vol>")
            End If

            'MNT 39135 - Alterado De para formatar o valor das tags
            'Quantidade de volumes transportados
            If Trim(qVolumes) <> "" Then
                ' Assigning the Double back to the String parameter turns it into
                ' culture-dependent text without a fixed format. For example, "3.0" becomes "3",
                ' and "2.5" stays "2.5".
                qVolumes = CDbl(qVolumes)
                SW.WriteLine("<qVol>" & qVolumes & "</qVol>")
            End If


            'Especie dos volumes transportados	
            If Trim(Especie) <> "" Then SW.WriteLine("<esp>" + TELVARIX_DIVERSOS.TiraAcentos(Especie) + "</esp>")


            'Marca dos volumes transportados	
            If Trim(Marca) <> "" Then SW.WriteLine("<marca>" + TELVARIX_DIVERSOS.TiraAcentos(Marca) + "</marca>")


            'Numeracao dos volumes transportados		
            If Trim(nVolume) <> "" Then SW.WriteLine("<nVol>" + nVolume + "</nVol>")

            'MNT 39135 - Alterado De para formatar o valor das tags
            'Peso liquido(em quilogramas) dos volumes transportados
            If Trim(PesoLiquido) <> "" Then
                ' Weights use three decimals and FormataCampo size 12, unlike the two decimals and
                ' size 15 used for money. For example, "10.5" becomes "10.500".
                PesoLiquido = CDbl(PesoLiquido).ToString("###,###,##0.000")
                PesoLiquido = TELVARIX_DIVERSOS.FormataCampo(PesoLiquido, TELVARIX_DIVERSOS.FormatarEM.Valor, 12, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                SW.WriteLine("<pesoL>" + PesoLiquido + "</pesoL>")
            End If
            'Peso bruto(em quilogramas) dos volumes transportados
            If Trim(PesoBruto) <> "" Then
                PesoBruto = CDbl(PesoBruto).ToString("###,###,##0.000")
                PesoBruto = TELVARIX_DIVERSOS.FormataCampo(PesoBruto, TELVARIX_DIVERSOS.FormatarEM.Valor, 12, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                SW.WriteLine("<pesoB>" + PesoBruto + "</pesoB>")
            End If

            ' After reformatting, a non-blank weight is still non-blank, so this closing test
            ' agrees with the opening test as long as TiraAcentos and FormataCampo do not empty a
            ' value.
            If Trim(qVolumes) <> "" Or
                   Trim(Especie) <> "" Or
                   Trim(Marca) <> "" Or
                   Trim(nVolume) <> "" Or
                   Trim(PesoLiquido) <> "" Or
                   Trim(PesoBruto) <> "" Then SW.WriteLine("</vol>")

            ' </transp> is written only on the success path. An exception before this point leaves
            ' the element open in SW.
            SW.WriteLine("</transp>")
            TELVARIX_Transporte = True

        Catch excp As Exception
            MsgBox(excp.Message, MsgBoxStyle.Critical, sTitulo)
            ' Unlike the other writers here, a failure also calls TELVARIX_FECHA_XML, so the
            ' caller gets False after the file has been handed to that routine, with <transp>
            ' possibly written only in part.
            TELVARIX_FECHA_XML()
            Exit Function
        End Try
    End Function

End Class
