' Holds sixteen text values in private fields, each exposed through a same-named public property
' that returns exactly what was last assigned. ComClass makes the class creatable from COM clients
' through the parameterless constructor and makes its properties reachable from them. Defaults
' fall into two groups: _cStat, _dhRecbto and _xMotivo start as empty strings, while the rest
' start as Nothing. No method reads or combines fields, so nothing ties chNFe, nProt and
' ChaveEvento together, and keeping them consistent is up to whoever fills the object.
Imports System.Runtime.InteropServices
<ComClass()> _
Public Class TELVARIX_RETORNOEVENTO
#Region "Variaveis Locais"
    Private _cUF As String
    Private _ID As String
    Private _tpAmb As String
    Private _verAplic As String
    ''' <summary>
    ''' These three fields start empty, so their getters return "" before any assignment. Every
    ''' other field in the class returns Nothing until set.
    ''' </summary>
    Private _cStat As String = ""
    Private _dhRecbto As String = ""
    Private _xMotivo As String = ""
    ''' <summary>
    ''' From here on the fields have no initializer, so a caller reading one before it is assigned
    ''' receives Nothing.
    ''' </summary>
    Private _tpEvento As String
    Private _xEvento As String
    ''' <summary>
    ''' nSeqEvento is kept as text, so leading zeros or other formatting set by the caller survive
    ''' unchanged and no numeric range is enforced.
    ''' </summary>
    Private _nSeqEvento As String
    Private _CNPJDest As String
    Private _emailDest As String
    Private _dhRegEvento As String
    Private _chNFe As String
    Private _nProt As String
    Private _ChaveEvento As String
#End Region
#Region "Construtores e Destrutores"
    ''' <summary>
    ''' Parameterless constructor needed for COM creation; it only calls the base constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
#End Region
#Region "Propriedades Publicas"
    Public Property cUF() As String
        Get
            Return _cUF
        End Get
        Set(ByVal value As String)
            _cUF = value
        End Set
    End Property
    Public Property ID() As String
        Get
            Return _ID
        End Get
        Set(ByVal value As String)
            _ID = value
        End Set
    End Property
    Public Property tpAmb() As String
        Get
            Return _tpAmb
        End Get
        Set(ByVal value As String)
            _tpAmb = value
        End Set
    End Property
    Public Property verAplic() As String
        Get
            Return _verAplic
        End Get
        Set(ByVal value As String)
            _verAplic = value
        End Set
    End Property
    Public Property cStat() As String
        Get
            Return _cStat
        End Get
        Set(ByVal value As String)
            _cStat = value
        End Set
    End Property
    Public Property dhRecbto() As String
        Get
            Return _dhRecbto
        End Get
        Set(ByVal value As String)
            _dhRecbto = value
        End Set
    End Property
    Public Property xMotivo() As String
        Get
            Return _xMotivo
        End Get
        Set(ByVal value As String)
            _xMotivo = value
        End Set
    End Property
    Public Property tpEvento() As String
        Get
            Return _tpEvento
        End Get
        Set(ByVal value As String)
            _tpEvento = value
        End Set
    End Property
    Public Property xEvento() As String
        Get
            Return _xEvento
        End Get
        Set(ByVal value As String)
            _xEvento = value
        End Set
    End Property
    Public Property nSeqEvento() As String
        Get
            Return _nSeqEvento
        End Get
        Set(ByVal value As String)
            _nSeqEvento = value
        End Set
    End Property
    Public Property CNPJDest() As String
        Get
            Return _CNPJDest
        End Get
        Set(ByVal value As String)
            _CNPJDest = value
        End Set
    End Property
    Public Property emailDest() As String
        Get
            Return _emailDest
        End Get
        Set(ByVal value As String)
            _emailDest = value
        End Set
    End Property
    Public Property dhRegEvento() As String
        Get
            Return _dhRegEvento
        End Get
        Set(ByVal value As String)
            _dhRegEvento = value
        End Set
    End Property
    Public Property chNFe() As String
        Get
            Return _chNFe
        End Get
        Set(ByVal value As String)
            _chNFe = value
        End Set
    End Property
    Public Property nProt() As String
        Get
            Return _nProt
        End Get
        Set(ByVal value As String)
            _nProt = value
        End Set
    End Property
    Public Property ChaveEvento() As String
        Get
            Return _ChaveEvento
        End Get
        Set(ByVal value As String)
            _ChaveEvento = value
        End Set
    End Property
#End Region
End Class
