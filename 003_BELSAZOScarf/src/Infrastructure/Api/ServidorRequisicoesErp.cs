/*
 * Serves the ERP's HTTP requests. Iniciar builds the single instance and starts a background
 * thread that accepts connections and hands each one to the thread pool; Atender reads the body,
 * picks the route by path, runs it and writes the reply. Routes that need WPF or the TEF library
 * go through EmSta, which queues them on one shared STA thread and blocks the pool thread until
 * the work ends. Any error is rethrown on the pool thread, so it still becomes an error reply.
 */
using BELSAZO.Scarf.Application;
using BELSAZO.Scarf.Application.TEF.Commands;
using BELSAZO.Scarf.DataContracts;
using BELSAZO.Scarf.DataContracts.ViewModels;
using BELSAZO.Scarf.Domain.TEF;
using BELSAZO.Scarf.Helpers;
using BELSAZO.Scarf.Infrastructure.Logging;
using BELSAZO.Scarf.ViewModels;
using BELSAZO.Scarf.ViewModels.Erp;
using Newtonsoft.Json;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.ExceptionServices;
using System.Text;
using System.Threading;

namespace BELSAZO.Scarf.Infrastructure.Api
{
    /// <summary>
    /// Entry of the ERP's requests: an HttpListener on http://localhost:{PortaRequisicoesErp}/ with one
    /// route per request. The JSON body is read into the request's model, converted to the typed view
    /// model and handed to its service; the result goes back as JSON, and an exception as
    /// ResultErroApiViewModel with status 500. The program's start calls Iniciar and its exit Parar.
    /// </summary>
    public class ServidorRequisicoesErp
    {
        /// <summary>
        /// Only one server per process; Iniciar and Parar check and set this field.
        /// </summary>
        private static ServidorRequisicoesErp _instancia;

        private readonly HttpListener _ouvinte = new HttpListener();
        private readonly Dictionary<string, Func<string, object>> _rotas;

        public static void Iniciar()
        {
            // A second call is ignored while the server is running.
            if (_instancia != null)
                return;

            _instancia = new ServidorRequisicoesErp(AppConfig.Instance.PortaRequisicoesErp);
            _instancia.Abrir();
        }

        public static void Parar()
        {
            if (_instancia == null)
                return;

            // Closing the listener makes the pending GetContext throw, which ends the loop in
            // Escutar.
            _instancia._ouvinte.Close();
            _instancia = null;
        }

        private ServidorRequisicoesErp(int porta)
        {
            // With only this prefix, the listener accepts only requests whose host is localhost on
            // the configured port.
            _ouvinte.Prefixes.Add($"http://localhost:{porta}/");
            // Keys have no leading or trailing slash because Atender trims the path, and case is
            // ignored, so "/API/TEF/Pagamento/" finds api/tef/pagamento. Routes written as blocks
            // answer true after the call. Routes wrapped in EmSta run on the shared STA thread;
            // the rest run on the pool thread that took the request.
            _rotas = new Dictionary<string, Func<string, object>>(StringComparer.OrdinalIgnoreCase)
            {
                ["api/impressao/cheque"] = corpo => { new ImpressaoChequeService().ImprimirCheque(ConversorRequisicoesErp.Converter(Ler<ImpressaoChequeErpViewModel>(corpo))); return true; },
                ["api/impressao/cheque/texto"] = corpo => { new ImpressaoChequeService().ImprimirTextoNaoFormatado(ConversorRequisicoesErp.Converter(Ler<ImpressaoTextoEmChequeErpViewModel>(corpo))); return true; },
                ["api/impressao/naofiscal"] = corpo => new ImpressaoNaoFiscalService().Imprimir(ConversorRequisicoesErp.Converter(Ler<ImpressaoNaoFiscalErpViewModel>(corpo))),
                ["api/impressao/naofiscal/imagem"] = corpo => new ImpressaoNaoFiscalService().ImprimirImagem(Ler<ImpressaoNaoFiscalImagemViewModel>(corpo)),
                ["api/impressao/termica"] = corpo => { new ImpressaoTermicaService().Imprimir(ConversorRequisicoesErp.Converter(Ler<ImpressaoTermicaErpViewModel>(corpo))); return true; },
                ["api/impressao/padrao"] = corpo => EmSta(() => { new ImpressoraPadraoWindowsService().Imprimir(Ler<ImpressoraPadraoWindowsErpViewModel>(corpo).Texto); return true; }),

                ["api/biometria/cadastro"] = corpo => new LeituraBiometricaService().ChamarFuncionalidadeDeCadastroDoLeitorBiometrico(),
                ["api/biometria/captura"] = corpo => new LeituraBiometricaService().ChamarFuncionalidadeDeCapturaDoLeitorBiometrico(),
                ["api/biometria/verificacao"] = corpo => VerificarBiometria(Ler<VerificaBiometriaViewModel>(corpo)),
                ["api/webcam/foto"] = corpo => { Ler<CapturarFotoWebcamErpViewModel>(corpo); return new WebCamService().ExibirTelaDeWebCam(); },

                ["api/tef/autenticacao"] = corpo => EmSta(() => new TefService().Autenticar()),
                ["api/tef/pagamento"] = corpo => EmSta(() => EfetuarPagamento(Ler<EfetuarPagamentoTefCommand>(corpo))),
                ["api/tef/confirmacao"] = corpo => EmSta(() => ConfirmarPagamento(Ler<ConfirmarPagamentoCommand>(corpo))),
                ["api/tef/desfazimento"] = corpo => EmSta(() => { var command = Ler<DesfazerPagamentoCommand>(corpo); return new TefService().DesfazerPagamento(command.Pagamentos, command.FinalizarAposDesfazer); }),
                ["api/tef/cancelamento"] = corpo => EmSta(() => CancelarTransacao(Ler<CancelarTransacaoTefCommand>(corpo))),
                ["api/tef/reimpressao"] = corpo => EmSta(() => { var command = Ler<ReimprimirComprovanteCommand>(corpo); return new TefService().ImprimirUltimoComprovante(command.NomeImpressora, command.Empresa); }),
                ["api/tef/comprovante"] = corpo => { new TefService().ImprimirComprovante(Ler<ImprimirComprovanteTefCommand>(corpo)); return true; },
                ["api/tef/pinpad/imagem"] = corpo => EmSta(() => new TefService().ExibirImagemPinpad(Ler<ExibirImagemPinpadTefCommand>(corpo))),
                ["api/tef/pinpad/imagem/apagar"] = corpo => EmSta(() => new TefService().ApagarImagemPinpad()),
            };
        }

        private void Abrir()
        {
            // The listener starts before the thread, so IsListening is already true when the loop
            // first checks it; as a background thread, it does not keep the process alive.
            _ouvinte.Start();
            new Thread(Escutar) { IsBackground = true, Name = "ServidorRequisicoesErp" }.Start();
        }

        private void Escutar()
        {
            while (_ouvinte.IsListening)
            {
                HttpListenerContext contexto;
                try
                {
                    contexto = _ouvinte.GetContext();
                }
                catch (Exception)
                {
                    // GetContext throws once Parar closes the listener, and the thread then ends.
                    return;
                }
                // Each request is served on the thread pool, so a slow request does not stop new
                // ones from being accepted.
                ThreadPool.QueueUserWorkItem(_ => Atender(contexto));
            }
        }

        private void Atender(HttpListenerContext contexto)
        {
            // The query string is not part of AbsolutePath; e.g. /api/tef/pagamento/?x=1 gives
            // api/tef/pagamento.
            string rota = contexto.Request.Url.AbsolutePath.Trim('/');
            HttpStatusCode status = HttpStatusCode.OK;
            object resultado;
            try
            {
                string corpo;
                // The body is read as UTF-8 whatever encoding the request declares.
                using (var leitor = new StreamReader(contexto.Request.InputStream, Encoding.UTF8))
                    corpo = leitor.ReadToEnd();

                SpeedTracer.Trace("Requisição do ERP: {0} {1}", rota, corpo);

                if (!_rotas.TryGetValue(rota, out var acao))
                {
                    status = HttpStatusCode.NotFound;
                    resultado = new ResultErroApiViewModel() { Mensagem = "Requisição desconhecida: " + rota };
                }
                else
                {
                    // Any exception from the route, including one rethrown by EmSta, falls to the
                    // catch below.
                    resultado = acao(corpo);
                }
            }
            catch (Exception ex)
            {
                // A task's Result, as used in VerificarBiometria, wraps the error in an
                // AggregateException; when there is a single inner error, that one is logged and
                // returned, so the ERP gets the real message.
                if (ex is AggregateException agregada && agregada.InnerExceptions.Count == 1)
                    ex = agregada.InnerException;

                SpeedTracer.Trace("Erro na requisição do ERP {0}: {1}", rota, ex.ToString());
                status = HttpStatusCode.InternalServerError;
                resultado = new ResultErroApiViewModel() { Mensagem = ex.Message, Excecao = ex };
            }

            // Kept apart from the request's try so that a failure while answering, such as a
            // closed connection, is only logged.
            try
            {
                byte[] resposta = Encoding.UTF8.GetBytes(Serializar(resultado));
                contexto.Response.StatusCode = (int)status;
                contexto.Response.ContentType = "application/json; charset=utf-8";
                contexto.Response.ContentLength64 = resposta.Length;
                contexto.Response.OutputStream.Write(resposta, 0, resposta.Length);
                contexto.Response.Close();
            }
            catch (Exception ex)
            {
                SpeedTracer.Trace("Erro ao responder ao ERP: {0}", ex.Message);
            }
        }

        private static string Serializar(object resultado)
        {
            try
            {
                // The fallback applies only to ResultErroApiViewModel; any other result that fails
                // to serialize throws to the second catch in Atender, which only logs it.
                return JsonConvert.SerializeObject(resultado);
            }
            catch (Exception) when (resultado is ResultErroApiViewModel erro)
            {
                // Some exceptions carry data that does not serialize; the message still goes back.
                return JsonConvert.SerializeObject(new ResultErroApiViewModel() { Mensagem = erro.Mensagem });
            }
        }

        private static T Ler<T>(string corpo)
        {
            // A body that deserializes to null, such as the JSON literal null, is refused with an
            // ArgumentException, which becomes a 500 reply.
            var requisicao = JsonConvert.DeserializeObject<T>(corpo);

            if (requisicao == null)
                throw new ArgumentException("Requisição sem dados.");

            return requisicao;
        }

        /// <summary>
        /// One thread in a single-threaded apartment for what needs WPF (printing, the TEF and webcam
        /// windows), taking its requests in turn. The TEF library (NotificadorUI.Instance.QuasaZo) keeps
        /// its screen, and the screen's option list, on the thread that first shows it, and drives a
        /// single terminal.
        /// </summary>
        private static readonly BlockingCollection<Action> _filaSta = IniciarThreadSta();

        /// <summary>
        /// Runs once, when the static field is initialised; the thread then takes queued actions
        /// one at a time, in order, for the life of the process.
        /// </summary>
        private static BlockingCollection<Action> IniciarThreadSta()
        {
            var fila = new BlockingCollection<Action>();
            var thread = new Thread(() =>
            {
                foreach (var acao in fila.GetConsumingEnumerable())
                    acao();
            }) { IsBackground = true, Name = "ServidorRequisicoesErp STA" };
            // The apartment state must be set before Start, and WPF windows need an STA thread.
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            return fila;
        }

        /// <summary>
        /// Queues the work on the STA thread and blocks the calling pool thread until it ends. A
        /// request waits behind any earlier one still running; e.g. a reprint request waits until a
        /// running payment returns.
        /// </summary>
        private static object EmSta(Func<object> acao)
        {
            object resultado = null;
            ExceptionDispatchInfo erro = null;
            using (var concluida = new ManualResetEventSlim())
            {
                _filaSta.Add(() =>
                {
                    try
                    {
                        resultado = acao();
                    }
                    catch (Exception ex)
                    {
                        // ExceptionDispatchInfo keeps the original stack trace when the error is
                        // rethrown on the calling thread.
                        erro = ExceptionDispatchInfo.Capture(ex);
                    }
                    finally
                    {
                        // Set in finally so the caller is released even when the action throws.
                        concluida.Set();
                    }
                });
                concluida.Wait();
            }

            // Rethrown only after the wait, on the caller's thread, where Atender turns it into a
            // 500 reply.
            erro?.Throw();
            return resultado;
        }

        private static bool VerificarBiometria(VerificaBiometriaViewModel verificacao)
        {
            // Blocks on the task; an error arrives as an AggregateException, which Atender
            // unwraps.
            return new LeituraBiometricaService().ChamarFuncionalidadeDeVerificacaoDeBiometria(verificacao.IdCliente, verificacao.Biometria, verificacao.Token, verificacao.UrlCrm).Result;
        }

        /// <summary>
        /// A rejected payment goes back as an error with the reasons.
        /// </summary>
        private static TefPagamentoRealizadoViewModel EfetuarPagamento(EfetuarPagamentoTefCommand command)
        {
            // SplitPagamento is not filled from the command, so it stays null.
            var transacao = new TefService().EfetuarPagamento(new TransacaoEletronicaSolicitacao()
            {
                ValorTotal = command.ValorTotal,
                ValorParcela = command.ValorParcela,
                QuantidadeParcelas = command.QuantidadeParcelas,
                PrazoPrimeiraParcela = command.PrazoPrimeiraParcela,
                TipoOperacao = command.TipoOperacao,
                TipoTransacao = command.TipoTransacao
            });

            // A refused payment becomes an exception whose message joins the reasons with spaces,
            // so the ERP receives that text in a 500 reply.
            if (!transacao.Autorizada)
                throw new InvalidOperationException(string.Join(" ", transacao.Rejeicoes.Select(r => r.Motivo)));

            return new TefPagamentoRealizadoViewModel()
            {
                NSU = transacao.Nsu,
                CodigoAutorizacao = transacao.CodigoAutorizacao,
                CNPJAdquirente = transacao.CNPJAdquirente,
                CodigoBandeira = transacao.CodigoBandeira,
                TextoComprovante = transacao.TextoComprovante
            };
        }

        /// <summary>
        /// The confirmed payments' receipts are printed (or saved as PDF) with the command's printer
        /// and company.
        /// </summary>
        private static TransacaoEletronicaConfirmacao ConfirmarPagamento(ConfirmarPagamentoCommand command)
        {
            var tefService = new TefService();
            var confirmacao = tefService.ConfirmarPagamento(command.Pagamentos);

            // Receipts print only when no payment was rejected, one for each payment that has slip
            // text; a printing error reaches Atender as a 500 even though the confirmation has
            // already been made.
            if (!confirmacao.Rejeicoes.Any())
                foreach (var pagamento in confirmacao.Pagamentos.Where(p => !string.IsNullOrEmpty(p.TextoComprovante)))
                    tefService.ImprimirComprovante(new ImprimirComprovanteTefCommand() { Nsu = pagamento.Nsu, TextoComprovante = pagamento.TextoComprovante, NomeImpressora = command.NomeImpressora, Empresa = command.Empresa });

            return confirmacao;
        }

        /// <summary>
        /// The cancellation receipt is printed (or saved as PDF) with the command's printer and company.
        /// </summary>
        private static TransacaoEletronicaCancelamento CancelarTransacao(CancelarTransacaoTefCommand command)
        {
            var tefService = new TefService();
            var cancelamento = tefService.CancelarTransacao();

            // Printed only for a cancellation with no rejection that returned a slip.
            if (!cancelamento.Rejeicoes.Any() && !string.IsNullOrEmpty(cancelamento.Comprovante))
                tefService.ImprimirComprovante(new ImprimirComprovanteTefCommand() { Nsu = cancelamento.Nsu, TextoComprovante = cancelamento.Comprovante, NomeImpressora = command.NomeImpressora, Empresa = command.Empresa });

            return cancelamento;
        }
    }
}
