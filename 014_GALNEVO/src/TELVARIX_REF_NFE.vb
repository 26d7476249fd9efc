''' <summary>
''' Holds string properties with no validation of length or digits; ChaveAcesso uses an explicit
''' backing field, and unset values are Nothing.
''' </summary>
Public Class TELVARIX_REF_NFE
    Private sChaveAcesso As String
    Public Property ChaveAcesso() As String
        Get
            Return sChaveAcesso
        End Get
        Set(ByVal value As String)
            sChaveAcesso = value
        End Set
    End Property

    Public Property cUF As String

    Public Property AAMM As String

    Public Property CNPJ As String

    ''' <summary>
    ''' Brackets are needed because Mod is a VB operator keyword.
    ''' </summary>
    Public Property [mod] As String

    Public Property serie As String

    Public Property nNF As String

End Class
