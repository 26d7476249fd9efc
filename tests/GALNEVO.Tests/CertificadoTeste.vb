Imports System.Diagnostics
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A self-signed signing certificate made with openssl for the tests, put where the library looks
''' for it under Mono: the user's "MY" store (TELVARIX_Certificado opens that name), its private key
''' in Mono's key-pair store under the name Mono derives from the certificate, and the certificate
''' in the trusted roots that X509Certificate2.Verify reads (the code keeps only valid ones).
''' Everything is taken away again at the end.
''' </summary>
Public Class CertificadoTeste
    Implements IDisposable

    Public ReadOnly Property Serial As String
    Public ReadOnly Property Certificado As X509Certificate2
    Private ReadOnly _pasta As String = Path.Combine(Path.GetTempPath(), "galnevo-cert-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _confiavel As String
    Private ReadOnly _chave As CspParameters

    Public Sub New()
        Directory.CreateDirectory(_pasta)
        ' Mono's store gives a stored key to the certificates it hands out only when no private
        ' part of the key begins with a zero byte (about one key in thirty): such a key is made again.
        Do
            OpenSsl("req -x509 -newkey rsa:2048 -nodes -sha256 -days 30 -keyout chave.pem -out cert.pem -subj ""/C=BR/O=GALNEVO TESTE/CN=GALNEVO TESTE:11222333000181""")
            OpenSsl("pkcs12 -export -in cert.pem -inkey chave.pem -out cert.pfx -passout pass:teste -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1")
            Certificado = New X509Certificate2(Path.Combine(_pasta, "cert.pfx"), "teste", X509KeyStorageFlags.Exportable)
        Loop While ComecaComZero(DirectCast(Certificado.PrivateKey, RSA).ExportParameters(True))
        Serial = Certificado.SerialNumber

        Dim loja As New X509Store("MY", StoreLocation.CurrentUser)
        loja.Open(OpenFlags.ReadWrite)
        loja.Add(New X509Certificate2(Certificado.RawData))
        loja.Close()

        ' Mono finds a stored certificate's key by the hex of the hash of its to-be-signed part.
        _chave = New CspParameters() With {.KeyContainerName = Hex(SHA256.Create().ComputeHash(ParteAssinada(Certificado.RawData)))}
        Using rsa As New RSACryptoServiceProvider(_chave)
            rsa.ImportParameters(DirectCast(Certificado.PrivateKey, RSA).ExportParameters(True))
            rsa.PersistKeyInCsp = True
        End Using

        Dim raizes As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "new-certs", "Trust")
        Directory.CreateDirectory(raizes)
        _confiavel = Path.Combine(raizes, OpenSsl("x509 -in cert.pem -noout -subject_hash").Trim() & ".0")
        File.Copy(Path.Combine(_pasta, "cert.pem"), _confiavel, True)
    End Sub

    Private Function OpenSsl(ByVal argumentos As String) As String
        Dim p As New ProcessStartInfo("openssl", argumentos) With {
            .WorkingDirectory = _pasta, .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using proc As Process = Process.Start(p)
            Dim saida As String = proc.StandardOutput.ReadToEnd()
            proc.StandardError.ReadToEnd()
            proc.WaitForExit()
            If proc.ExitCode <> 0 Then Throw New InvalidOperationException("openssl " & argumentos)
            Return saida
        End Using
    End Function

    Private Shared Function ComecaComZero(ByVal p As RSAParameters) As Boolean
        Return {p.D, p.P, p.Q, p.DP, p.DQ, p.InverseQ}.Any(Function(b) b(0) = 0)
    End Function

    Private Shared Function Hex(ByVal b As Byte()) As String
        Return BitConverter.ToString(b).Replace("-", "")
    End Function

    ''' <summary>The tbsCertificate: the first element of the certificate's outer DER sequence.</summary>
    Private Shared Function ParteAssinada(ByVal der As Byte()) As Byte()
        Dim i As Integer = If((der(1) And &H80) <> 0, 2 + (der(1) And &H7F), 2)
        Dim inicio As Integer = i
        Dim tamanho As Integer = der(i + 1)
        Dim cabecalho As Integer = 2
        If (tamanho And &H80) <> 0 Then
            Dim n As Integer = tamanho And &H7F
            tamanho = 0
            For k As Integer = 1 To n
                tamanho = tamanho * 256 + der(i + 1 + k)
            Next
            cabecalho = 2 + n
        End If
        Dim r(cabecalho + tamanho - 1) As Byte
        Array.Copy(der, inicio, r, 0, r.Length)
        Return r
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim loja As New X509Store("MY", StoreLocation.CurrentUser)
        loja.Open(OpenFlags.ReadWrite)
        loja.Remove(New X509Certificate2(Certificado.RawData))
        loja.Close()
        Using rsa As New RSACryptoServiceProvider(_chave)
            rsa.PersistKeyInCsp = False
            rsa.Clear()
        End Using
        File.Delete(_confiavel)
        Directory.Delete(_pasta, True)
    End Sub
End Class
