''' <summary>
''' Key and protocol pair that Consulta adds to ListaRegistro per infMDFe element.
''' </summary>
<ComClass()>
Public Class MDFe_RetornoNaoEnc

    Public Property Chave() As String
    Public Property Protocolo() As String

End Class
