Imports System.Net
Public Class Proxy
    ''' <summary>
    ''' With an IP, requests go through that proxy using the given credentials. Otherwise the
    ''' process's default credentials are used and the timeout is left unchanged.
    ''' </summary>
    Public Shared Sub InicializaServicoProxy(ByRef oServico As System.Web.Services.Protocols.SoapHttpClientProtocol, ByVal Proxy As TELVARIX_PROXY)
        'caso seja passado um servidor proxy, atribui os parametros informados no caso contrario atribui a rede local
        If Trim(Proxy.IP) <> "" Then
            oServico.Proxy = New System.Net.WebProxy(Proxy.IP, Proxy.Porta)
            oServico.Proxy.Credentials = New System.Net.NetworkCredential(Proxy.Usuario, Proxy.Senha)
            ' 120000 ms is two minutes. It is only set when a proxy is used.
            oServico.Timeout = 120000
            oServico.InitializeLifetimeService()
        Else
            oServico.Credentials = CredentialCache.DefaultCredentials
        End If
    End Sub
End Class
