''' <summary>
''' Holds one item's values as strings, each public property reading and writing exactly one private
''' field with no conversion, validation or default beyond Nothing. Callers fill an instance
''' property by property and read it back later. No property is linked to another, so totals and tax
''' values are never derived here from quantities or rates.
''' </summary>
Public Class ProdutoDanfe_2
#Region "Atributos"
    ''' <summary>
    ''' Twenty-three backing fields share one String declaration, one per property, and each starts
    ''' as Nothing, so a property read before assignment returns Nothing rather than an empty
    ''' string.
    ''' </summary>
    Private S_CODPROD, S_CODE_BARRA, S_GENERO, S_DESCRICAO, S_NCM, S_CST, S_CFOP, S_UNID, S_QUANT, S_VALORUN, S_VALORTOTAL, S_BASE_ICMS, S_VALOR_ICMS, S_BASE_ICMS_ST, S_VALOR_ICMS_ST, S_VALOR_IPI, S_ALIQUOTA_IPI, S_ALIQUOTA_ICMS, S_LINHA1, S_LINHA2, S_LINHA3, S_LINHA4, S_Origem As String
#End Region
    ''' <summary>
    ''' Backed by S_Origem; the stored text comes back exactly as set, surrounding spaces included.
    ''' </summary>
    Public Property DOrigem() As String
        Get
            Return S_Origem
        End Get
        Set(ByVal value As String)
            S_Origem = value
        End Set
    End Property
    Public Property DCodigoProd() As String
        Get
            Return S_CODPROD
        End Get
        Set(ByVal value As String)
            S_CODPROD = value
        End Set
    End Property
    Public Property DDescricao() As String
        Get
            Return S_DESCRICAO
        End Get
        Set(ByVal value As String)
            S_DESCRICAO = value
        End Set
    End Property
    Public Property DNCM() As String
        Get
            Return S_NCM
        End Get
        Set(ByVal value As String)
            S_NCM = value
        End Set
    End Property
    Public Property DCST() As String
        Get
            Return S_CST
        End Get
        Set(ByVal value As String)
            S_CST = value
        End Set
    End Property
    ''' <summary>
    ''' CODEBARRA and GENERO lack the D prefix the other properties use, so anything that binds by
    ''' property name must use these exact spellings.
    ''' </summary>
    Public Property CODEBARRA() As String
        Get
            Return S_CODE_BARRA
        End Get
        Set(ByVal value As String)
            S_CODE_BARRA = value
        End Set
    End Property

    Public Property GENERO() As String
        Get
            Return S_GENERO
        End Get
        Set(ByVal value As String)
            S_GENERO = value
        End Set
    End Property
    Public Property DCFOP() As String
        Get
            Return S_CFOP
        End Get
        Set(ByVal value As String)
            S_CFOP = value
        End Set
    End Property
    Public Property DUNID() As String
        Get
            Return S_UNID
        End Get
        Set(ByVal value As String)
            S_UNID = value
        End Set
    End Property
    ''' <summary>
    ''' DQT keeps S_QUANT as text, so the decimal separator and digit formatting are whatever the
    ''' caller supplied, and parsing it back is up to the reader.
    ''' </summary>
    Public Property DQT() As String
        Get
            Return S_QUANT
        End Get
        Set(ByVal value As String)
            S_QUANT = value
        End Set
    End Property
    Public Property DVALORUNI() As String
        Get
            Return S_VALORUN
        End Get
        Set(ByVal value As String)
            S_VALORUN = value
        End Set
    End Property
    ''' <summary>
    ''' DVALORTOTAL is stored on its own; setting DQT or DVALORUNI never updates it, so the caller
    ''' keeps the three consistent.
    ''' </summary>
    Public Property DVALORTOTAL() As String
        Get
            Return S_VALORTOTAL
        End Get
        Set(ByVal value As String)
            S_VALORTOTAL = value
        End Set
    End Property

    ''' <summary>
    ''' The ICMS base and value and their ST counterparts are four separate fields, none computed
    ''' from another or from the rates.
    ''' </summary>
    Public Property DBCALC_ICMS() As String
        Get
            Return S_BASE_ICMS

        End Get
        Set(ByVal value As String)
            S_BASE_ICMS = value
        End Set
    End Property
    Public Property DVALORICMS() As String
        Get
            Return S_VALOR_ICMS
        End Get
        Set(ByVal value As String)
            S_VALOR_ICMS = value
        End Set
    End Property
    Public Property DBCALC_ICMS_ST() As String
        Get
            Return S_BASE_ICMS_ST
        End Get
        Set(ByVal value As String)
            S_BASE_ICMS_ST = value
        End Set
    End Property
    Public Property DVALORICMS_ST() As String
        Get
            Return S_VALOR_ICMS_ST
        End Get
        Set(ByVal value As String)
            S_VALOR_ICMS_ST = value
        End Set
    End Property

    Public Property DVALORIPI() As String
        Get
            Return S_VALOR_IPI
        End Get
        Set(ByVal value As String)
            S_VALOR_IPI = value
        End Set
    End Property

    ''' <summary>
    ''' DALIQUOTAICMS maps to S_ALIQUOTA_ICMS and DALIQUOTAIPI to S_ALIQUOTA_IPI, although the two
    ''' fields are declared in the opposite order.
    ''' </summary>
    Public Property DALIQUOTAICMS() As String
        Get
            Return S_ALIQUOTA_ICMS
        End Get
        Set(ByVal value As String)
            S_ALIQUOTA_ICMS = value
        End Set
    End Property
    Public Property DALIQUOTAIPI() As String
        Get
            Return S_ALIQUOTA_IPI
        End Get
        Set(ByVal value As String)
            S_ALIQUOTA_IPI = value
        End Set
    End Property

    ''' <summary>
    ''' DLINHA1 through DLINHA4 each hold one independent string; nothing here splits text across
    ''' them or joins it.
    ''' </summary>
    Public Property DLINHA1() As String

        Get
            Return S_LINHA1
        End Get
        Set(ByVal value As String)
            S_LINHA1 = value
        End Set
    End Property
    Public Property DLINHA2() As String

        Get
            Return S_LINHA2
        End Get
        Set(ByVal value As String)
            S_LINHA2 = value
        End Set
    End Property
    Public Property DLINHA3() As String

        Get
            Return S_LINHA3
        End Get
        Set(ByVal value As String)
            S_LINHA3 = value
        End Set
    End Property
    Public Property DLINHA4() As String

        Get
            Return S_LINHA4
        End Get
        Set(ByVal value As String)
            S_LINHA4 = value
        End Set
    End Property

End Class
