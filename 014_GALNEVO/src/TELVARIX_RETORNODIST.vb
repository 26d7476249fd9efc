' Holds twelve text values, Evento through CNPJ, each in a private field read and written through
' a matching public property that passes the value through unchanged. ComClass exposes the class
' and its properties to COM clients, which build an instance with the parameterless constructor
' and fill or read fields in any order. No field has an initializer, so every property returns
' Nothing until it is set. Values such as vNF or dhEmi stay as text and are never converted here.
Imports System.Runtime.InteropServices
<ComClass()> _
Public Class TELVARIX_RETORNODIST
#Region "Variaveis Locais"
    ''' <summary>
    ''' None of these fields has a default, unlike the empty-string defaults in the sibling classes.
    ''' Callers that read before writing must therefore handle Nothing.
    ''' </summary>
    Private _Evento As String
    Private _cSitNFe As String
    Private _nProt As String
    Private _dhRecbto As String
    Private _digVal As String
    Private _vNF As String
    Private _tpNF As String
    Private _dhEmi As String
    Private _IE As String
    Private _xNome As String
    Private _chNFe As String
    Private _CNPJ As String



#End Region
#Region "Construtores e Destrutores"
    ''' <summary>
    ''' Public parameterless constructor needed for COM creation; it does no setup beyond the base
    ''' Object constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
#End Region
#Region "Propriedades Publicas"

    Public Property Evento() As String
        Get
            Return _Evento
        End Get
        Set(ByVal value As String)
            _Evento = value
        End Set
    End Property
    Public Property cSitNFe() As String
        Get
            Return _cSitNFe
        End Get
        Set(ByVal value As String)
            _cSitNFe = value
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
    Public Property dhRecbto() As String
        Get
            Return _dhRecbto
        End Get
        Set(ByVal value As String)
            _dhRecbto = value
        End Set
    End Property

    Public Property digVal() As String
        Get
            Return _digVal
        End Get
        Set(ByVal value As String)
            _digVal = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as text, so any number format is whatever the caller supplied, and no conversion or
    ''' range check happens on set or get.
    ''' </summary>
    Public Property vNF() As String
        Get
            Return _vNF
        End Get
        Set(ByVal value As String)
            _vNF = value
        End Set
    End Property
    Public Property tpNF() As String
        Get
            Return _tpNF
        End Get
        Set(ByVal value As String)
            _tpNF = value
        End Set
    End Property

    Public Property dhEmi() As String
        Get
            Return _dhEmi
        End Get
        Set(ByVal value As String)
            _dhEmi = value
        End Set
    End Property

    Public Property IE() As String
        Get
            Return _IE
        End Get
        Set(ByVal value As String)
            _IE = value
        End Set
    End Property

    Public Property xNome() As String
        Get
            Return _xNome
        End Get
        Set(ByVal value As String)
            _xNome = value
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
    Public Property CNPJ() As String
        Get
            Return _CNPJ
        End Get
        Set(ByVal value As String)
            _CNPJ = value
        End Set
    End Property
   

#End Region
End Class
