''' <summary>
''' Two data holders: ProdutoDanfe keeps the text values of one item line (codes, description, tax
''' classification, quantity, prices, tax bases, amounts and rates, four free text lines, origin and
''' discount), and Duplicata keeps one instalment's number, due date and amount. Every property is a
''' String read and written straight through to its private field, with no parsing, rounding,
''' validation or change notification. Nothing ties one value to another: a total is not worked out
''' from quantity and unit price, and a tax amount is not checked against its base and rate, so the
''' code that fills these objects must keep them consistent.
''' </summary>
Public Class ProdutoDanfe


    ''' <summary>
    ''' Every field starts as Nothing, so a getter returns Nothing, not an empty string, until its
    ''' setter has run; callers that trim or compare these values must allow for that.
    ''' </summary>
    Private S_CODPROD As String
    Private S_CODE_BARRA As String
    Private S_GENERO As String
    Private S_DESCRICAO As String
    Private S_NCM As String
    Private S_CST As String
    Private S_CFOP As String
    Private S_UNID As String
    ''' <summary>
    ''' Quantity, prices and amounts are kept as text exactly as given, so number format and decimal
    ''' separator are up to the code that fills and reads them; "1,5" and "1.50" are both stored
    ''' unchanged.
    ''' </summary>
    Private S_QUANT As String
    Private S_VALORUN As String
    Private S_VALORTOTAL As String
    Private S_BASE_ICMS As String
    Private S_VALOR_ICMS As String
    Private S_BASE_ICMS_ST As String
    Private S_VALOR_ICMS_ST As String
    Private S_VALOR_IPI As String
    ''' <summary>
    ''' The field order differs from the property order below (IPI rate before ICMS rate here,
    ''' DALIQUOTAICMS before DALIQUOTAIPI there), so match each property to its field by its setter,
    ''' not by position.
    ''' </summary>
    Private S_ALIQUOTA_IPI  As String
    Private S_ALIQUOTA_ICMS As String
    Private S_LINHA1 As String
    Private S_LINHA2  As String
    Private S_LINHA3  As String
    Private S_LINHA4  As String
    Private S_Origem As String
    Private S_DESCONTO As String


    ''' <summary>
    ''' DESCONTO, CODEBARRA and GENERO lack the D prefix the other properties carry; renaming any of
    ''' them changes the public interface of the class.
    ''' </summary>
    Public Property DESCONTO() As String
        Get
            Return S_DESCONTO
        End Get
        Set(ByVal Value As String)
            S_DESCONTO = Value
        End Set
    End Property

    Public Property DOrigem() As String
        Get
            Return S_Origem
        End Get
        Set(ByVal Value As String)
            S_Origem = Value
        End Set
    End Property


    Public Property DCodigoProd() As String
        Get
            Return S_CODPROD
        End Get
        Set(ByVal Value As String)
            S_CODPROD = Value
        End Set
    End Property


    Public Property DDescricao() As String
        Get
            Return S_DESCRICAO
        End Get
        Set(ByVal Value As String)
            S_DESCRICAO = Value
        End Set
    End Property

    Public Property DNCM() As String
        Get
            Return S_NCM
        End Get
        Set(ByVal Value As String)
            S_NCM = Value
        End Set
    End Property

    Public Property DCST() As String
        Get
            Return S_CST
        End Get
        Set(ByVal Value As String)
            S_CST = Value
        End Set
    End Property

    Public Property CODEBARRA() As String
        Get
            Return S_CODE_BARRA
        End Get
        Set(ByVal Value As String)
            S_CODE_BARRA = Value
        End Set
    End Property

    Public Property GENERO() As String
        Get
            Return S_GENERO
        End Get
        Set(ByVal Value As String)
            S_GENERO = Value
        End Set
    End Property
    Public Property DCFOP() As String
        Get
            Return S_CFOP
        End Get
        Set(ByVal Value As String)
            S_CFOP = Value
        End Set
    End Property

    Public Property DUNID() As String
        Get
            Return S_UNID
        End Get
        Set(ByVal Value As String)
            S_UNID = Value
        End Set
    End Property

    Public Property DQT() As String
        Get
            Return S_QUANT
        End Get
        Set(ByVal Value As String)
            S_QUANT = Value
        End Set
    End Property

    Public Property DVALORUNI() As String
        Get
            Return S_VALORUN
        End Get
        Set(ByVal Value As String)
            S_VALORUN = Value
        End Set
    End Property

    ''' <summary>
    ''' Any text is accepted; this class never compares it with DQT times DVALORUNI.
    ''' </summary>
    Public Property DVALORTOTAL() As String
        Get
            Return S_VALORTOTAL
        End Get
        Set(ByVal Value As String)
            S_VALORTOTAL = Value
        End Set
    End Property

    Public Property DBCALC_ICMS() As String
        Get
            Return S_BASE_ICMS
        End Get
        Set(ByVal Value As String)
            S_BASE_ICMS = Value
        End Set
    End Property

    Public Property DVALORICMS() As String
        Get
            Return S_VALOR_ICMS
        End Get
        Set(ByVal Value As String)
            S_VALOR_ICMS = Value
        End Set
    End Property

    Public Property DBCALC_ICMS_ST() As String
        Get
            Return S_BASE_ICMS_ST
        End Get
        Set(ByVal Value As String)
            S_BASE_ICMS_ST = Value
        End Set
    End Property

    Public Property DVALORICMS_ST() As String
        Get
            Return S_VALOR_ICMS_ST
        End Get
        Set(ByVal Value As String)
            S_VALOR_ICMS_ST = Value
        End Set
    End Property

    Public Property DVALORIPI() As String
        Get
            Return S_VALOR_IPI
        End Get
        Set(ByVal Value As String)
            S_VALOR_IPI = Value
        End Set
    End Property

    Public Property DALIQUOTAICMS() As String
        Get
            Return S_ALIQUOTA_ICMS
        End Get
        Set(ByVal Value As String)
            S_ALIQUOTA_ICMS = Value
        End Set
    End Property

    Public Property DALIQUOTAIPI() As String
        Get
            Return S_ALIQUOTA_IPI
        End Get
        Set(ByVal Value As String)
            S_ALIQUOTA_IPI = Value
        End Set
    End Property

    Public Property DLINHA1() As String
        Get
            Return S_LINHA1
        End Get
        Set(ByVal Value As String)
            S_LINHA1 = Value
        End Set
    End Property

    Public Property DLINHA2() As String
        Get
            Return S_LINHA2
        End Get
        Set(ByVal Value As String)
            S_LINHA2 = Value
        End Set
    End Property

    Public Property DLINHA3() As String
        Get
            Return S_LINHA3
        End Get
        Set(ByVal Value As String)
            S_LINHA3 = Value
        End Set
    End Property

    Public Property DLINHA4() As String
        Get
            Return S_LINHA4
        End Get
        Set(ByVal Value As String)
            S_LINHA4 = Value
        End Set
    End Property

End Class


''' <summary>
''' Same straight-through shape as ProdutoDanfe: three String fields with no checks, all Nothing
''' until set.
''' </summary>
Public Class Duplicata
    Private _nDup As String
    Private _dVenc  As String
    Private _vDup    As String

    Public Property nDup() As String
        Get
            Return _nDup
        End Get
        Set(ByVal value As String)
            _nDup = value
        End Set
    End Property

    ''' <summary>
    ''' The due date is held as text and never parsed here, so sorting instalments by dVenc compares
    ''' strings, not dates.
    ''' </summary>
    Public Property dVenc() As String
        Get
            Return _dVenc
        End Get
        Set(ByVal value As String)
            _dVenc = value
        End Set
    End Property

    Public Property vDup() As String
        Get
            Return _vDup
        End Get
        Set(ByVal value As String)
            _vDup = value
        End Set
    End Property
End Class
