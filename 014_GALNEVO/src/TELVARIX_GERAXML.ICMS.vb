' Writes the ICMS tax group for one product as XML text to the shared writer SW, picking the
' element layout from the CST or Simples Nacional code. The function first turns each numeric
' argument into a fixed-decimal string. Some required fields that arrive empty are rejected with a
' message box at this stage. Only after that does it open <imposto>, write an optional <vTotTrib>,
' and emit at most one ICMS subgroup inside <ICMS>. It closes </ICMS> but leaves <imposto> open,
' so whatever the caller writes next lands inside it. Failures are reported through message boxes
' and a False result, not through exceptions.
Imports System
Imports System.Drawing.Imaging
Imports MessagingToolkit.QRCode.Codec
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.Serialization
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography


Partial Public Class TELVARIX_GERAXML

    ''' <summary>
    ''' Returns True only when the whole group, up to &lt;/ICMS&gt;, has been written. Validation
    ''' failures show a message and leave through Exit Try. Any exception, such as CDbl meeting text
    ''' it cannot read, is caught and also calls TELVARIX_FECHA_XML. Both paths return False. Every
    ''' amount arrives as a String, and each optional one defaults to "0", "0.00" or "". That
    ''' default decides whether the element is later written, zero-filled or left out.
    ''' </summary>
    Function TELVARIX_Produto_ICMS(ByVal Orig As TELVARIX_DIVERSOS.eOrigemMercadoria,
                    ByVal CST As TELVARIX_DIVERSOS.eCST,
                    ByVal modBC As TELVARIX_DIVERSOS.ICMS_Modalidade,
                    ByVal vBCICMS As String,
                    ByVal vICMS As String,
                    ByVal pICMS As String,
                    ByVal pRedBC As String,
                    ByVal modBCST As String,
                    Optional ByVal pMVAST As String = "0",
                    Optional ByVal pRedBCST As String = "0",
                    Optional ByVal vBCST As String = "0",
                    Optional ByVal pICMSST As String = "0",
                    Optional ByVal vICMSST As String = "0",
                    Optional ByVal vBCSTRet As String = "0",
                    Optional ByVal vICMSSTRet As String = "0",
                    Optional ByVal pCredSN As String = "0",
                    Optional ByVal vCredICMSSN As String = "0",
                    Optional ByVal vTotTrib As String = "",
                    Optional ByVal vICMSDeson As String = "",
                    Optional ByVal motDesICMS As String = "",
                    Optional ByVal vBCFCP As String = "0.00",
                    Optional ByVal pFCP As String = "0.00",
                    Optional ByVal vFCP As String = "0.00",
                    Optional ByVal vBCFCPST As String = "0.00",
                    Optional ByVal pFCPST As String = "0.00",
                    Optional ByVal vFCPST As String = "0.00",
                    Optional ByVal pST As String = "0.00",
                    Optional ByVal vBCFCPSTRet As String = "0.00",
                    Optional ByVal pFCPSTRet As String = "0.00",
                    Optional ByVal vFCPSTRet As String = "0.00",
                    Optional ByVal pRedBCEfet As String = "",
                    Optional ByVal vBCEfet As String = "",
                    Optional ByVal pICMSEfet As String = "",
                    Optional ByVal vICMSEfet As String = "",
                    Optional ByVal vICMSSubstituto As String = "0.00",
                    Optional ByVal pFCPDif As String = "",
                    Optional ByVal vFCPDif As String = "",
                    Optional ByVal vFCPEfet As String = "",
                    Optional ByVal vICMSSTDeson As String = "",
                    Optional ByVal motDesICMSST As String = ""
                           ) As Boolean
        ' Stays False until the final step of the Try block, so every early exit and every caught
        ' exception yields False.
        Dim Retorno As Boolean = False
        Try
            ' Fields that default to "" are formatted only when they hold a number; otherwise they
            ' stay untouched. The IsNumeric checks in the CST branches then leave their elements
            ' out entirely. For example, vICMSSTDeson is written together with its motive only
            ' under CST 10, 70 and 90.
            If IsNumeric(vICMSSTDeson) Then
                vICMSSTDeson = CDbl(vICMSSTDeson).ToString("###,###,##0.00")
                vICMSSTDeson = TELVARIX_DIVERSOS.FormataCampo(vICMSSTDeson, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            If IsNumeric(pFCPDif) Then
                ' Rates get four decimal places and amounts get two. For example, "2" becomes
                ' "2.0000" here but "2.00" for an amount. ToString takes the decimal and group
                ' separators from the current culture.
                pFCPDif = CDbl(pFCPDif).ToString("###,###,##0.0000")
                pFCPDif = TELVARIX_DIVERSOS.FormataCampo(pFCPDif, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            If IsNumeric(vFCPDif) Then
                vFCPDif = CDbl(vFCPDif).ToString("###,###,##0.00")
                vFCPDif = TELVARIX_DIVERSOS.FormataCampo(vFCPDif, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            If IsNumeric(vFCPEfet) Then
                vFCPEfet = CDbl(vFCPEfet).ToString("###,###,##0.00")
                vFCPEfet = TELVARIX_DIVERSOS.FormataCampo(vFCPEfet, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            If IsNumeric(pRedBCEfet) Then
                pRedBCEfet = CDbl(pRedBCEfet).ToString("###,###,##0.0000")
                pRedBCEfet = TELVARIX_DIVERSOS.FormataCampo(pRedBCEfet, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            If IsNumeric(vBCEfet) Then
                vBCEfet = CDbl(vBCEfet).ToString("###,###,##0.00")
                vBCEfet = TELVARIX_DIVERSOS.FormataCampo(vBCEfet, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            If IsNumeric(pICMSEfet) Then
                pICMSEfet = CDbl(pICMSEfet).ToString("###,###,##0.0000")
                pICMSEfet = TELVARIX_DIVERSOS.FormataCampo(pICMSEfet, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            If IsNumeric(vICMSEfet) Then
                vICMSEfet = CDbl(vICMSEfet).ToString("###,###,##0.00")
                vICMSEfet = TELVARIX_DIVERSOS.FormataCampo(vICMSEfet, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            ' Required fields are checked in this order: origin, CST, modBC, vBCICMS, pICMS and
            ' vICMS. The first empty one shows a critical message and jumps past the writing with
            ' Exit Try. Nothing has been written to SW at that point.
            If Trim(Orig) = "" Then
                MsgBox("O campo 'Origem da mercadoria', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Try
            End If
            ' The retained FCP and FCP ST values all follow one pattern: empty or negative becomes
            ' "0.00", and a non-negative number is formatted. Non-empty text that is not a number
            ' makes CDbl throw, which ends in the Catch. For example, "-3" gives "0.00", while
            ' "12.5" is turned into "12.50" by ToString before FormataCampo.
            If Trim(vBCFCPSTRet) <> "" Then
                If CDbl(vBCFCPSTRet) >= 0 Then
                    vBCFCPSTRet = CDbl(vBCFCPSTRet).ToString("###,###,##0.00")
                    vBCFCPSTRet = TELVARIX_DIVERSOS.FormataCampo(vBCFCPSTRet, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                Else
                    vBCFCPSTRet = "0.00"
                End If
            Else
                vBCFCPSTRet = "0.00"
            End If
            If Trim(pFCPSTRet) <> "" Then
                If CDbl(pFCPSTRet) >= 0 Then
                    pFCPSTRet = CDbl(pFCPSTRet).ToString("###,###,##0.00")
                    pFCPSTRet = TELVARIX_DIVERSOS.FormataCampo(pFCPSTRet, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                Else
                    pFCPSTRet = "0.00"
                End If
            Else
                pFCPSTRet = "0.00"
            End If
            If Trim(vFCPSTRet) <> "" Then
                If CDbl(vFCPSTRet) >= 0 Then
                    vFCPSTRet = CDbl(vFCPSTRet).ToString("###,###,##0.00")
                    vFCPSTRet = TELVARIX_DIVERSOS.FormataCampo(vFCPSTRet, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                Else
                    vFCPSTRet = "0.00"
                End If
            Else
                vFCPSTRet = "0.00"
            End If

            ' A negative pST is replaced by "0.00" here, so it reaches the ">= 0" checks in the
            ' CST 60 and CSOSN 500 branches as zero and is still written.
            If Trim(pST) <> "" Then
                If CDbl(pST) >= 0 Then
                    pST = CDbl(pST).ToString("###,###,##0.00")
                    pST = TELVARIX_DIVERSOS.FormataCampo(pST, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                Else
                    pST = "0.00"
                End If
            Else
                pST = "0.00"
            End If

            ' FCP base, rate and value are normalized separately, but the branches write them as a
            ' trio keyed on one member. The key is pFCP for the CST 00 case and vBCFCP in the
            ' other branches that write FCP. A zero key drops all three elements.
            If Trim(vBCFCP) <> "" Then
                If CDbl(vBCFCP) >= 0 Then
                    vBCFCP = CDbl(vBCFCP).ToString("###,###,##0.00")
                    vBCFCP = TELVARIX_DIVERSOS.FormataCampo(vBCFCP, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                Else
                    vBCFCP = "0.00"
                End If
            Else
                vBCFCP = "0.00"
            End If

            If Trim(pFCP) <> "" Then
                If CDbl(pFCP) >= 0 Then
                    pFCP = CDbl(pFCP).ToString("###,###,##0.00")
                    pFCP = TELVARIX_DIVERSOS.FormataCampo(pFCP, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                Else
                    pFCP = "0.00"
                End If
            Else
                pFCP = "0.00"
            End If

            If Trim(vFCP) <> "" Then
                If CDbl(vFCP) >= 0 Then
                    vFCP = CDbl(vFCP).ToString("###,###,##0.00")
                    vFCP = TELVARIX_DIVERSOS.FormataCampo(vFCP, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                Else
                    vFCP = "0.00"
                End If
            Else
                vFCP = "0.00"
            End If

            If Trim(vBCFCPST) <> "" Then
                If CDbl(vBCFCPST) >= 0 Then
                    vBCFCPST = CDbl(vBCFCPST).ToString("###,###,##0.00")
                    vBCFCPST = TELVARIX_DIVERSOS.FormataCampo(vBCFCPST, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                Else
                    vBCFCPST = "0.00"
                End If
            Else
                vBCFCPST = "0.00"
            End If

            If Trim(pFCPST) <> "" Then
                If CDbl(pFCPST) >= 0 Then
                    pFCPST = CDbl(pFCPST).ToString("###,###,##0.00")
                    pFCPST = TELVARIX_DIVERSOS.FormataCampo(pFCPST, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                Else
                    pFCPST = "0.00"
                End If
            Else
                pFCPST = "0.00"
            End If

            If Trim(vFCPST) <> "" Then
                If CDbl(vFCPST) >= 0 Then
                    vFCPST = CDbl(vFCPST).ToString("###,###,##0.00")
                    vFCPST = TELVARIX_DIVERSOS.FormataCampo(vFCPST, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                Else
                    vFCPST = "0.00"
                End If
            Else
                vFCPST = "0.00"
            End If

            ' Unlike the FCP fields, vTotTrib must be strictly positive; zero, negative or empty
            ' becomes "". An empty vTotTrib means the <vTotTrib> element is not written at all.
            If Trim(vTotTrib) <> "" Then
                If CDbl(vTotTrib) > 0 Then
                    vTotTrib = CDbl(vTotTrib).ToString("###,###,##0.00")
                    vTotTrib = TELVARIX_DIVERSOS.FormataCampo(vTotTrib, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                Else
                    vTotTrib = ""
                End If
            Else
                vTotTrib = ""
            End If

            ' vICMSDeson follows the same strict-positive rule, and afterwards an empty string is
            ' the signal every branch uses to omit <vICMSDeson>. motDesICMS is not tied to it and
            ' is written whenever it is non-empty.
            If Trim(vICMSDeson) <> "" Then
                If CDbl(vICMSDeson) > 0 Then
                    vICMSDeson = CDbl(vICMSDeson).ToString("###,###,##0.00")
                    vICMSDeson = TELVARIX_DIVERSOS.FormataCampo(vICMSDeson, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                Else
                    vICMSDeson = ""
                End If
            Else
                vICMSDeson = ""
            End If

            If Trim(CST) = "" Then
                MsgBox("O campo 'Tributação do ICMS/CST', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Try
            End If
            ' The Simples Nacional credit fields are formatted whenever non-empty, with no sign
            ' check. Their "0" defaults are therefore still formatted, and CSOSN 101 and 201 write
            ' them. CSOSN 900 drops them unless they are above zero.
            If vCredICMSSN.Trim <> "" Then
                vCredICMSSN = CDbl(vCredICMSSN).ToString("###,###,##0.00")
                vCredICMSSN = TELVARIX_DIVERSOS.FormataCampo(vCredICMSSN, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            If pCredSN.Trim <> "" Then
                pCredSN = CDbl(pCredSN).ToString("###,###,##0.00")
                pCredSN = TELVARIX_DIVERSOS.FormataCampo(pCredSN, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If

            If Trim(modBC) = "" Then
                MsgBox("O campo 'Modalidade de determinação da BC do ICMS', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Try
            End If
            ' modBC passes through TiraPonto after the emptiness check and before any XML is
            ' written. The branches then write it exactly as it comes back.
            modBC = TELVARIX_DIVERSOS.TiraPonto(modBC)
            If Trim(vBCICMS) = "" Then
                MsgBox("O campo 'Valor da BC do ICMS', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Try
            End If
            ' vBCICMS is required and has no default, so it is always formatted. A value CDbl
            ' cannot read raises here and ends in the Catch before any XML exists.
            vBCICMS = CDbl(vBCICMS).ToString("###,###,##0.00")
            vBCICMS = TELVARIX_DIVERSOS.FormataCampo(vBCICMS, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)

            ' An empty vBCSTRet becomes "0.00", so the caller never has to supply the retained ST
            ' base. A supplied negative value is formatted as given and later skipped by the ">=
            ' 0" tests in CST 60 and CSOSN 500.
            If Trim(vBCSTRet) = "" Then vBCSTRet = "0.00"
            If Trim(vBCSTRet) = "" Then
                MsgBox("O campo 'vBCSTRet', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Try
            End If
            vBCSTRet = CDbl(vBCSTRet).ToString("###,###,##0.00")
            vBCSTRet = TELVARIX_DIVERSOS.FormataCampo(vBCSTRet, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)

            ' vICMSSTRet follows the same rule: empty becomes "0.00", then it is formatted like
            ' any amount, and a negative value is later skipped by the ">= 0" tests.
            If Trim(vICMSSTRet) = "" Then vICMSSTRet = "0.00"
            If Trim(vICMSSTRet) = "" Then
                MsgBox("O campo 'vICMSSTRet', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Try
            End If
            vICMSSTRet = CDbl(vICMSSTRet).ToString("###,###,##0.00")
            vICMSSTRet = TELVARIX_DIVERSOS.FormataCampo(vICMSSTRet, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)

            If Trim(pICMS) = "" Then
                MsgBox("O campo 'Alíquota do imposto', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Try
            End If
            ' pICMS is the only value given width 7 rather than 15 in FormataCampo. The caller
            ' must still supply the rate, base and ICMS value for codes that never write them,
            ' such as 40 or 102, because these checks run before the branch is chosen.
            pICMS = CDbl(pICMS).ToString("###,###,##0.00")
            pICMS = TELVARIX_DIVERSOS.FormataCampo(pICMS, TELVARIX_DIVERSOS.FormatarEM.Valor, 7, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)

            If Trim(vICMS) = "" Then
                MsgBox("O campo 'Valor do ICMS', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Try
            End If
            vICMS = CDbl(vICMS).ToString("###,###,##0.00")
            vICMS = TELVARIX_DIVERSOS.FormataCampo(vICMS, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)

            ' pRedBC and pRedBCST are compared with "" without Trim, so only a truly empty string
            ' falls back to "0.00". CST 20 and 70 always write pRedBC, even when it holds that
            ' zero fallback.
            If pRedBC <> "" Then
                pRedBC = CDbl(pRedBC).ToString("###,###,##0.00")
                pRedBC = TELVARIX_DIVERSOS.FormataCampo(pRedBC, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                pRedBC = "0.00"
            End If
            If pRedBCST <> "" Then
                pRedBCST = CDbl(pRedBCST).ToString("###,###,##0.00")
                pRedBCST = TELVARIX_DIVERSOS.FormataCampo(pRedBCST, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                pRedBCST = "0.00"
            End If

            ' The ST base, rate and value fall back to "0.00" when blank. The branches that write
            ' them without a condition (CST 10, 30, 70 and CSOSN 201, 202, 203) therefore still
            ' produce elements holding zero.
            If Trim(vBCST) <> "" Then
                vBCST = CDbl(vBCST).ToString("###,###,##0.00")
                vBCST = TELVARIX_DIVERSOS.FormataCampo(vBCST, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vBCST = "0.00"
            End If

            If Trim(pICMSST) <> "" Then
                pICMSST = CDbl(pICMSST).ToString("###,###,##0.00")
                pICMSST = TELVARIX_DIVERSOS.FormataCampo(pICMSST, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                pICMSST = "0.00"
            End If

            If Trim(vICMSST) <> "" Then
                vICMSST = CDbl(vICMSST).ToString("###,###,##0.00")
                vICMSST = TELVARIX_DIVERSOS.FormataCampo(vICMSST, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vICMSST = "0.00"
            End If

            ' pMVAST defaults to "0", so it is zero unless the caller sends a value. CST 10, 30,
            ' 70 and CSOSN 900 then omit it through the "> 0" test. CST 90 and CSOSN 201, 202 and
            ' 203 write it even at zero.
            If pMVAST <> "" Then
                pMVAST = CDbl(pMVAST).ToString("###,###,##0.00")
                pMVAST = TELVARIX_DIVERSOS.FormataCampo(pMVAST, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                pMVAST = "0.00"
            End If

            ' From here on, output goes straight to SW, which this method neither opens nor
            ' closes. The XML structure comes only from the order of the WriteLine calls.
            SW.WriteLine("<imposto>")
            If Trim(vTotTrib) <> "" Then
                SW.WriteLine("<vTotTrib>" & vTotTrib & "</vTotTrib>")
            End If
            ' At most one of the branches below writes a subgroup. A CST that matches none of them
            ' still gets an empty <ICMS></ICMS> pair and a True result.
            SW.WriteLine("<ICMS>")
            ' The CST_Integralmente case writes a literal "00" in <CST>; every other CST branch
            ' writes the CST value itself.
            If CST = TELVARIX_DIVERSOS.eCST.CST_Integralmente Then
                SW.WriteLine("<ICMS00>")
                SW.WriteLine("<orig>" & Orig & "</orig>")
                SW.WriteLine("<CST>00</CST>")
                SW.WriteLine("<modBC>" & modBC & "</modBC>")
                SW.WriteLine("<vBC>" & vBCICMS & "</vBC>")
                SW.WriteLine("<pICMS>" & pICMS & "</pICMS>")
                SW.WriteLine("<vICMS>" & vICMS & "</vICMS>")
                ' Here the FCP pair is keyed on pFCP being positive, and vBCFCP is never written.
                ' A pFCP of "0" therefore yields neither <pFCP> nor <vFCP>, even if vFCP is
                ' positive.
                If IsNumeric(pFCP) Then
                    If CDbl(pFCP) > 0.0 Then
                        SW.WriteLine("<pFCP>" & pFCP & "</pFCP>")
                        SW.WriteLine("<vFCP>" & vFCP & "</vFCP>")
                    End If
                End If
                SW.WriteLine("</ICMS00>")
            ElseIf CST = "10" Then
                ' CST 10 writes its own ICMS first, then the ST block. modBCST appears only if
                ' non-empty, and MVA and base reduction only if above zero. The ST base, rate and
                ' value are always written.
                SW.WriteLine("<ICMS10>")
                SW.WriteLine("<orig>" & Orig & "</orig>")
                SW.WriteLine("<CST>" & CST & "</CST>")
                SW.WriteLine("<modBC>" & modBC & "</modBC>")
                SW.WriteLine("<vBC>" & vBCICMS & "</vBC>")
                SW.WriteLine("<pICMS>" & pICMS & "</pICMS>")
                SW.WriteLine("<vICMS>" & vICMS & "</vICMS>")
                If IsNumeric(vBCFCP) Then
                    If CDbl(vBCFCP) > 0.0 Then
                        SW.WriteLine("<vBCFCP>" & vBCFCP & "</vBCFCP>")
                        SW.WriteLine("<pFCP>" & pFCP & "</pFCP>")
                        SW.WriteLine("<vFCP>" & vFCP & "</vFCP>")
                    End If
                End If
                ' Appending "" turns a Nothing argument into an empty string before Trim, so a
                ' missing ST modality just leaves the element out.
                If Trim(modBCST + "") <> "" Then SW.WriteLine("<modBCST>" & modBCST & "</modBCST>")
                If CDbl(pMVAST) > 0.0 Then SW.WriteLine("<pMVAST>" & pMVAST & "</pMVAST>")
                If CDbl(pRedBCST) > 0.0 Then SW.WriteLine("<pRedBCST>" & pRedBCST & "</pRedBCST>")
                SW.WriteLine("<vBCST>" & vBCST & "</vBCST>")
                SW.WriteLine("<pICMSST>" & pICMSST & "</pICMSST>")
                SW.WriteLine("<vICMSST>" & vICMSST & "</vICMSST>")
                If IsNumeric(vBCFCPST) Then
                    If CDbl(vBCFCPST) > 0.0 Then
                        SW.WriteLine("<vBCFCPST>" & vBCFCPST & "</vBCFCPST>")
                        SW.WriteLine("<pFCPST>" & pFCPST & "</pFCPST>")
                        SW.WriteLine("<vFCPST>" & vFCPST & "</vFCPST>")
                    End If
                End If
                ' The ST relief value and its motive are written together whenever vICMSSTDeson is
                ' numeric, so motDesICMSST has to be supplied alongside it. A non-numeric
                ' vICMSSTDeson omits both.
                If IsNumeric(vICMSSTDeson) Then
                    SW.WriteLine("<vICMSSTDeson>" & vICMSSTDeson & "</vICMSSTDeson>")
                    SW.WriteLine("<motDesICMSST>" & motDesICMSST & "</motDesICMSST>")
                End If
                SW.WriteLine("</ICMS10>")
            ElseIf CST = "20" Then
                SW.WriteLine("<ICMS20>")
                SW.WriteLine("<orig>" & Orig & "</orig>")
                SW.WriteLine("<CST>" & CST & "</CST>")
                SW.WriteLine("<modBC>" & modBC & "</modBC>")
                ' CST 20 always writes pRedBC, which holds "0.00" when the caller left it empty.
                ' The FCP trio and relief fields follow under their usual conditions.
                SW.WriteLine("<pRedBC>" & pRedBC & "</pRedBC>")
                SW.WriteLine("<vBC>" & vBCICMS & "</vBC>")
                SW.WriteLine("<pICMS>" & pICMS & "</pICMS>")
                SW.WriteLine("<vICMS>" & vICMS & "</vICMS>")
                If IsNumeric(vBCFCP) Then
                    If CDbl(vBCFCP) > 0.0 Then
                        SW.WriteLine("<vBCFCP>" & vBCFCP & "</vBCFCP>")
                        SW.WriteLine("<pFCP>" & pFCP & "</pFCP>")
                        SW.WriteLine("<vFCP>" & vFCP & "</vFCP>")
                    End If
                End If
                If Trim(vICMSDeson) <> "" Then SW.WriteLine("<vICMSDeson>" & vICMSDeson & "</vICMSDeson>")
                If Trim(motDesICMS) <> "" Then SW.WriteLine("<motDesICMS>" & motDesICMS & "</motDesICMS>")
                SW.WriteLine("</ICMS20>")
            ElseIf CST = "30" Then
                SW.WriteLine("<ICMS30>")
                SW.WriteLine("<orig>" & Orig & "</orig>")
                SW.WriteLine("<CST>" & CST & "</CST>")
                ' CST 30 writes no own-operation fields, only the ST block, the FCP ST trio,
                ' vICMSDeson and motDesICMS. modBC, vBCICMS, pICMS and vICMS were still required
                ' by the checks above.
                If Trim(modBCST + "") <> "" Then SW.WriteLine("<modBCST>" & modBCST & "</modBCST>")
                If CDbl(pMVAST) > 0.0 Then SW.WriteLine("<pMVAST>" & pMVAST & "</pMVAST>")
                If CDbl(pRedBCST) > 0.0 Then SW.WriteLine("<pRedBCST>" & pRedBCST & "</pRedBCST>")
                SW.WriteLine("<vBCST>" & vBCST & "</vBCST>")
                SW.WriteLine("<pICMSST>" & pICMSST & "</pICMSST>")
                SW.WriteLine("<vICMSST>" & vICMSST & "</vICMSST>")
                If IsNumeric(vBCFCPST) Then
                    If CDbl(vBCFCPST) > 0.0 Then
                        SW.WriteLine("<vBCFCPST>" & vBCFCPST & "</vBCFCPST>")
                        SW.WriteLine("<pFCPST>" & pFCPST & "</pFCPST>")
                        SW.WriteLine("<vFCPST>" & vFCPST & "</vFCPST>")
                    End If
                End If
                If Trim(vICMSDeson) <> "" Then SW.WriteLine("<vICMSDeson>" & vICMSDeson & "</vICMSDeson>")
                If Trim(motDesICMS) <> "" Then SW.WriteLine("<motDesICMS>" & motDesICMS & "</motDesICMS>")
                SW.WriteLine("</ICMS30>")
            ElseIf CST = "40" Or CST = "41" Or CST = "50" Then
                ' CST 40, 41 and 50 share the ICMS40 element and differ only in the CST value
                ' written inside it, plus the optional relief fields.
                SW.WriteLine("<ICMS40>")
                SW.WriteLine("<orig>" & Orig & "</orig>")
                SW.WriteLine("<CST>" & CST & "</CST>")
                If Trim(vICMSDeson) <> "" Then SW.WriteLine("<vICMSDeson>" & vICMSDeson & "</vICMSDeson>")
                If Trim(motDesICMS) <> "" Then SW.WriteLine("<motDesICMS>" & motDesICMS & "</motDesICMS>")
                SW.WriteLine("</ICMS40>")
            ElseIf CST = "51" Then
                SW.WriteLine("<ICMS51>")
                SW.WriteLine("<orig>" & Orig & "</orig>")
                SW.WriteLine("<CST>" & CST & "</CST>")
                SW.WriteLine("<modBC>" & modBC & "</modBC>")
                ' For CST 51, each own-operation value after modBC is written only when above
                ' zero. A call with all zeros gets an element holding just orig, CST and modBC,
                ' plus any numeric FCP fields.
                If CDbl(pRedBC) > 0.0 Then SW.WriteLine("<pRedBC>" & pRedBC & "</pRedBC>")
                If CDbl(vBCICMS) > 0.0 Then SW.WriteLine("<vBC>" & vBCICMS & "</vBC>")
                If CDbl(pICMS) > 0.0 Then SW.WriteLine("<pICMS>" & pICMS & "</pICMS>")
                If CDbl(vICMS) > 0.0 Then SW.WriteLine("<vICMS>" & vICMS & "</vICMS>")
                If IsNumeric(vBCFCP) Then
                    If CDbl(vBCFCP) > 0.0 Then
                        SW.WriteLine("<vBCFCP>" & vBCFCP & "</vBCFCP>")
                        SW.WriteLine("<pFCP>" & pFCP & "</pFCP>")
                        SW.WriteLine("<vFCP>" & vFCP & "</vFCP>")
                    End If
                End If
                ' pFCPDif, vFCPDif and vFCPEfet default to "" and are written only when the caller
                ' passed a number. The rate has four decimals and the amounts two.
                If IsNumeric(pFCPDif) Then
                    SW.WriteLine("<pFCPDif>" & pFCPDif & "</pFCPDif>")
                End If
                If IsNumeric(vFCPDif) Then
                    SW.WriteLine("<vFCPDif>" & vFCPDif & "</vFCPDif>")
                End If
                If IsNumeric(vFCPEfet) Then
                    SW.WriteLine("<vFCPEfet>" & vFCPEfet & "</vFCPEfet>")
                End If
                SW.WriteLine("</ICMS51>")
            ElseIf CST = "60" Then
                SW.WriteLine("<ICMS60>")
                SW.WriteLine("<orig>" & Orig & "</orig>")
                SW.WriteLine("<CST>" & CST & "</CST>")
                ' CST 60 writes the retained-ST values when they are zero or more. Since vBCSTRet
                ' and vICMSSTRet default to "0.00", they appear as zero when not supplied, and
                ' only a negative input drops them.
                If CDbl(vBCSTRet) >= 0.0 Then SW.WriteLine("<vBCSTRet>" & vBCSTRet & "</vBCSTRet>")
                If CDbl(pST) >= 0.0 Then SW.WriteLine("<pST>" & pST & "</pST>")
                ' vICMSSubstituto is never normalized. It is written exactly as the caller passed
                ' it (default "0.00"), with no sign or number check.
                SW.WriteLine("<vICMSSubstituto>" & vICMSSubstituto & "</vICMSSubstituto>")
                If CDbl(vICMSSTRet) >= 0.0 Then SW.WriteLine("<vICMSSTRet>" & vICMSSTRet & "</vICMSSTRet>")
                ' The retained FCP trio is keyed on vBCFCPSTRet alone, so a zero base hides the
                ' rate and value even when those are positive.
                If IsNumeric(vBCFCPSTRet) Then
                    If CDbl(vBCFCPSTRet) > 0.0 Then
                        SW.WriteLine("<vBCFCPSTRet>" & vBCFCPSTRet & "</vBCFCPSTRet>")
                        SW.WriteLine("<pFCPSTRet>" & pFCPSTRet & "</pFCPSTRet>")
                        SW.WriteLine("<vFCPSTRet>" & vFCPSTRet & "</vFCPSTRet>")
                    End If
                End If
                ' pRedBCEfet, vBCEfet, pICMSEfet and vICMSEfet are written independently, each
                ' only if the caller passed a number, so any subset of them can appear.
                If IsNumeric(pRedBCEfet) Then
                    SW.WriteLine("<pRedBCEfet>" & pRedBCEfet & "</pRedBCEfet>")
                End If
                If IsNumeric(vBCEfet) Then
                    SW.WriteLine("<vBCEfet>" & vBCEfet & "</vBCEfet>")
                End If
                If IsNumeric(pICMSEfet) Then
                    SW.WriteLine("<pICMSEfet>" & pICMSEfet & "</pICMSEfet>")
                End If
                If IsNumeric(vICMSEfet) Then
                    SW.WriteLine("<vICMSEfet>" & vICMSEfet & "</vICMSEfet>")
                End If
                SW.WriteLine("</ICMS60>")
            ElseIf CST = "70" Then
                SW.WriteLine("<ICMS70>")
                SW.WriteLine("<orig>" & Orig & "</orig>")
                SW.WriteLine("<CST>" & CST & "</CST>")
                SW.WriteLine("<modBC>" & modBC & "</modBC>")
                SW.WriteLine("<pRedBC>" & pRedBC & "</pRedBC>")
                SW.WriteLine("<vBC>" & vBCICMS & "</vBC>")
                SW.WriteLine("<pICMS>" & pICMS & "</pICMS>")
                SW.WriteLine("<vICMS>" & vICMS & "</vICMS>")
                If IsNumeric(vBCFCP) Then
                    If CDbl(vBCFCP) > 0.0 Then
                        SW.WriteLine("<vBCFCP>" & vBCFCP & "</vBCFCP>")
                        SW.WriteLine("<pFCP>" & pFCP & "</pFCP>")
                        SW.WriteLine("<vFCP>" & vFCP & "</vFCP>")
                    End If
                End If
                ' CST 70 combines the CST 20 layout, with pRedBC always written, and the CST 10 ST
                ' block. It also carries both the ICMS relief fields and the ST relief pair.
                If Trim(modBCST + "") <> "" Then SW.WriteLine("<modBCST>" & modBCST & "</modBCST>")
                If CDbl(pMVAST) > 0.0 Then SW.WriteLine("<pMVAST>" & pMVAST & "</pMVAST>")
                If CDbl(pRedBCST) > 0.0 Then SW.WriteLine("<pRedBCST>" & pRedBCST & "</pRedBCST>")
                SW.WriteLine("<vBCST>" & vBCST & "</vBCST>")
                SW.WriteLine("<pICMSST>" & pICMSST & "</pICMSST>")
                SW.WriteLine("<vICMSST>" & vICMSST & "</vICMSST>")
                If IsNumeric(vBCFCPST) Then
                    If CDbl(vBCFCPST) > 0.0 Then
                        SW.WriteLine("<vBCFCPST>" & vBCFCPST & "</vBCFCPST>")
                        SW.WriteLine("<pFCPST>" & pFCPST & "</pFCPST>")
                        SW.WriteLine("<vFCPST>" & vFCPST & "</vFCPST>")
                    End If
                End If
                If Trim(vICMSDeson) <> "" Then SW.WriteLine("<vICMSDeson>" & vICMSDeson & "</vICMSDeson>")
                If Trim(motDesICMS) <> "" Then SW.WriteLine("<motDesICMS>" & motDesICMS & "</motDesICMS>")
                If IsNumeric(vICMSSTDeson) Then
                    SW.WriteLine("<vICMSSTDeson>" & vICMSSTDeson & "</vICMSSTDeson>")
                    SW.WriteLine("<motDesICMSST>" & motDesICMSST & "</motDesICMSST>")
                End If
                SW.WriteLine("</ICMS70>")
            ElseIf CST = "90" Then
                SW.WriteLine("<ICMS90>")
                SW.WriteLine("<orig>" & Orig & "</orig>")
                SW.WriteLine("<CST>" & CST & "</CST>")
                ' CST 90 writes the own-operation block only when modBC's text is non-empty; base,
                ' rate and value then follow unconditionally. pRedBC is not part of this branch.
                If Trim(modBC & "") <> "" Then
                    SW.WriteLine("<modBC>" & modBC & "</modBC>")
                    SW.WriteLine("<vBC>" & vBCICMS & "</vBC>")
                    SW.WriteLine("<pICMS>" & pICMS & "</pICMS>")
                    SW.WriteLine("<vICMS>" & vICMS & "</vICMS>")
                End If
                If IsNumeric(vBCFCP) Then
                    If CDbl(vBCFCP) > 0.0 Then
                        SW.WriteLine("<vBCFCP>" & vBCFCP & "</vBCFCP>")
                        SW.WriteLine("<pFCP>" & pFCP & "</pFCP>")
                        SW.WriteLine("<vFCP>" & vFCP & "</vFCP>")
                    End If
                End If
                ' Here modBCST gates the whole ST block. Inside it, pMVAST is written even at
                ' zero, unlike in CST 10, 30 and 70.
                If Trim(modBCST + "") <> "" Then
                    SW.WriteLine("<modBCST>" & modBCST & "</modBCST>")
                    SW.WriteLine("<pMVAST>" & pMVAST & "</pMVAST>")
                    If CDbl(pRedBCST) > 0.0 Then SW.WriteLine("<pRedBCST>" & pRedBCST & "</pRedBCST>")
                    SW.WriteLine("<vBCST>" & vBCST & "</vBCST>")
                    SW.WriteLine("<pICMSST>" & pICMSST & "</pICMSST>")
                    SW.WriteLine("<vICMSST>" & vICMSST & "</vICMSST>")
                End If
                If IsNumeric(vBCFCPST) Then
                    If CDbl(vBCFCPST) > 0.0 Then
                        SW.WriteLine("<vBCFCPST>" & vBCFCPST & "</vBCFCPST>")
                        SW.WriteLine("<pFCPST>" & pFCPST & "</pFCPST>")
                        SW.WriteLine("<vFCPST>" & vFCPST & "</vFCPST>")
                    End If
                End If
                If Trim(vICMSDeson) <> "" Then SW.WriteLine("<vICMSDeson>" & vICMSDeson & "</vICMSDeson>")
                If Trim(motDesICMS) <> "" Then SW.WriteLine("<motDesICMS>" & motDesICMS & "</motDesICMS>")
                If IsNumeric(vICMSSTDeson) Then
                    SW.WriteLine("<vICMSSTDeson>" & vICMSSTDeson & "</vICMSSTDeson>")
                    SW.WriteLine("<motDesICMSST>" & motDesICMSST & "</motDesICMSST>")
                End If
                SW.WriteLine("</ICMS90>")

                'Simples Nacional
            ElseIf CST = "101" Then
                ' CSOSN codes use a <CSOSN> element in place of <CST>. Code 101 writes the credit
                ' rate and value unconditionally, so their "0" defaults appear whenever the caller
                ' omits them.
                SW.WriteLine("<ICMSSN101>")
                SW.WriteLine("<orig>" & Orig & "</orig>")
                SW.WriteLine("<CSOSN>" & CST & "</CSOSN>")
                SW.WriteLine("<pCredSN>" & pCredSN & "</pCredSN>")
                SW.WriteLine("<vCredICMSSN>" & vCredICMSSN & "</vCredICMSSN>")
                SW.WriteLine("</ICMSSN101>")
            ElseIf CST = "102" Or CST = "103" Or CST = "300" Or CST = "400" Then
                ' CSOSN 102, 103, 300 and 400 share the ICMSSN102 element, which holds only origin
                ' and code.
                SW.WriteLine("<ICMSSN102>")
                SW.WriteLine("<orig>" & Orig & "</orig>")
                SW.WriteLine("<CSOSN>" & CST & "</CSOSN>")
                SW.WriteLine("</ICMSSN102>")
            ElseIf CST = "201" Then
                ' CSOSN 201 writes the ST block with pMVAST always present and ends with the two
                ' credit fields. CSOSN 202 and 203 below repeat the ST part without the credit.
                SW.WriteLine("<ICMSSN201>")
                SW.WriteLine("<orig>" & Orig & "</orig>")
                SW.WriteLine("<CSOSN>" & CST & "</CSOSN>")
                If Trim(modBCST + "") <> "" Then SW.WriteLine("<modBCST>" & modBCST & "</modBCST>")
                SW.WriteLine("<pMVAST>" & pMVAST & "</pMVAST>")
                If CDbl(pRedBCST) > 0.0 Then SW.WriteLine("<pRedBCST>" & pRedBCST & "</pRedBCST>")
                SW.WriteLine("<vBCST>" & vBCST & "</vBCST>")
                SW.WriteLine("<pICMSST>" & pICMSST & "</pICMSST>")
                SW.WriteLine("<vICMSST>" & vICMSST & "</vICMSST>")
                If IsNumeric(vBCFCPST) Then
                    If CDbl(vBCFCPST) > 0.0 Then
                        SW.WriteLine("<vBCFCPST>" & vBCFCPST & "</vBCFCPST>")
                        SW.WriteLine("<pFCPST>" & pFCPST & "</pFCPST>")
                        SW.WriteLine("<vFCPST>" & vFCPST & "</vFCPST>")
                    End If
                End If
                SW.WriteLine("<pCredSN>" & pCredSN & "</pCredSN>")
                SW.WriteLine("<vCredICMSSN>" & vCredICMSSN & "</vCredICMSSN>")
                SW.WriteLine("</ICMSSN201>")
            ElseIf CST = "202" Or CST = "203" Then
                SW.WriteLine("<ICMSSN202>")
                SW.WriteLine("<orig>" & Orig & "</orig>")
                SW.WriteLine("<CSOSN>" & CST & "</CSOSN>")
                If Trim(modBCST + "") <> "" Then SW.WriteLine("<modBCST>" & modBCST & "</modBCST>")
                SW.WriteLine("<pMVAST>" & pMVAST & "</pMVAST>")
                If CDbl(pRedBCST) > 0.0 Then SW.WriteLine("<pRedBCST>" & pRedBCST & "</pRedBCST>")
                SW.WriteLine("<vBCST>" & vBCST & "</vBCST>")
                SW.WriteLine("<pICMSST>" & pICMSST & "</pICMSST>")
                SW.WriteLine("<vICMSST>" & vICMSST & "</vICMSST>")
                If IsNumeric(vBCFCPST) Then
                    If CDbl(vBCFCPST) > 0.0 Then
                        SW.WriteLine("<vBCFCPST>" & vBCFCPST & "</vBCFCPST>")
                        SW.WriteLine("<pFCPST>" & pFCPST & "</pFCPST>")
                        SW.WriteLine("<vFCPST>" & vFCPST & "</vFCPST>")
                    End If
                End If
                SW.WriteLine("</ICMSSN202>")
            ElseIf CST = "500" Then
                SW.WriteLine("<ICMSSN500>")
                SW.WriteLine("<orig>" & Orig & "</orig>")
                SW.WriteLine("<CSOSN>" & CST & "</CSOSN>")
                ' CSOSN 500 mirrors CST 60, except that each retained FCP value is tested on its
                ' own. A positive rate can therefore appear without a positive base.
                If CDbl(vBCSTRet) >= 0.0 Then SW.WriteLine("<vBCSTRet>" & vBCSTRet & "</vBCSTRet>")
                If CDbl(pST) >= 0.0 Then SW.WriteLine("<pST>" & pST & "</pST>")
                SW.WriteLine("<vICMSSubstituto>" & vICMSSubstituto & "</vICMSSubstituto>")
                If CDbl(vICMSSTRet) >= 0.0 Then SW.WriteLine("<vICMSSTRet>" & vICMSSTRet & "</vICMSSTRet>")
                If CDbl(vBCFCPSTRet) > 0.0 Then SW.WriteLine("<vBCFCPSTRet>" & vBCFCPSTRet & "</vBCFCPSTRet>")
                If CDbl(pFCPSTRet) > 0.0 Then SW.WriteLine("<pFCPSTRet>" & pFCPSTRet & "</pFCPSTRet>")
                If CDbl(vFCPSTRet) > 0.0 Then SW.WriteLine("<vFCPSTRet>" & vFCPSTRet & "</vFCPSTRet>")
                If IsNumeric(pRedBCEfet) Then
                    SW.WriteLine("<pRedBCEfet>" & pRedBCEfet & "</pRedBCEfet>")
                End If
                If IsNumeric(vBCEfet) Then
                    SW.WriteLine("<vBCEfet>" & vBCEfet & "</vBCEfet>")
                End If
                If IsNumeric(pICMSEfet) Then
                    SW.WriteLine("<pICMSEfet>" & pICMSEfet & "</pICMSEfet>")
                End If
                If IsNumeric(vICMSEfet) Then
                    SW.WriteLine("<vICMSEfet>" & vICMSEfet & "</vICMSEfet>")
                End If
                SW.WriteLine("</ICMSSN500>")
            ElseIf CST = "900" Then
                SW.WriteLine("<ICMSSN900>")
                SW.WriteLine("<orig>" & Orig & "</orig>")
                SW.WriteLine("<CSOSN>" & CST & "</CSOSN>")
                ' CSOSN 900 gates the own-operation block on modBC and the ST block on modBCST.
                ' Inside the first block, pRedBC is written only when above zero.
                If Trim(modBC & "") <> "" Then
                    SW.WriteLine("<modBC>" & modBC & "</modBC>")
                    SW.WriteLine("<vBC>" & vBCICMS & "</vBC>")
                    If CDbl(pRedBC) > 0.0 Then SW.WriteLine("<pRedBC>" & pRedBC & "</pRedBC>")
                    SW.WriteLine("<pICMS>" & pICMS & "</pICMS>")
                    SW.WriteLine("<vICMS>" & vICMS & "</vICMS>")
                End If
                If Trim(modBCST + "") <> "" Then
                    SW.WriteLine("<modBCST>" & modBCST & "</modBCST>")
                    If CDbl(pMVAST) > 0.0 Then SW.WriteLine("<pMVAST>" & pMVAST & "</pMVAST>")
                    If CDbl(pRedBCST) > 0.0 Then SW.WriteLine("<pRedBCST>" & pRedBCST & "</pRedBCST>")
                    SW.WriteLine("<vBCST>" & vBCST & "</vBCST>")
                    SW.WriteLine("<pICMSST>" & pICMSST & "</pICMSST>")
                    SW.WriteLine("<vICMSST>" & vICMSST & "</vICMSST>")
                End If
                If IsNumeric(vBCFCPST) Then
                    If CDbl(vBCFCPST) > 0.0 Then
                        SW.WriteLine("<vBCFCPST>" & vBCFCPST & "</vBCFCPST>")
                        SW.WriteLine("<pFCPST>" & pFCPST & "</pFCPST>")
                        SW.WriteLine("<vFCPST>" & vFCPST & "</vFCPST>")
                    End If
                End If
                ' For CSOSN 900 the credit fields appear only when above zero, unlike CSOSN 101
                ' and 201, which always write them.
                If CDbl(pCredSN) > 0.0 Then SW.WriteLine("<pCredSN>" & pCredSN & "</pCredSN>")
                If CDbl(vCredICMSSN) > 0.0 Then SW.WriteLine("<vCredICMSSN>" & vCredICMSSN & "</vCredICMSSN>")
                SW.WriteLine("</ICMSSN900>")
            End If
            ' Closes the ICMS element on every path that reached the branches, including a code
            ' that matched none of them.
            SW.WriteLine("</ICMS>")

            ' Reached only when no validation exit or exception occurred, which makes this the
            ' sole place the result becomes True.
            Retorno = True
        Catch EX As Exception
            ' sTitulo is not declared in this method and supplies the dialog title. After the
            ' message, TELVARIX_FECHA_XML is called, and the function returns False because
            ' Retorno was never set.
            MsgBox("Erro ICMS " & EX.Message, MsgBoxStyle.Critical, sTitulo)
            TELVARIX_FECHA_XML()
        End Try
        ' Assigning to the function name sets the return value. This single exit point returns
        ' Retorno for the success, validation and exception paths alike.
        TELVARIX_Produto_ICMS = Retorno
    End Function

End Class
