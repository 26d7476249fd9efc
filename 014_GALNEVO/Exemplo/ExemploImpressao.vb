''' <summary>
''' The caller's part for GALNEVO's printed documents and e-mail, from files and arguments:
'''   danfe xml pasta-saida [logo] [mostra] [imprime]   TELVARIX_DANFE.GeraDanfe (authorized nfeProc)
'''   nfce-pdf xml pasta-saida [cancelada]             TELVARIX_NFCePDF.GeraPDF
'''   cce-pdf xml pasta-saida [emitente]               TELVARIX_CCePDF.XMLCCe (procEventoNFe of a CC-e)
'''   damdfe xml pasta-saida [protocolo] [C|E]          MDFe_GeraPDF.GeraPDF (C: cancelled, E: closed)
'''   recibo xml impressora                            TELVARIX_IMPRESSAOINSTALADA.Impressao ("" : default)
'''   recibo-serial xml porta [sweda|daruma]           TELVARIX_NFCE_IMPRESSAO.ImprimeXML
'''   email arquivo destinatario                       TELVARIX_EnviaEmail.EnviaEmail to destinatario; the
'''                                                    file holds the other settings, one Name=value a line,
'''                                                    names as the class's properties (Anexo1 is a file...)
''' Showing or printing a PDF goes through the Windows shell ("open", "PrintTo"): under Mono that
''' hand-off is reported, the PDF stays saved.
''' </summary>
Public Module ExemploImpressao

    Public Function Executa(ByVal args As String()) As Integer
        Dim Pasta As String = If(args.Length > 2, args(2), "")
        Select Case args(0).ToLowerInvariant()
            Case "danfe"
                Directory.CreateDirectory(Pasta)
                Dim Logo As String = If(args.Length > 3, args(3), "")
                Dim Mostra As Boolean = args.Contains("mostra"), Imprime As Boolean = args.Contains("imprime")
                Dim Antes As New HashSet(Of String)(Directory.GetFiles(Pasta))
                PeloShell(Sub() Call New GALNEVO.TELVARIX_DANFE().GeraDanfe(args(1), If(Logo = "mostra" OrElse Logo = "imprime", "", Logo), Mostra, Pasta, Imprime))
                Return Gravados(Pasta, Antes)
            Case "nfce-pdf"
                Directory.CreateDirectory(Pasta)
                Dim Antes As New HashSet(Of String)(Directory.GetFiles(Pasta))
                PeloShell(Sub() Call New TELVARIX_NFCePDF().GeraPDF(args(1), "", False, False, ComBarra(Pasta), If(args.Length > 3, args(3), "")))
                Return Gravados(Pasta, Antes)
            Case "cce-pdf"
                Directory.CreateDirectory(Pasta)
                Dim Antes As New HashSet(Of String)(Directory.GetFiles(Pasta))
                Dim ok As Boolean = New TELVARIX_CCePDF().XMLCCe(args(1), False, ComBarra(Pasta), False, If(args.Length > 3, args(3), ""))
                Return If(ok, Gravados(Pasta, Antes), 1)
            Case "damdfe"
                Directory.CreateDirectory(Pasta)
                Dim Antes As New HashSet(Of String)(Directory.GetFiles(Pasta))
                Dim Tipo As MDFe_Util.eTipoEmissaoMDFe = MDFe_Util.eTipoEmissaoMDFe.Normal
                If args.Length > 4 Then Tipo = If(args(4).ToUpperInvariant() = "C", MDFe_Util.eTipoEmissaoMDFe.Cancelamento, MDFe_Util.eTipoEmissaoMDFe.Encerramento)
                PeloShell(Sub() Call New MDFe_GeraPDF().GeraPDF(args(1), "", True, Pasta, If(args.Length > 3, args(3), ""), Tipo))
                Return Gravados(Pasta, Antes)
            Case "recibo"
                Call New TELVARIX_IMPRESSAOINSTALADA().Impressao(args(1), args(2))
                Console.WriteLine("Enviado a impressora " & If(args(2) = "", New Drawing.Printing.PrinterSettings().PrinterName, args(2)))
                Return 0
            Case "recibo-serial"
                Dim Modelo As TELVARIX_NFCE_IMPRESSAO.eImpressora = If(args.Length > 3 AndAlso args(3).ToLowerInvariant() = "daruma", TELVARIX_NFCE_IMPRESSAO.eImpressora.Daruma, TELVARIX_NFCE_IMPRESSAO.eImpressora.Sweda)
                If Not New TELVARIX_NFCE_IMPRESSAO().ImprimeXML(args(1), "", args(2), Modelo) Then
                    Console.Error.WriteLine("Falha ao imprimir na porta " & args(2))
                    Return 1
                End If
                Console.WriteLine("Enviado a porta " & args(2))
                Return 0
            Case "email"
                Dim Email As New TELVARIX_EnviaEmail
                For Each Linha As String In File.ReadAllLines(args(1))
                    Dim i As Integer = Linha.IndexOf("="c)
                    If i <= 0 OrElse Linha.TrimStart().StartsWith("#") Then Continue For
                    Dim Nome As String = Linha.Substring(0, i).Trim(), Valor As String = Linha.Substring(i + 1).Trim()
                    Dim Tipo As Type = GetType(TELVARIX_EnviaEmail).GetProperty(Nome).PropertyType
                    CallByName(Email, Nome, CallType.Let, Convert.ChangeType(Valor, Tipo))
                Next
                Email.Destinatario = args(2)
                Dim ok As Boolean = Email.EnviaEmail()
                Console.WriteLine(Email.RetornoProcesso)
                Return If(ok, 0, 1)
        End Select
        Return 2
    End Function

    Private Function ComBarra(ByVal Pasta As String) As String
        Return Path.GetFullPath(Pasta).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
    End Function

    ''' <summary>
    ''' Runs a job whose last step opens or prints the PDF through the shell; when that hand-off
    ''' fails here (no program registered for it), the saved PDF still counts.
    ''' </summary>
    Private Sub PeloShell(ByVal Trabalho As Action)
        Try
            Trabalho()
        Catch ex As ComponentModel.Win32Exception
            Console.Error.WriteLine("Abrir/imprimir pelo shell: " & ex.Message)
        End Try
    End Sub

    Private Function Gravados(ByVal Pasta As String, ByVal Antes As HashSet(Of String)) As Integer
        Dim Novos As String() = Directory.GetFiles(Pasta).Where(Function(f) Not Antes.Contains(f) OrElse File.GetLastWriteTime(f) > Date.Now.AddMinutes(-1)).ToArray()
        For Each f As String In Novos
            Console.WriteLine(f)
        Next
        Return If(Novos.Length > 0, 0, 1)
    End Function
End Module
