/*
 * Parses one fixed-width credit-card record of the TEF log by character offset, plus its extended
 * record through LogEstendido, and builds the MovimentoAuxiliarCartaoTef exposed as LayoutLog.
 * Besides the fields shared with the other card layouts, it reads a one-character prepaid flag, a
 * service fee and a boarding fee. Both fees carry two implied decimals. The string must be at
 * least 255 characters long because the last slice ends at offset 254; unparseable numeric slices
 * become 0.
 */
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tabelas;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.LayoutLogs
{
    /// <summary>
    /// Log tipo "Descrição Layout TEF versão 02 – 30/10/2006"
    /// Carrega o Layout do Cartão Crédito para o Movimento Auxiliar Cartão TEF.
    /// </summary>
    public class CartaoCredito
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
        private int _tipoColetaCartao; //Tipo de coleta usado no Cartões Gerais. Reservado para cheque.
        private int _numeroAutorizador;
        private string _numeroCartao;
        private string _vencimentoCartao; //Vencimento do Cartão de Crédito.
        private string _tipoOperacao; //Tipo da Operacão "2 7" ou "2 6" (Pré-Autorização)
        private int _numeroParcelas; //Número de Parcelas
        private string _reservado1;
        private decimal _valorParcela;
        private decimal _valorTaxaServico;
        private string _reservado2;
        private int _codigoResposta;
        private string _numeroControleRede;
        private int _numeroControle;
        private string _numeroAutorizacaoRede;
        private string _mensagemErro;
        private decimal _valorTaxaEmbarque;
        private string _reservado3;
        private int _codigoOperadora;
        private int _numeroAutorizadorRedeQUASAZO8;
        private string _cartaoPrePago;
        private LogEstendido _logEstendido;

        //VARIÃVEIS DE APOIO
        private MovimentoAuxiliarCartaoTef _layoutLog;

        public MovimentoAuxiliarCartaoTef LayoutLog => _layoutLog;

        /// <summary>
        /// LogEstendido is built first, so a short extended string throws before any main-record
        /// field is read.
        /// </summary>
        public CartaoCredito(string stringLog, string stringLogEstendido)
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
            // Collection type is one digit; a blank or a letter here becomes 0 and is passed on as
            // 0.
            _tipoColetaCartao           = ParseInt32(stringLog.Substring(58, 1));
            _numeroAutorizador          = ParseInt32(stringLog.Substring(59, 2));
            _numeroCartao               = stringLog.Substring(61, 37);
            // Expiry stays the raw four-character slice, padding included, unlike Cancelamento,
            // which round-trips it through int.
            _vencimentoCartao           = stringLog.Substring(98, 4);
            _tipoOperacao               = stringLog.Substring(102, 2);
            _numeroParcelas             = ParseInt32(stringLog.Substring(104, 2));
            // The prepaid flag is a single character kept as text and passed unchanged as the
            // movement's last argument; layouts without it pass an empty string there.
            _cartaoPrePago              = stringLog.Substring(106, 1);
            _reservado1                 = stringLog.Substring(107, 9);
            _valorParcela               = ParseDecimal(stringLog.Substring(116, 12));
            _valorTaxaServico           = ParseDecimal(stringLog.Substring(128, 12));
            _reservado2                 = stringLog.Substring(140, 9);
            _codigoResposta             = ParseInt32(stringLog.Substring(149, 2));
            _numeroControleRede         = stringLog.Substring(151, 9);
            _numeroControle             = ParseInt32(stringLog.Substring(160, 6));
            _numeroAutorizacaoRede      = stringLog.Substring(166, 6);
            _mensagemErro               = stringLog.Substring(172, 20);
            // The boarding fee at offset 192 sits where other layouts have reserved space; it is
            // parsed but not passed to the movement.
            _valorTaxaEmbarque          = ParseDecimal(stringLog.Substring(192, 12));
            _reservado3                 = stringLog.Substring(204, 43);
            _codigoOperadora            = ParseInt32(stringLog.Substring(247, 4));
            _numeroAutorizadorRedeQUASAZO8 = ParseInt32(stringLog.Substring(251, 4));

            // Unlike the debit and crediário layouts, this passes the two-digit authorizer number
            // instead of the parsed authorization code. It also passes the collection type, and a
            // literal 1 where they pass the parsed operation type.
            _layoutLog = new MovimentoAuxiliarCartaoTef(1, _numeroLoja.ToString(), _numeroCartao, _numeroParcelas, _valorParcela, _valorTaxaServico, _vencimentoCartao, _numeroAutorizador, _codigoOperadora, _codigoTransacao, _codigoResposta, _tipoColetaCartao, 1, _numeroAutorizacaoRede, _logEstendido.CodigoBandeira, _logEstendido.CNPJRedeAdquirente, _logEstendido.NomePortadorCartao, _numeroControleRede, _tipoRegistro, stringLog, stringLogEstendido, _cartaoPrePago);
        }

        /// <summary>
        /// Example: "000000001999" parses to 1999 and returns 19.99; any amount over 21474836.47
        /// overflows the int parse and returns 0.
        /// </summary>
        public decimal ParseDecimal(string value)
        {
            int valorInteiro = ParseInt32(value);
            return valorInteiro / 100M;
        }

        /// <summary>
        /// Blank-padded digits still parse because default styles allow surrounding whitespace; any
        /// other non-numeric text yields 0.
        /// </summary>
        public int ParseInt32(string value)
        {
            if (int.TryParse(value, out var result))
                return result;

            return 0;
        }
    }
}
