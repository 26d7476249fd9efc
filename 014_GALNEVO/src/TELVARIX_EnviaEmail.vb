' Sends one email through SMTP from values set on public fields or on their matching properties.
' EnviaEmail stops at the first missing sender, recipient, subject, body, server, user or
' password, shows a message box and returns False; a blank port becomes 25. It then builds a
' MailMessage with ISO-8859-1 text and up to three attachments, and sends it with an SmtpClient
' that uses network credentials. The outcome of the send goes into RetornoProcesso and the Boolean
' result, while errors raised while building the message or the client reach the caller.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Net.Mail
Imports System.Runtime.CompilerServices
''' <summary>
''' ComClass exposes the public members to COM callers, unlike the ComVisible(False) classes beside
''' it.
''' </summary>
<ComClass()>
Public Class TELVARIX_EnviaEmail
    ''' <summary>
    ''' Caption of every validation message box.
    ''' </summary>
    Private Const sTitulo As String = "ATENÇÃO"
    ''' <summary>
    ''' These fields are public and also wrapped by properties, so setting either one changes the
    ''' same value.
    ''' </summary>
    Public _RetornoProcesso As String
    Public _Remetente As String
    Public _Destinatario As String
    Public _Destinatario_CC As String
    Public _Destinatario_CCo As String
    Public _Titulo As String
    ''' <summary>
    ''' Reached only through TituloCorpoHTML; it decides whether the body is sent as HTML or as
    ''' plain text.
    ''' </summary>
    Private _TituloCorpoHTML As Boolean
    Public _TituloCorpo As String
    Public _Anexo1 As String
    Public _Anexo2 As String
    Public _Anexo3 As String
    Public _SMTP As String
    Public _DOMINIO As String
    Public _ServidorSSL As Boolean = False
    ''' <summary>
    ''' Kept as text and turned into a number with CInt only when the client is built.
    ''' </summary>
    Public _Porta As String
    Public _UserName As String
    Public _PasswUserName As String

    Public Property RetornoProcesso() As String
        Get
            Return _RetornoProcesso
        End Get
        Set(ByVal value As String)
            _RetornoProcesso = value
        End Set
    End Property
    Public Property Remetente() As String
        Get
            Return _Remetente
        End Get
        Set(ByVal value As String)
            _Remetente = value
        End Set
    End Property
    Public Property Destinatario() As String
        Get
            Return _Destinatario
        End Get
        Set(ByVal value As String)
            _Destinatario = value
        End Set
    End Property
    Public Property Destinatario_CC() As String
        Get
            Return _Destinatario_CC
        End Get
        Set(ByVal value As String)
            _Destinatario_CC = value
        End Set
    End Property
    Public Property Destinatario_CCo() As String
        Get
            Return _Destinatario_CCo
        End Get
        Set(ByVal value As String)
            _Destinatario_CCo = value
        End Set
    End Property
    Public Property Titulo() As String
        Get
            Return _Titulo
        End Get
        Set(ByVal value As String)
            _Titulo = value
        End Set
    End Property
    Public Property TituloCorpoHTML() As Boolean
        Get
            Return _TituloCorpoHTML
        End Get
        Set(ByVal value As Boolean)
            _TituloCorpoHTML = value
        End Set
    End Property
    Public Property TituloCorpo() As String
        Get
            Return _TituloCorpo
        End Get
        Set(ByVal value As String)
            _TituloCorpo = value
        End Set
    End Property
    Public Property Anexo1() As String
        Get
            Return _Anexo1
        End Get
        Set(ByVal value As String)
            _Anexo1 = value
        End Set
    End Property
    Public Property Anexo2() As String
        Get
            Return _Anexo2
        End Get
        Set(ByVal value As String)
            _Anexo2 = value
        End Set
    End Property
    Public Property Anexo3() As String
        Get
            Return _Anexo3
        End Get
        Set(ByVal value As String)
            _Anexo3 = value
        End Set
    End Property
    Public Property SMTP() As String
        Get
            Return _SMTP
        End Get
        Set(ByVal value As String)
            _SMTP = value
        End Set
    End Property
    Public Property DOMINIO() As String
        Get
            Return _DOMINIO
        End Get
        Set(ByVal value As String)
            _DOMINIO = value
        End Set
    End Property
    Public Property ServidorSSL() As Boolean
        Get
            Return _ServidorSSL
        End Get
        Set(ByVal value As Boolean)
            _ServidorSSL = value
        End Set
    End Property
    Public Property Porta() As String
        Get
            Return _Porta
        End Get
        Set(ByVal value As String)
            _Porta = value
        End Set
    End Property
    Public Property UserName() As String
        Get
            Return _UserName
        End Get
        Set(ByVal value As String)
            _UserName = value
        End Set
    End Property
    Public Property PasswUserName() As String
        Get
            Return _PasswUserName
        End Get
        Set(ByVal value As String)
            _PasswUserName = value
        End Set
    End Property
    ''' <summary>
    ''' Timeout is in milliseconds, so the default is about 32 seconds. Returns True only when Send
    ''' completes. A failed send returns False with the error text in RetornoProcesso instead of
    ''' throwing.
    ''' </summary>
    Public Function EnviaEmail(Optional ByVal Timeout As Integer = 32250) As Boolean

        Dim objEmail As New System.Net.Mail.MailMessage
        Dim anexoAux As Attachment
        Dim objSmtp As SmtpClient
        Dim Retorno As Boolean = False

        ' Trim turns Nothing into "", so a field that was never set fails these checks the same
        ' way a blank one does.
        If Trim(Remetente) = "" Then
            MsgBox("Informe Remetente", MsgBoxStyle.Critical, sTitulo)
            Return False
        End If
        If Trim(Destinatario) = "" Then
            MsgBox("Informe Destinatario", MsgBoxStyle.Critical, sTitulo)
            Return False
        End If
        If Trim(Titulo) = "" Then
            MsgBox("Informe Titulo", MsgBoxStyle.Critical, sTitulo)
            Return False
        End If
        If Trim(TituloCorpo) = "" Then
            MsgBox("Informe Titulo para Corpo do Email", MsgBoxStyle.Critical, sTitulo)
            Return False
        End If
        If Trim(SMTP) = "" Then
            MsgBox("Informe SMTP", MsgBoxStyle.Critical, sTitulo)
            Return False
        End If
        If Trim(UserName) = "" Then
            MsgBox("Informe Usuario Email", MsgBoxStyle.Critical, sTitulo)
            Return False
        End If
        If Trim(PasswUserName) = "" Then
            MsgBox("Informe Senha Usuario Email", MsgBoxStyle.Critical, sTitulo)
            Return False
        End If
        If Trim(Porta) = "" Then
            ' The default is written back into Porta, so it stays on the object for later calls.
            Porta = "25"
        End If

        '-----carrega objeto MailMessage-----
        objEmail.From = New MailAddress(Remetente)
        ' Recipient strings may hold several comma-separated addresses. A malformed address throws
        ' here or at MailAddress, before either Try block, and the exception reaches the caller.
        objEmail.To.Add(Destinatario)
        If Trim(Destinatario_CC) <> "" Then
            objEmail.CC.Add(Destinatario_CC)
        End If
        If Trim(Destinatario_CCo) <> "" Then
            objEmail.Bcc.Add(Destinatario_CCo)
        End If
        objEmail.Priority = MailPriority.Normal
        objEmail.IsBodyHtml = TituloCorpoHTML
        objEmail.Subject = Titulo
        objEmail.Body = TituloCorpo

        ' Subject and body are both encoded as Latin-1, which covers Portuguese accented letters.
        objEmail.SubjectEncoding = System.Text.Encoding.GetEncoding("ISO-8859-1")
        objEmail.BodyEncoding = System.Text.Encoding.GetEncoding("ISO-8859-1")

        '-----carrega anexos-----
        Try
            ' File.Exists is False for Nothing, "" or a missing path, so an attachment that is
            ' unset or missing is skipped without notice.
            If System.IO.File.Exists(Anexo1) Then
                anexoAux = New Attachment(Anexo1)
                objEmail.Attachments.Add(anexoAux)
            End If

            If System.IO.File.Exists(Anexo2) Then
                anexoAux = New Attachment(Anexo2)
                objEmail.Attachments.Add(anexoAux)
            End If

            If System.IO.File.Exists(Anexo3) Then
                anexoAux = New Attachment(Anexo3)
                objEmail.Attachments.Add(anexoAux)
            End If

            '-----carrega objeto SmtpClient-----
            objSmtp = New SmtpClient
            objSmtp.Timeout = Timeout
            objSmtp.Host = SMTP
            ' CInt throws on a non-numeric port, and the exception still reaches the caller.
            objSmtp.Port = CInt(Porta)
            objSmtp.UseDefaultCredentials = False
            objSmtp.Credentials = New System.Net.NetworkCredential(UserName, PasswUserName, DOMINIO)
            objSmtp.EnableSsl = ServidorSSL
        Catch
            ' objSmtp is still Nothing when an attachment failed, which is why it is checked.
            ' Disposing the message also closes attachment files it had already opened.
            If objSmtp IsNot Nothing Then objSmtp.Dispose()
            objEmail.Dispose()
            Throw
        End Try

        ' Failures from here on are caught and recorded in RetornoProcesso instead of being
        ' thrown.
        Try
            objSmtp.Send(objEmail)    '---envia o email---
            Retorno = True
            RetornoProcesso = "E-mail enviado com sucesso !"
        Catch ex As Exception
            RetornoProcesso = "Ocorreram problemas no envio do e-mail. Error = " & ex.Message
        Finally
            ' Runs after success and after failure, so attachment file handles and the SMTP
            ' connection are released in both cases.
            objEmail.Dispose()
            objEmail = Nothing
            objSmtp.Dispose()
            objSmtp = Nothing
            anexoAux = Nothing
        End Try
        '-----envia o email-----
        Return Retorno

    End Function
End Class
