Imports System.Reflection

''' <summary>
''' The MDF-e web service jobs of GALNEVO, as an outside caller drives them. Each command takes the
''' certificate's serial (picked from the user's store first), then the job's own arguments in the
''' order the library method takes them:
'''   mdfe-enviar serial pasta-retorno xml-assinado cUF ambiente nMDFe          MDFe_Envio.Recepcao
'''   mdfe-retorno serial pasta-retorno pasta-autorizado xml-assinado nRec cUF ambiente chave
'''                                                                             MDFe_RetornoEnvio.RetRecepcao
'''   mdfe-cancelar serial pasta-temp pasta-retorno pasta-xsd cUF chave nProt CNPJ dataEvento justificativa ambiente
'''   mdfe-encerrar serial pasta-temp pasta-retorno pasta-xsd cUF chave nProt CNPJ dataEvento dataEnc cUFEnc cMunEnc ambiente
'''   mdfe-condutor serial pasta-temp pasta-retorno pasta-xsd cUF chave nProt CNPJ dataEvento nome CPF nSeq ambiente
'''   mdfe-naoencerrados serial CNPJ cUF ambiente                               MDFe_NaoEncerrados.Consulta
'''   mdfe-status serial pasta-retorno cUF ambiente                             MDFe_StatusServico.StatusServico
''' It prints the job's result and the filled fields of its Retorno (and each open MDF-e found).
''' </summary>
Public Module ExemploMDFe

    Private ReadOnly Trabalhos As New Dictionary(Of String, KeyValuePair(Of Type, String))(StringComparer.OrdinalIgnoreCase) From {
        {"mdfe-enviar", New KeyValuePair(Of Type, String)(GetType(MDFe_Envio), "Recepcao")},
        {"mdfe-retorno", New KeyValuePair(Of Type, String)(GetType(MDFe_RetornoEnvio), "RetRecepcao")},
        {"mdfe-cancelar", New KeyValuePair(Of Type, String)(GetType(MDFe_Cancelamento), "CancelaMDFe")},
        {"mdfe-encerrar", New KeyValuePair(Of Type, String)(GetType(MDFe_Encerramento), "EncerraMDFe")},
        {"mdfe-condutor", New KeyValuePair(Of Type, String)(GetType(MDFe_Condutor), "CondutorMDFe")},
        {"mdfe-naoencerrados", New KeyValuePair(Of Type, String)(GetType(MDFe_NaoEncerrados), "Consulta")},
        {"mdfe-status", New KeyValuePair(Of Type, String)(GetType(MDFe_StatusServico), "StatusServico")}}

    Public Function Comando(ByVal nome As String) As Boolean
        Return Trabalhos.ContainsKey(nome)
    End Function

    Public Function Executar(ByVal args As String()) As Integer
        Dim trabalho = Trabalhos(args(0))
        If New TELVARIX_Certificado().Certificado(args(1)) = "" Then
            Console.Error.WriteLine("Certificado de serie " & args(1) & " nao encontrado")
            Return 1
        End If
        Dim objeto As Object = Activator.CreateInstance(trabalho.Key)
        Dim ok As Boolean = CBool(CallByName(objeto, trabalho.Value, CallType.Method, args.Skip(2).Cast(Of Object)().ToArray()))
        Console.WriteLine(trabalho.Value & ": " & ok)
        Mostra(objeto.Retorno)
        If TypeOf objeto Is MDFe_NaoEncerrados Then
            For Each aberto As MDFe_RetornoNaoEnc In objeto.ListaRegistro
                Console.WriteLine("MDF-e aberto: " & aberto.Chave & " " & aberto.Protocolo)
            Next
        End If
        Return If(ok, 0, 1)
    End Function

    Private Sub Mostra(ByVal retorno As Object)
        If retorno Is Nothing Then Return
        For Each p As PropertyInfo In retorno.GetType().GetProperties()
            Dim valor As Object = p.GetValue(retorno)
            If valor IsNot Nothing AndAlso CStr(valor) <> "" AndAlso p.Name <> "ArqXml" Then Console.WriteLine(p.Name & ": " & CStr(valor))
        Next
    End Sub
End Module
