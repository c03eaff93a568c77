using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes;
using System;

namespace BELSAZO.Scarf.Domain.TEF
{
    public static class TipoTransacaoExtensions
    {
        /// <summary>
        /// Mapped by name: the library numbers its payment types differently (Debito = 0,
        /// Desconhecido = 9999).
        /// </summary>
        public static TipoPagamento ObterTipoPagamento(this TipoTransacao tipoTransacao)
        {
            return (TipoPagamento)Enum.Parse(typeof(TipoPagamento), tipoTransacao.ToString());
        }

        /// <summary>
        /// Two-digit operation code passed to the terminal library, e.g. PreDatada gives "06".
        /// </summary>
        public static string AsCodigo(this TipoOperacao tipoOperacao)
        {
            return ((int)tipoOperacao).ToString("00");
        }
    }
}
