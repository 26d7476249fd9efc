namespace WebServiceNFe.Dominio.Enum
{
    /// <summary>
    /// Último evento do destinatário gravado em ManifestoNFe.UltimoEventoCodigo; 0 = nenhum evento.
    /// </summary>
    public enum ETipoEvento
    {
        CienciaDaOperacaoPeloDestinatario = 1,
        ConfirmacaoDeOperacaoPeloDestinatario,
        DesconhecimentoDaOpracaoPeloDestinatario,
        OperacaoNaoRealizada
    }
}
