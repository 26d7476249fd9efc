' Writes the pickup (retirada), delivery (entrega) and medicine (med) blocks of an NF-e XML
' document as text lines to the shared writer SW, and can close a product element. Each block
' function cleans its inputs with the TELVARIX_DIVERSOS helpers TiraPonto, TiraAcentos and
' FormataCampo, checks the required fields, and only then writes its tags. The functions return a
' success flag. SW must already be open and positioned inside the right parent element before any
' of them is called, because they only append lines.
Imports Microsoft.VisualBasic
Imports System
Imports System.IO

Partial Public Class TELVARIX_GERAXML
    ' ---------------------------------------------------------------
    '   Monta XML da Nota Fiscal Eletronica
    ' ---------------------------------------------------------------
    ''' <summary>
    ''' Writes the &lt;retirada&gt; block and returns True only when it is complete. Each required
    ''' field that is empty or blank shows a critical message box (style 16) and returns False.
    ''' </summary>
    Public Function TELVARIX_Retirada(ByVal CNPJCPF As String, ByVal Logradouro As String, ByVal numero As String, ByVal Complemento As String, ByVal Bairro As String, ByVal CodMunicipio As String, ByVal Municipio As String, ByVal UF As String) As Boolean
        ' The function result starts as False, so every Exit Function below reports failure
        ' without setting it again.
        TELVARIX_Retirada = False
        Try
            ' TiraPonto runs before the blank test, so the test checks the cleaned value rather
            ' than the raw input.
            CNPJCPF = TELVARIX_DIVERSOS.TiraPonto(CNPJCPF)
            If Trim(CNPJCPF) = "" Then
                MsgBox("O campo 'CÓDIGO DO CNPJ' do EMITENTE, deverá ser informado de forma correta. ", 16, "Erro na criação de sua NF-e")
                Exit Function
            Else
                ' 14 is the width passed to FormataCampo, which matches the 14 digits of a CNPJ.
                CNPJCPF = TELVARIX_DIVERSOS.FormataCampo(CNPJCPF, TELVARIX_DIVERSOS.FormatarEM.Texto, 14, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            '
            If Trim(Logradouro) = "" Then
                MsgBox("O campo 'LOGRADOURO' do EMITENTE, deverá ser informado de forma correta. ", 16, "Erro na criação de sua NF-e")
                Exit Function
            Else
                Logradouro = TELVARIX_DIVERSOS.TiraAcentos(Logradouro)
                Logradouro = TELVARIX_DIVERSOS.FormataCampo(Logradouro, TELVARIX_DIVERSOS.FormatarEM.Texto, 120, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            '
            If Trim(numero) = "" Then
                ' A missing number is not an error. "S/N" is written instead, so the nro tag is
                ' always present.
                numero = "S/N"
            Else
                numero = TELVARIX_DIVERSOS.TiraPonto(numero)
                numero = TELVARIX_DIVERSOS.FormataCampo(numero, TELVARIX_DIVERSOS.FormatarEM.Texto, 60, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            '
            If Trim(Complemento) <> "" Then
                ' Complemento is optional. A blank value is left unchanged here, and its tag is
                ' skipped when the block is written.
                Complemento = TELVARIX_DIVERSOS.TiraAcentos(Complemento)
                Complemento = TELVARIX_DIVERSOS.FormataCampo(Complemento, TELVARIX_DIVERSOS.FormatarEM.Texto, 60, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            '
            If Trim(Bairro) = "" Then
                MsgBox("O campo 'BAIRRO' do EMITENTE, deverá ser informado de forma correta. ", 16, "Erro na criação de sua NF-e")
                Exit Function
            Else
                Bairro = TELVARIX_DIVERSOS.TiraAcentos(Bairro)
                Bairro = TELVARIX_DIVERSOS.FormataCampo(Bairro, TELVARIX_DIVERSOS.FormatarEM.Texto, 120, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            '
            If Trim(CodMunicipio) = "" Then
                MsgBox("O campo 'CÓDIGO DO MUNICÍPIO' do EMITENTE, deverá ser informado de forma correta. ", 16, "Erro na criação de sua NF-e")
                Exit Function
            Else
                CodMunicipio = TELVARIX_DIVERSOS.TiraPonto(CodMunicipio)
                ' The municipality code gets TiraPonto and width 7, the same handling as the other
                ' code fields.
                CodMunicipio = TELVARIX_DIVERSOS.FormataCampo(CodMunicipio, TELVARIX_DIVERSOS.FormatarEM.Texto, 7, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            '
            If Trim(UF) = "" Then
                MsgBox("O campo 'SIGLA DO UF' do EMITENTE, deverá ser informado de forma correta. ", 16, "Erro na criação de sua NF-e")
                Exit Function
            Else
                UF = TELVARIX_DIVERSOS.FormataCampo(UF, TELVARIX_DIVERSOS.FormatarEM.Texto, 2, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            '
            SW.WriteLine("<retirada>")
            ' The value is always written as CNPJ here, with no CPF branch as in TELVARIX_Entrega.
            SW.WriteLine("<CNPJ>" & CNPJCPF & "</CNPJ>")
            SW.WriteLine("<xLgr>" & Logradouro & "</xLgr>")
            SW.WriteLine("<nro>" & numero & "</nro>")
            If Trim(Complemento) <> "" Then
                SW.WriteLine("<xCpl>" & Complemento & "</xCpl>")
            End If
            SW.WriteLine("<xBairro>" & Bairro & "</xBairro>")
            SW.WriteLine("<cMun>" & CodMunicipio & "</cMun>")
            ' Municipio is not checked or stripped of accents. Mid only cuts it to its first 120
            ' characters.
            SW.WriteLine("<xMun>" & Mid(Municipio, 1, 120) & "</xMun>")
            SW.WriteLine("<UF>" & UF & "</UF>")
            SW.WriteLine("</retirada>")
            TELVARIX_Retirada = True
        Catch ex As Exception
            ' Exceptions are reported under the title sTitulo, and the function returns the False
            ' set at the start.
            MsgBox("Erro Retirada " & ex.Message, 16, sTitulo)
        End Try
    End Function
    ''' <summary>
    ''' Same checks and layout as TELVARIX_Retirada, but writes &lt;entrega&gt; and does not reject
    ''' an empty CNPJCPF.
    ''' </summary>
    Public Function TELVARIX_Entrega(ByVal CNPJCPF As String, ByVal Logradouro As String, ByVal numero As String, ByVal Complemento As String, ByVal Bairro As String, ByVal CodMunicipio As String, ByVal Municipio As String, ByVal UF As String) As Boolean
        TELVARIX_Entrega = False
        Try
            ' There is no blank check here. An empty value has length 0, which is not 11, so it
            ' reaches the CNPJ branch and writes an empty CNPJ tag.
            CNPJCPF = TELVARIX_DIVERSOS.TiraPonto(CNPJCPF)
            If Trim(Logradouro) = "" Then
                MsgBox("O campo 'LOGRADOURO' do DESTINATARIO, deverá ser informado de forma correta. ", 16, "Erro na criação de sua NF-e")
                Exit Function
            Else
                Logradouro = TELVARIX_DIVERSOS.TiraAcentos(Logradouro)
                Logradouro = TELVARIX_DIVERSOS.FormataCampo(Logradouro, TELVARIX_DIVERSOS.FormatarEM.Texto, 120, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            '
            If Trim(numero) = "" Then
                numero = "S/N"
            Else
                numero = TELVARIX_DIVERSOS.TiraPonto(numero)
                numero = TELVARIX_DIVERSOS.FormataCampo(numero, TELVARIX_DIVERSOS.FormatarEM.Texto, 60, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            '
            If Trim(Complemento) <> "" Then
                Complemento = TELVARIX_DIVERSOS.TiraAcentos(Complemento)
                Complemento = TELVARIX_DIVERSOS.FormataCampo(Complemento, TELVARIX_DIVERSOS.FormatarEM.Texto, 60, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            '
            If Trim(Bairro) = "" Then
                MsgBox("O campo 'BAIRRO' do DESTINATARIO, deverá ser informado de forma correta. ", 16, "Erro na criação de sua NF-e")
                Exit Function
            Else
                Bairro = TELVARIX_DIVERSOS.TiraAcentos(Bairro)
                Bairro = TELVARIX_DIVERSOS.FormataCampo(Bairro, TELVARIX_DIVERSOS.FormatarEM.Texto, 120, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            '
            If Trim(CodMunicipio) = "" Then
                MsgBox("O campo 'CÓDIGO DO MUNICÍPIO' do DESTINATARIO, deverá ser informado de forma correta. ", 16, "Erro na criação de sua NF-e")
                Exit Function
            Else
                CodMunicipio = TELVARIX_DIVERSOS.TiraPonto(CodMunicipio)
                CodMunicipio = TELVARIX_DIVERSOS.FormataCampo(CodMunicipio, TELVARIX_DIVERSOS.FormatarEM.Texto, 7, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            '
            If Trim(UF) = "" Then
                MsgBox("O campo 'SIGLA DO UF' do DESTINATARIO, deverá ser informado de forma correta. ", 16, "Erro na criação de sua NF-e")
                Exit Function
            Else
                UF = TELVARIX_DIVERSOS.FormataCampo(UF, TELVARIX_DIVERSOS.FormatarEM.Texto, 2, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            End If
            '
            SW.WriteLine("<entrega>")
            ' The tag is chosen by the trimmed length. For example, "12345678909" has 11
            ' characters and becomes CPF, while a 14-character value becomes CNPJ. Only the CPF
            ' branch writes the trimmed value.
            If Len(Trim(CNPJCPF)) = 11 Then
                SW.WriteLine("<CPF>" & Trim(CNPJCPF) & "</CPF>")
            Else
                SW.WriteLine("<CNPJ>" & CNPJCPF & "</CNPJ>")
            End If
            ' Mid repeats the same 120, 60 and 120 widths already passed to FormataCampo for these
            ' fields.
            SW.WriteLine("<xLgr>" & Mid(Logradouro, 1, 120) & "</xLgr>")
            SW.WriteLine("<nro>" & Mid(numero, 1, 60) & "</nro>")
            If Trim(Complemento) <> "" Then
                SW.WriteLine("<xCpl>" & Mid(Complemento, 1, 60) & "</xCpl>")
            End If
            SW.WriteLine("<xBairro>" & Mid(Bairro, 1, 120) & "</xBairro>")
            SW.WriteLine("<cMun>" & CodMunicipio & "</cMun>")
            SW.WriteLine("<xMun>" & Mid(Municipio, 1, 120) & "</xMun>")
            SW.WriteLine("<UF>" & UF & "</UF>")
            SW.WriteLine("</entrega>")
            TELVARIX_Entrega = True
        Catch ex As Exception
            MsgBox("Erro Entrega " & ex.Message, 16, sTitulo)
        End Try
    End Function
    ''' <summary>
    ''' The function has no As clause, so it returns Object holding True or False. Unlike the
    ''' functions above, a failure here shows no message.
    ''' </summary>
    Public Function TELVARIX_Produto_Med(cProdANVISA As String, vPMC As String, xMotivoIsencao As String)
        Try
            If Trim(vPMC) <> "" Then
                ' CDbl and ToString follow the current culture. With comma grouping and a point
                ' decimal, 1234.5 becomes "1,234.50". FormataCampo then formats it as a value of
                ' width 11. A value that is not numeric makes CDbl throw before anything has been
                ' written.
                vPMC = CDbl(vPMC).ToString("###,###,##0.00")
                vPMC = TELVARIX_DIVERSOS.FormataCampo(vPMC, TELVARIX_DIVERSOS.FormatarEM.Valor, 11, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia)
            Else
                ' A blank price is written as the literal "0.00" and skips FormataCampo.
                vPMC = "0.00"
            End If
            SW.WriteLine("<med>")
            SW.WriteLine("<cProdANVISA>" & cProdANVISA & "</cProdANVISA>")
            ' If xMotivoIsencao is Nothing, .Trim throws after med and cProdANVISA are already
            ' written. The Catch then returns False, leaving an unclosed med block in SW.
            If xMotivoIsencao.Trim <> "" Then
                SW.WriteLine("<xMotivoIsencao>" & xMotivoIsencao & "</xMotivoIsencao>")
            End If
            SW.WriteLine("<vPMC>" & vPMC & "</vPMC>")
            SW.WriteLine("</med>")
            TELVARIX_Produto_Med = True
        Catch ex As Exception
            TELVARIX_Produto_Med = False
        End Try
    End Function
    Public Sub TELVARIX_Produto_Prod_Fecha()
        ' Only the closing prod tag is written. Call it after all of the product's inner blocks,
        ' including med, have been written.
        SW.WriteLine("</prod>")
    End Sub

End Class
