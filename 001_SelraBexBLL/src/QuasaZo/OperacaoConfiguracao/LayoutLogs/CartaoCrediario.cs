/*
 * Parses one fixed-width record of the crediário layout from the TEF log at fixed character
 * offsets, together with its extended record read by LogEstendido. It builds a
 * MovimentoAuxiliarCartaoTef from them, exposed through LayoutLog. Offsets 0 to 101 and 149 to 254
 * match the other card layouts. Offsets 102 to 148 hold the operation type, instalment count,
 * instalment sequence, debit date, instalment value and a reserved block. The record must reach
 * 255 characters or Substring throws; unparseable numbers become 0.
 */
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tabelas;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.LayoutLogs
{
    /// <summary>
    /// Log tipo "Descrição Layout TEF versão 02 – 30/10/2006"
    /// Carrega o Layout do Cartão Crediário para o Movimento Auxiliar Cartão TEF.
    /// </summary>
    public class CartaoCrediario
    {
        //VARIÃVEIS PRINCIPAIS
        private int _numeroEmpresa; //Número do estabelecimento comercial
        private int _numeroLoja;
        private string _tipoRegistro;  //Tipo do registro, indica se administrativo ou registro de transação
        private string _data;          //Data da transação
        private string _hora;          //Hora da transação
        private int _codigoTransacao;  //Código da transação usada no Retorno BANCO XXXXXX DB / CR da resposta 02 TRANSAÇÃO TERMINADA COM SUCESSO
        private int _numeroEquipamento;
        private int _numeroFiscalEquipamento;
        private int _numeroCupom;
        private decimal _valorTransacao;
        private string _reservado1; //Tipo de coleta usado no Cartões Gerais. Reservado para cheque.
        private int _numeroAutorizador;
        private string _numeroCartao;
        private string _reservado2; //Vencimento do Cartão de Crédito.
        private string _tipoOperacao; //Tipo da Operacão "2 7" ou "2 6" (Pré-Autorização)
        private int _numeroParcelas; //Número de Parcelas
        private int _sequenciaParcela;
        private int _dataDebito;
        private decimal _valorParcela;
        private string _reservado3;
        private int _codigoResposta;
        private string _numeroControleRede;
        private int _numeroControle;
        private string _numeroAutorizacaoRede;
        private string _mensagemErro;
        private string _reservado4;
        private int _codigoOperadora;
        private int _numeroAutorizadorRedeQUASAZO8;
        private LogEstendido _logEstendido;

        //VARIÃVEIS DE APOIO
        private MovimentoAuxiliarCartaoTef _layoutLog;

        public MovimentoAuxiliarCartaoTef LayoutLog => _layoutLog;

        /// <summary>
        /// The constructor writes the company number through this setter rather than straight to
        /// the field.
        /// </summary>
        public int NumeroEmpresa
        {
            get => _numeroEmpresa;
            set => _numeroEmpresa = value;
        }

        /// <summary>
        /// The extended string is parsed before the main one. If either is too short, Substring
        /// throws ArgumentOutOfRangeException and no object is built.
        /// </summary>
        public CartaoCrediario(string stringLog, string stringLogEstendido)
        {
            _logEstendido = new LogEstendido(stringLogEstendido);

            NumeroEmpresa               = ParseInt32(stringLog.Substring(0, 4));
            _numeroLoja                 = ParseInt32(stringLog.Substring(4, 6));
            _tipoRegistro               = stringLog.Substring(10, 3);
            _data                       = stringLog.Substring(13, 8);
            _hora                       = stringLog.Substring(21, 6);
            _codigoTransacao            = ParseInt32(stringLog.Substring(27, 2));
            _numeroEquipamento          = ParseInt32(stringLog.Substring(29, 3));
            _numeroFiscalEquipamento    = ParseInt32(stringLog.Substring(32, 8));
            _numeroCupom                = ParseInt32(stringLog.Substring(40, 6));
            _valorTransacao             = ParseDecimal(stringLog.Substring(46, 12));
            _reservado1                 = stringLog.Substring(58, 1);
            _numeroAutorizador          = ParseInt32(stringLog.Substring(59, 2));
            _numeroCartao               = stringLog.Substring(61, 37);
            _reservado2                 = stringLog.Substring(98, 4);
            // The two-character operation type stays a string here and is parsed to int only when
            // the movement is built: "27" gives 27, and " 6" gives 6 because surrounding blanks
            // are allowed.
            _tipoOperacao               = stringLog.Substring(102, 2);
            _numeroParcelas             = ParseInt32(stringLog.Substring(104, 2));
            _sequenciaParcela           = ParseInt32(stringLog.Substring(106, 2));
            // The eight-character debit date is kept as a plain int, so leading zeros are lost and
            // non-digit text becomes 0.
            _dataDebito                 = ParseInt32(stringLog.Substring(108, 8));
            // Instalment value with two implied decimals: "000000005000" becomes 50.00; above
            // 21474836.47 the int parse overflows and gives 0.
            _valorParcela               = ParseDecimal(stringLog.Substring(116, 12));
            _reservado3                 = stringLog.Substring(128, 21);
            _codigoResposta             = ParseInt32(stringLog.Substring(149, 2));
            _numeroControleRede         = stringLog.Substring(151, 9);
            _numeroControle             = ParseInt32(stringLog.Substring(160, 6));
            _numeroAutorizacaoRede      = stringLog.Substring(166, 6);
            _mensagemErro               = stringLog.Substring(172, 20);
            _reservado4                 = stringLog.Substring(192, 55);
            _codigoOperadora            = ParseInt32(stringLog.Substring(247, 4));
            _numeroAutorizadorRedeQUASAZO8 = ParseInt32(stringLog.Substring(251, 4));

            // Built from the instalment count and instalment value rather than the transaction
            // total. Where CartaoCredito passes its expiry slice this passes an empty string, and
            // where it passes the collection type this passes 0. The six-character authorization
            // code is parsed to int (0 if it holds any non-digit), and the final argument is
            // empty.
            _layoutLog = new MovimentoAuxiliarCartaoTef(1, _numeroLoja.ToString(), _numeroCartao, _numeroParcelas, _valorParcela, 0M, string.Empty, ParseInt32(_numeroAutorizacaoRede), _codigoOperadora, _codigoTransacao, _codigoResposta, 0, ParseInt32(_tipoOperacao), _numeroAutorizacaoRede, _logEstendido.CodigoBandeira, _logEstendido.CNPJRedeAdquirente, _logEstendido.NomePortadorCartao, _numeroControleRede, _tipoRegistro, stringLog, stringLogEstendido, string.Empty);
        }

        /// <summary>
        /// Divides the parsed integer by 100M to apply the layout's two implied decimals.
        /// </summary>
        public decimal ParseDecimal(string value)
        {
            int valorInteiro = ParseInt32(value);
            return valorInteiro / 100M;
        }

        /// <summary>
        /// The default int.TryParse style allows leading and trailing blanks and a sign; empty or
        /// non-numeric slices give 0 without throwing.
        /// </summary>
        public int ParseInt32(string value)
        {
            if (int.TryParse(value, out var result))
                return result;

            return 0;
        }
    }
}
