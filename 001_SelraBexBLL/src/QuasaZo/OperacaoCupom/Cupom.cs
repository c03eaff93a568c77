/*
 * Reads a whole receipt file into ComprovantePagamento when constructed, locating it through
 * ConfiguracaoCupom's directory and PDV number.
 */
using System;
using System.IO;

namespace SelraBex.BLL.QuasaZo.OperacaoCupom
{
    internal class Cupom
    {
        public string ComprovantePagamento;
        public Cupom(int numeroControle)
        {
            try
            {
                string diretorioCupom = string.Empty;

                // Zero selects ULTIMO.PRN. Otherwise, control 1234 with PDV "007" reads
                // <dir>\001234.007.
                if (numeroControle == 0)
                    diretorioCupom = ConfiguracaoCupom.GetDiretorioCupom() + "\\ULTIMO.PRN";
                else
                    diretorioCupom = ConfiguracaoCupom.GetDiretorioCupom() + "\\" + numeroControle.ToString("000000") + "." + ConfiguracaoCupom.GetNumeroPDV();

                using (var arq = new StreamReader(diretorioCupom))
                {
                    this.ComprovantePagamento = arq.ReadToEnd();
                }
            }
            catch (Exception ex)
            {
                // Any failure is rethrown with the directory, padded control number and PDV in the
                // message, and the original exception kept as inner.
                throw new Exception($"Cupom: {ConfiguracaoCupom.GetDiretorioCupom()}; Número Controle: {numeroControle.ToString("000000")}; Número PDV: {ConfiguracaoCupom.GetNumeroPDV()}", ex);
            }            
        }
    }
}
