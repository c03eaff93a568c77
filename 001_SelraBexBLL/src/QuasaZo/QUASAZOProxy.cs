/*
 * Wraps a native payment library behind a .NET class. Each nested delegate type describes one
 * stdcall export, and each field binds one export when the object is built, through
 * DPOSConfig.DPOSInitialize.GetDelegateFromDLL, or through GetDelegateFromDLLPinPad for the pin
 * pad entries. The public methods turn .NET values into the fixed-width text the exports take:
 * zero-padded digit strings for amounts, coupon numbers and counts, and space-padded fields for
 * flags and reserved blocks, all passed as StringBuilder buffers. Sale, cancellation and summary
 * methods hand back a numeroControle builder through an out parameter, which callers can then pass
 * to the confirm and undo methods. Most methods return the native int result unchanged, while a
 * few catch exceptions and fall back to an empty string, "0" or nothing.
 */
using System;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao;
using SelraBex.BLL.Parametros;

namespace SelraBex.BLL.QuasaZo
{
    /// <summary>
    /// Every instance looks up all entry points again in its field initializers, which run in
    /// declaration order before any constructor body. Each lookup result is cast once, so a result
    /// of the wrong delegate type throws InvalidCastException while the object is being built. A
    /// null result passes the cast and only fails when that method is called.
    /// </summary>
    public class QUASAZOProxy
    {
        /// <summary>
        /// No delegate here sets a CharSet, so it defaults to ANSI. Each StringBuilder argument is
        /// passed as a writable buffer sized by its capacity, and whatever the callee writes into
        /// it is copied back after the call.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int ConfiguraFluxoExternoQUASAZO5();
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int ConfiguraModoDesfazimento(int modoDesfazimento);

        /// <summary>
        /// valorParametro goes to the export as a read-only ANSI string; its length comes
        /// separately from the caller, not from the string.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int DefineParametroTransacao(int codigoParametro, string valorParametro, int tamanhoParametro);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int FinalizaDPOS();
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int FinalizaTransacao();

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int IdentificacaoAutomacaoComercial(StringBuilder AutomationName, StringBuilder AutomationVersion, StringBuilder Filler);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int InicializaDPOS();
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate void ObtemLogUltimaTransacao(StringBuilder TransactionLog);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate void VersaoDPOS(StringBuilder versao);

        /// <summary>
        /// The control number starts empty and is filled by the export; it is the same kind of
        /// buffer the confirm and undo exports take.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int TransacaoCancelamentoPagamento(StringBuilder ControlNumber);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int TransacaoCancelamentoPagamentoCompleta(StringBuilder TransactionValue, StringBuilder SaleCuponNumber, StringBuilder ControlNumber, StringBuilder AllowChanges, StringBuilder Filler);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int ConfirmaCartaoCredito(StringBuilder ControlNumber);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int TransacaoReimpressaoCupom();

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int TransacaoResgatePremio(StringBuilder CuponNumber, StringBuilder ControlNumber);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int TransacaoResumoVenda(StringBuilder numeroControle);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int TransacaoSimulacaoCrediario(StringBuilder TransactionValue, StringBuilder CuponNumber, StringBuilder ControlNumber);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int TransacaoCartaoCompraSaqueCompleta(StringBuilder PurchaseValue, StringBuilder WithdrawValue, StringBuilder CuponNumber, StringBuilder ControlNumber, StringBuilder AllowChanges);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int ConfirmaCartaoDebito(StringBuilder ControlNumber);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int TransacaoCartaoCredito(StringBuilder TransactionValue, StringBuilder CuponNumber, StringBuilder ControlNumber);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int TransacaoCartaoCreditoCompleta(StringBuilder TransactionValue, StringBuilder CuponNumber, StringBuilder ControlNumber, StringBuilder OperationType, StringBuilder InstalmentTotal, StringBuilder InstalmentValue, StringBuilder ServiceTaxValue, StringBuilder AllowChanges, StringBuilder Filler);

        /// <summary>
        /// The split variants take the credit and debit parameters in the same order, followed by
        /// two count/record pairs: one for the item list, one for the receiver list.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int TransacaoCartaoCreditoCompletaSplit(StringBuilder pValorTransacao, StringBuilder pNumeroCupom, StringBuilder pNumeroControle, StringBuilder pTipoOperacao, StringBuilder pNumeroParcelas, StringBuilder pValorParcela, StringBuilder pValorTaxaServico, StringBuilder pPermiteAlteracao, StringBuilder pReservado, StringBuilder pQuantidadeItensSplit, StringBuilder pItensSplit, StringBuilder pQuantidadeRecebedoresSplit, StringBuilder pRecebedoresSplit);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int TransacaoCartaoDebito(StringBuilder TransactionValue, StringBuilder CuponNumber, StringBuilder ControlNumber);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int TransacaoCartaoDebitoCompleta(StringBuilder TransactionValue, StringBuilder CuponNumber, StringBuilder ControlNumber, StringBuilder OperationType, StringBuilder InstalmentTotal, StringBuilder CurrentInstalment, StringBuilder DebtDate, StringBuilder InstalmentValue, StringBuilder ServiceTaxValue, StringBuilder AllowChanges, StringBuilder Filler);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int TransacaoCartaoDebitoCompletaSplit(StringBuilder pValorTransacao, StringBuilder pNumeroCupom, StringBuilder pNumeroControle, StringBuilder pTipoOperacao, StringBuilder pNumeroParcelas, StringBuilder pSequenciaParcela, StringBuilder pDataDebito, StringBuilder pValorParcela, StringBuilder pValorTaxaServico, StringBuilder pPermiteAlteracao, StringBuilder pReservado, StringBuilder pQuantidadeItensSplit, StringBuilder pItensSplit, StringBuilder pQuantidadeRecebedoresSplit, StringBuilder pRecebedoresSplit);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int TransacaoCartaoCrediarioCompleta(StringBuilder TransactionValue, StringBuilder CuponNumber, StringBuilder ControlNumber, StringBuilder InstalmentTotal, StringBuilder DebtDate, StringBuilder InstalmentValue, StringBuilder EntryPaymentValue, StringBuilder AllowChanges, StringBuilder Filler);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int TransacaoCartaoVoucherCompleta(StringBuilder TransactionValue, StringBuilder CuponNumber, StringBuilder ControlNumber, StringBuilder Filler);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int ConfirmaCartaoVoucher(StringBuilder ControlNumber);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int DesfazCartao(StringBuilder ControlNumber);

        /// <summary>
        /// A byte array is blittable, so it is pinned rather than copied and the export writes
        /// straight into the caller's array; buscarTransacaoEspecial reads its result back from
        /// that array.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int TransacaoEspecial(int iCodigoTransacao, byte[] dados);

        /// <summary>
        /// Used only as the capacity of the buffer in LogUltimaTransacao, which caps how many
        /// characters the export can write back there.
        /// </summary>
        const int uiTamEstendidoTEF = 257;

        /// <summary>
        /// The string in each lookup is the export name; it is separate from the delegate type
        /// name, and in one case below the two differ.
        /// </summary>
        InicializaDPOS _inicializaDPOS = (InicializaDPOS)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("InicializaDPOS", typeof(InicializaDPOS));
        FinalizaDPOS _finalizaDPOS = (FinalizaDPOS)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("FinalizaDPOS", typeof(FinalizaDPOS));
        IdentificacaoAutomacaoComercial _identificacaoAutomacaoComercial = (IdentificacaoAutomacaoComercial)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("IdentificacaoAutomacaoComercial", typeof(IdentificacaoAutomacaoComercial));
        ConfiguraModoDesfazimento _configuraModoDesfazimento = (ConfiguraModoDesfazimento)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("ConfiguraModoDesfazimento", typeof(ConfiguraModoDesfazimento));


        VersaoDPOS _versaoDPOS = (VersaoDPOS)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("VersaoDPOS", typeof(VersaoDPOS));

        ObtemLogUltimaTransacao _obtemLogUltimaTransacao = (ObtemLogUltimaTransacao)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("ObtemLogUltimaTransacao", typeof(ObtemLogUltimaTransacao));
        FinalizaTransacao _finalizaTransacao = (FinalizaTransacao)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("FinalizaTransacao", typeof(FinalizaTransacao));

        TransacaoCancelamentoPagamento _transacaoCancelamentoPagamento = (TransacaoCancelamentoPagamento)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("TransacaoCancelamentoPagamento", typeof(TransacaoCancelamentoPagamento));
        TransacaoCancelamentoPagamentoCompleta _transacaoCancelamentoPagamentoCompleta = (TransacaoCancelamentoPagamentoCompleta)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("TransacaoCancelamentoPagamentoCompleta", typeof(TransacaoCancelamentoPagamentoCompleta));

        ConfirmaCartaoCredito _confirmaCartaoCredito = (ConfirmaCartaoCredito)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("ConfirmaCartaoCredito", typeof(ConfirmaCartaoCredito));

        TransacaoReimpressaoCupom _transacaoReimpressaoCupom = (TransacaoReimpressaoCupom)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("TransacaoReimpressaoCupom", typeof(TransacaoReimpressaoCupom));
        TransacaoResgatePremio _transacaoResgatePremio = (TransacaoResgatePremio)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("TransacaoResgatePremio", typeof(TransacaoResgatePremio));
        /// <summary>
        /// The export is looked up under the plural name "TransacaoResumoVendas", not the singular
        /// delegate name, so renaming either one changes which entry point gets bound.
        /// </summary>
        TransacaoResumoVenda _transacaoResumoVenda = (TransacaoResumoVenda)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("TransacaoResumoVendas", typeof(TransacaoResumoVenda));
        TransacaoSimulacaoCrediario _transacaoSimulacaoCrediario = (TransacaoSimulacaoCrediario)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("TransacaoSimulacaoCrediario", typeof(TransacaoSimulacaoCrediario));

        TransacaoCartaoCompraSaqueCompleta _transacaoCartaoCompraSaqueCompleta = (TransacaoCartaoCompraSaqueCompleta)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("TransacaoCartaoCompraSaqueCompleta", typeof(TransacaoCartaoCompraSaqueCompleta));
        ConfirmaCartaoDebito _confirmaCartaoDebito = (ConfirmaCartaoDebito)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("ConfirmaCartaoDebito", typeof(ConfirmaCartaoDebito));

        TransacaoCartaoCredito _transacaoCartaoCredito = (TransacaoCartaoCredito)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("TransacaoCartaoCredito", typeof(TransacaoCartaoCredito));
        TransacaoCartaoCreditoCompleta _transacaoCartaoCreditoCompleta = (TransacaoCartaoCreditoCompleta)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("TransacaoCartaoCreditoCompleta", typeof(TransacaoCartaoCreditoCompleta));

        TransacaoCartaoDebito _transacaoCartaoDebito = (TransacaoCartaoDebito)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("TransacaoCartaoDebito", typeof(TransacaoCartaoDebito));
        TransacaoCartaoDebitoCompleta _transacaoCartaoDebitoCompleta = (TransacaoCartaoDebitoCompleta)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("TransacaoCartaoDebitoCompleta", typeof(TransacaoCartaoDebitoCompleta));
        TransacaoCartaoCrediarioCompleta _transacaoCartaoCrediarioCompleta = (TransacaoCartaoCrediarioCompleta)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("TransacaoCartaoCrediarioCompleta", typeof(TransacaoCartaoCrediarioCompleta));

        TransacaoCartaoVoucherCompleta _transacaoCartaoVoucherCompleta = (TransacaoCartaoVoucherCompleta)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("TransacaoCartaoVoucherCompleta", typeof(TransacaoCartaoVoucherCompleta));
        ConfirmaCartaoVoucher _confirmaCartaoVoucher = (ConfirmaCartaoVoucher)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("ConfirmaCartaoVoucher", typeof(ConfirmaCartaoVoucher));

        DesfazCartao _desfazCartao = (DesfazCartao)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("DesfazCartao", typeof(DesfazCartao));

        /// <summary>
        /// Bound like the others; ConfigurarFluxoExternoQUASAZO5 calls it with no arguments and
        /// returns its code.
        /// </summary>
        ConfiguraFluxoExternoQUASAZO5 _configuraFluxoExternoQUASAZO5 = (ConfiguraFluxoExternoQUASAZO5)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("ConfiguraFluxoExternoQUASAZO5", typeof(ConfiguraFluxoExternoQUASAZO5));

        DefineParametroTransacao _defineParametroTransacao = (DefineParametroTransacao)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("DefineParametroTransacao", typeof(DefineParametroTransacao));
        TransacaoEspecial _transacaoEspecial = (TransacaoEspecial)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("TransacaoEspecial", typeof(TransacaoEspecial));

        /// <summary>
        /// The two split entry points have the longest signatures here; their record arguments are
        /// built by TransacaoCreditoCompletaSplit and TransacaoDebitoCompletaSplit.
        /// </summary>
        readonly TransacaoCartaoCreditoCompletaSplit _transacaoCartaoCreditoCompletaSplit = (TransacaoCartaoCreditoCompletaSplit)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("TransacaoCartaoCreditoCompletaSplit", typeof(TransacaoCartaoCreditoCompletaSplit));
        readonly TransacaoCartaoDebitoCompletaSplit _transacaoCartaoDebitoCompletaSplit = (TransacaoCartaoDebitoCompletaSplit)DPOSConfig.DPOSInitialize.GetDelegateFromDLL("TransacaoCartaoDebitoCompletaSplit", typeof(TransacaoCartaoDebitoCompletaSplit));

        public void Inicializar()
        {
            // The export's int result is discarded, so callers of Inicializar get no status back.
            _inicializaDPOS();
        }

        public void FinalizarDPOS()
        {
            // The export's int result is discarded here as well.
            _finalizaDPOS();
        }

        /// <summary>
        /// Runs a numbered special transaction on a caller-owned byte buffer and returns part of
        /// what the export left in it, as text.
        /// </summary>
        public string buscarTransacaoEspecial(int iCodigoTransacao, byte[] pParametro)
        {

            string retorno;

            try
            {
                // pParametro goes to the export in place, and its contents after the call are the
                // source of the returned text.
                int retornoTransacao = _transacaoEspecial(iCodigoTransacao, pParametro);

                // ASCII decoding gives one character per byte, so the string is exactly as long as
                // the buffer. Bytes above 127 become '?', and zero bytes stay in the string as
                // '\0' characters.
                retorno = Encoding.ASCII.GetString(pParametro);
                switch (iCodigoTransacao)
                {
                    // Code 107 keeps only the first character. An empty buffer makes Substring
                    // throw, which ends in the empty-string fallback below.
                    case 107:
                        retorno = retorno.Substring(0, 1);
                        break;
                    // Code 130 drops the first 36 characters. A 100-byte buffer gives 64
                    // characters back, a 36-byte buffer gives "", and anything shorter throws and
                    // returns "".
                    case 130:
                        retorno = retorno.Substring(36);
                        break;
                    // Any other code returns the whole decoded buffer, including any unused '\0'
                    // tail.
                    default:
                        break;
                }

                return retorno;
            }
            catch
            {
                // Any exception, whether from the native call, the decoding or the slicing,
                // produces an empty string, so callers cannot tell a failure from an empty result.
                return "";
            }

        }

        /// <summary>
        /// Sends the automation name and version to the library along with a fixed 256-character
        /// third field.
        /// </summary>
        public void IndentificarAutomacao(string nomeAutomacao, string versaoAutomacao)
        {
            StringBuilder nomeAutomacoesComerciais = new StringBuilder();
            nomeAutomacoesComerciais.Append(nomeAutomacao);
            StringBuilder versaoAutomacaoComercial = new StringBuilder();
            versaoAutomacaoComercial.Append(versaoAutomacao);
            // Alignment 256 right-aligns "1" in a 256-character field, giving 255 spaces followed
            // by "1".
            StringBuilder suporte = new StringBuilder(String.Format("{0,256}", "1"));

            _identificacaoAutomacaoComercial(nomeAutomacoesComerciais, versaoAutomacaoComercial, suporte);
        }

        public void ConfigurarModoDesfazimento(DPOSConfig.ModoDesfazimento modoDesfazimento)
        {
            try
            {
                // Convert.ToInt32 on the enum gives its underlying numeric value. The empty catch
                // swallows every exception, so a failed call leaves no trace for the caller.
                _configuraModoDesfazimento(System.Convert.ToInt32(modoDesfazimento));
            }
            catch { }
        }

        public string Versao()
        {
            // The builder is created with default capacity, which bounds how much version text the
            // export can write back.
            StringBuilder fVersao = new StringBuilder();

            try
            {
                _versaoDPOS(fVersao);
            }
            catch
            {
                // If the call throws, "0" is appended, so the method returns "0" instead of
                // raising.
                fVersao.Append("0");
            }
            return (fVersao.ToString());
        }

        /// <summary>
        /// Seeds a 257-character buffer with stringEstendido, lets the export overwrite it, and
        /// returns what the buffer then holds.
        /// </summary>
        public string LogUltimaTransacao(string stringEstendido)
        {
            StringBuilder sbUltimaTransacao;

            // A null or empty input gives an empty buffer with the same 257 capacity, so the
            // export has the same room either way.
            if ((stringEstendido == null) || (stringEstendido == String.Empty))
            {
                sbUltimaTransacao = new StringBuilder("", uiTamEstendidoTEF);
            }
            else
            {
                sbUltimaTransacao = new StringBuilder(stringEstendido, uiTamEstendidoTEF);
            }

            _obtemLogUltimaTransacao(sbUltimaTransacao);
            return sbUltimaTransacao.ToString();
        }

        public void FinalizarTransacao()
        {
            _finalizaTransacao();
        }

        /// <summary>
        /// A new control-number builder is created on every call; the export fills it, and the
        /// caller receives it through the out parameter along with the return code.
        /// </summary>
        public int TransacaoCancelamento(out StringBuilder numeroControle)
        {
            numeroControle = new StringBuilder();
            return _transacaoCancelamentoPagamento(numeroControle);
        }

        public int TransacaoCancelamentoCompleta(decimal valorTransacao, int numeroCupom, string permiteAlteracao, string reservado, out StringBuilder numeroControle)
        {
            numeroControle = new StringBuilder();
            // The amount is written with the twelve-digit pattern exactly as passed in, so 1500
            // gives 000000001500. The coupon is six digits (42 gives 000042). permiteAlteracao is
            // padded to at least one character, and a null value becomes a single space. reservado
            // is right-aligned in 148 characters, and a longer value is kept whole rather than
            // cut.
            return _transacaoCancelamentoPagamentoCompleta(new StringBuilder(valorTransacao.ToString("000000000000")), new StringBuilder(numeroCupom.ToString("000000")), numeroControle, new StringBuilder(String.Format("{0,1}", permiteAlteracao)), new StringBuilder(String.Format("{0,148}", reservado)));
        }

        /// <summary>
        /// Takes the builder returned by a credit sale method; nothing here checks that it was
        /// filled.
        /// </summary>
        public int ConfirmarCartaoCredito(StringBuilder numeroControle)
        {
            return _confirmaCartaoCredito(numeroControle);
        }

        public int TransacaoReimprimeCupom()
        {
            // Reprint takes no arguments; the export's code is returned as is.
            return _transacaoReimpressaoCupom();
        }

        public int ResgatarCieloPremio()
        {
            // Both arguments are the same fixed seven-character value, not the caller's data.
            StringBuilder cupomNumber = new StringBuilder("1234567");
            StringBuilder controlNumber = new StringBuilder("1234567");
            return _transacaoResgatePremio(cupomNumber, controlNumber);
        }

        /// <summary>
        /// Makes the same export call as IndentificarAutomacao, with the same 255-spaces-then-"1"
        /// third field; a null name or version gives an empty builder.
        /// </summary>
        public void InicializarCieloPremia(string nomeAutomacao, string versaoAutomacao)
        {
            StringBuilder AutomationName = new StringBuilder(nomeAutomacao);
            StringBuilder AutomationVersion = new StringBuilder(versaoAutomacao);
            StringBuilder Filler = new StringBuilder(String.Format("{0,256}", "1"));
            _identificacaoAutomacaoComercial(AutomationName, AutomationVersion, Filler);
        }

        public int TransacaoResumirVenda(out StringBuilder numeroControle)
        {
            // The control number is filled by the export and handed back through the out
            // parameter.
            numeroControle = new StringBuilder();
            return _transacaoResumoVenda(numeroControle);

        }

        /// <summary>
        /// The amount is scaled to cents, as in the card sale methods.
        /// </summary>
        public int SimulacaoCrediario(decimal valorTransacao, int numeroCupom, out StringBuilder numeroControle)
        {
            numeroControle = new StringBuilder();
            // 12.34 becomes 1234.00, and the pattern writes 000000001234. The coupon is written as
            // six digits.
            return _transacaoSimulacaoCrediario(new StringBuilder((valorTransacao * 100).ToString("000000000000")), new StringBuilder(numeroCupom.ToString("000000")), numeroControle);
        }

        /// <summary>
        /// Both purchase and withdrawal amounts are scaled to cents.
        /// </summary>
        public int TransacaoCompraSaqueCompleta(decimal valorCompra, decimal valorSaque, int numeroCupom, string permiteAlteracao, out StringBuilder numeroControle)
        {
            numeroControle = new StringBuilder();
            // The arguments go in the order purchase, withdrawal, coupon, control number, flag. A
            // purchase of 100 with a withdrawal of 20 gives 000000010000 and 000000002000.
            return _transacaoCartaoCompraSaqueCompleta(new StringBuilder((valorCompra * 100).ToString("000000000000")), new StringBuilder((valorSaque * 100).ToString("000000000000")), new StringBuilder(numeroCupom.ToString("000000")), numeroControle, new StringBuilder(String.Format("{0,1}", permiteAlteracao)));
        }

        public int ConfirmarCartaoDebito(StringBuilder numeroControle)
        {
            return _confirmaCartaoDebito(numeroControle);
        }

        public int TransacaoCredito(decimal valorTransacao, int numeroCupom, out StringBuilder numeroControle)
        {
            numeroControle = new StringBuilder();
            // The same three-field layout as the simple debit sale: scaled amount, six-digit
            // coupon, and an empty control-number buffer.
            return _transacaoCartaoCredito(new StringBuilder((valorTransacao * 100).ToString("000000000000")), new StringBuilder(numeroCupom.ToString("000000")), numeroControle);
        }

        /// <summary>
        /// Builds the nine-field credit sale request in the export's argument order and returns the
        /// export's code.
        /// </summary>
        public int TransacaoCreditoCompleta(
            decimal valorTransacao,
            int numeroCupom,
            string tipoOperacao,
            int numeroParcelas,
            decimal valorParcela,
            decimal valorTaxaServico,
            string permiteAlteracao,
            string reservado,
            out StringBuilder numeroControle)
        {
            numeroControle = new StringBuilder();
            // The amount is scaled to cents before formatting, as are the instalment and
            // service-tax values below.
            valorTransacao *= 100;
            // tipoOperacao is right-aligned to two characters, so "1" becomes " 1". numeroParcelas
            // 3 becomes "03", but 100 stays "100", since the pattern sets a minimum width, not a
            // maximum. Sale 250.00, instalment 125.00 and tax 0 give 000000025000, 000000012500
            // and 000000000000.
            return _transacaoCartaoCreditoCompleta(
                    new StringBuilder(valorTransacao.ToString("000000000000")),
                    new StringBuilder(numeroCupom.ToString("000000")),
                    numeroControle,
                    new StringBuilder(String.Format("{0,2}", tipoOperacao)),
                    new StringBuilder(numeroParcelas.ToString("00")),
                    new StringBuilder((valorParcela * 100).ToString("000000000000")),
                    new StringBuilder((valorTaxaServico * 100).ToString("000000000000")),
                    new StringBuilder(String.Format("{0,1}", permiteAlteracao)),
                    new StringBuilder(String.Format("{0,148}", reservado)));
        }

        public int TransacaoDebito(decimal valorTransacao, int numeroCupom, out StringBuilder numeroControle)
        {
            numeroControle = new StringBuilder();
            // Scaled the same way as TransacaoCredito: 9.90 gives 000000000990.
            return _transacaoCartaoDebito(new StringBuilder((valorTransacao * 100).ToString("000000000000")), new StringBuilder(numeroCupom.ToString("000000")), numeroControle);
        }

        /// <summary>
        /// Builds the eleven-field debit sale request; sequenciaParcela only decides whether the
        /// debit date is sent.
        /// </summary>
        public int TransacaoDebitoCompleta(
            decimal valorTransacao,
            int numeroCupom,
            string tipoOperacao,
            int numeroParcelas,
            int sequenciaParcela,
            DateTime dataDebito,
            decimal valorParcela,
            decimal valorTaxaServico,
            string permiteAlteracao,
            string reservado,
            out StringBuilder numeroControle)
        {
            numeroControle = new StringBuilder();
            // The total, instalment and service-tax amounts are scaled to cents.
            valorTransacao *= 100;
            // The date goes out as ddMMyyyy only when sequenciaParcela is 1; any other value sends
            // an empty buffer instead of a date.
            StringBuilder dataDebitoParametro = new StringBuilder(
                sequenciaParcela == 1 ? dataDebito.ToString("ddMMyyyy") : string.Empty
                );
            // The instalment sequence field is always "00" whatever sequenciaParcela holds, and
            // the date argument comes right after it.
            return _transacaoCartaoDebitoCompleta(
                    new StringBuilder(valorTransacao.ToString("000000000000")),
                    new StringBuilder(numeroCupom.ToString("000000")),
                    numeroControle,
                    new StringBuilder(String.Format("{0,2}", tipoOperacao)),
                    new StringBuilder(numeroParcelas.ToString("00")),
                    new StringBuilder("00"),
                    dataDebitoParametro,
                    new StringBuilder((valorParcela * 100).ToString("000000000000")),
                    new StringBuilder((valorTaxaServico * 100).ToString("000000000000")),
                    new StringBuilder(String.Format("{0,1}", permiteAlteracao)),
                    new StringBuilder(String.Format("{0,148}", reservado)));
        }

        /// <summary>
        /// Every amount in this method is scaled to cents. The date is always sent as ddMMyyyy.
        /// </summary>
        public int TransacaoCrediarioCompleta(
            decimal valorTransacao,
            int numeroCupom,
            int numeroParcelas,
            DateTime dataDebito,
            decimal valorParcela,
            decimal valorEntrada,
            string permiteAlteracao,
            string reservado,
            out StringBuilder numeroControle)
        {
            numeroControle = new StringBuilder();
            // In the export's order the entry amount comes after the instalment value, and
            // numeroParcelas is written as two digits before the date.
            return _transacaoCartaoCrediarioCompleta(
                    new StringBuilder((valorTransacao * 100).ToString("000000000000")),
                    new StringBuilder(numeroCupom.ToString("000000")),
                    numeroControle,
                    new StringBuilder(numeroParcelas.ToString("00")),
                    new StringBuilder(dataDebito.ToString("ddMMyyyy")),
                    new StringBuilder((valorParcela * 100).ToString("000000000000")),
                    new StringBuilder((valorEntrada * 100).ToString("000000000000")),
                    new StringBuilder(String.Format("{0,1}", permiteAlteracao)),
                    new StringBuilder(String.Format("{0,148}", reservado)));
        }

        public int TransacaoVoucherCompleta(
            decimal valorTransacao,
            int numeroCupom,
            string reservado,
            out StringBuilder numeroControle)
        {
            numeroControle = new StringBuilder();
            // The amount is scaled in place, so 30.00 becomes 3000 and is written as 000000003000.
            valorTransacao *= 100;
            // The voucher's reserved field is right-aligned to 187 characters, wider than the 148
            // used by the other complete sale methods.
            return _transacaoCartaoVoucherCompleta(
                    new StringBuilder(valorTransacao.ToString("000000000000")),
                    new StringBuilder(numeroCupom.ToString("000000")),
                    numeroControle,
                    new StringBuilder(String.Format("{0, 187}", reservado)));
        }

        public int ConfirmarTransacaoVoucher(StringBuilder numeroControle)
        {
            // Takes the builder returned by TransacaoVoucherCompleta; the export's code is
            // returned unchanged.
            return _confirmaCartaoVoucher(numeroControle);
        }

        public int DesfazerCartao(StringBuilder numeroControle)
        {
            // Passes the given control number to the undo export; the builder can come from any of
            // the sale methods.
            return _desfazCartao(numeroControle);
        }

        public int ConfigurarFluxoExternoQUASAZO5()
        {
            return _configuraFluxoExternoQUASAZO5();
        }

        public int DefinirParametroTransacao(int codigoParametro, string valorParametro, int tamanhoParametro)
        {
            // All three arguments go through unchanged; the caller supplies the length, and
            // nothing here checks it against valorParametro.
            return _defineParametroTransacao(codigoParametro, valorParametro, tamanhoParametro);
        }

        /// <summary>
        /// Builds the credit sale request like TransacaoCreditoCompleta, then adds an item record
        /// list and a receiver record list taken from parametrosPagamentoVitrine. A null
        /// parametrosPagamentoVitrine throws before the export is called.
        /// </summary>
        public int TransacaoCreditoCompletaSplit(
            decimal valorTransacao,
            int numeroCupom,
            string tipoOperacao,
            int numeroParcelas,
            decimal valorParcela,
            decimal valorTaxaServico,
            string permiteAlteracao,
            string reservado,
            out StringBuilder numeroControle,
            ParametrosPagamentoVitrine parametrosPagamentoVitrine)
        {
            numeroControle = new StringBuilder();
            // The total, instalment and service-tax amounts are scaled by 100. Item and receiver
            // amounts are converted to cents by dropping the decimal separator.
            valorTransacao *= 100;

            // Vitrine
            string vitrineProdutos = string.Empty;
            // Each item becomes one record: a 12-digit amount, a 20-character description, a
            // quantity of at least 5 digits and a code of at least 13 digits. That is 50
            // characters when the numbers fit their widths.
            foreach (ParametrosPagamentoVitrineItens i in parametrosPagamentoVitrine.ParametrosPagamentoVitrineItens)
            {
                // F2 always gives two decimals, and removing both ',' and '.' drops the separator
                // under any culture. 15.5 gives "15.50", which after the zero prefix and removal
                // is "0000000000001550".
                string valor = ("000000000000" + i.Valor.ToString("F2")).Replace(",", "").Replace(".", "");
                // Keeps the rightmost 12 characters, so "0000000000001550" becomes "000000001550".
                vitrineProdutos += valor.Substring(valor.Length - 12);
                // Padding with 20 spaces and then cutting to 20 makes every description exactly 20
                // characters. A null description becomes 20 spaces, and a longer one is cut.
                vitrineProdutos += (i.Descricao + "                    ").Substring(0, 20);
                vitrineProdutos += i.Quantidade.ToString("00000");
                vitrineProdutos += i.Codigo.ToString("0000000000000");
            }

            // Each receiver becomes one record: a 12-digit amount, the CNPJ exactly as stored with
            // no padding, and a closing "0".
            string receberProdutos = string.Empty;
            foreach (ParametrosPagamentoVitrineReceber r in parametrosPagamentoVitrine.ParametrosPagamentoVitrineReceber)
            {
                // The receiver amount is Valor plus ValorApenasParaLoja, rounded to two places
                // with Math.Round's default midpoint-to-even rule, then converted to a digit
                // string the same way as the item amounts. For example, 10.00 plus 2.50 gives
                // 000000001250.
                string valor = ("000000000000" + (Math.Round(r.Valor + r.ValorApenasParaLoja, 2)).ToString("F2")).Replace(",", "").Replace(".", "");
                receberProdutos += valor.Substring(valor.Length - 12);
                receberProdutos += r.CNPJ;
                receberProdutos += "0";
            }

            // The item and receiver counts come from the two properties, written as three digits
            // (5 gives "005"), not from the number of records built above; the code does not
            // compare them.
            return _transacaoCartaoCreditoCompletaSplit(
                    new StringBuilder(valorTransacao.ToString("000000000000")),
                    new StringBuilder(numeroCupom.ToString("000000")),
                    numeroControle,
                    new StringBuilder(String.Format("{0,2}", tipoOperacao)),
                    new StringBuilder(numeroParcelas.ToString("00")),
                    new StringBuilder((valorParcela * 100).ToString("000000000000")),
                    new StringBuilder((valorTaxaServico * 100).ToString("000000000000")),
                    new StringBuilder(String.Format("{0,1}", permiteAlteracao)),
                    new StringBuilder(String.Format("{0,148}", reservado)),
                    new StringBuilder(parametrosPagamentoVitrine.QuantidadeItensVitrine.ToString("000")),
                    new StringBuilder(vitrineProdutos),
                    new StringBuilder(parametrosPagamentoVitrine.QuantidadeRecebedores.ToString("000")),
                    new StringBuilder(receberProdutos));
        }

        /// <summary>
        /// Builds the debit sale request like TransacaoDebitoCompleta and adds the same item and
        /// receiver record lists as the credit split method.
        /// </summary>
        public int TransacaoDebitoCompletaSplit(
            decimal valorTransacao,
            int numeroCupom,
            string tipoOperacao,
            int numeroParcelas,
            int sequenciaParcela,
            decimal valorParcela,
            DateTime dataDebito,
            decimal valorTaxaServico,
            string permiteAlteracao,
            string reservado,
            out StringBuilder numeroControle,
            ParametrosPagamentoVitrine parametrosPagamentoVitrine)
        {
            numeroControle = new StringBuilder();
            valorTransacao *= 100;

            // Vitrine
            string vitrineProdutos = string.Empty;
            // Item records use the same 50-character layout as in TransacaoCreditoCompletaSplit.
            foreach (ParametrosPagamentoVitrineItens i in parametrosPagamentoVitrine.ParametrosPagamentoVitrineItens)
            {
                string valor = ("000000000000" + i.Valor.ToString("F2")).Replace(",", "").Replace(".", "");
                vitrineProdutos += valor.Substring(valor.Length - 12);
                vitrineProdutos += (i.Descricao + "                    ").Substring(0, 20);
                vitrineProdutos += i.Quantidade.ToString("00000");
                vitrineProdutos += i.Codigo.ToString("0000000000000");
            }

            string receberProdutos = string.Empty;
            // Receiver records use the same layout: combined rounded amount in 12 digits, CNPJ as
            // stored, then "0".
            foreach (ParametrosPagamentoVitrineReceber r in parametrosPagamentoVitrine.ParametrosPagamentoVitrineReceber)
            {
                string valor = ("000000000000" + (Math.Round(r.Valor + r.ValorApenasParaLoja, 2)).ToString("F2")).Replace(",", "").Replace(".", "");
                receberProdutos += valor.Substring(valor.Length - 12);
                receberProdutos += r.CNPJ;
                receberProdutos += "0";
            }

            // As in TransacaoDebitoCompleta, the date is sent only when sequenciaParcela is 1.
            StringBuilder dataDebitoParametro = new StringBuilder(
                sequenciaParcela == 1 ? dataDebito.ToString("ddMMyyyy") : string.Empty
                );

            // The public signature has valorParcela before dataDebito, but the export takes the
            // date first; the arguments here follow the export's order.
            return _transacaoCartaoDebitoCompletaSplit(
                    new StringBuilder(valorTransacao.ToString("000000000000")),
                    new StringBuilder(numeroCupom.ToString("000000")),
                    numeroControle,
                    new StringBuilder(String.Format("{0,2}", tipoOperacao)),
                    new StringBuilder(numeroParcelas.ToString("00")),
                    new StringBuilder("00"),
                    dataDebitoParametro,
                    new StringBuilder((valorParcela * 100).ToString("000000000000")),
                    new StringBuilder((valorTaxaServico * 100).ToString("000000000000")),
                    new StringBuilder(String.Format("{0,1}", permiteAlteracao)),
                    new StringBuilder(String.Format("{0,148}", reservado)),
                    new StringBuilder(parametrosPagamentoVitrine.QuantidadeItensVitrine.ToString("000")),
                    new StringBuilder(vitrineProdutos),
                    new StringBuilder(parametrosPagamentoVitrine.QuantidadeRecebedores.ToString("000")),
                    new StringBuilder(receberProdutos));
        }

        //
        // PIN PAD
        //

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int exibeImagemPinPad(int tokenA, IntPtr tokenB, int tamTokenB, IntPtr pcNomeArquivo);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int apagaImagemPinPad();

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        delegate int pegaVersao(string pcVersao);

        /// <summary>
        /// The pin pad entries are resolved through a separate lookup method,
        /// GetDelegateFromDLLPinPad, but at the same point as the other fields, when the object is
        /// built.
        /// </summary>
        readonly exibeImagemPinPad _exibeImagemPinPad = (exibeImagemPinPad)DPOSConfig.DPOSInitialize.GetDelegateFromDLLPinPad("exibeImagemPinPad", typeof(exibeImagemPinPad));
        readonly apagaImagemPinPad _apagaImagemPinPad = (apagaImagemPinPad)DPOSConfig.DPOSInitialize.GetDelegateFromDLLPinPad("apagaImagemPinPad", typeof(apagaImagemPinPad));
        readonly pegaVersao _pegaVersao = (pegaVersao)DPOSConfig.DPOSInitialize.GetDelegateFromDLLPinPad("pegaVersao", typeof(pegaVersao));

        public int ApagarImagemPinPad()
        {
            // Takes no arguments and returns the export's code unchanged.
            return _apagaImagemPinPad();
        }

        /// <summary>
        /// Copies both strings into unmanaged ANSI memory, passes the pointers to the export, and
        /// frees both once it returns.
        /// </summary>
        public int ExibirImagemPinPad(int token, string tokenPayHub, string caminhoArquivo)
        {
            IntPtr tokenPtr = Marshal.StringToHGlobalAnsi(tokenPayHub);
            IntPtr caminhoPtr = Marshal.StringToHGlobalAnsi(caminhoArquivo);

            // The length passed is tokenPayHub's character count, not counting the terminating
            // zero that StringToHGlobalAnsi adds.
            int retorno = _exibeImagemPinPad(token, tokenPtr, tokenPayHub.Length, caminhoPtr);

            // The copies are freed only after the call, because the export reads them while it
            // runs; FreeHGlobal matches the allocation made by StringToHGlobalAnsi.
            Marshal.FreeHGlobal(tokenPtr);
            Marshal.FreeHGlobal(caminhoPtr);

            return retorno;
        }
    }
}
