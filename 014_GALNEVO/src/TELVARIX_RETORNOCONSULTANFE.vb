' Keeps ten text values in private fields. Each value has a public property of the same name that
' stores and returns it unchanged, with no parsing, trimming or validation. The ComClass attribute
' makes the class and its public members visible to COM clients. Those clients create an instance
' through the parameterless constructor and then set or read properties in any order. Instances
' share no state with one another.
Imports System.Runtime.InteropServices
<ComClass()> _
Public Class TELVARIX_RETORNOCONSULTANFE
#Region "Variaveis Locais"
    ''' <summary>
    ''' This field and the next two start as empty strings, as do _cStat, _dhRecbto and _xMotivo, so
    ''' their properties return "" until assigned. _cUF, _ID, _tpAmb and _verAplic have no
    ''' initializer and return Nothing until set.
    ''' </summary>
    Private _nProt As String = ""
    Private _ChaveNFe As String = ""
    Private _DataConsulta As String = ""
    Private _cUF As String
    Private _ID As String
    Private _tpAmb As String
    Private _verAplic As String
    Private _cStat As String = ""
    Private _dhRecbto As String = ""
    Private _xMotivo As String = ""

#End Region
#Region "Construtores e Destrutores"
    ''' <summary>
    ''' COM clients need a public parameterless constructor to create the object. This one leaves
    ''' every field at its declared default.
    ''' </summary>
    Public Sub New()
        MyBase.New()

    End Sub
#End Region
#Region "Propriedades Publicas"
    Public Property nProt() As String
        Get
            Return _nProt
        End Get
        Set(ByVal value As String)
            ' The setters accept Nothing and store it as is, so a later read returns Nothing even
            ' for a field that started empty.
            _nProt = value
        End Set
    End Property
    Public Property ChaveNFe() As String
        Get
            Return _ChaveNFe
        End Get
        Set(ByVal value As String)
            _ChaveNFe = value
        End Set
    End Property
    Public Property DataConsulta() As String
        Get
            Return _DataConsulta
        End Get
        Set(ByVal value As String)
            _DataConsulta = value
        End Set
    End Property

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
#End Region
End Class
