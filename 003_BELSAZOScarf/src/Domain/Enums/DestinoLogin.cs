namespace BELSAZO.Scarf.Domain.Enums
{
    /// <summary>
    /// Explicit values keep stored or cast integers mapped even if members are reordered.
    /// </summary>
    public enum DestinoLogin
    {
        ConfiguracaoSat = 0,
        ConfiguracaoImpressora = 1
    }
}
