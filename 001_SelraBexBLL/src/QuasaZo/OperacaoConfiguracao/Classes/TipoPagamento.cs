using System.ComponentModel;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes
{
    /// <summary>
    /// Representa os tipos de pagamento
    /// Obs.: Sincronizar com Array pagamentos em Configurar()
    /// </summary>
    public enum TipoPagamento
    {
        /// <summary>
        /// Débito
        /// </summary>
        [Description("Débito")]
        Debito = 0,

        /// <summary>
        /// Crédito
        /// </summary>
        [Description("Crédito")]
        Credito = 1,

        /// <summary>
        /// Crediário
        /// </summary>
        [Description("Crediário")]
        Crediario = 2,

        /// <summary>
        /// Voucher
        /// </summary>
        [Description("Voucher")]
        Voucher = 3,

        /// <summary>
        /// Desconhecido
        /// </summary>
        [Description("Desconhecido")]
        Desconhecido = 9999
    }
}
