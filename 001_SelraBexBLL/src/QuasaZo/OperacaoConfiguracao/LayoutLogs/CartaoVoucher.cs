/*
 * Decodes a voucher-card transaction from a fixed-width main log plus an extended log and builds
 * the MovimentoAuxiliarCartaoTef that LayoutLog exposes. All parsing and the layout build happen
 * in the constructor, so LayoutLog is complete once construction succeeds. From position 61 on,
 * its slices differ from AcumuloPontos: card number, expiry, response code and network numbers sit
 * at other offsets, though both layouts end with a four-character field at 251.
 */
using System;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tabelas;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.LayoutLogs
{
    public class CartaoVoucher
    {
        #region Campos
        private int _numeroEmpresa; // dois digitos - borda esquerda
        private int _numeroLoja; // seis digitos
        private string _tipoRegistro;
        private string _data;
        private string _hora;
        private int _codigoTransacao;
        private int _numeroEquipamento;
        private int _numeroFiscalEquipamento;
        private int _numeroCupom;
        private decimal _valorTransacao;
        private string _reservado1;
        private int _numeroAutorizador;
        private string _numeroCartao;  //Branco
        private string _vencimentoCartao;
        private string _reservado2;
        private int _codigoResposta;
        private string _numeroControleRede;//Branco
        private int _numeroControle;
        private string _numeroAutorizacaoRede;//branco
        private string _mensagemErro;
        private string _reservado3;
        private int _codigoOperadora;
        private int _numeroAutorizadorRedeQUASAZO8;//brancos

        // layout estendido
        private LogEstendido _logEstendido;
        /// <summary>
        /// Set only by the constructor, so repeated reads of LayoutLog return the same instance.
        /// </summary>
        private MovimentoAuxiliarCartaoTef _layoutLog;

        public MovimentoAuxiliarCartaoTef LayoutLog { get { return _layoutLog; } }

        #endregion

        /// <summary>
        /// Construtor da classe Cartao Voucher
        /// </summary>
        /// <param name="stringLog">String em Layout definido no offline para ser convertida.</param>
        public CartaoVoucher(string stringLog, string stringLogEstendido)
        {
            // Built first because its bandeira code, acquirer CNPJ and cardholder name feed the
            // layout assembled at the end of the constructor.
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
            // Two implied decimals, as in the other layouts: "000000001990" becomes 19.90.
            _valorTransacao = ParseDecimal(stringLog.Substring(46, 12));
            _reservado1 = stringLog.Substring(58, 1);
            _numeroAutorizador = ParseInt32(stringLog.Substring(59, 2));
            // Kept as the raw 37-character slice, padding included; MovimentoAuxiliarCartaoTef
            // treats only null or empty as no card, so a space-filled slice still yields a BIN of
            // six spaces.
            _numeroCartao = stringLog.Substring(61, 37);  //Branco
            _vencimentoCartao = stringLog.Substring(98, 4);
            _reservado2 = stringLog.Substring(102, 47);
            _codigoResposta = ParseInt32(stringLog.Substring(149, 2));
            _numeroControleRede = stringLog.Substring(151, 9);//Branco
            _numeroControle = ParseInt32(stringLog.Substring(160, 6));
            _numeroAutorizacaoRede = stringLog.Substring(166, 6);//branco
            _mensagemErro = stringLog.Substring(172, 20);
            _reservado3 = stringLog.Substring(192, 55);
            _codigoOperadora = ParseInt32(stringLog.Substring(247, 4));
            _numeroAutorizadorRedeQUASAZO8 = ParseInt32(stringLog.Substring(251, 4));

            // Arguments map by position: id 1; the store number as PDV, where ToString drops
            // leading zeros so "000123" becomes "123"; zero installments, installment value and
            // service fee; authorizer, operator, transaction code and response code into the
            // network, operator, transaction and return-status ids; zeros for collection and
            // operation type; and the network control number as NsuHost.
            _layoutLog = new MovimentoAuxiliarCartaoTef   ( 
                1,
                _numeroLoja.ToString(),
                _numeroCartao,
                0,
                0,
                0,
                _vencimentoCartao,

               _numeroAutorizador,
                _codigoOperadora,
                _codigoTransacao,
                _codigoResposta,
                0,
                0,
                _numeroAutorizacaoRede,

                _logEstendido.CodigoBandeira,
                _logEstendido.CNPJRedeAdquirente,
                _logEstendido.NomePortadorCartao,
                _numeroControleRede,
                _tipoRegistro,

                stringLog,
                stringLogEstendido,
                string.Empty
                );
        }

        /// <summary>
        /// Converte a string para um número decimal
        /// </summary>
        /// <param name="value">String a ser convertida.</param>
        /// <returns>Valor Decimal.</returns>
        public decimal ParseDecimal(string value)
        {
            // A slice over 2147483647 or with non-digits gives 0.00 rather than throwing.
            return ParseInt32(value) / 100m;
        }

        /// <summary>
        /// Converte a string para um número Inteiro de 32bits
        /// </summary>
        /// <param name="value">String a ser convertida.</param>
        /// <returns>Valor Int32.</returns>
        public int ParseInt32(string value)
        {
            int result = 0;

            // A false TryParse already leaves result at 0, so the method returns either the parsed
            // value or zero.
            if (int.TryParse(value, out result))
            {
                return result;
            }
            return 0;
        }
    }
}
