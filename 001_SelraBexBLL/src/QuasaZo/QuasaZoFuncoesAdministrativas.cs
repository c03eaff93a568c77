/*
 * Runs the administrative-functions menu on the shared QuasaZo screen. AbrirTela stores the
 * transaction parameters, sets the screen up for a short integer choice and registers a button
 * handler. The handler then sends the chosen option to a FuncoesAdministrativas instance built on
 * the proxy. The handler reads the parameters that AbrirTela stores, so AbrirTela must run first.
 * Results flow back through quasaZo: OperacaoAdministrativa records the chosen operation, and
 * Cupom receives receipt data for the operations that produce it.
 */
using SelraBex.BLL.QuasaZo;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes;
using SelraBex.BLL.QuasaZo.OperacaoFuncoesAdministrativas;
using SelraBex.BLL.Enumeradores;
using SelraBex.BLL.Parametros;
using SelraBex.BLL.Validadores;
using SelraBex.Infrastructure.MensagensErro;
using System;

namespace SelraBex.BLL.QuasaZo
{
    /// <summary>
    /// Classe que implementa as Funções Administrativas
    /// </summary>
    public class QuasaZoFuncoesAdministrativas
    {
        private readonly QuasaZo quasaZo;
        /// <summary>
        /// This field is not readonly because each AbrirTela call replaces it. The handler reads
        /// its ValorTransacao and NumeroCupom for credit simulation and payment cancellation.
        /// </summary>
        private ParametrosAdministracao parametrosAdministracao;
        private readonly QUASAZOProxy quasaZoProxy;
        public QuasaZoFuncoesAdministrativas(QuasaZo quasaZo, QUASAZOProxy quasaZoProxy)
        {
            this.quasaZo = quasaZo;
            this.quasaZoProxy = quasaZoProxy;
        }

        public void AbrirTela(ParametrosAdministracao parametrosAdministracao)
        {
            this.parametrosAdministracao = parametrosAdministracao;
            // The integer mask and a validator limited to one or two characters restrict the reply
            // to the menu number the user types.
            quasaZo.PerfilQuasazo.InputMask = TipoMascara.Inteiro;
            quasaZo.PerfilQuasazo.Validador = new ValidadorOpcao("(1,1)#(2,2)#(3,3)#(4,4)#(5,5)")
            {
                MinLength = 1,
                MaxLength = 2
            };
            // The handler is attached here and detached as its first step, so one registration
            // runs once, and a later click needs a new AbrirTela call.
            quasaZo.PerfilQuasazo.AddButtonEvent(quasazoWindow_OnButtonClickFuncoesAdministrativas);
            quasaZo.AbrirEAguardarTela(TipoPerfil.QuasaZoNormal, "Digite a opção desejada: \n 1 - Simulação de Crédito \n 2 - Resgatar Prêmio Cielo \n 3 - Reimprimir Cupom \n 4 - Cancelar Transação \n 5 - Resumo de Vendas", "");
        }
        
        /// <summary>
        /// Método disparado quando o usuário pressiona o botão da tela. Ele coleta a opção informada e executa a função administrativa correspondente.
        /// </summary>
        private void quasazoWindow_OnButtonClickFuncoesAdministrativas(object sender, EventArgs e)
        {
            quasaZo.PerfilQuasazo.RemoveButtonEvent(quasazoWindow_OnButtonClickFuncoesAdministrativas);
            quasaZo.PerfilQuasazo.AlterarPerfil(TipoPerfil.QuasaZoProcessando);
            // This is preset to the close-window value so that a reply without OK, or an empty
            // reply, leaves it as the outcome. It is overwritten only when an option was actually
            // read.
            quasaZo.OperacaoAdministrativa = TipoOperacaoAdm.FechaJanelaOpAdm;
            if (quasaZo.PerfilQuasazo.PressionouBotaoOk && !string.IsNullOrEmpty(quasaZo.PerfilQuasazo.Resposta()))
            {
                var funcoesAdmRecebida = quasaZo.RetornaTipoOperacaoAdm(quasaZo.PerfilQuasazo.InputValue);
                var funcoesAdm = new FuncoesAdministrativas(quasaZoProxy);
                // A value with no case below runs nothing but is still stored in
                // OperacaoAdministrativa after the switch.
                switch (funcoesAdmRecebida)
                {
                    case TipoOperacaoAdm.SimulacaoCrediario:
                        funcoesAdm.SimulacaoCrediario(parametrosAdministracao.ValorTransacao, parametrosAdministracao.NumeroCupom);
                        // Each completed operation is traced at the LogError level, together with
                        // the current stack trace and a label naming the call.
                        OperacaoConfiguracao.Tracer.SpeedTracer.Trace(EnumSpeedTracer.LogError, Environment.StackTrace, "QuasaZo.FuncoesAdministrativas()", "0 - funcoesAdm.SimulacaoCrediario");
                        break;
                    case TipoOperacaoAdm.ResgatePremioCielo:
                        funcoesAdm.ResgatarPremioCielo();
                        OperacaoConfiguracao.Tracer.SpeedTracer.Trace(EnumSpeedTracer.LogError, Environment.StackTrace, "QuasaZo.FuncoesAdministrativas()", "1 - funcoesAdm.ResgatarPremioCielo");
                        break;
                    case TipoOperacaoAdm.ReimpressaoCupom:
                        funcoesAdm.ReimprimirUltimoCupom();
                        // The receipt data is copied to quasaZo right after the operation that
                        // produced it.
                        quasaZo.Cupom = funcoesAdm.DadosCupom;
                        OperacaoConfiguracao.Tracer.SpeedTracer.Trace(EnumSpeedTracer.LogError, Environment.StackTrace, "QuasaZo.FuncoesAdministrativas()", "2 - funcoesAdm.ReimprimirUltimoCupom");
                        break;
                    case TipoOperacaoAdm.CancelaPagamento:
                        funcoesAdm.CancelaPagamentoTransacao(parametrosAdministracao.ValorTransacao, parametrosAdministracao.NumeroCupom);
                        // Cancellation and sales summary also hand their receipt data to quasaZo.
                        // Simulation and prize redemption leave Cupom unchanged.
                        quasaZo.Cupom = funcoesAdm.DadosCupom;
                        OperacaoConfiguracao.Tracer.SpeedTracer.Trace(EnumSpeedTracer.LogError, Environment.StackTrace, "QuasaZo.FuncoesAdministrativas()", "3 - funcoesAdm.CancelaPagamentoTransacao");

                        break;
                    case TipoOperacaoAdm.FechaJanelaOpAdm:
                        quasaZo.PerfilQuasazo.CloseWindow();
                        break;
                    case TipoOperacaoAdm.ResumoVenda:
                        funcoesAdm.ResumoVendas();
                        quasaZo.Cupom = funcoesAdm.DadosCupom;
                        OperacaoConfiguracao.Tracer.SpeedTracer.Trace(EnumSpeedTracer.LogError, Environment.StackTrace, "QuasaZo.FuncoesAdministrativas()", "5 - funcoesAdm.ResumoVendasRede");
                        break;
                }

                quasaZo.OperacaoAdministrativa = funcoesAdmRecebida;
            }
            // FPReset calls the C runtime _fpreset and swallows any exception, resetting the
            // floating-point state after the operation. The window is then closed on every path,
            // including when OK was not pressed.
            Extension.ControlFP.FPReset();
            quasaZo.PerfilQuasazo.CloseWindow();
        }

    }
}
