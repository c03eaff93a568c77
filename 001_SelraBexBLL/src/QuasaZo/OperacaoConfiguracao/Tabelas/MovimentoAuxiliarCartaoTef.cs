/*
 * Models a card TEF movement whose values are mostly set once by the constructor, with card-number
 * details derived during construction. The one-argument constructor chains to the full one with id
 * 1, the given PDV number, and empty or zero values for everything else. The full constructor
 * copies its arguments, renames a few (idBandeiras to CodigoBandeira, numeroControleRede to
 * NsuHost) and splits the card number into BIN and embossed digits.
 */
using System;
using System.Data.SqlClient;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tabelas
{
    public class MovimentoAuxiliarCartaoTef
    {
        /// <summary>
        /// Read only through NomePortadorCartao, which substitutes a fallback text when the stored
        /// name is missing.
        /// </summary>
        private string _nomePortadorCartao;

        public int IdMovimentoAuxiliarCartaoTef { get; private set; }
        public string NumeroPdv { get; private set; }
        public int NumeroParcelas { get; private set; }
        public decimal ValorParcela { get; private set; }
        public decimal ValorTaxaServico { get; private set; }

        public int IdMovimentoCartaoTefRedesAutorizadoras { get; private set; }
        public int IdMovimentoCartaoTefOperadoras { get; private set; }
        public string CodigoBandeira { get; private set; }
        public int IdMovimentoCartaoTefTransacoes { get; private set; }
        public int IdMovimentoCartaoTefStatusRetorno { get; private set; }
        public int IdMovimentoCartaoTefTipoColeta { get; private set; }
        public int IdMovimentoCartaoTefTipoOperacao { get; private set; }

        public string CodigoAutorizacao { get; private set; }
        public string CNPJRedeAdquirente { get; private set; }
        public string NumeroCartao { get; private set; }

        public string Log { get; private set; }
        public string LogEstendido { get; private set; }

        public string NomePortadorCartao
        {
            get
            {
                // Only null or empty triggers the fallback "Não identificado"; a name made of
                // spaces is returned as it is.
                return string.IsNullOrEmpty(_nomePortadorCartao) ? "Não identificado" : _nomePortadorCartao;
            }
        }

        /// <summary>
        /// Unlike the rest, these five properties have public setters, so the values derived in the
        /// constructor can be overwritten later.
        /// </summary>
        public string BinCartao { get; set; }
        public string EmbossoCartao { get; set; }
        public string VencimentoCartao { get; set; }
        public string NsuHost { get; set; }
        public string TipoRegistro { get; set; }
        public string CartaoPrePago { get; private set; }

        /// <summary>
        /// Construtor do objeto
        /// </summary>
        public MovimentoAuxiliarCartaoTef(string numeroPDV)
            : this(1, numeroPDV, string.Empty, 0, 0, 0, string.Empty, 0, 0, 0, 0, 0, 0, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty, string.Empty)
        {
        }

        /// <summary>
        /// Construtor do objeto
        /// </summary>
        public MovimentoAuxiliarCartaoTef(int id,
                                          string numeroPDV,
                                          string numeroCartao,
                                          int numeroParcelas,
                                          decimal valorParcela,
                                          decimal valorTaxaServico,
                                          string vencimentoCartao,
                                          int idRedesAutorizadoras,
                                          int idOperadoras,
                                          int idTransacoes,
                                          int idStatusRetorno,
                                          int idTipoColeta,
                                          int idTipoOperacao,
                                          string codigoAutorizacao,
                                          string idBandeiras,
                                          string cnpjRedeAdquirente,
                                          string nomePortadorCartao,
                                          string numeroControleRede,
                                          string tipoRegistro,
                                          string log,
                                          string logEstendido,
                                          string cartaoPrePago)
        {
            IdMovimentoAuxiliarCartaoTef = id;
            NumeroPdv = numeroPDV;
            NumeroCartao = numeroCartao;
            // Installment count, installment value and service fee are taken as given, with no
            // range checks.
            NumeroParcelas = numeroParcelas;
            ValorParcela = valorParcela;
            ValorTaxaServico = valorTaxaServico;
            VencimentoCartao = vencimentoCartao;

            IdMovimentoCartaoTefRedesAutorizadoras = idRedesAutorizadoras;
            IdMovimentoCartaoTefOperadoras = idOperadoras;
            CodigoBandeira = idBandeiras;
            IdMovimentoCartaoTefTransacoes = idTransacoes;
            IdMovimentoCartaoTefStatusRetorno = idStatusRetorno;
            IdMovimentoCartaoTefTipoColeta = idTipoColeta;
            IdMovimentoCartaoTefTipoOperacao = idTipoOperacao;

            CodigoAutorizacao = codigoAutorizacao;
            CNPJRedeAdquirente = cnpjRedeAdquirente;
            _nomePortadorCartao = nomePortadorCartao;
            NsuHost = numeroControleRede;
            TipoRegistro = tipoRegistro;

            // With no card number, both BIN and embossed number are left empty and no slicing is
            // attempted.
            if (string.IsNullOrEmpty(numeroCartao))
            {
                BinCartao = string.Empty;
                EmbossoCartao = string.Empty;
            }
            else
            {
                // A non-empty number shorter than six characters makes Substring throw
                // ArgumentOutOfRangeException.
                BinCartao = numeroCartao.Substring(0, 6);
                // Every occurrence of the BIN and every asterisk is removed: "123456******7890"
                // gives BIN "123456" and embossed "7890", while "123456**123456" gives an empty
                // embossed number.
                EmbossoCartao = numeroCartao.Replace(BinCartao, string.Empty).Replace("*", string.Empty);
            }

            // The raw main and extended log strings are kept as received, so the movement carries
            // its source records.
            Log = log;
            LogEstendido = logEstendido;
            CartaoPrePago = cartaoPrePago;
        }
    }
}
