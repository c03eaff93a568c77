namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.StateMachine
{
    /// <summary>
    /// Enum com a lista de chamadas a QuasaZo, Metodos publicos da classe principal OCX
    /// </summary>
    public enum ChamadaQuasaZo
    {
        /// <summary>
        /// Chamada vai do worker_DoWork -> InicializarTEF
        /// </summary>
        Configura,

        /// <summary>
        /// Chamada vem de "AdicionarPagamentoCartao" (Aplicacao -> Camada TEF) 
        /// </summary>
        EfetuaPagamento,

        /// <summary>
        /// Obtém o texto do comprovante impresso para os estabelecimentos (Via redução)
        /// </summary>
        CapturaTextoComprovante,

        /// <summary>
        /// Finaliza transação do cartão (só  para transações aprovadas)
        /// </summary>
        FinalizaTransacao,

        /// <summary>
        /// Funções Administrativas (Simula Crediário, Resgate Prêmio Cielo, Cancela Pagamento, Reimpressão Cupom)
        /// </summary>
        FuncoesAdministrativas
    }
}
