' Holds three text values, cStat, xMotivo and ArqXml, each stored in a private field and returned
' unchanged by its public property, and ComClass exposes them to COM clients. No field has a
' default, so each property returns Nothing until set.
Imports System.Runtime.InteropServices
<ComClass()> _
Public Class TELVARIX_RETORNOGENERICO
#Region "Variaveis Locais"
    Private _cStat As String
    Private _xMotivo As String
    Private _ArqXml As String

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
