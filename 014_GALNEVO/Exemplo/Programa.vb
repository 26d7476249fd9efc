Imports System.Globalization
Imports System.Threading

''' <summary>
''' Example caller of GALNEVO (the library's callers are outside programs). Each command drives one
''' job with the files and values given on the command line:
'''   gerar roteiro pasta-saida           calls TELVARIX_GERAXML in the order the roteiro lists
'''   gerar-mdfe roteiro pasta-saida      the same with MDFe_GeraXML
'''   assinar xml serial saida [tag]      signs the tag (infNFe, infMDFe, infEvento...) with the
'''                                       certificate of that serial
'''   assinar-nfce xml serial saida token csc [versao-qrcode]   signs an NFC-e and adds its QR code
'''   validar xml pasta-xsd               TELVARIX_Validar
'''   validar-mdfe xml pasta-xsd          MDFe_Validar
''' A roteiro is a text file, one call a line: the member name, then its arguments, split by "|";
''' blank lines and lines starting with "#" are skipped. TELVARIX_INICIA_XML and Inicia_XML take the
''' output folder from the command line as their first argument. Paths are handed on in full.
''' </summary>
Public Module Programa

    Function Main(ByVal args As String()) As Integer
        ' The library formats dates and numbers as a Brazilian installation does.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-BR")
        If args.Length < 3 Then Return Uso()
        ' The library joins folder and file names with "\": it is given full paths.
        For i As Integer = 1 To args.Length - 1
            If File.Exists(args(i)) OrElse Directory.Exists(args(i)) OrElse (i = 3 AndAlso args(0).StartsWith("assinar")) Then args(i) = Path.GetFullPath(args(i))
        Next
        Try
            If ExemploWebServices.Comandos.Contains(args(0).ToLowerInvariant()) Then Return ExemploWebServices.Executar(args)
            If {"danfe", "nfce-pdf", "cce-pdf", "damdfe", "recibo", "recibo-serial", "email"}.Contains(args(0).ToLowerInvariant()) Then Return ExemploImpressao.Executa(args)
            If ExemploMDFe.Comando(args(0)) Then Return ExemploMDFe.Executar(args)
            Select Case args(0).ToLowerInvariant()
                Case "gerar"
                    Return Gerar(New TELVARIX_GERAXML, "TELVARIX_INICIA_XML", args(1), args(2))
                Case "gerar-mdfe"
                    Return Gerar(New MDFe_GeraXML, "Inicia_XML", args(1), args(2))
                Case "assinar"
                    If args.Length >= 4 Then Return Assinar(args(1), args(2), args(3), If(args.Length > 4, args(4), "infNFe"))
                Case "assinar-nfce"
                    If args.Length >= 6 Then Return AssinarNFCe(args(1), args(2), args(3), args(4), args(5), If(args.Length > 6, args(6), "2.00"))
                Case "validar"
                    Dim v As New TELVARIX_Validar
                    Return Mostra(v.ValidarXml(args(1), args(2)), v.Retorno, args(1))
                Case "validar-mdfe"
                    Dim v As New MDFe_Validar
                    Return Mostra(v.ValidarXml(args(1), args(2)), v.Retorno, args(1))
            End Select
        Catch ex As Exception
            Console.Error.WriteLine("Erro: " & ex.Message)
            Return 1
        End Try
        Return Uso()
    End Function

    ''' <summary>
    ''' Runs the roteiro's calls on one generator; stops at the first call that returns False.
    ''' </summary>
    Private Function Gerar(ByVal gera As Object, ByVal inicio As String, ByVal roteiro As String, ByVal pasta As String) As Integer
        For Each linha As String In File.ReadAllLines(roteiro)
            If linha.Trim() = "" OrElse linha.TrimStart().StartsWith("#") Then Continue For
            Dim partes As String() = linha.Split("|"c)
            Dim nome As String = partes(0).Trim()
            Dim argumentos As New List(Of Object)(partes.Skip(1))
            If nome.Equals(inicio, StringComparison.OrdinalIgnoreCase) Then argumentos.Insert(0, pasta)
            Dim r As Object = CallByName(gera, nome, CallType.Method, argumentos.ToArray())
            If TypeOf r Is Boolean AndAlso Not CBool(r) Then
                Console.Error.WriteLine(nome & " falhou" & If(TypeOf gera Is MDFe_GeraXML, ": " & gera.xMensagem, ""))
                Return 1
            End If
        Next
        Console.WriteLine("Chave: " & gera.ChaveGerada)
        Console.WriteLine(Path.Combine(pasta, gera.ChaveGerada & If(TypeOf gera Is MDFe_GeraXML, "-mdfe.xml", "-NFe.xml")))
        Return 0
    End Function

    ''' <summary>
    ''' Picks the certificate of this serial from the user's store, as a COM caller does.
    ''' </summary>
    Private Function Certificado(ByVal serial As String) As Boolean
        Dim assunto As String = New TELVARIX_Certificado().Certificado(serial)
        If assunto = "" Then
            Console.Error.WriteLine("Certificado de serie " & serial & " nao encontrado")
            Return False
        End If
        Console.WriteLine("Certificado: " & assunto)
        Return True
    End Function

    Private Function Assinar(ByVal xml As String, ByVal serial As String, ByVal saida As String, ByVal tag As String) As Integer
        If Not Certificado(serial) Then Return 1
        Dim a As New TELVARIX_Assinatura
        Return Mostra(a.Assinar(xml, tag, saida), a.Retorno, saida)
    End Function

    Private Function AssinarNFCe(ByVal xml As String, ByVal serial As String, ByVal saida As String,
                                 ByVal token As String, ByVal csc As String, ByVal versaoQR As String) As Integer
        If Not Certificado(serial) Then Return 1
        Dim a As New TELVARIX_NFCeAssinatura
        Return Mostra(a.Assinar(xml, "infNFe", saida, token, csc, versaoQR), a.Retorno, saida)
    End Function

    Private Function Mostra(ByVal ok As Boolean, ByVal r As TELVARIX_RETORNOGENERICO, ByVal arquivo As String) As Integer
        If ok Then
            Console.WriteLine("OK: " & arquivo)
            Return 0
        End If
        Console.Error.WriteLine("cStat " & r.cStat & ": " & r.xMotivo)
        Return 1
    End Function

    Private Function Uso() As Integer
        Console.Error.WriteLine("Uso: Exemplo gerar|gerar-mdfe <roteiro> <pasta-saida> | assinar <xml> <serial> <saida> [tag] | " &
                                "assinar-nfce <xml> <serial> <saida> <token> <csc> [versao-qrcode] | " &
                                "validar <xml> <pasta-xsd> | validar-mdfe <xml> <pasta-xsd>")
        Return 2
    End Function
End Module
