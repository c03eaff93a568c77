namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.DPOSConfig
{
    /// <summary>
    /// Tipo de controle do "desfazimento".
    /// Automático: toda transação já originará um desfazimento para a QuasaZo, sem chamar o FinalizaTransacao pela aplicacao, o aconteceria mesmo assim pois, a quasazo iria pedir o desfazimento.
    /// Explicio: transações que não terão Finalizadas pela aplicação encaminharão um desfazimento para QuasaZo automáticamente.
    /// </summary>
    public enum ModoDesfazimento
    {
        /// <summary>
        /// Automático: toda transação já originará um desfazimento para a QuasaZo, sem chamar o FinalizaTransacao pela aplicacao, o aconteceria mesmo assim pois, a quasazo iria pedir o desfazimento.
        /// </summary>
        Automatico = 0,

        /// <summary>
        /// Explicito: transações que não terão Finalizadas pela aplicação encaminharão um desfazimento para QuasaZo automáticamente.
        /// </summary>
        Explicito = 1
    }
}
