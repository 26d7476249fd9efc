''' <summary>
''' Reply of a service status query (NF-e or MDF-e) and of the MDF-e not-closed list; filled by
''' Util.RetornoStatus.
''' </summary>
<ComClass()>
Public Class TELVARIX_RETORNOSTATUS
    Public Property tpAmb As String = ""
    Public Property verAplic As String = ""
    Public Property cStat As String = ""
    Public Property xMotivo As String = ""
    Public Property cUF As String = ""
    Public Property dhRecbto As String = ""
    Public Property tMed As String = ""
    Public Property dhRetorno As String = ""
    Public Property xObs As String = ""
End Class
