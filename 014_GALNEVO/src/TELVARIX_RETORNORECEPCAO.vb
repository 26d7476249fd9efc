' Holds twenty text values in private fields, each exposed by a same-named public property that
' keeps and returns the assigned value unchanged. ComClass makes the class and these properties
' available to COM clients, which create it through the parameterless constructor. The three
' fields with a Duplicidade suffix are stored apart from nRec, nProt and chNFe, so assigning one
' leaves the unsuffixed fields as they were. chNFe and ChaveNFe are likewise separate fields, and
' setting one never updates the other. Only _cStat, _dhRecbto and _xMotivo start as empty strings.
Imports System.Runtime.InteropServices
<ComClass()> _
Public Class TELVARIX_RETORNORECEPCAO
#Region "Variaveis Locais"
    ''' <summary>
    ''' These three fields have no default and return Nothing until assigned. They are independent
    ''' of _nRec, _nProt and _chNFe.
    ''' </summary>
    Private _nRecDuplicidade As String
    Private _nProtDuplicidade As String
    Private _nChaveDuplicidade As String

    ''' <summary>
    ''' _chNFe and _ChaveNFe below are distinct storage, so a caller that fills one and reads the
    ''' other gets Nothing.
    ''' </summary>
    Private _chNFe As String
    Private _xMsg As String
    Private _cMsg As String
    Private _nProt As String
    Private _cUF As String
    Private _ID As String
    Private _tpAmb As String
    Private _verAplic As String
    ''' <summary>
    ''' Only these three fields start as empty strings; every other field in the class starts as
    ''' Nothing.
    ''' </summary>
    Private _cStat As String = ""
    Private _dhRecbto As String = ""
    Private _xMotivo As String = ""
    Private _infRec As String
    Private _nRec As String
    ''' <summary>
    ''' _tMed is text like the rest, so any numeric content is kept exactly as supplied and is not
    ''' parsed.
    ''' </summary>
    Private _tMed As String
    Private _ChaveNFe As String
    ''' <summary>
    ''' ArqXml is a plain String; the class never reads, parses or validates its content.
    ''' </summary>
    Private _ArqXml As String
#End Region
#Region "Construtores e Destrutores"
    ''' <summary>
    ''' Parameterless constructor needed for COM creation; it runs only the base constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()

    End Sub
#End Region
#Region "Propriedades Publicas"

    Public Property nRecDuplicidade() As String
        Get
            Return _nRecDuplicidade
        End Get
        Set(ByVal value As String)
            _nRecDuplicidade = value
        End Set
    End Property
    Public Property nProtDuplicidade() As String
        Get
            Return _nProtDuplicidade
        End Get
        Set(ByVal value As String)
            _nProtDuplicidade = value
        End Set
    End Property
    Public Property nChaveDuplicidade() As String
        Get
            Return _nChaveDuplicidade
        End Get
        Set(ByVal value As String)
            _nChaveDuplicidade = value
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
    Public Property xMsg() As String
        Get
            Return _xMsg
        End Get
        Set(ByVal value As String)
            _xMsg = value
        End Set
    End Property
    Public Property cMsg() As String
        Get
            Return _cMsg
        End Get
        Set(ByVal value As String)
            _cMsg = value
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
    Public Property infRec() As String
        Get
            Return _infRec
        End Get
        Set(ByVal value As String)
            _infRec = value
        End Set
    End Property
    Public Property nRec() As String
        Get
            Return _nRec
        End Get
        Set(ByVal value As String)
            _nRec = value
        End Set
    End Property
    Public Property tMed() As String
        Get
            Return _tMed
        End Get
        Set(ByVal value As String)
            _tMed = value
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
    Public Property ArqXml() As String
        Get
            Return _ArqXml
        End Get
        Set(ByVal value As String)
            _ArqXml = value
        End Set
    End Property
#End Region
End Class
