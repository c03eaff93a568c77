/*
 * Describes a fixed-width field as a start position and an exclusive end, so Tamanho for 4 to 10
 * is 6.
 */
namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Layouts
{
    public class CampoRegistro
    {
        public int PosicaoInicial { get; set; }

        public int PosicaoFinal { get; set; }

        public int Tamanho
        {
            get
            {
                return PosicaoFinal - PosicaoInicial;
            }
        }
    }
}
