' Writes the product part of an NF-e item as XML lines to the shared writer SW, with one call per
' invoice item. TELVARIX_Produto first checks the required product fields and normalises text and
' numbers through TELVARIX_DIVERSOS helpers. Only then does it write the <det> opening and the
' <prod> content, adding a <comb> fuel block when the shared Combust object carries a product
' code. TELVARIX_Produto_ICMS_Destino writes the <ICMSUFDest> group separately. Callers must fill
' Combust before the item call it belongs to, because a call that completes successfully clears
' it.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.XPath
Imports System.Web.Services.Protocols

Imports GALNEVO.TELVARIX_DIVERSOS

Partial Public Class TELVARIX_GERAXML

	''' <summary>
	''' Every argument is a string and is converted inside the method. The optional money amounts
	''' default to "0", and ValorEntraTotalNF defaults to ind_EntraValorNF. The method returns False
	''' after showing a message box when a required field is blank or an exception occurs.
	''' </summary>
	Public Function TELVARIX_Produto(ByVal NumItem As String, ByVal CodProduto As String, ByVal cEAN As String, ByVal Descricao As String, ByVal NCM As String, ByVal EXTIPI As String, ByVal CFOP As String, ByVal uCom As String, ByVal qCom As String, ByVal vUnCom As String, ByVal vProd As String, ByVal cEANTrib As String, ByVal uTrib As String, ByVal qTrib As String, ByVal vUnTrib As String, Optional ByVal vFrete As String = "0", Optional ByVal vSeg As String = "0", Optional ByVal VDesconto As String = "0", Optional ByVal vOutros As String = "0", Optional ByVal ValorEntraTotalNF As TELVARIX_DIVERSOS.IndTot_ValorItem = TELVARIX_DIVERSOS.IndTot_ValorItem.ind_EntraValorNF, Optional ByVal NumeroPedido As String = "", Optional NumeroPedidoItem As String = "", Optional ByVal nFCI As String = "", Optional ByVal CEST As String = "", Optional ByVal NVE As String = "", Optional ByVal indEscala As String = "S", Optional ByVal CNPJFabr As String = "", Optional cBenef As String = "", Optional cBarra As String = "", Optional cBarraTrib As String = "") As Boolean
		'	qCom : Quantidade Comercial	DOUBLE	12
		'	qTrib : Quantidade Tributavel	DOUBLE	12

		Dim OK As Boolean = False

		' All required-field checks and conversions run before the first SW.WriteLine. A blank
		' required field therefore leaves SW untouched: Exit Try jumps to the return with OK still
		' False.
		Try
            If Trim(CodProduto) = "" Then
                Call MsgBox("O campo 'CÓDIGO DO PRODUTO/SERVIÇO', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Try
            End If

            ' 60 is the length argument FormataCampo receives for the product code. Each later
            ' field passes its own value, such as 120 for the description, 8 for NCM and 4 for
            ' CFOP.
            CodProduto = TELVARIX_DIVERSOS.FormataCampo(CodProduto, TELVARIX_DIVERSOS.FormatarEM.Texto, 60, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)

            If Trim(Descricao) = "" Then
                Call MsgBox("O campo 'DESCRIÇÃO DO PRODUTO/SERVIÇO', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Try
            End If

            Descricao = TELVARIX_DIVERSOS.TiraAcentos(Descricao)
            Descricao = TELVARIX_DIVERSOS.FormataCampo(Descricao, TELVARIX_DIVERSOS.FormatarEM.Texto, 120, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)

            If Trim(NCM) <> "" Then
                NCM = TELVARIX_DIVERSOS.TiraPonto(NCM)
                NCM = TELVARIX_DIVERSOS.FormataCampo(NCM, TELVARIX_DIVERSOS.FormatarEM.Texto, 8, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If

            If Trim(CFOP) = "" Then
                Call MsgBox("O campo 'CFOP DO PRODUTO/SERVIÇO', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Try
            End If
            CFOP = TELVARIX_DIVERSOS.TiraPonto(CFOP)
            CFOP = TELVARIX_DIVERSOS.FormataCampo(CFOP, TELVARIX_DIVERSOS.FormatarEM.Texto, 4, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)


            ' Quantities and values are not range-checked here, so zero or negative numbers pass
            ' as long as the text is not blank.
            If Trim(qCom) = "" Then
                Call MsgBox("O campo 'QUANTIDADE Comercial DO PRODUTO/SERVIÇO', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Try
            End If
            ' The quantity is rounded to four decimal places using the current culture's
            ' separators before FormataCampo runs. For example, 3 becomes 3 with four zero
            ' decimals.
            qCom = CDbl(qCom).ToString("###,###,##0.0000")
            qCom = TELVARIX_DIVERSOS.FormataCampo(qCom, TELVARIX_DIVERSOS.FormatarEM.Valor, 12, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)

            If Trim(vUnCom) = "" Then
                Call MsgBox("O campo 'VALOR UNITÁRIO Comercial DO PRODUTO/SERVIÇO', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Try
            End If
            ' Unit values keep seven decimal places and use a length of 16, so 1.5 becomes
            ' 1.5000000 before FormataCampo.
            vUnCom = CDbl(vUnCom).ToString("###,###,##0.0000000")
            vUnCom = TELVARIX_DIVERSOS.FormataCampo(vUnCom, TELVARIX_DIVERSOS.FormatarEM.Valor, 16, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)


            If Trim(qTrib) = "" Then
                Call MsgBox("O campo 'Quantidade Tributaria DO PRODUTO/SERVIÇO', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Try
            End If
            qTrib = CDbl(qTrib).ToString("###,###,##0.0000")
            qTrib = TELVARIX_DIVERSOS.FormataCampo(qTrib, TELVARIX_DIVERSOS.FormatarEM.Valor, 12, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)


            If Trim(vProd) = "" Then
                Call MsgBox("O campo 'VALOR TOTAL Comercial DO PRODUTO/SERVIÇO', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Try
            End If
            ' The item total keeps two decimal places with a length of 15. For example, 12.345
            ' rounds to 12.35 before FormataCampo.
            vProd = CDbl(vProd).ToString("###,###,##0.00")
            vProd = TELVARIX_DIVERSOS.FormataCampo(vProd, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)

            If Trim(uTrib) = "" Then
                Call MsgBox("O campo 'UNIDADE Tributável DO PRODUTO/SERVIÇO', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Try
            End If
            uTrib = TELVARIX_DIVERSOS.TiraAcentos(uTrib)
            uTrib = TELVARIX_DIVERSOS.FormataCampo(uTrib, TELVARIX_DIVERSOS.FormatarEM.Texto, 6, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)

            If Trim(uCom) = "" Then
                Call MsgBox("O campo 'UNIDADE Comercial DO PRODUTO/SERVIÇO', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Try
            End If
            uCom = TELVARIX_DIVERSOS.TiraAcentos(uCom)
            uCom = TELVARIX_DIVERSOS.FormataCampo(uCom, TELVARIX_DIVERSOS.FormatarEM.Texto, 6, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)

            If Trim(vUnTrib) = "" Then
                Call MsgBox("O campo 'VALOR UNITÁRIO Tributável DO PRODUTO/SERVIÇO', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
                Exit Try
            End If
            vUnTrib = CDbl(vUnTrib).ToString("###,###,##0.0000000")
            vUnTrib = TELVARIX_DIVERSOS.FormataCampo(vUnTrib, TELVARIX_DIVERSOS.FormatarEM.Valor, 16, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)


            If Trim(vFrete) <> "" Then
                vFrete = CDbl(vFrete).ToString("###,###,##0.00")
                vFrete = TELVARIX_DIVERSOS.FormataCampo(vFrete, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vFrete = "0"
            End If

            If Trim(vSeg) <> "" Then
                vSeg = CDbl(vSeg).ToString("###,###,##0.00")
                vSeg = TELVARIX_DIVERSOS.FormataCampo(vSeg, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vSeg = "0"
            End If

            If Trim(VDesconto) <> "" Then
                VDesconto = CDbl(VDesconto).ToString("###,###,##0.00")
                VDesconto = TELVARIX_DIVERSOS.FormataCampo(VDesconto, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                VDesconto = "0"
            End If

            If Trim(vOutros) <> "" Then
                vOutros = CDbl(vOutros).ToString("###,###,##0.00")
                vOutros = TELVARIX_DIVERSOS.FormataCampo(vOutros, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                vOutros = "0"
            End If


            ' Int converts the trimmed item number to a number, dropping any fraction, so "3" is
            ' written as nItem="3". Non-numeric text raises an exception before any line is
            ' written. Chr(34) supplies the quotes around the attribute. Neither <det> nor <prod>
            ' is closed in this method.
            SW.WriteLine("<det nItem=" & Chr(34) & Int(Trim(NumItem)) & Chr(34) & ">")

            SW.WriteLine("<prod>")
            SW.WriteLine("<cProd>" & CodProduto & "</cProd>")
            If Trim(cEAN) <> "" Then
                SW.WriteLine("<cEAN>" & cEAN.Trim & "</cEAN>")
            Else
                ' A blank cEAN still produces the empty element <cEAN/>, whereas a blank cBarra
                ' leaves its tag out entirely.
                SW.WriteLine("<cEAN/>")
            End If
            If Trim(cBarra) <> "" Then
                SW.WriteLine("<cBarra>" & cBarra.Trim & "</cBarra>")
            End If
            SW.WriteLine("<xProd>" & Descricao & "</xProd>")
            If NCM <> "" Then
                SW.WriteLine("<NCM>" & NCM & "</NCM>")
            End If
            If NVE.Trim <> "" Then
                SW.WriteLine("<NVE>" & NVE.Trim & "</NVE>")
            End If
            If CEST.Trim <> "" Then
                SW.WriteLine("<CEST>" & CEST.Trim & "</CEST>")
            End If
            ' indEscala is uppercased but not trimmed. With the default "S", only
            ' <indEscala>S</indEscala> is written.
            If indEscala.Trim <> "" Then
                SW.WriteLine("<indEscala>" & indEscala.ToUpper & "</indEscala>")
            End If
            ' An indEscala of "n" or "N" also writes CNPJFabr exactly as passed, even when it is
            ' blank.
            If indEscala.ToUpper = "N" Then ' FABRICAÇÃO PROPRIA
                SW.WriteLine("<CNPJFabr>" & CNPJFabr & "</CNPJFabr>")
            End If
            If cBenef.Trim <> "" Then
                SW.WriteLine("<cBenef>" & cBenef.Trim & "</cBenef>")
            End If
            If EXTIPI.Trim <> "" Then
                SW.WriteLine("<EXTIPI>" & EXTIPI.Trim & "</EXTIPI>")
            End If

            SW.WriteLine("<CFOP>" & CFOP & "</CFOP>")
            SW.WriteLine("<uCom>" & uCom & "</uCom>")
            SW.WriteLine("<qCom>" & qCom & "</qCom>")
            SW.WriteLine("<vUnCom>" & vUnCom & "</vUnCom>")
            SW.WriteLine("<vProd>" & vProd & "</vProd>")
            ' cEANTrib follows the same rule as cEAN: when blank it is written as the empty
            ' element <cEANTrib/>.
            If cEANTrib.Trim <> "" Then
                SW.WriteLine("<cEANTrib>" & cEANTrib.Trim & "</cEANTrib>")
            Else
                SW.WriteLine("<cEANTrib/>")
            End If
            If Trim(cBarraTrib) <> "" Then
                SW.WriteLine("<cBarraTrib>" & cBarraTrib.Trim & "</cBarraTrib>")
            End If

            SW.WriteLine("<uTrib>" & uTrib & "</uTrib>")
            SW.WriteLine("<qTrib>" & qTrib & "</qTrib>")
            SW.WriteLine("<vUnTrib>" & vUnTrib & "</vUnTrib>")
            ' The formatted strings are parsed again here, so an amount of zero or below produces
            ' no tag at all.
            If CDbl(vFrete) > 0 Then
                SW.WriteLine("<vFrete>" & vFrete & "</vFrete>")
            End If
            If CDbl(vSeg) > 0 Then
                SW.WriteLine("<vSeg>" & vSeg & "</vSeg>")
            End If
            If CDbl(VDesconto) > 0 Then
                SW.WriteLine("<vDesc>" & VDesconto & "</vDesc>")
            End If
            If CDbl(vOutros) > 0 Then
                SW.WriteLine("<vOutro>" & vOutros & "</vOutro>")
            End If
            ' Concatenating the enum writes its underlying numeric value, not its member name.
            SW.WriteLine("<indTot>" & ValorEntraTotalNF & "</indTot>")

            If NumeroPedido.Trim <> "" Then
                SW.WriteLine("<xPed>" & NumeroPedido.Trim & "</xPed>")
            End If
            If NumeroPedidoItem.Trim <> "" Then
                SW.WriteLine("<nItemPed>" & NumeroPedidoItem.Trim & "</nItemPed>")
            End If
            If Trim(nFCI) <> "" Then
                SW.WriteLine("<nFCI>" & nFCI.Trim & "</nFCI>")
            End If

            ' Combust is state shared across calls. The whole <comb> block is written only when
            ' cProdANP is not blank, and each of the four following tags appears only when its own
            ' field is filled.
            If (Combust.cProdANP.Trim <> "") Then ' é combustível ..
                SW.WriteLine("<comb>")
                SW.WriteLine("<cProdANP>" & Combust.cProdANP & "</cProdANP>")

                If Combust.pMixGN.Trim <> "" Then
                    SW.WriteLine("<pMixGN>" & Combust.pMixGN & "</pMixGN>")
                End If
                If Combust.CODIF.Trim <> "" Then
                    SW.WriteLine("<CODIF>" & Combust.CODIF & "</CODIF>")
                End If
                If Combust.qTemp.Trim <> "" Then
                    SW.WriteLine("<qTemp>" & Combust.qTemp & "</qTemp>")
                End If
                If Combust.UFCons.Trim <> "" Then
                    SW.WriteLine("<UFCons>" & Combust.UFCons & "</UFCons>")
                End If
                ' And evaluates all three conditions. The <CIDE> group therefore appears only when
                ' qBCProd, vAliqProd and vCIDE are all filled; if any one of them is missing, none
                ' of the three is written.
                If Combust.qBCProd.Trim <> "" And Combust.vAliqProd.Trim <> "" And Combust.vCIDE.Trim <> "" Then
                    SW.WriteLine("<CIDE>")
                    If Combust.qBCProd.Trim <> "" Then
                        SW.WriteLine("<qBCProd>" & Combust.qBCProd & "</qBCProd>")
                    End If
                    If Combust.vAliqProd.Trim <> "" Then
                        SW.WriteLine("<vAliqProd>" & Combust.vAliqProd & "</vAliqProd>")
                    End If
                    If Combust.vCIDE.Trim <> "" Then
                        SW.WriteLine("<vCIDE>" & Combust.vCIDE & "</vCIDE>")
                    End If
                    SW.WriteLine("</CIDE>")
                End If
                SW.WriteLine("</comb>")

            End If

            ' Clearing the fuel fields stops one item's fuel data from appearing in the next item.
            ' This reset is reached only on success, so after an early exit or an exception
            ' Combust keeps its values for the next call.
            Combust.cProdANP = ""
            Combust.pMixGN = ""
            Combust.CODIF = ""
            Combust.qTemp = ""
            Combust.UFCons = ""

            Combust.qBCProd = ""
            Combust.vAliqProd = ""
            Combust.vCIDE = ""

            OK = True

        Catch ex As Exception
            ' An exception, for example CDbl on non-numeric text, is reported using sTitulo and
            ' the method returns False. Lines already written to SW before the failure stay there.
            MsgBox("Erro Produto " & ex.Message, vbCritical, sTitulo)
        End Try

        ' OK is True only when execution reached the end of the Try block.
        TELVARIX_Produto = OK
    End Function

	''' <summary>
	''' Writes the &lt;ICMSUFDest&gt; group. All nine tags are always written, and an empty, zero or
	''' negative value becomes "0.00". Unlike TELVARIX_Produto, a failure returns False with no
	''' message.
	''' </summary>
	Public Function TELVARIX_Produto_ICMS_Destino(ByVal vBCUFDest As String, _
								  ByVal pFCPUFDest As String, _
								  ByVal pICMSUFDest As String, _
								  ByVal pICMSInter As String, _
								  ByVal pICMSInterPart As String, _
								  ByVal vFCPUFDest As String, _
								  ByVal vICMSUFDest As String, _
								  ByVal vICMSUFRemet As String, _
								  ByVal vBCFCPUFDest As String) ' N27a Valor da BC FCP na UF de destino Número 13 V 0-14 V02 Informar o valor da Base de Cálculo do FCP na UF de destino que corresponde aos produtos e/ou serviços. Nota: A soma dos itens destas TAGs ( <vBCFCPUFDest> ) deve ser igual á soma das itens da TAG <vFCPUFDest>

		' Each of the nine values goes through the same steps. A value greater than zero is
		' rounded to two decimals and passed through FormataCampo with a length of 15. A value of
		' zero or below becomes the literal "0.00" without calling FormataCampo. For example, "-5"
		' gives "0.00" and "1234.567" is rounded to two decimals before formatting.
		Try

			' vBCFCPUFDest is converted first even though it is written second. The conversion
			' order does not matter, because writing starts only after every conversion succeeds.
			If Trim(vBCFCPUFDest) <> "" Then
				If CDbl(vBCFCPUFDest) > 0 Then
					vBCFCPUFDest = CDbl(vBCFCPUFDest).ToString("###,###,##0.00")
					vBCFCPUFDest = TELVARIX_DIVERSOS.FormataCampo(vBCFCPUFDest, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
				Else
					vBCFCPUFDest = "0.00"
				End If
			Else
				vBCFCPUFDest = "0.00"
			End If

			If Trim(vBCUFDest) <> "" Then
				If CDbl(vBCUFDest) > 0 Then
					vBCUFDest = CDbl(vBCUFDest).ToString("###,###,##0.00")
					vBCUFDest = TELVARIX_DIVERSOS.FormataCampo(vBCUFDest, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
				Else
					vBCUFDest = "0.00"
				End If
			Else
				vBCUFDest = "0.00"
			End If

			' Percentages such as pFCPUFDest use the same two-decimal format as amounts, so 2
			' becomes 2.00 before FormataCampo.
			If Trim(pFCPUFDest) <> "" Then
				If CDbl(pFCPUFDest) > 0 Then
					pFCPUFDest = CDbl(pFCPUFDest).ToString("###,###,##0.00")
					pFCPUFDest = TELVARIX_DIVERSOS.FormataCampo(pFCPUFDest, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
				Else
					pFCPUFDest = "0.00"
				End If
			Else
				pFCPUFDest = "0.00"
			End If

			If Trim(pICMSUFDest) <> "" Then
				If CDbl(pICMSUFDest) > 0 Then
					pICMSUFDest = CDbl(pICMSUFDest).ToString("###,###,##0.00")
					pICMSUFDest = TELVARIX_DIVERSOS.FormataCampo(pICMSUFDest, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
				Else
					pICMSUFDest = "0.00"
				End If
			Else
				pICMSUFDest = "0.00"
			End If

			If Trim(pICMSInter) <> "" Then
				If CDbl(pICMSInter) > 0 Then
					pICMSInter = CDbl(pICMSInter).ToString("###,###,##0.00")
					pICMSInter = TELVARIX_DIVERSOS.FormataCampo(pICMSInter, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
				Else
					pICMSInter = "0.00"
				End If
			Else
				pICMSInter = "0.00"
			End If

			' pICMSInterPart follows the same rule. A value of 0 still yields a written
			' <pICMSInterPart>0.00</pICMSInterPart>, because every tag in this group is written.
			If Trim(pICMSInterPart) <> "" Then
				If CDbl(pICMSInterPart) > 0 Then
					pICMSInterPart = CDbl(pICMSInterPart).ToString("###,###,##0.00")
					pICMSInterPart = TELVARIX_DIVERSOS.FormataCampo(pICMSInterPart, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
				Else
					pICMSInterPart = "0.00"
				End If
			Else
				pICMSInterPart = "0.00"
			End If

			If Trim(vFCPUFDest) <> "" Then
				If CDbl(vFCPUFDest) > 0 Then
					vFCPUFDest = CDbl(vFCPUFDest).ToString("###,###,##0.00")
					vFCPUFDest = TELVARIX_DIVERSOS.FormataCampo(vFCPUFDest, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
				Else
					vFCPUFDest = "0.00"
				End If
			Else
				vFCPUFDest = "0.00"
			End If

			If Trim(vICMSUFDest) <> "" Then
				If CDbl(vICMSUFDest) > 0 Then
					vICMSUFDest = CDbl(vICMSUFDest).ToString("###,###,##0.00")
					vICMSUFDest = TELVARIX_DIVERSOS.FormataCampo(vICMSUFDest, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
				Else
					vICMSUFDest = "0.00"
				End If
			Else
				vICMSUFDest = "0.00"
			End If

			If Trim(vICMSUFRemet) <> "" Then
				If CDbl(vICMSUFRemet) > 0 Then
					vICMSUFRemet = CDbl(vICMSUFRemet).ToString("###,###,##0.00")
					vICMSUFRemet = TELVARIX_DIVERSOS.FormataCampo(vICMSUFRemet, TELVARIX_DIVERSOS.FormatarEM.Valor, 15, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
				Else
					vICMSUFRemet = "0.00"
				End If
			Else
				vICMSUFRemet = "0.00"
			End If

			' These writes run only after all nine conversions have finished. A non-numeric
			' argument therefore fails inside CDbl and leaves SW unchanged. The tags are written
			' in a fixed order that differs from the parameter order.
			SW.WriteLine("<ICMSUFDest>")
			SW.WriteLine("<vBCUFDest>" & vBCUFDest & "</vBCUFDest>")
			SW.WriteLine("<vBCFCPUFDest>" & vBCFCPUFDest & "</vBCFCPUFDest>")
			SW.WriteLine("<pFCPUFDest>" & pFCPUFDest & "</pFCPUFDest>")
			SW.WriteLine("<pICMSUFDest>" & pICMSUFDest & "</pICMSUFDest>")
			SW.WriteLine("<pICMSInter>" & pICMSInter & "</pICMSInter>")
			SW.WriteLine("<pICMSInterPart>" & pICMSInterPart & "</pICMSInterPart>")
			SW.WriteLine("<vFCPUFDest>" & vFCPUFDest & "</vFCPUFDest>")
			SW.WriteLine("<vICMSUFDest>" & vICMSUFDest & "</vICMSUFDest>")
			SW.WriteLine("<vICMSUFRemet>" & vICMSUFRemet & "</vICMSUFRemet>")
			SW.WriteLine("</ICMSUFDest>")

			' The function declares no return type, so it returns True or False wrapped as an
			' Object.
			TELVARIX_Produto_ICMS_Destino = True
		Catch ex As Exception
			' Failures here are silent, so the caller must check the returned value to know
			' whether the group was written.
			TELVARIX_Produto_ICMS_Destino = False
		End Try

	End Function
End Class
