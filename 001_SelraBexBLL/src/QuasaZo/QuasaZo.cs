using SelraBex.BLL.QuasaZo.OperacaoConfiguracao;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.DPOSConfig;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.DPOSConfig.FuncoesBackground;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.StateMachine;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tabelas;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tracer;
using SelraBex.BLL.QuasaZo.OperacaoFuncoesAdministrativas;
using SelraBex.BLL.QuasaZo.OperacaoFuncoesAdministrativas.Cancelamento;
using SelraBex.BLL.QuasaZo.OperacaoPagamento;
using SelraBex.BLL.Enumeradores;
using SelraBex.BLL.Extension;
using SelraBex.BLL.Parametros;
using SelraBex.BLL.Validadores;
using SelraBex.ViewModel;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows;
using System.Windows.Threading;

namespace SelraBex.BLL.QuasaZo
{
    /// <summary>
    /// Classe diferenciada para a API de comunicação com o QUASAZO.
    /// </summary>
    public class QuasaZo : IDTef
    {

        #region Variáveis auxiliares

        /// <summary>
        /// Referência da DLL externa.
        /// </summary>
        public static QUASAZOProxy QUASAZOProxy = new QUASAZOProxy();

        /// <summary>
        /// Log da operação.
        /// </summary>
        private Logs logOperacao = new Logs(QUASAZOProxy);

        /// <summary>
        /// Lista de pagamentos.
        /// </summary>
        private List<StatusPagamento> listaPagamentos = new List<StatusPagamento>();

        /// <summary>
        /// Obtém e define a lista de pagamentos.
        /// </summary>
        public List<StatusPagamento> ListaPagamentos
        {
            get { return listaPagamentos; }
            set { listaPagamentos = value; }
        }

        /// <summary>
        /// Objeto de pagamento.
        /// </summary>
        private IPagamento _pagamento;

        /// <summary>
        /// Obtém e define o objeto de pagamento.
        /// </summary>
        public IPagamento Pagamento
        {
            get
            {
                return _pagamento;
            }
            set
            {
                _pagamento = value;
            }
        }

        /// <summary>
        /// Objeto do movimento auxiliar deste pagamento.
        /// </summary>
        public MovimentoAuxiliarCartaoTef movAuxiliarTef;

        /// <summary>
        /// Máquina de estado dos eventos de interação com o QUASAZO.
        /// </summary>
        private QuasaZoStateMachine maquinaEstado;

        /// <summary>
        /// Conteúdo da tela do QUASAZO.
        /// </summary>
        private QuasaZoViewModel _perfilQuasaZo;

        /// <summary>
        /// Obtém ou define o conteúdo da tela do QUASAZO.
        /// </summary>
        public QuasaZoViewModel PerfilQuasazo
        {
            get
            {
                // The view model is created on first access, so PerfilQuasazo is never null when it
                // is read.
                if (_perfilQuasaZo == null)
                {
                    _perfilQuasaZo = new QuasaZoViewModel();

                }
                return _perfilQuasaZo;
            }
            set
            {
                _perfilQuasaZo = value;
            }
        }

        private static ResourceDictionary _userControlStyles = null;
        /// <summary>
        /// Resources dos estilos para os user controls.
        /// </summary>
        public static ResourceDictionary UserControlStyles
        {
            get
            {
                // The style dictionary is loaded from the library's own resources on first access
                // and shared by every instance. The check is not synchronized.
                if (_userControlStyles == null)
                {
                    _userControlStyles = new ResourceDictionary
                    {
                        Source = new Uri("/SelraBex;component/Templates/Styles/UserControlStyles.xaml", UriKind.RelativeOrAbsolute)
                    };
                }
                return _userControlStyles;
            }
        }
        
        /// <summary>
        /// Valor do desconto do Cielo Premia.
        /// </summary>
        public decimal ValorDescontoCieloPremia = 0;

        /// <summary>
        /// Valor final do Cielo Premia.
        /// </summary>
        public decimal ValorFinalCieloPremia = 0;

        /// <summary>
        /// Tipo de operação administrativa.
        /// </summary>
        public TipoOperacaoAdm OperacaoAdministrativa;

        /// <summary>
        /// Obtém o log da operação.
        /// </summary>
        public Logs LogOperacao { get { return logOperacao; } }

        /// <summary>
        /// Obtém o comprovante para impressão.
        /// </summary>
        public string Cupom;

        /// <summary>
        /// Obtém o NSU.
        /// </summary>
        public string NSU;
        
        /// <summary>
        /// Obtém a máquina de estados.
        /// </summary>
        public QuasaZoStateMachine MaquinaEstado { get { return maquinaEstado; } }

        /// <summary>
        /// Obtém a versão do DPOS.
        /// </summary>
        public string VersaoDPOS { get; private set; }

        /// <summary>
        /// Objetos com comandos em backgound.
        /// </summary>
        #region Background objects

        /// <summary>
        /// Backgorund comand: DisplayTerminal
        /// </summary>
        private QuasaZoRegPDVDisplayTerminal displayTerminal;

        /// <summary>
        /// Backgorund comand: DisplayErro
        /// </summary>
        private QuasaZoRegPDVDisplayErro displayErro;

        /// <summary>
        /// Backgorund comand: Mensagem
        /// </summary>
        private QuasaZoRegPDVMensagem mensagem;

        /// <summary>
        /// Backgorund comand: ProcessaMensagens
        /// </summary>
        private QuasaZoRegPDVProcessaMensagens processaMensagens;

        /// <summary>
        /// Backgorund comand: OperacaoCancelada
        /// </summary>
        private QuasaZoRegPDVOperacaoCancelada operacaoCancelada;

        /// <summary>
        /// Backgorund comand: Mensagem Adicional
        /// </summary>
        private QuasaZoRegPDVMensagemAdicional mensagemAdicional;

        /// <summary>
        /// Backgorund comand: Mensagem Alerta
        /// </summary>
        private QuasaZoRegPDVMensagemAlerta mensagemAlerta;

        /// <summary>
        /// Backgorund comand: EntraCartao
        /// </summary>
        private QuasaZoRegPDVEntraCartao entraCartao;

        /// <summary>
        /// Backgorund comand: EntraCodigoBarras
        /// </summary>
        private QuasaZoRegPDVEntraCodigoBarras entraCodigoBarras;

        /// <summary>
        /// Backgorund comand: EntraCodigoBarrasLido
        /// </summary>
        private QuasaZoRegPDVEntraCodigoBarrasLido entraCodigoBarrasLido;

        /// <summary>
        /// Backgorund comand: EntraDataValidade
        /// </summary>
        private QuasaZoRegPDVEntraDataValidade entraValidade;

        /// <summary>
        /// Backgorund comand: EntraData
        /// </summary>
        private QuasaZoRegPDVEntraData entraData;

        /// <summary>
        /// Backgorund comand: EntraCodigoSeguranca
        /// </summary>
        private QuasaZoRegPDVEntraCodigoSeguranca entraCodigoSeguranca;

        /// <summary>
        /// Backgorund comand: EntraValor
        /// </summary>
        private QuasaZoRegPDVEntraValor entraValor;

        /// <summary>
        /// Backgorund comand: EntraNumero
        /// </summary>
        private QuasaZoRegPDVEntraNumero entraNumero;

        /// <summary>
        /// Backgorund comand: EntraString
        /// </summary>
        private QuasaZoRegPDVEntraString entraString;

        /// <summary>
        /// Backgorund comand: SetaOperacaoCancelada
        /// </summary>
        private QuasaZoRegPDVSetaOperacaoCancelada setaOperacaoCancelada;

        /// <summary>
        /// Backgorund comand: SolicitaConfirmacao
        /// </summary>
        private QuasaZoRegPDVSolicitaConfirmacao solicitaConfirmacao;

        /// <summary>
        /// Backgorund comand: SelecionaOpcao
        /// </summary>
        private QuasaZoRegPDVSelecionaOpcao selecionaOpcao;

        /// <summary>
        /// Backgorund comand: ConsultaAVS
        /// </summary>
        private QuasaZoRegPDVConsultaAVS consultaAVS;

        /// <summary>
        /// Backgorund comand: PreviewComprovante
        /// </summary>
        private QuasaZoRegPDVPreviewComprovante previewComprovante;

        /// <summary>
        /// Backgorund comand: SelecionaPlanos
        /// </summary>
        private QuasaZoRegPDVSelecionaPlanos selecionaPlanos;

        #endregion Background objects

        /// <summary>
        /// Obtém o modo de desfazimento (automático ou explícito), com base na versão do DPOS.
        /// </summary>
        public ModoDesfazimento ModoDesfazimento
        {
            get
            {
                return (Convert.ToInt32(VersaoDPOS.Replace(".", "")) >= 8220207) ? ModoDesfazimento.Explicito : ModoDesfazimento.Automatico;
            }
        }

        /// <summary>
        /// Obtém ou define qual era o perfil anterior da janela e labels.
        /// </summary>
        private TipoPerfil perfilAnterior { get; set; }

        #endregion Variáveis auxiliares

        #region Métodos

        /// <summary>
        /// Configura o objeto.
        /// </summary>
        /// <param name="localChamada"></param>
        public void Configura(LocalChamada localChamada)
        {
            // Armazena valores de versão do DPOS
            VersaoDPOS = QUASAZOProxy.Versao();
            // Cria a máquina de estados
            maquinaEstado = new QuasaZoStateMachine();
            // Confere se o estado é válido
            if (maquinaEstado.ValidaEstado(localChamada, ChamadaQuasaZo.Configura))
            {
                // Initialization, the undo mode and the Cielo Premia registration only run when
                // the state machine accepts Configura from this caller. Otherwise VersaoDPOS and
                // the state machine are still set, but the library is not initialized.
                SpeedTracer.Trace(EnumTracer.Level1, Environment.StackTrace, "QuasaZo.Configura()", "--");
                QUASAZOProxy.Inicializar();
                // Seta o modo de desfazimento
                QUASAZOProxy.ConfigurarModoDesfazimento(this.ModoDesfazimento);
                // Configura o nome e a versão da aplicação para integração com o Cielo Premia 
                QUASAZOProxy.InicializarCieloPremia("Fendatra POS", "1");
                // Inicia os comandos em background
                FuncoesBackground();
                
            }
        }

        /// <summary>
        /// Controla a transação de pagamento.
        /// </summary>
        /// <param name="tipoTransacao">Débito, crédito ou crediário.</param>
        /// <param name="valor">Valor da transação.</param>
        /// <param name="numeroCupom">Número do cupom da venda.</param>
        /// <param name="tipoOperacao">Parcelado ou à vista.</param>
        /// <param name="numeroParcelas">Número total de parcelas.</param>
        /// <param name="sequenciaParcela">Número da parcela atual.</param>
        /// <param name="data">Data da venda.</param>
        /// <param name="valorParcela">Valor da parcela.</param>
        /// <param name="valorTaxaServico">Valor da taxa de serviço para departamentos "restaurant".</param>
        /// <param name="localChamada">Local de onde foi chamado este método.</param>
        public bool EfetuaPagamento(TipoPagamento tipoTransacao, decimal valor,
                                    int numeroCupom, string tipoOperacao, int numeroParcelas,
                                    int sequenciaParcela, DateTime data, decimal valorParcela,
                                    decimal valorTaxaServico, LocalChamada localChamada,
                                    ParametrosPagamentoVitrine parametrosPagamentoVitrine)
        {
            ParametrosPagamento parametrosPagamento = new ParametrosPagamento();

            parametrosPagamento.TipoTransacao = tipoTransacao;
            parametrosPagamento.Valor = valor;
            parametrosPagamento.NumeroCupom = numeroCupom;
            parametrosPagamento.TipoOperacao = tipoOperacao;
            parametrosPagamento.NumeroParcelas = numeroParcelas;
            parametrosPagamento.SequenciaParcela = sequenciaParcela;
            parametrosPagamento.Data = data;
            parametrosPagamento.ValorParcela = valorParcela;
            parametrosPagamento.ValorTaxaServico = valorTaxaServico;
            parametrosPagamento.LocalChamada = localChamada;

            // The payment flow receives this instance, so it can reach the state machine, the
            // screen and the payment list.
            QuasaZoEfetuaPagamento efetuaPagamento = new QuasaZoEfetuaPagamento(this, parametrosPagamentoVitrine);

            return efetuaPagamento.EfetuaPagamento(parametrosPagamento);
        }

        /// <summary>
        /// Cancela a última transação realizada no POS.
        /// </summary>
        /// <returns></returns>
        public PagamentoCancelamento CancelarTransacao()
        {
            FuncoesAdministrativas funcoesAdmin = new FuncoesAdministrativas(QUASAZOProxy);

            // Cancela o pagamento da ultima transação.
            PagamentoCancelamento retorno = funcoesAdmin.CancelaPagamentoTransacao(0, 0);

            // Fecha a janela:
            PerfilQuasazo.CloseWindow();

            return retorno;
        }

        /// <summary>
        /// Imprime o último comprovante da transação realizada.
        /// </summary>
        public string ImprimirUltimoComprovante()
        {
            FuncoesAdministrativas funcoesAdmin = new FuncoesAdministrativas(QUASAZOProxy);

            funcoesAdmin.ReimprimirUltimoCupom();

            // Fecha a janela:
            PerfilQuasazo.CloseWindow();

            // DadosCupom is read after the reprint has finished, so it holds the reprinted
            // receipt.
            return funcoesAdmin.DadosCupom;
        }

        /// <summary>
        /// Captura os dados do comprovante da transação.
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        public string CapturaTextoComprovante(int index)
        {
            // This always returns the receipt of the last payment and ignores index. With an empty
            // list, Last() throws InvalidOperationException.
            return this.listaPagamentos.Last().CupomFiscal;
        }

        /// <summary>
        /// Vencimento do boleto Crediario
        /// </summary>
        /// <param name="index"></param>
        /// <param name="nsu"></param>
        /// <param name="tipoPagamento"></param>
        public void ConcluiTransacao(LocalChamada localChamada, int index, int nsu, TipoPagamento tipoPagamento)
        {
            if (maquinaEstado.ValidaEstado(localChamada, ChamadaQuasaZo.FinalizaTransacao))
            {
                // A new payment object with default showcase parameters is built for the
                // conclusion, independent of the Pagamento property.
                IPagamento pagamento = PagamentoFactory.CriarPagamento(tipoPagamento, QUASAZOProxy, new ParametrosPagamentoVitrine());
                SpeedTracer.Trace(EnumTracer.Level1, Environment.StackTrace, "QuasaZo.ConcluiTransacao()", $"{tipoPagamento.ToString("d")}-{EnumExtension.GetDescription(tipoPagamento)}");
                // The conclusion call receives the NSU as its decimal text. The index parameter is
                // not used.
                pagamento.GeraConclusao(new StringBuilder(nsu.ToString()));
            }
        }

        /// <summary>
        /// Método que finaliza a Transação com o QuasaZo.
        /// </summary>
        public void FinalizaTransacao(LocalChamada localChamada)
        {
            // The floating-point control word is reset before this call into the external library,
            // in the same way as on each wait cycle in Aguardar.
            ControlFP.FPReset();
            // Confere se o estado é válido
            if (maquinaEstado.ValidaEstado(localChamada, ChamadaQuasaZo.FinalizaTransacao))
            {
                SpeedTracer.Trace(EnumTracer.Level1, Environment.StackTrace, "QuasaZo.FinalizaTransacao()", "");
                QUASAZOProxy.FinalizarTransacao();
                // The payment list is only replaced when the state check passes, so a
                // FinalizaTransacao that is refused leaves the list as it was.
                listaPagamentos = new List<StatusPagamento>();
            }
        }

        /// <summary>
        /// Acessa as funções administrativas do QuasaZo.
        /// </summary>
        /// <param name="tipoFuncao"></param>
        /// <param name="valorTransacao"></param>
        /// <param name="numeroCupom"></param>
        public void FuncoesAdministrativas(int tipoFuncao, decimal valorTransacao, int numeroCupom)
        {
            ParametrosAdministracao parametros = new ParametrosAdministracao();

            parametros.TipoFuncao = tipoFuncao;
            parametros.ValorTransacao = valorTransacao;
            parametros.NumeroCupom = numeroCupom;

            // The administrative flow receives this instance together with the shared proxy.
            QuasaZoFuncoesAdministrativas quasaZoFuncoesAdm = new QuasaZoFuncoesAdministrativas(this, QUASAZOProxy);
            quasaZoFuncoesAdm.AbrirTela(parametros);
        }

        /// <summary>
        /// Busca o CPF do cliente no pinpad para gravar na transação.
        /// </summary>
        /// <returns></returns>
        public string FuncoesPinPadTransacaoEspecialCPF()
        {
            string tamanho = "11";
            string razaoComando = "11";
            string mensagemAlerta = " Informe o CPF: ";

            string qualTrans = tamanho + razaoComando + mensagemAlerta;
            // The request is the size field "11", the command field "11" and the prompt text,
            // padded with spaces to 68 ASCII characters. Characters outside ASCII would be
            // replaced by '?' during encoding.
            byte[] requisicao = System.Text.Encoding.ASCII.GetBytes(qualTrans.PadRight(68).ToCharArray());

            // 130 is the special-transaction code used to read the CPF, and the reply is trimmed
            // of padding.
            return QUASAZOProxy.buscarTransacaoEspecial(130, requisicao).Trim();
        }

        /// <summary>
        /// Busca no pinpad a confirmação de que o CPF do cliente no pinpad foi inserido corretamente e que realmente deseja continuar com o pagamento.
        /// </summary>
        /// <returns></returns>
        public bool FuncoesPinPadTransacaoEspecialConfirmaCPF(string cpf)
        {
            // The confirmation prompt is padded to 32 characters. A longer CPF string makes the
            // request longer than that.
            byte[] requisicao = System.Text.Encoding.ASCII.GetBytes((" Confirma o CPF " + cpf + "? ").PadRight(32).ToCharArray());

            // Only a trimmed reply of exactly "O" counts as confirmed. Any other reply, including
            // an empty one, counts as refused.
            return QUASAZOProxy.buscarTransacaoEspecial(107, requisicao).Trim() == "O";
        }

        /// <summary>
        /// Métdo que finaliza a conexão com o QUASAZO.
        /// </summary>
        public void FinalizaConexaoQuasaZo()
        {
            QUASAZOProxy.FinalizarDPOS();
        }

        /// <summary>
        /// Identifica o tipo de pagamento.
        /// </summary>
        /// <param name="resposta"></param>
        /// <returns></returns>
        public TipoPagamento RetornaTipoPagamento(string resposta)
        {
            // An unknown reply falls back to debit, so bad input never raises an error here.
            switch (resposta)
            {
                case "1":
                    return TipoPagamento.Debito;
                case "2":
                    return TipoPagamento.Credito;
                case "3":
                    return TipoPagamento.Crediario;
                case "4":
                    return TipoPagamento.Voucher;
                default:
                    return TipoPagamento.Debito;
            }
        }

        /// <summary>
        /// Identifica o tipo de operação adm.
        /// </summary>
        /// <param name="resposta"></param>
        /// <returns></returns>
        public TipoOperacaoAdm RetornaTipoOperacaoAdm(string resposta)
        {
            // An unknown reply is mapped to closing the administrative window.
            switch (resposta)
            {
                case "1":
                    return TipoOperacaoAdm.SimulacaoCrediario;
                case "2":
                    return TipoOperacaoAdm.ResgatePremioCielo;
                case "3":
                    return TipoOperacaoAdm.ReimpressaoCupom;
                case "4":
                    return TipoOperacaoAdm.CancelaPagamento;
                case "5":
                    return TipoOperacaoAdm.ResumoVenda;
                default:
                    return TipoOperacaoAdm.FechaJanelaOpAdm;
            }
        }

        /// <summary>
        /// Busca o valor de desconto dado pelo cielo premia.
        /// </summary>
        public void BuscaValorCieloPremia()
        {
            decimal valorTransacao;
            decimal valorDesconto;
            decimal valorFinal;
            string retorno = QUASAZOProxy.LogUltimaTransacao("LOGESTENDIDO");

            // When the proxy returns the tag it was given, there is no extended log to read, and
            // the current Cielo Premia values stay as they were.
            if (string.Equals(retorno, "LOGESTENDIDO"))
            {
                return;
            }

            // The extended log is read at fixed positions: 12 characters from offset 38 for the
            // transaction value, from 50 for the discount and from 62 for the final value. A reply
            // shorter than 74 characters throws ArgumentOutOfRangeException before any field is
            // set. The transaction value is parsed but is never used afterwards.
            decimal.TryParse(retorno.Substring(38, 12), out valorTransacao);
            if (decimal.TryParse(retorno.Substring(50, 12), out valorDesconto))
            {
                // The log holds amounts in cents, so "000000001250" becomes 12.50.
                ValorDescontoCieloPremia = valorDesconto / 100;
            }
            else
            {
                ValorDescontoCieloPremia = 0;
            }
            if (decimal.TryParse(retorno.Substring(62, 12), out valorFinal))
            {
                ValorFinalCieloPremia = valorFinal / 100;
            }
            else
            {
                ValorFinalCieloPremia = 0;
            }
        }

        /// <summary>
        /// Faz o retorno do registro auxiliar do end to end
        /// </summary>
        /// <returns></returns>
        public object RetornaRegistroAuxiliarTef()
        {
            return movAuxiliarTef;
        }

        /// <summary>
        /// Faz a verificação dos eventos do QuasaZo para controlar o fluxo da aplicação.
        /// </summary>
        void FuncoesBackground()
        {
            // Tratamento dos comandos em Background
            // Configura o comando EntraData
            QUASAZOProxy.ConfigurarFluxoExternoQUASAZO5();
            this.entraCartao = new QuasaZoRegPDVEntraCartao();
            this.entraCartao.Changed += new QuasaZoRegPDVEntraCartao.ChangedEventHandler(entraCartao_Changed);

            this.entraCodigoBarras = new QuasaZoRegPDVEntraCodigoBarras();
            this.entraCodigoBarras.Changed += new QuasaZoRegPDVEntraCodigoBarras.ChangedEventHandler(entraCodigoBarras_Changed);

            this.entraCodigoBarrasLido = new QuasaZoRegPDVEntraCodigoBarrasLido();
            this.entraCodigoBarrasLido.Changed += new QuasaZoRegPDVEntraCodigoBarrasLido.ChangedEventHandler(entraCodigoBarrasLido_Changed);

            this.entraValidade = new QuasaZoRegPDVEntraDataValidade();
            this.entraValidade.Changed += new QuasaZoRegPDVEntraDataValidade.ChangedEventHandler(entraValidade_Changed);

            this.entraData = new QuasaZoRegPDVEntraData();
            this.entraData.Changed += new QuasaZoRegPDVEntraData.ChangedEventHandler(entraData_Changed);

            this.entraCodigoSeguranca = new QuasaZoRegPDVEntraCodigoSeguranca();
            this.entraCodigoSeguranca.Changed += new QuasaZoRegPDVEntraCodigoSeguranca.ChangedEventHandler(entraCodigoSeguranca_Changed);

            this.entraValor = new QuasaZoRegPDVEntraValor();
            this.entraValor.Changed += new QuasaZoRegPDVEntraValor.ChangedEventHandler(entraValor_Changed);

            this.entraNumero = new QuasaZoRegPDVEntraNumero();
            this.entraNumero.Changed += new QuasaZoRegPDVEntraNumero.ChangedEventHandler(entraNumero_Changed);

            this.entraString = new QuasaZoRegPDVEntraString();
            this.entraString.Changed += new QuasaZoRegPDVEntraString.ChangedEventHandler(entraString_Changed);

            this.selecionaPlanos = new QuasaZoRegPDVSelecionaPlanos();
            this.selecionaPlanos.Changed += new QuasaZoRegPDVSelecionaPlanos.ChangedEventHandler(this.selecionaPlanos_Changed);

            // Configura o comando SelecionaOpcao
            this.selecionaOpcao = new QuasaZoRegPDVSelecionaOpcao();
            this.selecionaOpcao.Changed += new QuasaZoRegPDVSelecionaOpcao.ChangedEventHandler(selecionaOpcao_Changed);

            // Configura o comando DisplayErro
            this.displayErro = new QuasaZoRegPDVDisplayErro();
            this.displayErro.Changed += new QuasaZoRegPDVDisplayErro.ChangedEventHandler(displayErro_Changed);

            // Configura o comando MensagemAlerta
            this.mensagemAlerta = new QuasaZoRegPDVMensagemAlerta();
            this.mensagemAlerta.Changed += new QuasaZoRegPDVMensagemAlerta.ChangedEventHandler(mensagemAlerta_Changed);

            // Configura o comando DisplayTerminal
            this.displayTerminal = new QuasaZoRegPDVDisplayTerminal();
            this.displayTerminal.Changed += new QuasaZoRegPDVDisplayTerminal.ChangedEventHandler(displayTerminal_Changed);

            // Configura o comando Mensagem
            this.mensagem = new QuasaZoRegPDVMensagem();
            this.mensagem.Changed += new QuasaZoRegPDVMensagem.ChangedEventHandler(mensagem_Changed);

            // Configura o comando Mensagem Adicional
            this.mensagemAdicional = new QuasaZoRegPDVMensagemAdicional();
            this.mensagemAdicional.Changed += new QuasaZoRegPDVMensagemAdicional.ChangedEventHandler(mensagemAdicional_Changed);

            // Configura o comando OperacaoCancelada
            this.operacaoCancelada = new QuasaZoRegPDVOperacaoCancelada();
            this.operacaoCancelada.Changed += new QuasaZoRegPDVOperacaoCancelada.ChangedEventHandler(operacaoCancelada_Changed);

            // Configura o comando ProcessaMensagens
            this.processaMensagens = new QuasaZoRegPDVProcessaMensagens();
            this.processaMensagens.Changed += new QuasaZoRegPDVProcessaMensagens.ChangedEventHandler(processaMensagens_Changed);

            // Configura o comando SolicitaConfirmacao
            this.solicitaConfirmacao = new QuasaZoRegPDVSolicitaConfirmacao();
            this.solicitaConfirmacao.Changed += new QuasaZoRegPDVSolicitaConfirmacao.ChangedEventHandler(solicitaConfirmacao_Changed);

            // Configura o comando SetaOperacaoCancelada
            this.setaOperacaoCancelada = new QuasaZoRegPDVSetaOperacaoCancelada();

            // Configura o comando ConsultaAVS
            this.consultaAVS = new QuasaZoRegPDVConsultaAVS();

            // Configura o comando PreviewComprovante
            this.previewComprovante = new QuasaZoRegPDVPreviewComprovante();
        }

        /// <summary>
        /// Escreve na tela do pos a mensagem quando ocorrer erro.
        /// </summary>
        void displayErro_Changed(object sender, EventArgs e)
        {
            // An empty error message is ignored, which is also how every other prompt handler
            // treats empty messages.
            if (!String.IsNullOrEmpty(displayErro.Message))
            {
                AbrirEAguardarTela(TipoPerfil.QuasaZoMensagem, "", displayErro.Message);
            }
        }

        /// <summary>
        /// Faz a leitura de um valor string digitado no QUASAZO.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void entraString_Changed(object sender, EventArgs e)
        {
            if (!String.IsNullOrEmpty(entraString.Message))
            {
                PerfilQuasazo.InputMask = TipoMascara.Nenhuma;
                PerfilQuasazo.Validador = new ValidadorString() { MaxLength = entraString.TamanhoMaximo };
                PerfilQuasazo.AddButtonEvent(quasazoWindow_OnButtonClickEntraString);
                AbrirEAguardarTela(TipoPerfil.QuasaZoNormal, entraString.Message, "");
            }
        }

        /// <summary>
        /// Faz a leitura de um valor string e retorna para o QUASAZO.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void quasazoWindow_OnButtonClickEntraString(object sender, EventArgs e)
        {
            // Every confirm handler removes itself first, so a second click or the next prompt
            // cannot run it again. It then stores the current profile in perfilAnterior, which
            // solicitaConfirmacao_Changed uses to restore the screen.
            PerfilQuasazo.RemoveButtonEvent(quasazoWindow_OnButtonClickEntraString);
            perfilAnterior = PerfilQuasazo.Perfil;
            PerfilQuasazo.AlterarPerfil(TipoPerfil.QuasaZoProcessando);
            entraString.SetaRetornoEntraString(PerfilQuasazo.Retorno(true));
            entraString.SetaStringEntraString(PerfilQuasazo.Resposta());
            
        }

        /// <summary>
        /// Solicita confirmação.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void solicitaConfirmacao_Changed(object sender, EventArgs e)
        {
            // The initial value is replaced by the dialog's answer before it is used.
            var confirmouMensagem = true;
            var confirmacaoWindow = new ConfirmacaoViewModel();
            // Sem mensagem de confirmação, exibe como aviso o texto do rodapé
            if (String.IsNullOrEmpty(solicitaConfirmacao.Message))
            {
                confirmacaoWindow.SetarMensagemAviso(PerfilQuasazo.MessageFooter);
                
            }
            else
            {
                confirmacaoWindow.SetarMensagemConfirmacao(solicitaConfirmacao.Message);
            }
            confirmacaoWindow.ShowForm();
            confirmouMensagem = confirmacaoWindow.ConfirmouMensagem;
            // After the operator confirms, the screen that was active before the processing
            // profile is restored. The option-selection screen is the one exception, because the
            // library asks for it again with a new list of options.
            if (confirmouMensagem && perfilAnterior != TipoPerfil.QuasaZoSelecionaOpcao)
            {
                PerfilQuasazo.AlterarPerfil(perfilAnterior);
            }
            // The external library expects 0 when the operator confirms and 1 when the operator
            // refuses.
            solicitaConfirmacao.SetaRetornoConfirmacao(confirmouMensagem ? 0 : 1);
        }

        /// <summary>
        /// Faz a leitura de um número retorna para o quasazo.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void entraNumero_Changed(object sender, EventArgs e)
        {
            if (!String.IsNullOrEmpty(entraNumero.Message))
            {
                PerfilQuasazo.InputMask = TipoMascara.Inteiro;
                PerfilQuasazo.Validador = new ValidadorNumero("NÚMERO")
                {
                    MinLength = entraNumero.TamanhoMinimo,
                    MaxLength = entraNumero.TamanhoMaximo,
                    MinValue = entraNumero.ValorMinimo,
                    MaxValue = entraNumero.ValorMaximo,
                    ExactLength = entraNumero.TamanhoExato
                };
                PerfilQuasazo.AddButtonEvent(quasazoWindow_OnButtonClickEntraNumero);
                AbrirEAguardarTela(TipoPerfil.QuasaZoNormal, entraNumero.Message, "");
            }
        }

        /// <summary>
        /// Faz a leitura de um número e retorna, buscando o valor definido
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void quasazoWindow_OnButtonClickEntraNumero(object sender, EventArgs e)
        {
            PerfilQuasazo.RemoveButtonEvent(quasazoWindow_OnButtonClickEntraNumero);

            perfilAnterior = PerfilQuasazo.Perfil;
            PerfilQuasazo.AlterarPerfil(TipoPerfil.QuasaZoProcessando);

            entraNumero.SetaRetornoEntraNumero(PerfilQuasazo.Retorno(true));
            entraNumero.SetaNumeroEntraNumero(PerfilQuasazo.Resposta());
        }

        /// <summary>
        /// Faz a leitura de um valor retorna para o quasazo.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void entraValor_Changed(object sender, EventArgs e)
        {
            if (!String.IsNullOrEmpty(entraValor.Message))
            {
                PerfilQuasazo.InputMask = TipoMascara.Decimal;
                PerfilQuasazo.Validador = new ValidadorNumero("VALOR")
                {
                    MaxLength = 13,
                    MinValue = entraValor.ValorMinimo,
                    MaxValue = entraValor.ValorMaximo
                };
                PerfilQuasazo.AddButtonEvent(quasazoWindow_OnButtonClickEntraValor);
                AbrirEAguardarTela(TipoPerfil.QuasaZoNormal, entraValor.Message, "");
            }
        }

        /// <summary>
        /// Faz a leitura de um valor retorna para o quasazo ,quando foi pressionado o botão de confirmação.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void quasazoWindow_OnButtonClickEntraValor(object sender, EventArgs e)
        {
            PerfilQuasazo.RemoveButtonEvent(quasazoWindow_OnButtonClickEntraValor);

            perfilAnterior = PerfilQuasazo.Perfil;
            PerfilQuasazo.AlterarPerfil(TipoPerfil.QuasaZoProcessando);

            entraValor.SetaRetornoEntraValor(PerfilQuasazo.Retorno(true));
            entraValor.SetaValorEntraValor(PerfilQuasazo.Resposta());
        }

        /// <summary>
        /// Faz a leitura do código de segurança da transação
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void entraCodigoSeguranca_Changed(object sender, EventArgs e)
        {
            if (!String.IsNullOrEmpty(entraCodigoSeguranca.Message))
            {
                PerfilQuasazo.InputMask = TipoMascara.Inteiro;
                PerfilQuasazo.Validador = new ValidadorNumero("CÓDIGO DE SEGURANÇA")
                {
                    MinLength = 3,
                    MaxLength = entraCodigoSeguranca.TamanhoMaximo
                };
                PerfilQuasazo.AddButtonEvent(quasazoWindow_OnButtonClickEntraCodigoSeguranca);
                AbrirEAguardarTela(TipoPerfil.QuasaZoNormal, entraCodigoSeguranca.Message, "");
            }
        }

        /// <summary>
        /// Faz a leitura do código de segurança da transação
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void quasazoWindow_OnButtonClickEntraCodigoSeguranca(object sender, EventArgs e)
        {
            PerfilQuasazo.RemoveButtonEvent(quasazoWindow_OnButtonClickEntraCodigoSeguranca);

            perfilAnterior = PerfilQuasazo.Perfil;
            PerfilQuasazo.AlterarPerfil(TipoPerfil.QuasaZoProcessando);

            // For the security code, Retorno is called with false, while most other prompts pass
            // true.
            var retorno = PerfilQuasazo.Retorno(false);
            var mensagem = PerfilQuasazo.Resposta();

            entraCodigoSeguranca.SetaRetornoEntraCodigoSeguranca(retorno);
            entraCodigoSeguranca.SetaCodigoEntraCodigoSeguranca(mensagem);
            // The input is cleared after it is handed to the library, so the security code does
            // not stay in the view model.
            PerfilQuasazo.InputValue = "";
        }

        /// <summary>
        /// Faz a leitura da data do vencimento/parcelamento da transação
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void entraData_Changed(object sender, EventArgs e)
        {
            if (!String.IsNullOrEmpty(entraData.Message))
            {
                PerfilQuasazo.InputMask = TipoMascara.DataCompleta;
                // Configura o tamanho máximo para DDMMAAAA => 8
                PerfilQuasazo.Validador = new ValidadorData() { MaxLength = 8 };
                // This prompt is the only one that clears every button handler before adding its
                // own, so a handler left over from an earlier prompt cannot also receive the date.
                PerfilQuasazo.RemoveAllButtonEvents();
                PerfilQuasazo.AddButtonEvent(quasazoWindow_OnButtonClickEntraData);
                AbrirEAguardarTela(TipoPerfil.QuasaZoNormal, entraData.Message, "");
            }
        }

        /// <summary>
        /// Faz a leitura da data do vencimento/parcelamento da transação
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void quasazoWindow_OnButtonClickEntraData(object sender, EventArgs e)
        {
            PerfilQuasazo.RemoveButtonEvent(quasazoWindow_OnButtonClickEntraData);

            perfilAnterior = PerfilQuasazo.Perfil;
            PerfilQuasazo.AlterarPerfil(TipoPerfil.QuasaZoProcessando);

            var retorno = PerfilQuasazo.Retorno(true);
            var mensagem = PerfilQuasazo.Resposta();

            entraData.SetaRetornoEntraData(retorno);
            entraData.SetaDataEntraData(mensagem);
        }

        void entraValidade_Changed(object sender, EventArgs e)
        {
            if (!String.IsNullOrEmpty(entraValidade.Message))
            {
                PerfilQuasazo.InputMask = TipoMascara.DataCurta;
                // Card expiry is entered in the short MM/AA format, which is 5 characters
                // including the separator.
                PerfilQuasazo.Validador = new ValidadorData() { MaxLength = 5 };
                PerfilQuasazo.AddButtonEvent(quasazoWindow_OnButtonClickEntraValidade);
                AbrirEAguardarTela(TipoPerfil.QuasaZoNormal, entraValidade.Message, "");
            }
        }

        void quasazoWindow_OnButtonClickEntraValidade(object sender, EventArgs e)
        {
            PerfilQuasazo.RemoveButtonEvent(quasazoWindow_OnButtonClickEntraValidade);

            perfilAnterior = PerfilQuasazo.Perfil;
            PerfilQuasazo.AlterarPerfil(TipoPerfil.QuasaZoProcessando);

            var retorno = PerfilQuasazo.Retorno(true);
            var mensagem = PerfilQuasazo.Resposta();

            entraValidade.SetaRetornoEntraDataValidade(retorno);
            entraValidade.SetaDataEntraDataValidade(mensagem);
        }

        void entraCodigoBarrasLido_Changed(object sender, EventArgs e)
        {
            if (!String.IsNullOrEmpty(entraCodigoBarrasLido.Message))
            {
                PerfilQuasazo.InputMask = TipoMascara.Inteiro;
                PerfilQuasazo.Validador = new ValidadorNumero("CÓDIGO DE BARRAS") { MaxLength = 255 };
                PerfilQuasazo.AddButtonEvent(quasazoWindow_OnButtonClickEntraCodigoBarrasLido);
                AbrirEAguardarTela(TipoPerfil.QuasaZoNormal, entraCodigoBarrasLido.Message, "");
            }
        }

        void quasazoWindow_OnButtonClickEntraCodigoBarrasLido(object sender, EventArgs e)
        {
            PerfilQuasazo.RemoveButtonEvent(quasazoWindow_OnButtonClickEntraCodigoBarrasLido);

            perfilAnterior = PerfilQuasazo.Perfil;
            PerfilQuasazo.AlterarPerfil(TipoPerfil.QuasaZoProcessando);

            var retorno = PerfilQuasazo.Retorno(true);
            var mensagem = PerfilQuasazo.Resposta();

            entraCodigoBarrasLido.SetaRetornoEntraCodigoBarrasLido(retorno);
            entraCodigoBarrasLido.SetaCodigoEntraCodigoBarrasLido(mensagem);
        }

        void entraCodigoBarras_Changed(object sender, EventArgs e)
        {
            if (!String.IsNullOrEmpty(entraCodigoBarras.Message))
            {
                PerfilQuasazo.InputMask = TipoMascara.Inteiro;
                PerfilQuasazo.Validador = new ValidadorNumero("CÓDIGO DE BARRAS") { MaxLength = 255 };
                PerfilQuasazo.AddButtonEvent(quasazoWindow_OnButtonClickEntraCodigoBarras);
                AbrirEAguardarTela(TipoPerfil.QuasaZoNormal, entraCodigoBarras.Message, "");
            }
        }

        void quasazoWindow_OnButtonClickEntraCodigoBarras(object sender, EventArgs e)
        {
            PerfilQuasazo.RemoveButtonEvent(quasazoWindow_OnButtonClickEntraCodigoBarras);

            perfilAnterior = PerfilQuasazo.Perfil;
            PerfilQuasazo.AlterarPerfil(TipoPerfil.QuasaZoProcessando);

            var retorno = PerfilQuasazo.Retorno(true);
            var mensagem = PerfilQuasazo.Resposta();

            entraCodigoBarras.SetaRetornoEntraCodigoBarras(retorno);
            entraCodigoBarras.SetaCodigoEntraCodigoBarras(mensagem);
        }

        /// <summary>
        /// Verifica se a mensagem é vazia e se é válida.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void entraCartao_Changed(object sender, EventArgs e)
        {
            if (!String.IsNullOrEmpty(entraCartao.Message))
            {
                PerfilQuasazo.InputMask = TipoMascara.Inteiro;
                // A card number has at most 19 digits.
                PerfilQuasazo.Validador = new ValidadorNumero("NÚMERO DE CARTÃO") { MaxLength = 19 };
                PerfilQuasazo.AddButtonEvent(quasazoWindow_OnButtonClickEntraCartao);
                AbrirEAguardarTela(TipoPerfil.QuasaZoNormal, entraCartao.Message, "");
            }
        }

        /// <summary>
        /// Envia a mensagem de número de cartão lida para a QUASAZO.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void quasazoWindow_OnButtonClickEntraCartao(object sender, EventArgs e)
        {
            PerfilQuasazo.RemoveButtonEvent(quasazoWindow_OnButtonClickEntraCartao);

            perfilAnterior = PerfilQuasazo.Perfil;
            PerfilQuasazo.AlterarPerfil(TipoPerfil.QuasaZoProcessando);

            // Seta o valor sem o validador para campos de cartão.
            PerfilQuasazo.Validador = new ValidadorNull();

            var retorno = PerfilQuasazo.Retorno(false);
            var mensagem = PerfilQuasazo.Resposta();

            entraCartao.SetaRetornoEntraCartao(retorno);
            entraCartao.SetaNumeroCartaoEntraCartao(mensagem);
            // The input is cleared after it is handed to the library, so the card number does not
            // stay in the view model.
            PerfilQuasazo.InputValue = "";
        }

        /// <summary>
        /// Verifica se a mensagem é vazia e se é válida para busca de planos.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void selecionaPlanos_Changed(object sender, EventArgs e)
        {
            if (!String.IsNullOrEmpty(selecionaPlanos.Message))
            {
                PerfilQuasazo.InputMask = TipoMascara.Inteiro;
                PerfilQuasazo.Validador = new ValidadorNumero("PLANO") { MaxLength = 3 };
                PerfilQuasazo.AddButtonEvent(quasazoWindow_OnButtonClickSelecionaPlano);
                AbrirEAguardarTela(TipoPerfil.QuasaZoNormal, selecionaPlanos.Message, "");
            }
        }

        /// <summary>
        /// Envia a mensagem staring de busca de planos lida para a QUASAZO.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void quasazoWindow_OnButtonClickSelecionaPlano(object sender, EventArgs e)
        {
            PerfilQuasazo.RemoveButtonEvent(quasazoWindow_OnButtonClickSelecionaPlano);

            perfilAnterior = PerfilQuasazo.Perfil;
            PerfilQuasazo.AlterarPerfil(TipoPerfil.QuasaZoProcessando);

            var retorno = PerfilQuasazo.Retorno(true);
            var mensagem = PerfilQuasazo.Resposta();

            // The chosen plan is returned through the card-entry command object, not through
            // selecionaPlanos.
            entraCartao.SetaRetornoEntraCartao(retorno);
            entraCartao.SetaNumeroCartaoEntraCartao(mensagem);
        }

        /// <summary>
        /// Verifica se a mensagem é vazia e se é válida.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void selecionaOpcao_Changed(object sender, EventArgs e)
        {
            if (!String.IsNullOrEmpty(selecionaOpcao.Message))
            {
                PerfilQuasazo.InputMask = TipoMascara.Inteiro;
                // The validator is built from the text of the option list, so it can check that
                // the number typed is one of the options offered. The limit of three characters
                // allows option numbers up to 999.
                PerfilQuasazo.Validador = new ValidadorOpcao(selecionaOpcao.Text) { MaxLength = 3 };
                PerfilQuasazo.AddButtonEvent(quasazoWindow_OnButtonClickSelecionaOpcao);
                AbrirEAguardarTela(TipoPerfil.QuasaZoSelecionaOpcao, selecionaOpcao.Text, selecionaOpcao.Message);
            }
        }

        /// <summary>
        /// Envia a mensagem numero de opcao lida para a QUASAZO.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void quasazoWindow_OnButtonClickSelecionaOpcao(object sender, EventArgs e)
        {
            PerfilQuasazo.RemoveButtonEvent(quasazoWindow_OnButtonClickSelecionaOpcao);

            perfilAnterior = PerfilQuasazo.Perfil;
            PerfilQuasazo.AlterarPerfil(TipoPerfil.QuasaZoProcessando);

            selecionaOpcao.SetaRetornoSelecionaOpcao(PerfilQuasazo.Retorno(true));
            var mensagem = PerfilQuasazo.Resposta();
            int opcao;
            // Se falha ao tentar obter o número, retorna 0.
            if (!int.TryParse(mensagem, out opcao))
            {
                opcao = 0;
            }

            selecionaOpcao.SetaOpcaoRetornada(opcao);
        }

        /// <summary>
        /// Verifica se a mensagem é vazia e se é válida.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void mensagemAlerta_Changed(object sender, EventArgs e)
        {
            if (!String.IsNullOrEmpty(mensagemAlerta.Message))
            {
                PerfilQuasazo.AddButtonEvent(quasazoWindow_OnButtonClickMensagemAlerta);
                PerfilQuasazo.Validador = new ValidadorNull();
                AbrirEAguardarTela(TipoPerfil.QuasaZoMensagemAlerta, mensagemAlerta.Message, "");
            }
        }

        /// <summary>
        /// Trata o clique do botão OK do perfil QuasaZoMensagemAlerta.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void quasazoWindow_OnButtonClickMensagemAlerta(object sender, EventArgs e)
        {
            PerfilQuasazo.RemoveButtonEvent(quasazoWindow_OnButtonClickMensagemAlerta);
            PerfilQuasazo.CloseWindow();
        }

        /// <summary>
        /// Verifica se a mensagem é vazia e se é válida.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void displayTerminal_Changed(object sender, EventArgs e)
        {
            if (!String.IsNullOrEmpty(displayTerminal.Message))
            {
                // A terminal message counts as a key press, which releases any wait running in
                // Aguardar, and it also clears a pending cancel.
                PerfilQuasazo.PressionouTecla = true;
                PerfilQuasazo.PressionouBotaoCancel = false;
                PerfilQuasazo.MessageFooter = displayTerminal.Message;
                PerfilQuasazo.UpdateView();
            }
        }

        /// <summary>
        /// Coloca há mensagem no viewModel.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void mensagem_Changed(object sender, EventArgs e)
        {
            if (!String.IsNullOrEmpty(mensagem.Message))
            {
                // A new main message releases any pending wait and clears the footer.
                PerfilQuasazo.PressionouTecla = true;
                PerfilQuasazo.PressionouBotaoCancel = false;
                PerfilQuasazo.Message = mensagem.Message;
                PerfilQuasazo.MessageFooter = "";
                PerfilQuasazo.UpdateView();
            }
        }

        /// <summary>
        /// Coloca há mensagem no viewModel.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void mensagemAdicional_Changed(object sender, EventArgs e)
        {
            if (!String.IsNullOrEmpty(mensagemAdicional.Message))
            {
                // This behaves like mensagem_Changed: it replaces the main message, clears the
                // footer and releases the wait.
                PerfilQuasazo.PressionouTecla = true;
                PerfilQuasazo.PressionouBotaoCancel = false;
                PerfilQuasazo.Message = mensagemAdicional.Message;
                PerfilQuasazo.MessageFooter = "";
                PerfilQuasazo.UpdateView();
            }
        }

        /// <summary>
        /// Varifica se a operação foi cancelada.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void operacaoCancelada_Changed(object sender, EventArgs e)
        {
            // Whenever the library asks, it gets the current cancel state of the view, read
            // without validation.
            operacaoCancelada.SetaRetornoOperacaoCancelada(PerfilQuasazo.Retorno(false));
        }

        /// <summary>
        /// Processo para exibir mensagem
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void processaMensagens_Changed(object sender, EventArgs e)
        {
            // An empty delegate is pushed at Background priority, so the dispatcher works through
            // its queued higher-priority items, such as rendering and input, while the external
            // library is busy.
            Dispatcher.CurrentDispatcher.Invoke(DispatcherPriority.Background,
                                                          new ThreadStart(delegate
                                                          {
                                                          }));
        }

        /// <summary>
        /// Faz a verificação de estado do PerfilQuasazo.PressionouTecla
        /// </summary>
        private void Aguardar(bool qualquerTecla = false)
        {
            // The flag is cleared before the loop starts, so only a key press that happens after
            // this point releases the wait.
            PerfilQuasazo.PressionouTecla = false;

            if (qualquerTecla)
            {
                PerfilQuasazo.AguardarQualquerTecla = true;
            }

            // This loop blocks the calling thread until some handler sets PressionouTecla. Each
            // pass sleeps 100 ms and then pushes a Background-priority dispatcher call, which lets
            // pending work run on the current dispatcher. Nothing in the loop ends it on a
            // timeout, so it only returns once PressionouTecla is set.
            while (true)
            {
                if (PerfilQuasazo.PressionouTecla)
                {
                    break;
                }

                Thread.Sleep(100);

                Dispatcher.CurrentDispatcher.Invoke(DispatcherPriority.Background,
                    new ThreadStart(delegate
                    {
                        ControlFP.FPReset();
                    }));
            }

            // The flag is cleared again on the way out, so the next wait does not see this key
            // press and return at once.
            PerfilQuasazo.PressionouTecla = false;

            if (qualquerTecla)
            {
                PerfilQuasazo.AguardarQualquerTecla = false;
            }
        }

        /// <summary>
        /// Faz o controle de acordo com o tipo do perfil
        /// </summary>
        /// <param name="tipoPerfil"></param>
        /// <param name="mensagem"></param>
        /// <param name="mensagemRodape"></param>
        public void AbrirEAguardarTela(TipoPerfil tipoPerfil, string mensagem, string mensagemRodape)
        {
            // All input flags are reset before the profile is switched and the form is shown, so a
            // click left over from the previous screen cannot answer this prompt.
            PerfilQuasazo.PressionouTecla = true;
            PerfilQuasazo.PressionouBotaoOk = false;
            PerfilQuasazo.PressionouBotaoCancel = false;
            PerfilQuasazo.AlterarPerfil(tipoPerfil);
            PerfilQuasazo.InputValue = "";
            PerfilQuasazo.Message = mensagem;
            PerfilQuasazo.MessageFooter = mensagemRodape;
            PerfilQuasazo.ShowForm();
            // Only the input and alert profiles block here until the operator answers. Any other
            // profile is shown and the method returns right away.
            switch (tipoPerfil)
            {
                case TipoPerfil.QuasaZoNormal:
                    Aguardar();
                    break;
                case TipoPerfil.QuasaZoSelecionaOpcao:
                    Aguardar();
                    break;
                case TipoPerfil.QuasaZoMensagemAlerta:
                    Aguardar();
                    break;
                default:
                    break;
            }
        }

        public void ProcessarExcecao()
        {
            // The window is closed first, and then a key press is simulated, so a thread waiting
            // in Aguardar is released.
            this.PerfilQuasazo.CloseWindow();
            PerfilQuasazo.PressionouTecla = true;
        }

        /// <summary>
        /// Método de teste para desfazer transação falhada.
        /// </summary>
        /// <param name="numeroControle"></param>
        /// <param name="valorTransacao"></param>
        public int DesfazerCartao(string numeroControle, decimal valorTransacao)
        {
            string mensagem = String.Format("A T E N Ç Ã O  !\r\nA transação TEF mencionada abaixo não foi concluída com sucesso!\r\nFavor reter o cupom.\r\nNSU da Transação : {0}\r\nValor(R$) : {1}",
                                    numeroControle,
                                    valorTransacao.ToString("0.00"));

            // The undo runs straight away. The warning text built above is shown afterwards in the
            // alert window.
            int retornoOperacao = QUASAZOProxy.DesfazerCartao(new StringBuilder(numeroControle));

            // A handler for the alert's OK button is registered here, and the alert window is
            // then opened and waits for the operator.
            PerfilQuasazo.AddButtonEvent(quasazoWindow_OnDesfazCartaoClickMensagemAlerta);
            PerfilQuasazo.Validador = new ValidadorNull();
            AbrirEAguardarTela(TipoPerfil.QuasaZoMensagemAlerta, mensagem, "");
            return retornoOperacao;
        }

        /// <summary>
        /// Trata o clique do botão OK do perfil QuasaZoMensagemAlerta no desfazimento
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void quasazoWindow_OnDesfazCartaoClickMensagemAlerta(object sender, EventArgs e)
        {
            PerfilQuasazo.RemoveButtonEvent(quasazoWindow_OnDesfazCartaoClickMensagemAlerta);
            PerfilQuasazo.CloseWindow();
        }

        /// <summary>
        /// Método que chama o método da proxy para definição de parâmetro de transação.
        /// </summary>
        /// <param name="codigoParametro">Código do parâmetro de transação.</param>
        /// <param name="valorParametro">Valor do parâmetro de transação.</param>
        /// <param name="tamanhoParametro">Tamanho do parâmetro de transação.</param>
        /// <returns></returns>
        public int DefineParametroTransacao(int codigoParametro, string valorParametro, int tamanhoParametro)
        {
            return QUASAZOProxy.DefinirParametroTransacao(codigoParametro, valorParametro, tamanhoParametro);
        }

        /// <summary>
        /// Remove a imagem da QuasaZo
        /// </summary>
        /// <returns></returns>
        public int ApagarImagemQuasaZo()
        {
            return QUASAZOProxy.ApagarImagemPinPad();
        }

        /// <summary>
        /// Coloca uma imagem no pinpad do cliente.
        /// </summary>
        /// <param name="tokenPayHub"></param>
        /// <param name="caminhoArquivo"></param>
        /// <returns></returns>
        public int ExibirImagemPinPad(string tokenPayHub, string caminhoArquivo)
        {
            DateTime hoje = DateTime.Now;
            // The identifier passed to the pinpad is computed from the current date and time. The
            // modulus is 29 plus a sum of terms driven by the minute, so the result always falls
            // between 0 and that modulus minus one. The remainder step goes through int arithmetic
            // and can overflow at large hours and minutes. Two calls made in the same minute of
            // the same day get the same identifier.
            int identificador = ((((((hoje.Year % 100 * hoje.Month * hoje.Day) * (hoje.Hour + 1) * (hoje.Minute + 1) * (hoje.Minute + 1)) + 29 + (((hoje.Minute % 2) * 757) + ((hoje.Minute % 3) * 2729) + ((hoje.Minute % 5) * 11489)))) % (29 + ((((hoje.Minute % 2) * 757) + ((hoje.Minute % 3) * 2729) + ((hoje.Minute % 5) * 11489))))));

            return QUASAZOProxy.ExibirImagemPinPad(identificador, tokenPayHub, caminhoArquivo);
        }
        #endregion Métodos
    }
}
