namespace SelraBex.Infrastructure.MensagensErro
{
    /// <summary>
    /// Níveis de registro do SpeedTracer usados pelas funções administrativas.
    /// </summary>
    internal static class EnumSpeedTracer
    {
        /// <summary>
        /// Registro avulso de uma operação (nível 1 do SpeedTracer, como os demais registros avulsos do QuasaZo).
        /// </summary>
        public const int LogError = 1;
    }
}
