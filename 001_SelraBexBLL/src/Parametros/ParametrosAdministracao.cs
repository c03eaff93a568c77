/*
 * Carries an administrative request: function type code, transaction value and coupon number.
 */
namespace SelraBex.BLL.Parametros
{
    public class ParametrosAdministracao
    {
        public int TipoFuncao { get; set; }
        public decimal ValorTransacao { get; set; }
        public int NumeroCupom { get; set; }
    }
}
