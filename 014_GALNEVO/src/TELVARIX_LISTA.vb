' Keeps four separate ArrayLists that live as long as the instance. The read-only properties only
' prevent a list from being replaced, not its contents from changing, so callers add and remove
' items in place.
Imports System.Collections

Friend Class TELVARIX_LISTA

    Dim ecf As ArrayList
    Dim NFe As ArrayList
    Dim NFeprodutor As ArrayList
    Private _obterXml As ArrayList

    ''' <summary>
    ''' Every list starts empty and is never Nothing.
    ''' </summary>
    Public Sub New()
        NFe = New ArrayList
        ecf = New ArrayList
        _obterXml = New ArrayList
        NFeprodutor = New ArrayList
    End Sub


    Public ReadOnly Property RefECF() As ArrayList
        Get
            RefECF = ecf
        End Get
    End Property


    Public ReadOnly Property RefNFe() As ArrayList
        Get
            RefNFe = NFe
        End Get
    End Property

    Public ReadOnly Property ObterXml As ArrayList
        Get
            Return _obterXml
        End Get
    End Property

    Public ReadOnly Property RefProdutor As ArrayList
        Get
            RefProdutor = NFeprodutor
        End Get
    End Property

End Class
