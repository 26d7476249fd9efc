''' <summary>
''' Reply of a receipt query (retConsReci): the lot's values, then its protocol's (chNFe holds the
''' document key, cMsg the lot's xMotivo); filled by MDFe_Util.RetornoReciboMDFe.
''' </summary>
<ComClass()>
Public Class TELVARIX_RETORNORETRECEPCAO
    Public Property tpAmb As String = ""
    Public Property verAplic As String = ""
    Public Property nRec As String = ""
    Public Property cStat As String = ""
    Public Property cMsg As String = ""
    Public Property xMotivo As String = ""
    Public Property cUF As String = ""
    Public Property chNFe As String = ""
    Public Property dhRecbto As String = ""
    Public Property nProt As String = ""
    Public Property ArqXml As String = ""
End Class
