using System.Text;

namespace SelraBex.BLL.QuasaZo.OperacaoPagamento
{
    /// <summary>
    /// Representa a operação de um pagamento.
    /// </summary>
    public interface IPagamento
    {
        /// <summary>
        /// Número de controle gerado pela aplicação.
        /// </summary>
        int NumeroControle { get; }


        /// <summary>
        /// Verifica a conclusão do pagamento, se não for gera um número de controle.
        /// </summary>
        /// <param name="numeroControle">Parâmetro de entrada de número de controle</param>
        /// <returns>Parâmetro de saída de número de controle</returns>
        void GeraConclusao(StringBuilder numeroControle);

        /// <summary>
        /// Pega via do cupom na QuasaZo.
        /// </summary>
        /// <returns></returns>
        string GeraCupom();

        /// <summary>
        /// Finaliza a operação no QuasaZo.
        /// </summary>
        /// <returns></returns>
        void GeraFinalizacao();

        /// <summary>
        /// Dispara o pagamento no QuasaZo.
        /// </summary>
        /// <param name="valor"></param>
        /// <param name="numeroCupom"></param>
        /// <returns></returns>
        bool GeraPagamento(decimal valor, int numeroCupom, string tipoOperacao, int numeroParcelas, 
            int sequenciaParcela, System.DateTime data, decimal valorParcela, decimal valorTaxaServico);
    }
}
