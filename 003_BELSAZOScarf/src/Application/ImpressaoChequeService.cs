/*
 * Chooses a check-printing strategy from the printer model in the view model and hands the request
 * to it, after logging the serialized input. A check prints only when the strategy's
 * ValidarInformacoes accepts the data. Free text goes straight to the strategy with no validation
 * step.
 */
using BELSAZO.Scarf.Domain.Cheque;
using BELSAZO.Scarf.Domain.Interfaces;
using BELSAZO.Scarf.Infrastructure.Logging;
using BELSAZO.Scarf.ViewModels;
using Newtonsoft.Json;

namespace BELSAZO.Scarf.Application
{
    public class ImpressaoChequeService
    {
        public void ImprimirCheque(ImpressaoChequeViewModel cheque)
        {
            SpeedTracer.Trace("Dados para impressão de cheque após conversão: {0}", JsonConvert.SerializeObject(cheque));

            var logicaImpressaoCheque = RetornarImpressaoDeChequePorTipo(cheque.ModeloImpressora);

            if (logicaImpressaoCheque.ValidarInformacoes(cheque))
                logicaImpressaoCheque.ImprimirCheque(cheque);
        }

        public void ImprimirTextoNaoFormatado(ImpressaoTextoEmChequeViewModel dados)
        {
            SpeedTracer.Trace("Dados para impressão de texto não formatado em impressora de cheque após conversão: {0}", JsonConvert.SerializeObject(dados));
            RetornarImpressaoDeChequePorTipo(dados.ModeloImpressora).ImprimirTextoNaoFormatado(dados);
        }


        //Aqui devem entrar todas as implementações que deverão ser seguidas para impressão dos diferentes modelos de cheques
        private IImpressaoCheque RetornarImpressaoDeChequePorTipo(ModeloImpressoraCheque tipo)
        {
            // Only BematechDP20 has a strategy, and a new instance is created on each call. Every
            // other model is logged and yields null.
            if (tipo == ModeloImpressoraCheque.BematechDP20)
                return new ImpressaoChequeBematechDP20();

            SpeedTracer.Trace("Modelo de impressora de cheques não suportado.");
            return null;
        }
    }
}
