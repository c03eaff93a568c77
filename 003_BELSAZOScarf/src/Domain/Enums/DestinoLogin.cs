namespace BELSAZO.Scarf.Domain.Enums
{
    /// <summary>
    /// Explicit values keep stored or cast integers mapped even if members are reordered.
    /// </summary>
    public enum DestinoLogin
    {
        ConfiguracaoSat = 0,
        ConfiguracaoImpressora = 1,
        // Nomes usados pelas telas do programa (004) para os mesmos destinos.
        Local = ConfiguracaoSat, ConfigurarSatvfa = ConfiguracaoSat,
        Remoto = ConfiguracaoImpressora, ConfigurarImpressora = ConfiguracaoImpressora
    }
}
