namespace SelraBex.BLL.QuasaZo.OperacaoConfiguracao.Tracer
{
    /// <summary>
    /// Níveis aceitos por SpeedTracer.Trace: 1 abre a tabela, 2 acrescenta uma linha, 3 fecha a tabela.
    /// </summary>
    internal static class EnumTracer
    {
        public const int Level1 = 1;
        public const int Level2 = 2;
        public const int Level3 = 3;
    }
}
