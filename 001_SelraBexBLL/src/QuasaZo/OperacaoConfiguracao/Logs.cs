/*
 * Reads the last transaction's main and extended logs from the proxy and classifies the main
 * record by its record-type code at positions 10 to 12. It then hands both strings to the matching
 * parser to get a MovimentoAuxiliarCartaoTef. Each parse replaces the field for its type, so those
 * fields hold only the latest record of each kind. Unknown, empty or null logs yield an empty-PDV
 * movement.
 */
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.LayoutLogs;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tabelas;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao
{
    public class Logs
    {
        /// <summary>
        /// Supplied by the constructor and used for both log reads; a null proxy only fails once
        /// CriaEstruturaLog runs.
        /// </summary>
        private QUASAZOProxy _quasaZoProxy;

        private AcumuloPontos logPontos;
        private Cancelamento logCancelamento;
        private CartaoCrediario logCrediario;
        private CartaoCredito logCredito;
        private CartaoDebito logDebito;
        private CartaoVoucher logVoucher;
        private InicializacaoFinalizacao logInicioFim;
        private Reinicializacao logReinicializacao;

        /// <summary>
        /// Constructor inicialization
        /// </summary>
        /// <param name="quasaZoProxy"> QUASAZO Proxy object.</param>
        public Logs(QUASAZOProxy quasaZoProxy)
        {
            _quasaZoProxy = quasaZoProxy;
        }

        public MovimentoAuxiliarCartaoTef CriaEstruturaLog()
        {
            // Two separate proxy calls are made: one with an empty argument for log and one with
            // "LOGESTENDIDO" for logEstendido. Only log decides the type.
            var log = _quasaZoProxy.LogUltimaTransacao(string.Empty);
            var logEstendido = _quasaZoProxy.LogUltimaTransacao("LOGESTENDIDO");

            // Point accumulation, start/end and reinitialization build their movement by calling
            // CriaLeiauteLog, while the card and cancellation types read a LayoutLog property
            // after construction.
            switch (RetornaTipoLog(log))
            {
                case TipoLog.AcumuloPontos:
                    logPontos = new AcumuloPontos(log, logEstendido);
                    return logPontos.CriaLeiauteLog();

                case TipoLog.Cancelamento:
                    logCancelamento = new Cancelamento(log, logEstendido);
                    return logCancelamento.LayoutLog;

                case TipoLog.CartaoCrediario:
                    logCrediario = new CartaoCrediario(log, logEstendido);
                    return logCrediario.LayoutLog;

                case TipoLog.CartaoCredito:
                    logCredito = new CartaoCredito(log, logEstendido);
                    return logCredito.LayoutLog;

                case TipoLog.CartaoDebito:
                    logDebito = new CartaoDebito(log, logEstendido);
                    return logDebito.LayoutLog;

                case TipoLog.CartaoVoucher:
                    logVoucher = new CartaoVoucher(log, logEstendido);
                    return logVoucher.LayoutLog;

                case TipoLog.InicializacaoFinalizacao:
                    logInicioFim = new InicializacaoFinalizacao(log, logEstendido);
                    return logInicioFim.CriaLeiauteLog();

                case TipoLog.Reinicializacao:
                    logReinicializacao = new Reinicializacao(log, logEstendido);
                    return logReinicializacao.CriaLeiauteLog();

                // An unrecognised type still returns a new object, built with an empty PDV number,
                // rather than null.
                default:
                    return new MovimentoAuxiliarCartaoTef(string.Empty);
            }
        }

        /// <summary>
        /// Only exact, case-sensitive three-letter codes match; "INI" and "FIM" both map to
        /// InicializacaoFinalizacao, and anything else, including null or empty input, maps to
        /// Default.
        /// </summary>
        private TipoLog RetornaTipoLog(string log)
        {
            // A non-empty log shorter than 13 characters still reaches Substring and throws
            // ArgumentOutOfRangeException.
            if (!string.IsNullOrEmpty(log))
                switch (log.Substring(10, 3))
                {
                    case "VPO":
                        return TipoLog.AcumuloPontos;

                    // CNC
                    case "CNC":
                        return TipoLog.Cancelamento;

                    // CCD
                    case "CCD":
                        return TipoLog.CartaoCrediario;

                    // CCR
                    case "CCR":
                        return TipoLog.CartaoCredito;

                    // CDB
                    case "CDB":
                        return TipoLog.CartaoDebito;

                    // CCV
                    case "CCV":
                        return TipoLog.CartaoVoucher;

                    // INI
                    case "INI":
                        return TipoLog.InicializacaoFinalizacao;

                    // FIM
                    case "FIM":
                        return TipoLog.InicializacaoFinalizacao;

                    // REI
                    case "REI":
                        return TipoLog.Reinicializacao;

                    default:
                        return TipoLog.Default;
                }
                
            return TipoLog.Default;
        }

    }
}
