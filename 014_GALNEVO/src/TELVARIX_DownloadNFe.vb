''' <summary>
''' An empty class that only hides itself from COM.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class TELVARIX_DownloadNFe

End Class
