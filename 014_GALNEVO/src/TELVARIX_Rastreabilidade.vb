''' <summary>
''' Lot traceability data for one product item; every value is kept as a string, so no format is
''' checked here.
''' </summary>
Public Class TELVARIX_Rastreabilidade
    'Numeração do lote de fabricação do produto
    Public Property nLote As String
    'Quantidade de itens de produto no lote, conforme nota fiscal.
    Public Property qLote As String
    'Data de Fabricação
    Public Property dFab As String
    'Data de Validade
    Public Property dVal As String


    Public Property cAgreg As String

End Class
