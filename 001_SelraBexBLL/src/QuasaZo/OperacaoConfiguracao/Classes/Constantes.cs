/*
 * Enumerations for form kinds and dialog buttons, each numbered explicitly from zero.
 */
namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes
{
    public enum TipoForm
    { 
        Principal = 0,
        Administrativo = 1,
        Mensagem = 2
    }

    public enum TipoBotao
    {
        Ok = 0,
        Cancel = 1,
        Retry = 2
    }
}
