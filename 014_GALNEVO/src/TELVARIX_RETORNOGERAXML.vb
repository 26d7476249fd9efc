' Holds four text values and one Boolean, each in a private field behind a plain public property,
' and exposes them to COM clients via ComClass. Defaults differ: cStat starts as "99999" and
' Validado as False, while xMotivo, ChaveNFe and Funcao start as Nothing.
Imports System.Runtime.InteropServices
<ComClass()> _
Public Class TELVARIX_RETORNOGERAXML
#Region "Variaveis Locais"
    ''' <summary>
    ''' Until a caller assigns cStat, reading it returns "99999". A reader therefore cannot tell an
    ''' unassigned object from one explicitly given that value.
    ''' </summary>
    Private _cStat As String = "99999"
    Private _xMotivo As String
    Private _Validado As Boolean
    Private _ChaveNFe As String
    Private _Funcao As String
#End Region
#Region "Construtores e Destrutores"
    Public Sub New()
        MyBase.New()

    End Sub
#End Region
#Region "Propriedades Publicas"
    Public Property cStat() As String
        Get
            Return _cStat
        End Get
        Set(ByVal value As String)
            _cStat = value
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
    Public Property Validado() As Boolean
        Get
            Return _Validado
        End Get
        Set(ByVal value As Boolean)
            _Validado = value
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
    Public Property Funcao() As String
        Get
            Return _Funcao
        End Get
        Set(ByVal value As String)
            _Funcao = value
        End Set
    End Property
#End Region
End Class
