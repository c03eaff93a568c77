/*
 * Drives one payment on a QuasaZo object. It opens the insert-card screen, builds the IPagamento
 * for the requested type and, if the state machine allows a payment from the given call site, runs
 * GeraPagamento and records the outcome in the payment list and NSU. Whether or not the payment
 * ran, it then refreshes the prize value, rebuilds the auxiliary log record and closes the window.
 * The OK-button handler detaches itself, sets the payment type from the typed input and reruns the
 * same path.
 */
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.StateMachine;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tracer;
using SelraBex.BLL.Extension;
using SelraBex.BLL.Parametros;
using System;

namespace SelraBex.BLL.QuasaZo
{
    /// <summary>
    /// Runs one terminal payment through the shared QuasaZo instance and records the result in its
    /// payment list, NSU and log structure.
    /// </summary>
    public class QuasaZoEfetuaPagamento
    {
        private bool _sucesso;
        private QuasaZo _quasaZo;
        private ParametrosPagamento _parametrosPagamento;
        private ParametrosPagamentoVitrine _parametrosPagamentoVitrine;

        public QuasaZoEfetuaPagamento(QuasaZo quasaZo, ParametrosPagamentoVitrine parametrosPagamentoVitrine)
        {
            _quasaZo = quasaZo;
            _parametrosPagamentoVitrine = parametrosPagamentoVitrine;
        }

        public bool EfetuaPagamento(ParametrosPagamento parametrosPagamento)
        {
            // Reset so a reused instance does not report an earlier success when the state check
            // refuses this payment.
            _sucesso = false;
            _parametrosPagamento = parametrosPagamento;

            // The card screen is opened first; EfetuarPagamento closes it as its last step.
            _quasaZo.AbrirEAguardarTela(Enumeradores.TipoPerfil.QuasaZoInserirCartao, "", "");
            EfetuarPagamento();
            return _sucesso;
        }

        private void quasazoWindow_OnOkButtonClick(object sender, EventArgs e)
        {
            // Detached before anything else, so a repeated click on the same subscription cannot
            // start a second payment.
            _quasaZo.PerfilQuasazo.RemoveButtonEvent(quasazoWindow_OnOkButtonClick);

            // The typed input is turned into a payment type, which replaces the one originally
            // requested.
            _parametrosPagamento.TipoTransacao = _quasaZo.RetornaTipoPagamento(_quasaZo.PerfilQuasazo.InputValue);
            // Cleared so the next use of the window starts with no leftover entry.
            _quasaZo.PerfilQuasazo.InputValue = "";
            EfetuarPagamento();
        }

        private void EfetuarPagamento()
        {
            // Assigned before the state check, so QuasaZo.Pagamento refers to this request's
            // object even when the payment is refused.
            _quasaZo.Pagamento = PagamentoFactory.CriarPagamento(_parametrosPagamento.TipoTransacao, QuasaZo.QUASAZOProxy, _parametrosPagamentoVitrine);
            if (_quasaZo.MaquinaEstado.ValidaEstado(_parametrosPagamento.LocalChamada, ChamadaQuasaZo.EfetuaPagamento))
            {
                SpeedTracer.Trace
                (
                    EnumTracer.Level1,
                    Environment.StackTrace,
                    "QuasaZo.EfetuaPagamento()",
                    $"{_parametrosPagamento.TipoTransacao.ToString("d")}-{_parametrosPagamento.TipoTransacao.GetDescription()}"
                );

                _sucesso = _quasaZo.Pagamento.GeraPagamento
                (
                    _parametrosPagamento.Valor,
                    _parametrosPagamento.NumeroCupom,
                    _parametrosPagamento.TipoOperacao,
                    _parametrosPagamento.NumeroParcelas,
                    _parametrosPagamento.SequenciaParcela,
                    _parametrosPagamento.Data,
                    _parametrosPagamento.ValorParcela,
                    _parametrosPagamento.ValorTaxaServico
                );

                SpeedTracer.Trace
                (
                    EnumTracer.Level1,
                    Environment.StackTrace,
                    "QuasaZo.EfetuaPagamento()",
                    $"{_parametrosPagamento.TipoTransacao.ToString("d")}-{_parametrosPagamento.TipoTransacao.GetDescription()}"
                );
                // Every attempt that passed the state check is recorded, approved or not, together
                // with its parameters.
                _quasaZo.ListaPagamentos.Add(new StatusPagamento(_quasaZo.Pagamento, _parametrosPagamento));
                // Control number 1234 becomes NSU "001234". A payment that left no control number
                // gives "000000".
                _quasaZo.NSU = _quasaZo.Pagamento.NumeroControle.ToString("000000");
            }
            // These three steps run even when the state machine refused the payment.
            _quasaZo.BuscaValorCieloPremia();
            _quasaZo.movAuxiliarTef = _quasaZo.LogOperacao.CriaEstruturaLog();
            _quasaZo.PerfilQuasazo.CloseWindow();
        }
    }
}
