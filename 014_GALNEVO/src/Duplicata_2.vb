''' <summary>
''' Carries three string values, nDup, dVenc and vDup, with no parsing or checks.
''' </summary>
Public Class Duplicata_2
    Public Property nDup As String
    Public Property dVenc As String
    Public Property vDup As String
End Class
