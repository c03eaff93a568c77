/*
 * Parses one fixed-width log record into typed fields by character position and turns it into a
 * MovimentoAuxiliarCartaoTef. The constructor builds the extended-log object first and then slices
 * the main record. Numeric slices go through ParseInt32, which turns anything unparseable into
 * zero, and the amount goes through ParseDecimal with two implied decimals. CriaLeiauteLog carries
 * only the equipment number forward.
 */
using System;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tabelas;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.LayoutLogs
{
    internal class AcumuloPontos
    {
        #region Campos

        private int NumeroEmpresa; // dois digitos - borda esquerda
        private int NumeroLoja; // seis digitos
        private string TipoRegistro;
        private string Data;
        private string Hora;
        private int CodigoTransacao;
        private int NumeroEquipamento;
        private int NumeroFiscalEquipamento;
        private int NumeroCupom;
        private decimal ValorTransacao;
        private string FormaPagamento;
        private int NumeroAutorizador;
        private string CPFCNPJ;
        private string CodigoFuncionario;
        private int SaldoPontos;
        private int PontosOperação;
        private int CodigoResposta;
        private string NumeroControleRede;//Preenchido apenas após o primeiro CNF
        private int NumeroControle;
        private string NumeroAutorizacaoRede;//branco
        private string MensagemErro;
        private int CodigoOrigem;
        private string TelefoneCliente;
        private int BinTransacaoCartao;
        private string Reservado;
        private int NumeroAutorizador8;

        // layout estendido
        private LogEstendido logEstendido;

        #endregion

        /// <summary>
        /// stringLog must hold at least 255 characters, since the last slice reads positions 251 to
        /// 254; a shorter string makes Substring throw ArgumentOutOfRangeException, and a null one
        /// throws NullReferenceException.
        /// </summary>
        public AcumuloPontos(string stringLog, string stringLogEstendido)
        {
            // The extended log is handled before the main one, so if the LogEstendido constructor
            // throws, that happens before any main field is read.
            logEstendido = new LogEstendido(stringLogEstendido);

            NumeroEmpresa = ParseInt32(stringLog.Substring(0, 4));
            NumeroLoja = ParseInt32(stringLog.Substring(4, 6));
            TipoRegistro = stringLog.Substring(10, 3);
            Data = stringLog.Substring(13, 8);
            Hora = stringLog.Substring(21, 6);
            CodigoTransacao = ParseInt32(stringLog.Substring(27, 2));
            NumeroEquipamento = ParseInt32(stringLog.Substring(29, 3));
            NumeroFiscalEquipamento = ParseInt32(stringLog.Substring(32, 8));
            NumeroCupom = ParseInt32(stringLog.Substring(40, 6));
            // Twelve digits with two implied decimals: "000000012345" parses to 12345 and becomes
            // 123.45, while a value above 2147483647 fails Int32 parsing and gives 0.00.
            ValorTransacao = ParseDecimal(stringLog.Substring(46, 12));
            FormaPagamento = stringLog.Substring(58, 1);
            NumeroAutorizador = ParseInt32(stringLog.Substring(59, 2));
            CPFCNPJ = stringLog.Substring(61, 14);
            CodigoFuncionario = stringLog.Substring(75, 6);
            // Point balances also use twelve-character slices, so a balance beyond int.MaxValue
            // comes back as 0 rather than failing.
            SaldoPontos = ParseInt32(stringLog.Substring(81, 12));
            PontosOperação = ParseInt32(stringLog.Substring(93, 12));
            CodigoResposta = ParseInt32(stringLog.Substring(105, 2));
            NumeroControleRede = stringLog.Substring(107, 12);
            NumeroControle = ParseInt32(stringLog.Substring(119, 6));
            NumeroAutorizacaoRede = stringLog.Substring(125, 12);
            MensagemErro = stringLog.Substring(137, 20);
            CodigoOrigem = ParseInt32(stringLog.Substring(157, 5));
            TelefoneCliente = stringLog.Substring(162, 15);
            BinTransacaoCartao = ParseInt32(stringLog.Substring(177, 6));
            Reservado = stringLog.Substring(183, 68);
            NumeroAutorizador8 = ParseInt32(stringLog.Substring(251, 4));
        }

        public MovimentoAuxiliarCartaoTef  CriaLeiauteLog()
        {
            // Only the equipment number is passed, as the PDV number, through the one-argument
            // constructor that zeroes or empties every other field; ToString drops leading zeros,
            // so "007" becomes "7".
            return new MovimentoAuxiliarCartaoTef(NumeroEquipamento.ToString());
        }
        
        /// <summary>
        /// Converte a string para um número decimal
        /// </summary>
        /// <param name="value">String a ser convertida.</param>
        /// <returns>Valor Decimal.</returns>
        public decimal ParseDecimal(string value)
        {
            // Dividing by 100m keeps the result exact in decimal; a blank or non-numeric slice
            // yields 0.00.
            return ParseInt32(value) / 100m;
        }

        /// <summary>
        /// Converte a string para um número Inteiro de 32bits
        /// </summary>
        /// <param name="value">String a ser convertida.</param>
        /// <returns>Valor Int32.</returns>
        public int ParseInt32(string value)
        {
            int valor;

            // TryParse with default styles accepts surrounding spaces and a leading sign, so "
            // 42" gives 42, while an all-blank slice fails and returns 0.
            if (int.TryParse(value, out valor))
            {
                return valor;
            }
            return 0;
        }
    }
}
