' Holds fourteen text values in private fields, each behind a same-named public property that
' stores and returns its argument unchanged. ComClass exposes the class to COM clients, which
' create it with the parameterless constructor and then set or read properties in any order. Only
' _cStat, _dhRecbto and _xMotivo start as empty strings; all other fields return Nothing until
' assigned. Paired fields such as nNFIni and nNFFin are independent, with no check on how one
' relates to the other.
Imports System.Runtime.InteropServices
<ComClass()> _
Public Class TELVARIX_RETORNOINUTILIZA
#Region "Variaveis Locais"
    Private _cUF As String
    Private _ID As String
    Private _tpAmb As String
    Private _verAplic As String
    ''' <summary>
    ''' Empty-string defaults apply only to these three fields. The fields _cUF through _verAplic
    ''' above and _ano through _nProt below start as Nothing.
    ''' </summary>
    Private _cStat As String = ""
    Private _dhRecbto As String = ""
    Private _xMotivo As String = ""
    ''' <summary>
    ''' ano, serie, nNFIni and nNFFin hold text, so padding such as leading zeros is kept exactly as
    ''' set and no numeric parsing occurs.
    ''' </summary>
    Private _ano As String
    Private _CNPJ As String
    Private _modelo As String
    Private _serie As String
    Private _nNFIni As String
    Private _nNFFin As String
    Private _nProt As String
#End Region
#Region "Construtores e Destrutores"
    ''' <summary>
    ''' Parameterless constructor required for COM activation; it does no work beyond the base
    ''' constructor.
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
    Public Property ano() As String
        Get
            Return _ano
        End Get
        Set(ByVal value As String)
            _ano = value
        End Set
    End Property
    Public Property CNPJ() As String
        Get
            Return _CNPJ
        End Get
        Set(ByVal value As String)
            _CNPJ = value
        End Set
    End Property
    Public Property modelo() As String
        Get
            Return _modelo
        End Get
        Set(ByVal value As String)
            _modelo = value
        End Set
    End Property
    Public Property serie() As String
        Get
            Return _serie
        End Get
        Set(ByVal value As String)
            _serie = value
        End Set
    End Property
    Public Property nNFIni() As String
        Get
            Return _nNFIni
        End Get
        Set(ByVal value As String)
            _nNFIni = value
        End Set
    End Property
    Public Property nNFFin() As String
        Get
            Return _nNFFin
        End Get
        Set(ByVal value As String)
            _nNFFin = value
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
#End Region
End Class
