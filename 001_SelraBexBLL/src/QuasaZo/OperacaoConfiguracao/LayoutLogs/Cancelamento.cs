/*
 * Parses one fixed-width cancellation record of the TEF log by slicing each field at a fixed
 * character offset, and pairs it with the extended record parsed by LogEstendido. From both it
 * builds the MovimentoAuxiliarCartaoTef exposed through LayoutLog. The record needs at least 255
 * characters because the last field spans offsets 251 to 254; a shorter string makes Substring
 * throw. Numeric slices that fail to parse become 0.
 */
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tabelas;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.LayoutLogs
{
    public class Cancelamento
    {
        //VARIÃVEIS PRINCIPAIS
        private int _numeroEmpresa;
        private int _numeroLoja;
        private string _tipoRegistro;
        private string _data;
        private string _hora;
        private int _codigoTransacao;
        private int _numeroEquipamento;
        private int _numeroFiscalEquipamento;
        private int _numeroCupom;
        private decimal _valorTransacao;
        private int _tipoColetaCartao;
        private int _numeroAutorizador;
        private string _numeroCartao;
        private int _vencimentoCartao;
        private string _reservado1;
        private int _numeroControleCancelado;
        private string _reservado2;
        private int _codigoResposta;
        private string _numeroControleRede;
        private int _numeroControle;
        private string _numeroAutorizacaoRede;
        private string _mensagemErro;
        private string _reservado3;
        private int _codigoOperadora;
        private int _numeroAutorizadorRedeQUASAZO8;
        private LogEstendido _logEstendido;

        //VARIÃVEIS DE APOIO
        private MovimentoAuxiliarCartaoTef _layoutLog;

        public MovimentoAuxiliarCartaoTef LayoutLog => _layoutLog;

        /// <summary>
        /// The extended record is parsed first, so a bad extended string throws before the main
        /// record is read.
        /// </summary>
        public Cancelamento(string stringLog, string stringLogEstendido)
        {
            _logEstendido = new LogEstendido(stringLogEstendido);

            _numeroEmpresa = ParseInt32(stringLog.Substring(0, 4));
            _numeroLoja = ParseInt32(stringLog.Substring(4, 6));
            _tipoRegistro = stringLog.Substring(10, 3);
            _data = stringLog.Substring(13, 8);
            _hora = stringLog.Substring(21, 6);
            _codigoTransacao = ParseInt32(stringLog.Substring(27, 2));
            _numeroEquipamento = ParseInt32(stringLog.Substring(29, 3));
            _numeroFiscalEquipamento = ParseInt32(stringLog.Substring(32, 8));
            _numeroCupom = ParseInt32(stringLog.Substring(40, 6));
            _valorTransacao = ParseDecimal(stringLog.Substring(46, 12));
            _tipoColetaCartao = ParseInt32(stringLog.Substring(58, 1));
            _numeroAutorizador = ParseInt32(stringLog.Substring(59, 2));
            _numeroCartao = stringLog.Substring(61, 37);
            // Parsing the four-digit expiry to int drops leading zeros, and ToString("D4") below
            // restores them: "0926" becomes 926 and then "0926" again.
            _vencimentoCartao = ParseInt32(stringLog.Substring(98, 4));
            _reservado1 = stringLog.Substring(102, 4);
            _numeroControleCancelado = ParseInt32(stringLog.Substring(106, 6));
            _reservado2 = stringLog.Substring(112, 37);
            _codigoResposta = ParseInt32(stringLog.Substring(149, 2));
            _numeroControleRede = stringLog.Substring(151, 9);
            _numeroControle = ParseInt32(stringLog.Substring(160, 6));
            _numeroAutorizacaoRede = stringLog.Substring(166, 6);
            _mensagemErro = stringLog.Substring(172, 20);
            _reservado3 = stringLog.Substring(192, 55);
            _codigoOperadora = ParseInt32(stringLog.Substring(247, 4));
            _numeroAutorizadorRedeQUASAZO8 = ParseInt32(stringLog.Substring(251, 4));

            // Where CartaoCredito passes the instalment count and instalment value, this passes 1
            // and the full transaction value. The six-character authorization code is also passed
            // as int, which gives 0 when it holds any non-digit. The last argument is empty.
            _layoutLog = new MovimentoAuxiliarCartaoTef(1, _numeroLoja.ToString(), _numeroCartao, 1, _valorTransacao, 0M, _vencimentoCartao.ToString("D4"), ParseInt32(_numeroAutorizacaoRede), _codigoOperadora, _codigoTransacao, 0, _tipoColetaCartao, 0, _numeroAutorizacaoRede, _logEstendido.CodigoBandeira, _logEstendido.CNPJRedeAdquirente, _logEstendido.NomePortadorCartao, _numeroControleRede, _tipoRegistro, stringLog, stringLogEstendido, string.Empty);
        }

        /// <summary>
        /// Divides by 100 for the two implied decimals, so "000000012345" becomes 123.45. The
        /// intermediate is an int, so any amount above 21474836.47 parses as 0.
        /// </summary>
        public decimal ParseDecimal(string value)
        {
            int valorInteiro = ParseInt32(value);
            return valorInteiro / 100M;
        }

        /// <summary>
        /// Default int.TryParse accepts surrounding blanks and a leading sign; empty or non-numeric
        /// text yields 0 rather than throwing.
        /// </summary>
        public int ParseInt32(string value)
        {
            if (int.TryParse(value, out var result))
                return result;

            return 0;
        }
    }
}
