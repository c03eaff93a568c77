/*
 * Decides whether a QuasaZo call is allowed from the current calling location and returns true or
 * false. It holds no state, so the result depends only on the two arguments.
 */
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tracer;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.StateMachine
{
    public class QuasaZoStateMachine
    {
        /// <summary>
        /// Returns whether chamadaQuasaZo may be called from localChamada. Configura, EfetuaPagamento
        /// and CapturaTextoComprovante are restricted to the locations listed. FinalizaTransacao,
        /// FuncoesAdministrativas and any other call are always allowed.
        /// </summary>
        public bool ValidaEstado(LocalChamada localChamada, ChamadaQuasaZo chamadaQuasaZo)
        {
            switch (chamadaQuasaZo)
            {
                case ChamadaQuasaZo.Configura:
                    // Example: Configura from Inicio returns true; from any other location it
                    // breaks out of the switch and returns false.
                    if (localChamada == LocalChamada.Inicio)
                        return true;
                    break;

                case ChamadaQuasaZo.EfetuaPagamento:
                    if (
                        localChamada == LocalChamada.RealizarPagamentoCartao ||
                        localChamada == LocalChamada.AdicionarPagamentoCartao ||
                        localChamada == LocalChamada.FinalizarAntecipacaoFinanceira ||
                        localChamada == LocalChamada.ImprimirCupomVinculadoTEF)
                    {
                        return true;
                    }
                    break;

                case ChamadaQuasaZo.CapturaTextoComprovante:
                    // Receipt-text capture shares ImprimirCupomVinculadoTEF with EfetuaPagamento,
                    // the one location allowed for both calls.
                    if (localChamada == LocalChamada.ImprimirCupomVinculadoTEF)
                    {
                        return true;
                    }
                    break;

                case ChamadaQuasaZo.FinalizaTransacao:
                    return true;

                case ChamadaQuasaZo.FuncoesAdministrativas:
                    return true;
                default:
                    return true;
            }

            // Reached only through a break, that is, a restricted call made from a location not
            // listed for it.
            return false;
        }

    }
}
