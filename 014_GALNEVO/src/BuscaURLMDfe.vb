''' <summary>
''' Maps an environment code to the six MDF-e web service addresses, returned together in one
''' structure. The module keeps no state, so each call builds a fresh value and the order of calls
''' does not matter.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Module BuscaURLMDfe
    ''' <summary>
    ''' Holds one address per MDF-e service, all as plain strings. A field stays Nothing until
    ''' BuscaURL fills it.
    ''' </summary>
    Public Structure mfde
        Public MDFeRecepcao As String
        Public MDFeRetRecepcao As String
        Public MDFeRecepcaoEvento As String
        Public MDFeConsulta As String
        Public MDFeStatusServico As String
        Public MDFeConsNaoEnc As String
    End Structure

    ''' <summary>
    ''' Returns all MDF-e service addresses for the environment at once. Callers pick one field from
    ''' the result.
    ''' </summary>
    Public Function BuscaURL(Ambiente As String) As mfde
        ' A new structure starts with every field Nothing, but each branch below sets all six, so
        ' no field is returned unset.
        BuscaURL = New mfde
        ' Only "1" selects the production host. Any other value, including empty, selects the
        ' homologacao host.
        If Ambiente = "1" Then
            ' Both branches list the services in the same order and differ only in host, so a path
            ' edited here needs the same edit in the other branch.
            BuscaURL.MDFeRecepcao = "https://mdfe.svrs.rs.gov.br/ws/MDFerecepcao/MDFeRecepcao.asmx"
            BuscaURL.MDFeRetRecepcao = "https://mdfe.svrs.rs.gov.br/ws/MDFeRetRecepcao/MDFeRetRecepcao.asmx"
            BuscaURL.MDFeRecepcaoEvento = "https://mdfe.svrs.rs.gov.br/ws/MDFeRecepcaoEvento/MDFeRecepcaoEvento.asmx"
            BuscaURL.MDFeConsulta = "https://mdfe.svrs.rs.gov.br/ws/MDFeConsulta/MDFeConsulta.asmx"
            BuscaURL.MDFeStatusServico = "https://mdfe.svrs.rs.gov.br/ws/MDFeStatusServico/MDFeStatusServico.asmx"
            BuscaURL.MDFeConsNaoEnc = "https://mdfe.svrs.rs.gov.br/ws/MDFeConsNaoEnc/MDFeConsNaoEnc.asmx"
        Else
            ' The string comparison is exact with no trimming, so "01" or "1 " also lands here.
            BuscaURL.MDFeRecepcao = "https://mdfe-homologacao.svrs.rs.gov.br/ws/MDFerecepcao/MDFeRecepcao.asmx"
            BuscaURL.MDFeRetRecepcao = "https://mdfe-homologacao.svrs.rs.gov.br/ws/MDFeRetRecepcao/MDFeRetRecepcao.asmx"
            BuscaURL.MDFeRecepcaoEvento = "https://mdfe-homologacao.svrs.rs.gov.br/ws/MDFeRecepcaoEvento/MDFeRecepcaoEvento.asmx"
            BuscaURL.MDFeConsulta = "https://mdfe-homologacao.svrs.rs.gov.br/ws/MDFeConsulta/MDFeConsulta.asmx"
            BuscaURL.MDFeStatusServico = "https://mdfe-homologacao.svrs.rs.gov.br/ws/MDFeStatusServico/MDFeStatusServico.asmx"
            BuscaURL.MDFeConsNaoEnc = "https://mdfe-homologacao.svrs.rs.gov.br/ws/MDFeConsNaoEnc/MDFeConsNaoEnc.asmx"
        End If
    End Function

End Module
