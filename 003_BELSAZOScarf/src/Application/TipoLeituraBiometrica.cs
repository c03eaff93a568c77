/*
 * Two reading kinds, Cadastro as 0 and Captura as 1, visible only inside this assembly.
 */
namespace BELSAZO.Scarf.Application
{
    internal enum TipoLeituraBiometrica
    {
        Cadastro = 0,
        Captura = 1
    }
}
