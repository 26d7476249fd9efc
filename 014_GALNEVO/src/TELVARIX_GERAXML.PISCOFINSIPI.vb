' Writes the PIS, COFINS, IPI and returned-IPI tax groups of a product item as XML lines through
' the class's SW writer. Each method first normalizes its string amounts: blanks become empty or
' zero, and numbers are given fixed decimals and passed through TELVARIX_DIVERSOS.FormataCampo
' with a field width. The CST code then selects which single child group is written inside the
' parent tag. A method returns True only after its closing tag is written. On an exception the
' COFINS, PIS and IPI methods show a message box and the returned-IPI method silently returns
' False. Lines written before a failure stay in SW, and the order in which callers invoke these
' methods is the order the groups appear.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.VisualBasic.Devices

Partial Public Class TELVARIX_GERAXML

    ''' <summary>
    ''' Caption for the error message boxes shown by the COFINS, PIS and IPI methods.
    ''' </summary>
    Private Const sTitulo As String = "Atenção"

    ''' <summary>
    ''' PROCEDIMENTO REFERENTE AO PRODUTO
    ''' </summary>
    ''' <param name="CST">Tratamento tributario CST</param>
    ''' <param name="vBC">Valor da Base de Calculo</param>
    ''' <param name="PConfins">Aliquota do COFINS</param>
    ''' <param name="VConfins">Valor do COFINS</param>
    ''' <param name="qBCProd">Quantidade Vendida</param>
    ''' <param name="vAliqProd">Aliquota de Cofins por unidade de produto</param>
    Public Function TELVARIX_Produto_COFINS(CST As TELVARIX_DIVERSOS.eCOFINS, vBC As String, PConfins As String, VConfins As String, Optional qBCProd As String = "", Optional vAliqProd As String = "") As Boolean
        ' Starts False and becomes True only after </COFINS> is written, so any exception leaves
        ' the result False.
        TELVARIX_Produto_COFINS = False

        Try

            Dim sCofinsTratTri As String

            ' The enum value is turned into a two-digit string that the branch tests below compare
            ' against. For example, value 3 becomes "03". A value above 99 gives three digits and
            ' falls through to COFINSOutr.
            sCofinsTratTri = CDbl(CST).ToString("00")

            If Trim(sCofinsTratTri) = "" Then
                sCofinsTratTri = "07"
                sCofinsTratTri = Format(sCofinsTratTri, "00")
            End If

            ' All inputs are normalized before any output is written. A blank input stays blank.
            ' Otherwise CDbl parses it under the current culture and it is formatted with two
            ' decimals, so 7.6 becomes 7.60 under a point-decimal culture. Non-numeric text throws
            ' here, before <COFINS> opens, so nothing is written for this item.
            If Trim(PConfins) <> "" Then
                PConfins = CDbl(PConfins).ToString("###,###,##0.00")
                PConfins = TELVARIX_DIVERSOS.FormataCampo(PConfins, TELVARIX_DIVERSOS.FormatarEM.Valor, 12, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                PConfins = ""
            End If
            If Trim(VConfins) <> "" Then
                VConfins = CDbl(VConfins).ToString("###,###,##0.00")
                VConfins = TELVARIX_DIVERSOS.FormataCampo(VConfins, TELVARIX_DIVERSOS.FormatarEM.Valor, 12, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                VConfins = ""
            End If

            If Trim(vBC) <> "" Then
                vBC = CDbl(vBC).ToString("###,###,##0.00")
                vBC = TELVARIX_DIVERSOS.FormataCampo(vBC, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vBC = ""
            End If

            If Trim(qBCProd) <> "" Then
                ' Quantity and per-unit rate get four decimals. Quantity uses width 16, one more
                ' than the base value.
                qBCProd = CDbl(qBCProd).ToString("###,###,##0.0000")
                qBCProd = TELVARIX_DIVERSOS.FormataCampo(qBCProd, TELVARIX_DIVERSOS.FormatarEM.Valor, 16, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                qBCProd = ""
            End If

            If Trim(vAliqProd) <> "" Then
                vAliqProd = CDbl(vAliqProd).ToString("###,###,##0.0000")
                vAliqProd = TELVARIX_DIVERSOS.FormataCampo(vAliqProd, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vAliqProd = ""
            End If


            ' Exactly one of the four child groups below is written inside this tag.
            SW.WriteLine("<COFINS>")

            ' CST 01 or 02 writes the base, rate and value form.
            If sCofinsTratTri = "01" Or sCofinsTratTri = "02" Then
                SW.WriteLine("<COFINSAliq>")
                SW.WriteLine("<CST>" & sCofinsTratTri & "</CST>")
                ' An empty string is not numeric, so a blank input becomes 0.00 here and each
                ' element of this group always carries a number.
                If Not IsNumeric(vBC) Then
                    vBC = "0.00"
                End If

                If Not IsNumeric(PConfins) Then
                    PConfins = "0.00"
                End If

                If Not IsNumeric(VConfins) Then
                    VConfins = "0.00"
                End If

                SW.WriteLine("<vBC>" & vBC & "</vBC>")
                SW.WriteLine("<pCOFINS>" & PConfins & "</pCOFINS>")
                SW.WriteLine("<vCOFINS>" & VConfins & "</vCOFINS>")
                SW.WriteLine("</COFINSAliq>")

            ElseIf sCofinsTratTri = "03" Then
                ' CST 03 writes the quantity times per-unit-rate form, with the same zero
                ' defaulting as the group above.
                SW.WriteLine("<COFINSQtde>")
                SW.WriteLine("<CST>" & sCofinsTratTri & "</CST>")
                If Not IsNumeric(qBCProd) Then
                    qBCProd = "0.00"
                End If

                If Not IsNumeric(vAliqProd) Then
                    vAliqProd = "0.00"
                End If

                If Not IsNumeric(VConfins) Then
                    VConfins = "0.00"
                End If

                SW.WriteLine("<qBCProd>" & qBCProd & "</qBCProd>")
                SW.WriteLine("<vAliqProd>" & vAliqProd & "</vAliqProd>")
                SW.WriteLine("<vCOFINS>" & VConfins & "</vCOFINS>")
                SW.WriteLine("</COFINSQtde>")

            ElseIf sCofinsTratTri = "04" Or sCofinsTratTri = "05" Or sCofinsTratTri = "06" Or sCofinsTratTri = "07" Or sCofinsTratTri = "08" Or sCofinsTratTri = "09" Then

                ' CST 04 through 09 write only the CST, and every amount passed in is ignored.
                SW.WriteLine("<COFINSNT>")
                SW.WriteLine("<CST>" & sCofinsTratTri & "</CST>")
                SW.WriteLine("</COFINSNT>")

            Else

                ' Any other code, such as 00 or a three-digit value, goes to the Outr group.
                SW.WriteLine("<COFINSOutr>")
                SW.WriteLine("<CST>" & sCofinsTratTri & "</CST>")

                ' A numeric PConfins selects the base and rate pair. Otherwise the quantity pair
                ' is written as it stands, without zero defaulting, so a blank qBCProd yields an
                ' empty element.
                If IsNumeric(PConfins) Then
                    SW.WriteLine("<vBC>" & vBC & "</vBC>")
                    SW.WriteLine("<pCOFINS>" & PConfins & "</pCOFINS>")
                Else
                    SW.WriteLine("<qBCProd>" & qBCProd & "</qBCProd>")
                    SW.WriteLine("<vAliqProd>" & vAliqProd & "</vAliqProd>")
                End If


                ' vCOFINS is the only value in this group that is defaulted to 0.00.
                If Not IsNumeric(VConfins) Then
                    VConfins = "0.00"
                End If

                SW.WriteLine("<vCOFINS>" & VConfins & "</vCOFINS>")

                SW.WriteLine("</COFINSOutr>")

            End If


            SW.WriteLine("</COFINS>")

            TELVARIX_Produto_COFINS = True
        Catch ex As Exception
            ' The caller sees only the False result. The message box shows the exception text with
            ' the sTitulo caption.
            MsgBox("Erro COFINS " & ex.Message, MsgBoxStyle.Critical, sTitulo)
        End Try
    End Function


    ''' <summary>
    ''' Grupo de Informações do Pis
    ''' </summary>
    ''' <param name="CST">Tratamento tributario CST</param>
    ''' <param name="vBC">Valor Base de Calculo</param>
    ''' <param name="pPIS">Aliquota PIS</param>
    ''' <param name="vPIS">Valor do PIS</param>
    ''' <param name="qBCProd">Quantidade Vendida</param>
    ''' <param name="vAliqProd">Aliquota de PIS por unidade de produto</param>
    Public Function TELVARIX_Produto_PIS(CST As String, vBC As String, pPIS As String, vPIS As String, Optional qBCProd As String = "", Optional vAliqProd As String = "") As Boolean
        ' Same result pattern as the COFINS method: True only once </PIS> is written.
        TELVARIX_Produto_PIS = False

        Try

            Dim sPisTratTri As String

            ' CST arrives here as a string, so "1" becomes "01". A blank or non-numeric CST makes
            ' CDbl throw before anything is written, and the catch then reports it.
            sPisTratTri = CDbl(CST).ToString("00")
            pPIS = CStr(pPIS)

            If Trim(sPisTratTri) = "" Then
                sPisTratTri = "09"
                sPisTratTri = Format(sPisTratTri, "00")
            End If

            ' Normalized as in the COFINS method. However, the rate pPIS uses width 15, whereas
            ' pCOFINS uses 12.
            If Trim(vBC) <> "" Then
                vBC = CDbl(vBC).ToString("###,###,##0.00")
                vBC = TELVARIX_DIVERSOS.FormataCampo(vBC, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vBC = ""
            End If

            If Trim(pPIS) <> "" Then
                pPIS = CDbl(pPIS).ToString("###,###,##0.00")
                pPIS = TELVARIX_DIVERSOS.FormataCampo(pPIS, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                pPIS = ""
            End If

            If Trim(vPIS) <> "" Then
                vPIS = CDbl(vPIS).ToString("###,###,##0.00")
                vPIS = TELVARIX_DIVERSOS.FormataCampo(vPIS, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vPIS = ""
            End If

            ' vAliqProd is reformatted with four decimals, as in the COFINS method.
            If Trim(vAliqProd) <> "" Then
                vAliqProd = CDbl(vAliqProd).ToString("###,###,##0.0000")
                vAliqProd = TELVARIX_DIVERSOS.FormataCampo(vAliqProd, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vAliqProd = ""
            End If

            ' Quantity gets four decimals and width 16, matching the COFINS quantity.
            If Trim(qBCProd) <> "" Then
                qBCProd = CDbl(qBCProd).ToString("###,###,##0.0000")
                qBCProd = TELVARIX_DIVERSOS.FormataCampo(qBCProd, TELVARIX_DIVERSOS.FormatarEM.Valor, 16, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                qBCProd = ""
            End If

            ' Exactly one child group is written inside this tag.
            SW.WriteLine("<PIS>")

            ' CST 01 or 02 writes base, rate and value, each defaulted to 0.00 when not numeric.
            If sPisTratTri = "01" Or sPisTratTri = "02" Then
                SW.WriteLine("<PISAliq>")
                SW.WriteLine("<CST>" & sPisTratTri & "</CST>")

                If Not IsNumeric(vBC) Then
                    vBC = "0.00"
                End If

                If Not IsNumeric(pPIS) Then
                    pPIS = "0.00"
                End If

                If Not IsNumeric(vPIS) Then
                    vPIS = "0.00"
                End If

                SW.WriteLine("<vBC>" & vBC & "</vBC>")
                SW.WriteLine("<pPIS>" & pPIS & "</pPIS>")
                SW.WriteLine("<vPIS>" & vPIS & "</vPIS>")

                SW.WriteLine("</PISAliq>")

            ElseIf sPisTratTri = "03" Then

                ' CST 03 writes quantity, per-unit rate and value, each defaulted to 0.00 when not
                ' numeric.
                SW.WriteLine("<PISQtde>")
                SW.WriteLine("<CST>" & sPisTratTri & "</CST>")

                If Not IsNumeric(qBCProd) Then
                    qBCProd = "0.00"
                End If

                If Not IsNumeric(vAliqProd) Then
                    vAliqProd = "0.00"
                End If

                If Not IsNumeric(vPIS) Then
                    vPIS = "0.00"
                End If

                SW.WriteLine("<qBCProd>" & qBCProd & "</qBCProd>")
                SW.WriteLine("<vAliqProd>" & vAliqProd & "</vAliqProd>")
                SW.WriteLine("<vPIS>" & vPIS & "</vPIS>")

                SW.WriteLine("</PISQtde>")

            ElseIf sPisTratTri = "04" Or sPisTratTri = "06" Or sPisTratTri = "07" Or sPisTratTri = "08" Or sPisTratTri = "09" Or sPisTratTri = "05" Then

                ' CST 04 through 09 write only the CST. The test lists them in a different order
                ' but covers the same set as in COFINS.
                SW.WriteLine("<PISNT>")
                SW.WriteLine("<CST>" & sPisTratTri & "</CST>")
                SW.WriteLine("</PISNT>")

            Else

                ' Any other code writes PISOutr. A numeric pPIS picks the base and rate pair,
                ' otherwise the quantity pair is written without zero defaulting.
                SW.WriteLine("<PISOutr>")
                SW.WriteLine("<CST>" & sPisTratTri & "</CST>")

                If IsNumeric(pPIS) Then
                    SW.WriteLine("<vBC>" & vBC & "</vBC>")
                    SW.WriteLine("<pPIS>" & pPIS & "</pPIS>")
                Else
                    SW.WriteLine("<qBCProd>" & qBCProd & "</qBCProd>")
                    SW.WriteLine("<vAliqProd>" & vAliqProd & "</vAliqProd>")
                End If

                ' vPIS is the only PISOutr value forced to 0.00.
                If Not IsNumeric(vPIS) Then
                    vPIS = "0.00"
                End If

                SW.WriteLine("<vPIS>" & vPIS & "</vPIS>")
                SW.WriteLine("</PISOutr>")

            End If

            SW.WriteLine("</PIS>")
            TELVARIX_Produto_PIS = True

        Catch ex As Exception

            ' The error is shown to the user and the function returns False.
            MsgBox("Erro PIS " & ex.Message, MsgBoxStyle.Critical, sTitulo)
        End Try

    End Function

    Public Function TELVARIX_Produto_Tributos_Devolvidos_IPI(pDevol As String, vIPIDevol As String)
        ' No return type is declared, so under Option Strict Off the result is an Object. It is
        ' True on success and False on any exception, and no message box is shown.
        Try


            ' A blank input defaults to 0.00, unlike in PIS and COFINS, so both elements are
            ' always written with a value.
            If Trim(pDevol) <> "" Then
                pDevol = CDbl(pDevol).ToString("###,###,##0.00")
                pDevol = TELVARIX_DIVERSOS.FormataCampo(pDevol, TELVARIX_DIVERSOS.FormatarEM.Valor, 12, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                pDevol = "0.00"
            End If

            If Trim(vIPIDevol) <> "" Then
                vIPIDevol = CDbl(vIPIDevol).ToString("###,###,##0.00")
                vIPIDevol = TELVARIX_DIVERSOS.FormataCampo(vIPIDevol, TELVARIX_DIVERSOS.FormatarEM.Valor, 12, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vIPIDevol = "0.00"
            End If

            ' This group contains its own IPI child with only vIPIDevol. It is separate from the
            ' IPI group written by TELVARIX_Produto_IPI.
            SW.WriteLine("<impostoDevol>")
            SW.WriteLine("<pDevol>" & pDevol & "</pDevol>")
            SW.WriteLine("<IPI>")
            SW.WriteLine("<vIPIDevol>" & vIPIDevol & "</vIPIDevol>")
            SW.WriteLine("</IPI>")
            SW.WriteLine("</impostoDevol>")

            TELVARIX_Produto_Tributos_Devolvidos_IPI = True
        Catch ex As Exception

            TELVARIX_Produto_Tributos_Devolvidos_IPI = False
        End Try
    End Function


    Public Function TELVARIX_Produto_IPI(clEnq As String, CNPJProd As String, cSelo As String, qSelo As String, cEnq As String, CST As String, vBC As String, pIPI As String, vIPI As String, _
    vUnid As String, _
    qUnid As String, Optional TipoCalculo As TELVARIX_DIVERSOS.eTipoCalculo = TELVARIX_DIVERSOS.eTipoCalculo.EmValor) As Boolean
        ' False until </IPI> is written.
        TELVARIX_Produto_IPI = False

        Try
            ' A blank or non-positive value becomes a literal zero with the field's decimals, so
            ' -5 gives 0.00. A positive value is formatted and passed to FormataCampo. The test
            ' compares with "" without trimming.
            If vBC <> "" Then
                If CDbl(vBC) > 0 Then
                    vBC = CDbl(vBC).ToString("###,###,##0.00")
                    vBC = TELVARIX_DIVERSOS.FormataCampo(vBC, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                Else
                    vBC = "0.00"
                End If
            Else
                vBC = "0.00"
            End If

            If vIPI <> "" Then
                If CDbl(vIPI) > 0 Then
                    vIPI = CDbl(vIPI).ToString("###,###,##0.00")
                    vIPI = TELVARIX_DIVERSOS.FormataCampo(vIPI, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                Else
                    vIPI = "0.00"
                End If
            Else
                vIPI = "0.00"
            End If

            ' pIPI is formatted with four decimals here, whereas the PIS and COFINS rates use two.
            If pIPI <> "" Then
                If CDbl(pIPI) > 0 Then
                    pIPI = CDbl(pIPI).ToString("###,###,##0.0000")
                    pIPI = TELVARIX_DIVERSOS.FormataCampo(pIPI, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                Else
                    pIPI = "0.0000"
                End If
            Else
                pIPI = "0.0000"
            End If


            ' Unit value and quantity both use four decimals and width 15.
            If vUnid <> "" Then
                If CDbl(vUnid) > 0 Then
                    vUnid = CDbl(vUnid).ToString("###,###,##0.0000")
                    vUnid = TELVARIX_DIVERSOS.FormataCampo(vUnid, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                Else
                    vUnid = "0.0000"
                End If
            Else
                vUnid = "0.0000"
            End If

            If qUnid <> "" Then
                If CDbl(qUnid) > 0 Then
                    qUnid = CDbl(qUnid).ToString("###,###,##0.0000")
                    qUnid = TELVARIX_DIVERSOS.FormataCampo(qUnid, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
                Else
                    qUnid = "0.0000"
                End If
            Else
                qUnid = "0.0000"
            End If


            '<IPI>
            SW.WriteLine("<IPI>")

            ' Each optional element is written only when non-blank after trimming. A Nothing
            ' argument throws on .Trim and ends in the catch.
            If clEnq.Trim <> "" Then
                SW.WriteLine("<clEnq>" & clEnq.Trim & "</clEnq>")
            End If

            If CNPJProd.Trim <> "" Then
                SW.WriteLine("<CNPJProd>" & CNPJProd.Trim & "</CNPJProd>")
            End If

            If cSelo.Trim <> "" Then
                SW.WriteLine("<cSelo>" & cSelo.Trim & "</cSelo>")
            End If

            If qSelo.Trim <> "" Then
                SW.WriteLine("<qSelo>" & qSelo.Trim & "</qSelo>")
            End If


            ' A blank cEnq is written as 999, so this element is always present.
            If cEnq.Trim = "" Then
                SW.WriteLine("<cEnq>999</cEnq>")
            Else
                SW.WriteLine("<cEnq>" & cEnq.Trim & "</cEnq>")
            End If

            ' CST is compared exactly as passed, with no reformatting. So "0" or " 00" does not
            ' match and is written as IPINT.
            If CST = "00" Or CST = "49" Or CST = "50" Or CST = "99" Then

                SW.WriteLine("<IPITrib>")
                SW.WriteLine("<CST>" & CST & "</CST>")

                ' Only Percentual writes base and rate. Any other value, including the default
                ' EmValor, writes quantity and unit value.
                If TipoCalculo = TELVARIX_DIVERSOS.eTipoCalculo.Percentual Then

                    SW.WriteLine("<vBC>" & vBC & "</vBC>")
                    SW.WriteLine("<pIPI>" & pIPI & "</pIPI>")
                Else
                    SW.WriteLine("<qUnid>" & qUnid & "</qUnid>")
                    SW.WriteLine("<vUnid>" & vUnid & "</vUnid>")
                End If

                SW.WriteLine("<vIPI>" & vIPI & "</vIPI>")

                SW.WriteLine("</IPITrib>")

            Else

                ' For the remaining CST codes, IPINT carries only the CST, and the normalized
                ' amounts are not written.
                SW.WriteLine("<IPINT>")

                SW.WriteLine("<CST>" & CST & "</CST>")
                SW.WriteLine("</IPINT>")
            End If

            '</IPI>
            SW.WriteLine("</IPI>")

            TELVARIX_Produto_IPI = True

        Catch ex As Exception
            ' Inside a Catch, Err.Description holds the caught exception's message. The function
            ' then returns False.
            MsgBox(Err.Description, MsgBoxStyle.Critical, sTitulo)
        End Try

    End Function

End Class
