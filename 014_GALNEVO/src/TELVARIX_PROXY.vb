''' <summary>
''' Holds proxy host, port and credentials; TELVARIX_Inutiliza applies them to its web call only
''' when IP is not blank.
''' </summary>
<Microsoft.VisualBasic.ComClass()>
Public Class TELVARIX_PROXY

    Private _IP As String
    Public Property IP() As String
        Set(ByVal value As String)
            Me._IP = value
        End Set
        Get
            Return Me._IP
        End Get
    End Property

    Private _prxUsr As String
    Public Property Usuario() As String
        Set(ByVal value As String)
            Me._prxUsr = value
        End Set
        Get
            Return Me._prxUsr
        End Get
    End Property

    Private _prxPsw As String
    Public Property Senha() As String
        Set(ByVal value As String)
            Me._prxPsw = value
        End Set
        Get
            Return Me._prxPsw
        End Get
    End Property

    ''' <summary>
    ''' Values are stored as given: no range check on the port and no check on the credentials
    ''' happens here.
    ''' </summary>
    Private _prxPorta As Integer
    Public Property Porta() As Integer
        Set(ByVal value As Integer)
            Me._prxPorta = value
        End Set
        Get
            Return Me._prxPorta
        End Get
    End Property

End Class
