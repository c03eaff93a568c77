namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes
{
    /// <summary>
    /// Existentes no QuasaZo
    /// </summary>
    public enum TipoOperacaoAdm
    {
        /// <summary>
        /// Simular Crediario
        /// </summary>
        SimulacaoCrediario,

        /// <summary>
        /// Resgata Prêmio Cielo
        /// </summary>
        ResgatePremioCielo,

        /// <summary>
        /// Reimprimir Cupom
        /// </summary>
        ReimpressaoCupom,

        /// <summary>
        /// Cancelar Pagamento
        /// </summary>
        CancelaPagamento,

        /// <summary>
        /// Fecha Janela Operação Administrativa
        /// </summary>
        FechaJanelaOpAdm,

        /// <summary>
        /// Resumo 
        /// </summary>
        ResumoVenda
    }
}
