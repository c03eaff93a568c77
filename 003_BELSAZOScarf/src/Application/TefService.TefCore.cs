/*
 * Drives the terminal library shared through NotificadorUI.Instance.QuasaZo for card payments,
 * confirmation, undo, cancelling, receipts and pinpad images. Most public operations first check
 * that the library exists and then call TefInicializado, which configures it from the ini file
 * when its state machine is missing. Confirm and undo share ProcessarPagamentos, which hands the
 * payments to an IProcessadorPagamentos and then finalizes with LocalChamada.CONFIRMA. Receipts go
 * to a named printer through ImpressaoNaoFiscalService and fall back to a PDF saved under a
 * per-day NSU folder and opened at once.
 */
using SelraBex.BLL.QuasaZo;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.StateMachine;
using SelraBex.BLL.QuasaZo.OperacaoFuncoesAdministrativas.Cancelamento;
using System;
using System.Collections.Generic;
using System.Linq;
using BELSAZO.Scarf.ViewModels;
using BELSAZO.Scarf.Domain.TEF;
using BELSAZO.Scarf.Domain.TEF.Comprovante;
using BELSAZO.Scarf;
using BELSAZO.Scarf.Application.TEF;
using BELSAZO.Scarf.Application.TEF.Commands;
using BELSAZO.Scarf.Infrastructure.Logging;
using static BELSAZO.Scarf.Domain.TEF.TransacaoEletronicaSplitPagamentoExtension;
using static BELSAZO.Scarf.Domain.TEF.TipoTransacaoExtensions;


namespace BELSAZO.Scarf.Application
{
    /// <summary>
    /// Wraps the terminal library held in NotificadorUI.Instance.QuasaZo. Payment, confirm, undo and
    /// cancel report problems through rejections on the returned object.
    /// </summary>
    public class TefService
    {
        /// <summary>
        /// Configures the library from the ini file and then runs ProcessarQuedaDeEnergia; with no
        /// library instance, nothing happens.
        /// </summary>
        public void InstanciarTef()
        {
            var tef = NotificadorUI.Instance.QuasaZo;

            if (tef == null)
                return;

            tef.Configura(LocalChamada.ARQUIVO_INI);

            // TefInicializado inside this call configures a second time if the first Configura
            // left MaquinaEstado null.
            ProcessarQuedaDeEnergia(tef);
        }

        /// <summary>
        /// Readiness is checked on NotificadorUI's instance, not on the quasazo argument; if that
        /// check fails, nothing is set or finalized.
        /// </summary>
        public void ProcessarQuedaDeEnergia(QuasaZo quasazo)
        {
            if (!TefInicializado())
                return;

            int codigoParametro = 1021;
            string valorParametro = "1";
            int tamanhoParametro = 4;
            quasazo.DefineParametroTransacao(codigoParametro, valorParametro, tamanhoParametro);
            quasazo.FinalizaTransacao(LocalChamada.QUEDAENERGIA);
        }

        /// <summary>
        /// Iniciado stays false when there is no library or VersaoDPOS is null or empty; otherwise
        /// open payments are undone and returned in PagamentosPendentes. Rejections from that undo
        /// are not passed back.
        /// </summary>
        public TransacaoEletronicaAutenticacao Autenticar()
        {
            var autenticacao = new TransacaoEletronicaAutenticacao();
            var tef = NotificadorUI.Instance.QuasaZo;

            if (tef == null)
                return autenticacao;

            if (string.IsNullOrEmpty(tef.VersaoDPOS))
                return autenticacao;

            autenticacao.Iniciado = true;
            autenticacao.PagamentosPendentes = DesfazPagamentosEmAberto(tef);

            return autenticacao;
        }

        /// <summary>
        /// Builds a PagamentoEfetuado from each library payment, skipping those for which Criar
        /// returns null, traces each one and undoes them all with finalization. If every entry is
        /// skipped, ProcessarPagamentos rejects the empty list and FinalizaTransacao is not called.
        /// </summary>
        public List<PagamentoEfetuado> DesfazPagamentosEmAberto(QuasaZo quasazo)
        {
            var pagamentosPendentes = new List<PagamentoEfetuado>();

            if (!quasazo.ListaPagamentos.Any()) return pagamentosPendentes;

            quasazo.ListaPagamentos.ForEach(p => {
                var pendente = PagamentoEfetuado.Criar(p);
                if (pendente == null) return;
                SpeedTracer.Trace("Pagamento pendente que será desfeito: NSU: {0} | Valor: {1}", pendente.Nsu, pendente.Valor);
                pagamentosPendentes.Add(pendente);
            });

            DesfazerPagamento(pagamentosPendentes, true);

            return pagamentosPendentes;
        }

        /// <summary>
        /// Returns true when MaquinaEstado exists, else the result of Inicializar, which is true
        /// whenever Configura doesn't throw, even if MaquinaEstado is still null afterwards.
        /// Callers check for a null library first, since this dereferences it.
        /// </summary>
        public bool TefInicializado()
        {
            var quasazo = NotificadorUI.Instance.QuasaZo;

            if (quasazo.MaquinaEstado == null)
                return Inicializar();

            return quasazo.MaquinaEstado != null;
        }

        /// <summary>
        /// Any exception from Configura is swallowed and reported only as false.
        /// </summary>
        public bool Inicializar()
        {
            try
            {
                NotificadorUI.Instance.QuasaZo.Configura(LocalChamada.ARQUIVO_INI);

                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Checks run in this order: missing request, validation messages, missing library,
        /// initialization; the first failure rejects the transaction and returns it.
        /// TransacaoEletronica is built before the null check, so its constructor also receives a
        /// null request.
        /// </summary>
        public TransacaoEletronica EfetuarPagamento(TransacaoEletronicaSolicitacao solicitacao)
        {
            var transacao = new TransacaoEletronica(solicitacao);

            if (solicitacao == null)
            {
                transacao.Rejeitar("Não foram informados todos os parâmetros minimos para transação eletrônica.");
                return transacao;
            }

            var validacao = solicitacao.Validar();
            if (validacao.Any())
            {
                // All validation messages are rejected together.
                transacao.Rejeitar(validacao);
                return transacao;
            }

            var tef = NotificadorUI.Instance.QuasaZo;

            if (tef == null)
            {
                transacao.Rejeitar("Não foi possível comunicar com o sistema de TEF.");
                return transacao;
            }

            if (!TefInicializado())
            {
                transacao.Rejeitar("Sistema de TEF não foi inicializado corretamente.");
                return transacao;
            }

            var tipo = solicitacao.TipoTransacao.ObterTipoPagamento();
            var tipoOperacao = solicitacao.TipoOperacao;
            var codigoOperacao = tipoOperacao.AsCodigo();
            // The debit date moves only for PreDatada and ParceladaSemJuros; see
            // CalcularDataDebitoOperacao.
            var dataDebito = CalcularDataDebitoOperacao(tipoOperacao, solicitacao.PrazoPrimeiraParcela);

            var pagamentoEfetuado = tef.EfetuaPagamento(tipo, solicitacao.ValorTotal, 0, codigoOperacao, solicitacao.QuantidadeParcelas, 1, dataDebito, solicitacao.ValorParcela, 0, LocalChamada.PAGAMENTO, solicitacao.SplitPagamento.ObterParametrosVitrine());
            if (!pagamentoEfetuado)
            {
                transacao.Rejeitar("Pagamento não efetuado, verifique detalhes no sistema TEF.");
                return transacao;
            }

            if (tef.movAuxiliarTef == null)
            {
                transacao.Rejeitar("Falha ao resgatar o retorno da transação TEF.");
                return transacao;
            }

            // NSU, receipt text and movAuxiliarTef are read from the library instance's state
            // after the call, not from its return value.
            transacao.Autorizar(tef.NSU, tef.CapturaTextoComprovante(0), tef.movAuxiliarTef);

            return transacao;
        }

        /// <summary>
        /// Confirmation always finalizes afterwards; undo finalizes only when asked.
        /// </summary>
        public TransacaoEletronicaConfirmacao ConfirmarPagamento(List<PagamentoEfetuado> pagamentos)
        {
            var confirmacao = new TransacaoEletronicaConfirmacao(pagamentos);
            var processador = new ConfirmadorPagamentos();

            ProcessarPagamentos(confirmacao, true, processador);

            return confirmacao;
        }

        public TransacaoEletronicaConfirmacao DesfazerPagamento(List<PagamentoEfetuado> pagamentos, bool finalizar)
        {
            var confirmacao = new TransacaoEletronicaConfirmacao(pagamentos);
            var processador = new DesfazedorPagamentos();

            ProcessarPagamentos(confirmacao, finalizar, processador);

            return confirmacao;
        }

        /// <summary>
        /// Cancellation is rejected on a missing library, on failed initialization, or on a null
        /// result from the library's own cancel flow.
        /// </summary>
        public TransacaoEletronicaCancelamento CancelarTransacao()
        {
            var cancelamento = new TransacaoEletronicaCancelamento();
            var tef = NotificadorUI.Instance.QuasaZo;

            if (tef == null)
            {
                cancelamento.Rejeitar("Não foi possível comunicar com o sistema de TEF.");
                return cancelamento;
            }

            if (!TefInicializado())
            {
                cancelamento.Rejeitar("Sistema de TEF não foi inicializado corretamente.");
                return cancelamento;
            }

            PagamentoCancelamento pagamentoCancelamento = tef.CancelarTransacao();
            if (pagamentoCancelamento == null)
            {
                cancelamento.Rejeitar("Não foi possível concluir o processo de cancelamento.");
                return cancelamento;
            }

            // The control number is padded to six digits: 42 becomes "000042", and a number longer
            // than six digits keeps all of them.
            cancelamento.Confirmar(pagamentoCancelamento.NumeroControle.ToString("000000"), pagamentoCancelamento.GeraCupom(), new Logs(QuasaZo.QUASAZOProxy).CriaEstruturaLog());

            return cancelamento;
        }

        /// <summary>
        /// Returns false when there is no library, no initialization or an empty last receipt. True
        /// means printing or PDF output was attempted, not that it succeeded.
        /// </summary>
        public bool ImprimirUltimoComprovante(string nomeImpressora, EmpresaComprovante empresa)
        {
            var tef = NotificadorUI.Instance.QuasaZo;
            if (tef == null)
                return false;

            if (!TefInicializado())
                return false;

            var ultimoComprovante = tef.ImprimirUltimoComprovante();
            if (string.IsNullOrEmpty(ultimoComprovante))
                return false;

            // The NSU "COMPROVANTE" names the PDF when printing fails and the receipt text yields
            // no NSU.
            var command = new ImprimirComprovanteTefCommand() { Empresa = empresa, NomeImpressora = nomeImpressora, Nsu = "COMPROVANTE", TextoComprovante = ultimoComprovante };
            ImprimirComprovante(command);

            return true;
        }

        /// <summary>
        /// Rejections return before the processor runs and before finalizing. An exception from the
        /// processor skips FinalizaTransacao. Finalization uses LocalChamada.CONFIRMA for undo as
        /// well as for confirm.
        /// </summary>
        public void ProcessarPagamentos(TransacaoEletronicaConfirmacao confirmacao, bool finalizar, IProcessadorPagamentos processador)
        {
            var tef = NotificadorUI.Instance.QuasaZo;

            if (tef == null)
            {
                confirmacao.Rejeitar("Não foi possível comunicar com o sistema de TEF.");
                return;
            }

            if (!TefInicializado())
            {
                confirmacao.Rejeitar("Sistema de TEF não foi inicializado corretamente.");
                return;
            }

            // A null list and an empty list are rejected the same way.
            if (confirmacao.Pagamentos == null || !confirmacao.Pagamentos.Any())
            {
                confirmacao.Rejeitar("Não foram informados os pagamentos para confirmação.");
                return;
            }

            processador.Executar(confirmacao);

            var localChamada = LocalChamada.CONFIRMA;

            if (finalizar)
                tef.FinalizaTransacao(localChamada);
        }

        /// <summary>
        /// Other operation types ignore prazo. With prazo 30 the date is 30 days after now at the
        /// same time of day; a negative prazo moves it back.
        /// </summary>
        private DateTime CalcularDataDebitoOperacao(TipoOperacao tipoOperacao, int prazo)
        {
            var agora = DateTime.Now;
            // Preda datada ou parcelada sem juros
            if (tipoOperacao == TipoOperacao.PreDatada || tipoOperacao == TipoOperacao.ParceladaSemJuros)
                return agora.AddDays(prazo);
            return agora;
        }

        /// <summary>
        /// Overwrites ImagemPinPad/qrBeltaro.png under the current directory, then shows it. Any
        /// exception or a non-zero library result gives false.
        /// </summary>
        public bool ExibirImagemPinpad(ExibirImagemPinpadTefCommand command)
        {
            var quasazo = NotificadorUI.Instance.QuasaZo;

            try
            {
                // The file path is joined with a backslash, so it is Windows-style; the folder is
                // created if absent.
                string diretorioImagem = System.IO.Path.Combine(Environment.CurrentDirectory, "ImagemPinPad");
                System.IO.Directory.CreateDirectory(diretorioImagem);
                string caminhoImagem = diretorioImagem + "\\qrBeltaro.png";
                SalvarQRCodeComoPNG(command.QrCode, caminhoImagem);
                if (quasazo.ExibirImagemPinPad(command.Token, caminhoImagem) == 0)
                {
                    return true;
                }
            }
            catch
            { }
            return false;
        }

        /// <summary>
        /// Returns true only for a library result of 0. There is no try block here, so exceptions
        /// reach the caller, unlike in ExibirImagemPinpad.
        /// </summary>
        public bool ApagarImagemPinpad()
        {
            var quasazo = NotificadorUI.Instance.QuasaZo;

            if (quasazo.ApagarImagemQuasaZo() == 0)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Prints only when a printer name is given; an empty name or a false print result sends
        /// the receipt to a PDF instead. The PDF file name is the NSU from
        /// ImpressaoComprovamenteTef, else command.Nsu; if both are empty, the file is just ".pdf".
        /// </summary>
        public void ImprimirComprovante(ImprimirComprovanteTefCommand command)
        {
            var imprimiu = false;
            var impressao = new ImpressaoComprovamenteTef(command.TextoComprovante, command.Empresa);

            if (!string.IsNullOrEmpty(command.NomeImpressora))
                imprimiu = new ImpressaoNaoFiscalService().Imprimir(new ImpressaoNaoFiscalViewModel() { NomeImpressora = command.NomeImpressora, Conteudo = impressao.Comprovante });

            if (!imprimiu)
            {
                var filename = impressao.Nsu;

                if (string.IsNullOrEmpty(filename))
                    filename = command.Nsu;

                GerarPdf(filename, impressao.Comprovante);
            }
        }

        /// <summary>
        /// Only the two spacer tags and ENTER are translated; any other markup is drawn as text.
        /// Output is one page, with the text in a 5.4 by 20 cm box placed 10 points from the top
        /// left.
        /// </summary>
        public void GerarPdf(string filename, string texto)
        {
            string quebraLinha = "\n";
            texto = texto.Replace("<SPACER_18/>", "");
            texto = texto.Replace("<SPACER_16/>", "");
            texto = texto.Replace("<ENTER/>", quebraLinha);

            var doc = new PdfSharp.Pdf.PdfDocument();
            var page = doc.AddPage();
            var xGraphics = PdfSharp.Drawing.XGraphics.FromPdfPage(page);

            var options = new PdfSharp.Drawing.XPdfFontOptions(PdfSharp.Pdf.PdfFontEncoding.Unicode);
            var font = new PdfSharp.Drawing.XFont("Times New Roman", 8, PdfSharp.Drawing.XFontStyle.Regular, options);
            var tf = new PdfSharp.Drawing.Layout.XTextFormatter(xGraphics);

            var rect = new PdfSharp.Drawing.XRect(10, 10, PdfSharp.Drawing.XUnit.FromCentimeter(5.4), PdfSharp.Drawing.XUnit.FromCentimeter(20));
            xGraphics.DrawRectangle(PdfSharp.Drawing.XBrushes.White, rect);
            tf.DrawString(texto, font, PdfSharp.Drawing.XBrushes.Black, rect, PdfSharp.Drawing.XStringFormats.TopLeft);

            // Contains is case-sensitive and matches anywhere: "A.PDF" becomes "A.PDF.pdf", while
            // "a.pdf.txt" is left as it is.
            if (!filename.Contains(".pdf"))
                filename += ".pdf";

            var dir = ObterDiretorioComprovantes();

            // With no directory, the document is dropped unsaved and nothing is opened.
            if (string.IsNullOrEmpty(dir))
                return;

            var caminho = dir + "/" + filename;
            doc.Save(caminho);

            // Asks the operating system to open the saved file with its associated program.
            System.Diagnostics.Process.Start(caminho);
        }

        /// <summary>
        /// Any failure while creating the folder gives an empty string, which GerarPdf treats as
        /// do-not-save.
        /// </summary>
        public string ObterDiretorioComprovantes()
        {
            var diretorio = string.Empty;
            try
            {
                diretorio = GerarDiretorioComprovantes();
            }
            catch { }

            return diretorio;
        }

        private string GerarDiretorioComprovantes()
        {
            // One folder per day under BaseDirectory/NSU, named with a two-digit year, month and
            // day; CreateDirectory also creates NSU if it is missing.
            var hojeFormatado = DateTime.Now.ToString("yy-MM-dd");
            var diretorio = AppDomain.CurrentDomain.BaseDirectory + "/NSU" + "/" + hojeFormatado;
            if (!System.IO.Directory.Exists(diretorio))
            {
                System.IO.Directory.CreateDirectory(diretorio);
            }
            return diretorio;
        }

        /// <summary>
        /// Error correction level H, one pixel per module, two-module quiet zone, rescaled to 200
        /// by 200 pixels. Failures are passed on to the caller.
        /// </summary>
        private void SalvarQRCodeComoPNG(string stringQRCode, string caminhoArquivo)
        {
            var qrEncoder = new Gma.QrCodeNet.Encoding.QrEncoder(Gma.QrCodeNet.Encoding.ErrorCorrectionLevel.H);

            var qrCode = qrEncoder.Encode(stringQRCode);
            var renderer = new Gma.QrCodeNet.Encoding.Windows.Render.GraphicsRenderer(

                    new Gma.QrCodeNet.Encoding.Windows.Render.FixedModuleSize(
                    1, Gma.QrCodeNet.Encoding.Windows.Render.QuietZoneModules.Two),
                    System.Drawing.Brushes.Black,
                    System.Drawing.Brushes.White);

            using (var ms = new System.IO.MemoryStream())
            {
                // The resized Bitmap is made inside the using block because an image loaded with
                // Image.FromStream needs its stream to stay open.
                renderer.WriteToStream(qrCode.Matrix, System.Drawing.Imaging.ImageFormat.Png, ms);

                var imagemRedimensionada = new System.Drawing.Bitmap(System.Drawing.Image.FromStream(ms), 200, 200);

                //imagem como arquivo - caminho passado por parâmetro
                imagemRedimensionada.Save(caminhoArquivo, System.Drawing.Imaging.ImageFormat.Png);
            }
        }
    }
}
