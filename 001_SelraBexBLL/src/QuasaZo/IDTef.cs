/*
 * Declares the operations a payment provider exposes: configuring it for a calling location,
 * running a payment with its installment, fee and date details, reading receipt text, concluding
 * and finalizing transactions, administrative functions, closing the connection, and pin-pad
 * actions.
 */
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Classes;
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.StateMachine;
using SelraBex.BLL.Parametros;
using System;

namespace SelraBex.BLL.QuasaZo
{
    public interface IDTef
    {
        void Configura(LocalChamada localChamada);

        bool EfetuaPagamento(TipoPagamento tipoTransacao, decimal valor, int numeroCupom, string tipoOperacao, int numeroParcelas, int sequenciaParcela, DateTime data, decimal valorParcela, decimal valorTaxaServico, LocalChamada localChamada, ParametrosPagamentoVitrine parametrosPagamentoVitrine);

        /// <summary>
        /// Receipt text is read by integer index, the same kind of index that ConcluiTransacao
        /// takes.
        /// </summary>
        string CapturaTextoComprovante(int index);

        void ConcluiTransacao(LocalChamada localChamada, int index, int nsu, TipoPagamento tipoPagamento);

        void FinalizaTransacao(LocalChamada localChamada);

        void FuncoesAdministrativas(int tipoFuncao, decimal valorTransacao, int numeroCupom);

        void FinalizaConexaoQuasaZo();

        /// <summary>
        /// Returns a plain object, so callers must cast it to the concrete record type.
        /// </summary>
        object RetornaRegistroAuxiliarTef();

        int DefineParametroTransacao(int codigoParametro, string valorParametro, int tamanhoParametro);

        string FuncoesPinPadTransacaoEspecialCPF();

        int ExibirImagemPinPad(string tokenPayHub, string caminhoArquivo);

        int ApagarImagemQuasaZo();
    }
}
