/*
 * Records whether authentication started and keeps pending payments in a list that starts empty,
 * so callers can add to it at once.
 */
using System.Collections.Generic;

namespace BELSAZO.Scarf.Domain.TEF
{
    public class TransacaoEletronicaAutenticacao
    {
        public bool Iniciado { get; set; }
        public List<PagamentoEfetuado> PagamentosPendentes { get; set; }
        
        public TransacaoEletronicaAutenticacao()
        {
            PagamentosPendentes = new List<PagamentoEfetuado>();
        }
    }
}
