namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.StateMachine
{
    /// <summary>
    /// Indica em que local da PDV foi feita a chamada para Camada Pagamento OCX
    /// </summary>
    public enum LocalChamada
    {
        /// <summary>
        /// TefBll
        /// worker_DoWork -> InicializarTEF
        /// </summary>
        worker_DoWork_InicializarTEF,

        /// <summary>
        /// TefBLL de Pagamento
        /// AdicionarPagamentoCartao
        /// </summary>
        AdicionarPagamentoCartao,

        /// <summary>
        /// TefBll
        /// realizaPagamentoCartao
        /// </summary>
        RealizarPagamentoCartao,

        /// <summary>
        /// TefBll
        /// imprimirCupomVinculadoTEF
        /// </summary>
        ImprimirCupomVinculadoTEF,

        /// <summary>
        /// TefBll
        /// finalizarVenda
        /// </summary>
        FinalizarVenda,

        /// <summary>
        /// TefBll
        /// finalizarAntecipacaoFinanceira
        /// </summary>
        FinalizarAntecipacaoFinanceira,

        /// <summary>
        /// TefBll
        /// confirmarPagamento
        /// </summary>
        ConfimarPagamento,

        /// <summary>
        /// Aplicacao ch
        /// botaoCancelarVenda_Click ou fbtnCancelaVenda_Click
        /// </summary>
        CancelarVenda,

        /// <summary>
        /// TefBll 
        /// removerFormaPagamento
        /// </summary>
        RemoverFormaPagamento,
        
        /// <summary>
        /// Limpeza dos objetos
        /// </summary>
        CleanObjects,

        /// <summary>
        /// Clique do botão "Cancelar Venda"
        /// </summary>
        botaoCancelarVenda_Click,

        /// <summary>
        /// Configura QUASAZO -> Perfil Venda
        /// </summary>
        MostrarTelaVenda,

        /// <summary>
        /// Configura QUASAZO -> Menu Fiscal
        /// Metodo: ConfiguraQuasaZoMenus()
        /// </summary>
        MostrarMenuFiscal,

        /// <summary>
        /// Configura QUASAZO -> Menu Gerencial
        /// Metodo: ConfiguraQuasaZoMenus()
        /// </summary>
        MostrarMenuGerencial,

        /// <summary>
        /// Tratamento de queda de energia
        /// Metodo ProcessarQuedaDeEnergia()
        /// </summary>
        ProcessarQuedaDeEnergia,

        /// <summary>
        /// Aplicação de terceiros
        /// Metodo interno chamado por FinalizarServicoTerceiro 
        /// </summary>
        FinalizarServicoTerceiro,

        /// <summary>
        /// Início da aplicação (inicialização do TEF): o mesmo local que worker_DoWork_InicializarTEF
        /// </summary>
        Inicio = worker_DoWork_InicializarTEF,

        /// <summary>
        /// Inicialização do TEF a partir do arquivo INI: o mesmo local que worker_DoWork_InicializarTEF
        /// </summary>
        ARQUIVO_INI = worker_DoWork_InicializarTEF,

        /// <summary>
        /// Tratamento de queda de energia: o mesmo local que ProcessarQuedaDeEnergia
        /// </summary>
        QUEDAENERGIA = ProcessarQuedaDeEnergia,

        /// <summary>
        /// Pagamento com cartão: o mesmo local que RealizarPagamentoCartao
        /// </summary>
        PAGAMENTO = RealizarPagamentoCartao,

        /// <summary>
        /// Confirmação do pagamento: o mesmo local que ConfimarPagamento
        /// </summary>
        CONFIRMA = ConfimarPagamento
    }
}
