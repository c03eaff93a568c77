namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes
{
    /// <summary>
    /// Tipos de log das operações
    /// </summary>
    public enum TipoLog
    {
        /// <summary>
        /// Padrão
        /// </summary>
        Default = 0,

        /// <summary>
        /// Acúmulo de pontos
        /// </summary>
        AcumuloPontos = 1,

        /// <summary>
        /// Cancelamento
        /// </summary>
        Cancelamento = 2,

        /// <summary>
        /// Cartão Crediário
        /// </summary>
        CartaoCrediario = 3,

        /// <summary>
        /// Cartão de Crédito
        /// </summary>
        CartaoCredito = 4,

        /// <summary>
        /// Cartão de Débito
        /// </summary>
        CartaoDebito = 5,

        /// <summary>
        /// Inicialização e finalização
        /// </summary>
        InicializacaoFinalizacao = 6,

        /// <summary>
        /// Reinicialização
        /// </summary>
        Reinicializacao = 7,

        /// <summary>
        /// Cartão Voucher
        /// </summary>
        CartaoVoucher = 8
    }
}
