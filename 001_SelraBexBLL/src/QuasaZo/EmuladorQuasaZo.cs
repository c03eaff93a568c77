/*
 * Implements IDTef without any device work. Every void member does nothing, the payment reports
 * success, and the receipt is a constant text. The CPF query returns a fixed digit string, the
 * auxiliary record is null, and each integer-returning call returns zero. A caller can therefore
 * run a full payment sequence against it and get a consistent, predictable answer at every step.
 */
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.StateMachine;
using SelraBex.BLL.Parametros;
using System;

namespace SelraBex.BLL.QuasaZo
{
    /// <summary>
    /// Only returns constants, so the answers never depend on earlier calls or on the arguments
    /// given.
    /// </summary>
    public class EmuladorQuasaZo : IDTef
    {
        public void Configura(LocalChamada localChamada)
        { }

        public bool EfetuaPagamento(TipoPagamento tipoTransacao, decimal valor, int numeroCupom, string tipoOperacao, int numeroParcelas, int sequenciaParcela, DateTime data, decimal valorParcela, decimal valorTaxaServico, LocalChamada localChamada, ParametrosPagamentoVitrine parametrosPagamentoVitrine)
        {
            // Succeeds regardless of amount, coupon or payment type, so the caller always
            // continues to receipt capture.
            return true;
        }

        public string CapturaTextoComprovante(int index)
        {
            return "TEXTO COMPROVANTE";
        }

        public void ConcluiTransacao(LocalChamada localChamada, int index, int nsu, TipoPagamento tipoPagamento)
        { }

        public void FinalizaTransacao(LocalChamada localChamada)
        { }

        public void FuncoesAdministrativas(int tipoFuncao, decimal valorTransacao, int numeroCupom)
        { }

        public void FinalizaConexaoQuasaZo()
        {
        }

        public object RetornaRegistroAuxiliarTef()
        {
            // Callers reading the auxiliary record receive null here and must handle it.
            return null;
        }

        public string FuncoesPinPadTransacaoEspecialCPF()
        {
            return "11111111111"; //NOSONAR
        }

        public int DefineParametroTransacao(int codigoParametro, string valorParametro, int tamanhoParametro)
        {
            return 0;
        }

        public int ExibirImagemPinPad(string tokenPayHub, string caminhoArquivo)
        {
            return 0;
        }

        public int ApagarImagemQuasaZo()
        {
            return 0;
        }
    }
}
