/*
 * Operation kinds 1 to 8, with NaoEspecificado as 0; TefService moves the debit date only for
 * PreDatada and ParceladaSemJuros.
 */
namespace BELSAZO.Scarf.Domain.TEF
{
    public enum TipoOperacao
    {
        NaoEspecificado = 0,
        AVista = 1,
        FinanciamentoLojista = 2,
        FinanciamentoAdministradora = 3,
        ParceladaSemJuros = 4,
        ParceladaComJuros = 5,
        PreDatada = 6,
        ParceladoComEntrada = 7,
        ParceladoSemEntrada = 8,
    }
}
