/*
 * Four balloon icon kinds, with Nenhum as 0 and the default.
 */
namespace BELSAZO.Scarf.Infrastructure.Logging
{
    public enum IconeBalloon
    {
        Nenhum = 0,
        Info = 1,
        Erro = 2,
        Alerta = 3
    }
}
