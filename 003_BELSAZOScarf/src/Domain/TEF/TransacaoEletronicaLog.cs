namespace BELSAZO.Scarf.Domain.TEF
{
    /// <summary>
    /// The library's simple and extended logs of a cancelled transaction.
    /// </summary>
    public class TransacaoEletronicaLog
    {
        public string Simplificado { get; set; }
        public string Extendido { get; set; }
    }
}
