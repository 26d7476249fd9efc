''' <summary>
''' Fuel data of the current item (the comb group): set by TELVARIX_GERAXML's fuel call, written and
''' cleared with the item.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class TELVARIX_COMBUSTIVEL
    Public Property cProdANP As String = ""
    Public Property pMixGN As String = ""
    Public Property CODIF As String = ""
    Public Property qTemp As String = ""
    Public Property UFCons As String = ""
    Public Property qBCProd As String = ""
    Public Property vAliqProd As String = ""
    Public Property vCIDE As String = ""
End Class
