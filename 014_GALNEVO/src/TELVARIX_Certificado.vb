' Selects and holds the digital certificate used for XML signing and for client authentication on
' web-service calls, keeping it in shared, class-wide state. SelecionarCertificado searches the
' current user's personal store for certificates valid now. It matches a given serial number when
' one longer than three characters is supplied, and otherwise shows a selection dialog; either way
' it records the subject, validity and serial in shared fields. Certificado wraps that call for
' COM clients and copies the result into the instance's usarCertificado. When a password is given,
' LerDispositivo opens the key container with it and signs a trial document. FechaCertificado and
' EncerraCertificado clear the shared state, and PrepInfCertificado and ExibirCertSel read or
' display it.
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Windows.Forms
Imports System.Xml

<ComClass()>
Public Class TELVARIX_Certificado

    ''' <summary>
    ''' Per-instance copy set only by Certificado. The shared fields below are seen by every
    ''' instance and by other classes, such as TELVARIX_CCe.
    ''' </summary>
    Public _usarCertificado As X509Certificate2

    ''' <summary>
    ''' Shared across all instances and callers, so the most recent selection wins.
    ''' </summary>
    Public Shared _oCertificado As X509Certificate2
    Public Shared _lLocalizouCertificado As Boolean
    Public Shared _dValidadeInicial As Date
    Public Shared _dValidadeFinal As Date
    Public Shared _sSubject As String
    Public Shared _SerialNumeros As String
    Public Shared _NomeEmpresas As String

    ''' <summary>
    ''' Metodo para Finalizar ou Fechar o Certificado Utilizado
    ''' </summary>
    Sub EncerraCertificado()
        ' Does the same reset as FechaCertificado but is callable on an instance. Nothing changes
        ' when no certificate is held.
        If oCertificado IsNot Nothing Then
            ' Reset releases the resources held by the certificate object before the reference is
            ' dropped.
            oCertificado.Reset()
            sSubject = ""
            oCertificado = Nothing
            ' The literal is converted to Date; day and month are both 1, so the culture's field
            ' order does not change the result.
            ValidadeInicial = "01/01/1000"
            ValidadeFinal = "01/01/1000"
            NomeEmpresas = ""
            SerialNumeros = ""
        End If
    End Sub
    ''' <summary>
    ''' Serial do Certificado Utilizado para transmissao de Nota Fiscal.
    ''' </summary>
    Property SerialNumero As String
        Get
            ' Shares _SerialNumeros with the shared SerialNumeros, so setting it (as Certificado
            ' does) changes the serial seen by every caller.
            SerialNumero = _SerialNumeros
        End Get
        Set(value As String)
            _SerialNumeros = value
        End Set
    End Property
    ''' <summary>
    ''' Nome do Fornecedor do Certificado
    ''' </summary>
    Property NomeEmpresa As String
        Get
            ' Reads the same field as NomeEmpresas, which the selection fills with the certificate
            ' Subject.
            NomeEmpresa = _NomeEmpresas
        End Get
        Private Set(value As String)
            _NomeEmpresas = value
        End Set
    End Property
    ''' <summary>
    ''' Data de Inicio de Validade do Certificado
    ''' </summary>
    Property CertificadoDataInicial As Date
        Get
            ' Backed by the same field as the shared ValidadeInicial, so instances and shared
            ' callers see one value.
            CertificadoDataInicial = _dValidadeInicial
        End Get
        Set(value As Date)
            _dValidadeInicial = value
        End Set
    End Property
    ''' <summary>
    ''' Data do Fim de Validade do Certificado
    ''' </summary>
    Property CertificadoDataFinal As Date
        Get
            CertificadoDataFinal = _dValidadeFinal
        End Get
        Set(value As Date)
            _dValidadeFinal = value
        End Set
    End Property

    ''' <summary>
    ''' Metodo para Finalizar ou Fechar o Certificado Utilizado
    ''' </summary>
    Shared Sub FechaCertificado()
        ' Shared counterpart of EncerraCertificado, usable without an instance.
        If oCertificado IsNot Nothing Then
            oCertificado.Reset()
            sSubject = ""
            oCertificado = Nothing
            ValidadeInicial = "01/01/1000"
            ValidadeFinal = "01/01/1000"
            NomeEmpresas = ""
            SerialNumeros = ""
        End If
    End Sub
    ''' <summary>
    ''' Metodo para Abrir o Certificado Digital de Assinatura
    ''' </summary>
    ''' <param name="SerieCertificado">Serie do Certificado a ser usado</param>
    ''' <param name="Senha">Senha do Certificado Para Abertura</param>
    ''' <returns>Exibe o que Foi Assinado pelo Certificado</returns>
    Public Function Certificado(Optional ByVal SerieCertificado As String = "", Optional Senha As String = "") As String
        ' Returns the subject on success and an empty string otherwise, including when an
        ' exception occurs. The given serial is stored before selection, even if selection then
        ' fails.
        Dim strRetorno As String
        SerialNumero = SerieCertificado
        Try
            If SelecionarCertificado(SerialNumero, Senha) Then
                strRetorno = oCertificado.Subject
            Else
                If oCertificado IsNot Nothing Then
                    oCertificado.Reset()
                End If
                strRetorno = ""
                oCertificado = Nothing
            End If

            ' Copies the shared reference at this moment; a later selection does not update this
            ' instance.
            usarCertificado = oCertificado
        Catch ex As Exception
            strRetorno = ""
        End Try
        Return strRetorno
    End Function
    Public Property usarCertificado As X509Certificate2
        Get
            usarCertificado = _usarCertificado
        End Get
        Private Set(value As X509Certificate2)
            _usarCertificado = value
        End Set
    End Property

    'Configurações do certificado digital
    Public Shared Property oCertificado As X509Certificate2
        Get
            Return _oCertificado
        End Get
        Private Set(ByVal m_Value As X509Certificate2)
            _oCertificado = m_Value
        End Set
    End Property

    Public Shared Property lLocalizouCertificado As Boolean
        Get
            Return _lLocalizouCertificado
        End Get
        Private Set(ByVal m_Value As Boolean)
            _lLocalizouCertificado = m_Value
        End Set
    End Property

    Public Shared Property ValidadeInicial As Date
        Get
            Return _dValidadeInicial
        End Get
        Private Set(ByVal m_Value As Date)
            _dValidadeInicial = m_Value
        End Set
    End Property

    Public Shared Property ValidadeFinal As Date
        Get
            Return _dValidadeFinal
        End Get
        Private Set(ByVal m_Value As Date)
            _dValidadeFinal = m_Value
        End Set
    End Property

    Public Shared Property sSubject As String
        Get
            Return _sSubject
        End Get
        Private Set(ByVal m_Value As String)
            _sSubject = m_Value
        End Set
    End Property

    Public Shared Property SerialNumeros As String
        Get
            Return _SerialNumeros
        End Get
        Private Set(ByVal m_Value As String)
            _SerialNumeros = m_Value
        End Set
    End Property

    Public Shared Property NomeEmpresas As String
        Get
            Return _NomeEmpresas
        End Get
        Private Set(ByVal m_Value As String)
            _NomeEmpresas = m_Value
        End Set
    End Property

    ''' <summary>
    ''' Works only for provider type 1, the CryptoAPI full RSA provider; for any other type it
    ''' returns Nothing. It opens the certificate's key container with the PIN as key password and
    ''' returns that provider.
    ''' </summary>
    Public Shared Function LerDispositivo(ByVal key As RSACryptoServiceProvider, ByVal PIN As String) As RSACryptoServiceProvider
        Dim CspParams As CspParameters
        CspParams = New CspParameters(key.CspKeyContainerInfo.ProviderType, key.CspKeyContainerInfo.ProviderName)

        Dim ss As Security.SecureString
        ss = New System.Security.SecureString


        ' The PIN is copied character by character into a SecureString that becomes the key
        ' password.
        Dim chars As Char() = PIN.ToCharArray()
        For Each c As Char In chars
            ss.AppendChar(c)
        Next c

        If key.CspKeyContainerInfo.ProviderType = 1 Then
            CspParams.ProviderName = key.CspKeyContainerInfo.ProviderName
            CspParams.ProviderType = key.CspKeyContainerInfo.ProviderType
            ' Maps the container's key slot to CspParameters numbering: Exchange becomes 1, and
            ' anything else becomes 2, the signature slot.
            CspParams.KeyNumber = If(key.CspKeyContainerInfo.KeyNumber = KeyNumber.Exchange, 1, 2)
            CspParams.KeyContainerName = key.CspKeyContainerInfo.KeyContainerName
            CspParams.KeyPassword = ss
            ' NoPrompt keeps the provider from showing its own PIN dialog, so the supplied
            ' password is the one used.
            CspParams.Flags = CspProviderFlags.UseDefaultKeyContainer Or CspProviderFlags.NoPrompt

            Dim RSAprovider As New RSACryptoServiceProvider
            Try
                ' Any failure while opening the container makes the function return Nothing.
                RSAprovider = New RSACryptoServiceProvider(CspParams)
                RSAprovider.PersistKeyInCsp = True
            Catch err As Exception
                Return Nothing
            End Try

            'Cria um novo XML para representar nosso conteúdo DAta a
            'ser assinada
            Dim Dados As New XmlDocument
            ' Loads a fixed small document whose Break element carries Id "JG"; that element is
            ' the target of the signature below.
            Dados.LoadXml("<retConsStatServ versao=" & Chr(34) & "4.00" & Chr(34) & " xmlns=" & Chr(34) & "http:" & _
                          " " & " " & "//www.portalfiscal.inf.br/nfe" & Chr(34) & "><Break Id = " & Chr(34) & "JG" & Chr(34) & " versao=" & Chr(34) & "3.00" & Chr(34) & "></Break></retConsStatServ>")

            Dim objReference As New Reference
            Dim objKeyInfo As New KeyInfo
            Dim objSignedXml As New SignedXml(Dados)
            ' The reference points at Id "JG" and uses the enveloped-signature and C14N
            ' transforms.
            objReference.Uri = "#" & "JG"
            objReference.AddTransform(New XmlDsigEnvelopedSignatureTransform())
            objReference.AddTransform(New Xml.XmlDsigC14NTransform())
            objSignedXml.AddReference(objReference)
            If RSAprovider IsNot Nothing Then
                objSignedXml.SigningKey = RSAprovider
            Else
                objSignedXml.SigningKey = oCertificado.PrivateKey
            End If

            'Adiciona a chave publica dO XML, para que o destinatário
            'possa conferir/verificar a assinatura
            objKeyInfo.AddClause(New KeyInfoX509Data(oCertificado))
            objSignedXml.KeyInfo = objKeyInfo

            'Cria a assinatura
            objSignedXml.ComputeSignature()

            'Limpamos o objeto de Certificados
            objSignedXml = Nothing

            ' The computed signature itself is discarded. Computing it uses the opened key, and
            ' the opened provider is what the caller receives.
            Return RSAprovider
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True only when a certificate ends up in oCertificado, either by a serial match or by
    ''' the user's choice in the dialog.
    ''' </summary>
    Public Shared Function SelecionarCertificado(Optional ByVal SerieCertificado As String = "", _
                                                 Optional ByVal senha As String = "") As Boolean
        Dim ok As Boolean
        Dim flg As Boolean = False
        Dim txtMsg As String

        txtMsg = "Nenhum certificado digital foi selecionado ou o certificado selecionado está com problemas."

        Dim _X509Enrollment As X509Certificates.X509Store
        Dim _X509Certificate2 As X509Certificates.X509Certificate2
        ' "MY" is the current user's personal store. OpenExistingOnly makes the call fail if the
        ' store does not exist, which ends in the Catch.
        _X509Enrollment = New X509Store("MY", StoreLocation.CurrentUser)
        _X509Certificate2 = New X509Certificate2
        Dim _RSACryptoServiceProvider As New RSACryptoServiceProvider
        Dim _SignedXml As New SignedXml
        Dim _KeyInfo As New KeyInfo

        Dim X509Certificados As New X509Certificate2Collection

        Try
            _X509Enrollment.Open([OpenFlags].OpenExistingOnly)

            Dim X509colecao As X509Certificates.X509Certificate2Collection = _X509Enrollment.Certificates

            ' With validOnly set to True, only certificates valid at DateTime.Now that also pass
            ' validation are kept.
            Dim X509colecaoValido As X509Certificates.X509Certificate2Collection = X509colecao.Find( _
                                                                                 X509FindType.FindByTimeValid, _
                                                                                 DateTime.Now, True)

            'Filtra por key usage
            Dim X509colecaoFiltradaNone As X509Certificates.X509Certificate2Collection = X509colecaoValido.Find( _
                                                                                         X509FindType.FindByKeyUsage, _
                                                                                         X509KeyUsageFlags.None, True)

            ' A serial is tried only when its trimmed length is over 3; for example, "AB" goes
            ' straight to the dialog. The match ignores case.
            If Strings.Trim(SerieCertificado).Length > 3 Then
                For Each _x509Cert As X509Certificate2 In X509colecaoFiltradaNone
                    If _x509Cert.SerialNumber <> Nothing And _
                       _x509Cert.SerialNumber.Equals(SerieCertificado, StringComparison.InvariantCultureIgnoreCase) Then
                        _X509Certificate2 = _x509Cert
                        oCertificado = _X509Certificate2

                        ' A non-blank password leads to LerDispositivo, which opens the private
                        ' key container with that password.
                        If senha.Trim <> "" Then
                            _RSACryptoServiceProvider = _X509Certificate2.PrivateKey
                            _KeyInfo.AddClause(New KeyInfoX509Data(_X509Certificate2))
                            _SignedXml.SigningKey = _RSACryptoServiceProvider
                            _SignedXml.KeyInfo = _KeyInfo
                            _SignedXml.SigningKey = LerDispositivo(_RSACryptoServiceProvider, senha.Trim)

                        End If
                        sSubject = _X509Certificate2.Subject

                        ok = True
                        ' Validity, serial and subject go into the shared fields only after a
                        ' match is found.
                        ValidadeInicial = oCertificado.NotBefore
                        ValidadeFinal = oCertificado.NotAfter
                        SerialNumeros = _X509Certificate2.SerialNumber
                        NomeEmpresas = _x509Cert.Subject
                        flg = True
                        Exit For
                    End If
                Next
            End If

            'se nao selecionado, abrir para usuario escolher
            If Not flg Then

                ' The dialog lists the same filtered collection and allows a single choice;
                ' cancelling returns an empty collection.
                Dim X509SelecionarCertificados As X509Certificate2Collection = X509Certificate2UI.SelectFromCollection(X509colecaoFiltradaNone, "Certificados Digitais", "Selecione o Certificado Digital para uso no aplicativo", X509SelectionFlag.SingleSelection)
                ' When nothing is chosen, the shared certificate is cleared, a warning is shown,
                ' and the function returns False.
                If X509SelecionarCertificados.Count = 0 Then
                    _X509Certificate2.Reset()
                    flg = False
                    oCertificado = Nothing
                    sSubject = Nothing
                    SerialNumeros = ""
                    SerieCertificado = ""
                    MessageBox.Show(txtMsg, "Advertência", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Else
                    _X509Certificate2 = X509SelecionarCertificados.Item(0)
                    oCertificado = _X509Certificate2
                    sSubject = _X509Certificate2.Subject
                    ok = True
                    ValidadeInicial = oCertificado.NotBefore
                    ValidadeFinal = oCertificado.NotAfter
                    SerialNumeros = _X509Certificate2.SerialNumber
                    NomeEmpresas = _X509Certificate2.Subject
                    If senha.Trim <> "" Then
                        _RSACryptoServiceProvider = _X509Certificate2.PrivateKey
                        _KeyInfo.AddClause(New KeyInfoX509Data(_X509Certificate2))
                        _SignedXml.SigningKey = _RSACryptoServiceProvider
                        _SignedXml.KeyInfo = _KeyInfo
                        _SignedXml.SigningKey = LerDispositivo(_RSACryptoServiceProvider, senha.Trim)

                    End If
                    flg = True
                End If
                X509SelecionarCertificados = Nothing

            End If
            ' The result equals flg, which is True only on the match branch or the
            ' dialog-selection branch.
            ok = flg
            Return ok
        Catch ex As Exception
            ' Any exception shows a message box and returns False; shared fields set before the
            ' exception keep their values.
            MessageBox.Show(Err.Description, "Advertência DLL Verifique Certificado", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        Finally
            ' The store is closed on every path, including after an exception.
            _X509Enrollment.Close()
            _X509Enrollment = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Shows the certificate details dialog, or a warning when none is selected. It returns 1 in
    ''' both cases.
    ''' </summary>
    Public Shared Function ExibirCertSel()

        If oCertificado Is Nothing Then
            MessageBox.Show("Nenhum certificado foi selecionado.", "Advertência", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            X509Certificate2UI.DisplayCertificate(oCertificado)
        End If

        Return 1

    End Function

    ''' <summary>
    ''' Looks up the given certificate's serial in the personal store, with validOnly False so
    ''' expired certificates are also found. It sets lLocalizouCertificado and, on a match, the
    ''' shared subject and validity, but leaves oCertificado unchanged. It returns 1.
    ''' </summary>
    Public Shared Function PrepInfCertificado(pCertificado As X509Certificate2)

        Dim serialNumber As String
        Dim certEncontrado As New X509Certificate2
        serialNumber = pCertificado.SerialNumber
        Dim store As New X509Store("MY", StoreLocation.CurrentUser)
        store.Open([OpenFlags].OpenExistingOnly)
        Dim collection As X509Certificate2Collection = store.Certificates
        Dim collection2 As X509Certificate2Collection = collection.Find(X509FindType.FindBySerialNumber, serialNumber, False)
        ' When there is no match, only the flag is cleared, so the previous subject and validity
        ' values remain.
        If collection2.Count = 0 Then
            lLocalizouCertificado = False
        Else
            certEncontrado = collection2.Item(0)
            sSubject = certEncontrado.Subject
            ValidadeInicial = certEncontrado.NotBefore
            ValidadeFinal = certEncontrado.NotAfter
            lLocalizouCertificado = True
        End If

        Return 1

    End Function

End Class
