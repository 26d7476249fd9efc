' Shared helpers that shape text for an electronic invoice layout: numbers with a dot decimal,
' dates, date-times with a UTC offset, accent and symbol removal with "&" escaping, punctuation
' and blank removal, and a modulus-11 check digit. FormataCampo is the entry point for typed
' formatting; it calls TZDFormatado for the offset of date-times and TiraPonto for the
' punctuation-free type. The shared methods keep no state between calls, and none of them reads
' DigitoChave. CarregaImage is the one instance method and loads a bitmap from an embedded
' resource or from disk. The enums name the numeric codes used by the rest of the program.
Imports System.IO
<System.Runtime.InteropServices.ComVisible(False)>
Public Class TELVARIX_DIVERSOS
    ''' <summary>
    ''' TZDFormatado turns these values into offset text; Manaus and any value outside the four fall
    ''' into its final branch.
    ''' </summary>
    Enum eTZD
        TZD_FernadoNoronha = 1
        TZD_Brasilia = 2
        TZD_HorarioVerao = 3
        TZD_Manaus = 4
    End Enum
    ''' <summary>
    ''' Backing field for DigitoChave; no method in this class reads or writes it.
    ''' </summary>
    Private _DigitoChave As String
    Public Property DigitoChave() As String
        Get
            Return Me._DigitoChave
        End Get
        Set(ByVal value As String)
            Me._DigitoChave = value
        End Set
    End Property
    ''' <summary>
    ''' Fernando de Noronha and HorarioVerao both give "-02:00", Brasilia gives "-03:00", and every
    ''' other value, Manaus included, gives "-04:00".
    ''' </summary>
    Public Shared Function TZDFormatado(ByVal TZD As eTZD) As String
        If TZD = eTZD.TZD_Brasilia Then
            Return "-03:00"
        ElseIf TZD = eTZD.TZD_FernadoNoronha Then
            Return "-02:00"
        ElseIf TZD = eTZD.TZD_HorarioVerao Then
            Return "-02:00"
        Else
            Return "-04:00"
        End If
    End Function
    ''' <summary>
    ''' The first three branches of FormataCampo compare Tipo with the strings "1" to "3", so Valor,
    ''' Data and Texto must keep the values 1 to 3 or those branches stop matching.
    ''' </summary>
    Public Enum FormatarEM
        Valor = 1
        Data = 2
        Texto = 3
        DataHora = 4
        SemPontos = 5
    End Enum
    ''' <summary>
    ''' Trims the input, then formats it by Tipo; a Tipo that matches no branch returns "". Valor
    ''' and Texto cut the result to Tamanho characters, so Tamanho must be numeric text for them.
    ''' For Valor with Tamanho "10", "1.234,56" loses its dots to give "1234,56", the comma becomes
    ''' a dot to give "1234.56", and that fits in 10 characters. Data and DataHora parse with CDate
    ''' and throw on text that is not a date.
    ''' </summary>
    Public Shared Function FormataCampo(ByVal Campo As String, ByVal Tipo As FormatarEM, Optional ByVal Tamanho As String = "", Optional TZD As eTZD = eTZD.TZD_Brasilia) As String
        Dim iAte As Integer
        Dim Campo_aux As String

        Campo = Trim(Campo)
        Campo_aux = ""

        ' Turns Brazilian notation into a dot decimal: thousands dots are removed first, so the
        ' comma can then become the only dot.
        If Tipo = "1" Then
            Campo = Replace(Campo, ".", "")
            Campo = Replace(Campo, ",", ".")
            Campo_aux = Trim(Mid(Campo, 1, Tamanho))
        ElseIf Tipo = "2" Then
            ' CDate reads the text with the current culture, and the output is always
            ' year-month-day, whatever the input order.
            Campo_aux = Format(CDate(Campo), "yyyy-MM-dd")
        ElseIf Tipo = "3" Then
            Campo_aux = Trim(Mid(Campo, 1, (Tamanho)))
        ElseIf Tipo = FormatarEM.DataHora Then
            ' The long-time text and the offset are joined into the format pattern itself, so the
            ' result follows the current culture's long-time pattern; with a 24-hour "HH:mm:ss"
            ' culture, 14:30:05 with TZD_Brasilia ends in "T14:30:05-03:00".
            Campo_aux = Format(CDate(Campo), "yyyy-MM-ddT" & FormatDateTime(CDate(Campo), DateFormat.LongTime) & TZDFormatado(TZD))
        ElseIf Tipo = FormatarEM.SemPontos Then
            ' Tamanho is ignored here; the whole trimmed text goes through TiraPonto.
            Campo_aux = TiraPonto(Campo)
        End If
        FormataCampo = Campo_aux
    End Function
    ''' <summary>
    ''' Replaces each character found in acento1 with the character at the same position in acento2,
    ''' and copies every other character as is. Nothing and blank input return "". Compared with
    ''' TiraAcentos, "$", "(" and ")" are kept. "Ação #1" gives "Acao  1": ç becomes c, ã becomes a,
    ''' and # becomes a space.
    ''' </summary>
    Public Shared Function TiraAcentosInfo(sTexto As String) As String
        Dim sResultado As String = ""
        Dim sTexto_aux As String
        Dim conta As Integer
        Dim acento1 As String
        Dim acento2 As String
        Dim i As String

        ' Nothing becomes "" here, so the loop and the early return never work on a null string.
        sTexto_aux = Trim(If(sTexto Is Nothing, "", sTexto))

        If Trim(sTexto) = "" Then Return sTexto_aux

        '* rotina de troca de acentos
        acento1 = "áàâÂÁÀãÃçÇòóÓÒéèêÉÈÕõÔôÍíÚú¨ªºº°Ê²ª#¨*{}"
        ' Must stay aligned with acento1 position by position. InStr returns the first match, so a
        ' repeated symbol such as ª always uses its first position, here 29, which maps to "a".
        acento2 = "aaaAAAaAcCooOOeeeEEOoOoIiUu aoooE       "

        For conta = 1 To Len(sTexto_aux)
            ' InStr gives the 1-based position in acento1, or 0 when the character is not in the
            ' table.
            i = InStr(1, acento1, Mid(sTexto_aux, conta, 1))
            If i <> 0 Then
                sResultado = sResultado & Mid(acento2, Val(i), 1)
            Else
                sResultado = sResultado & Mid(sTexto_aux, conta, 1)
            End If
        Next
        ' Symbols mapped to spaces at either end are removed by Trim. Then "&" becomes "&amp;" for
        ' the invoice file.
        Return Trim(sResultado).Replace("&", "&amp;")
    End Function
    ''' <summary>
    ''' Same position-matched mapping as TiraAcentosInfo, but its table also turns "$", "(" and ")"
    ''' into spaces. Nothing and blank input return "".
    ''' </summary>
    Public Shared Function TiraAcentos(sTexto As String) As String
        Dim sResultado As String = ""
        Dim sTexto_aux As String
        Dim conta As Integer
        Dim acento1 As String
        Dim acento2 As String
        Dim i As String

        sTexto_aux = Trim(If(sTexto Is Nothing, "", sTexto))

        If Trim(sTexto) = "" Then Return sTexto_aux

        '* rotina de troca de acentos
        acento1 = "áàâÂÁÀãÃçÇòóÓÒéèêÉÈÕõÔôÍíÚú¨ªºº°Ê²ª$#¨()*{}"
        ' Has three more trailing spaces than TiraAcentosInfo's table, for the three extra
        ' symbols, so the two strings stay the same length.
        acento2 = "aaaAAAaAcCooOOeeeEEOoOoIiUu aoooE           "

        For conta = 1 To Len(sTexto_aux)
            i = InStr(1, acento1, Mid(sTexto_aux, conta, 1))
            If i <> 0 Then
                sResultado = sResultado & Mid(acento2, Val(i), 1)
            Else
                sResultado = sResultado & Mid(sTexto_aux, conta, 1)
            End If
        Next
        ' Trimming drops the spaces left by symbols at either end. "&" is not in the table, so it
        ' reaches this escape unchanged.
        Return Trim(sResultado).Replace("&", "&amp;")
    End Function
    ''' <summary>
    ''' Removes seven separator characters from a document number; "12.345.678/0001-90" becomes
    ''' "12345678000190". Spaces are kept; TiraBranco removes those.
    ''' </summary>
    Public Shared Function TiraPonto(ByVal sTexto As String) As String
        sTexto = Replace(sTexto, "-", "")
        sTexto = Replace(sTexto, ".", "")
        sTexto = Replace(sTexto, "/", "")
        sTexto = Replace(sTexto, "'", "")
        sTexto = Replace(sTexto, ",", "")
        sTexto = Replace(sTexto, "*", "")
        sTexto = Replace(sTexto, "_", "")
        Return sTexto
    End Function
    ''' <summary>
    ''' Weights the digits 2, 3 … 9 from the rightmost, then repeats from 2, and sums the products.
    ''' A remainder mod 11 of 0 or 1 gives "0"; any other remainder r gives 11 − r. For "123": 3×2 +
    ''' 2×3 + 1×4 = 16, 16 mod 11 = 5, so the digit is "6". Non-numeric input returns "".
    ''' </summary>
    Public Shared Function Calculo_DV11(ByVal strNumero As String) As String
        Dim iPos As Integer
        Dim iMultiplicador As Integer
        Dim iTotal As Integer
        Dim iSoma As Integer

        If Not IsNumeric(strNumero) Then
            Calculo_DV11 = ""
            Exit Function
        End If

        iMultiplicador = 2
        iTotal = 0

        For iPos = Len(strNumero) To 1 Step -1
            iSoma = Val(Mid(strNumero, iPos, 1)) * iMultiplicador
            iTotal = iTotal + iSoma
            ' After weight 9 the cycle starts again at 2, so the 9th digit from the right gets 9
            ' and the 10th gets 2.
            iMultiplicador = IIf(iMultiplicador >= 9, 2, iMultiplicador + 1)
        Next iPos

        iSoma = iTotal Mod 11

        ' 11 − 0 and 11 − 1 would give two digits, so both remainders become "0".
        Select Case iSoma
            Case Is = 0
                Calculo_DV11 = "0"
            Case Is = 1
                Calculo_DV11 = "0"
            Case Else
                ' Str$ puts a leading space before positive numbers; Trim removes it so only the
                ' digit is left.
                Calculo_DV11 = Trim(Str$(11 - iSoma))
        End Select

        Return Calculo_DV11
    End Function
    ''' <summary>
    ''' Removes every space character, inside the text as well as at the ends; "12 34 5" becomes
    ''' "12345". Tabs and other whitespace are kept. Nothing and blank input return "".
    ''' </summary>
    Public Shared Function TiraBranco(ByVal sTexto As String) As String
        Dim sResultado As String = ""
        Dim sTexto_aux As String
        Dim conta As Integer
        Dim acento1 As String
        Dim acento2 As String
        Dim i As String

        sTexto_aux = Trim(If(sTexto Is Nothing, "", sTexto))

        If Trim(sTexto) = "" Then Return sTexto_aux

        '* rotina de troca de "brancos"
        acento1 = " "
        acento2 = ""

        For conta = 1 To Len(sTexto_aux)
            i = InStr(1, acento1, Mid(sTexto_aux, conta, 1))
            If i <> 0 Then
                ' acento2 is empty, so Mid returns "" and the matched space is dropped.
                sResultado = sResultado & Mid(acento2, Val(i), 1)
            Else
                sResultado = sResultado & Mid(sTexto_aux, conta, 1)
            End If
        Next

        Return Trim(sResultado)
    End Function
    ''' <summary>
    ''' With the default "resurce", urlImage is taken as a manifest resource name in the executing
    ''' assembly. Any other xTipo treats it as a file path and returns Nothing when Dir finds no
    ''' file. Only the file branch can return Nothing.
    ''' </summary>
    Public Function CarregaImage(ByVal urlImage As String, Optional ByVal xTipo As String = "resurce") As Bitmap
        Dim ImageCarrega As Image
        Dim bp As Bitmap
        If xTipo = "resurce" Then
            Dim strm As System.IO.Stream
            strm = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(urlImage)
            ' The resource stream stays open, because a Bitmap built from a stream needs that
            ' stream for its whole life.
            bp = New Bitmap(strm)
            Return bp
        Else
            If Dir(urlImage) <> "" Then
                ImageCarrega = Image.FromFile(urlImage)
                ' Copying into a new Bitmap and then disposing the loaded Image releases the lock
                ' that Image.FromFile keeps on the file.
                bp = New Bitmap(ImageCarrega)
                ImageCarrega.Dispose()
                Return bp
            Else
                Return Nothing
            End If
        End If
    End Function
    Public Enum eTipoAmbiente
        TA_Producao = 1
        TA_Homologacao = 2
    End Enum
    Public Enum IndicaOperacaoFinal
        Nao_ConsumidorFinal = 0
        Sim_ConsumidorFinal = 1
    End Enum
    Public Enum eOrigemMercadoria
        Nacional = 0
        Estrangeira_Importacao_direta = 1
        Estrangeira_Adquirida_Mercado_Interno = 2
        Nacional_Importacao_Superior_40 = 3
        Nacional_Producao_Conformidade = 4
        Nacional_Importacao_Inferior_40 = 5
        Estrangeira_Importacao_Direta_Sem_Similar = 6
        Estrangeira_Adquirida_Mercado_Interno_Sem_Similar = 7
        Nacional_Superior_70 = 8
    End Enum
    ''' <summary>
    ''' Values here and in the other code enums are set explicitly and have gaps, such as no 5 in
    ''' eCSTPis and eCOFINS; an integer cast into a gap gives a value with no name.
    ''' </summary>
    Public Enum eCSTPis
        CST_PIS_01 = 1
        CST_PIS_02 = 2
        CST_PIS_03 = 3
        CST_PIS_04 = 4
        CST_PIS_06 = 6
        CST_PIS_07 = 7
        CST_PIS_08 = 8
        CST_PIS_09 = 9
        CST_PIS_99 = 99
    End Enum
    Public Enum eCOFINS
        COFINS_01 = 1
        COFINS_02 = 2
        COFINS_03 = 3
        COFINS_04 = 4
        COFINS_06 = 6
        COFINS_07 = 7
        COFINS_08 = 8
        COFINS_09 = 9
        COFINS_99 = 99
    End Enum
    ''' <summary>
    ''' Holds the two-digit CST values and the three-digit Simples Nacional codes in one enum, so
    ''' code that reads it has to handle both ranges.
    ''' </summary>
    Public Enum eCST

        CST_Integralmente = 0
        CST_cobranca_ST = 10
        CST_Reducao_Base_Calculo = 20
        CST_Nao_Trib_Com_Cobranca_ST = 30
        CST_Isenta = 40
        CST_Nao_Tributada = 41
        CST_Suspensao = 50
        CST_Diferimento = 51
        CST_Tributado_Por_ST = 60
        CST_Tributado_Red_Icms_ST = 70
        CST_Outros = 90
        CST_Simples_Nacional_101 = 101 'Simples Nacional (Tributada pelo Simples Nacional com permissao de credito, Conselho PGM/Sefaz n?10/2013)
        CST_Simples_Nacional_102 = 102 'Simples Nacional (Tributada pelo Simples Nacional sem permissao de credito, Conselho PGM/Sefaz n?10/2013)
        CST_Simples_Nacional_103 = 103 'Simples Nacional (Isencao do ICMS no Simples Nacional para faixa de receita bruta)
        CST_Simples_Nacional_300 = 300 'Simples Nacional (Imune)
        CST_Simples_Nacional_400 = 400 'Simples Nacional (Nao tributada pelo Simples Nacional)
        CST_Simples_Nacional_201 = 201 'Simples Nacional (Tributada pelo Simples Nacional com permissao de credito e com cobranca do ICMS por Substituicao Tributaria)
        CST_Simples_Nacional_202 = 202 'Simples Nacional (Tributada pelo Simples Nacional sem permissao de credito e com cobranca do ICMS por Substituicao Tributaria)
        CST_Simples_Nacional_500 = 500 'Simples Nacional (ICMS cobrado anteriormente por substituicao tributaria (substituido) ou por antecipacao)
        CST_Simples_Nacional_900 = 900 'Simples Nacional (Outros)
    End Enum

    'CST Substituicao Tributaria (Codigo de Enquadramento Legal)
    Public Enum Modalidade_ICMS_ST
        MODST_Preco_tabelado = 0
        MODST_Lista_Negativa = 1
        MODST_Lista_Positiva = 2
        MODST_Lista_Neutra = 3
        MODST_Margem_Valor_Agregado = 4
        MODST_Pauta_valor = 5
    End Enum

    Public Enum idDest
        Interna = 1
        InterEstadual = 2
        Exterior = 3
    End Enum

    'Modalidade de Determinacao do ICMS 
    Public Enum ICMS_Modalidade
        IM_Margem_Valor_Agred = 0
        IM_Pauta_Valor = 1
        IM_Preco_Tabelado = 2
        IM_Valor_Operacao = 3
    End Enum

    Public Enum indIEDest
        ContribuinteICMS = 1
        ContribuinteIsento = 2
        NaoContribuinte = 9
    End Enum
    Public Enum IndTot_ValorItem
        ind_NaoEntraValorNF = 0
        ind_EntraValorNF = 1
    End Enum
    Public Enum IndicaPresenca
        NaoAplica = 0
        Operacao_Presencial = 1
        Operacao_Internet = 2
        Operacao_Teleatendimento = 3
        Operacao_NFCe_EntregaDomicilio = 4
        Operacao_PresencialForaEstabelecimento = 5
        Operacao_Outros = 9
    End Enum
    Public Enum eSituacaoPis
        SPIS_Valor_Agregado = 1
        SPIS_Valor_Operacao = 2
    End Enum
    Public Enum eFormaPagamento
        FP_Vista = 0
        FP_Prazo = 1
        FP_Outros = 99
    End Enum
    Public Enum eTipoEmissao
        EmissaoNormal = 1
        Contingencia_FS_Form_Seguranca = 2
        Contingencia_SCAN_ = 3
        Contingencia_DPEC = 4
        Contingencia_FS_DA = 5
        Contingencia_SVC_AN = 6
        Contingencia_SVC_RS = 7
        Contingencia_NFCe_OffLine = 9
    End Enum
    Public Enum eTipoCalculo
        Percentual = 0
        EmValor = 1
    End Enum
    Public Enum eTipoNota
        TN_Entrada = 0
        TN_Saida = 1
    End Enum
    Public Enum CRT_RegimeTributario
        CRT_SimplesNacional = 1
        CRT_SimplesNacional_RB = 2
        CRT_RegimeNormal = 3
    End Enum
    Public Enum eFinalidade
        Normal = 1
        Complementar = 2
        Ajuste = 3
        DevolucaoRetorno = 4
    End Enum
    Public Enum eTipoImpressao
        Sem_DANFE = 0
        DANFE_Retrato = 1
        DANFE_Paisagem = 2
        DANFE_Simplificada = 3
        DANFE_NFCe = 4
        DANFE_NFCe_Eletronico = 5
    End Enum

    Public Enum eModalidadeFrete
        MF_Rementente = 0
        MF_Destinatario = 1
        MF_Por_Conta_Terceiros = 2
        MF_TranspProprioContaRemetente = 3
        MF_TranspProprioContaDestinatario = 4
        MF_Sem_Frete = 9
    End Enum

    Public Enum TributacaoISSQN
        NORMAL = 0
        RETIDA = 1
        SUBSTITUTA = 2
        ISENTA = 3
    End Enum
    Public Enum eTipoProcessoAplicativo
        TPA_Aplicativo_Contribuinte_Proprio = 0
        TPA_Avulsa_Pelo_Fisco = 1
        TPA_Avulsa_Pelo_Site_Fisco = 2
        TPA_Aplicativo_do_Fisco = 3
    End Enum
End Class
