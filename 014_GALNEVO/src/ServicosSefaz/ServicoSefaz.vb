Imports System.Web.Services.Protocols

''' <summary>
''' Base of the SEFAZ SOAP proxies (NF-e and MDF-e, SOAP 1.2). Where the setting SEFAZ_URL is set,
''' its scheme, host and port replace those of the address the code chose; the path stays.
''' </summary>
Public MustInherit Class ServicoSefaz
    Inherits SoapHttpClientProtocol

    Protected Sub New()
        SoapVersion = SoapProtocolVersion.Soap12
    End Sub

    Protected Overrides Function GetWebRequest(ByVal uri As Uri) As System.Net.WebRequest
        Return MyBase.GetWebRequest(ApontarSefaz(uri))
    End Function

    Public Shared Function ApontarSefaz(ByVal uri As Uri) As Uri
        Dim sefaz As String = Environment.GetEnvironmentVariable("SEFAZ_URL")
        If String.IsNullOrEmpty(sefaz) Then Return uri
        Return New Uri(sefaz.TrimEnd("/"c) & uri.PathAndQuery)
    End Function
End Class
