/*
 * Seven outcome codes from 0 to 6; Sucesso, at 0, is also the default value.
 */
namespace BELSAZO.Scarf.Domain.Enums
{
    public enum TipoComportamento
    {
        Sucesso = 0,
        Falha = 1,
        Pendente = 2,
        Denegacao = 3,
        Generico = 4,
        POS = 5,
        FalhaIntegrador = 6
    }
}
