''' <summary>
''' Holds thirteen ArrayLists, each created empty with the object and exposed through a read-only
''' property that returns the same list instance. Callers fill them by calling Add on the returned
''' list, since there is no setter and nothing in the class reassigns a list. The lists accept any
''' object because no element type is checked. The field infUnidCarga is exposed as infoUnCarga, and
''' no list here corresponds to Info_MunDescarga. The class is Friend and hidden from COM, while the
''' holder classes that follow are public string containers with no validation.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class MDFe_Propriedade

    Private infMunCarrega As New System.Collections.ArrayList
    Private infPercurso As New System.Collections.ArrayList
    Private infCTe As New System.Collections.ArrayList
    Private infUnTransp As New System.Collections.ArrayList
    Private infLacUnTransp As New System.Collections.ArrayList
    Private infUnidCarga As New System.Collections.ArrayList
    Private infLacUnCarga As New System.Collections.ArrayList
    Private infProdPeri As New System.Collections.ArrayList
    Private infNFe As New System.Collections.ArrayList
    Private infCIOT As New System.Collections.ArrayList
    Private infDisp As New System.Collections.ArrayList
    Private infContrat As New System.Collections.ArrayList
    Private infCondutor As New System.Collections.ArrayList


#Region "propriedade"

    Public ReadOnly Property infoMunCarrega() As System.Collections.ArrayList
        Get
            Return infMunCarrega

        End Get
    End Property

    Public ReadOnly Property infoPercurso() As System.Collections.ArrayList
        Get
            Return infPercurso

        End Get
    End Property
    Public ReadOnly Property infoCTe() As System.Collections.ArrayList
        Get
            Return infCTe

        End Get
    End Property

    Public ReadOnly Property infoUnTransp() As System.Collections.ArrayList
        Get
            Return infUnTransp

        End Get
    End Property

    Public ReadOnly Property infoLacUnTransp() As System.Collections.ArrayList
        Get
            Return infLacUnTransp

        End Get
    End Property

    Public ReadOnly Property infoUnCarga() As System.Collections.ArrayList
        Get
            Return infUnidCarga

        End Get
    End Property

    Public ReadOnly Property infoLacUnCarga() As System.Collections.ArrayList
        Get
            Return infLacUnCarga

        End Get
    End Property

    Public ReadOnly Property infoProdPeri() As System.Collections.ArrayList
        Get
            Return infProdPeri

        End Get
    End Property

    Public ReadOnly Property infoNFe() As System.Collections.ArrayList
        Get
            Return infNFe

        End Get
    End Property

    Public ReadOnly Property infoCIOT() As System.Collections.ArrayList
        Get
            Return infCIOT

        End Get
    End Property

    Public ReadOnly Property infoDisp() As System.Collections.ArrayList
        Get
            Return infDisp

        End Get
    End Property
    Public ReadOnly Property infoContrat() As System.Collections.ArrayList
        Get
            Return infContrat

        End Get
    End Property

    Public ReadOnly Property infoCondutor() As System.Collections.ArrayList
        Get
            Return infCondutor

        End Get
    End Property

#End Region


End Class
''' <summary>
''' Two strings stored exactly as set. Both start as Nothing, so anything writing them out has to
''' handle an unset value.
''' </summary>
Public Class Info_MunCarrega

    Private _cMunCarrega As String
    Private _xMunCarrega As String

    Public Property cMunCarrega() As String
        Get
            Return _cMunCarrega
        End Get
        Set(value As String)
            _cMunCarrega = value
        End Set
    End Property

    Public Property xMunCarrega() As String
        Get
            Return _xMunCarrega
        End Get
        Set(value As String)
            _xMunCarrega = value
        End Set
    End Property

End Class
''' <summary>
''' dhIniViagem is a plain String. Nothing here parses, formats or checks it as a date-time, so its
''' text form is whatever the caller supplies.
''' </summary>
Public Class Info_Percurso
    Private _UFPer As String
    Private _dhIniViagem As String


    Public Property UFPer() As String

        Get
            Return _UFPer
        End Get
        Set(value As String)

            _UFPer = value
        End Set
    End Property

    Public Property dhIniViagem() As String
        Get
            Return _dhIniViagem
        End Get
        Set(value As String)
            _dhIniViagem = value
        End Set
    End Property

End Class
''' <summary>
''' Same two-string layout as Info_MunCarrega. MDFe_Propriedade keeps no list for this type.
''' </summary>
Public Class Info_MunDescarga

    Private _cMunDescarga As String
    Private _xMunDescarga As String

    Public Property cMunDescarga() As String
        Get
            Return _cMunDescarga
        End Get
        Set(value As String)
            _cMunDescarga = value
        End Set
    End Property

    Public Property xMunDescarga() As String
        Get
            Return _xMunDescarga
        End Get
        Set(value As String)
            _xMunDescarga = value
        End Set
    End Property


End Class
''' <summary>
''' Three free-text fields with no checking. indReentrega is a String, so any flag value is kept
''' unvalidated, and unset fields stay Nothing.
''' </summary>
Public Class Info_CTe

    Private _chCTe As String
    Private _SegCodBarra As String
    Private _indReentrega As String

    Public Property chCTe() As String
        Get
            Return _chCTe
        End Get
        Set(value As String)
            _chCTe = value
        End Set
    End Property

    Public Property SegCodBarra() As String
        Get
            Return _SegCodBarra
        End Get
        Set(value As String)
            _SegCodBarra = value
        End Set
    End Property

    Public Property indReentrega() As String
        Get
            Return _indReentrega
        End Get
        Set(value As String)
            _indReentrega = value
        End Set
    End Property

End Class
''' <summary>
''' Mirrors Info_CTe field for field, with chNFe in place of chCTe. The two classes share no base
''' type, so code handling both must treat them separately.
''' </summary>
Public Class info_NFe
    Private _chNFe As String
    Private _SegCodBarra As String
    Private _indReentrega As String

    Public Property chNFe() As String
        Get
            Return _chNFe
        End Get
        Set(value As String)
            _chNFe = value
        End Set
    End Property

    Public Property SegCodBarra() As String
        Get
            Return _SegCodBarra
        End Get
        Set(value As String)
            _SegCodBarra = value
        End Set
    End Property

    Public Property indReentrega() As String
        Get
            Return _indReentrega
        End Get
        Set(value As String)
            _indReentrega = value
        End Set
    End Property

End Class
''' <summary>
''' qtdRat is a String, so a quantity such as 1.5 is kept as the caller's text, including its
''' decimal separator. No conversion or range check happens here.
''' </summary>
Public Class info_UnidTransp
    Private _tpUnidTransp As String
    Private _idUnidTransp As String
    Private _qtdRat As String

    Public Property tpUnidTransp() As String
        Get
            Return _tpUnidTransp
        End Get
        Set(value As String)
            _tpUnidTransp = value
        End Set
    End Property

    Public Property idUnidTransp() As String
        Get
            Return _idUnidTransp
        End Get
        Set(value As String)
            _idUnidTransp = value
        End Set
    End Property

    Public Property qtdRat() As String
        Get
            Return _qtdRat
        End Get
        Set(value As String)
            _qtdRat = value
        End Set
    End Property
End Class

''' <summary>
''' Holds a single nLacre, so several values need several instances, one per list entry.
''' </summary>
Public Class info_LacUnidTransp

    Private _nLacre As String

    Public Property nLacre() As String
        Get
            Return _nLacre
        End Get
        Set(value As String)
            _nLacre = value
        End Set
    End Property

End Class
''' <summary>
''' Parallels info_UnidTransp with the same three-string layout, and qtdRat is again kept as
''' unconverted text.
''' </summary>
Public Class info_UnidCarga
    Private _tpUnidCarga As String
    Private _idUnidCarga As String
    Private _qtdRat As String

    Public Property tpUnidCarga() As String
        Get
            Return _tpUnidCarga
        End Get
        Set(value As String)
            _tpUnidCarga = value
        End Set
    End Property

    Public Property idUnidCarga() As String
        Get
            Return _idUnidCarga
        End Get
        Set(value As String)
            _idUnidCarga = value
        End Set
    End Property

    Public Property qtdRat() As String
        Get
            Return _qtdRat
        End Get
        Set(value As String)
            _qtdRat = value
        End Set
    End Property
End Class
''' <summary>
''' Same shape as info_LacUnidTransp but a separate type, so an instance of one cannot stand in for
''' the other.
''' </summary>
Public Class info_LacUnidCarga

    Private _nLacre As String

    Public Property nLacre() As String
        Get
            Return _nLacre
        End Get
        Set(value As String)
            _nLacre = value
        End Set
    End Property

End Class
''' <summary>
''' Six strings with no checking. qTotProd and qVolTipo are kept as text, not parsed numbers.
''' </summary>
Public Class info_ProdPeri
    Private _nONU As String
    Private _xNomeAE As String
    Private _xClaRisco As String
    Private _grEmb As String
    Private _qTotProd As String
    Private _qVolTipo As String


    Public Property nONU() As String
        Get
            Return _nONU
        End Get
        Set(value As String)
            _nONU = value
        End Set
    End Property

    Public Property xNomeAE() As String
        Get
            Return _xNomeAE
        End Get
        Set(value As String)
            _xNomeAE = value
        End Set
    End Property

    Public Property xClaRisco() As String
        Get
            Return _xClaRisco
        End Get
        Set(value As String)
            _xClaRisco = value
        End Set
    End Property

    Public Property grEmb() As String
        Get
            Return _grEmb
        End Get
        Set(value As String)
            _grEmb = value
        End Set
    End Property

    Public Property qTotProd() As String
        Get
            Return _qTotProd
        End Get
        Set(value As String)
            _qTotProd = value
        End Set
    End Property

    Public Property qVolTipo() As String
        Get
            Return _qVolTipo
        End Get
        Set(value As String)
            _qVolTipo = value
        End Set
    End Property

End Class
''' <summary>
''' CNPJCPF takes a single string. Nothing here checks its length or strips punctuation.
''' </summary>
Public Class info_CIOT
    Private _CIOT As String
    Private _CNPJCPF As String

    Public Property CIOT() As String
        Get
            Return _CIOT
        End Get
        Set(value As String)
            _CIOT = value
        End Set
    End Property

    Public Property CNPJCPF() As String
        Get
            Return _CNPJCPF
        End Get
        Set(value As String)
            _CNPJCPF = value
        End Set
    End Property
End Class
''' <summary>
''' Four unchecked strings. vValePed stays text, so any amount formatting happens wherever it is
''' read.
''' </summary>
Public Class info_Disp
    Private _CNPJForn As String
    Private _CNPJCPF As String
    Private _nCompra As String
    Private _vValePed As String

    Public Property CNPJForn() As String
        Get
            Return _CNPJForn
        End Get
        Set(value As String)
            _CNPJForn = value
        End Set
    End Property

    Public Property CNPJCPF() As String
        Get
            Return _CNPJCPF
        End Get
        Set(value As String)
            _CNPJCPF = value
        End Set
    End Property

    Public Property nCompra() As String
        Get
            Return _nCompra
        End Get
        Set(value As String)
            _nCompra = value
        End Set
    End Property

    Public Property vValePed() As String
        Get
            Return _vValePed
        End Get
        Set(value As String)
            _vValePed = value
        End Set
    End Property


End Class
''' <summary>
''' Single-field holder whose CNPJCPF stays Nothing until set.
''' </summary>
Public Class info_Contratante
    Private _CNPJCPF As String

    Public Property CNPJCPF() As String
        Get
            Return _CNPJCPF
        End Get
        Set(value As String)
            _CNPJCPF = value
        End Set
    End Property

End Class
''' <summary>
''' xNome and CPF are stored as given, with no trimming or format check.
''' </summary>
Public Class info_Condutor
    Private _xNome As String
    Private _CPF As String

    Public Property xNome() As String
        Get
            Return _xNome
        End Get
        Set(value As String)
            _xNome = value
        End Set
    End Property

    Public Property CPF() As String
        Get
            Return _CPF
        End Get
        Set(value As String)
            _CPF = value
        End Set
    End Property


End Class
