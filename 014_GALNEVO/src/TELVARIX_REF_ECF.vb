''' <summary>
''' Holds three string properties, each over its own private field. The setters store values as
''' given, with no validation, trimming or length check, and an unset value reads back as Nothing.
''' </summary>
Public Class TELVARIX_REF_ECF

    Private _MOD As String

    Property MODELO() As String
        Get
            Return _MOD
        End Get
        Set(value As String)
            _MOD = value
        End Set
    End Property

    Private _Numero_ECF As String

    Property Numero_ECF() As String
        Get
            Return _Numero_ECF
        End Get
        Set(value As String)
            _Numero_ECF = value
        End Set
    End Property

    Private _Numero_COO As String

    Property Numero_COO() As String
        Get
            Return _Numero_COO
        End Get
        Set(value As String)
            _Numero_COO = value
        End Set
    End Property

End Class
