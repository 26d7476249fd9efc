' Writes the import-related groups of an electronic invoice XML, namely the import tax totals
' (II), the transaction intermediary (infIntermed) and the import declaration (DI) with its
' addition (adi), as text lines into the class's writer SW. Each method emits one complete opening
' and closing tag pair with no surrounding root, so the caller must call them in document order
' while SW is open. Each method returns True after writing. On a write error it shows a message
' box and returns False, and the lines already written stay in the writer.
Imports System.IO
Imports System.Xml.Serialization
Imports System.Security
Imports Microsoft.VisualBasic
Imports GALNEVO.TELVARIX_DIVERSOS
Partial Public Class TELVARIX_GERAXML
    '''''''''''''''''''''''''''''''''''''''
    '             G E R A    X M L        '
    '''''''''''''''''''''''''''''''''''''''


    ''' <summary>
    ''' ImpostoImportacao
    ''' </summary>
    Public Function TELVARIX_ImpostoImportacao(vBC As String, vDespAdu As String, vII As String, vIOF As String) As Boolean
        ' A blank or whitespace value becomes "0.00". Any other value is parsed with CDbl,
        ' formatted with group separators and two decimals, then passed through FormataCampo in
        ' Valor mode with width 12. In a culture with comma grouping, "1234.5" becomes "1,234.50"
        ' before FormataCampo runs. Non-numeric text makes CDbl throw here, outside the Try, so
        ' the exception reaches the caller instead of the message box.
        If Trim(vBC) <> "" Then
            vBC = CDbl(vBC).ToString("###,###,##0.00")
            vBC = FormataCampo(vBC, FormatarEM.Valor, 12)
        Else
            vBC = "0.00"
        End If

        If Trim(vDespAdu) <> "" Then
            vDespAdu = CDbl(vDespAdu).ToString("###,###,##0.00")
            vDespAdu = FormataCampo(vDespAdu, FormatarEM.Valor, 12)
        Else
            vDespAdu = "0.00"
        End If

        If Trim(vII) <> "" Then
            vII = CDbl(vII).ToString("###,###,##0.00")
            vII = FormataCampo(vII, FormatarEM.Valor, 12)
        Else
            vII = "0.00"
        End If

        If Trim(vIOF) <> "" Then
            vIOF = CDbl(vIOF).ToString("###,###,##0.00")
            vIOF = FormataCampo(vIOF, FormatarEM.Valor, 12)
        Else
            vIOF = "0.00"
        End If

        ' All four tags are always written, even when every value defaulted to "0.00". The values
        ' are trimmed because FormataCampo pads them to a fixed width.
        Try
            SW.WriteLine("<II>")
            SW.WriteLine("<vBC>" & vBC.Trim & "</vBC>")
            SW.WriteLine("<vDespAdu>" & vDespAdu.Trim & "</vDespAdu>")
            SW.WriteLine("<vII>" & vII.Trim & "</vII>")
            SW.WriteLine("<vIOF>" & vIOF.Trim & "</vIOF>")
            SW.WriteLine("</II>")
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' IntermediadorTransacao
    ''' </summary>
    Public Function TELVARIX_IntermediadorTransacao(CNPJ As String, idCadIntTran As String) As Boolean
        ' Both elements are always written as given, with no blank check or escaping. A Nothing
        ' argument makes .Trim throw inside the Try, which ends in the message box and False.
        Try
            SW.WriteLine("<infIntermed>")
            SW.WriteLine("<CNPJ>" & CNPJ.Trim & "</CNPJ>")
            SW.WriteLine("<idCadIntTran>" & idCadIntTran.Trim & "</idCadIntTran>")
            SW.WriteLine("</infIntermed>")
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' DeclaracaoImportacao
    ''' </summary>
    Public Function TELVARIX_DeclaracaoImportacao(nDI As String, dDI As String, xLocDesemb As String, UFDesemb As String, dDesemb As String, tpViaTransp As String,
                      vAFRMM As String, tpIntermedio As String, CNPJ As String, UFTerceiro As String, cExportador As String,
           nAdicao As String, nSeqAdic As String, cFabricante As String, vDescDI As String, nDraw As String,
           detExport As String) As Boolean
        Try
            SW.WriteLine("<DI>")

            ' Each optional tag is omitted when its argument is blank. Trim from
            ' Microsoft.VisualBasic returns an empty string for Nothing, so Nothing arguments are
            ' skipped as well.
            If Trim(nDI) <> "" Then SW.WriteLine("<nDI>" & nDI.Trim & "</nDI>")
            ' Dates go through FormataCampo in Data mode, while the other fields are written
            ' trimmed; the place and exporter texts have XML special characters escaped.
            If Trim(dDI) <> "" Then SW.WriteLine("<dDI>" & FormataCampo(dDI, FormatarEM.Data, "") & "</dDI>")
            If Trim(xLocDesemb) <> "" Then SW.WriteLine("<xLocDesemb>" & SecurityElement.Escape(xLocDesemb.Trim) & "</xLocDesemb>")
            If Trim(UFDesemb) <> "" Then SW.WriteLine("<UFDesemb>" & UFDesemb.Trim & "</UFDesemb>")
            If Trim(dDesemb) <> "" Then SW.WriteLine("<dDesemb>" & FormataCampo(dDesemb, FormatarEM.Data, "") & "</dDesemb>")
            If Trim(tpViaTransp) <> "" Then SW.WriteLine("<tpViaTransp>" & tpViaTransp.Trim & "</tpViaTransp>")
            ' vAFRMM is written exactly as passed, trimmed, unlike the II amounts, which get
            ' numeric formatting.
            If Trim(vAFRMM) <> "" Then SW.WriteLine("<vAFRMM>" & vAFRMM.Trim & "</vAFRMM>")
            If Trim(tpIntermedio) <> "" Then SW.WriteLine("<tpIntermedio>" & tpIntermedio.Trim & "</tpIntermedio>")
            If Trim(CNPJ) <> "" Then SW.WriteLine("<CNPJ>" & CNPJ.Trim & "</CNPJ>")
            If Trim(UFTerceiro) <> "" Then SW.WriteLine("<UFTerceiro>" & UFTerceiro.Trim & "</UFTerceiro>")
            If Trim(cExportador) <> "" Then SW.WriteLine("<cExportador>" & SecurityElement.Escape(cExportador.Trim) & "</cExportador>")

            ' The whole adi block depends on nAdicao alone. When it is blank, nSeqAdic,
            ' cFabricante, vDescDI, nDraw and detExport are dropped even if they have values.
            If Trim(nAdicao) <> "" Then
                SW.WriteLine("<adi>")
                If Trim(nAdicao) <> "" Then SW.WriteLine("<nAdicao>" & nAdicao.Trim & "</nAdicao>")
                If Trim(nSeqAdic) <> "" Then SW.WriteLine("<nSeqAdic>" & nSeqAdic.Trim & "</nSeqAdic>")
                If Trim(cFabricante) <> "" Then SW.WriteLine("<cFabricante>" & cFabricante.Trim & "</cFabricante>")
                If Trim(vDescDI) <> "" Then SW.WriteLine("<vDescDI>" & vDescDI.Trim & "</vDescDI>")
                If Trim(nDraw) <> "" Then SW.WriteLine("<nDraw>" & nDraw.Trim & "</nDraw>")
                If Trim(detExport) <> "" Then SW.WriteLine("<detExport>" & detExport.Trim & "</detExport>")
                SW.WriteLine("</adi>")
            End If

            SW.WriteLine("</DI>")
            Return True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

End Class
