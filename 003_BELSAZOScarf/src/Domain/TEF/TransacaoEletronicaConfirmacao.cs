/*
 * Pairs a list of payments with the reasons they were rejected; the list passed in is kept as
 * given, and rejections start empty.
 */
using System.Collections.Generic;

namespace BELSAZO.Scarf.Domain.TEF
{
    public class TransacaoEletronicaConfirmacao
    {
        public List<PagamentoEfetuado> Pagamentos { get; private set; }
        public List<TransacaoEletronicaRejeicao> Rejeicoes { get; private set; }

        public TransacaoEletronicaConfirmacao(List<PagamentoEfetuado> pagamentos)
        {
            Pagamentos = pagamentos;
            Rejeicoes = new List<TransacaoEletronicaRejeicao>();
        }

        public void Rejeitar(string motivo)
        {
            Rejeicoes.Add(new TransacaoEletronicaRejeicao(motivo));
        }
        
        public void Rejeitar(List<string> motivos)
        {
            // Adds one rejection per string, in list order, with repeats included.
            foreach (var item in motivos)
            {
                Rejeitar(item);
            }
        }
    }
}
