/*
 * Parses the extended TEF log record into public properties. Each field's start and length come
 * from a LayoutLogEstendido instance rather than hard-coded offsets, so changing that layout moves
 * the slices here. Each slice is trimmed before it is stored or parsed, which strips blank padding
 * from text such as the holder name and acquirer CNPJ. Each record class in this folder builds one
 * before reading its own line. The cancellation and card classes pass on CodigoBandeira,
 * CNPJRedeAdquirente and NomePortadorCartao.
 */
using SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Layouts;

namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.LayoutLogs
{
    public class LogEstendido
    {
        public int NumeroLoja { get; set; }
        public string TipoRegistro { get; set; }
        public string Data { get; set; }
        public string Hora { get; set; }
        public int CodigoTransacao { get; set; }
        public int NumeroEquipamento { get; set; }
        public int NumeroControle { get; set; }
        public decimal ValorOriginal { get; set; }
        public decimal ValorDesconto { get; set; }
        public decimal ValorFinal { get; set; }
        public string CodigoBandeira { get; set; }
        public int CodigoProdutoRede { get; set; }
        public string Reservado { get; set; }
        public string CNPJRedeAdquirente { get; set; }
        public string NomePortadorCartao { get; set; }

        /// <summary>
        /// A null string throws NullReferenceException on the first Substring. A string shorter
        /// than the end of any field throws ArgumentOutOfRangeException. Nothing is caught, so the
        /// calling record constructor fails too.
        /// </summary>
        public LogEstendido(string stringLog)
        {
            // A new layout object is made for each record; every slice reads PosicaoInicial and
            // Tamanho from one of its field descriptors.
            var layoutLogEstendido = new LayoutLogEstendido();
            NumeroLoja = ParseInt32(stringLog.Substring(layoutLogEstendido.NumeroLoja.PosicaoInicial, layoutLogEstendido.NumeroLoja.Tamanho).Trim());
            TipoRegistro = stringLog.Substring(layoutLogEstendido.TipoRegistro.PosicaoInicial, layoutLogEstendido.TipoRegistro.Tamanho).Trim();
            Data = stringLog.Substring(layoutLogEstendido.Data.PosicaoInicial, layoutLogEstendido.Data.Tamanho).Trim();
            Hora = stringLog.Substring(layoutLogEstendido.Hora.PosicaoInicial, layoutLogEstendido.Hora.Tamanho).Trim();
            CodigoTransacao = ParseInt32(stringLog.Substring(layoutLogEstendido.CodigoTransacao.PosicaoInicial, layoutLogEstendido.CodigoTransacao.Tamanho).Trim());
            NumeroEquipamento = ParseInt32(stringLog.Substring(layoutLogEstendido.NumeroEquipamento.PosicaoInicial, layoutLogEstendido.NumeroEquipamento.Tamanho).Trim());
            NumeroControle = ParseInt32(stringLog.Substring(layoutLogEstendido.NumeroControle.PosicaoInicial, layoutLogEstendido.NumeroControle.Tamanho).Trim());
            // Money fields use two implied decimals after trimming: " 1500" parses to 1500 and
            // becomes 15.00.
            ValorOriginal = ParseDecimal(stringLog.Substring(layoutLogEstendido.ValorOriginal.PosicaoInicial, layoutLogEstendido.ValorOriginal.Tamanho).Trim());
            ValorDesconto = ParseDecimal(stringLog.Substring(layoutLogEstendido.ValorDesconto.PosicaoInicial, layoutLogEstendido.ValorDesconto.Tamanho).Trim());
            ValorFinal = ParseDecimal(stringLog.Substring(layoutLogEstendido.ValorFinal.PosicaoInicial, layoutLogEstendido.ValorFinal.Tamanho).Trim());
            CodigoBandeira = stringLog.Substring(layoutLogEstendido.CodigoBandeira.PosicaoInicial, layoutLogEstendido.CodigoBandeira.Tamanho).Trim();
            CodigoProdutoRede = ParseInt32(stringLog.Substring(layoutLogEstendido.CodigoProdutoRede.PosicaoInicial, layoutLogEstendido.CodigoProdutoRede.Tamanho).Trim());
            Reservado = stringLog.Substring(layoutLogEstendido.Reservado.PosicaoInicial, layoutLogEstendido.Reservado.Tamanho).Trim();
            CNPJRedeAdquirente = stringLog.Substring(layoutLogEstendido.CnpjRedeAdquirente.PosicaoInicial, layoutLogEstendido.CnpjRedeAdquirente.Tamanho).Trim();
            NomePortadorCartao = stringLog.Substring(layoutLogEstendido.NomePortadorCartao.PosicaoInicial, layoutLogEstendido.NomePortadorCartao.Tamanho).Trim();
        }

        /// <summary>
        /// Because the intermediate is an int, values above 21474836.47 parse as 0.
        /// </summary>
        public decimal ParseDecimal(string value)
        {
            int valorInteiro = ParseInt32(value);
            return valorInteiro / 100M;
        }

        /// <summary>
        /// Trimmed slices that are empty or contain non-digits give 0, so a blank numeric field
        /// looks the same as a real zero.
        /// </summary>
        public int ParseInt32(string value)
        {
            if (int.TryParse(value, out var result))
                return result;

            return 0;
        }
    }
}
