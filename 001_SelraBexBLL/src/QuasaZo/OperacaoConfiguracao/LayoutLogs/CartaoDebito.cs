/*
 * Parses one fixed-width debit-card record of the TEF log at fixed character offsets, with its
 * extended record read through LogEstendido, and builds the MovimentoAuxiliarCartaoTef exposed as
 * LayoutLog. Up to offset 127 the layout matches CartaoCredito, except that offset 58 holds the
 * prepaid flag instead of the collection type. It then adds the service fee, a one-digit
 * transaction type and an eight-digit supervisor code before the shared tail at 149. The record
 * needs at least 255 characters or Substring throws; unparseable numbers become 0.
 */
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tabelas;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.LayoutLogs
{
    /// <summary>
    /// Log tipo "Descrição Layout TEF versão 02 – 30/10/2006"
    /// Carrega o Layout do Cartão Débito para o Movimento Auxiliar Cartão TEF.
    /// </summary>
    public class CartaoDebito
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
        private string _reservado1;
        private int _numeroAutorizador;
        private string _numeroCartao;
        private string _vencimentoCartao; //Vencimento do Cartão de Crédito.
        private string _tipoOperacao; //Tipo da Operacão "2 7" ou "2 6" (Pré-Autorização)
        private int _numeroParcelas; //Número de Parcelas
        private int _sequenciaParcela;
        private int _dataDebito;
        private decimal _valorParcela;
        private decimal _valorTaxaServico;
        private int _tipoTransacao;
        private int _codigoSupervisor;
        private int _codigoResposta;
        private string _numeroControleRede;
        private int _numeroControle;
        private string _numeroAutorizacaoRede;
        private string _mensagemErro;
        private string _reservado3;
        private int _codigoOperadora;
        private int _numeroAutorizadorRedeQUASAZO8;
        private string _cartaoPrePago;
        private LogEstendido _logEstendido;

        //VARIÃÃIS DE APOIO
        private MovimentoAuxiliarCartaoTef _layoutLog;

        public MovimentoAuxiliarCartaoTef LayoutLog => _layoutLog;

        /// <summary>
        /// LogEstendido is constructed first, so an extended string too short for its layout throws
        /// before any main-record field is read.
        /// </summary>
        public CartaoDebito(string stringLog, string stringLogEstendido)
        {
            _logEstendido = new LogEstendido(stringLogEstendido);

            _numeroEmpresa              = ParseInt32(stringLog.Substring(0, 4));
            _numeroLoja                 = ParseInt32(stringLog.Substring(4, 6));
            _tipoRegistro               = stringLog.Substring(10, 3);
            _data                       = stringLog.Substring(13, 8);
            _hora                       = stringLog.Substring(21, 6);
            _codigoTransacao            = ParseInt32(stringLog.Substring(27, 2));
            _numeroEquipamento          = ParseInt32(stringLog.Substring(29, 3));
            _numeroFiscalEquipamento    = ParseInt32(stringLog.Substring(32, 8));
            _numeroCupom                = ParseInt32(stringLog.Substring(40, 6));
            _valorTransacao             = ParseDecimal(stringLog.Substring(46, 12));
            // The prepaid flag sits at offset 58, the position CartaoCredito reads as collection
            // type, and is kept as one raw character.
            _cartaoPrePago              = stringLog.Substring(58, 1);
            _numeroAutorizador          = ParseInt32(stringLog.Substring(59, 2));
            _numeroCartao               = stringLog.Substring(61, 37);
            _vencimentoCartao           = stringLog.Substring(98, 4);
            _tipoOperacao               = stringLog.Substring(102, 2);
            _numeroParcelas             = ParseInt32(stringLog.Substring(104, 2));
            _sequenciaParcela           = ParseInt32(stringLog.Substring(106, 2));
            // The debit date is kept as an int from eight characters; leading zeros disappear and
            // any non-digit makes it 0.
            _dataDebito                 = ParseInt32(stringLog.Substring(108, 8));
            _valorParcela               = ParseDecimal(stringLog.Substring(116, 12));
            _valorTaxaServico           = ParseDecimal(stringLog.Substring(128, 12));
            _tipoTransacao              = ParseInt32(stringLog.Substring(140, 1));
            // The supervisor code is parsed as int; eight digits always fit in int range, so only
            // non-numeric text maps to 0.
            _codigoSupervisor           = ParseInt32(stringLog.Substring(141, 8));
            _codigoResposta             = ParseInt32(stringLog.Substring(149, 2));
            _numeroControleRede         = stringLog.Substring(151, 9);
            _numeroControle             = ParseInt32(stringLog.Substring(160, 6));
            _numeroAutorizacaoRede      = stringLog.Substring(166, 6);
            _mensagemErro               = stringLog.Substring(172, 20);
            _reservado3                 = stringLog.Substring(192, 55);
            _codigoOperadora            = ParseInt32(stringLog.Substring(247, 4));
            _numeroAutorizadorRedeQUASAZO8 = ParseInt32(stringLog.Substring(251, 4));

            // Passes 0 where CartaoCredito passes the collection type, and the parsed
            // two-character operation type where it passes 1: "26" yields 26, and a blank-only
            // slice yields 0.
            _layoutLog = new MovimentoAuxiliarCartaoTef(1, _numeroLoja.ToString(), _numeroCartao, _numeroParcelas, _valorParcela, _valorTaxaServico, _vencimentoCartao, _numeroAutorizador, _codigoOperadora, _codigoTransacao, _codigoResposta, 0, ParseInt32(_tipoOperacao), _numeroAutorizacaoRede, _logEstendido.CodigoBandeira, _logEstendido.CNPJRedeAdquirente, _logEstendido.NomePortadorCartao, _numeroControleRede, _tipoRegistro, stringLog, stringLogEstendido, _cartaoPrePago);
        }

        /// <summary>
        /// Two implied decimals: "000000010000" gives 100.00. The int intermediate limits the
        /// range, so anything over 21474836.47 gives 0.
        /// </summary>
        public decimal ParseDecimal(string value)
        {
            int valorInteiro = ParseInt32(value);
            return valorInteiro / 100M;
        }

        /// <summary>
        /// Default int.TryParse style: surrounding blanks and a sign are accepted, and empty or
        /// other text gives 0.
        /// </summary>
        public int ParseInt32(string value)
        {
            if (int.TryParse(value, out var result))
                return result;

            return 0;
        }
    }
}
