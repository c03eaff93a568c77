/*
 * Undoes each payment through the terminal library's DesfazerCartao, by NSU and value, in list
 * order; unlike confirmation, no position is passed. An exception stops the loop and leaves later
 * payments untouched.
 */
using SelraBex.BLL.QuasaZo;
using BELSAZO.Scarf.Domain.TEF;
using BELSAZO.Scarf.Infrastructure.Logging;

namespace BELSAZO.Scarf.Application.TEF
{
    public class DesfazedorPagamentos : IProcessadorPagamentos
    {
        private readonly SelraBex.BLL.QuasaZo.QuasaZo tef;

        public DesfazedorPagamentos()
        {
            tef = NotificadorUI.Instance.QuasaZo;
        }

        public void Executar(TransacaoEletronicaConfirmacao confirmacao)
        {
            foreach (var p in confirmacao.Pagamentos)
            {
                tef.DesfazerCartao(p.Nsu, p.Valor);
            }
        }
    }
}
