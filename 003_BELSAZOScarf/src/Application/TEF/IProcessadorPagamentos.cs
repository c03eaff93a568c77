/*
 * A step that TefService.ProcessarPagamentos runs on a confirmation's payments.
 */
using BELSAZO.Scarf.Domain.TEF;

namespace BELSAZO.Scarf.Application.TEF
{
    public interface IProcessadorPagamentos
    {
        void Executar(TransacaoEletronicaConfirmacao confirmacao);
    }
}
