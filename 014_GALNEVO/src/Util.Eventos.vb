''' <summary>
''' The part of Util that hands on to the event classes (TELVARIX_CCe.vb).
''' </summary>
Partial Public Module Util

    ''' <summary>
    ''' Builds the procEventoNFe of an event and its protocol (see TELVARIX_CCe_CriaXMLAprovado).
    ''' </summary>
    Public Function CriarXmlAutorizado(ByVal strArqNFe As String, ByVal strProtNfe As String,
                                       ByVal GravarImpressao As String, ByVal sChaveNFe As String) As Boolean
        Return New TELVARIX_CCe_CriaXMLAprovado().CriarXmlAutorizado(strArqNFe, strProtNfe, GravarImpressao, sChaveNFe)
    End Function

End Module
