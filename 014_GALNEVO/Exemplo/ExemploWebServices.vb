''' <summary>
''' The example's NF-e/NFC-e web service commands (the SEFAZ addresses come from GALNEVO's URL
''' tables; SEFAZ_URL points them at another host). The certificate is picked by its serial from
''' the user's store. Ambiente is 2 (homologação) unless given.
'''   enviar serial xml-assinado pasta-retorno pasta-autorizado sinc(0|1)
'''   procnfe xml-assinado arquivo-retorno pasta sinc(0|1)    TELVARIX_GeraImpressao.CriarXmlDistNFe
'''   consultar serial chave pasta [ambiente]
'''   cancelar serial chave protocolo pasta-temp pasta-autorizado justificativa [seq] [ambiente]
'''   cce serial chave pasta-temp pasta-autorizado correcao [seq] [ambiente]
'''   inutilizar serial pasta pasta-xsd cUF CNPJ modelo serie inicio fim ano justificativa [ambiente]
'''   cadastro serial pasta cUF CNPJ [IE] [ambiente]
'''   distribuicao serial pasta CNPJ [ultNSU] [NSU] [chave] [ambiente]
'''   manifesto serial pasta-temp pasta-autorizado chave CNPJ ciencia|confirmacao|desconhecimento|naorealizada [justificativa] [seq] [ambiente]
''' </summary>
Public Module ExemploWebServices

    ''' <summary>
    ''' Programa.Main sends a command here when its lowercased first argument is in this list, and
    ''' it checks this list before the printing and MDF-e commands.
    ''' </summary>
    Public ReadOnly Comandos As String() = {"enviar", "procnfe", "consultar", "cancelar", "cce", "inutilizar", "cadastro", "distribuicao", "manifesto"}

    ''' <summary>
    ''' Returns 0 on success, 1 when the certificate is missing or the SEFAZ answer fails, and 2 for
    ''' a name in Comandos that has no case below. A missing required argument makes a(i) throw, and
    ''' Main reports the exception and returns 1.
    ''' </summary>
    Public Function Executar(ByVal args As String()) As Integer
        Dim a As New List(Of String)(args)
        ' Arg gives the optional argument at position i, or padrao when it is absent or empty. For
        ' example, "consultar serial chave pasta" has four items, so Arg(4, "2") gives ambiente 2.
        Dim Arg = Function(i As Integer, padrao As String) If(a.Count > i AndAlso a(i) <> "", a(i), padrao)
        ' Pasta indexes a(i) directly, so unlike Arg it needs the argument to exist. An empty
        ' argument stays empty and is not resolved against the current folder.
        Dim Pasta = Function(i As Integer) If(a(i) = "", "", Path.GetFullPath(a(i)))
        Dim comando As String = a(0).ToLowerInvariant()
        ' procnfe only joins local files, so it runs before the certificate check and needs no
        ' serial.
        If comando = "procnfe" Then
            Dim g As New TELVARIX_GeraImpressao
            ' The result file is named from the first 44 characters of the signed XML's file name,
            ' so that name must begin with the access key.
            Return Mostra(g.CriarXmlDistNFe(Pasta(1), Pasta(2), Pasta(3), "", CInt(Arg(4, "1"))), g.Retorno.cStat, g.Retorno.xMotivo,
                          Path.Combine(Pasta(3), Path.GetFileName(a(1)).Substring(0, 44) & "-procNFe.xml"))
        End If
        ' Certificado returns the subject of the certificate with this serial; an empty result
        ' means none was found in the user's store.
        If New TELVARIX_Certificado().Certificado(a(1)) = "" Then
            Console.Error.WriteLine("Certificado de serie " & a(1) & " nao encontrado")
            Return 1
        End If
        ' This one timestamp, in dd/MM/yyyy HH:mm:ss, is the event date for cancelar, cce and
        ' manifesto.
        Dim agora As String = Date.Now.ToString("dd/MM/yyyy HH:mm:ss")
        Select Case comando
            Case "enviar"
                Dim nota As New TELVARIX_LerXML
                nota.Nfe(Pasta(2))
                Dim r As New TELVARIX_Recepcao
                ' In the 44-digit access key, offsets 0–1 hold the UF code and offsets 20–21 hold
                ' the model. Both values and the ambiente come from the signed XML itself, not
                ' from the command line.
                Dim ok As Boolean = r.Recepcao(Pasta(3), Pasta(2), CInt(nota.ChaveNFe.Substring(0, 2)), CInt(nota.Ambiente), TipoEmissao.NORMAL, "4.00",
                                               CInt(nota.ChaveNFe.Substring(20, 2)), CInt(a(5)), Pasta(4))
                Console.WriteLine("Recibo: " & r.Retorno.nRec & " Protocolo: " & r.Retorno.nProt)
                ' Success needs ok and a cStat found inside the text "103 100 150". With sinc "1"
                ' the reported file is the procNFe in pasta-autorizado; otherwise it is the nRec
                ' receipt in pasta-retorno.
                Return Mostra(ok AndAlso "103 100 150".Contains(r.Retorno.cStat), r.Retorno.cStat, r.Retorno.xMotivo,
                              If(a(5) = "1", Path.Combine(Pasta(4), nota.ChaveNFe & "-procNFe.xml"), Path.Combine(Pasta(3), r.Retorno.nRec & "-rec.xml")))
            Case "consultar"
                Dim c As New TELVARIX_ConsultaNFe
                Dim ok As Boolean = c.ConsultaNFe(Pasta(3), a(2), CInt(a(2).Substring(0, 2)), CInt(Arg(4, "2")), TipoEmissao.NORMAL, "4.00", CInt(a(2).Substring(20, 2)))
                Console.WriteLine("Protocolo: " & c.Retorno.nProt)
                Return Mostra(ok, c.Retorno.cStat, c.Retorno.xMotivo, Path.Combine(Pasta(3), a(2) & "-sitNFe.xml"))
            Case "cancelar"
                Dim c As New TELVARIX_Cancelamento
                ' The key's offsets 6–19 give the issuer's CNPJ. Event 110111 uses version 1.00,
                ' and the sequence defaults to "1".
                Dim ok As Boolean = c.TELVARIX_Cancelamento(Pasta(4), Pasta(5), "", CInt(Arg(8, "2")), CByte(a(2).Substring(0, 2)), a(2).Substring(6, 14), a(2), agora,
                                                            Arg(7, "1"), a(6), a(3), "110111", "1.00", TipoEmissao.NORMAL, TELVARIX_DIVERSOS.eTZD.TZD_Brasilia, CInt(a(2).Substring(20, 2)))
                Return Evento(ok, c.Retorno, Pasta(5))
            Case "cce"
                Dim c As New TELVARIX_CCe
                ' This is event 110110 with the correction text from a(5); the sequence defaults
                ' to "1" and the ambiente to 2.
                Dim ok As Boolean = c.TELVARIX_EnviaCCe(Pasta(3), Pasta(4), CInt(Arg(7, "2")), CByte(a(2).Substring(0, 2)), a(2).Substring(6, 14), a(2), agora,
                                                        TELVARIX_DIVERSOS.eTZD.TZD_Brasilia, Arg(6, "1"), a(5), "110110", "1.00", "4.00", TipoEmissao.NORMAL, CInt(a(2).Substring(20, 2)))
                Return Evento(ok, c.Retorno, Pasta(4))
            Case "inutilizar"
                Dim i As New TELVARIX_Inutiliza
                ' The positional arguments are reordered here: a(6) is the model and is passed
                ' twice, a(5) is the CNPJ and a(4) the UF code as a Byte.
                Dim ok As Boolean = i.InutilizaNFe(Pasta(2), Pasta(3), a(6), a(7), a(8), a(9), a(10), a(5), a(11), CByte(a(4)), CInt(Arg(12, "2")), TipoEmissao.NORMAL, "4.00", CInt(a(6)))
                Console.WriteLine("Protocolo: " & i.Retorno.nProt)
                ' Only cStat 102 counts as success, and the reported file is named by the returned
                ' nProt.
                Return Mostra(ok AndAlso i.Retorno.cStat = "102", i.Retorno.cStat, i.Retorno.xMotivo, Path.Combine(Pasta(2), i.Retorno.nProt & "-staInu.xml"))
            Case "cadastro"
                Dim c As New TELVARIX_ConsultaCadastro
                Dim ok As Boolean = c.ConsultaCadastro(Pasta(2), Arg(5, ""), a(4), CByte(a(3)), CInt(Arg(6, "2")))
                Console.WriteLine("Nome: " & c.Retorno.xObs)
                ' Any cStat starting with "11" counts as success. The file is named by the IE when
                ' one is given, otherwise by the CNPJ.
                Return Mostra(ok AndAlso c.Retorno.cStat.StartsWith("11"), c.Retorno.cStat, c.Retorno.xMotivo, Path.Combine(Pasta(2), If(Arg(5, "") <> "", a(5), a(4)) & "-sitCad.xml"))
            Case "distribuicao"
                Dim d As New TELVARIX_DistribuicaoDFe
                Dim ok As Boolean = d.DistribuicaoDFeXML(Pasta(2), CInt(Arg(7, "2")), a(3), "", Arg(4, ""), Arg(5, ""), Arg(6, ""))
                For Each doc As TELVARIX_RETORNODIST In d.Retorno
                    ' Each returned document is listed with the file path built from its chNFe.
                    Console.WriteLine(doc.Evento & " " & doc.chNFe & " -> " & Path.Combine(Pasta(2), doc.chNFe & "-DistInf.xml"))
                Next
                ' The ultNSU printed here can be given back as the next call's ultNSU argument.
                Console.WriteLine("ultNSU: " & d.RetornoCabecalho.ultNSU & " maxNSU: " & d.RetornoCabecalho.maxNSU)
                Return Mostra(ok, d.RetornoCabecalho.cStat, d.RetornoCabecalho.xMotivo, Pasta(2))
            Case "manifesto"
                ' The word's index plus one is the manifest type: confirmacao 1, ciencia 2,
                ' desconhecimento 3, naorealizada 4. An unknown word gives 0.
                Dim tipos As String() = {"confirmacao", "ciencia", "desconhecimento", "naorealizada"}
                Dim m As New TELVARIX_Manifesto
                Dim ok As Boolean = m.ManifestoXML(Pasta(2), Pasta(3), 91, CInt(Arg(10, "2")), a(5), a(4), agora, TELVARIX_Manifesto.eTZD.TZD_Brasilia,
                                                   Array.IndexOf(tipos, a(6).ToLowerInvariant()) + 1, Arg(8, "1"), Arg(7, ""))
                Return Evento(ok, m.Retorno, Pasta(3))
        End Select
        Return 2
    End Function

    ''' <summary>
    ''' Cancelar, cce and manifesto all end here: the protocol is printed, and the procEventoNfe
    ''' file named by ChaveEvento is reported in the authorized folder.
    ''' </summary>
    Private Function Evento(ByVal ok As Boolean, ByVal r As TELVARIX_RETORNOEVENTO, ByVal pasta As String) As Integer
        Console.WriteLine("Protocolo: " & r.nProt)
        Return Mostra(ok, r.cStat, r.xMotivo, Path.Combine(pasta, r.ChaveEvento & "-procEventoNfe.xml"))
    End Function

    ''' <summary>
    ''' cStat and xMotivo are always printed; the file path is printed only on success and is not
    ''' checked for existence.
    ''' </summary>
    Private Function Mostra(ByVal ok As Boolean, ByVal cStat As String, ByVal xMotivo As String, ByVal arquivo As String) As Integer
        Console.WriteLine("cStat " & cStat & ": " & xMotivo)
        If Not ok Then Return 1
        Console.WriteLine("OK: " & arquivo)
        Return 0
    End Function
End Module
