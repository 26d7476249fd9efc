' Writes the billing, payment, additional-information, purchase and traceability parts of an NF-e
' XML document as text lines on the shared writer SW. Fuel data is the exception: it is stored in
' the shared Combust object and nothing is written for it here. The Abre and Fecha methods only
' emit opening and closing tags, so the caller must bracket the child writers in the right order,
' for example Cobranca_Abre, then Fatura and Duplicata, then Cobranca_Fecha. Each value is cleaned
' by TiraAcentos, TiraBranco or TiraPonto and sized by FormataCampo. Numbers first go through CDbl
' and a grouped fixed-decimal ToString pattern.
Option Explicit On
Imports System.IO
Imports GALNEVO.TELVARIX_DIVERSOS


Partial Public Class TELVARIX_GERAXML

#Region "=== BLOCO INFORMACAO COBRANCA"
	'============================= DUPLICATAS ====================================================
	Public Function TELVARIX_Cobranca_Duplicata(NumDuplica As String, Vencimento As String, VDuplicata As String) As Boolean
		Dim Ok As Boolean = False
		Try
			' The checks run in this order: number, then value, then date. The first blank one
			' shows a message and leaves the function returning the default False. This happens
			' before any line is written, so a rejected call never leaves a partial dup element.
			If Trim(NumDuplica) <> "" Then
				NumDuplica = Trim(NumDuplica)
				NumDuplica = FormataCampo(NumDuplica, FormatarEM.Texto, 60, eTZD.TZD_Brasilia)
			Else
				MsgBox("O campo 'Número da Duplicata', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
				Exit Function
			End If

			If Trim(VDuplicata) <> "" Then
				' CDbl parses with the current culture. Non-numeric text raises an exception,
				' which the Catch turns into a message and a False result.
				VDuplicata = CDbl(VDuplicata).ToString("###,###,##0.00")
				VDuplicata = FormataCampo(VDuplicata, FormatarEM.Valor, 15, eTZD.TZD_Brasilia)
			Else
				MsgBox("O campo 'Valor da Duplicata', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
				Exit Function
			End If

			If Trim(Vencimento) <> "" Then
				Vencimento = FormataCampo(Vencimento, FormatarEM.Data, 10, eTZD.TZD_Brasilia)
			Else
				MsgBox("O campo 'Data de Vencimento', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
				Exit Function
            End If
            SW.WriteLine("<dup>")
			' TiraBranco is applied here, at write time, to the number that FormataCampo has
			' already sized.
			SW.WriteLine("<nDup>" & TiraBranco(NumDuplica) & "</nDup>")
			SW.WriteLine("<dVenc>" & Vencimento & "</dVenc>")
			SW.WriteLine("<vDup>" & VDuplicata & "</vDup>")
			SW.WriteLine("</dup>")
			Return True
		Catch ex As Exception
			MsgBox("Erro Duplicata " & ex.Message, MsgBoxStyle.Critical, sTitulo)
		End Try
	End Function
	''' <summary>
	''' Only VOriginal is required. VDesconto defaults to empty and is then left unformatted.
	''' VLiquido defaults to "0", which passes the blank check but is later dropped by the
	''' greater-than-zero test, so a default call writes no vLiq.
	''' </summary>
	Public Function TELVARIX_Cobranca_Fatura(Numero As String, VOriginal As String, Optional VDesconto As String = "", Optional VLiquido As String = "0") As Boolean
		Dim Ok As Boolean = False
		Try
			If Trim(Numero) <> "" Then Numero = FormataCampo(Numero, FormatarEM.Texto, 60, eTZD.TZD_Brasilia)

			If Trim(VOriginal) <> "" Then
				VOriginal = CDbl(VOriginal).ToString("###,###,##0.00")
				VOriginal = FormataCampo(VOriginal, FormatarEM.Valor, 15, eTZD.TZD_Brasilia)
			Else
				MsgBox("O campo 'Valor Original da Fatura', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
				Exit Function
			End If

			If Trim(VDesconto) <> "" Then
				VDesconto = CDbl(VDesconto).ToString("###,###,##0.00")
				VDesconto = FormataCampo(VDesconto, FormatarEM.Valor, 15, eTZD.TZD_Brasilia)
			End If

			If Trim(VLiquido) <> "" Then
				VLiquido = CDbl(VLiquido).ToString("###,###,##0.00")
				VLiquido = FormataCampo(VLiquido, FormatarEM.Valor, 15, eTZD.TZD_Brasilia)
			Else
				MsgBox("O campo 'Valor Liquido da Fatura', deverá ser informado de forma correta. ", MsgBoxStyle.Critical, "Erro na criação de sua NF-e")
				Exit Function
            End If
            SW.WriteLine("<fat>")
			' The fat element is always written once validation passes, even when all of its
			' children are skipped. For example, VOriginal "0" with default VLiquido yields an
			' empty fat pair.
			If Numero.Trim <> "" Then SW.WriteLine("<nFat>" & Numero.Trim & "</nFat>")
			If CDbl(VOriginal) > 0 Then SW.WriteLine("<vOrig>" & VOriginal & "</vOrig>")
			' An empty discount fails IsNumeric and is omitted. An explicit "0" becomes "0.00",
			' which is numeric, so a zero vDesc is still written, unlike vOrig and vLiq.
			If IsNumeric(VDesconto) Then SW.WriteLine("<vDesc>" & VDesconto & "</vDesc>")
			If CDbl(VLiquido) > 0 Then SW.WriteLine("<vLiq>" & VLiquido & "</vLiq>")
			SW.WriteLine("</fat>")
			Return True
		Catch ex As Exception
			MsgBox("Erro Duplicata Fatura " & ex.Message, MsgBoxStyle.Critical, sTitulo)
		End Try
	End Function
	Public Sub TELVARIX_Cobranca_Abre()
		SW.WriteLine("<cobr>")
	End Sub
	Public Sub TELVARIX_Cobranca_Fecha()
		SW.WriteLine("</cobr>")
	End Sub
    Public Function TELVARIX_FormaPagamentoAbre() As Boolean
		SW.WriteLine("<pag>")
		Return True
	End Function
	''' <summary>
	''' The default "0.00" parses to zero, so vTroco is omitted and only the closing pag tag is
	''' written. An empty Troco skips formatting and reaches CDbl with no Try around it, so the
	''' exception goes to the caller.
	''' </summary>
	Public Function TELVARIX_FormaPagamentoFecha(Optional ByVal Troco As String = "0.00") As Boolean
		If Trim(Troco) <> "" Then
			Troco = CDbl(Troco).ToString("###,###,##0.00")
			Troco = FormataCampo(Troco, FormatarEM.Valor, 15, eTZD.TZD_Brasilia)
		End If
		If CDbl(Troco) > 0 Then SW.WriteLine("<vTroco>" & Troco & "</vTroco>")
		SW.WriteLine("</pag>")
		Return True
	End Function
#End Region

#Region "=== BLOCO INFORMACAO ADICIONAIS"

    Public Sub TELVARIX_InformacaoADD_Abre()
		SW.WriteLine("<infAdic>")
	End Sub

	Public Function TELVARIX_InformacaoADD_OBSCont(sCampo As String, sTexto As String) As Boolean
		Dim Ok As Boolean = False

		Try
			' If either argument is blank, the function exits returning False and writes nothing.
			' The field name is sized with 20 and the text with 60 after accents are removed.
			If Trim(sCampo) = "" Or Trim(sTexto) = "" Then Exit Function
				SW.WriteLine("<obsCont xCampo=" & Chr(34) & FormataCampo(sCampo, FormatarEM.Texto, 20, eTZD.TZD_Brasilia) & Chr(34) & ">")
				SW.WriteLine("<xTexto>" & FormataCampo(TiraAcentos(sTexto.Trim), FormatarEM.Texto, 60, eTZD.TZD_Brasilia) & "</xTexto>")
				SW.WriteLine("</obsCont>")
			Ok = True
		Catch ex As Exception
			MsgBox("Erro Informacao add Obs " & ex.Message, MsgBoxStyle.Critical, sTitulo)
		End Try
		Return Ok
	End Function
    Public Function TELVARIX_InformacaoADD_OBSFisco(sCampo As String, sTexto As String) As Boolean
        Dim Ok As Boolean = False

        Try
            ' Same rules as the contributor observation above, but emitted as an obsFisco element.
            If Trim(sCampo) = "" Or Trim(sTexto) = "" Then Exit Function
            SW.WriteLine("<obsFisco xCampo=" & Chr(34) & FormataCampo(sCampo, FormatarEM.Texto, 20, eTZD.TZD_Brasilia) & Chr(34) & ">")
            SW.WriteLine("<xTexto>" & FormataCampo(TiraAcentos(sTexto.Trim), FormatarEM.Texto, 60, eTZD.TZD_Brasilia) & "</xTexto>")
            SW.WriteLine("</obsFisco>")
            Ok = True
        Catch ex As Exception
            MsgBox("Erro Informacao add Obs " & ex.Message, MsgBoxStyle.Critical, sTitulo)
        End Try
        Return Ok
    End Function

    Public Function TELVARIX_InformacaoADD_Fisco(sTexto As String) As Boolean
		Dim Ok As Boolean = False
		Try
			' Blank text skips cleaning but is still written, producing an empty infAdFisco
			' element. Non-blank text is stripped of accents and sized with 2000.
			If Trim(sTexto) <> "" Then
				sTexto = TiraAcentos(sTexto)
				sTexto = FormataCampo(sTexto, FormatarEM.Texto, 2000, eTZD.TZD_Brasilia)
			End If
			SW.WriteLine("<infAdFisco>" & Trim(sTexto.Trim) & "</infAdFisco>")
			Ok = True
		Catch ex As Exception
			MsgBox("Erro InformacaoAdd Fisco " & ex.Message, MsgBoxStyle.Critical, sTitulo)
		End Try
		Return Ok
	End Function
	Public Function TELVARIX_InformacaoADD_Complementar(infCpl As String) As Boolean
		Dim Ok As Boolean = False
		Try
			' Unlike the fiscal note, a blank complementary text writes nothing and returns False.
			' Otherwise it is stripped of accents and sized with 5000.
			If Trim(infCpl) <> "" Then
				infCpl = TiraAcentos(infCpl)
				infCpl = FormataCampo(infCpl, FormatarEM.Texto, 5000, eTZD.TZD_Brasilia)
			Else
				infCpl = " "
				Exit Function
			End If
			If Trim(infCpl) <> "" Then SW.WriteLine("<infCpl>" & Trim(infCpl) & "</infCpl>")
            Ok = True
        Catch ex As Exception
			MsgBox("Erro Informacao Complementar " & ex.Message, MsgBoxStyle.Critical, sTitulo)
		End Try
		Return Ok
	End Function

    Public Sub TELVARIX_InformacaoADD_Fecha()
        SW.WriteLine("</infAdic>")
    End Sub
#End Region

#Region "=== BLOCO INFORMACOES DE COMPRA FATURA"
    Public Function TELVARIX_Compras(xNEmp As String, xPed As String, xCont As String) As Boolean
		Dim Ok As Boolean = False
		'nota de empenho
		Try
			' Only the commitment note is mandatory; a blank value shows a message and returns
			' False before anything is written. Blank order and contract values are still emitted
			' below as empty xPed and xCont elements.
			If Trim(xNEmp) <> "" Then
				xNEmp = TiraAcentos(xNEmp)
				xNEmp = FormataCampo(xNEmp, FormatarEM.Texto, 17, eTZD.TZD_Brasilia)
			Else
				MsgBox("O Campo 'Nota de Empenho' deverá ser informado OBRIGATÓRIAMENTE.", MsgBoxStyle.Critical, "Não será possível concluir esta NFe")
				Exit Function
			End If
			If Trim(xPed) <> "" Then
				xPed = TiraAcentos(xPed)
				xPed = FormataCampo(xPed, FormatarEM.Texto, 60, eTZD.TZD_Brasilia)
			Else
				xPed = ""
			End If
			If Trim(xCont) <> "" Then
				xCont = TiraAcentos(xCont)
				xCont = FormataCampo(xCont, FormatarEM.Texto, 60, eTZD.TZD_Brasilia)
			Else
				xCont = ""
			End If
            If Trim(xNEmp) <> "" Then
                SW.WriteLine("<compra>")
                SW.WriteLine("<xNEmp>" & xNEmp & "</xNEmp>")
                SW.WriteLine("<xPed>" & xPed & "</xPed>")
                SW.WriteLine("<xCont>" & xCont & "</xCont>")
                SW.WriteLine("</compra>")
            End If
            Ok = True
		Catch ex As Exception
			MsgBox("Erro Compras " & ex.Message, MsgBoxStyle.Critical, sTitulo)
		End Try
		Return Ok
	End Function

#End Region

#Region "===INFORMAÇÃO DE COMBUSTIVEIS E RASTREABILIDADE"
    ''' <summary>
    ''' Nothing is written here: cleaned values are copied into the shared Combust fields for later
    ''' output. The method has no Try, so a non-numeric quantity, rate or CIDE value makes CDbl
    ''' throw to the caller. pMixGN is stored exactly as received.
    ''' </summary>
    Public Function TELVARIX_Produto_Combustivel(cProdANP As String, pMixGN As String, CODIF As String, qTemp As String, UFCons As String, qBCProd As String, vAliqProd As String, vCIDE As String) As Boolean
        Dim Result As Boolean = True

        If Trim(cProdANP) <> "" Then cProdANP = TiraAcentos(FormataCampo(cProdANP, FormatarEM.Texto, 9, eTZD.TZD_Brasilia))
        If Trim(CODIF) <> "" Then CODIF = TiraAcentos(FormataCampo(CODIF, FormatarEM.Texto, 21, eTZD.TZD_Brasilia))
        If Trim(qTemp) <> "" Then qTemp = TiraAcentos(FormataCampo(qTemp, FormatarEM.Texto, 21, eTZD.TZD_Brasilia))
        If Trim(qBCProd) <> "" Then
            ' The quantity base uses four decimals and size 16, while the rate and CIDE use four
            ' decimals and size 15.
            qBCProd = CDbl(qBCProd).ToString("###,###,##0.0000")
            qBCProd = FormataCampo(qBCProd, FormatarEM.Valor, 16, eTZD.TZD_Brasilia)
        End If
        If Trim(vAliqProd) <> "" Then
            vAliqProd = CDbl(vAliqProd).ToString("###,###,##0.0000")
            vAliqProd = FormataCampo(vAliqProd, FormatarEM.Valor, 15, eTZD.TZD_Brasilia)
        End If
        If Trim(vCIDE) <> "" Then
            vCIDE = CDbl(vCIDE).ToString("###,###,##0.0000")
            vCIDE = FormataCampo(vCIDE, FormatarEM.Valor, 15, eTZD.TZD_Brasilia)
        End If
        If Trim(UFCons) <> "" Then
            UFCons = Trim(TiraAcentos(UFCons))
            UFCons = FormataCampo(UFCons, FormatarEM.Texto, 2, eTZD.TZD_Brasilia)
        End If
        Combust.cProdANP = cProdANP
        Combust.pMixGN = pMixGN
        Combust.CODIF = CODIF
        Combust.qTemp = qTemp
        Combust.UFCons = UFCons
        Combust.qBCProd = qBCProd
        Combust.vAliqProd = vAliqProd
        Combust.vCIDE = vCIDE
        Return Result
    End Function

    Public Function TELVARIX_Produto_Rastreabilidade(nLote As String, qLote As String, dFab As String, dVal As String, cAgreg As String) As Boolean
		Try
			' A blank lot quantity becomes the literal "0.000" without passing through
			' FormataCampo. A given one is formatted with three decimals and size 11.
			If Trim(qLote) <> "" Then
				qLote = CDbl(qLote).ToString("###,###,##0.000")
				qLote = FormataCampo(qLote, FormatarEM.Valor, 11, eTZD.TZD_Brasilia)
			Else
				qLote = "0.000"
			End If
			' The dates are formatted with an empty size argument. Blank dates stay blank and are
			' still emitted as empty dFab and dVal elements.
			If Trim(dFab) <> "" Then dFab = FormataCampo(dFab, FormatarEM.Data, "", eTZD.TZD_Brasilia)
			If Trim(dVal) <> "" Then dVal = FormataCampo(dVal, FormatarEM.Data, "", eTZD.TZD_Brasilia)
			SW.WriteLine("<rastro>")
			SW.WriteLine("<nLote>" & nLote & "</nLote>")
			SW.WriteLine("<qLote>" & qLote & "</qLote>")
			SW.WriteLine("<dFab>" & dFab & "</dFab>")
			SW.WriteLine("<dVal>" & dVal & "</dVal>")
			' nLote is written unchanged, and cAgreg only when not blank.
			If Trim(cAgreg) <> "" Then SW.WriteLine("<cAgreg>" & cAgreg & "</cAgreg>")
			SW.WriteLine("</rastro>")
			Return True
		Catch ex As Exception
			' Errors here show no message; the caller learns of a failure only through the False
			' result.
			Return False
		End Try

	End Function

	#End Region

	#Region "===FORMA DE PAGAMENTO"

    Public Function TELVARIX_FormaPagamento(FormaPagamento As Util.cMP, Valor As String, Optional CartaoPagamentoIntegrado As Util.CartaoIntegrado = Util.CartaoIntegrado.NaoUsar, Optional CNPJ_Credenciadora As String = "", Optional tBandeira As String = "99", Optional Autorizacao As String = "", Optional indPag As TELVARIX_DIVERSOS.eFormaPagamento = TELVARIX_DIVERSOS.eFormaPagamento.FP_Outros) As Boolean
        Dim Ok As Boolean = False
        Dim Envia As String

        Try
            ' A blank amount is written as "0.00" instead of being rejected.
            If Trim(Valor) <> "" Then
                Valor = CDbl(Valor).ToString("###,###,##0.00")
                Valor = FormataCampo(Valor, FormatarEM.Valor, 15, eTZD.TZD_Brasilia)
            Else
                Valor = "0.00"
            End If
            ' The payment-method enum value is zero-padded to two digits, so 3 becomes "03". The
            ' card brand is padded the same way, so "1" becomes "01" and the default "99" stays
            ' "99". A non-numeric brand makes CDbl throw, which the Catch reports.
            Envia = (CInt(FormaPagamento)).ToString("00")
            tBandeira = CDbl(tBandeira).ToString("00")
            SW.WriteLine("<detPag>")
            ' indPag is emitted only when it differs from FP_Outros. Concatenating the enum writes
            ' its numeric value.
            If indPag <> TELVARIX_DIVERSOS.eFormaPagamento.FP_Outros Then
                SW.WriteLine("<indPag>" & indPag & "</indPag>")
            End If
            SW.WriteLine("<tPag>" & Envia & "</tPag>")
            SW.WriteLine("<vPag>" & Valor & "</vPag>")
            ' The card group appears only when an integration type other than NaoUsar is given.
            ' Inside it tBand is always written, while CNPJ and cAut appear only when not blank.
            If CartaoPagamentoIntegrado <> Util.CartaoIntegrado.NaoUsar Then
                SW.WriteLine("<card>")
                SW.WriteLine("<tpIntegra>" & CartaoPagamentoIntegrado & "</tpIntegra>")
                If CNPJ_Credenciadora.Trim <> "" Then SW.WriteLine("<CNPJ>" & CNPJ_Credenciadora & "</CNPJ>")
                SW.WriteLine("<tBand>" & tBandeira & "</tBand>")
                If Autorizacao.Trim <> "" Then SW.WriteLine("<cAut>" & Autorizacao & "</cAut>")
                SW.WriteLine("</card>")
            End If
            SW.WriteLine("</detPag>")
            Return True
        Catch ex As Exception
            MsgBox("Erro Forma de Pagamento " & ex.Message, MsgBoxStyle.Critical, sTitulo)
        End Try
    End Function

#End Region


#Region "===INFORMACOES DE PAGAMENTO"
    ''' <summary>
    ''' Emits only the opening and closing pgto tags; the caller supplies the content between them.
    ''' </summary>
    Public Sub TELVARIX_Pagamento_Abre()
		SW.WriteLine("<pgto>")
	End Sub
	Public Sub TELVARIX_Pagamento_Fecha()
		SW.WriteLine("</pgto>")
	End Sub


    ''' <summary>
    ''' TiraPonto is applied only to the CNPJ and phone. Contact and email are just trimmed and are
    ''' not sized by FormataCampo. A Nothing argument fails on Trim, which shows a message and
    ''' returns False, possibly after the opening tag has already been written.
    ''' </summary>
    Public Function infRespTec(CNPJ As String, xContato As String, email As String, fone As String) As Boolean
        Try
            SW.WriteLine("<infRespTec>")
            SW.WriteLine("<CNPJ>" & TiraPonto(CNPJ).Trim & "</CNPJ>")
            SW.WriteLine("<xContato>" & xContato.Trim & "</xContato>")
            SW.WriteLine("<email>" & email.Trim & "</email>")
            SW.WriteLine("<fone>" & TiraPonto(fone).Trim & "</fone>")
            SW.WriteLine("</infRespTec>")
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#End Region

End Class
